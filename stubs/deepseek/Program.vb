' Stand-in for DeepSeek's chat API (a remote service that cannot be reached here): a small HTTP
' server on 127.0.0.1 answering POST /v1/chat/completions, plain (choices[0].message.content,
' usage.total_tokens) and streamed (data: chunks with choices[0].delta.content, a "stop" chunk, a
' usage chunk, data: [DONE]). It does small real work on the user text: common errors from a short
' table are answered as lines in the prompt's format; the second review (the secondary review
' prompt) gets back the well-formed item lines it was given; "ping" gets a short reply.
' Usage: mono DeepSeekStandIn.exe <port> [request log file]
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Web.Script.Serialization

Module Program
    ' term, correction, reason, suggestion
    Private ReadOnly ErrorTable As String(,) = {
        {"粘度", "黏度", "术语规范，""粘度""应为""黏度""", "不核"},
        {"其它", "其他", "用词规范，""其它""应为""其他""", "不核"},
        {"分子量", "相对分子质量", "术语规范，""分子量""应为""相对分子质量""", "需核"},
        {"亟需", "亟须", "用词错误，""亟需""应为""亟须""", "不核"},
        {"PH值", "pH", "知识性错误，pH中p应小写，且""值""多余", "不核"},
        {"摩尔数", "物质的量", "术语规范，""摩尔数""应为""物质的量""", "需核"}}
    Private ReadOnly ItemLine As New Regex("【([^【】]+)】→【([^【】]+)】。理由：(.*?)。?决定：〖(改|可改|不改)〗。建议：〖(不核|需核)〗。")
    Private logPath As String
    Private ReadOnly logLock As New Object

    Sub Main(args As String())
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 8765)
        If args.Length > 1 Then logPath = args(1)
        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Console.WriteLine($"DeepSeek stand-in listening on http://127.0.0.1:{port}/v1/chat/completions")
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            ThreadPool.QueueUserWorkItem(Sub() Handle(context))
        Loop
    End Sub

    Private Sub Handle(context As HttpListenerContext)
        Dim response As HttpListenerResponse = context.Response
        Try
            Dim request As HttpListenerRequest = context.Request
            Dim auth As String = request.Headers("Authorization")
            Dim body As String
            Using reader As New StreamReader(request.InputStream, Encoding.UTF8)
                body = reader.ReadToEnd()
            End Using
            If request.HttpMethod <> "POST" OrElse Not request.Url.AbsolutePath.EndsWith("/chat/completions") Then
                Send(response, 404, "{""error"":{""message"":""not found""}}") : Return
            End If
            ' Any key after "Bearer " is accepted here, while the real service also refuses an
            ' unrecognized key with 401.
            If String.IsNullOrEmpty(auth) OrElse Not auth.StartsWith("Bearer ") Then
                Send(response, 401, "{""error"":{""message"":""Authentication Fails, no api key""}}") : Return
            End If
            Dim json As New JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}
            ' The request's model field is never read, so any model name is answered, unlike the
            ' real API, which rejects a model it does not offer.
            Dim req As Dictionary(Of String, Object) = json.Deserialize(Of Dictionary(Of String, Object))(body)
            Dim systemText As String = "", userText As String = ""
            For Each m As Dictionary(Of String, Object) In CType(req("messages"), ArrayList)
                If CStr(m("role")) = "system" Then systemText = CStr(m("content"))
                If CStr(m("role")) = "user" Then userText = CStr(m("content"))
            Next
            Dim stream As Boolean = req.ContainsKey("stream") AndAlso CBool(req("stream"))
            Log($"auth={auth} stream={stream} user={userText.Length}")
            Dim answer As String = MakeAnswer(systemText, userText)
            ' This cuts the answer to max_tokens characters and still reports finish_reason
            ' "stop", whereas the real API counts tokens and reports "length" for a reply cut
            ' short.
            If req.ContainsKey("max_tokens") AndAlso CInt(req("max_tokens")) < answer.Length Then answer = answer.Substring(0, CInt(req("max_tokens")))
            ' One token a character, as an estimate.
            Dim usage As New Dictionary(Of String, Object) From {
                {"prompt_tokens", systemText.Length + userText.Length}, {"completion_tokens", answer.Length},
                {"total_tokens", systemText.Length + userText.Length + answer.Length}}
            If stream Then
                response.ContentType = "text/event-stream; charset=utf-8"
                response.SendChunked = True
                Using writer As New StreamWriter(response.OutputStream, New UTF8Encoding(False))
                    For i As Integer = 0 To answer.Length - 1 Step 16
                        Dim piece As String = answer.Substring(i, Math.Min(16, answer.Length - i))
                        writer.Write("data: " & json.Serialize(Chunk(New Dictionary(Of String, Object) From {{"content", piece}}, Nothing)) & vbLf & vbLf)
                    Next
                    writer.Write("data: " & json.Serialize(Chunk(New Dictionary(Of String, Object), "stop")) & vbLf & vbLf)
                    writer.Write("data: " & json.Serialize(New Dictionary(Of String, Object) From {{"choices", New Object() {}}, {"usage", usage}}) & vbLf & vbLf)
                    writer.Write("data: [DONE]" & vbLf & vbLf)
                End Using
            Else
                ' The plain reply has no id, model or created fields, which the real service
                ' returns with every completion.
                Dim reply As New Dictionary(Of String, Object) From {
                    {"object", "chat.completion"},
                    {"choices", New Object() {New Dictionary(Of String, Object) From {
                        {"index", 0},
                        {"message", New Dictionary(Of String, Object) From {{"role", "assistant"}, {"content", answer}}},
                        {"finish_reason", "stop"}}}},
                    {"usage", usage}}
                Send(response, 200, json.Serialize(reply))
            End If
        Catch ex As Exception
            Try
                Send(response, 500, "{""error"":{""message"":""" & ex.Message.Replace("""", "'") & """}}")
            Catch
            End Try
        Finally
            response.Close()
        End Try
    End Sub

    Private Function Chunk(delta As Dictionary(Of String, Object), finishReason As String) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {
            {"object", "chat.completion.chunk"},
            {"choices", New Object() {New Dictionary(Of String, Object) From {{"index", 0}, {"delta", delta}, {"finish_reason", finishReason}}}}}
    End Function

    ''' <summary>The reply text: item lines for a review, the given items for the second review, a word for anything else.</summary>
    Friend Function MakeAnswer(systemText As String, userText As String) As String
        If userText.Trim() = "ping" Then Return "pong"
        Dim lines As New List(Of String)
        If systemText.Contains("复审") Then
            For Each m As Match In ItemLine.Matches(userText)
                lines.Add($"{lines.Count + 1}.{m.Value}")
            Next
        Else
            For k As Integer = 0 To ErrorTable.GetUpperBound(0)
                Dim term As String = ErrorTable(k, 0)
                Dim at As Integer = userText.IndexOf(term, StringComparison.Ordinal)
                If at < 0 Then Continue For
                Dim snippet As String = SnippetAround(userText, at, term.Length)
                Dim replaced As String = snippet.Replace(term, "『" & ErrorTable(k, 1) & "』")
                lines.Add($"{lines.Count + 1}.【{snippet}】→【{replaced}】。理由：{ErrorTable(k, 2)}。决定：〖改〗。建议：〖{ErrorTable(k, 3)}〗。")
            Next
        End If
        Return If(lines.Count = 0, "无修改意见。", String.Join(vbLf, lines))
    End Function

    ''' <summary>The term with up to three characters of its own line on each side, no brackets or breaks.</summary>
    Private Function SnippetAround(text As String, at As Integer, length As Integer) As String
        Dim st As Integer = at, en As Integer = at + length
        While st > 0 AndAlso at - st < 3 AndAlso "【】『』".IndexOf(text(st - 1)) < 0 AndAlso Not Char.IsControl(text(st - 1))
            st -= 1
        End While
        While en < text.Length AndAlso en - at - length < 3 AndAlso "【】『』".IndexOf(text(en)) < 0 AndAlso Not Char.IsControl(text(en))
            en += 1
        End While
        Return text.Substring(st, en - st)
    End Function

    Private Sub Send(response As HttpListenerResponse, status As Integer, text As String)
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(text)
        response.StatusCode = status
        response.ContentType = "application/json; charset=utf-8"
        response.ContentLength64 = bytes.Length
        response.OutputStream.Write(bytes, 0, bytes.Length)
    End Sub

    Private Sub Log(line As String)
        If logPath Is Nothing Then Return
        SyncLock logLock
            File.AppendAllText(logPath, line & Environment.NewLine)
        End SyncLock
    End Sub
End Module
