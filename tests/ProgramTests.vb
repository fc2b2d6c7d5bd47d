Imports rentetra

''' <summary>Start, main window, F5 calculator, close question, amounts in words, settings, keyboard, OLE DB.</summary>
<Collection("App")>
Public Class ProgramTests

    <Fact>
    Public Sub CalButtonOfTheNavigationPaneOpensTheSalesInvoice()
        ' Disposing the main form at the end of the Using block closes it, so only the opened
        ' invoice form needs an explicit Close.
        Using main As New Form1
            main.Show()
            ' The lookup uses the control's name as the key, so renaming the "cal" button inside
            ' NavigationPane1 breaks this test.
            CType(main.NavigationPane1.Controls("cal"), Button).PerformClick()
            Dim opened = Application.OpenForms.OfType(Of frmFactorForoosh)().Single()
            Assert.Equal("فاکتور فروش", opened.Text)
            opened.Close()
        End Using
    End Sub

    <Fact>
    Public Sub StartRunsTheNamedWindowWhereF5OpensTheCalculator()
        ' Main runs its own message loop with "Form3" as the window to start, so it gets a
        ' separate STA thread, which WinForms requires.
        Dim start As New Threading.Thread(Sub() Program.Main({"Form3"}))
        start.SetApartmentState(Threading.ApartmentState.STA)
        start.Start()
        Dim main As Form = Nothing
        ' Polls at most 100 times with 100 ms between tries, about 10 seconds, because Invoke
        ' below needs the window handle to exist.
        For wait = 1 To 100
            main = Application.OpenForms.OfType(Of Form3)().FirstOrDefault()
            If main IsNot Nothing AndAlso main.IsHandleCreated Then Exit For
            Threading.Thread.Sleep(100)
        Next
        ' &H100 is the Windows key-down message, and WParam carries the key code.
        Dim f5 As New Message With {.Msg = &H100, .WParam = New IntPtr(Keys.F5)}
        Dim f6 As New Message With {.Msg = &H100, .WParam = New IntPtr(Keys.F6)}
        ' FilterMessage returns True only when a registered filter consumes the message, so F5 is
        ' taken to open the calculator and F6 passes through; it runs through Invoke so the call
        ' happens on the thread that owns the message loop.
        Assert.Equal({True, False}, CType(main.Invoke(Function() {Application.FilterMessage(f5), Application.FilterMessage(f6)}), Boolean()))
        Dim calculator = Application.OpenForms.OfType(Of frmCalculaitor)().Single()
        main.Invoke(Sub()
                        calculator.Close()
                        main.Close()
                    End Sub)
        ' Closing the main window ends that thread's message loop, so the thread should finish
        ' within the 10 second Join timeout.
        Assert.True(start.Join(10000))
    End Sub

    <Fact>
    Public Sub AWindowThatAsksStaysOpenOnNoAndClosesOnYes()
        Dim form As New frmBaseForm With {.AskBeforeClose = True}
        Dim closing As New List(Of Boolean)
        AddHandler form.FormClosing, Sub(sender, e) closing.Add(e.Cancel)
        form.Show()
        Using box As New BoxAnswer(DialogResult.No)
            ' Answering No cancels the close, so the form stays undisposed.
            form.Close()
            Assert.StartsWith("خروج: آیا این پنجره بسته شود ؟", box.Texts.Single())
        End Using
        Assert.False(form.IsDisposed)
        Using box As New BoxAnswer(DialogResult.Yes)
            form.Close()
        End Using
        Assert.True(form.IsDisposed)
        ' Its own FormClosing handlers see each answer.
        Assert.Equal({True, False}, closing)
    End Sub

    <Fact>
    Public Sub GetNumberSpellsAmountsInPersian()
        Dim words As New clsAdadHoroof
        ' Zero hundreds, tens and units leave a trailing space after the thousands word.
        Assert.Equal("یک میلیون دویست و پنجاه هزار ", words.GetNumber("1250000"))
        Assert.Equal("سیصد و پنج", words.GetNumber("305"))
        ' Input containing a non-digit gives an empty string.
        Assert.Equal("", words.GetNumber("12a"))
    End Sub

    <Fact>
    Public Sub SavedConnectionStringIsReadBack()
        Dim setting As New AppSetting
        setting.SaveConnectionString("SavedByTest", "Data Source=127.0.0.1,14331;Initial Catalog=Mali1402")
        ' Reading through a fresh AppSetting instance shows the value is persisted, not just kept
        ' on the instance that saved it.
        Assert.Equal("Data Source=127.0.0.1,14331;Initial Catalog=Mali1402", New AppSetting().GetConnectionString("SavedByTest"))
    End Sub

    <Fact>
    Public Sub FarsiLayoutAndCulture()
        Assert.Equal("fa-IR", Classes.Helpers.LanguageHelper.GetFaCultureInfo().Name)
        ' No result is checked, only that switching the input layout does not throw.
        Classes.Helpers.LanguageHelper.ToFarsiLayout()
    End Sub

    <Fact>
    Public Sub ExcelAndDBaseReadingShowTheirErrorAndGiveAnEmptyTable()
        Using box As New BoxAnswer(DialogResult.OK)
            ' The file does not exist, so the read shows an error box and returns a table with no
            ' rows.
            Assert.Empty(New Class1().bindExcell("/tmp/none.xls", "SELECT * FROM [Sheet1$]").Rows)
            moNewTypeToConnectForDBF.OpendBConnection("/tmp")
            ' Each recorded text begins with the box caption before the first colon, so this
            ' checks both captions, in the order the two errors were shown.
            Assert.Equal({"نرم افزار حسابداری نمونه", "Error"}, box.Texts.Select(Function(t) t.Split(":"c)(0)))
        End Using
    End Sub
End Class
