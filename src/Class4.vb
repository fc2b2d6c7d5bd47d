' Runs SQL text against SQL Server. GDtTB, gAp and SingleSelect share one connection and one
' adapter held in the instance. Connect sets the connection string, opens the connection and
' attaches a new command to the adapter. Each of these methods closes the connection in Finally,
' so the next call opens it again. SelectDb builds its own connection and adapter on every call.
Imports System.Data
Imports System.Data.SqlClient
Public Class Class4
    Dim MdtAp As New SqlDataAdapter
    Dim mCon As New SqlConnection
    Public gstrNameKarbar As String
    ''' <summary>
    ''' GDtTB depends on this running first, because MdtAp.SelectCommand stays Nothing until Connect
    ''' assigns it.
    ''' </summary>
    Private Sub Connect(strConnection)

        Dim aCmd As New SqlCommand
        mCon.ConnectionString = strConnection
        mCon.Open()
        aCmd.Connection = mCon
        MdtAp.SelectCommand = aCmd
    End Sub


    Function GDtTB(ByVal strSql, ByVal strConnection) As DataTable
        Dim mDt12 As New DataTable
        If mCon.State <> ConnectionState.Open Then
            Call Connect(strConnection)
        End If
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

        If mCon.State <> ConnectionState.Open Then
            Call Connect(strConnection)
        End If
        aCmd.Connection = mCon
        Ap12.SelectCommand = aCmd
        Ap12.SelectCommand.CommandText = strSql
        Try
            Ap12.SelectCommand.ExecuteNonQuery()
        Finally
            mCon.Close()
        End Try
    End Sub


    Function SingleSelect(ByVal query, ByVal strConnection)
        Dim Ap12 As New SqlDataAdapter
        Dim aCmd As New SqlCommand
        Call Connect(strConnection)
        aCmd.Connection = mCon
        Ap12.SelectCommand = aCmd
        Ap12.SelectCommand.CommandText = query
        Dim sName As Object
        Try
            ' ExecuteScalar gives the first column of the first row, or Nothing when the query
            ' returns no rows.
            sName = Ap12.SelectCommand.ExecuteScalar()
        Finally
            mCon.Close()
        End Try
        Return sName
    End Function

    Function SelectDb(ByVal query As String, ByVal strConnection As String) As DataTable
        Dim connection As New SqlConnection(strConnection)

        Dim dataAdapter As New SqlDataAdapter(query, connection)
        Dim table As New DataTable()
        Dim dataSet As New DataSet("ds1")

        ' Fill opens a closed connection itself and closes it again afterwards, so no Open call is
        ' needed here.
        dataAdapter.Fill(table)
        dataSet.Tables.Add(table)

        Return dataSet.Tables(0)
    End Function

    ' One generator serves every call: generators made within one clock tick give the same values.
    Private Shared generator As System.Random = New System.Random()

    Public Function GetRandom(ByVal min As Integer, ByVal max As Integer) As Integer
        ' Next excludes max, so GetRandom(1, 7) returns 1 through 6, and min equal to max returns
        ' min.
        Return generator.Next(min, max)
    End Function
End Class
