' Switches the Windows Forms input language to the one registered for the fa-ir culture, and hands
' out that same shared culture object.
Namespace Classes.Helpers

    Public Module LanguageHelper
        Private fa As New Globalization.CultureInfo("fa-ir")
        Public Sub ToFarsiLayout()
            InputLanguage.CurrentInputLanguage = InputLanguage.FromCulture(fa)
        End Sub
        Public Function GetFaCultureInfo() As Globalization.CultureInfo
            Return fa
        End Function
    End Module

End Namespace
