''' <summary>
''' A frmBaseForm window whose own constructor sets only its caption text.
''' </summary>
Public Class frmDaryaft
    Inherits frmBaseForm

    Public Sub New()
        Text = "دریافت"
    End Sub
End Class
