''' <summary>
''' Pairs a Long Code with a Name; the empty constructor leaves Code 0 and Name Nothing.
''' </summary>
Public Class NameCode

    Property Code As Long
    Property Name As String

    Sub New()

    End Sub

    Sub New(Code As Long, Name As String)
        Me.Name = Name
        Me.Code = Code
    End Sub

End Class
