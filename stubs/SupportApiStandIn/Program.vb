' Stand-in for the support-level REST API that frmSupportApi calls, keeping contacts in memory.
Imports System.Net
Imports System.Text
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.Unicode

Public Class Contact
    Public Property id As Long
    Public Property fldRowNo As Integer
    Public Property fldCodeMoshtari As String
    Public Property fldName As String
    Public Property fldSemat As String
    Public Property fldMobile As String
    Public Property fldLevel As String
End Class

Public Class SwapRequest
    Public Property Code As String
    Public Property CurrentRowNo As Integer
    Public Property TargetRowNo As Integer
End Class

Module Program
    Private ReadOnly Contacts As New List(Of Contact)
    Private ReadOnly Levels As New Dictionary(Of String, String)
    Private NextId As Long = 1
    Private ReadOnly JsonOpts As New JsonSerializerOptions With {
        .PropertyNameCaseInsensitive = True,
        .Encoder = JavaScriptEncoder.Create(UnicodeRanges.All)}

    Sub Main(args As String())
        Dim port = 5080
        Dim i = 0
        While i < args.Length
            If args(i) = "--port" AndAlso i + 1 < args.Length Then
                port = Integer.Parse(args(i + 1))
                i += 1
            ElseIf args(i).Contains("="c) Then
                Dim p = args(i).IndexOf("="c)
                Levels(args(i).Substring(0, p)) = args(i).Substring(p + 1)
            End If
            i += 1
        End While

        Dim prefix = "http://127.0.0.1:" & port & "/"
        Dim listener As New HttpListener()
        listener.Prefixes.Add(prefix)
        listener.Start()
        Console.WriteLine("listening on " & prefix)

        While True
            Dim ctx = listener.GetContext()
            Try
                Handle(ctx)
            Catch ex As Exception
                Console.Error.WriteLine(ex.Message)
                Try
                    Reply(ctx, 500, Nothing)
                Catch
                End Try
            End Try
        End While
    End Sub

    Private Sub Handle(ctx As HttpListenerContext)
        Dim req = ctx.Request
        Dim method = req.HttpMethod.ToUpperInvariant()
        Dim path = req.Url.AbsolutePath.TrimEnd("/"c)
        Const Base = "/api/levelsupport"
        Dim lowerPath = path.ToLowerInvariant()

        If method = "GET" AndAlso lowerPath = Base Then
            Dim code = req.QueryString("code")
            Dim list = Contacts.Where(Function(c) c.fldCodeMoshtari = code).
                OrderBy(Function(c) c.fldRowNo).ThenBy(Function(c) c.id).ToList()
            Reply(ctx, 200, list)
        ElseIf method = "POST" AndAlso lowerPath = Base Then
            Dim c = JsonSerializer.Deserialize(Of Contact)(ReadBody(req), JsonOpts)
            c.id = NextId
            NextId += 1
            Contacts.Add(c)
            Reply(ctx, 201, c)
        ElseIf method = "PUT" AndAlso lowerPath = Base & "/rowno/swap" Then
            Dim s = JsonSerializer.Deserialize(Of SwapRequest)(ReadBody(req), JsonOpts)
            Dim cur = Contacts.FirstOrDefault(Function(c) c.fldCodeMoshtari = s.Code AndAlso c.fldRowNo = s.CurrentRowNo)
            If cur Is Nothing Then
                Reply(ctx, 404, Nothing)
                Return
            End If
            Dim tgt = Contacts.FirstOrDefault(Function(c) c.fldCodeMoshtari = s.Code AndAlso c.fldRowNo = s.TargetRowNo AndAlso c IsNot cur)
            If tgt IsNot Nothing Then tgt.fldRowNo = s.CurrentRowNo
            cur.fldRowNo = s.TargetRowNo
            Reply(ctx, 200, True)
        ElseIf method = "GET" AndAlso lowerPath.StartsWith(Base & "/getlevelsupporttype/") Then
            Dim code = Uri.UnescapeDataString(path.Substring((Base & "/getlevelsupporttype/").Length))
            Dim level As String = Nothing
            If Not Levels.TryGetValue(code, level) Then level = ""
            Reply(ctx, 200, level)
        ElseIf (method = "PUT" OrElse method = "DELETE") AndAlso lowerPath.StartsWith(Base & "/") Then
            Dim id As Long
            If Not Long.TryParse(path.Substring(Base.Length + 1), id) Then
                Reply(ctx, 404, Nothing)
                Return
            End If
            Dim idx = Contacts.FindIndex(Function(c) c.id = id)
            If idx < 0 Then
                Reply(ctx, 404, Nothing)
            ElseIf method = "PUT" Then
                Dim c = JsonSerializer.Deserialize(Of Contact)(ReadBody(req), JsonOpts)
                c.id = id
                Contacts(idx) = c
                Reply(ctx, 200, c)
            Else
                Contacts.RemoveAt(idx)
                Reply(ctx, 200, True)
            End If
        Else
            Reply(ctx, 404, Nothing)
        End If
    End Sub

    Private Function ReadBody(req As HttpListenerRequest) As String
        Using r As New IO.StreamReader(req.InputStream, Encoding.UTF8)
            Return r.ReadToEnd()
        End Using
    End Function

    Private Sub Reply(ctx As HttpListenerContext, status As Integer, value As Object)
        Dim res = ctx.Response
        res.StatusCode = status
        If value IsNot Nothing Then
            Dim bytes = Encoding.UTF8.GetBytes(JsonSerializer.Serialize(value, value.GetType(), JsonOpts))
            res.ContentType = "application/json; charset=utf-8"
            res.ContentLength64 = bytes.Length
            res.OutputStream.Write(bytes, 0, bytes.Length)
        End If
        res.Close()
    End Sub
End Module
