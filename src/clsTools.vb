Public Class clsTools

    ''' <summary>The main database, the one the program works on.</summary>
    Public ReadOnly Property gstrConnection As String
        Get
            Return Program.GstrConnection
        End Get
    End Property

    ''' <summary>The online database's connection string from the configuration file.</summary>
    Public Function gstrConnectionWeb() As String
        Dim setting As New AppSetting
        Return setting.GetConnectionString("ConnectionWeb")
    End Function

    Public Function TimeNow() As String
        Return Now.ToString("HH:mm:ss")
    End Function
End Class
