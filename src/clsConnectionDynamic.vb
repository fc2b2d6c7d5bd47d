' Runs SQL text through one connection kept in the instance, with the connection string passed on
' every call. GDtTB fills a DataTable, and gAp executes a statement and discards any result. Both
' call Connect first without checking the connection state, then close the connection in Finally,
' so the next call reopens it.
Imports System.Data.SqlClient

Public Class clsConnectionDynamic
    Dim MdtAp As New SqlDataAdapter
    Dim mCon As New SqlConnection
    Public gstrNameKarbar As String
    Private Sub Connect(strConnection)
        Dim aCmd As New SqlCommand
        mCon.ConnectionString = strConnection
        mCon.Open()
        aCmd.Connection = mCon
        MdtAp.SelectCommand = aCmd
    End Sub
    Function GDtTB(ByVal strSql, ByVal strConnection) As DataTable
        Dim mDt12 As New DataTable
        Call Connect(strConnection)
        MdtAp.SelectCommand.CommandText = strSql
        Try
            MdtAp.Fill(mDt12)
        Finally
            mCon.Close()
        End Try
        Return (mDt12)
    End Function
    Sub gAp(ByVal strSql, ByVal strConnection)
        Dim Ap12 As New SqlDataAdapter
        Dim aCmd As New SqlCommand
        Call Connect(strConnection)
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
