''' <summary>
''' Plain report row holder with no logic; the three price fields are non-nullable Decimal and start
''' at zero, while codes, dates and every quantity, including fldTedadJozNahaei, are kept as
''' strings.
''' </summary>
Public Class ReportRizeTolidModel
    Public Property FldShomareTolid As String
    Public Property FldDate As String
    Public Property FldAnbar As String
    Public Property FldCodeGroupkala As String
    Public Property FldCodekala As String
    Public Property FldNoeKala As String
    Public Property FldNameKala As String
    Public Property FldBahayeTamamShodejoze As Decimal
    Public Property FldBahayeTamamShodeKole As Decimal
    Public Property FldFeeYekKarton As Decimal
    Public Property FldTedadJoze As String
    Public Property FldTedadKole As String
    Public Property fldTedadJozNahaei As String

End Class
