''' <summary>
''' Plain row holder whose numeric fields are all non-nullable Long, so each starts at zero.
''' </summary>
Public Class EshantionMablagyModel
    Public Property id As Long
    Public Property fldcode As Long
    Public Property fldcodekala As Long
    Public Property fldcount As Long
    Public Property fldprice As Long
    Public Property fldNameKala As String
End Class
