Imports rentetra

''' <summary>The windows and classes that work on the database, end to end.</summary>
<Collection("App")>
Public Class DatabaseJobTests
    ''' <summary>
    ''' Class1 on the main catalog is used to seed rows before each window opens and to check what
    ''' the window saved.
    ''' </summary>
    Private ReadOnly db As New Class1

    ''' <summary>
    ''' Acts as a user's typing: selects the cell, opens its editor, replaces the editor's text and
    ''' ends the edit, so the grid commits the value and the form's handlers for a finished edit
    ''' run.
    ''' </summary>
    Private Shared Sub Type(grid As DataGridView, row As Integer, column As String, text As String)
        grid.CurrentCell = grid.Rows(row).Cells(column)
        grid.BeginEdit(True)
        grid.EditingControl.Text = text
        grid.EndEdit()
    End Sub

    <Fact>
    Public Sub ExcludedBankAccountsAreListedAddedEditedAndDeleted()
        db.gAp("INSERT INTO smsBankExcept (fldShomareHesab) VALUES ('1001')")
        Using form As New frmsmsBankExcept
            form.Show()
            ' The row inserted before Show already appears, so the grid is filled when the form
            ' loads.
            Assert.Equal("1001", form.dg.Rows(0).Cells("colShomareHesab").Value)
            ' Typing into the grid's new row adds a second account after 1001.
            Type(form.dg, form.dg.NewRowIndex, "colShomareHesab", "2002")
            Assert.Equal({"1001", "2002"}, form.dg.Rows.Cast(Of DataGridViewRow)().Where(Function(r) Not r.IsNewRow).Select(Function(r) r.Cells("colShomareHesab").Value))
            ' An edit of an existing row updates it rather than adding another.
            Type(form.dg, 0, "colShomareHesab", "3003")
            ' ORDER BY id keeps 3003 first, which shows that the first row's id was kept when it
            ' was updated.
            Assert.Equal({"3003", "2002"}, db.GDtTB("SELECT fldShomareHesab FROM smsBankExcept ORDER BY id").Rows.Cast(Of DataRow)().Select(Function(r) r(0)))
            Type(form.dg, 1, "colShomareHesab", "IR-2002")
            ' A value with letters and a dash is saved as typed.
            Assert.Equal({"3003", "IR-2002"}, db.GDtTB("SELECT fldShomareHesab FROM smsBankExcept ORDER BY id").Rows.Cast(Of DataRow)().Select(Function(r) r(0)))
            ' The current cell is moved to the delete column before the click is raised, as a
            ' user's click would do, and the click is raised for row 1 in that column.
            form.dg.CurrentCell = form.dg.Rows(1).Cells("coldelete")
            Raise(form.dg, "OnCellClick", New DataGridViewCellEventArgs(form.coldelete.Index, 1))
            ' Only the clicked row is gone, both from the table and from the grid.
            Assert.Equal({"3003"}, db.GDtTB("SELECT fldShomareHesab FROM smsBankExcept").Rows.Cast(Of DataRow)().Select(Function(r) r(0)))
            Assert.Equal(1, form.dg.Rows.Cast(Of DataGridViewRow)().Count(Function(r) Not r.IsNewRow))
        End Using
    End Sub

    <Fact>
    Public Sub StoredProceduresRunOnTheProgramsOwnConnection()
        db.gAp("INSERT INTO tblCodeMoinHesab (fldName, fldCodeMoin) VALUES ('sandogh', '10101')")
        ' Calls CodeMoinHesab with @Name = 'sandogh' and one output parameter @Code of type
        ' NVarChar(50); after the call the output holds the fldCodeMoin of the seeded row.
        Dim cmd = frmRobotClientServer.ExecuteStore("CodeMoinHesab", "", New List(Of String) From {"@Name"}, New List(Of Object) From {"sandogh"},
                                                     New List(Of String) From {"@Code"}, New List(Of Tuple(Of SqlDbType, Integer)) From {Tuple.Create(SqlDbType.NVarChar, 50)})
        Assert.Equal("10101", cmd.Parameters("@Code").Value)
        db.gAp("INSERT INTO tblDaryaft (fldShomareDaryaft, fldShomareSanad) VALUES (501, 5010)")
        db.gAp("INSERT INTO tblCheckeDaryafti (fldShomareDaryaft, fldShomareCheck, fldMablagh) VALUES (501, 'CH-1', '1,000')")
        ' With no output names or types, ExecuteStoreDT returns the procedure's rows;
        ' fldShomareSanad 5010 leads through receipt 501 to its single cheque CH-1.
        Dim cheques = frmRobotClientServer.ExecuteStoreDT("ShowCheckDaryafti", "", New List(Of String) From {"@fldShomareSanad"}, New List(Of Object) From {"5010"}, Nothing, Nothing)
        Assert.Equal("CH-1", cheques.Rows.Cast(Of DataRow)().Single()("fldShomareCheck"))
    End Sub

    <Fact>
    Public Sub SalaryAndCommissionCodesComeFromCodeMoinHesab()
        db.gAp("INSERT INTO tblCodeMoinHesab (fldName, fldCodeMoin) VALUES ('hoghoogh', '61201')")
        db.gAp("INSERT INTO tblCodeMoinHesab (fldName, fldCodeMoin) VALUES ('hesabhayepardakhtanipoorsant', '31303')")
        db.gAp("INSERT INTO tblCodeMoinHesab (fldName, fldCodeMoin) VALUES ('hoghooghesabet', '61211')")
        Dim codes = HogogVisitorVaPersonel.GenerateDefaults(New renteTradbDataContext)
        ' The first three names give 61201 and 31303, and the commission code 31303 fills two
        ' places, so the list shows four codes from three names.
        Assert.Equal("61201,31303,31303,61211", codes.ToStringListLike())
        ' A name with no account, or a code that is not a number, gives 0.
        db.gAp("UPDATE tblCodeMoinHesab SET fldCodeMoin = 'x' WHERE fldName = 'hoghooghesabet'")
        Assert.Equal(0, codes.HazinehHogog)
    End Sub

    <Fact>
    Public Sub YearEndArchiveCopiesTheYearIntoSanavatOnce()
        Dim year As New Class4
        ' A year catalog's connection string is built by putting its name between
        ' gstrConnectionBastan1 and gstrConnectionBastan2.
        Dim mali = Program.gstrConnectionBastan1 & "Mali1402" & Program.gstrConnectionBastan2
        ' The year opens with document 1 and closes with 9, so of the documents 1, 2 and 9 below,
        ' only 2 is neither.
        year.gAp("UPDATE tblControlPanel SET fldShomareEftetahie = 1, fldShomareEkhtetamie = 9", mali)
        For Each sanad In {1, 2, 9}
            year.gAp("INSERT INTO tblSodooreSanad (fldSanad, fldYear, fldCodeKol, fldBedehkar, fldSharh) VALUES (" & sanad & ", 1402, '11', 500, 'سند " & sanad & "')", mali)
        Next
        year.gAp("INSERT INTO tblKolMoin (fldCodeHesab, fldSharheHesab) VALUES ('1101', 'صندوق')", mali)
        year.gAp("INSERT INTO tblTafzili (fldCodeTafzili, fldSharheTafzili) VALUES ('2001', 'مشتری')", mali)
        year.gAp("INSERT INTO tblMarkaz1 (fldCode, fldSharh) VALUES ('M1', 'مرکز یک')", mali)
        year.gAp("INSERT INTO tblMarkaz2 (fldCode, fldSharh) VALUES ('M2', 'مرکز دو')", mali)
        year.gAp("UPDATE tblPaye SET fldKol = '11', fldMoin = '1101', fldTafzili = '20001', fldMarkaz1 = 'M1', fldMarkaz2 = 'M2'", mali)

        db.UpdateSaleJariForSanavat("1402")
        ' The second call must not add a second copy to Sanavat.
        db.UpdateSaleJariForSanavat("1402")

        Dim sanavat = Function(sql As String) db.gdtTbBastan("Sanavat", sql).Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", r.ItemArray)).ToArray()
        ' Only document 2 is copied, so the opening (1) and closing (9) documents stay out.
        Assert.Equal({"2|سند 2"}, sanavat("SELECT fldSanad, fldSharh FROM tblSodooreSanad"))
        Assert.Equal({"1101|صندوق"}, sanavat("SELECT fldCodeHesab, fldSharheHesab FROM tblKolMoin"))
        Assert.Equal({"2001|مشتری"}, sanavat("SELECT fldCodeTafzili, fldSharheTafzili FROM tblTafzili"))
        ' The cross join gives a single row only if each Markaz table in Sanavat holds exactly one
        ' row.
        Assert.Equal({"M1|مرکز یک|M2|مرکز دو"}, sanavat("SELECT a.fldCode, a.fldSharh, b.fldCode, b.fldSharh FROM tblMarkaz1 a, tblMarkaz2 b"))
        ' The tblPaye row is copied with all five codes as set in the year.
        Assert.Equal({"11|1101|20001|M1|M2"}, sanavat("SELECT fldKol, fldMoin, fldTafzili, fldMarkaz1, fldMarkaz2 FROM tblPaye"))
    End Sub

    <Fact>
    Public Sub OfflineTransferCopiesEachBranchInvoiceOnceAndLinksBothNumbers()
        Dim branch = Program.gstrConnectionBastan1 & "Shobe1" & Program.gstrConnectionBastan2
        Dim shobe As New Class4
        ' Invoice 6, the first, has no receipt; invoice 7, through visitor V1, has two lines, one a gift, and a receipt with two
        ' cheques; invoice 8, after it, has no receipt and no visitor.
        For Each header In {"6, 60, 14030511, NULL, NULL", "7, 70, 14030512, 'V1', 'V2'", "8, 80, 14030513, NULL, NULL"}
            shobe.gAp("INSERT INTO tblForoosh (fldShomareFactorForoosh, fldShomareSanad, fldDate, fldCodeVasete, fldCodeVasete2) VALUES (" & header & ")", branch)
        Next
        For Each line In {"60, 6, '2001', 1, 'K0', 100000, 9000, NULL", "70, 7, '2001', 1, 'K1', 400000, 36000, '1'", "70, 7, '2001', 2, 'K2', 600000, 54000, NULL", "80, 8, '2001', 1, 'K3', 100000, 9000, NULL"}
            shobe.gAp("INSERT INTO tblRizeForoosh (fldShomareSanad, fldShomareFactor, fldCodeTafsili, fldRadif, fldCodeKala, fldFeeKolBadAzTakhfif, fldArzeshAfzode, fldEshantion) VALUES (" & line & ")", branch)
        Next
        db.gAp("INSERT INTO tblVizitor (fldCodeVizitor, fldCodePoorsant, fldCodeSuperVizor, fldCodePoorsantSuperVizor) VALUES ('V1', 1, 'S1', 2)")
        shobe.gAp("INSERT INTO tblDaryaft (fldShomareDaryaft, fldShomareSanad, fldDate, fldNaghd, fldCodeMoinSandoogh, fldMablaghCheck) VALUES (3, 70, 14030512, 500000, '1101', 2500000)", branch)
        For Each cheque In {"'C-1', '1403/06/01'", "'C-2', '1403/07/01'"}
            shobe.gAp("INSERT INTO tblCheckeDaryafti (fldShomareDaryaft, fldShomareCheck, fldDateSarResid, fldMablagh) VALUES (3, " & cheque & ", '1,250,000')", branch)
        Next

        ' The saved client connection is cleared, so the first window starts empty and what the
        ' second shows can only come from the first one's Leave.
        rentetra.My.MySettings.Default.connectionClientOffLinetransfer = ""
        Using form As New frmRobotClientServer
            form.Show()
            form.txtConnectionClient.Text = branch
            Raise(form.txtConnectionClient, "OnLeave", EventArgs.Empty)
        End Using
        Using form As New frmRobotClientServer
            form.Show()
            ' The second window opens with the branch string saved by the first, masked with '*'.
            Assert.Equal(branch, form.txtConnectionClient.Text)
            Assert.Equal("*"c, form.txtConnectionClient.PasswordChar)
            ' Four clicks on gbLogin unmask the text, after which PasswordChar is the null char.
            For click = 1 To 4
                Raise(form.gbLogin, "OnClick", EventArgs.Empty)
            Next
            Assert.Equal(ChrW(0), form.txtConnectionClient.PasswordChar)
            Using box As New BoxAnswer(DialogResult.OK)
                form.btnEnteghal.PerformClick()
                form.btnEnteghal.PerformClick()
                ' Each box text is 'caption: message', possibly followed by a double space and
                ' more; the part after the colon, up to the double space, is compared. The first
                ' click reports a transfer and the second finds nothing left, so every invoice is
                ' copied only once.
                Assert.Equal({"انتقال فاکتورها انجام شد", "اطلاعاتی جهت انتقال وجود ندارد"}, box.Texts.Select(Function(t) t.Split(":"c)(1).Trim().Split({"  "}, StringSplitOptions.None)(0)))
            End Using
        End Using

        Dim invoice = db.GDtTB("SELECT * FROM tblForoosh WHERE fldShomareFactorClient = 7").Rows.Cast(Of DataRow)().Single()
        ' Invoice 7's totals add up its lines: 400000 + 600000 = 1000000 and 36000 + 54000 =
        ' 90000; fldCodeTafsili 2001 comes from its lines.
        Assert.Equal({"14030512", "1000000", "90000", "2001"}, {invoice("fldDate"), invoice("fldMablaghKolFactor"), invoice("fldArzeshAfzode"), invoice("fldCodeTafsili")}.Select(Function(v) CStr(v)))
        ' The branch invoice gets the server's new invoice number in fldShomareFactorServer, so
        ' each side holds the other's number.
        Assert.Equal(invoice("fldShomareFactorForoosh"), shobe.SingleSelect("SELECT fldShomareFactorServer FROM tblForoosh WHERE fldShomareFactorForoosh = 7", branch))
        Dim lines = Function(factor As Object) db.GDtTB("SELECT fldCodeKala, fldCodeVasete, fldCodeVasete2, fldType, fldEshantion FROM tblRizeForoosh WHERE fldShomareFactor = " & factor & " ORDER BY fldRadif").
                        Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", r.ItemArray)).ToArray()
        ' Both lines take V1 and V2 from their header and the type Foroosh; only the gift line
        ' carries fldEshantion 1, and the NULL on the other shows as empty.
        Assert.Equal({"K1|V1|V2|Foroosh|1", "K2|V1|V2|Foroosh|"}, lines(invoice("fldShomareFactorForoosh")))
        Dim receipt = db.GDtTB("SELECT * FROM tblDaryaft WHERE fldShomareSanad = " & invoice("fldShomareSanad")).Rows.Cast(Of DataRow)().Single()
        Assert.Equal({"500000", "1101", "2500000"}, {receipt("fldNaghd"), receipt("fldCodeMoinSandoogh"), receipt("fldMablaghCheck")}.Select(Function(v) CStr(v)))
        ' The cheque dates '1403/06/01' and '1403/07/01' arrive as 14030601 and 14030701, the text
        ' amount '1,250,000' arrives as 1250000, and each cheque's owner is set to the invoice's
        ' tafsili code 2001.
        Assert.Equal({"C-1|14030601|1250000|2001", "C-2|14030701|1250000|2001"},
                     db.GDtTB("SELECT fldShomareCheck, fldDateSarResid, fldMablagh, fldCodeSahebeCheck FROM tblCheckeDaryafti WHERE fldShomareDaryaft = " & receipt("fldShomareDaryaft") & " ORDER BY fldShomareCheck").
                     Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", r.ItemArray)))
        Dim second = db.GDtTB("SELECT fldShomareSanad, fldShomareFactorForoosh FROM tblForoosh WHERE fldShomareFactorClient = 8").Rows(0)
        ' Invoice 8 had no receipt, so none is created for its new document number.
        Assert.Empty(db.GDtTB("SELECT * FROM tblDaryaft WHERE fldShomareSanad = " & second(0)).Rows)
        ' With no visitor on the header, fldCodeVasete becomes 0 and fldCodeVasete2 stays empty.
        Assert.Equal({"K3|0||Foroosh|"}, lines(second(1)))
        ' Invoice 6, listed before the invoice with a receipt, is copied too, with the same
        ' empty-visitor values.
        Assert.Equal({"K0|0||Foroosh|"}, lines(db.GDtTB("SELECT fldShomareFactorForoosh FROM tblForoosh WHERE fldShomareFactorClient = 6").Rows(0)(0)))
    End Sub
End Class
