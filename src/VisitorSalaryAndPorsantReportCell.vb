''' <summary>
''' Carries one Name and one Integer Code with eight Decimal amounts: three Porsant, three Hogog and
''' two combined. Nothing here computes or checks them.
''' </summary>
Public Class VisitorSalaryAndPorsantReportCell
    Property Name As String
    Property Code As Integer

    'porsant
    Property HazinehPorsant As Decimal
    Property PorsantPardakhtShodeh As Decimal
    Property MandehPorsant As Decimal

    Property HazinehHogog As Decimal
    Property HogogPardakhtshodeh As Decimal
    Property MandehHogog As Decimal
    Property JameHogogVaPorsant As Decimal
    Property MandehHogogVaPorsant As Decimal

End Class
