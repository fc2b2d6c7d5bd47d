' Runs SQL text through one connection kept in the instance, taking the connection string from
' clsTools.gstrConnectionWeb. Connect runs at the start of every call without checking the
' connection state. Each call closes the connection in Finally, so calls on one instance must not
' overlap.
Imports System.Data
Imports System.Data.SqlClient

Public Class ClsConnectWeb
    Dim MdtAp As New SqlDataAdapter
    Dim mCon As New SqlConnection
    Public gstrNameKarbar As String
    Private Sub Connect()
        Dim aCmd As New SqlCommand
        Dim tool As New clsTools

        ' A new clsTools is created on each Connect, so the string is fetched again for every
        ' query.
        mCon.ConnectionString = tool.gstrConnectionWeb()
        mCon.Open()
        aCmd.Connection = mCon
        MdtAp.SelectCommand = aCmd
    End Sub
    Function GDtTB(ByVal strSql) As DataTable
        Dim mDt12 As New DataTable
        Call Connect()
        MdtAp.SelectCommand.CommandText = strSql
        Try
            MdtAp.Fill(mDt12)
        Finally
            mCon.Close()
        End Try
        Return (mDt12)
    End Function
    Sub gAp(ByVal strSql)
        Dim Ap12 As New SqlDataAdapter
        Dim aCmd As New SqlCommand
        Call Connect()
        aCmd.Connection = mCon
        Ap12.SelectCommand = aCmd
        Ap12.SelectCommand.CommandText = strSql
        Try
            Ap12.SelectCommand.ExecuteNonQuery()
        Finally
            mCon.Close()
        End Try

    End Sub
End Class
