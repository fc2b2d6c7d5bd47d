''' <summary>
''' Runs SQL text over a connection string given on each call, through one connection and adapter
''' held per instance. Both public methods call Connect to open the connection and bind a command,
''' then close it in a Finally block; GDtTB returns the filled rows and gAp runs a non-query.
''' </summary>
Public Class ClassConnectDynamic

    Private MdtAp As New SqlClient.SqlDataAdapter
    Private mCon As New SqlClient.SqlConnection
    Public gstrNameKarbar As String

    Private Sub Connect(ByVal strConnection)
        Dim mCmd As New SqlClient.SqlCommand

        ' A string with an empty catalog still opens, but it is not copied into GstrConnection.
        If InStr(strConnection, "Initial Catalog=;") <> 0 Then
        Else
            GstrConnection = strConnection
        End If


        mCon.ConnectionString = strConnection
        mCon.Open()
        mCmd.Connection = mCon
        MdtAp.SelectCommand = mCmd
    End Sub
    Public Function GDtTB(ByVal strSql, ByVal strConnection) As DataTable
        Dim mDt As New DataTable
        Connect(strConnection)

        MdtAp.SelectCommand.CommandText = strSql
        Try
            MdtAp.Fill(mDt)
        Finally
            mCon.Close()
        End Try
        Return mDt
    End Function
    Public Sub gAp(ByVal strSql, ByVal strConnection)
        Dim mAp As New SqlClient.SqlDataAdapter
        Dim mCmd As New SqlClient.SqlCommand
        Connect(strConnection)
        mCmd.Connection = mCon
        mAp.SelectCommand = mCmd
        mAp.SelectCommand.CommandText = strSql
        Try
            mAp.SelectCommand.ExecuteNonQuery()
        Finally
            mCon.Close()
        End Try
    End Sub
End Class
