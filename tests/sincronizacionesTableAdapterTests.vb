'''<summary>
'''The four jobs through sincronizacionesTableAdapter and its default connection, against the SQL Server stand-in.
'''</summary>
Public Class sincronizacionesTableAdapterTests
    
    Private ReadOnly adapter As New sincronizacionesTableAdapter()
    
    Shared Sub New()
        Global.SqlServerStandIn.Program.Start(Path.Combine(AppContext.BaseDirectory, "colavirtualcentral.sql"))
    End Sub
    
    Private Shared Function AddRecord(ByVal table As central.sincronizacionesDataTable, ByVal agencia As String) As DataRow
        Dim row As DataRow = table.NewRow()
        row("ejecutado") = New Date(2026, 12, 15, 10, 30, 15, 123)
        row("idagencia") = CShort(7)
        row("agencia") = agencia
        row("linkedserver") = "LINKED1"
        row("tabla") = "turnos"
        row("totalregistros") = 120
        table.Rows.Add(row)
        Return row
    End Function
    
    Private Function Saved(ByVal id As Object) As DataRow
        ' Rows.Find relies on the primary key of the table that GetData returns, and gives Nothing
        ' when no row has that id; the removal test relies on that.
        Return Me.adapter.GetData().Rows.Find(id)
    End Function
    
    Private Shared Function Ids(ByVal table As DataTable) As List(Of Integer)
        Return table.Rows.Cast(Of DataRow)().Select(Function(row) CInt(row("id"))).ToList()
    End Function
    
    <Fact>
    Public Sub LoadReadsEveryRowHighestIdFirst()
        Dim table As New central.sincronizacionesDataTable()
        AddRecord(table, "Norte")
        Dim last As DataRow = AddRecord(table, "Sur")
        Me.adapter.Update(table)
        
        Dim filled As New central.sincronizacionesDataTable()
        Dim pending As DataRow = AddRecord(filled, "Pendiente")
        ' With ClearBeforeFill off, the pending Added row survives the fill, so the table holds
        ' the fetched count plus one; once it is on, only the fetched rows remain.
        Me.adapter.ClearBeforeFill = False
        Dim count As Integer = Me.adapter.Fill(filled)
        Assert.Equal(count + 1, filled.Rows.Count)
        Assert.Equal(DataRowState.Added, pending.RowState)
        Me.adapter.ClearBeforeFill = True
        Assert.Equal(count, Me.adapter.Fill(filled))
        Assert.Equal(count, filled.Rows.Count)
        ' The row inserted last holds the largest id, so a fill ordered highest id first places it
        ' at index 0.
        Assert.Equal(last("id"), filled.Rows(0)("id"))
        Assert.Equal(Ids(filled).OrderByDescending(Function(id) id), Ids(filled))
        Assert.Equal(Ids(filled), Ids(Me.adapter.GetData()))
    End Sub
    
    <Fact>
    Public Sub RecordGivesEachNewRowTheServerId()
        Dim data As New central()
        Dim first As DataRow = AddRecord(data.sincronizaciones, "Norte")
        Dim second As DataRow = AddRecord(data.sincronizaciones, "Sur")
        Dim empty As DataRow = data.sincronizaciones.Rows.Add()
        ' Before Update, new rows carry negative placeholder ids; Update replaces them with the
        ' ids the server assigns.
        Assert.True(CInt(first("id")) < 0)
        ' The count of 3 includes the row added with only default values, which is inserted as
        ' well.
        Assert.Equal(3, Me.adapter.Update(data))
        Assert.True(CInt(first("id")) > 0)
        Assert.Equal(CInt(first("id")) + 1, CInt(second("id")))
        Assert.Equal(second.ItemArray, Me.Saved(second("id")).ItemArray)
        Assert.Equal(empty.ItemArray, Me.Saved(empty("id")).ItemArray)
    End Sub
    
    <Fact>
    Public Sub ChangeWritesTheRowAndRefusesAStaleCopy()
        Dim table As New central.sincronizacionesDataTable()
        Dim row As DataRow = AddRecord(table, "Norte")
        Dim empty As DataRow = table.Rows.Add()
        Me.adapter.Update(table)
        Dim stale As DataRow = Me.Saved(row("id"))
        
        row("totalregistros") = 121
        Assert.Equal(1, Me.adapter.Update(row))
        Assert.Equal(121, CInt(Me.Saved(row("id"))("totalregistros")))
        stale("totalregistros") = 5
        ' The stale copy still carries the old totalregistros as its original value, so its update
        ' matches no row and throws, and the server keeps 121.
        Assert.Throws(Of DBConcurrencyException)(Function() Me.adapter.Update(stale))
        Assert.Equal(121, CInt(Me.Saved(row("id"))("totalregistros")))
        
        empty("agencia") = "Oeste"
        ' The empty row's original values are nulls, and the update must still match them to
        ' affect exactly one row.
        Assert.Equal(1, Me.adapter.Update(New DataRow() {empty}))
        Assert.Equal("Oeste", CStr(Me.Saved(empty("id"))("agencia")))
    End Sub
    
    <Fact>
    Public Sub RemoveDeletesTheRowUnlessChangedSinceRead()
        Dim table As New central.sincronizacionesDataTable()
        Dim row As DataRow = AddRecord(table, "Norte")
        Me.adapter.Update(table)
        Dim stale As DataRow = Me.Saved(row("id"))
        row("tabla") = "clientes"
        Me.adapter.Update(table)
        
        stale.Delete()
        ' The server row's tabla has changed since the stale copy was read, so the delete matches
        ' nothing and is refused, and the row survives.
        Assert.Throws(Of DBConcurrencyException)(Function() Me.adapter.Update(stale))
        Assert.NotNull(Me.Saved(row("id")))
        Dim id As Object = row("id")
        row.Delete()
        Assert.Equal(1, Me.adapter.Update(table))
        Assert.Null(Me.Saved(id))
    End Sub
End Class
