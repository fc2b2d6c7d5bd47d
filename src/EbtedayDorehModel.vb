''' <summary>
''' Carries one row of item data as auto-properties with no logic; every numeric field except
''' fldRadif is nullable and can hold no value, while fldTedadKol is text.
''' </summary>
Public Class EbtedayDorehModel
    Public Property fldCodeKala As Long?
    Public Property fldNameKala As String
    Public Property fldSharhKala As String
    Public Property fldTedadJoz As Decimal?
    Public Property fldFeeKharid As Decimal?
    Public Property fldTedadKol As String
    Public Property fldCodeAnbar As Long?
    Public Property fldNameAnbar As String
    Public Property fldSumRow As Decimal?
    Public Property fldDateEngheza As Long?
    Public Property fldRadif As Long
    Public Property Vahed As String

End Class
