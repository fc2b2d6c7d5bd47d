Public Class clsConnection
    Dim MdtAp As New SqlClient.SqlDataAdapter
    Dim mCon As New SqlClient.SqlConnection
    Public gstrNameKarbar As String


    ''' <summary>
    ''' Opens the shared mCon with GstrConnection. mCon must be closed before this is called again,
    ''' because opening an already open connection throws.
    ''' </summary>
    Sub Connect()

        '// در این قسمت مشخصات کاربر برای ارتباط با سرور قرار داده شده است
        Dim CmdF As New SqlClient.SqlCommand


        mCon.ConnectionString = GstrConnection


        mCon.Open()

        CmdF.Connection = mCon
        ' GDtTB runs its query through this command, which carries the open connection.
        Me.MdtAp.SelectCommand = CmdF
    End Sub


    Function GDtTB(ByVal strSql) As DataTable

        Dim DtTb As New DataTable

        '===================
        Connect()
        '===================
        Me.MdtAp.SelectCommand.CommandText = strSql
        ' Fill leaves an already open connection open, so it is closed here, on success or failure.
        Try
            Me.MdtAp.Fill(DtTb)
        Finally
            mCon.Close()
        End Try

        GDtTB = DtTb

    End Function

    ''' <summary>
    ''' Runs strSql as a command and returns no rows. Errors reach the caller.
    ''' </summary>
    Sub gAp(ByVal strSql)

        Dim Mda As New SqlClient.SqlDataAdapter
        Dim CmdF As New SqlClient.SqlCommand

        Connect()
        CmdF.Connection = mCon
        Mda.SelectCommand = CmdF
        Mda.SelectCommand.CommandText = strSql
        Try
            Mda.SelectCommand.ExecuteNonQuery()
        Finally
            mCon.Close()
        End Try

    End Sub


End Class
