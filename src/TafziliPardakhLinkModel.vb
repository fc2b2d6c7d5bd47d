''' <summary>
''' Plain holder of two text fields and one Long; the constructor sets nothing.
''' </summary>
Public Class TafziliPardakhLinkModel
    Public Sub New()

    End Sub
    Public Property fldSharheTafzili As String
    Public Property fldCodeTafzili As String
    Public Property fldShomarePardakht As Long
End Class
