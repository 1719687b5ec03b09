'''<summary>
'''Stand-in for SQL Server, for the tests and the example: it is not SQL Server.
'''It listens on 127.0.0.1:1433, speaks the part of TDS 7.4 that System.Data.SqlClient uses for the
'''library's commands (pre-login without encryption, login, SQL batch, RPC sp_executesql) and runs
'''every statement on one in-memory SQLite database. Usage: SqlServer script.sql
'''</summary>
Public Module Program
    
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    
    Private ReadOnly Epoch As New Date(1900, 1, 1)
    
    Private ReadOnly db As New SqliteConnection("Data Source=:memory:")
    
    Sub Main(ByVal args As String())
        Start(args(0))
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:1433")
        Thread.Sleep(Timeout.Infinite)
    End Sub
    
    '''<summary>Runs the script on a new in-memory database, then serves connections in the background.</summary>
    Public Sub Start(ByVal script As String)
        db.Open()
        ' SCOPE_IDENTITY returns SQLite's last inserted rowid on the single connection that every
        ' session shares, so an insert from another client changes it, unlike SQL Server, where
        ' the value is kept per session and scope.
        db.CreateFunction("SCOPE_IDENTITY", Function() SQLitePCL.raw.sqlite3_last_insert_rowid(db.Handle))
        Execute(File.ReadAllText(script), New List(Of SqliteParameter)(), New BinaryWriter(Stream.Null), &HFD)
        Dim listener As New TcpListener(IPAddress.Loopback, 1433)
        listener.Start()
        Dim acceptor As New Thread(Sub()
                                       Do
                                           Dim client As TcpClient = listener.AcceptTcpClient()
                                           Dim session As New Thread(Sub() Serve(client))
                                           session.IsBackground = True
                                           session.Start()
                                       Loop
                                   End Sub)
        acceptor.IsBackground = True
        acceptor.Start()
    End Sub
    
    Private Sub Serve(ByVal client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim data As Byte() = ReadMessage(stream, type)
                    Dim reply As New MemoryStream()
                    Dim w As New BinaryWriter(reply)
                    Select Case type
                        Case &H12 ' pre-login: VERSION 16.0, ENCRYPTION not supported
                            w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
                        Case &H10 ' login: ENVCHANGE collation, LOGINACK TDS 7.4, DONE
                            w.Write(New Byte() {&HE3, 8, 0, 7, 5}) : w.Write(Collation) : w.Write(CByte(0))
                            w.Write(New Byte() {&HAD, 20, 0, 1, &H74, 0, 0, 4}) : WriteName(w, "stand") : w.Write(New Byte() {16, 0, 0, 0})
                            Done(w, &HFD, 0, 0, 0)
                        Case &H1, &H3
                            Query(type, data, w)
                        Case &H6 ' attention: every request is already answered
                            Done(w, &HFD, &H20, 0, 0)
                    End Select
                    Send(stream, reply.ToArray())
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub
    
    Private Function ReadMessage(ByVal stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        Do
            stream.ReadExactly(header)
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            stream.ReadExactly(body)
            message.Write(body)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function
    
    Private Sub Send(ByVal stream As Stream, ByVal payload As Byte())
        Dim offset As Integer = 0
        Dim packet As Integer = 1
        Do
            Dim size As Integer = Math.Min(4088, payload.Length - offset)
            Dim last As Boolean = (offset + size = payload.Length)
            stream.Write(New Byte() {4, If(last, 1, 0), (size + 8) >> 8, (size + 8) And 255, 0, 0, packet And 255, 0})
            stream.Write(payload, offset, size)
            offset += size
            packet += 1
        Loop Until offset = payload.Length
    End Sub
    
    '''<summary>A SQL batch (type 1) or an RPC of sp_executesql (type 3): runs it and writes its tokens.</summary>
    Private Sub Query(ByVal type As Byte, ByVal data As Byte(), ByVal w As BinaryWriter)
        Dim status As Integer = 0
        Try
            Dim r As New BinaryReader(New MemoryStream(data))
            r.ReadBytes(r.ReadInt32() - 4) ' ALL_HEADERS
            Dim parameters As New List(Of SqliteParameter)
            Dim sql As String
            If type = 1 Then
                sql = Encoding.Unicode.GetString(r.ReadBytes(data.Length - CInt(r.BaseStream.Position)))
            Else
                r.ReadBytes(6) ' 0xFFFF, procedure id 10 (sp_executesql), option flags
                Do While r.BaseStream.Position < data.Length
                    Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
                    r.ReadByte() ' status
                    parameters.Add(New SqliteParameter(name, ReadValue(r)))
                Loop
                ' first the statement, then the declarations, then the values
                sql = CStr(parameters(0).Value)
                parameters.RemoveRange(0, 2)
            End If
            Execute(sql, parameters, w, If(type = 1, &HFD, &HFF))
        Catch ex As Exception
            Dim message As Byte() = Encoding.Unicode.GetBytes(ex.Message)
            w.Write(CByte(&HAA)) : w.Write(CUShort(14 + message.Length))
            ' Every failure is reported as error number 50000, state 1, severity 16, with only the
            ' exception message, unlike SQL Server, which sends the specific error number and
            ' state.
            w.Write(50000) : w.Write(New Byte() {1, 16}) : w.Write(CUShort(ex.Message.Length)) : w.Write(message)
            w.Write(New Byte() {0, 0}) : w.Write(1)
            status = 2
        End Try
        Done(w, If(type = 1, &HFD, &HFE), status, 0, 0)
    End Sub
    
    Private Function ReadValue(ByVal r As BinaryReader) As Object
        Select Case r.ReadByte()
            Case &H26 ' INTN
                r.ReadByte()
                Select Case r.ReadByte()
                    Case 0 : Return DBNull.Value
                    Case 1 : Return r.ReadByte()
                    Case 2 : Return r.ReadInt16()
                    Case 4 : Return r.ReadInt32()
                    Case Else : Return r.ReadInt64()
                End Select
            Case &H6F ' DATETIMN: days since 1900-01-01, then 1/300 s
                r.ReadByte()
                If r.ReadByte() = 0 Then Return DBNull.Value
                Return Epoch.AddDays(r.ReadInt32()).AddTicks(CLng(r.ReadUInt32() * 100000.0 / 3))
            Case &HE7 ' NVARCHAR: max length, collation, value
                r.ReadBytes(7)
                Dim size As UShort = r.ReadUInt16()
                If size = &HFFFF Then Return DBNull.Value
                Return Encoding.Unicode.GetString(r.ReadBytes(size))
        End Select
        ' Only INTN, DATETIMN and NVARCHAR parameters are accepted here, unlike SQL Server, which
        ' accepts every TDS parameter type.
        Throw New NotSupportedException("Parameter type not supported by the stand-in")
    End Function
    
    '''<summary>Runs the statements on SQLite and writes their results and DONE tokens (doneToken: 0xFD in a batch, 0xFF in an RPC).</summary>
    Private Sub Execute(ByVal sql As String, ByVal parameters As List(Of SqliteParameter), ByVal w As BinaryWriter, ByVal doneToken As Byte)
        ' All sessions share one connection and run one at a time under this lock, unlike SQL
        ' Server, which runs requests from different connections concurrently.
        SyncLock db
            Using command As SqliteCommand = db.CreateCommand()
                ' SQLite makes a column an identity when it is declared INTEGER PRIMARY KEY; AUTOINCREMENT, as IDENTITY, reuses no id
                command.CommandText = Regex.Replace(sql, "\bint\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)([^,]*PRIMARY\s+KEY)", "INTEGER$1 AUTOINCREMENT", RegexOptions.IgnoreCase)
                command.Parameters.AddRange(parameters)
                Using reader As SqliteDataReader = command.ExecuteReader()
                    Dim counted As Integer = -1
                    Dim results As Boolean = True
                    Do
                        ' the rows that the INSERT, UPDATE and DELETE statements run since the last result changed
                        If reader.RecordsAffected <> counted Then
                            Done(w, doneToken, &H11, &HC5, reader.RecordsAffected - Math.Max(counted, 0))
                            counted = reader.RecordsAffected
                        End If
                        If Not results Then Exit Do
                        If reader.FieldCount > 0 Then WriteResult(reader, w, doneToken)
                        results = reader.NextResult()
                    Loop
                End Using
            End Using
        End SyncLock
    End Sub
    
    Private Sub WriteResult(ByVal reader As SqliteDataReader, ByVal w As BinaryWriter, ByVal doneToken As Byte)
        Dim types(reader.FieldCount - 1) As Byte
        w.Write(CByte(&H81)) : w.Write(CUShort(reader.FieldCount))
        For i As Integer = 0 To reader.FieldCount - 1
            Dim name As String = reader.GetDataTypeName(i).ToUpperInvariant()
            w.Write(0) : w.Write(CUShort(1)) ' user type; nullable
            If name.StartsWith("SMALLINT") Then
                types(i) = 2 : w.Write(New Byte() {&H26, 2})
            ElseIf name.StartsWith("DATETIME") Then
                types(i) = 8 : w.Write(New Byte() {&H6F, 8})
            ElseIf name.Contains("INT") Then
                types(i) = 4 : w.Write(New Byte() {&H26, 4})
            Else
                ' Every column that is not SMALLINT, DATETIME or another INT type is described as
                ' nvarchar(4000), unlike SQL Server, which reports each column's declared type.
                w.Write(New Byte() {&HE7, &H40, &H1F}) : w.Write(Collation) ' nvarchar(4000)
            End If
            WriteName(w, reader.GetName(i))
        Next
        Dim rows As Integer = 0
        Do While reader.Read()
            w.Write(CByte(&HD1))
            For i As Integer = 0 To reader.FieldCount - 1
                If reader.IsDBNull(i) Then
                    If types(i) = 0 Then w.Write(UShort.MaxValue) Else w.Write(CByte(0))
                    Continue For
                End If
                Select Case types(i)
                    Case 2 : w.Write(types(i)) : w.Write(reader.GetInt16(i))
                    Case 4 : w.Write(types(i)) : w.Write(reader.GetInt32(i))
                    Case 8
                        Dim value As Date = reader.GetDateTime(i)
                        w.Write(types(i)) : w.Write((value.Date - Epoch).Days) : w.Write(CUInt(value.TimeOfDay.Ticks * 3 / 100000.0))
                    Case Else
                        Dim text As Byte() = Encoding.Unicode.GetBytes(reader.GetString(i))
                        w.Write(CUShort(text.Length)) : w.Write(text)
                End Select
            Next
            rows += 1
        Loop
        Done(w, doneToken, &H11, &HC1, rows)
    End Sub
    
    Private Sub WriteName(ByVal w As BinaryWriter, ByVal name As String)
        w.Write(CByte(name.Length)) : w.Write(Encoding.Unicode.GetBytes(name))
    End Sub
    
    '''<summary>DONE, DONEPROC or DONEINPROC: status (0x01 more, 0x02 error, 0x10 count), current command, count.</summary>
    Private Sub Done(ByVal w As BinaryWriter, ByVal token As Byte, ByVal status As Integer, ByVal command As Integer, ByVal count As Long)
        w.Write(token) : w.Write(CUShort(status)) : w.Write(CUShort(command)) : w.Write(count)
    End Sub
End Module
