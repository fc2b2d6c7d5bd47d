''' <summary>
''' Holds an integer ID and four nullable Long numbers that stay Nothing until set.
''' </summary>
Public Class IDCodeModel
    Public Property ID As Integer
    Public Property fldShomareEnteghal As Long?
    Public Property fldShomareSanadEnteghal As Long?
    Public Property fldShomareOdat As Long?
    Public Property fldShomareSanadOdat As Long?
End Class
