'''<summary>
'''Represents the typed DataSet of the database colavirtualcentral.
'''</summary>
Public Class central
    Inherits Global.System.Data.DataSet
    
    Private tablesincronizaciones As sincronizacionesDataTable
    
    Public Sub New()
        MyBase.New
        Me.DataSetName = "central"
        Me.tablesincronizaciones = New sincronizacionesDataTable()
        Me.Tables.Add(Me.tablesincronizaciones)
    End Sub
    
    Public ReadOnly Property sincronizaciones() As sincronizacionesDataTable
        Get
            Return Me.tablesincronizaciones
        End Get
    End Property
    
    '''<summary>
    '''Represents the table sincronizaciones.
    '''</summary>
    Public Class sincronizacionesDataTable
        Inherits Global.System.Data.DataTable
        
        Public Sub New()
            MyBase.New("sincronizaciones")
            Dim columnid As Global.System.Data.DataColumn = New Global.System.Data.DataColumn("id", GetType(Integer))
            columnid.AutoIncrement = true
            columnid.AutoIncrementSeed = -1
            columnid.AutoIncrementStep = -1
            columnid.AllowDBNull = false
            Me.Columns.Add(columnid)
            Me.Columns.Add("ejecutado", GetType(Date))
            Me.Columns.Add("idagencia", GetType(Short))
            Me.Columns.Add("agencia", GetType(String))
            Me.Columns.Add("linkedserver", GetType(String))
            Me.Columns.Add("tabla", GetType(String))
            Me.Columns.Add("totalregistros", GetType(Integer))
            Me.PrimaryKey = New Global.System.Data.DataColumn() {columnid}
        End Sub
    End Class
End Class
