''' <summary>
''' Reads four account codes from the database through the data context's CodeMoinHesab, each looked
''' up by a fixed string key and returned as an Integer. Every property read queries again, and
''' nothing is cached. ToStringListLike joins the four results, and GenerateDefaults only wraps the
''' given context.
''' </summary>
Public Class HogogVisitorVaPersonel
    Private Const _HAZINEHPORSANTCODE = 61201
    Private Const _PORSANTPARDAKHTESHODEHCODE = 31303
    Private Const _MANDEHPORSANTCODE = 31303
    Private Const _HAZINEHHOGOGECODE = 61211
    Private Const _HOGOGEPARDAKHTSHODECODE = 31399
    Private Const _MANDEHHOGOGCODE = 31399
    Private Const _HAZINEHPORSANTNAME = "hoghoogh"
    Private Const _PORSANTPARDAKHTESHODEHNAME = "hesabhayepardakhtanipoorsant"
    Private Const _MANDEHPORSANTNAME = "hesabhayepardakhtanipoorsant"
    Private Const _HAZINEHHOGOGENAME = "hoghooghesabet"

    Private db As renteTradbDataContext
    Sub New(db As renteTradbDataContext)
        Me.db = db
    End Sub
    Public ReadOnly Property HazinehPorsant As Integer
        Get
            Dim hazinehPorsantCode As String = ""
            ' The code string starts empty. If the lookup leaves it empty or non-numeric, TryParse
            ' fails and the property returns 0 rather than throwing.
            db.CodeMoinHesab(_HAZINEHPORSANTNAME, hazinehPorsantCode)
            Dim result As Integer
            If Integer.TryParse(hazinehPorsantCode, result) Then
                Return result
            Else
                Return 0
            End If
        End Get
    End Property
    Public ReadOnly Property PorsantPardakhteShodeh As Integer
        Get
            Dim porsantPardakhteShodehCode As String = ""
            ' PorsantPardakhteShodeh and MandehPorsant use keys with the same text, so both report
            ' the same code.
            db.CodeMoinHesab(_PORSANTPARDAKHTESHODEHNAME, porsantPardakhteShodehCode)
            Dim result As Integer
            If Integer.TryParse(porsantPardakhteShodehCode, result) Then
                Return result
            Else
                Return 0
            End If
        End Get
    End Property
    Public ReadOnly Property MandehPorsant As Integer
        Get
            Dim mandehPorsantCode As String = ""
            db.CodeMoinHesab(_MANDEHPORSANTNAME, mandehPorsantCode)
            Dim result As Integer
            If Integer.TryParse(mandehPorsantCode, result) Then
                Return result
            Else
                Return 0
            End If
        End Get
    End Property
    Public ReadOnly Property HazinehHogog As Integer
        Get
            Dim hazinehHogogh As String = ""
            db.CodeMoinHesab(_HAZINEHHOGOGENAME, hazinehHogogh)
            Dim result As Integer
            If Integer.TryParse(hazinehHogogh, result) Then
                Return result
            Else
                Return 0
            End If
        End Get
    End Property

    Public Shared Function GenerateDefaults(db As renteTradbDataContext) As HogogVisitorVaPersonel

        Return New HogogVisitorVaPersonel(db)
    End Function
    Function ToStringListLike() As String
        ' The order is HazinehPorsant, PorsantPardakhteShodeh, MandehPorsant, HazinehHogog, and
        ' each value triggers its own lookup; lookups giving 5, 7, 7 and nothing yield "5,7,7,0".
        Return $"{HazinehPorsant},{PorsantPardakhteShodeh},{MandehPorsant},{HazinehHogog}"
    End Function

End Class
