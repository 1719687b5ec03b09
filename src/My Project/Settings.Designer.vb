Namespace My
    
    '''<summary>
    '''The settings of the library: the connection string of colavirtualcentral.
    '''</summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase
        
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()),MySettings)
        
        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Data Source=localhost;Initial Catalog=colavirtualcentral;User ID=sincronizador;Password=sincronizador")>  _
        Public ReadOnly Property colavirtualcentralConnectionString() As String
            Get
                Return CType(Me("colavirtualcentralConnectionString"),String)
            End Get
        End Property
    End Class
End Namespace
