''' <summary>
''' A frmBaseForm window whose own constructor sets only its caption text.
''' </summary>
Public Class frmFactorForoosh
    Inherits frmBaseForm

    Public Sub New()
        Text = "فاکتور فروش"
    End Sub
End Class
