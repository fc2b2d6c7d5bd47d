''' <summary>
''' A frmBaseForm window whose own constructor sets only its caption text.
''' </summary>
Public Class frmCalculaitor
    Inherits frmBaseForm

    Public Sub New()
        Text = "ماشین حساب"
    End Sub
End Class
