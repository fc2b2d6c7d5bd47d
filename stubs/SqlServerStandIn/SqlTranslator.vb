' Part of the SQL Server stand-in (see Program.vb): T-SQL rewritten for SQLite, and the SQL types.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

' SQL text with its string literals replaced by placeholders (chr 1, index, chr 2) and its
' comments removed, so that rewriting and splitting never look inside a literal.
Public Class Masked
    Public ReadOnly Text As String
    Private ReadOnly literals As New List(Of String)

    Public Sub New(sql As String)
        Dim sb As New StringBuilder
        Dim i = 0
        While i < sql.Length
            Dim c = sql(i)
            Dim nextChar = If(i + 1 < sql.Length, sql(i + 1), ChrW(0))
            If c = "'"c OrElse (Char.ToUpperInvariant(c) = "N"c AndAlso nextChar = "'"c AndAlso (i = 0 OrElse Not IsWordChar(sql(i - 1)))) Then
                Dim start = If(c = "'"c, i, i + 1)
                Dim j = start + 1
                Do While j < sql.Length
                    If sql(j) = "'"c Then
                        If j + 1 < sql.Length AndAlso sql(j + 1) = "'"c Then
                            j += 2
                            Continue Do
                        End If
                        Exit Do
                    End If
                    j += 1
                Loop
                literals.Add(sql.Substring(start, Math.Min(j, sql.Length - 1) - start + 1))
                sb.Append(ChrW(1)).Append(literals.Count - 1).Append(ChrW(2))
                i = j + 1
            ElseIf c = "-"c AndAlso nextChar = "-"c Then
                While i < sql.Length AndAlso sql(i) <> vbLf
                    i += 1
                End While
            ElseIf c = "/"c AndAlso nextChar = "*"c Then
                Dim j = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                i = If(j < 0, sql.Length, j + 2)
                sb.Append(" "c)
            ElseIf c = "["c Then
                Dim j = sql.IndexOf("]"c, i)
                If j < 0 Then j = sql.Length - 1
                sb.Append(sql, i, j - i + 1)
                i = j + 1
            Else
                sb.Append(c)
                i += 1
            End If
        End While
        Text = sb.ToString()
    End Sub

    Private Shared Function IsWordChar(c As Char) As Boolean
        Return Char.IsLetterOrDigit(c) OrElse c = "_"c
    End Function

    Public Function Unmask(s As String) As String
        Return Regex.Replace(s, "\x01(\d+)\x02", Function(m) literals(CInt(m.Groups(1).Value)))
    End Function
End Class

' Rewrites of T-SQL into SQLite, applied to masked text.
Public Module SqlTranslator
    Private ReadOnly TopRx As New Regex("\bSELECT(\s+DISTINCT)?\s+TOP\s*(?:\(([^()]*)\)|(\d+))", RegexOptions.IgnoreCase)

    Public Function Translate(s As String) As String
        s = Regex.Replace(s, "(\[dbo\]|\bdbo)\s*\.\s*", "", RegexOptions.IgnoreCase)
        s = Regex.Replace(s, "\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase)
        Return RewriteTop(s)
    End Function

    ' SELECT TOP (n) ... becomes SELECT ... LIMIT n, the LIMIT going at the end of the
    ' enclosing parentheses or of the statement.
    Private Function RewriteTop(s As String) As String
        Dim m = TopRx.Match(s)
        Do While m.Success
            Dim n = m.Groups(2).Value & m.Groups(3).Value
            Dim rest = s.Substring(m.Index + m.Length)
            Dim depth = 0, endAt = rest.Length
            For i = 0 To rest.Length - 1
                If rest(i) = "("c Then depth += 1
                If rest(i) = ")"c Then
                    If depth = 0 Then endAt = i : Exit For
                    depth -= 1
                End If
            Next
            s = s.Substring(0, m.Index) & "SELECT" & m.Groups(1).Value & rest.Substring(0, endAt).TrimEnd() &
                " LIMIT " & n & " " & rest.Substring(endAt)
            m = TopRx.Match(s)
        Loop
        Return s
    End Function

    Public Function FirstWord(s As String) As String
        Return Regex.Match(s, "^\s*(\w+)").Groups(1).Value.ToUpperInvariant()
    End Function

    ' The last part of a possibly qualified, bracketed name, in lower case.
    Public Function PlainName(name As String) As String
        Dim parts = name.Split("."c)
        Return parts(parts.Length - 1).Trim().Trim("["c, "]"c, """"c).ToLowerInvariant()
    End Function

    ' Splits on sep outside parentheses and brackets.
    Public Function SplitTop(s As String, sep As Char) As List(Of String)
        Dim parts As New List(Of String)
        Dim depth = 0, start = 0, inBracket = False
        For i = 0 To s.Length - 1
            Dim c = s(i)
            If inBracket Then
                If c = "]"c Then inBracket = False
            ElseIf c = "["c Then
                inBracket = True
            ElseIf c = "("c Then
                depth += 1
            ElseIf c = ")"c Then
                depth -= 1
            ElseIf c = sep AndAlso depth = 0 Then
                parts.Add(s.Substring(start, i - start))
                start = i + 1
            End If
        Next
        parts.Add(s.Substring(start))
        Return parts
    End Function

    ' Index of the first match of pattern outside parentheses, or -1.
    Public Function FindTop(s As String, pattern As String) As Integer
        For Each m As Match In Regex.Matches(s, pattern, RegexOptions.IgnoreCase)
            Dim prefix = s.Substring(0, m.Index)
            If prefix.Count(Function(c) c = "("c) = prefix.Count(Function(c) c = ")"c) Then Return m.Index
        Next
        Return -1
    End Function
End Module

Public Enum TypeKind
    Int
    [Decimal]
    Float
    Bit
    Text
    Table
End Enum

' A SQL Server type as declared in SQL or sent by the client.
Public Class SqlType
    Public Kind As TypeKind
    Public Size As Integer      ' bytes for Int and Float, characters for Text (-1: max)
    Public Precision As Integer = 18
    Public Scale As Integer
    Public Wire As Integer      ' the TDS type byte, for types read from the client
    Public TypeName As String   ' the table type of a table-valued parameter
    Public Columns As List(Of SqlType)
    Public IsDefault As Boolean ' a table-valued parameter column sent without values

    Private Shared ReadOnly DeclRx As New Regex("^\s*\[?(\w+)\]?\s*(?:\(\s*(max|\d+)\s*(?:,\s*(\d+)\s*)?\))?\s*$", RegexOptions.IgnoreCase)

    Public ReadOnly Property IsMax As Boolean
        Get
            Return Size < 0 OrElse Size > 4000
        End Get
    End Property

    Public ReadOnly Property IsUnicode As Boolean
        Get
            Return Wire = 0 OrElse Wire = &HE7 OrElse Wire = &HEF
        End Get
    End Property

    Public Shared Function Make(kind As TypeKind, size As Integer) As SqlType
        Return New SqlType With {.Kind = kind, .Size = size}
    End Function

    ' Nothing for a type name it does not know.
    Public Shared Function Parse(decl As String) As SqlType
        Dim m = DeclRx.Match(If(decl, ""))
        If Not m.Success Then Return Nothing
        Dim a = If(Not m.Groups(2).Success, 0, If(m.Groups(2).Value.ToLowerInvariant() = "max", -1, CInt(m.Groups(2).Value)))
        Dim b = If(m.Groups(3).Success, CInt(m.Groups(3).Value), 0)
        Select Case m.Groups(1).Value.ToLowerInvariant()
            Case "int", "integer" : Return Make(TypeKind.Int, 4)
            Case "bigint" : Return Make(TypeKind.Int, 8)
            Case "smallint" : Return Make(TypeKind.Int, 2)
            Case "tinyint" : Return Make(TypeKind.Int, 1)
            Case "bit" : Return Make(TypeKind.Bit, 1)
            Case "float", "double" : Return Make(TypeKind.Float, 8)
            Case "real" : Return Make(TypeKind.Float, 4)
            Case "decimal", "numeric", "dec"
                Return New SqlType With {.Kind = TypeKind.Decimal, .Precision = If(a > 0, a, 18), .Scale = b}
            Case "money" : Return New SqlType With {.Kind = TypeKind.Decimal, .Precision = 19, .Scale = 4}
            Case "nvarchar", "varchar", "nchar", "char", "ntext", "text"
                Return Make(TypeKind.Text, If(a = 0, -1, a))
        End Select
        Return Nothing
    End Function

    ' The type of an expression column, from the values SQLite gave for it.
    Public Shared Function Infer(values As IEnumerable(Of Object)) As SqlType
        Dim result = Make(TypeKind.Int, 4)
        For Each v In values
            If TypeOf v Is String OrElse TypeOf v Is Byte() Then Return Make(TypeKind.Text, 4000)
            If TypeOf v Is Double Then
                result = Make(TypeKind.Float, 8)
            ElseIf TypeOf v Is Long AndAlso result.Kind = TypeKind.Int Then
                result = Make(TypeKind.Int, 8)
            End If
        Next
        Return result
    End Function

    ' Converts a value to this type; Nothing for NULL or for a value that does not convert.
    Public Function Coerce(v As Object) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
        Try
            Select Case Kind
                Case TypeKind.Text
                    Dim s = If(TypeOf v Is Boolean, If(CBool(v), "1", "0"), Convert.ToString(v, CultureInfo.InvariantCulture))
                    Return If(Size > 0 AndAlso s.Length > Size, s.Substring(0, Size), s)
                Case TypeKind.Float
                    Return Convert.ToDouble(v, CultureInfo.InvariantCulture)
                Case TypeKind.Bit
                    Dim flag As Boolean
                    If TypeOf v Is String AndAlso Boolean.TryParse(CStr(v), flag) Then Return flag
                    Return Number(v) <> 0
                Case TypeKind.Decimal
                    ' Adding a zero of the declared scale gives the result that scale, as in SQL Server.
                    Dim s = CByte(Math.Min(Scale, 28))
                    Return Math.Round(Number(v), s, MidpointRounding.AwayFromZero) + New Decimal(0, 0, 0, False, s)
                Case TypeKind.Int
                    Dim n = Math.Truncate(Number(v))
                    Dim max = If(Size = 8, CDec(Long.MaxValue), If(Size = 4, CDec(Integer.MaxValue), If(Size = 2, 32767D, 255D)))
                    If n > max OrElse n < If(Size = 1, 0D, -max - 1) Then Return Nothing
                    Return CLng(n)
            End Select
            Return v
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException OrElse TypeOf ex Is InvalidCastException
            Return Nothing
        End Try
    End Function

    Private Shared Function Number(v As Object) As Decimal
        If TypeOf v Is Boolean Then Return If(CBool(v), 1D, 0D)
        If TypeOf v Is String Then Return Decimal.Parse(CStr(v).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture)
        Return Convert.ToDecimal(v, CultureInfo.InvariantCulture)
    End Function
End Class
