' Connects to a running Word or WPS instance over COM, reads its text in batches or segments,
' sends text to a chat-completion web API, and rewrites number and reference formatting in the
' document. collectDocx fills the shared wpsApp, currentDoc and currentSelection fields, and the
' selection-based readers depend on them, so it must succeed before those readers run. AutoCheck
' and OneCheck fill SegmentsList, from the document or from pasted text, and then pass it to
' StartBatchConcurrentSend. ReadMultipleParagraphs instead grows the live selection into one
' batch, copies it as RTF into the rich text boxes and fires the DeepSeek button handler.
Imports System.IO
Imports System.Net
Imports System.Uri
Imports System.Text.RegularExpressions
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Threading
Imports WinForms = System.Windows.Forms
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Media
Imports System.Data
Imports System.Text
Imports System.Net.Http.Headers
Imports System.Security.Cryptography
Imports System.Management
Imports Word = Microsoft.Office.Interop.Word

Partial Public Class TorviFenEditor
    Inherits System.Windows.Forms.Form


    '同步调用 AI
    Private Function SendToAISync(userInput As String) As String
        ' Blank input returns an empty string without touching the network, so callers get neither
        ' a result prefix nor a failure prefix.
        If String.IsNullOrWhiteSpace(userInput) Then Return ""
        Try
            Dim wordCount As Integer = CountWords(userInput)
            ' The requested item count scales AnswerRate by counted words per 200. For example,
            ' 300 words with AnswerRate 1 gives 1.5, and CInt rounds that to 2.
            Dim expectedCount As Integer = CInt((wordCount / 200) * AnswerRate)
            ' The literal counts "10条" and "20条" in the system prompt are swapped for
            ' expectedCount and twice that; a prompt without those exact substrings is sent
            ' unchanged.
            Dim prompt As String = systemPrompt _
                           .Replace("10条", $"{expectedCount}条") _
                           .Replace("20条", $"{expectedCount * 2}条")
            ' ServicePointManager is process-wide, so this forces TLS 1.2 for every later
            ' HttpWebRequest in the process, not only this one.
            System.Net.ServicePointManager.SecurityProtocol =
                        System.Net.SecurityProtocolType.Tls12
            ' The system message goes first and the user text second, which is the order the chat
            ' API reads roles in.
            Dim messages As New List(Of Dictionary(Of String, String))
            messages.Add(New Dictionary(Of String, String) From {
                            {"role", "system"},
                            {"content", prompt}
                        })

            messages.Add(New Dictionary(Of String, String) From {
                            {"role", "user"},
                            {"content", userInput}
                        })

            ' JavaScriptSerializer turns the nested dictionaries into nested JSON objects; stream
            ' set to False makes the whole reply arrive in one response body, which ReadToEnd
            ' below depends on.
            Dim body As New Dictionary(Of String, Object) From {
                {"model", "deepseek-chat"},
                {"messages", messages},
                {"temperature", temperature},
                {"max_tokens", maxTokens},
                {"stream", False},
                {"thinking", New Dictionary(Of String, String) From {
                    {"type", "disabled"}
                }}
            }

            Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer()
            Dim jsonBody As String = serializer.Serialize(body)

            Dim request As HttpWebRequest = WebRequest.Create(apiUrl)

            request.Method = "POST"
            request.ContentType = "application/json"
            request.Headers.Add("Authorization", $"Bearer {apiKey}")
            ' The timeout is in milliseconds: 300000 is five minutes, applied to GetRequestStream
            ' and GetResponse.
            request.Timeout = 300000
            Dim data As Byte() = Encoding.UTF8.GetBytes(jsonBody)
            ' ContentLength must be the UTF-8 byte count, not the character count, because each
            ' Chinese character encodes to three bytes.
            request.ContentLength = data.Length

            Using requestStream As Stream = request.GetRequestStream()
                requestStream.Write(data, 0, data.Length)
            End Using

            ' GetResponse throws a WebException on non-success HTTP statuses, so those end up in
            ' the Catch below as a failure string.
            Using response As WebResponse = request.GetResponse()
                Using stream = response.GetResponseStream()
                    Using reader = New StreamReader(stream)
                        Dim result As String = reader.ReadToEnd()
                        ' The raw JSON body is returned unparsed behind a marker prefix, so
                        ' callers must strip the prefix and parse the JSON themselves.
                        Return $"【AI 返回】{result}"
                    End Using
                End Using
            End Using

        Catch ex As Exception
            ' Errors are reported in-band as a prefixed string rather than thrown, so callers have
            ' to tell success from failure by the prefix.
            Return $"【请求失败：】{ex.Message}"
        End Try
    End Function


    ''' <summary>
    ''' Each early return leaves a status message explaining why nothing was sent.
    ''' </summary>
    Private Sub AutoCheck()
        collectDocx()

        If currentSelection Is Nothing Then
            UpdateStatus("❌ 未检测到打开的 Word/WPS 文档", "Red")
            Return
        End If

        ' Rewinding first makes segmentation cover the whole document rather than starting at
        ' wherever the cursor sits.
        Call MoveToDocumentStart()

        LoadAllSegmentsToArray()
        If SegmentsList.Count = 0 Then
            UpdateStatus("⚠️ 文档内容为空或读取失败，请检查", "Red")
            Return
        End If

        ' The empty mode string is the whole-document batch, in contrast to the "单发送" mode used by
        ' OneCheck.
        StartBatchConcurrentSend("")
    End Sub

    ''' <summary>
    ''' Resets the batch state and splits text into pieces of at most about 1000 counted words,
    ''' breaking only at paragraph boundaries.
    ''' </summary>
    Private Sub LoadRtbSegmentsToArray(Optional content As String = Nothing)
        ' Any failing statement is skipped and execution continues, so an error partway through
        ' can leave SegmentsList partly filled.
        On Error Resume Next
        SegmentsList.Clear()
        edits.Clear()
        endOfDocumentCount = 0
        isEndofDoc = False

        ' A passed content string takes precedence over the box; Nothing falls back to rtbNote1.
        content = If(content, rtbNote1.Text).Trim()
        rtbNote1.Visible = False
        If String.IsNullOrWhiteSpace(content) Then
            UpdateStatus("⚠️ 请先在文本框中粘贴内容", "Orange")
            Return
        End If

        Dim pieces As New List(Of String)()
        Dim maxWords As Integer = 1000
        Dim sb As New System.Text.StringBuilder()
        Dim currentWordCount As Integer = 0

        ' When two separators match at the same position, String.Split uses the one listed first,
        ' so vbCrLf counts as one break and not two. Each paragraph is then re-terminated with
        ' vbCrLf.
        For Each para In content.Split(New String() {vbCrLf, vbCr, vbLf}, StringSplitOptions.None)
            Dim paraWithBreak As String = para & vbCrLf
            Dim paraWordCount As Integer = CountWords(paraWithBreak)

            ' A piece is closed before a paragraph that would overflow it. For example, paragraphs
            ' of 600 and 500 words give pieces of 600 and 500. The sb.Length check lets a single
            ' paragraph over 1000 become its own piece instead of being dropped.
            If currentWordCount + paraWordCount > maxWords AndAlso sb.Length > 0 Then
                pieces.Add(sb.ToString())
                sb.Clear()
                currentWordCount = 0
            End If

            sb.Append(paraWithBreak)
            currentWordCount += paraWordCount
        Next

        ' A leftover tail of 10 characters or fewer is discarded; "Thanks" plus CRLF is 8
        ' characters and would be lost.
        If sb.Length > 10 Then
            pieces.Add(sb.ToString())
        End If

        For Each piece As String In pieces
            SegmentsList.Add(New DocumentSegment() With {.Content = piece})
            ' DoEvents keeps the form responsive, but it also lets other UI events run in the
            ' middle of this loop.
            Application.DoEvents()
        Next

        If SegmentsList.Count > 0 Then
            Dim firstPiece As String = SegmentsList(0).Content
            ' FirstLine becomes the first non-empty line of the first piece, stripped of
            ' characters invalid in file names and cut to 50 characters plus an ellipsis.
            FirstLine = firstPiece.Split(New String() {vbCrLf, vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault()

            Dim invalidChars = IO.Path.GetInvalidFileNameChars()
            For Each c In invalidChars
                FirstLine = FirstLine.Replace(c.ToString(), "")
            Next

            FirstLine = FirstLine.Trim()
            If FirstLine.Length > 50 Then
                FirstLine = FirstLine.Substring(0, 50) & "…"
            End If
        End If

        PiecesTotal = SegmentsList.Count
        UpdateStatus($"✅ 手动文本已拆分：{SegmentsList.Count}个片段，AI正在审校。", "Green")

    End Sub
    ''' <summary>
    ''' Attaches to Word or WPS only when no selection is held yet, then segments the pasted text
    ''' and sends it in single-send mode.
    ''' </summary>
    Private Sub OneCheck()
        On Error Resume Next
        If currentSelection Is Nothing Then
            collectDocx()
            If currentSelection Is Nothing Then
                MsgBox("无法创建临时 Word 文档，请检查 Word/WPS 是否安装正常。", MsgBoxStyle.Critical)
                Return
            End If
        End If
        LoadRtbSegmentsToArray()
        If SegmentsList.Count > 0 Then
            StartBatchConcurrentSend("单发送")
        End If
    End Sub

    Private Sub ReadMultipleParagraphs()
        Try
            isEndofDoc = False
            Dim startOffset As Long = currentSelection.Start

            Dim paraCount As Integer = 0
            Dim totalWordCount As Integer = 0
            Dim combinedText As String = ""
            Do
                Dim previousEnd As Long = currentSelection.End
                currentSelection.MoveEnd(wdParagraph, 1)
                ' If MoveEnd did not move End, there is no further paragraph, so this is treated
                ' as the end of the document.
                If currentSelection.End = previousEnd Then
                    isEndofDoc = True
                    Exit Do
                End If
                ' Selection text carries the paragraph mark and the table cell end marker Chr(7);
                ' only trailing ones are trimmed.
                Dim paraText As String = currentSelection.Text.TrimEnd(ControlChars.Cr, Chr(7))

                ' A selection that is still blank stops reading and is treated as the end of the
                ' document.
                If String.IsNullOrWhiteSpace(paraText) Then
                    isEndofDoc = True
                    Exit Do
                End If
                ' paraText holds the whole selection so far, so the new paragraph's words are what
                ' it adds to the batch's total.
                Dim paraWordCount = CountWords(paraText) - totalWordCount

                ' A paragraph that would push the batch past 4000 words is not added: the selection
                ' ends before it again, and the loop stops.
                If totalWordCount + paraWordCount > 4000 Then
                    currentSelection.End = previousEnd
                    Exit Do
                End If

                ' The first time a references heading appears, isReference is set and the batch
                ' ends before it, so the references start a fresh batch. Once the flag is set,
                ' later batches read straight through.
                If InStr(paraText, "参考文献") > 0 Or
                    InStr(paraText, "Reference") > 0 Then
                    If Not isReference Then
                        isReference = True
                        currentSelection.End = previousEnd
                        Exit Do
                    End If
                End If

                totalWordCount += paraWordCount
                combinedText &= paraText & vbCrLf
                paraCount += 1
            Loop
            ' endOfDocumentCount counts how many reads hit the end; reaching the end also enables
            ' the previous-paragraph button.
            If isEndofDoc Then
                endOfDocumentCount += 1
                btnPrevParagraph.Enabled = True
            End If

            ' With nothing counted, no copy is made and nothing is sent.
            If totalWordCount <= 0 Then
                UpdateStatus("⚠️ 无内容", "Red")
                Return
            End If

            PiecesN += 1
            UpdateStatus("读取 " & paraCount & " 段 " & Int(totalWordCount / 4) & " 字", "Green")
            CopySelectionToClipboard()
            ' Copying through the clipboard as RTF carries the document formatting into both
            ' boxes; rtbReplace1 starts as an editable duplicate of the original.
            rtbSentence1.Rtf = Clipboard.GetData(DataFormats.Rtf).ToString()
            rtbReplace1.Rtf = rtbSentence1.Rtf
            rtbReplace1.SelectAll()
            rtbReplace1.SelectionStart = 0

            ' Calling the handler directly sends the new batch as if the button had been clicked.
            btnDeepSeek1_Click(Me, New EventArgs())

        Catch ex As Exception
            UpdateStatus("读取错误：" & ex.Message, "Red")
        End Try
    End Sub
    Private Sub btnSkip_Click(sender As Object, e As EventArgs) Handles btnSkip.Click
        Try
            ReadMultipleParagraphs()
            If rtbNote1.Text <> "" Then LogEntry(rtbSentence1.Text, "", "跳过，保留原句。")
        Catch ex As Exception
            UpdateStatus("跳过错误: " & ex.Message, "DarkGray")
            ' After a failure, collectDocx reattaches so the next click works on a fresh
            ' selection.
            collectDocx()
        End Try
    End Sub

    Private Sub ReadSelectedParagraphs()
        Dim wpsApp As Object = Nothing

        Try
            Try
                ' GetActiveObject throws when no instance is registered; the inner Catch falls
                ' back to the WPS ProgID, and if that also throws, the outer Catch reports it.
                wpsApp = Marshal.GetActiveObject("Word.Application")
            Catch
                wpsApp = Marshal.GetActiveObject("Kwps.Application")
            End Try

            If wpsApp Is Nothing OrElse wpsApp.Documents.Count = 0 Then
                UpdateStatus("请先打开 Word/WPS 并加载文档。", "DarkGray")
                Return
            End If

            Dim selection As Object = wpsApp.Selection

            If selection Is Nothing OrElse selection.Range Is Nothing Then
                UpdateStatus("请先在文档中选中内容。", "DarkGray")
                Return
            End If

            ' The range bounds are stored before the text is read, so they match the selection
            ' that was copied.
            sel_txt_start = selection.Range.Start
            sel_txt_end = selection.Range.End

            Dim selectedText As String = selection.Range.Text

            If String.IsNullOrWhiteSpace(selectedText) Then
                UpdateStatus("选中的内容为空。", "DarkGray")
                Return
            End If

            Clipboard.Clear()
            selection.Range.Copy()
            ' The 100 ms pause gives the host application time to put the copied data on the
            ' clipboard before it is checked.
            Thread.Sleep(100)

            If Clipboard.ContainsData(DataFormats.Rtf) Then
                rtbSentence1.Rtf = Clipboard.GetData(DataFormats.Rtf).ToString()
                rtbReplace1.Rtf = rtbSentence1.Rtf
                rtbReplace1.SelectAll()
                rtbReplace1.SelectionStart = 0
                UpdateStatus("已读取 RTF 格式文本。", "DarkGray")
            Else
                UpdateStatus("未获取 RTF 格式，使用纯文本。", "DarkGray")
            End If

            ' Plain text always reaches rtbNote1, even when no RTF was available.
            rtbNote1.Text = selectedText

        Catch ex As Exception
            UpdateStatus("读取失败：" & ex.Message, "DarkGray")
        Finally
            If wpsApp IsNot Nothing Then
                ' The local COM reference is released in Finally so every exit path, including
                ' early returns, lets it go.
                Marshal.ReleaseComObject(wpsApp)
            End If
        End Try
    End Sub

    Private Sub btnPrevParagraph_Click(sender As Object, e As EventArgs)
    End Sub

    ''' <summary>
    ''' The hover handlers set the hand cursor, and the MouseMove handlers reapply the tooltip text
    ''' on every movement.
    ''' </summary>
    Private Sub btnDeepSeek1_MouseHover(sender As Object, e As EventArgs) Handles btnDeepSeek1.MouseHover
        btnDeepSeek1.Cursor = WinForms.Cursors.Hand
    End Sub

    Private Sub btnDeepSeek1_MouseMove(sender As Object, e As MouseEventArgs) Handles btnDeepSeek1.MouseMove
        SetToolTip("Version: DeepSeek-V3-0324", btnDeepSeek1)
    End Sub

    Private Sub btnProof_MouseHover(sender As Object, e As EventArgs) Handles btnProof.MouseHover
        btnProof.Cursor = WinForms.Cursors.Hand
        SetToolTip("一键修订全文格式", btnProof)
    End Sub

    Private Sub btnSkip_MouseHover(sender As Object, e As EventArgs) Handles btnSkip.MouseHover
        btnSkip.Cursor = WinForms.Cursors.Hand
    End Sub

    Private Sub btnSkip_MouseMove(sender As Object, e As MouseEventArgs) Handles btnSkip.MouseMove
        SetToolTip("下一批", btnSkip)
    End Sub

    Private Sub btnPasteToDoc_MouseHover(sender As Object, e As EventArgs) Handles btnPasteToDoc.MouseHover
        btnPasteToDoc.Cursor = WinForms.Cursors.Hand
    End Sub

    Private Sub btnPasteToDoc_MouseMove(sender As Object, e As MouseEventArgs) Handles btnPasteToDoc.MouseMove
        SetToolTip("替换", btnPasteToDoc)
    End Sub

    Private Sub btnPrevParagraph_MouseHover(sender As Object, e As EventArgs)
        btnPrevParagraph.Cursor = WinForms.Cursors.Hand
    End Sub

    Private Sub btnPrevParagraph_MouseMove(sender As Object, e As MouseEventArgs)
        SetToolTip("先在文中点击某段落或拖选多段，再按此按钮读取内容。", btnPrevParagraph)
    End Sub


    Private Sub lblRoleToggle_Click(sender As Object, e As EventArgs) Handles lblRoleToggle.Click
        ToggleRole()
    End Sub

    ''' <summary>
    ''' The pattern matches any whole run of digits, with an optional fraction, that is not inside a
    ''' word. Each run is parsed as a Decimal and reformatted with the current culture's group
    ''' separator. For example, 1234567.50 becomes "1,234,567.5" under en-US, because the optional #
    ''' digits drop trailing zeros.
    ''' </summary>
    Private Sub ApplyThousandsSeparatorTortbReplace1()
        Dim originalText As String = rtbReplace1.Text
        Dim pattern As String = "\b\d{1,3}(?:\d{3})*(?:\.\d+)?\b"

        Dim numberRegex As New System.Text.RegularExpressions.Regex(pattern)

        Dim formattedText As String = numberRegex.Replace(originalText, Function(m)
                                                                            Dim number As Decimal
                                                                            If Decimal.TryParse(m.Value, number) Then
                                                                                Return number.ToString("#,##0.#########################", Globalization.CultureInfo.CurrentCulture)
                                                                            Else
                                                                                Return m.Value
                                                                            End If
                                                                        End Function)

        ' Leaving unchanged text alone keeps the box's rich formatting intact.
        If originalText = formattedText Then Exit Sub

        ' 安全保留原字体：先备份当前字体
        Dim keepFont As Font = rtbReplace1.SelectionFont

        ' Setting Text discards all rich formatting; only the font saved from the selection is
        ' reapplied to the whole box, so mixed fonts or colours end up as one.
        rtbReplace1.Text = formattedText

        ' 恢复字体
        rtbReplace1.SelectAll()
        If keepFont IsNot Nothing Then rtbReplace1.SelectionFont = keepFont
        rtbReplace1.Select(0, 0)
    End Sub

    ''' <summary>
    ''' The message appears at most once while msgShown stays True.
    ''' </summary>
    Private Sub ShowMsgBoxOnce(ByVal message As String)
        If Not msgShown Then
            MsgBox(message, MsgBoxStyle.Information, "提示")
            msgShown = True
        End If
    End Sub

    Private Sub collectDocx()
        Dim wpsApp As Object = Nothing
        ' Clearing appName first keeps a stale host name from surviving a failed attach.
        appName = ""

        Try
            ' 尝试附加到 Word
            Try
                wpsApp = Marshal.GetActiveObject("Word.Application")
                appName = "Word"
            Catch ex As Exception
                ' 尝试附加到 WPS
                Try
                    wpsApp = Marshal.GetActiveObject("Kwps.Application")
                    appName = "WPS"
                Catch ex2 As Exception
                    Me.Focus()
                    ' Enabling Timer1 is what gives a later chance to attach once Word or WPS is
                    ' running.
                    Timer1.Enabled = True
                    UpdateStatus("等待 Word 或 WPS 加载文档。", "DarkGray")

                    Return
                End Try
            End Try

            If wpsApp.Documents.Count = 0 Then
                UpdateStatus("当前没有打开的 " & appName & " 文档。", "DarkGray")
                Return
            End If

            ' The fields are overwritten only after a document is found; on every failure path,
            ' the earlier currentSelection is kept.
            Me.wpsApp = wpsApp
            Me.currentDoc = wpsApp.ActiveDocument
            Me.currentSelection = wpsApp.Selection
            Me.docxFilePath = wpsApp.ActiveDocument.FullName

            UpdateStatus("已连接到 " & appName & "。", "DarkGray")

        Catch ex As Exception
            UpdateStatus("连接文档失败: " & ex.Message, "DarkGray")
        End Try
    End Sub

    ''' <summary>
    ''' Paragraphs beginning with a bracketed number such as "[12]" go to the reference fixer; all
    ''' other paragraphs get body formatting. The notice is shown for each paragraph that contains
    ''' the references heading.
    ''' </summary>
    Private Sub ProcessParagraph(rng As Object)
        Dim txt As String = rng.Text.TrimStart()
        If InStr(txt, "参考文献") > 0 Then
            Me.Focus()
            MsgBox("现在开始修订参考文献，本程序仅对文献格式进行修订，不查验文献真伪、不补全信息，请知悉！")
        End If
        If Regex.IsMatch(txt, "^\[\d+\]") Then
            CorrectReferenceFormat(rng)
        Else
            CorrectBodyFormat(rng)

        End If

    End Sub

    Private Sub CorrectReferenceFormat(rng As Object)
        Dim txt As String = rng.Text
        ' 批量替换功能
        txt = txt.Replace("]", "] ")
        txt = txt.Replace("] .", "]. ")
        txt = txt.Replace(" [", "[")
        txt = txt.Replace("，", ",")
        txt = txt.Replace(", ", ",")
        ' A single Replace pass only halves runs of spaces: three spaces become two, not one.
        txt = txt.Replace("  ", " ")
        txt = txt.Replace(": ", ":")

        ' 中间部分 Author
        Dim per As String = GetBetween(txt, "] ", ". ")
        If Not String.IsNullOrEmpty(per) Then
            ' The text between "] " and ". " is upper-cased as the author list, and "ET AL" is
            ' then lowered back to "et al".
            txt = txt.Replace("] " & per & ". ", "] " & per.ToUpper & ". ").Replace("ET AL", "et al")
        End If

        ' 清除字体样式
        Try
            ' Fonts are reset before the new text is assigned; errors are ignored so the text
            ' still gets written on a host that rejects one of these properties.
            With rng.Font
                .Bold = False
                .Italic = False
                .Subscript = False
                .Superscript = False
                .Underline = False
                .Reset()
            End With
        Catch
            ' 忽略字体清除异常
        End Try

        ' 赋值修正后的文本
        rng.Text = txt

        ' 应用具体字体格式
        CorrectChemicalSubSup(rng)
    End Sub

    ''' <summary>
    ''' Matches are replaced from last to first so that the earlier match offsets stay valid after
    ''' each replacement changes the text length.
    ''' </summary>
    Private Sub CorrectNumberFormattingWithHighlight(rng As Word.Range)
        Dim pattern As String = "(?<![a-zA-Z])\b\d{1,3}(?:\d{3})*(?:\.\d+)?\b(?![a-zA-Z])"
        Dim numberRegex As New Regex(pattern)

        Dim rngText As String = rng.Text
        Dim matches As MatchCollection = numberRegex.Matches(rngText)

        For i As Integer = matches.Count - 1 To 0 Step -1
            Dim m As Match = matches(i)
            Dim oldText As String = m.Value
            If oldText.Contains(" ") OrElse oldText.Contains(",") Then Continue For

            Dim newText As String = FormatNumberWithSpaces(oldText)

            ' Offsets from rng.Text are added to rng.Start, which assumes each character of the
            ' text maps to one document position.
            Dim replaceRange As Word.Range = rng.Document.Range(rng.Start + m.Index, rng.Start + m.Index + m.Length)
            replaceRange.Text = newText
            ' The yellow highlight marks each rewritten number for review in the document.
            replaceRange.HighlightColorIndex = Word.WdColorIndex.wdYellow

            ' The pause is 50 ms per replacement, so a range with 20 numbers waits one second.
            Threading.Thread.Sleep(50)
        Next
    End Sub

End Class
