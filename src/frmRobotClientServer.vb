' Copies sales invoices that a branch database has not yet sent into the main database, and links
' the two copies by number. The branch connection string is typed into a text box, kept in
' My.Settings between runs, and masked until the group box has been clicked four times. The
' transfer button reads each unsent invoice header, its lines, and any receipt with its cheques
' from the branch, and packs the lines and cheques into DataTables. It hands them, with the
' receipt amounts, to the InsertInfoForoosh stored procedure over clsTools.gstrConnection. The
' number that procedure returns is written back on both sides, so an invoice that has been linked
' is not selected again; two shared helpers also build and run stored-procedure commands from
' parallel lists.
Imports System.Data.SqlClient
Imports FMessegeBox

Public Class frmRobotClientServer
    ''' <summary>
    ''' Reveals the branch connection string after repeated clicks, using the group box's Tag as a
    ''' click counter.
    ''' </summary>
    Private Sub gbLogin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles gbLogin.Click
        gbLogin.Tag += 1
        ' The test is for equality with 4, so later clicks leave the text unmasked and nothing in
        ' this form masks it again.
        If gbLogin.Tag = 4 Then txtConnectionClient.PasswordChar = ""
    End Sub
    Function LoadDaryaft()

    End Function

    ''' <summary>
    ''' Runs the named stored procedure over clsTools.gstrConnection and returns its rows as a
    ''' DataTable. Input and output parameters are built from parallel lists in the same way as in
    ''' ExecuteStore. Only the table is returned, and the command is not.
    ''' </summary>
    Public Shared Function ExecuteStoreDT(ByVal nameStore As String, ByVal ShomareMoshtari As String, ByVal paramsNames As List(Of String), ByVal paramsValues As List(Of Object), ByVal outs As List(Of String), ByVal sqlDbTypes As List(Of Tuple(Of SqlDbType, Integer))) As DataTable
        Dim ConStore As New SqlClient.SqlConnection
        Dim RdrStore As SqlClient.SqlDataReader
        Dim CmdStore As New SqlClient.SqlCommand
        Dim DtTemp As New DataTable
        Dim StrConLocal = New clsTools().gstrConnection

        ' The text "No Result" from gstrConnection is treated as having no connection, and the
        ' empty table is returned without touching the database.
        If Not StrConLocal = "No Result" Then
            ConStore.ConnectionString = StrConLocal
            CmdStore.Connection = ConStore
            CmdStore.CommandType = CommandType.StoredProcedure
            ' paramsValues is read by the same index as paramsNames, so it must hold at least as
            ' many items or the indexer throws; a Nothing list of names adds no inputs.
            If paramsNames IsNot Nothing Then
                For idx As Integer = 0 To paramsNames.Count - 1
                    Dim name = paramsNames(idx)
                    Dim value = paramsValues(idx)
                    CmdStore.Parameters.AddWithValue(name, value)
                Next
            End If
            ' Each output name is paired by index with a (type, size) tuple. For example, outs
            ' {"@Result"} with sqlDbTypes {(NVarChar, 25)} adds an output parameter @Result of
            ' NVarChar(25). sqlDbTypes must be at least as long as outs.
            If outs IsNot Nothing Then
                For idx As Integer = 0 To outs.Count - 1
                    Dim name = outs(idx)
                    Dim dbType As SqlDbType = sqlDbTypes(idx).Item1

                    CmdStore.Parameters.Add(name, dbType)
                    CmdStore.Parameters(name).Direction = ParameterDirection.Output
                    CmdStore.Parameters(name).Size = sqlDbTypes(idx).Item2
                Next
            End If

            ' The timeout is in seconds, so a procedure may run up to four minutes before the call
            ' throws.
            CmdStore.CommandTimeout = 240
            CmdStore.CommandText = nameStore
            ConStore.Open()
            RdrStore = CmdStore.ExecuteReader
            ' Load pulls the result rows into DtTemp before the connection is closed; after the
            ' close, the reader can no longer be read.
            DtTemp.Load(RdrStore)
            ConStore.Close()

            Return DtTemp
        Else
            ' With no connection, the table has no columns and no rows.
            Return DtTemp

        End If
    End Function
    ''' <summary>
    ''' Builds and runs the named stored procedure without reading rows, then returns the command
    ''' itself so the caller can read output parameter values after the call. Inputs come from
    ''' paramsNames and paramsValues by index, and outputs from outs with the sizes in sqlDbTypes.
    ''' </summary>
    Public Shared Function ExecuteStore(ByVal nameStore As String, ByVal ShomareMoshtari As String, ByVal paramsNames As List(Of String), ByVal paramsValues As List(Of Object), ByVal outs As List(Of String), ByVal sqlDbTypes As List(Of Tuple(Of SqlDbType, Integer))) As SqlCommand
        Dim ConStore As New SqlClient.SqlConnection
        Dim CmdStore As New SqlClient.SqlCommand
        Dim StrConLocal = New clsTools().gstrConnection

        ' When gstrConnection returns "No Result", the command is returned without a connection,
        ' parameters or text, and it is never executed.
        If Not StrConLocal = "No Result" Then
            ConStore.ConnectionString = StrConLocal
            CmdStore.Connection = ConStore
            CmdStore.CommandType = CommandType.StoredProcedure
            If paramsNames IsNot Nothing Then
                For idx As Integer = 0 To paramsNames.Count - 1
                    Dim name = paramsNames(idx)
                    Dim value = paramsValues(idx)
                    CmdStore.Parameters.AddWithValue(name, value)
                Next
            End If
            If outs IsNot Nothing Then
                For idx As Integer = 0 To outs.Count - 1
                    Dim name = outs(idx)
                    Dim dbType As SqlDbType = sqlDbTypes(idx).Item1

                    CmdStore.Parameters.Add(name, dbType)
                    CmdStore.Parameters(name).Direction = ParameterDirection.Output
                    CmdStore.Parameters(name).Size = sqlDbTypes(idx).Item2
                Next
            End If

            CmdStore.CommandTimeout = 240
            CmdStore.CommandText = nameStore
            ConStore.Open()
            ' Output values are filled in once ExecuteNonQuery returns, so they stay readable on
            ' the returned command after the close below. For example, with outs {"@Result"}, the
            ' caller reads Parameters("@Result").Value.
            CmdStore.ExecuteNonQuery()
            ConStore.Close()
        End If

        Return CmdStore

    End Function

    ''' <summary>
    ''' Transfers every branch invoice not yet linked to the main database, one invoice at a time.
    ''' Each one commits on its own, so a stop part way leaves earlier invoices already inserted and
    ''' marked.
    ''' </summary>
    Private Sub btnEnteghal_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEnteghal.Click
        Dim db As New Class1
        Dim strConnectionClient As String = txtConnectionClient.Text
        Dim strDateFactor As String
        Dim lngShomareDaryaft, rowSanadServer, rowSanad, lngDateFactor, lngDateSanad, HasShomareCheck, lngMablaghCheckHa As Long
        Dim lngMablaghNaghdDaryaft, lngMablaghBankDaryaft, lngMablaghBankDaryaft2, lngMablaghBankDaryaft3, lngMablaghTakhfifDaryaft, lngMablaghCheckDaryaft As Decimal
        Dim strSharheSandogh, strMoinSandogh, strSharheBank, strMoinBank, strSharheBank2, strMoinBank2, strSharheBank3, strMoinBank3, strSharheCheck, strSharheTakhfif, strCodeVasete, strNoeKhata, ShalShomareFactor, ShalCodeFactor As String
        Dim lstCheckDaryafti As New List(Of ShowCheckDaryaftiResult)
        Dim dbClient As New clsConnectionDynamic
        Dim db2 As New renteTradbDataContext
        Dim tools As New clsTools

        Dim GtblForooshe As New DataTable

        ' A null fldShomareFactorServer marks an invoice the main database hasn't confirmed yet;
        ' the write-back near the end of the loop fills it in.
        GtblForooshe = dbClient.GDtTB("SELECT ID, fldShomareFactorForoosh, fldShomareSanad, fldDate, fldSharhFactor, fldCodeVasete, fldCodeVasete2, fldShomareFactorServer, fldShomareFactorClient FROM tblForoosh Where fldShomareFactorServer Is NUll", strConnectionClient)

        rowSanadServer = GtblForooshe.Rows.Count
        For rowSanad = 0 To rowSanadServer - 1
            ' An invoice without a receipt takes no amounts, cheques or accounts from the invoice before it.
            lngMablaghNaghdDaryaft = 0 : lngMablaghBankDaryaft = 0 : lngMablaghBankDaryaft2 = 0 : lngMablaghBankDaryaft3 = 0 : lngMablaghTakhfifDaryaft = 0 : lngMablaghCheckHa = 0 : HasShomareCheck = 0
            strMoinSandogh = "" : strMoinBank = "" : strMoinBank2 = "" : strMoinBank3 = ""

            ' fldDate must not be null here, because a DBNull can't be assigned to a String and
            ' the handler would throw.
            strDateFactor = GtblForooshe.Rows(rowSanad).Item("fldDate")
            strDateFactor = strDateFactor.Replace("_", "")

            ' Underscores are stripped before parsing, so "12_34_56" becomes 123456. If what
            ' remains isn't a whole number, TryParse leaves lngDateFactor at 0.
            Long.TryParse(strDateFactor, lngDateFactor)


            ' Both numbers must be present and numeric, or CLng throws and the transfer stops at
            ' this invoice.
            Dim lngShomareSanad As Long = CLng(GtblForooshe.Rows(rowSanad).Item("fldShomareSanad"))
            Dim lngShomareFactorForoosh As Long = CLng(GtblForooshe.Rows(rowSanad).Item("fldShomareFactorForoosh"))

            Dim FactorPurchaseIndexDetail As Long = -1
            ' SingleOrDefault gives Nothing when no receipt row has this document number, and
            ' throws if more than one row has it.
            Dim rowDaryaft = (From f In db2.tblDaryafts Where f.fldShomareSanad = lngShomareSanad).SingleOrDefault()
            If rowDaryaft IsNot Nothing Then
                lstCheckDaryafti.Clear()
                lstCheckDaryafti = db2.ShowCheckDaryafti(CStr(lngShomareSanad)).ToList()
            End If

            Try
                ' No matching receipt row, or a null number, falls into the Catch and gives 0,
                ' which skips both the receipt procedure and the cheque read below.
                lngShomareDaryaft = dbClient.GDtTB("Select fldShomareDaryaft from tblDaryaft where fldShomareSanad =" & lngShomareSanad, strConnectionClient).Rows(0).Item("fldShomareDaryaft")

            Catch ex As Exception
                lngShomareDaryaft = 0
            End Try


            Dim CmdStore As New SqlClient.SqlCommand
            Dim Con As New SqlClient.SqlConnection
            ' The connection is opened here, and the Finally after ExecuteNonQuery closes it even
            ' when the procedure fails; the exception still ends the whole handler.
            If lngShomareDaryaft > 0 Then

                Con.ConnectionString = strConnectionClient
                CmdStore.Connection = Con
                CmdStore.CommandType = CommandType.StoredProcedure
                Con.Open()

                CmdStore.Parameters.AddWithValue("@ShomareDaryaft", lngShomareDaryaft)
                CmdStore.Parameters.AddWithValue("@TypeDaryaft", "daryaft")
                CmdStore.Parameters.Add("@ShomareSanad", SqlDbType.NVarChar, 50)
                CmdStore.Parameters("@ShomareSanad").Direction = ParameterDirection.Output
                CmdStore.Parameters.Add("@DateDaryaft", SqlDbType.Int)
                CmdStore.Parameters("@DateDaryaft").Direction = ParameterDirection.Output
                CmdStore.Parameters.Add("@CodeTafzili", SqlDbType.NVarChar, 10)
                CmdStore.Parameters("@CodeTafzili").Direction = ParameterDirection.Output
                CmdStore.Parameters.Add("@SharheKol", SqlDbType.NVarChar, 200)
                CmdStore.Parameters("@SharheKol").Direction = ParameterDirection.Output
                CmdStore.Parameters.Add("@Naghd", SqlDbType.Decimal)
                CmdStore.Parameters("@Naghd").Direction = ParameterDirection.Output
                CmdStore.Parameters.Add("@CodeMoinSandoogh", SqlDbType.NVarChar, 10)
                CmdStore.Parameters("@CodeMoinSandoogh").Direction = ParameterDirection.Output
                CmdStore.Parameters.Add("@SNaghd", SqlDbType.NVarChar, 200)
                CmdStore.Parameters("@SNaghd").Direction = ParameterDirection.Output
                CmdStore.Parameters.Add("@Bank", SqlDbType.Decimal)
                CmdStore.Parameters("@Bank").Direction = ParameterDirection.Output
                CmdStore.Parameters.Add("@CodeMoinBank", SqlDbType.NVarChar, 10)
                CmdStore.Parameters("@CodeMoinBank").Direction = ParameterDirection.Output
                CmdStore.Parameters.Add("@SBank", SqlDbType.NVarChar, 200)
                CmdStore.Parameters("@SBank").Direction = ParameterDirection.Output
                CmdStore.Parameters.Add("@Bank2", SqlDbType.Decimal)
                CmdStore.Parameters("@Bank2").Direction = ParameterDirection.Output
                CmdStore.Parameters.Add("@CodeMoinBank2", SqlDbType.NVarChar, 10)
                CmdStore.Parameters("@CodeMoinBank2").Direction = ParameterDirection.Output
                CmdStore.Parameters.Add("@SBank2", SqlDbType.NVarChar, 200)
                CmdStore.Parameters("@SBank2").Direction = ParameterDirection.Output
                CmdStore.Parameters.Add("@Bank3", SqlDbType.Decimal)
                CmdStore.Parameters("@Bank3").Direction = ParameterDirection.Output
                CmdStore.Parameters.Add("@CodeMoinBank3", SqlDbType.NVarChar, 10)
                CmdStore.Parameters("@CodeMoinBank3").Direction = ParameterDirection.Output
                CmdStore.Parameters.Add("@SBank3", SqlDbType.NVarChar, 200)
                CmdStore.Parameters("@SBank3").Direction = ParameterDirection.Output
                CmdStore.Parameters.Add("@MablaghCheck", SqlDbType.Decimal)
                CmdStore.Parameters("@MablaghCheck").Direction = ParameterDirection.Output
                CmdStore.Parameters.Add("@SCheck", SqlDbType.NVarChar, 200)
                CmdStore.Parameters("@SCheck").Direction = ParameterDirection.Output
                CmdStore.Parameters.Add("@Takhfif", SqlDbType.Decimal)
                CmdStore.Parameters("@Takhfif").Direction = ParameterDirection.Output
                CmdStore.Parameters.Add("@STakhfif", SqlDbType.NVarChar, 200)
                CmdStore.Parameters("@STakhfif").Direction = ParameterDirection.Output
                CmdStore.Parameters.Add("@CodeVasete", SqlDbType.NVarChar, 20)
                CmdStore.Parameters("@CodeVasete").Direction = ParameterDirection.Output

                CmdStore.Parameters.Add("@NoeKhata", SqlDbType.NVarChar, 30)
                CmdStore.Parameters("@NoeKhata").Direction = ParameterDirection.Output

                CmdStore.CommandText = "ShowDaryaftInfoChandBank"
                Try
                    CmdStore.ExecuteNonQuery()
                Finally
                    Con.Close()
                End Try
                ' Numeric outputs pass through ToString before landing in Long or Decimal
                ' variables, so the procedure must return a value for each of them. A null gives
                ' empty text, which won't convert.
                lngDateSanad = CmdStore.Parameters("@DateDaryaft").Value.ToString
                strSharheSandogh = CmdStore.Parameters("@CodeTafzili").Value.ToString
                ShalCodeFactor = CmdStore.Parameters("@SharheKol").Value.ToString
                lngMablaghNaghdDaryaft = CmdStore.Parameters("@Naghd").Value.ToString
                strMoinSandogh = CmdStore.Parameters("@CodeMoinSandoogh").Value.ToString
                ShalShomareFactor = CmdStore.Parameters("@SNaghd").Value.ToString
                lngMablaghBankDaryaft = CmdStore.Parameters("@Bank").Value.ToString
                strMoinBank = CmdStore.Parameters("@CodeMoinBank").Value.ToString
                strSharheBank = CmdStore.Parameters("@SBank").Value.ToString
                lngMablaghBankDaryaft2 = CmdStore.Parameters("@Bank2").Value.ToString
                strMoinBank2 = CmdStore.Parameters("@CodeMoinBank2").Value.ToString
                strSharheBank2 = CmdStore.Parameters("@SBank2").Value.ToString
                lngMablaghBankDaryaft3 = CmdStore.Parameters("@Bank3").Value.ToString
                strMoinBank3 = CmdStore.Parameters("@CodeMoinBank3").Value.ToString
                strSharheBank3 = CmdStore.Parameters("@SBank3").Value.ToString
                lngMablaghCheckDaryaft = CmdStore.Parameters("@MablaghCheck").Value.ToString
                strSharheCheck = CmdStore.Parameters("@SCheck").Value.ToString
                lngMablaghTakhfifDaryaft = CmdStore.Parameters("@Takhfif").Value.ToString
                strSharheTakhfif = CmdStore.Parameters("@STakhfif").Value.ToString
                strCodeVasete = CmdStore.Parameters("@CodeVasete").Value.ToString
                strNoeKhata = CmdStore.Parameters("@NoeKhata").Value.ToString

            End If


            ' These descriptions are Nothing until a receipt has set them, and they are swapped
            ' for empty text so each bank description parameter below gets a string.
            If strSharheBank Is Nothing Then strSharheBank = ""
            If strSharheBank2 Is Nothing Then strSharheBank2 = ""
            If strSharheBank3 Is Nothing Then strSharheBank3 = ""

            ' This table goes to the insert as a table-valued parameter. Such columns are matched
            ' by position, not by name, so the order here and in the Rows.Add below must match the
            ' server's table type.
            Dim GtblChekeDaryafti As New DataTable

            GtblChekeDaryafti.Columns.Add("ID")
            GtblChekeDaryafti.Columns.Add("fldShomareCheck")
            GtblChekeDaryafti.Columns.Add("fldSayand")
            GtblChekeDaryafti.Columns.Add("fldShaba")
            GtblChekeDaryafti.Columns.Add("fldShomareHesab")
            GtblChekeDaryafti.Columns.Add("fldDateSarResid")
            GtblChekeDaryafti.Columns.Add("fldCodeBank")
            GtblChekeDaryafti.Columns.Add("fldShobe")
            GtblChekeDaryafti.Columns.Add("fldSharheDaryaft")
            GtblChekeDaryafti.Columns.Add("fldMablagh")
            GtblChekeDaryafti.Columns.Add("fldCodeSahebeCheck")

            ' Line items for the insert, also matched by position: document and invoice numbers go
            ' in as 0, and the agent codes come from the invoice header rather than from each
            ' line.
            Dim GtblRizeForoosh As New DataTable

            GtblRizeForoosh.Columns.Add("fldShomareSanad")
            GtblRizeForoosh.Columns.Add("fldShomareFactor")
            GtblRizeForoosh.Columns.Add("fldCodeVasete")
            GtblRizeForoosh.Columns.Add("fldCodeVasete2")
            GtblRizeForoosh.Columns.Add("fldCodeTafsili")
            GtblRizeForoosh.Columns.Add("fldCodeUser")
            GtblRizeForoosh.Columns.Add("fldRadif")
            GtblRizeForoosh.Columns.Add("fldCodeAnbar")
            GtblRizeForoosh.Columns.Add("fldCodeKala")
            GtblRizeForoosh.Columns.Add("fldSharhKala")
            GtblRizeForoosh.Columns.Add("fldTedadCarton")
            GtblRizeForoosh.Columns.Add("fldTedadJoz")
            GtblRizeForoosh.Columns.Add("fldFeeJoz")
            GtblRizeForoosh.Columns.Add("fldFeeYekCarton")
            GtblRizeForoosh.Columns.Add("fldFeeKol")
            GtblRizeForoosh.Columns.Add("fldDarsadTakhfif")
            GtblRizeForoosh.Columns.Add("fldMablaghTakhfif")
            GtblRizeForoosh.Columns.Add("fldFeeVahed1BadAzTakhfif")
            GtblRizeForoosh.Columns.Add("fldFeeVahed2BadAzTakhfif")
            GtblRizeForoosh.Columns.Add("fldArzeshAfzode")
            GtblRizeForoosh.Columns.Add("fldFeeKolBadAzTakhfif")
            GtblRizeForoosh.Columns.Add("fldMablaghKhales")
            GtblRizeForoosh.Columns.Add("fldType")
            GtblRizeForoosh.Columns.Add("fldDate")
            GtblRizeForoosh.Columns.Add("fldTime")
            GtblRizeForoosh.Columns.Add("fldDateEngheza")
            GtblRizeForoosh.Columns.Add("fldEshantion")
            GtblRizeForoosh.Columns.Add("fldGheimatMasrafkonande")
            GtblRizeForoosh.Columns.Add("fldCodeMasterEshantion")


            Dim strCodeVaseteFactor As String = Nothing

            Try
                ' A null agent code can't be assigned to a String, so the Catch leaves it Nothing,
                ' and it becomes "0" below.
                strCodeVaseteFactor = GtblForooshe.Rows(rowSanad).Item("fldCodeVasete")
            Catch ex As Exception

            End Try

            Dim strCodeVasete2Factor As String = Nothing

            Try
                ' The second agent code gets no default and stays Nothing when null; Rows.Add then
                ' stores the column's default, which is empty.
                strCodeVasete2Factor = GtblForooshe.Rows(rowSanad).Item("fldCodeVasete2")
            Catch ex As Exception

            End Try

            If strCodeVaseteFactor Is Nothing Then strCodeVaseteFactor = "0"

            Dim strCodeSuperVizor As String
            Dim CodePoorsant As Integer

            ' With agent code "0", no lookup is made and the supervisor code is "0". Otherwise
            ' strCodeSuperVizor is passed to InfoPoorsantVizitor with the agent code, and whatever
            ' it holds afterwards goes to @fldCodeSuperVizor.
            If strCodeVaseteFactor <> "0" Then
                db2.InfoPoorsantVizitor(strCodeVaseteFactor, CodePoorsant, strCodeSuperVizor, CodePoorsant)
            Else
                strCodeSuperVizor = "0"
            End If
            Dim tbl = dbClient.GDtTB("SELECT       ID, fldShomareSanad, fldShomareFactor, fldCodeVasete, fldCodeTafsili, fldCodeUser, fldRadif, fldCodeAnbar, fldCodeKala, fldSharhKala, fldTedadCarton, fldTedadJoz, fldFeeJoz, fldFeeYekCarton, fldFeeKol, 
                         fldDarsadTakhfif, fldMablaghTakhfif, fldFeeVahed1BadAzTakhfif, fldFeeVahed2BadAzTakhfif, fldArzeshAfzode, fldFeeKolBadAzTakhfif, fldMablaghKhales, fldType, fldDate, fldTime, fldShomareEnteghal, fldShomareBargasht, 
                         fldDateEngheza, fldShomareAmani, fldDateUpdate, fldEshantion, fldGhymatMasrafkonande, fldCodeVasete2, fldCodeMasterEshantion
                    FROM            tblRizeForoosh
                    where fldShomareFactor=" & lngShomareFactorForoosh, strConnectionClient)
            Dim rowcnt = tbl.Rows.Count

            For rw = 0 To rowcnt - 1
                ' Each line keeps its own quantities and prices, but is stamped with type
                ' "Foroosh", the parsed invoice date, and the current time from tools.TimeNow.
                GtblRizeForoosh.Rows.Add(0, 0, strCodeVaseteFactor, strCodeVasete2Factor, tbl.Rows(rw).Item("fldCodeTafsili"), tbl.Rows(rw).Item("fldCodeUser"), tbl.Rows(rw).Item("fldRadif"), tbl.Rows(rw).Item("fldCodeAnbar"), tbl.Rows(rw).Item("fldCodeKala"), tbl.Rows(rw).Item("fldSharhKala"), tbl.Rows(rw).Item("fldTedadCarton"), tbl.Rows(rw).Item("fldTedadJoz"), tbl.Rows(rw).Item("fldFeeJoz"), tbl.Rows(rw).Item("fldFeeYekCarton"), tbl.Rows(rw).Item("fldFeeKol"), tbl.Rows(rw).Item("fldDarsadTakhfif"), tbl.Rows(rw).Item("fldMablaghTakhfif"), tbl.Rows(rw).Item("fldFeeVahed1BadAzTakhfif"), tbl.Rows(rw).Item("fldFeeVahed2BadAzTakhfif"), tbl.Rows(rw).Item("fldArzeshAfzode"), tbl.Rows(rw).Item("fldFeeKolBadAzTakhfif"), tbl.Rows(rw).Item("fldMablaghKhales"), "Foroosh", lngDateFactor, tools.TimeNow(), tbl.Rows(rw).Item("fldDateEngheza"), tbl.Rows(rw).Item("fldEshantion"), tbl.Rows(rw).Item("fldGhymatMasrafkonande"), tbl.Rows(rw).Item("fldCodeMasterEshantion"))
            Next


            If lngShomareDaryaft > 0 Then

                ' The result has eleven columns, with fldMablagh read twice, so it lines up by
                ' position with the eleven columns of GtblChekeDaryafti; only the first ten are
                ' copied.
                Dim tblCheckDaryafti As DataTable = dbClient.GDtTB("Select ID,fldShomareCheck,fldsayad,fldShaba,fldShomareHesab,fldDateSarResid,fldCodeBank,fldShobe,fldSharheDaryaft,fldMablagh,fldMablagh from tblCheckeDaryafti Where fldShomareDaryaft=" & lngShomareDaryaft, strConnectionClient)

                Dim intHasRowCheckDaryafti = tblCheckDaryafti.Rows.Count
                ' The cheque count goes to @intHasRowCheckDaryafti; it stays 0 for an invoice with
                ' no receipt, because of the reset at the top of the loop.
                HasShomareCheck = intHasRowCheckDaryafti
                For rdaryaft = 0 To intHasRowCheckDaryafti - 1
                    With tblCheckDaryafti.Rows(rdaryaft)
                        ' Slashes are removed and the rest is taken as a number, so "12/34/56"
                        ' becomes 123456.
                        Dim lngDateSarResid = Int(.Item("fldDateSarResid").ToString.Replace("/", ""))
                        ' Thousands separators are stripped from the amount, so "1,250,000"
                        ' becomes 1250000. The cheque owner column takes the first invoice line's
                        ' tafsili code, which needs at least one line.
                        GtblChekeDaryafti.Rows.Add(.Item("ID"), .Item("fldShomareCheck"), .Item("fldsayad"), .Item("fldShaba"), .Item("fldShomareHesab"), lngDateSarResid, .Item("fldCodeBank"), .Item("fldShobe"), .Item("fldSharheDaryaft"), CDec(.Item("fldMablagh").ToString.Replace(",", "")), tbl.Rows(0).Item("fldCodeTafsili"))
                        ' The Decimal sum is stored back in a Long, so any fraction is rounded at
                        ' each step.
                        lngMablaghCheckHa += CDec(.Item("fldMablagh").ToString.Replace(",", ""))
                    End With
                Next rdaryaft

            End If

            CmdStore = New SqlClient.SqlCommand
            Con = New SqlClient.SqlConnection
            ' Everything before this point reads from the branch through the connection string in
            ' the text box. The insert below writes to the main database through
            ' tools.gstrConnection.
            Con.ConnectionString = tools.gstrConnection

            CmdStore.Connection = Con
            CmdStore.CommandType = CommandType.StoredProcedure

            ' SUM over no lines gives NULL; the empty Catch blocks below then leave both totals at
            ' 0.
            Dim GtblSumFactor = dbClient.GDtTB("SELECT        SUM(fldArzeshAfzode) AS SumArzesh, SUM(fldFeeKolBadAzTakhfif) AS SumFactor
                        FROM            tblRizeForoosh
                        WHERE        fldShomareFactor =" & lngShomareFactorForoosh, strConnectionClient)

            Dim lngMablaghKolFactor As Long
            Dim lngArzeshAfzode As Long
            Try
                ' The Decimal sums are narrowed into Long variables, so fractional totals are
                ' rounded.
                lngMablaghKolFactor = GtblSumFactor.Rows(0).Item("SumFactor")
            Catch ex As Exception

            End Try

            Try
                lngArzeshAfzode = GtblSumFactor.Rows(0).Item("SumArzesh")
            Catch ex As Exception

            End Try

            ' @MultiFee always gets -1, and the invoice number, document number, agent codes and
            ' commissions are sent as fixed values. The real numbers come back from the procedure
            ' in @strResult.
            CmdStore.Parameters.AddWithValue("@typeNetwork", "yes")
            CmdStore.Parameters.AddWithValue("@flagForoosh", "insert")
            CmdStore.Parameters.AddWithValue("@MultiFee", FactorPurchaseIndexDetail)
            CmdStore.Parameters.AddWithValue("@dtCheckDaryafti", GtblChekeDaryafti)
            CmdStore.Parameters.AddWithValue("@intHasRowCheckDaryafti", HasShomareCheck)
            CmdStore.Parameters.AddWithValue("@lngMablaghKolCheckHa", lngMablaghCheckHa)
            CmdStore.Parameters.AddWithValue("@lngMablaghNaghdDaryaft", lngMablaghNaghdDaryaft)
            CmdStore.Parameters.AddWithValue("@lngMablaghBankDaryaft", lngMablaghBankDaryaft)
            CmdStore.Parameters.AddWithValue("@lngMablaghBankDaryaft2", lngMablaghBankDaryaft2)
            CmdStore.Parameters.AddWithValue("@lngMablaghBankDaryaft3", lngMablaghBankDaryaft3)
            CmdStore.Parameters.AddWithValue("@lngMablaghTakhfifDaryaft", lngMablaghTakhfifDaryaft)
            ' AddWithValue with a DataTable sends it as a structured table-valued parameter, just
            ' like @dtCheckDaryafti above.
            CmdStore.Parameters.AddWithValue("@dtForoosh", GtblRizeForoosh)
            CmdStore.Parameters.AddWithValue("@fldSharhfactor", "")
            CmdStore.Parameters.AddWithValue("@fldShomarefactor", 1)
            CmdStore.Parameters.AddWithValue("@fldShomaresanad", 100)
            CmdStore.Parameters.AddWithValue("@fldDate", lngDateFactor)
            ' The customer code is taken from the first invoice line, so an invoice with no lines
            ' throws here and stops the transfer.
            CmdStore.Parameters.AddWithValue("@fldCodeTafsili", tbl.Rows(0).Item("fldCodeTafsili"))
            Dim lngMablaghPorsantSuperVizor As Double = 0
            CmdStore.Parameters.AddWithValue("@fldCodeSuperVizor", strCodeSuperVizor)
            CmdStore.Parameters.AddWithValue("@lngMablaghPorsantSuperVizor", lngMablaghPorsantSuperVizor)
            CmdStore.Parameters.AddWithValue("@fldCodeVasete", "0")
            CmdStore.Parameters.AddWithValue("@fldCodeVasete2", "0")
            CmdStore.Parameters.AddWithValue("@lngMablaghPorsant", 0)
            CmdStore.Parameters.AddWithValue("@lngHazineHamlVaNaghl", 0)
            CmdStore.Parameters.AddWithValue("@lngArzeshAfzode", lngArzeshAfzode)
            CmdStore.Parameters.AddWithValue("@lngMablaghKolFactor", lngMablaghKolFactor)
            CmdStore.Parameters.AddWithValue("@lngCodeSandoghDaryaft", strMoinSandogh)
            CmdStore.Parameters.AddWithValue("@lngCodeBankDaryaft", strMoinBank)
            CmdStore.Parameters.AddWithValue("@lngCodeBankDaryaft2", strMoinBank2)
            CmdStore.Parameters.AddWithValue("@lngCodeBankDaryaft3", strMoinBank3)
            CmdStore.Parameters.AddWithValue("@ShomarePeigiri", "")
            CmdStore.Parameters.AddWithValue("@ShomarePeigiri2", "")
            CmdStore.Parameters.AddWithValue("@ShomarePeigiri3", "")
            CmdStore.Parameters.AddWithValue("@strSharhNaghd", "")
            CmdStore.Parameters.AddWithValue("@strSharhBank", strSharheBank)
            CmdStore.Parameters.AddWithValue("@strSharhBank2", strSharheBank2)
            CmdStore.Parameters.AddWithValue("@strSharhBank3", strSharheBank3)
            CmdStore.Parameters.AddWithValue("@strSharhCheck", "")
            CmdStore.Parameters.AddWithValue("@strSharhTakhfif", "")
            CmdStore.Parameters.AddWithValue("@strSharhKoli", "")
            Try
                CmdStore.Parameters.AddWithValue("@ShomarePishfactor", 0)
            Catch ex As Exception
                CmdStore.Parameters.AddWithValue("@ShomarePishfactor", 0)
                FarsiMessegeBox.Show("خطا در اتصال پیش فاکتور به فاکتور", "نرم افزار حسابداری نمونه", FMessegeBoxButtons.OK, FMessegeBoxIcons.Error)
            End Try
            ' @strResult carries either the main database's invoice number or the text "error";
            ' @strResult2 is read into SandogRec.
            CmdStore.Parameters.Add("@strResult", SqlDbType.NVarChar, 25)
            CmdStore.Parameters.Add("@strResult2", SqlDbType.NVarChar, 25)
            CmdStore.Parameters("@strResult").Direction = ParameterDirection.Output
            CmdStore.Parameters("@strResult2").Direction = ParameterDirection.Output
            CmdStore.Parameters.AddWithValue("@flagInsert", "no")
            CmdStore.CommandText = "InsertInfoForoosh"
            Con.Open()
            Try
                CmdStore.ExecuteNonQuery()
            Finally
                Con.Close()
            End Try
            Dim strShomareFactorServer = CmdStore.Parameters("@strResult").Value.ToString
            Dim SandogRec = CmdStore.Parameters("@strResult2").Value.ToString

            CmdStore.Parameters.Clear()

            ' Only a numeric result links the two copies; anything else leaves
            ' fldShomareFactorServer null, so the invoice is picked up again on the next transfer.
            If IsNumeric(strShomareFactorServer) Then
                Dim lngShomareFactorServer As Long = CLng(strShomareFactorServer)
                ' The statement passed to Class1.GAp writes the branch number into the row
                ' numbered with the returned server number. The statement sent through dbClient
                ' with the text-box connection stamps the server number on the branch row, which
                ' takes it out of the selection above.
                db.GAp("update tblForoosh set fldShomareFactorClient=" & lngShomareFactorForoosh & " Where fldShomareFactorForoosh=" & lngShomareFactorServer)
                dbClient.GAp("update tblForoosh set fldShomareFactorServer=" & lngShomareFactorServer & " Where fldShomareFactorForoosh=" & lngShomareFactorForoosh, strConnectionClient)
            End If

            ' On "error" the handler returns at once: the remaining invoices aren't attempted, and
            ' no summary message is shown.
            If strShomareFactorServer = "error" Then
                FarsiMessegeBox.Show("خطا در عملیات ذخیره سازی", "نرم افزار حسابداری نمونه", FMessegeBoxButtons.OK, FMessegeBoxIcons.Error)
                Exit Sub
            End If
        Next
        ' The message depends only on whether any invoice was selected at the start, not on how
        ' many were linked.
        If rowSanadServer > 0 Then
            FarsiMessegeBox.Show("انتقال فاکتورها انجام شد", "نرم افزار حسابداری نمونه", FMessegeBoxButtons.OK, FMessegeBoxIcons.Information)
        Else
            FarsiMessegeBox.Show("اطلاعاتی جهت انتقال وجود ندارد", "نرم افزار حسابداری نمونه", FMessegeBoxButtons.OK, FMessegeBoxIcons.Error)
        End If
    End Sub
    Private Sub txtConnectionClient_TextChanged(sender As Object, e As EventArgs) Handles txtConnectionClient.TextChanged
    End Sub
    Private Sub txtConnectionClient_Leave(sender As Object, e As EventArgs) Handles txtConnectionClient.Leave
        ' Saving on Leave keeps the connection string for the next run, where the Load handler
        ' restores it.
        My.Settings.connectionClientOffLinetransfer = txtConnectionClient.Text
        My.Settings.Save()
    End Sub
    Private Sub frmRobotClientServer_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' An empty stored setting leaves whatever the text box already holds.
        If My.Settings.connectionClientOffLinetransfer <> "" Then

            txtConnectionClient.Text = My.Settings.connectionClientOffLinetransfer

        End If
    End Sub
End Class
