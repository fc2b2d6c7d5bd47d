Imports rentetra

''' <summary>Jobs 1-4, 12 and 13: the main window, the F5 calculator, the close question, amounts in words, settings.</summary>
<Collection("App")>
Public Class ProgramTests

    <Fact>
    Public Sub CalButtonOfTheNavigationPaneOpensTheSalesInvoice()
        Using main As New Form1
            main.Show()
            CType(main.NavigationPane1.Controls("cal"), Button).PerformClick()
            Dim opened = Application.OpenForms.OfType(Of frmFactorForoosh)().Single()
            Assert.Equal("فاکتور فروش", opened.Text)
            opened.Close()
        End Using
    End Sub

    <Fact>
    Public Sub F5OpensTheCalculator()
        HotKeyManager.Instance.RegisterHotKey()
        Dim keyDown As New Message With {.Msg = &H100, .WParam = New IntPtr(Keys.F5)}
        Assert.True(Application.FilterMessage(keyDown))
        Dim calculator = Application.OpenForms.OfType(Of frmCalculaitor)().Single()
        calculator.Close()
        Dim otherKey As New Message With {.Msg = &H100, .WParam = New IntPtr(Keys.F6)}
        Assert.False(Application.FilterMessage(otherKey))
    End Sub

    <Fact>
    Public Sub AWindowThatAsksStaysOpenOnNoAndClosesOnYes()
        Dim form As New frmBaseForm With {.AskBeforeClose = True}
        form.Show()
        Using box As New BoxAnswer(DialogResult.No)
            form.Close()
            Assert.StartsWith("خروج: آیا این پنجره بسته شود ؟", box.Texts.Single())
        End Using
        Assert.False(form.IsDisposed)
        Using box As New BoxAnswer(DialogResult.Yes)
            form.Close()
        End Using
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub GetNumberSpellsAmountsInPersian()
        Dim words As New clsAdadHoroof
        Assert.Equal("یک میلیون دویست و پنجاه هزار ", words.GetNumber("1250000"))
        Assert.Equal("سیصد و پنج", words.GetNumber("305"))
        Assert.Equal("", words.GetNumber("12a"))
    End Sub

    <Fact>
    Public Sub SavedConnectionStringIsReadBack()
        Dim setting As New AppSetting
        setting.SaveConnectionString("SavedByTest", "Data Source=127.0.0.1,14331;Initial Catalog=Mali1402")
        Assert.Equal("Data Source=127.0.0.1,14331;Initial Catalog=Mali1402", New AppSetting().GetConnectionString("SavedByTest"))
    End Sub
End Class
