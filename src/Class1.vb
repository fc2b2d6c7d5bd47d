' Copies one earlier year's accounting data from a per-year database, named "Mali" followed by the
' year, into the shared "Sanavat" database, and offers small helpers for querying SQL Server and
' Excel workbooks. UpdateSaleJariForSanavat drives the copy. It first clears the target rows, then
' copies documents and updates tblPaye, then copies the account, detail and centre tables. Each
' copy reads the whole source table through gdtTbBastan and sends one INSERT per row over an open
' Sanavat connection, with every value escaped by SqlText. GDtTB and gAp share the mCon connection
' and the MdtAp adapter through Connect.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports FMessegeBox
Imports System.Data.Sql

Public Class Class1
    ''' <summary>
    ''' Shared by Connect, GDtTB and gAp. The locals of the same name in gdtTbBastan and gdtApBastan
    ''' hide this field, so those methods never touch it.
    ''' </summary>
    Dim MdtAp As New SqlDataAdapter
    Dim mCon As New SqlConnection
    Public gstrNameKarbar As String

    ''' <summary>
    ''' Builds the connection string by placing the database name between gstrConnectionBastan1 and
    ''' gstrConnectionBastan2, so "Mali1401" targets that year's database. It opens its own
    ''' connection, fills a new table and closes the connection, so callers hold no connection
    ''' afterwards.
    ''' </summary>
    Public Function gdtTbBastan(NameDatatabase, strSql) As DataTable
        Dim Con1 As New System.Data.SqlClient.SqlConnection
        Dim Com As New System.Data.SqlClient.SqlCommand
        Dim MdtAp As New System.Data.SqlClient.SqlDataAdapter
        Dim MdtTb As New DataTable
        Con1.ConnectionString = gstrConnectionBastan1 & NameDatatabase & gstrConnectionBastan2
        Con1.Open()
        Com.Connection = Con1
        MdtAp.SelectCommand = Com
        MdtAp.SelectCommand.CommandText = strSql
        MdtAp.Fill(MdtTb)
        Con1.Close()
        Return MdtTb
    End Function

    ''' <summary>
    ''' The order matters: ClearInfoSanavat must run first, or the following inserts would add a
    ''' second copy of every row already in Sanavat. strLastYear must be numeric, because
    ''' EnteghaleAsnadSanavat converts it with CLng.
    ''' </summary>
    Public Sub UpdateSaleJariForSanavat(strLastYear)
        ClearInfoSanavat(strLastYear)
        EnteghaleAsnadSanavat(strLastYear)
        EnteghalePayeSanavat(strLastYear)
        EnteghaleKolMoinSanavat(strLastYear)
        EnteghaleTafziliSanavat(strLastYear)
        EnteghaleMarkaze1Sanavat(strLastYear)
        EnteghaleMarkaze2Sanavat(strLastYear)
    End Sub

    ''' <summary>
    ''' Doubles each single quote so a value can sit inside a quoted SQL literal, for example it's
    ''' becomes it''s. Concatenating with "" turns Nothing into an empty string.
    ''' </summary>
    Private Function SqlText(value As Object) As String
        Return Replace("" & value, "'", "''")
    End Function

    ''' <summary>
    ''' The Sanavat connection is opened before the source is read, but the read uses its own
    ''' connection inside gdtTbBastan. Using disposes only the Sanavat connection.
    ''' </summary>
    Private Sub EnteghaleMarkaze2Sanavat(strLastYear)
        Dim Class1 As New Class1
        Dim i As Long
        Dim dtTB As New DataTable
        Dim NumberRows As Long
        Dim sqlConSanavat As New SqlConnection
        Dim sqlComSanavat As New SqlCommand
        Dim sqlApSanavat As New SqlDataAdapter
        Dim strSql As String
        '////////////////////////////////////
        sqlConSanavat.ConnectionString = gstrConnectionBastan1 & "Sanavat" & gstrConnectionBastan2
        Using sqlConSanavat
            sqlConSanavat.Open()
            sqlComSanavat.Connection = sqlConSanavat
            sqlApSanavat.SelectCommand = sqlComSanavat
            dtTB = Class1.gdtTbBastan("Mali" & strLastYear, "Select * from tblMarkaz2")
            NumberRows = dtTB.Rows.Count
            ' With an empty source table NumberRows - 1 is -1, so the loop body never runs and
            ' nothing is inserted.
            For i = 0 To NumberRows - 1
                With dtTB.Rows(i)
                    ' Every value is sent as a quoted string literal, so SQL Server must convert
                    ' it to the column's type.
                    strSql = "Insert Into tblMarkaz2 (fldCode,fldSharh) Values('" & SqlText(.Item("fldCode")) &
                    "','" & SqlText(.Item("fldSharh")) & "')"
                    sqlApSanavat.SelectCommand.CommandText = strSql
                    sqlApSanavat.SelectCommand.ExecuteNonQuery()
                End With
            Next
        End Using
    End Sub

    ''' <summary>
    ''' strSql is the OLE DB query run against the workbook at strAdress. On any error the
    ''' message is shown and the table is returned as it stands, possibly empty, so callers get no
    ''' exception.
    ''' </summary>
    Public Function bindExcell(ByVal strAdress As String, ByVal strSql As String) As DataTable
        Dim pcn As OleDb.OleDbConnection
        Dim pdap1 As OleDb.OleDbDataAdapter
        Dim dtbl As New DataTable
        Try
            pcn = New OleDb.OleDbConnection
            ' The data source is the workbook path, and the extended properties tell the provider
            ' to read it as an Excel workbook.
            pcn.ConnectionString = "provider=Microsoft.ACE.OLEDB.12.0;data source=" & strAdress & ";extended properties=excel 8.0;"
            pdap1 = New OleDb.OleDbDataAdapter(strSql, pcn)
            pcn.Open()
            pdap1.Fill(dtbl)
            pcn.Close()
            bindExcell = dtbl
        Catch ex As Exception
            FMessegeBox.FarsiMessegeBox.Show(ex.Message, "نرم افزار حسابداری نمونه", FMessegeBoxButtons.OK, FMessegeBoxIcons.Error)
            ' The ?. operator skips Close when pcn was never assigned.
            pcn?.Close()
            bindExcell = dtbl
        End Try
    End Function

    ''' <summary>
    ''' Follows the same read-then-insert pattern as EnteghaleMarkaze2Sanavat, but for tblMarkaz1.
    ''' </summary>
    Private Sub EnteghaleMarkaze1Sanavat(strLastYear)
        Dim Class1 As New Class1
        Dim i As Long
        Dim dtTB As New DataTable
        Dim NumberRows As Long
        Dim sqlConSanavat As New SqlConnection
        Dim sqlComSanavat As New SqlCommand
        Dim sqlApSanavat As New SqlDataAdapter
        Dim strSql As String
        '////////////////////////////////////
        sqlConSanavat.ConnectionString = gstrConnectionBastan1 & "Sanavat" & gstrConnectionBastan2
        Using sqlConSanavat
            sqlConSanavat.Open()
            sqlComSanavat.Connection = sqlConSanavat
            sqlApSanavat.SelectCommand = sqlComSanavat
            dtTB = Class1.gdtTbBastan("Mali" & strLastYear, "Select * from tblMarkaz1")
            NumberRows = dtTB.Rows.Count
            For i = 0 To NumberRows - 1
                With dtTB.Rows(i)
                    strSql = "Insert Into tblMarkaz1 (fldCode,fldSharh) Values('" & SqlText(.Item("fldCode")) &
                    "','" & SqlText(.Item("fldSharh")) & "')"
                    sqlApSanavat.SelectCommand.CommandText = strSql
                    sqlApSanavat.SelectCommand.ExecuteNonQuery()
                End With
            Next
        End Using
    End Sub


    ''' <summary>
    ''' Copies tblTafzili row by row into Sanavat. All four columns are inserted as quoted literals.
    ''' </summary>
    Private Sub EnteghaleTafziliSanavat(strLastYear)
        Dim Class1 As New Class1
        Dim i As Long
        Dim dtTB As New DataTable
        Dim NumberRows As Long
        Dim sqlConSanavat As New SqlConnection
        Dim sqlComSanavat As New SqlCommand
        Dim sqlApSanavat As New SqlDataAdapter
        Dim strSql As String
        '////////////////////////////////////
        sqlConSanavat.ConnectionString = gstrConnectionBastan1 & "Sanavat" & gstrConnectionBastan2
        Using sqlConSanavat
            sqlConSanavat.Open()
            sqlComSanavat.Connection = sqlConSanavat
            sqlApSanavat.SelectCommand = sqlComSanavat
            dtTB = Class1.gdtTbBastan("Mali" & strLastYear, "Select * from tblTafzili")
            NumberRows = dtTB.Rows.Count
            For i = 0 To NumberRows - 1
                With dtTB.Rows(i)
                    strSql = "Insert Into tblTafzili (fldNoeHesab,fldSharheTafzili,fldCodeTafzili,fldCodeNoe) Values('" & SqlText(.Item("fldNoeHesab")) &
                    "','" & SqlText(.Item("fldSharheTafzili")) & "','" & SqlText(.Item("fldCodeTafzili")) & "','" & SqlText(.Item("fldCodeNoe")) & "')"
                    sqlApSanavat.SelectCommand.CommandText = strSql
                    sqlApSanavat.SelectCommand.ExecuteNonQuery()
                End With
            Next
        End Using
    End Sub

    ''' <summary>
    ''' tblPaye is never cleared. Its existing Sanavat rows are overwritten instead. Only the first
    ''' source row is used, so an empty source tblPaye makes Rows(0) throw.
    ''' </summary>
    Private Sub EnteghalePayeSanavat(strLastYear)
        Dim Class1 As New Class1
        Dim dttb As New DataTable
        '///////////////////////////////////////////
        dttb = Class1.gdtTbBastan("Mali" & strLastYear, "Select * from tblPaye")
        With dttb.Rows(0)
            ' The UPDATE has no WHERE clause, so every row of Sanavat's tblPaye gets these values.
            ' The "fldKOl" lookup still finds fldKol because DataTable column names are matched
            ' case-insensitively by default.
            Class1.gdtApBastan("Sanavat", "Update tblPaye Set fldKol='" & SqlText(.Item("fldKOl")) & "' ,fldMoin='" & SqlText(.Item("fldMoin")) &
             "',fldTafzili='" & SqlText(.Item("fldTafzili")) & "',fldMarkaz1='" & SqlText(.Item("fldMarkaz1")) & "',fldMarkaz2='" & SqlText(.Item("fldMarkaz2")) & "'")
        End With
    End Sub

    ''' <summary>
    ''' Copies tblKolMoin, including both centre columns, through one INSERT per source row.
    ''' </summary>
    Private Sub EnteghaleKolMoinSanavat(strLastYear)
        Dim Class1 As New Class1
        Dim i As Long
        Dim dtTB As New DataTable
        Dim NumberRows As Long
        Dim sqlConSanavat As New SqlConnection
        Dim sqlComSanavat As New SqlCommand
        Dim sqlApSanavat As New SqlDataAdapter
        Dim strSql As String
        '////////////////////////////////////
        sqlConSanavat.ConnectionString = gstrConnectionBastan1 & "Sanavat" & gstrConnectionBastan2
        Using sqlConSanavat
            sqlConSanavat.Open()
            sqlComSanavat.Connection = sqlConSanavat
            sqlApSanavat.SelectCommand = sqlComSanavat
            dtTB = Class1.gdtTbBastan("Mali" & strLastYear, "Select * from tblKolMoin")
            NumberRows = dtTB.Rows.Count
            For i = 0 To NumberRows - 1
                With dtTB.Rows(i)
                    strSql = "Insert Into tblKolMoin (fldCodeHesab,fldSharheHesab,fldNoeHesab,fldCodeNoeHesab,fldMarkazFirst,fldMarkazSecond) Values('" & SqlText(.Item("fldCodeHesab")) &
                      "','" & SqlText(.Item("fldSharheHesab")) & "','" & SqlText(.Item("fldNoeHesab")) & "','" & SqlText(.Item("fldCodeNoeHesab")) & "','" & SqlText(.Item("fldMarkazFirst")) & "','" & SqlText(.Item("fldMarkazSecond")) & "')"
                    sqlApSanavat.SelectCommand.CommandText = strSql
                    sqlApSanavat.SelectCommand.ExecuteNonQuery()
                End With
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Copies the year's documents except the opening and closing ones. It runs after
    ''' ClearInfoSanavat, which removed only this year's rows from Sanavat's tblSodooreSanad.
    ''' </summary>
    Private Sub EnteghaleAsnadSanavat(strLastYear)
        Dim ConLO As New SqlConnection
        Dim ConSanavat As New SqlConnection
        Dim ComLO As New SqlCommand
        Dim ComSanavat As New SqlCommand
        Dim ApLO As New SqlDataAdapter
        Dim ApSanavat As New SqlDataAdapter
        Dim dtLO As New DataTable
        Dim strConnection As String
        Dim NumLastYear As Long
        '///////////////////////////////////////////////////
        ConSanavat.ConnectionString = gstrConnectionBastan1 & "Sanavat" & gstrConnectionBastan2
        Using ConSanavat
            ConSanavat.Open()
            ' CLng throws on non-numeric input. For "1401" the source database is "Mali1401".
            NumLastYear = CLng(strLastYear)
            strConnection = gstrConnectionBastan1 & "Mali" & NumLastYear & gstrConnectionBastan2
            If ConLO.State = ConnectionState.Open Then ConLO.Close()
            ConLO.ConnectionString = strConnection
            ConLO.Open()
            ComLO.Connection = ConLO
            ApLO.SelectCommand = ComLO
            ' Each ShomareEftetahieEftetahie call opens its own connection to the same year's
            ' database and reads one column of tblControlPanel. The returned values are
            ' concatenated into the query without quotes.
            ApLO.SelectCommand.CommandText = "Select * from tblSodooreSanad" & " Where fldSanad<>" & ShomareEftetahieEftetahie(NumLastYear, "fldShomareEftetahie") & " And fldSanad<>" & ShomareEftetahieEftetahie(NumLastYear, "fldShomareEkhtetamie")
            dtLO.Clear()
            ApLO.Fill(dtLO)
            ' The source rows are fully in memory, so the source connection can close before any
            ' insert runs.
            ConLO.Close()
            '**************************************************************************
            Dim NumberRows As Long
            For NumberRows = 0 To dtLO.Rows.Count - 1
                ComSanavat.Connection = ConSanavat
                ApSanavat.SelectCommand = ComSanavat
                With dtLO.Rows(NumberRows)
                    ' All twenty columns, fldSanadGhadim included, are copied as quoted literals,
                    ' so the target keeps the source fldYear. That matters because the next run's
                    ' delete matches on fldYear.
                    ApSanavat.SelectCommand.CommandText = "Insert into tblSodooreSanad" &
            " ( fldSanad, fldDay," &
            "fldMonth, fldYear, fldCodeKol, fldCodeMoin, fldCodeTafzili, fldCodeMarkaz1 ," &
            " fldCodeMarkaz2, fldBedehkar, fldBestankar, fldRadif, fldCodeSharh, fldDate, " &
            "fldSharh, fldMoinKamel, fldCodeNoeTafzili, fldGhateiMovaghat, fldGhateiDaem, fldSanadGhadim)" &
            " Values (" &
            "'" & SqlText(.Item("fldSanad")) & "', " & "'" & SqlText(.Item("fldDay")) & "','" & SqlText(.Item("fldMonth")) & "','" & SqlText(.Item("fldYear")) & "'," & "'" & SqlText(.Item("fldCodeKol")) & "','" & SqlText(.Item("fldCodeMoin")) & "','" & SqlText(.Item("fldCodeTafzili")) & "'" & ",'" & SqlText(.Item("fldCodeMarkaz1")) & "','" & SqlText(.Item("fldCodeMarkaz2")) & "','" & SqlText(.Item("fldBedehkar")) &
            "'," & "'" & SqlText(.Item("fldBestankar")) & "','" & SqlText(.Item("fldRadif")) & "','" & SqlText(.Item("fldCodeSharh")) &
            "'," & "'" & SqlText(.Item("fldDate")) & "','" & SqlText(.Item("fldSharh")) & "','" & SqlText(.Item("fldMoinKamel")) &
            "'," & "'" & SqlText(.Item("fldCodeNoeTafzili")) & "','" & SqlText(.Item("fldGhateiMovaghat")) & "','" & SqlText(.Item("fldGhateiDaem")) & "'," & "'" & SqlText(.Item("fldSanadGhadim")) & "')"
                    ApSanavat.SelectCommand.ExecuteNonQuery()
                End With
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Returns the value of the column named by strNameField, as Object, from the first row of
    ''' tblControlPanel in the year's database. An empty control table makes Rows(0) throw.
    ''' </summary>
    Public Function ShomareEftetahieEftetahie(Sal, strNameField)
        Dim ComBastan As New SqlClient.SqlCommand
        Dim dtBastan As New DataTable
        Dim ApBastan As New SqlClient.SqlDataAdapter
        Dim Con1 As New SqlClient.SqlConnection
        Dim strConMali As String
        strConMali = gstrConnectionBastan1 & "Mali" & Sal & gstrConnectionBastan2
        Con1.ConnectionString = strConMali
        Con1.Open()
        ComBastan.Connection = Con1
        ApBastan.SelectCommand = ComBastan
        ApBastan.SelectCommand.CommandText = "Select * from tblControlPanel"
        ApBastan.Fill(dtBastan)
        Con1.Close()
        With dtBastan.Rows(0)
            ShomareEftetahieEftetahie = .Item(strNameField)
        End With
    End Function

    ''' <summary>
    ''' Only documents whose fldYear equals strLastYear are deleted, so other years' documents in
    ''' Sanavat stay. The four lookup tables are emptied completely because they are refilled in
    ''' full from the source year.
    ''' </summary>
    Private Sub ClearInfoSanavat(strLastYear)
        Dim Class1 As New Class1
        Class1.gdtApBastan("Sanavat", "Delete from tblSodooreSanad" & " Where fldYear='" & SqlText(strLastYear) & "'")
        Class1.gdtApBastan("Sanavat", "Delete from tblKolMoin")
        Class1.gdtApBastan("Sanavat", "Delete from tblMarkaz1")
        Class1.gdtApBastan("Sanavat", "Delete from tblMarkaz2")
        Class1.gdtApBastan("Sanavat", "Delete from tblTafzili")
    End Sub

    ''' <summary>
    ''' The statement runs through ExecuteNonQuery on the adapter's select command, so no rows are
    ''' read. Callers in this class use the method only for its side effect.
    ''' </summary>
    Public Function gdtApBastan(NameDatatabase, strSql) As SqlClient.SqlDataAdapter
        Dim Con1 As New System.Data.SqlClient.SqlConnection
        Dim Com As New System.Data.SqlClient.SqlCommand
        Dim MdtAp As New System.Data.SqlClient.SqlDataAdapter
        Con1.ConnectionString = gstrConnectionBastan1 & NameDatatabase & gstrConnectionBastan2
        Con1.Open()
        Com.Connection = Con1
        MdtAp.SelectCommand = Com
        MdtAp.SelectCommand.CommandText = strSql
        MdtAp.SelectCommand.ExecuteNonQuery()
        Con1.Close()
    End Function

    ''' <summary>
    ''' An open connection cannot take a new ConnectionString, so mCon is closed before the
    ''' assignment. Connect puts a fresh command on MdtAp, so callers must set CommandText only
    ''' after calling it.
    ''' </summary>
    Private Sub Connect()
        Dim cmd As New SqlCommand

        If mCon.State = ConnectionState.Open Then mCon.Close()
        mCon.ConnectionString = GstrConnection
        If mCon.State = ConnectionState.Closed Then mCon.Open()

        cmd.Connection = mCon
        MdtAp.SelectCommand = cmd
    End Sub

    ''' <summary>
    ''' Calls Connect, sets the query text and fills a new table. Fill leaves an already open
    ''' connection open, so mCon is closed explicitly afterwards.
    ''' </summary>
    Public Function GDtTB(strSql) As DataTable
        Dim DTTb As New DataTable

        Connect()
        MdtAp.SelectCommand.CommandText = strSql
        MdtAp.Fill(DTTb)
        mCon.Close()
        Return DTTb
    End Function

    ''' <summary>
    ''' Uses its own command on mCon rather than MdtAp's, and runs the statement with no result set
    ''' before closing mCon.
    ''' </summary>
    Public Sub gAp(strSql)
        Dim ApSql As New SqlDataAdapter
        Dim ComSql As New SqlCommand
        Connect()
        ComSql.Connection = mCon
        ApSql.SelectCommand = ComSql
        ApSql.SelectCommand.CommandText = strSql
        ApSql.SelectCommand.ExecuteNonQuery()
        mCon.Close()
    End Sub

End Class
