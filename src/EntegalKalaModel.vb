''' <summary>
''' Plain item row holder; code, count and expiry are nullable, while carton count and unit are kept
''' as text.
''' </summary>
Public Class EntegalKalaModel

    Public Property fldCodeKala As Long?
    Public Property fldNameKala As String
    Public Property fldTedadJoz As Decimal?
    Public Property fldSharheKala As String
    Public Property fldDateEngheza As Long?
    Public Property fldTedadCarton As String
    Public Property fldVahed As String
End Class
