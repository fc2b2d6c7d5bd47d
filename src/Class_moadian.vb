' Runs SQL Server queries and commands over one connection per instance, opened on demand and
' closed again after each call. GDtTB, gAp and SingleSelect share that connection and open it
' through Connect, which also redirects a local data source to a fixed server. SelectDb instead
' builds its own connection from the string exactly as given. Callers pass the connection string
' on every call, because each Finally block leaves the shared connection closed.
Imports System.Data.SqlClient


Public Class Class_moadian
    Dim MdtAp As New SqlDataAdapter()
    Dim mCon As New SqlConnection
    Public gstrNameKarbar As String
    Private Shared Generator As System.Random = New System.Random()

    Private Sub Connect(ByVal strConnection)
        Dim MCmd As New SqlCommand
        ' Only the exact text "Data Source=." is rewritten to the fixed server and port; any other
        ' data source passes through unchanged.
        mCon.ConnectionString = strConnection.ToString.Replace("Data Source=.", "Data Source=dbserver.example,53021")
        mCon.Open()
        MCmd.Connection = mCon
        ' GDtTB sets its query text on this command, so it depends on Connect having bound it to
        ' the shared adapter first.
        MdtAp.SelectCommand = MCmd
    End Sub

    Public Function GDtTB(ByVal strSql, ByVal strConnection) As DataTable

        Dim dt77 As New DataTable

        If mCon.State <> ConnectionState.Open Then Connect(strConnection)
        MdtAp.SelectCommand.CommandText = strSql
        Try
            MdtAp.Fill(dt77)
        Finally
            ' Closing here leaves the state Closed for the next call, so Connect runs again and
            ' binds a fresh command.
            mCon.Close()
        End Try
        Return dt77
    End Function

    Public Sub gAp(ByVal strSql, ByVal strConnection)
        Dim MPAp As New SqlDataAdapter

        Dim MCmd2 As New SqlCommand

        If mCon.State <> ConnectionState.Open Then Connect(strConnection)
        MCmd2.Connection = mCon
        MPAp.SelectCommand = MCmd2
        MPAp.SelectCommand.CommandText = strSql
        Try
            MPAp.SelectCommand.ExecuteNonQuery()
        Finally
            mCon.Close()
        End Try
    End Sub

    Public Function SingleSelect(ByVal query, ByVal strConnection)
        Dim MPAp As New SqlDataAdapter

        Dim MCmd2 As New SqlCommand

        Connect(strConnection)
        MCmd2.Connection = mCon
        MPAp.SelectCommand = MCmd2
        MPAp.SelectCommand.CommandText = query
        Dim objresult
        Try
            ' Gives the first column of the first row, or Nothing when the query returns no rows.
            objresult = MPAp.SelectCommand.ExecuteScalar()
        Finally
            mCon.Close()
        End Try
        Return objresult
    End Function

    Public Function SelectDb(ByVal query As String, ByVal strConnection As String) As DataTable
        Dim sqlConn As SqlConnection
        Dim sqlAdapter As SqlDataAdapter
        Dim DsData As DataSet
        Dim DtaTable As DataTable

        sqlConn = New SqlConnection(strConnection)
        ' The adapter gets a closed connection, so Fill opens it for the read and closes it again
        ' afterwards.
        sqlAdapter = New SqlDataAdapter(query, sqlConn)
        DtaTable = New DataTable
        DsData = New DataSet("ds1")
        ' fill table via adapter
        sqlAdapter.Fill(DtaTable)
        DsData.Tables.Add(DtaTable)


        ' return data
        Return DsData.Tables(0)
    End Function

    ''' <summary>
    ''' min is inclusive and max exclusive; min greater than max throws. Every call draws from one
    ''' shared generator, so calls in quick succession do not repeat each other.
    ''' </summary>
    Function GetRandom(ByVal min As Integer, ByVal max As Integer) As Integer
        Return Generator.Next(min, max)
    End Function
End Class
