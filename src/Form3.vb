''' <summary>
''' Empty form whose load handler does nothing.
''' </summary>
Public Class Form3
    Private Sub Form3_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

    End Sub
End Class
