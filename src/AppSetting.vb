Imports System.Configuration
Public Class AppSetting
    ''' <summary>
    ''' Opens the executable's own configuration file once per instance; every read and save below
    ''' goes through this object.
    ''' </summary>
    Dim Config As Configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
    Private key As String
    Private value As String

    Public Function GetConnectionString(ByVal key As String)
        Return Config.ConnectionStrings.ConnectionStrings(key).ConnectionString
    End Function
    Public Sub SaveConnectionString(ByVal key As String, ByVal value As String)
        ' The entry is added only when the key is missing, so the following lines always find one
        ' to update.
        If Config.ConnectionStrings.ConnectionStrings(key) Is Nothing Then Config.ConnectionStrings.ConnectionStrings.Add(New ConnectionStringSettings(key, value))
        Config.ConnectionStrings.ConnectionStrings(key).ConnectionString = value
        Config.ConnectionStrings.ConnectionStrings(key).ProviderName = "System.Data.SqlClient"
        Config.Save(ConfigurationSaveMode.Modified)
    End Sub

End Class
