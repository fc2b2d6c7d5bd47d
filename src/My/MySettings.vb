Imports System.Configuration

Namespace My

    ''' <summary>
    ''' The program's settings; their values live in rentetra.exe.config (App.config), the
    ''' connection string under connectionStrings.
    ''' </summary>
    Friend NotInheritable Class MySettings
        Inherits ApplicationSettingsBase

        Public Shared ReadOnly Property [Default] As MySettings = CType(Synchronized(New MySettings()), MySettings)

        <ApplicationScopedSetting(), SpecialSetting(SpecialSetting.ConnectionString),
         DefaultSettingValue("Data Source=127.0.0.1,14330;Initial Catalog=Mali1403;User ID=sa;Password=sa")>
        Public ReadOnly Property prilerix_cyvirioConnectionString As String
            Get
                Return CType(Me("prilerix_cyvirioConnectionString"), String)
            End Get
        End Property

        ''' <summary>The customer code whose support contacts frmSupportApi shows.</summary>
        <ApplicationScopedSetting(), DefaultSettingValue("")>
        Public ReadOnly Property CodeMoshtari As String
            Get
                Return CType(Me("CodeMoshtari"), String)
            End Get
        End Property

        ''' <summary>The address of the support-contacts API that frmSupportApi calls.</summary>
        <ApplicationScopedSetting(), DefaultSettingValue("http://softphone.example/")>
        Public ReadOnly Property SupportApiUrl As String
            Get
                Return CType(Me("SupportApiUrl"), String)
            End Get
        End Property

        ''' <summary>The branch connection that frmRobotClientServer keeps between runs.</summary>
        <UserScopedSetting(), DefaultSettingValue("")>
        Public Property connectionClientOffLinetransfer As String
            Get
                Return CType(Me("connectionClientOffLinetransfer"), String)
            End Get
            Set(value As String)
                Me("connectionClientOffLinetransfer") = value
            End Set
        End Property
    End Class
End Namespace
