Imports System.Data.SqlClient
Imports rentetra

''' <summary>Each helper class runs its command on its own connection source and reads real rows.</summary>
<Collection("App")>
Public Class DatabaseHelperTests

    <Fact>
    Public Sub EveryHelperReadsRealRowsThroughItsOwnConnection()
        ' main is the connection string the fixture loaded; helpers that take a connection string
        ' are handed it explicitly, while the others must reach the same catalog on their own, so
        ' every read below sees what another helper wrote.
        Dim main = Program.GstrConnection
        Dim cls As New Class1
        cls.gAp("INSERT INTO tblMarkaz1 (fldCode, fldSharh) VALUES ('H1', 'مرکز')")
        Const query = "SELECT fldSharh FROM tblMarkaz1 WHERE fldCode = 'H1'"
        Assert.Equal("مرکز", cls.GDtTB(query).Rows(0)(0))
        Dim connection As New clsConnection
        ' The row is changed through a different helper than the one that inserted it, and each
        ' following helper must read 'مرکز یک'; a helper on another catalog would still show the
        ' old text or no row.
        connection.gAp("UPDATE tblMarkaz1 SET fldSharh = 'مرکز یک' WHERE fldCode = 'H1'")
        Assert.Equal("مرکز یک", connection.GDtTB(query).Rows(0)(0))
        Assert.Equal("مرکز یک", New ClassConnectDynamic().GDtTB(query, main).Rows(0)(0))
        Assert.Equal("مرکز یک", New clsConnectionDynamic().GDtTB(query, main).Rows(0)(0))
        Assert.Equal("مرکز یک", New ConnectServer().GDtTB(query).Rows(0)(0))

        Dim class4 As New Class4
        class4.gAp("INSERT INTO tblMarkaz1 (fldCode, fldSharh) VALUES ('H2', 'انبار')", main)
        ' H1 from above and H2 here both match LIKE 'H%', so the count is 2.
        Assert.Equal(2, class4.GDtTB("SELECT * FROM tblMarkaz1 WHERE fldCode LIKE 'H%'", main).Rows.Count)
        Assert.Equal("انبار", class4.SingleSelect("SELECT fldSharh FROM tblMarkaz1 WHERE fldCode = 'H2'", main))
        ' A query that finds no row gives Nothing from SingleSelect rather than an exception.
        Assert.Null(class4.SingleSelect("SELECT fldSharh FROM tblMarkaz1 WHERE fldCode = 'none'", main))
        Assert.Equal(2, class4.SelectDb("SELECT fldCode FROM tblMarkaz1 WHERE fldCode LIKE 'H%' ORDER BY fldCode", main).Rows.Count)
        ' GetRandom(1, 3) must stay within 1 to 2, so the upper bound is never returned.
        Assert.InRange(class4.GetRandom(1, 3), 1, 2)

        ' Class_moadian sends a data source other than "." unchanged, so it reaches the stand-in.
        Dim moadian As New Class_moadian
        moadian.gAp("DELETE FROM tblMarkaz1 WHERE fldCode = 'H2'", main)
        ' After H2 is deleted only H1 is left, so the count falls from 2 to 1.
        Assert.Equal(1, moadian.GDtTB("SELECT * FROM tblMarkaz1 WHERE fldCode LIKE 'H%'", main).Rows.Count)
        Assert.Equal("مرکز یک", moadian.SingleSelect(query, main))
        Assert.Equal("مرکز یک", moadian.SelectDb(query, main).Rows(0)(0))

        ' The online database is a catalog of its own.
        Call New ClsConnectWeb().gAp("INSERT INTO smsBankExcept (fldShomareHesab) VALUES ('web-1')")
        ' Each web helper reads what the other wrote.
        Assert.Equal("web-1", New clsWeb().GDtTB("SELECT fldShomareHesab FROM smsBankExcept").Rows(0)(0))
        Call New clsWeb().gAp("UPDATE smsBankExcept SET fldShomareHesab = 'web-2'")
        Assert.Equal("web-2", New ClsConnectWeb().GDtTB("SELECT fldShomareHesab FROM smsBankExcept").Rows(0)(0))
        ' The web rows must not appear through Class1 on the main catalog.
        Assert.Empty(cls.GDtTB("SELECT * FROM smsBankExcept WHERE fldShomareHesab LIKE 'web%'").Rows)

        ' A year's own database, and its control panel.
        cls.gdtApBastan("Mali1401", "INSERT INTO tblMarkaz2 (fldCode, fldSharh) VALUES ('Y1', 'سال قبل')")
        ' gdtTbBastan reads back from the Mali1401 catalog the row that gdtApBastan wrote there,
        ' so both pick the catalog by the year name given.
        Assert.Equal("سال قبل", cls.gdtTbBastan("Mali1401", "SELECT fldSharh FROM tblMarkaz2").Rows(0)(0))
        ' Reads a column of the year catalog's control panel and expects the Long 1.
        Assert.Equal(1L, cls.ShomareEftetahieEftetahie(1401, "fldShomareEftetahie"))

        Dim helper As New SqlHelper(main)
        Assert.True(helper.TryToConnect())
        ' TryToConnect reported success yet left nothing open, while IsConnection opens the
        ' connection, keeps it open and still answers True when called again on an open one.
        Assert.False(helper.IsOpen)
        Assert.True(helper.IsConnection)
        Assert.True(helper.IsOpen)
        Assert.True(helper.IsConnection)
        ' TryToConnect hands its connection back: a pool with room for one connects again and again.
        Dim poolOfOne = main & ";Max Pool Size=1;Connect Timeout=2"
        Dim pooled As New SqlHelper(poolOfOne)
        ' With one pooled connection and a two-second timeout, a connection kept by the first call
        ' would make the second wait and fail; the third call goes through the overload that takes
        ' the string.
        Assert.True(pooled.TryToConnect() AndAlso pooled.TryToConnect() AndAlso pooled.TryToConnect(poolOfOne))
    End Sub

    <Fact>
    Public Sub EveryHelperRunsItsQueryOnce()
        Dim main = Program.GstrConnection
        ' Each batch adds a row and counts the rows of its code, so a batch run twice counts 2.
        Dim batch = Function(code As String) "INSERT INTO tblMarkaz2 (fldCode, fldSharh) VALUES ('" & code & "', ''); SELECT COUNT(*) FROM tblMarkaz2 WHERE fldCode = '" & code & "'"
        ' Codes R1 to R10 differ, so no batch sees another's row; R2 goes to the Mali1403 catalog.
        ' Any GDtTB that ran its command twice, for instance once to execute and once to fill,
        ' would return a count of 2.
        Dim counts = {New Class1().GDtTB(batch("R1")), New Class1().gdtTbBastan("Mali1403", batch("R2")), New clsConnection().GDtTB(batch("R3")),
                      New ConnectServer().GDtTB(batch("R4")), New Class4().GDtTB(batch("R5"), main), New Class_moadian().GDtTB(batch("R6"), main),
                      New ClassConnectDynamic().GDtTB(batch("R7"), main), New clsConnectionDynamic().GDtTB(batch("R8"), main),
                      New ClsConnectWeb().GDtTB(batch("R9")), New clsWeb().GDtTB(batch("R10"))}
        ' COUNT(*) comes back as an Integer, so it is widened with CLng before being compared to
        ' 1L.
        Assert.All(counts, Sub(table) Assert.Equal(1L, CLng(table.Rows(0)(0))))
    End Sub

    <Fact>
    Public Sub AFailedQueryLeavesEachHelperReadyForTheNext()
        Dim main = Program.GstrConnection
        Const bad = "SELECT * FROM noSuchTable"
        ' For one helper: its failing GDtTB and its failing gAp must each throw SqlException, and
        ' then a SELECT 1 on the same instance must still give 1, so no failure leaves a broken
        ' connection or reader behind.
        Dim failThenRead = Sub(failGDtTB As Action, failgAp As Action, read As Func(Of Object))
                               Assert.Throws(Of SqlException)(failGDtTB)
                               Assert.Throws(Of SqlException)(failgAp)
                               Assert.Equal(1L, CLng(read()))
                           End Sub
        Dim connection As New clsConnection, server As New ConnectServer, web As New ClsConnectWeb
        Dim dynamic As New ClassConnectDynamic, dynamic2 As New clsConnectionDynamic, class4 As New Class4, moadian As New Class_moadian
        failThenRead(Sub() connection.GDtTB(bad), Sub() connection.gAp(bad), Function() connection.GDtTB("SELECT 1").Rows(0)(0))
        failThenRead(Sub() server.GDtTB(bad), Sub() server.gAp(bad), Function() server.GDtTB("SELECT 1").Rows(0)(0))
        failThenRead(Sub() web.GDtTB(bad), Sub() web.gAp(bad), Function() web.GDtTB("SELECT 1").Rows(0)(0))
        failThenRead(Sub() dynamic.GDtTB(bad, main), Sub() dynamic.gAp(bad, main), Function() dynamic.GDtTB("SELECT 1", main).Rows(0)(0))
        failThenRead(Sub() dynamic2.GDtTB(bad, main), Sub() dynamic2.gAp(bad, main), Function() dynamic2.GDtTB("SELECT 1", main).Rows(0)(0))
        ' These two reuse a connection that is still open, whatever connection string comes next.
        failThenRead(Sub() class4.GDtTB(bad, main), Sub() class4.gAp(bad, main), Function() class4.SingleSelect("SELECT 1", main))
        failThenRead(Sub() moadian.GDtTB(bad, main), Sub() moadian.gAp(bad, main), Function() moadian.SingleSelect("SELECT 1", main))
        ' clsWeb shows its errors; its gAp then runs on a fresh connection, with no second box.
        Dim clsweb As New clsWeb
        Using box As New BoxAnswer(DialogResult.OK)
            ' A failed clsWeb.GDtTB gives Nothing instead of throwing.
            Assert.Null(clsweb.GDtTB(bad))
            Assert.Throws(Of SqlException)(Sub() clsweb.gAp(bad))
            Assert.Equal(1L, CLng(clsweb.GDtTB("SELECT 1").Rows(0)(0)))
            ' Exactly one box means only the GDtTB failure reached the user; the gAp failure only
            ' reached the caller.
            Assert.Single(box.Texts)
        End Using
    End Sub

    <Fact>
    Public Sub SendTableHandsTheRowsToTheProcedure()
        Dim server As New ConnectServer
        ' The table type and procedure are created in the catalog ConnectServer uses, and the
        ' procedure's parameter is @tblCustomers; SendTable is given only the rows and the
        ' procedure name, so this is the name the call has to bind.
        server.gAp("CREATE TYPE CustomerRows AS TABLE (fldCode nvarchar(10), fldSharh nvarchar(100))")
        server.gAp("CREATE PROCEDURE SaveCustomers @tblCustomers CustomerRows READONLY AS BEGIN INSERT INTO tblMarkaz2 (fldCode, fldSharh) SELECT fldCode, fldSharh FROM @tblCustomers; END")
        Dim rows As New DataTable
        rows.Columns.Add("fldCode")
        rows.Columns.Add("fldSharh")
        rows.Rows.Add("C1", "مشتری یک")
        rows.Rows.Add("C2", "مشتری دو")
        server.SendTable(rows, "SaveCustomers")
        ' ORDER BY fldCode puts C1 before C2, so the procedure must have stored both rows with
        ' their text unchanged.
        Assert.Equal({"مشتری یک", "مشتری دو"}, server.GDtTB("SELECT fldSharh FROM tblMarkaz2 WHERE fldCode LIKE 'C%' ORDER BY fldCode").
                     Rows.Cast(Of DataRow)().Select(Function(r) r(0)))
    End Sub

    <Fact>
    Public Sub ErrorsReachTheCallerOrTheUserAsEachHelperSays()
        ' Class1.gAp lets the SqlException reach the caller, and its message must carry the
        ' server's 'no such table' wording.
        Dim ex = Assert.Throws(Of SqlException)(Sub() Call New Class1().gAp("UPDATE noSuchTable SET x = 1"))
        Assert.Contains("no such table", ex.Message)
        Using box As New BoxAnswer(DialogResult.OK)
            ' clsWeb instead returns Nothing and shows one box, and the test checks that box's
            ' text.
            Assert.Null(New clsWeb().GDtTB("SELECT * FROM noSuchTable"))
            Assert.Contains("خطا در اتصال به سرور", box.Texts.Single())
        End Using
    End Sub
End Class
