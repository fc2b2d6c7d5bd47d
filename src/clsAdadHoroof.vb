''' <summary>
''' Spells a whole number out in Persian words. GetNumber normalizes the input, and SplitL cuts its
''' digits into three-digit groups from the right. readnumber spells each group using the tables
''' number1 (0 to 19), number2 (tens digit) and number3 (hundreds digit). GetNumber then adds a
''' scale word to each nonzero group and joins the groups from the highest down.
''' </summary>
Public Class clsAdadHoroof
    ''' <summary>
    ''' A leading zero is matched only for 0 through 9, and any unlisted text leaves the result
    ''' Nothing.
    ''' </summary>
    Private Function number1(ByRef x1 As String) As String
        Select Case x1
            Case "0", "00"
                number1 = "صفر"
            Case "1", "01"
                number1 = "یک"
            Case "2", "02"
                number1 = "دو"
            Case "3", "03"
                number1 = "سه"
            Case "4", "04"
                number1 = "چهار"
            Case "5", "05"
                number1 = "پنج"
            Case "6", "06"
                number1 = "شش"
            Case "7", "07"
                number1 = "هفت"
            Case "8", "08"
                number1 = "هشت"
            Case "9", "09"
                number1 = "نه"
            Case "10"
                number1 = "ده"
            Case "11"
                number1 = "یازده"
            Case "12"
                number1 = "دوازده"
            Case "13"
                number1 = "سیزده"
            Case "14"
                number1 = "چهارده"
            Case "15"
                number1 = "پانزده"
            Case "16"
                number1 = "شانزده"
            Case "17"
                number1 = "هفده"
            Case "18"
                number1 = "هجده"
            Case "19"
                number1 = "نوزده"
        End Select
    End Function

    ''' <summary>
    ''' Takes the tens digit alone; 0 and 1 have no case because readnumber sends values under 20 to
    ''' number1.
    ''' </summary>
    Private Function number2(ByRef x2 As String) As String
        Select Case x2
            Case "2"
                number2 = "بیست"
            Case "3"
                number2 = "سی"
            Case "4"
                number2 = "چهل"
            Case "5"
                number2 = "پنجاه"
            Case "6"
                number2 = "شصت"
            Case "7"
                number2 = "هفتاد"
            Case "8"
                number2 = "هشتاد"
            Case "9"
                number2 = "نود"
        End Select

    End Function

    Private Function number3(ByRef x3 As String) As String
        Select Case x3
            Case "0"
                number3 = ""
            Case "1"
                number3 = "صد"
            Case "2"
                number3 = "دویست"
            Case "3"
                number3 = "سیصد"
            Case "4"
                number3 = "چهارصد"
            Case "5"
                number3 = "پانصد"
            Case "6"
                number3 = "ششصد"
            Case "7"
                number3 = "هفتصد"
            Case "8"
                number3 = "هشتصد"
            Case "9"
                number3 = "نهصد"
        End Select
    End Function

    Private Function readnumber(ByVal valuestr As String) As String
        Dim x10 As String
        Dim x20 As String
        Dim x30 As String
        Dim res As String
        Dim x00 As String

        x00 = valuestr
        ' Drops one leading zero from a multi-digit group, so "045" becomes "45" and "000" becomes
        ' "00"; Remove(1) keeps the first character, which is compared numerically with 0.
        If Len(x00) <> 1 Then
            If x00.Remove(1) = 0 Then
                x00 = x00.Remove(0, 1)
            End If
        End If
        If CDbl(x00) < 20 Then
            res = number1(x00)
        Else
            If CDbl(x00) >= 20 And CDbl(x00) < 100 Then
                x10 = x00.Remove(1)
                x20 = number2(x10)
                x10 = x00.Remove(0, 1)
                x30 = number1(x10)
                ' A round ten such as 40 gets the zero word from number1 for its ones digit, so
                ' only the tens word is used; 45 gives the tens and ones words joined by " و ".
                If x30 = "صفر" Then
                    res = x20
                Else
                    res = x20 & " و " & x30
                End If
            Else
                x10 = x00.Remove(1)
                x30 = number3(x10)
                x20 = x00.Remove(0, 1)
                ' The last two digits decide the path. Under 20, number1 spells them whole and x10
                ' is set to the zero word. Otherwise x00.Remove(2, 1) keeps the first two digits,
                ' and dropping the first of those leaves the tens digit.
                If CDbl(x20) < 20 Then
                    x20 = number1(x20)
                    x10 = "صفر"
                Else
                    x20 = x00.Remove(2, 1)
                    x10 = x20.Remove(0, 1)
                    x20 = number2(x10)
                    x10 = x00.Remove(0, 2)
                    x10 = number1(x10)
                End If
                ' For 300 both parts are zero and only the hundreds word remains; 305 or 320 add
                ' one part, and 345 adds both.
                If x10 = "صفر" Then
                    If x20 = "صفر" Then
                        res = x30
                    Else
                        res = x30 & " و " & x20
                    End If
                Else
                    res = x30 & " و " & x20 & " و " & x10
                End If

            End If
        End If
        readnumber = res
    End Function

    ''' <summary>
    ''' Index 0 holds the lowest chunk: for "1234567" and L = 3, h is 2 and the result is "567",
    ''' "234", "1". t is ByRef and ends holding only the leftover under L characters.
    ''' </summary>
    Private Function SplitL(ByRef t As String, ByVal L As Short) As String()
        Dim h As Short
        If Len(t) Mod L = 0 Then
            h = (Len(t) \ L) - 1
        Else
            h = Len(t) \ L
        End If
        Dim Str(h) As String
        Dim w As Short, i As Short
        While Not Len(t) < L
            w = Len(t) - L
            Str(i) = t.Remove(0, w)
            t = t.Remove(w, L)
            i += 1
        End While
        If Len(t) > 0 Then Str(i) = t
        SplitL = Str
    End Function

    Function GetNumber(ByVal YourString As String) As String
        Dim I As Short
        Dim mystr As String

        If Not IsNumeric(YourString) Then
            GetNumber = ""
            Exit Function
        End If

        ' CLng rounds a fractional input to a whole number, and the round trip through CStr drops
        ' leading zeros, so "007" becomes "7"; a negative value is then spelled as its absolute
        ' value with no sign word.
        Dim MyNumeric As Long = CLng(YourString)
        YourString = CStr(MyNumeric)

        If CLng(YourString) < 0 Then
            YourString = CStr(-1 * CLng(YourString))
        End If

        Dim StrArray() As String
        StrArray = SplitL(YourString, 3)
        Dim mystr3 As String

        For I = LBound(StrArray) To UBound(StrArray)
            ' The group index picks the scale word: 1 is thousand, 2 is million, 3 is billion, 4 is
            ' trillion, 5 is quadrillion, 6 is quintillion. A "000" group gets no scale word.
            Select Case I
                Case 0
                    mystr3 = ""
                Case 1
                    If StrArray(I) <> "000" Then mystr3 = " هزار "
                Case 2
                    If StrArray(I) <> "000" Then mystr3 = " میلیون "
                Case 3
                    If StrArray(I) <> "000" Then mystr3 = " میلیارد "
                Case 4
                    If StrArray(I) <> "000" Then mystr3 = " تریلیون "
                Case 5
                    If StrArray(I) <> "000" Then mystr3 = " کوادریلیون "
                Case 6
                    If StrArray(I) <> "000" Then mystr3 = " کوینتیلیون "
            End Select

            mystr = readnumber(StrArray(I))
            ' A zero group is blanked along with its scale word, which also makes an input of 0
            ' return an empty string.
            If mystr = "صفر" Then
                mystr = ""
                mystr3 = ""
            End If

            StrArray(I) = mystr & mystr3
        Next I

        ' Groups are appended from the highest index down and are separated only by the spaces
        ' around scale words; 2000 gives the word for two followed by the thousand word with a
        ' trailing space.
        For I = UBound(StrArray) To LBound(StrArray) Step -1
            GetNumber &= StrArray(I)
        Next I
    End Function

End Class
