' Sends one block of text to a chat-completion endpoint as a streaming request and appends each
' streamed piece to rtbNote1. When a reply finishes, the text is copied into rtbAImsgs and the
' next paragraph is queued through btnSkip_Click, which makes paragraph processing a chain driven
' by each finished reply. The same partial class also reads metadata from the active WPS document
' over COM: titles, abstracts, keywords, classification number, figure and table captions, and
' numbered section headings. It also parses the model's "【old】→【new】。理由：…" lines into the shared
' edits list. OpenWpsMenuItem_Click must run first, because it sets currentDoc and creates
' chartTitles and sectionTitles, which the extract methods read or append to.
Imports System.Text
Imports System.Net
Imports System.Net.Http
Imports System.IO
Imports System.Management
Imports System.Text.RegularExpressions
Imports System.Threading

Partial Public Class TorviFenEditor
    Inherits Form
    ' 发送内容到AI - 流式版本
    Private Sub SendToAI(userInput As String)
        ' Blank or whitespace-only input sends nothing; the button is re-enabled here because the
        ' Finally block below is never reached on this path.
        If String.IsNullOrWhiteSpace(userInput) Then
            UpdateStatus("✅ 无内容，不发送", "DarkGray")
            btnDeepSeek1.Enabled = True
            Return
        Else
            ' 检查是否需要更新validUserInput
            Dim wordCount As Integer = CountWords(userInput) ' 统计未编辑的字数
            ' The answer count scales with length, for example 600 words with AnswerRate 2 gives
            ' 600/200*2 = 6. CInt rounds halves to even, so 300 words with AnswerRate 3 gives 4.5,
            ' which becomes 4.
            Dim wordsAnswer As Integer = CInt(wordCount / 200 * AnswerRate)
            UpdateStatus("AI正在处理……" & PiecesN, "DarkGray")

            ' The prompt's fixed counts are rewritten per request, so with 6 the text "10条"
            ' becomes "6条" and "20条" becomes "12条".
            Dim updatedSystemPrompt As String = systemPrompt.Replace("10条", $"{wordsAnswer}条").Replace("20条", $"{wordsAnswer * 2}条")

            ' Cleared so that rtbNote1 holds only this reply, which ProcessStreamingResponse
            ' appends to chunk by chunk and then copies out when the reply stops.
            rtbNote1.Text = ""
            ' Timing starts before the request is built and ends after the stream is closed, so it
            ' includes the per-chunk UI updates.
            Dim startTime As DateTime = DateTime.Now
            ' Stays 0 if no chunk carries a usage object.
            Dim totalTokens As Integer = 0
            ' 设置TLS 1.2安全协议
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            ' Only WebException is handled; any other exception propagates, but the Finally still
            ' re-enables the button.
            Try
                ' 每段：清空对话，仅保留 system 指令 + 当前段落文本（保证独立）
                messagesHistory.Clear()
                ' The history is rebuilt for every call, so each request carries exactly one
                ' system message and one user message.
                messagesHistory.Add(New Dictionary(Of String, String) From {
                        {"role", "system"},
                        {"content", updatedSystemPrompt}
                    })
                messagesHistory.Add(New Dictionary(Of String, String) From {
                        {"role", "user"},
                        {"content", userInput}
                    })

                ' 准备请求数据（要求流式 + 启用 usage 统计）
                Dim requestData As New Dictionary(Of String, Object) From {
                        {"model", "deepseek-chat"},
                        {"messages", messagesHistory},
                        {"temperature", temperature},
                        {"max_tokens", maxTokens},
                        {"stream", True},
                        {"stream_options", New Dictionary(Of String, Object) From {{"include_usage", True}}}
                    }

                ' 将请求数据转换为JSON
                Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer()
                ' The messages list serializes as a JSON array of role/content objects;
                ' include_usage is what lets the loop below find a usage field in the stream.
                Dim jsonRequestData As String = serializer.Serialize(requestData)

                ' apiUrl and apiKey are fields of the form; the key is sent as a Bearer token.
                Dim request As HttpWebRequest = WebRequest.Create(apiUrl)
                request.Method = "POST"
                request.ContentType = "application/json"

                ' 添加授权头
                request.Headers.Add("Authorization", $"Bearer {apiKey}")
                ' 300000 ms is five minutes, applied both to getting the response and to each read
                ' or write on the stream.
                request.Timeout = 300000 ' 5分钟超时
                request.ReadWriteTimeout = 300000

                ' 将请求内容写入请求流
                Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes(jsonRequestData)
                ' The length is the UTF-8 byte count, not the character count; a Chinese character
                ' takes three bytes, so "摘要" is 2 characters but 6 bytes.
                request.ContentLength = data.Length

                ' The body is fully written and its stream closed before GetResponse is called.
                Using requestStream As Stream = request.GetRequestStream()
                    requestStream.Write(data, 0, data.Length)
                End Using

                ' 发送请求并处理流式响应
                Using response As HttpWebResponse = request.GetResponse(), responseStream As Stream = response.GetResponseStream(), streamReader As New StreamReader(responseStream)

                ' 逐行读取流式响应
                While Not streamReader.EndOfStream
                    ' Server-sent events arrive one per line; blank separator lines and anything
                    ' without the "data: " prefix fail the test below and are skipped.
                    Dim line As String = streamReader.ReadLine()

                    ' 每次收到流式数据时处理
                    If line.StartsWith("data: ") AndAlso line <> "data: [DONE]" Then
                        ' "data: " is six characters, so Substring(6) leaves just the JSON chunk.
                        Dim jsonData As String = line.Substring(6) ' 去掉"data: "前缀
                        ' A "stop" chunk handled here appends the reply and queues the next
                        ' batch, which starts after this loop has read the usage chunk.
                        ProcessStreamingResponse(jsonData)

                        ' 尝试解析最终的 usage 统计
                        Try
                            ' Each chunk is deserialized a second time here only to look for
                            ' usage; if several chunks carry it, the last one read wins.
                            Dim chunk As Dictionary(Of String, Object) = serializer.Deserialize(Of Dictionary(Of String, Object))(jsonData)
                            If chunk IsNot Nothing AndAlso chunk.ContainsKey("usage") Then
                                Dim usageObj As Dictionary(Of String, Object) = TryCast(chunk("usage"), Dictionary(Of String, Object))
                                If usageObj IsNot Nothing AndAlso usageObj.ContainsKey("total_tokens") Then
                                    totalTokens = CInt(Convert.ToDouble(usageObj("total_tokens")))
                                End If
                            End If
                        Catch
                            ' ignore json parse error
                        End Try
                    End If
                End While
                End Using

                ' Accumulate usage into task-level buffers
                ResetSegmentUsage()
                ' Elapsed milliseconds are recorded for this segment, then the task totals are
                ' logged with the duration in whole seconds, for example 12400 ms gives CInt(12.4)
                ' = 12.
                AccumulateSegmentUsage(totalTokens, CLng((DateTime.Now - startTime).TotalMilliseconds))
                SendUsageLog("单句", TaskSegmentCalls, CInt(TaskDurationMs / 1000), CInt(TaskTokenUsed))
            Catch ex As WebException
                ' Timeouts only update the status line; every other web error is shown in a modal
                ' message box.
                If (ex.Status = WebExceptionStatus.Timeout) Then
                    UpdateStatus("❌ AI 请求超时", "DarkGray")
                Else
                    MsgBox("错误：" & ex.Message)
                End If
            Finally
                ' Runs on success and on any exception, so the send button is never left disabled
                ' after a request.
                btnDeepSeek1.Enabled = True
            End Try
        End If
    End Sub
    ' 处理流式响应的新方法
    Private Sub ProcessStreamingResponseCheck(jsonResponse As String)
        ' Handles chunks the same way as ProcessStreamingResponse, but on "stop" it unlocks the
        ' editing buttons and runs the edit pipeline instead of moving to the next paragraph.
        Try
            ' 解析JSON响应
            Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer()
            Dim responseObj As Dictionary(Of String, Object) = serializer.Deserialize(Of Dictionary(Of String, Object))(jsonResponse)

            ' 提取choices和delta信息
            If responseObj IsNot Nothing AndAlso responseObj.ContainsKey("choices") Then
                Dim choices As Object = responseObj("choices")
                If choices IsNot Nothing AndAlso TypeOf choices Is IEnumerable Then
                    For Each item In choices
                        Dim choice As Dictionary(Of String, Object) = TryCast(item, Dictionary(Of String, Object))
                        If choice IsNot Nothing Then
                            ' 处理delta内容
                            Dim delta As Dictionary(Of String, Object) = If(choice.ContainsKey("delta"), CType(choice("delta"), Dictionary(Of String, Object)), Nothing)

                            If delta IsNot Nothing AndAlso delta.ContainsKey("content") Then
                                ' 获取新增的内容
                                Dim newContent As String = delta("content").ToString()

                                ' 追加到rtbNote1中
                                rtbNote1.AppendText(newContent)
                                ' DoEvents pumps pending window messages so the appended text is
                                ' painted while the read loop keeps the thread busy.
                                Application.DoEvents() ' 更新UI
                            End If

                            ' 检查是否完成
                            If choice.ContainsKey("finish_reason") Then
                                ' Intermediate chunks carry a null finish_reason; TryCast turns it
                                ' into Nothing, so only the final chunk satisfies the test below.
                                Dim reason As String = TryCast(choice("finish_reason"), String)
                                If reason = "stop" Then
                                    btnPasteToDoc.Enabled = True
                                    btnDeepSeek1.Enabled = True
                                    btnPrevParagraph.Enabled = True
                                    btnSkip.Enabled = True
                                    ' The edit steps run in a fixed order, first extracting edits
                                    ' from the finished reply, then applying them, then proofing,
                                    ' with short blocking sleeps in between.
                                    isProofed = False ' 校对完成后，标记为未校对
                                    ExtractEdits2() ' 更新AI提出的编辑意见
                                    Thread.Sleep(50)
                                    ApplyEdits()
                                    Thread.Sleep(200)
                                    proofEdits()
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            Debug.WriteLine($"解析流式数据时出错: {ex.Message}")
            UpdateStatus($"解析响应时出错: {ex.Message}", "DarkGray")
        End Try
    End Sub
    ' 处理流式响应的新方法
    Private Sub ProcessStreamingResponse(jsonResponse As String)
        ' Called once per "data:" line from SendToAI; a chunk with no choices, such as a
        ' usage-only chunk, passes through without effect.
        Try
            ' 解析JSON响应
            Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer()
            Dim responseObj As Dictionary(Of String, Object) = serializer.Deserialize(Of Dictionary(Of String, Object))(jsonResponse)

            ' 提取choices和delta信息
            If responseObj IsNot Nothing AndAlso responseObj.ContainsKey("choices") Then
                Dim choices As Object = responseObj("choices")
                If choices IsNot Nothing AndAlso TypeOf choices Is IEnumerable Then
                    For Each item In choices
                        Dim choice As Dictionary(Of String, Object) = TryCast(item, Dictionary(Of String, Object))
                        If choice IsNot Nothing Then
                            ' 处理delta内容
                            Dim delta As Dictionary(Of String, Object) = If(choice.ContainsKey("delta"), CType(choice("delta"), Dictionary(Of String, Object)), Nothing)

                            If delta IsNot Nothing AndAlso delta.ContainsKey("content") Then
                                ' 获取新增的内容
                                Dim newContent As String = delta("content").ToString()

                                ' 追加到rtbNote1中
                                rtbNote1.AppendText(newContent)
                                ' Repaints the form between chunks while the caller's read loop is
                                ' still running.
                                Application.DoEvents() ' 更新UI
                            End If

                            ' 检查是否完成
                            If choice.ContainsKey("finish_reason") Then
                                Dim reason As String = TryCast(choice("finish_reason"), String)
                                If reason = "stop" Then
                                    ' Replies build up in rtbAImsgs, separated by CRLF, with no
                                    ' leading break before the first one.
                                    If rtbAImsgs.Text = "" Then rtbAImsgs.Text = rtbNote1.Text Else rtbAImsgs.Text = rtbAImsgs.Text & vbCrLf & rtbNote1.Text
                                    ' The cursor is moved past the current paragraph before
                                    ' isEndofDoc is tested, so the flag reflects the position
                                    ' after the move.
                                    SkipToParagraphEnd()
                                    ' At the end of the document, processing stops instead of
                                    ' moving on to the next paragraph. The next batch starts once
                                    ' this reply has been read to its end and its response closed.
                                    If Not isEndofDoc Then
                                        BeginInvoke(Sub() btnSkip_Click(Me, New EventArgs()))
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ' A bad chunk is logged and shown in the status line, and the stream keeps being read.
            Debug.WriteLine($"解析流式数据时出错: {ex.Message}")
            UpdateStatus($"解析响应时出错: {ex.Message}", "DarkGray")
        End Try
    End Sub

    ''' <summary>
    ''' Fills each labelled field with the text between its label and the next paragraph mark, then
    ''' collects captions by regex and replaces chartTitles with them.
    ''' </summary>
    Private Sub ExtractDocumentInfo()
        ' 6. 遍历所有图的标题，保存到一个列表中，包括“图”前面以数字开头并跟着文字或空格,和文字或空格前面有“Fig”并且在其后跟数字的情形
        ' 7. 遍历所有表的标题，保存到一个列表中，包括“表”前面以数字开头并跟着文字或空格,和文字或空格前面有“Table”并且在其后跟数字的情形
        Try
            Dim content As String = currentDoc.Content.Text
            chineseTitle = ExtractDoc("标题：", "\r")
            englishTitle = ExtractDoc("Title:", "\r")
            chineseAbstract = ExtractDoc("摘要：", "\r")
            englishAbstract = ExtractDoc("Abstract:", "\r")
            chineseKeywords = ExtractDoc("关键词：", "\r")
            englishKeywords = ExtractDoc("Keywords:", "\r")
            chineseClassificationNumber = ExtractDoc("中图分类号：", "\r")
            Dim figureList = New List(Of String)()
            Dim figureListEn As New List(Of String)()
            ' A caption must start right after a paragraph mark with 图, digits and a space, and it
            ' runs lazily to the next mark, so "\r图3 实验装置\r" yields "图3 实验装置" after Trim.
            Dim figureMatches As MatchCollection = Regex.Matches(content, "\r图\d+ [\s\S]*?\r", RegexOptions.Multiline)
            For Each figMatch As Match In figureMatches
                figureList.Add(figMatch.Groups(0).Value.Trim())
            Next
            ' English figure captions need "Fig", then digits somewhere after it, and the match
            ' ends at the first paragraph mark after those digits.
            Dim figureMatchesEn As MatchCollection = Regex.Matches(content, "\rFig[\s\S]*?\d+[\s\S]*?\r", RegexOptions.Multiline)
            For Each figMatch As Match In figureMatchesEn
                figureListEn.Add(figMatch.Groups(0).Value.Trim())
            Next
            Dim tableList = New List(Of String)()
            Dim tableListEn As New List(Of String)()
            Dim tableMatches As MatchCollection = Regex.Matches(content, "\r表\d+[\s\S]*?\r", RegexOptions.Multiline)
            For Each tblMatch As Match In tableMatches
                tableList.Add(tblMatch.Groups(0).Value.Trim())
            Next
            Dim tableMatchesEn As MatchCollection = Regex.Matches(content, "\rTable \d+[\s\S]*?\r", RegexOptions.Multiline)
            For Each tblMatch As Match In tableMatchesEn
                tableListEn.Add(tblMatch.Groups(0).Value.Trim())
            Next

            Dim FigureListText As String = String.Join(vbCrLf, figureList) & vbCrLf & String.Join(vbCrLf, figureListEn)
            Dim TableListText As String = String.Join(vbCrLf, tableList) & vbCrLf & String.Join(vbCrLf, tableListEn)
            ' Order is Chinese figures, English figures, Chinese tables, English tables, and any
            ' previous contents of chartTitles are discarded.
            chartTitles = figureList.Concat(figureListEn).Concat(tableList).Concat(tableListEn).ToList()
        Catch ex As Exception
            ' On a COM or regex error the fields already assigned keep their new values and the
            ' rest keep their old ones.
            UpdateStatus("文档访问错误: " & ex.Message, "DarkGray")
            Return
        End Try
    End Sub
    ''' <summary>
    ''' startStr and endStr are regex pattern text, so callers pass "\r" as a pattern that matches a
    ''' carriage return, and a label containing regex metacharacters would be read as pattern
    ''' syntax.
    ''' </summary>
    Private Function ExtractDoc(startStr As String, endStr As String) As String
        Dim content As String = currentDoc.Content.Text
        ' 正则表达式模式，匹配从起始标记之后到结束标记的内容
        Dim pattern As String = $"{startStr}([\s\S]*?){endStr}"
        ' 应用正则表达式
        Dim found As Match = Regex.Match(content, pattern, RegexOptions.Multiline)

        ' 检查是否找到匹配项
        If found.Success Then
            ' 提取匹配的内容
            Return found.Groups(1).Value.Trim()
        Else
            ' An absent label gives an empty string; for example "摘要：本文研究…\r" gives "本文研究…".
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Takes the first line of the document as the Chinese title and the next non-blank line as the
    ''' English title.
    ''' </summary>
    Private Sub ExtractTitles()
        ' 获取文档的全部内容
        Dim content As String = currentDoc.Content.Text

        ' 根据文档的实际格式调整分割和识别逻辑
        Dim lines As String() = content.Split(New String() {vbCrLf, vbCr, vbLf}, StringSplitOptions.None)

        ' 假设第一行是中文标题
        If lines.Length >= 1 Then
            ' A blank first line leaves the Chinese title empty, while the English title still
            ' comes from the first non-blank line after it.
            chineseTitle = lines(0).Trim()
        End If

        ' 假设第二行或者包含英文的行是英文标题
        For i = 1 To lines.Length - 1
            If lines(i).Trim().Length > 0 Then
                englishTitle = lines(i).Trim()
                Exit For
            End If
        Next
    End Sub

    Private Sub ExtractAbstracts()
        ' 获取文档的全部内容
        Dim content As String = currentDoc.Content.Text

        ' 根据文档的实际格式调整分割和识别逻辑
        Dim lines As String() = content.Split(New String() {vbCrLf, vbCr, vbLf}, StringSplitOptions.None)

        ' Every matching line overwrites the previous value, so the last abstract line found wins.
        For i = 0 To lines.Length - 1
            If lines(i).Trim().StartsWith("摘要：") Then
                ' "摘要：" is three characters, so Substring(3) drops exactly the label.
                chineseAbstract = lines(i).Substring(3).Trim()
            ElseIf lines(i).Trim().StartsWith("Abstract:") Then
                ' "Abstract:" is nine characters; for example "Abstract: This paper…" gives "This
                ' paper…" after Trim.
                englishAbstract = lines(i).Substring(9).Trim()
            End If
        Next
    End Sub

    Private Sub ExtractKeywords()
        ' 获取文档的全部内容
        Dim content As String = currentDoc.Content.Text

        ' 根据文档的实际格式调整分割和识别逻辑
        Dim lines As String() = content.Split(New String() {vbCrLf, vbCr, vbLf}, StringSplitOptions.None)

        For i = 0 To lines.Length - 1
            ' Like the abstracts, the last matching line wins; "关键词：" is four characters.
            If lines(i).Trim().StartsWith("关键词：") Then
                chineseKeywords = lines(i).Substring(4).Trim()
            ElseIf lines(i).Trim().StartsWith("Keywords:") OrElse lines(i).Trim().StartsWith("Key words:") Then
                ' The label is "Keywords:" or "Key words:", so the text after its colon is taken.
                englishKeywords = lines(i).Substring(lines(i).IndexOf(":") + 1).Trim()
            End If
        Next
    End Sub

    Private Sub ExtractClassificationNumber()
        ' 获取文档的全部内容
        Dim content As String = currentDoc.Content.Text

        ' 根据文档的实际格式调整分割和识别逻辑
        Dim lines As String() = content.Split(New String() {vbCrLf, vbCr, vbLf}, StringSplitOptions.None)

        ' Unlike the other scans, this one stops at the first match; "中图分类号：" is six characters.
        For i = 0 To lines.Length - 1
            If lines(i).Trim().StartsWith("中图分类号：") Then
                chineseClassificationNumber = lines(i).Substring(6).Trim()
                Exit For
            End If
        Next
    End Sub

    Private Sub ExtractChartTitles()
        ' 获取文档的全部内容
        Dim content As String = currentDoc.Content.Text

        ' 根据文档的实际格式调整分割和识别逻辑
        Dim lines As String() = content.Split(New String() {vbCrLf, vbCr, vbLf}, StringSplitOptions.None)

        ' The test is only a prefix check, so any line starting with 图 qualifies; the next line is
        ' always joined on, because a caption may span two lines.
        For i = 0 To lines.Length - 1
            If lines(i).Trim().StartsWith("图") OrElse lines(i).Trim().StartsWith("Figure") OrElse lines(i).Trim().StartsWith("Fig.") Then
                ' 合并可能跨越多行的图表标题
                Dim title As String = lines(i).Trim()
                If i + 1 < lines.Length Then
                    title &= Environment.NewLine & lines(i + 1).Trim()
                End If

                ' Appends rather than replaces, so chartTitles must already exist;
                ' OpenWpsMenuItem_Click creates it first.
                chartTitles.Add(title)
            End If
        Next
    End Sub

    Private Sub ExtractSectionTitles()
        ' 获取文档的全部内容
        Dim content As String = currentDoc.Content.Text

        ' 根据文档的实际格式调整分割和识别逻辑
        Dim lines As String() = content.Split(New String() {vbCrLf, vbCr, vbLf}, StringSplitOptions.None)

        ' Matches numbered headings such as "2.1 实验方法" or "12 Results". "2.1实验" is skipped because
        ' whitespace must follow the number.
        For Each line In lines
            ' 检查是否为章节标题的格式
            If Regex.IsMatch(line.Trim(), "^\d+(\.\d+)*\s+\S") Then
                ' 直接添加到列表中
                sectionTitles.Add(line.Trim())
            End If
        Next
    End Sub
    ''' <summary>
    ''' GetObject with no path attaches to an already running instance; if none is running it
    ''' throws, and the Catch shows the error in the status line.
    ''' </summary>
    Private Sub OpenWpsMenuItem_Click(sender As Object, e As EventArgs)
        ' 使用WPS的COM组件打开文档
        Try
            wpsApp = GetObject(, "Kwps.Application")
            currentDoc = wpsApp.ActiveDocument
            currentSelection = wpsApp.Selection ' Get the application's current selection
            ' The selection is collapsed to the start of the document, so the paragraph read at
            ' the end is the first one.
            currentSelection.Start = 0
            currentSelection.End = 0
            ' Both lists start empty for each document opened.
            chartTitles = New List(Of String)()
            sectionTitles = New List(Of String)()
            ' The extract steps run after both lists are created, because the chart and section
            ' scans append to them.
            ExtractTitles()
            ExtractAbstracts()
            ExtractKeywords()
            ExtractClassificationNumber()
            ExtractChartTitles()
            ExtractSectionTitles()
            MessageBox.Show("中文标题: " & chineseTitle & vbNewLine &
                    "英文标题: " & englishTitle & vbNewLine &
                    "中文摘要: " & chineseAbstract & vbNewLine &
                    "英文摘要: " & englishAbstract & vbNewLine &
                    "中文关键词: " & chineseKeywords & vbNewLine &
                    "英文关键词: " & englishKeywords & vbNewLine &
                    "中图分类号: " & chineseClassificationNumber & vbNewLine &
                    "图表标题: " & String.Join(vbNewLine, chartTitles) & vbNewLine &
                    "章节标题: " & String.Join(vbNewLine, sectionTitles))
            ' MessageBox.Show is modal, so reading the paragraph waits until the summary dialog is
            ' closed.
            ReadCurrentParagraphFromCursor()

        Catch ex As Exception
            UpdateStatus("无法打开WPS文档: " & ex.Message, "DarkGray")
        End Try
    End Sub
    ' 检查字符串中汉字之间是否存在空格
    Private Function ChineseCharsHaveSpace(s As String) As Boolean
        ' The range U+4E00–U+9FFF is the CJK Unified Ideographs block; "实 验" matches, while "实验"
        ' and "实a验" do not.
        Dim hanSpace As New Regex("[\u4e00-\u9fff]\s+[\u4e00-\u9fff]")
        Return hanSpace.IsMatch(s)
    End Function
    ''' <summary>
    ''' Expects lines like "【old】→【new】。理由：reason 决定：〖…〗 建议：〖…〗" and keeps only edits that pass the
    ''' filter below.
    ''' </summary>
    Private Sub ExtractEdits()
        edits.Clear() ' 清空之前的修改记录
        ' VB strings have no escapes, so "\n" and "\r" here are literal two-character sequences,
        ' split on alongside real line breaks.
        Dim lines = rtbNote1.Text.Split({vbCrLf, vbLf, "\n", "\r"}, StringSplitOptions.None)
        For Each edit In lines
            If edit.Contains("→") AndAlso edit.Contains("。理由：") Then
                Dim parts = edit.Split({"→"}, StringSplitOptions.None)
                ' A line with more than one arrow splits into more than two parts and is skipped.
                If parts.Length = 2 Then
                    Dim findText = parts(0).Trim()
                    findText = GetBetween(findText, "【", "】")
                    Dim replaceText = parts(1).Split({"。理由："}, StringSplitOptions.None)(0).Trim()
                    replaceText = GetBetween(replaceText, "【", "】")
                    Dim editReason = ""
                    If parts(1).Contains("。理由：") Then
                        ' 如果理由在→号后面，提取理由
                        editReason = parts(1).Split({"。理由："}, StringSplitOptions.None)(1).Split({"决定："}, StringSplitOptions.None)(0).Trim()
                    End If
                    ' A line without "决定：" or "建议：" gets an empty decision or suggestion.
                    Dim decision = If(parts(1).Contains("决定："), parts(1).Split({"决定："}, StringSplitOptions.None)(1).Trim(), "")
                    decision = GetBetween(decision, "〖", "〗")
                    Dim suggest = If(parts(1).Contains("建议："), parts(1).Split({"建议："}, StringSplitOptions.None)(1).Trim(), "")
                    suggest = GetBetween(suggest, "〖", "〗")

                    ' 验证修改是否符合要求
                    Dim hasScript As Boolean = HasSuperscriptOrSubscript(replaceText)
                    ' An edit is kept only if it is not marked "不改", actually changes the text,
                    ' adds no superscript or subscript, and its original has no space between Han
                    ' characters.
                    If decision <> "不改" AndAlso findText <> replaceText AndAlso Not hasScript AndAlso Not ChineseCharsHaveSpace(findText) Then
                        edits.Add(New Dictionary(Of String, String) From {
                        {"findText", findText},
                        {"replacedText", replaceText},
                        {"editReason", editReason},
                        {"decision", decision},
                        {"suggest", suggest}
                    })
                    End If
                End If
            End If
        Next
        ' Blocks the calling thread for half a second before reporting the count.
        Thread.Sleep(500)
        ' 输出验证后的修改记录
        UpdateStatus("已提取" & edits.Count & "条修改意见。", "DarkGray")
        ' The click handler is called directly, as if the user had clicked the reply box.
        rtbNote1_Click(rtbNote1, New EventArgs())
    End Sub
    ''' <summary>
    ''' Parses the same line format as ExtractEdits but keeps every parsed line without filtering,
    ''' and adds an "HLText" entry produced by FindDifferences.
    ''' </summary>
    Private Sub ExtractEditsProof()

        edits.Clear() ' 清空之前的修改记录
        Dim text As String = rtbNote1.Text
        Dim decisionCount As Integer = 0
        Dim findText As String = ""
        Dim replaceText As String = ""
        Dim editReason As String = ""
        Dim decision As String = ""
        Dim suggest As String = ""
        Dim revisedText As String = ""
        ' 分割输入文本为每一行
        Dim lines As String() = text.Split({vbCrLf, vbLf, "\n", "\r"}, StringSplitOptions.None)

        ' 遍历每一行，提取修改意见
        For Each line In lines
            If line.Contains("→") AndAlso line.Contains("。理由：") Then
                ' 以→为分隔符，提取第一个【】前后的两段文本
                Dim parts = line.Split(New String() {"→"}, StringSplitOptions.None)

                ' 检查是否提取到两段文本
                If parts.Length = 2 Then
                    ' 第一段文本
                    findText = parts(0).Trim()
                    findText = GetBetween(findText, "【", "】")
                    ' 第二段文本
                    replaceText = parts(1).Split(New String() {"。理由："}, StringSplitOptions.None)(0).Trim()
                    replaceText = GetBetween(replaceText, "【", "】")
                    ' 提取理由，如果有
                    editReason = ""
                    ' Here the reason is split on "理由：" without the leading "。", unlike
                    ' ExtractEdits.
                    If parts(1).Contains("理由：") Then
                        editReason = parts(1).Split(New String() {"理由："}, StringSplitOptions.None)(1).Split(New String() {"决定："}, StringSplitOptions.None)(0).Trim()
                    End If
                    ' The decision is taken between "决定：〖" and "〗"; an empty result defaults to
                    ' "改", so every stored edit has a decision.
                    decision = GetBetween(parts(1), "决定：〖", "〗")
                    suggest = GetBetween(parts(1), "建议：〖", "〗")
                    If decision = "" Then decision = "改"
                    revisedText = FindDifferences(findText, replaceText)
                    Dim hasScript As Boolean = HasSuperscriptOrSubscript(replaceText)
                    ' 添加到Edits
                    edits.Add(New Dictionary(Of String, String) From {
                                {"findText", findText},
                                {"replacedText", replaceText},
                                {"editReason", editReason},
                                {"decision", decision},
                                {"suggest", suggest},
                                {"HLText", revisedText}
                            })
                    ' Each parsed decision and suggestion goes to the debug output, separated by
                    ' "-".
                    Debug.Print(decision & "-" & suggest)
                End If
            End If

        Next
    End Sub

End Class
