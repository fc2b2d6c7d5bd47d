' Runs SQL text against the server whose connection string clsTools.gstrConnectionWeb supplies,
' either filling a DataTable or executing a non-query. Both public methods call Connect, which
' opens the one shared connection and gives the shared adapter a fresh command. Each method then
' closes that connection in a Finally, so the next Connect finds it closed.
Imports System.Data.SqlClient
Imports FMessegeBox
Public Class clsWeb

    Dim MdtAp As New SqlClient.SqlDataAdapter
    Dim mCon As New SqlClient.SqlConnection
    Public gstrNameKarbar As String

    Private Sub Connect()
        Try


            Dim CmdF As New SqlClient.SqlCommand
            Dim Tools As New clsTools


            ' ConnectionString can only be changed while the connection is closed, which the
            ' Finally blocks below ensure between calls.
            mCon.ConnectionString = Tools.gstrConnectionWeb()
            mCon.Open()
            CmdF.Connection = mCon
            Me.MdtAp.SelectCommand = CmdF
        Catch ex As Exception
            FarsiMessegeBox.Show("خطا در اتصال به سرور", "نرم افزار حسابداری پارسیک", FMessegeBoxButtons.OK, FMessegeBoxIcons.Error)
        End Try
    End Sub


    Function GDtTB(ByVal strSql) As DataTable

        Try
            Dim DtTb As New DataTable
            '===================
            Connect()
            '===================
            Me.MdtAp.SelectCommand.CommandText = strSql
            Me.MdtAp.Fill(DtTb)
            GDtTB = DtTb
            Exit Function
        Catch ex As Exception
            FarsiMessegeBox.Show("خطا در اتصال به سرور", "نرم افزار حسابداری پارسیک", FMessegeBoxButtons.OK, FMessegeBoxIcons.Error)
            ' GDtTB is never assigned on this path, so callers get Nothing after the message.
            Exit Function
        Finally
            ' Fill leaves an already open connection open, so it is closed here, on success or failure.
            mCon.Close()
        End Try


    End Function

    ''' <summary>
    ''' This catches nothing, so errors from the command reach the caller.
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
