'''<summary>
'''Example: records a synchronization in colavirtualcentral, changes it and removes it,
'''printing the log after each step. SQL Server (or its stand-in) must be running.
'''</summary>
Module Program
    
    Sub Main()
        Dim adapter As New sincronizacionesTableAdapter()
        Dim data As New central()
        adapter.Fill(data.sincronizaciones)
        Print("Log", adapter)
        
        Dim row As DataRow = data.sincronizaciones.NewRow()
        row("ejecutado") = Date.Now
        row("idagencia") = CShort(1)
        row("agencia") = "Agencia Central"
        row("linkedserver") = "AGENCIA1"
        row("tabla") = "turnos"
        row("totalregistros") = 120
        data.sincronizaciones.Rows.Add(row)
        adapter.Update(data)
        Print("Recorded id " & row("id").ToString(), adapter)
        
        row("totalregistros") = 250
        adapter.Update(row)
        Print("Changed id " & row("id").ToString(), adapter)
        
        Dim id As Object = row("id")
        row.Delete()
        adapter.Update(data.sincronizaciones)
        Print("Removed id " & id.ToString(), adapter)
    End Sub
    
    Private Sub Print(ByVal title As String, ByVal adapter As sincronizacionesTableAdapter)
        Console.WriteLine(title & ":")
        For Each row As DataRow In adapter.GetData().Rows
            Console.WriteLine("  " & String.Join(" | ", row.ItemArray))
        Next
    End Sub
End Module
