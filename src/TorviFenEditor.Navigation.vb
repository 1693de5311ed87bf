' Drives a paragraph-by-paragraph editing loop over a document reached through the COM objects
' held in the shared fields currentSelection, currentDoc and wpsApp. Navigation methods set the
' selection and record its bounds in sentenceStart and sentenceEnd. They then copy it through the
' clipboard and load the resulting RTF into rtbSentence1 and an editable copy in rtbReplace1.
' btnReplace_Click pastes the edited RTF back over that span, moves the cursor past it, restores
' the saved clipboard contents and reloads the paragraph at the cursor. The remaining handlers
' cover window dragging, keyboard shortcuts, note-box clicks, COM release and an HTTP chat request
' whose errors are written to rtbNote1.
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization
Partial Public Class TorviFenEditor
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Loads the paragraph containing the cursor and stores its bounds in sentenceStart and
    ''' sentenceEnd, which btnReplace_Click later uses as the span being replaced. A whitespace-only
    ''' paragraph is reported but not loaded, so the editor boxes keep their previous content while
    ''' the bounds already point at the empty paragraph.
    ''' </summary>
    Private Sub ReadCurrentParagraphFromCursor()
        Try
            ' Every later step dereferences both objects, and ReleaseCOMObjects sets them to
            ' Nothing, so this check is what reports a detached document instead of throwing.
            If currentSelection Is Nothing OrElse currentDoc Is Nothing Then
                UpdateStatus("未连接到文档。", "DarkGray")
                Exit Sub
            End If

            ' 获取当前光标位置
            Dim cursorPosition As Long = currentSelection.Start
            ' 确保选择一个段落
            Dim cursorRange As Object = currentDoc.Range(cursorPosition, cursorPosition)
            ' A collapsed range at the cursor yields the paragraph holding that position as
            ' Paragraphs(1), even when the cursor sits at the paragraph's very start.
            Dim cursorParagraph As Object = cursorRange.Paragraphs(1) ' 选择光标所在的段落

            ' 获取段落范围
            sentenceStart = cursorParagraph.Range().Start
            sentenceEnd = cursorParagraph.Range().End

            ' 确保有有效范围
            If sentenceEnd > sentenceStart Then
                ' 获取段落文本
                Dim paragraphText As String = cursorParagraph.Range().Text

                ' 检查段落是否为空
                If Not String.IsNullOrWhiteSpace(paragraphText) Then
                    ' 将选择设置为段落范围
                    currentSelection.SetRange(sentenceStart, sentenceEnd)

                    ' 将段落复制到Clipboard并加载到rtbSentence1
                    CopySelectionToClipboard()
                    ' The RTF may be missing if the copy had not reached the clipboard within the
                    ' pause in CopySelectionToClipboard; the boxes then keep their old content
                    ' while the note is still updated.
                    If Clipboard.ContainsData(DataFormats.Rtf) Then
                        rtbSentence1.Rtf = Clipboard.GetData(DataFormats.Rtf).ToString()
                        ' rtbReplace1 starts as an exact formatted copy of the sentence, so the
                        ' user edits the text rather than retyping it.
                        rtbReplace1.Rtf = rtbSentence1.Rtf
                        rtbReplace1.SelectAll()
                        rtbReplace1.SelectionStart = 0
                    End If
                    ' 显示段落文本到 rtbNote1: after the sentence box, whose TextChanged clears rtbNote1
                    rtbNote1.Text = paragraphText

                    UpdateStatus("当前段落已加载（从光标处）", "Green")
                Else
                    UpdateStatus("当前段落为空", "DarkGray")
                End If
            Else
                UpdateStatus("当前段落为空", "DarkGray")
            End If

        Catch ex As Exception
            UpdateStatus("读取当前段落失败: " & ex.Message, "Red")
        End Try
    End Sub
    ''' <summary>
    ''' Finds the previous paragraph from the document's plain text: the last separator before the
    ''' cursor ends the target paragraph and the separator before that one starts it, and these text
    ''' offsets are applied directly as selection positions. Example: in "A\r\n\r\nB\r\n\r\nC" with
    ''' the cursor at 10 on C, separators sit at 1 and 6 (length 4 each), so the span is 1+4=5 to 6,
    ''' which is "B".
    ''' </summary>
    Private Sub MoveToPreviousParagraphByRegex()
        Try
            Dim cursorPosition As Long = currentSelection.Start
            Dim fullText As String = currentDoc.Content.Text
            ' A lone \r also matches, and \s* absorbs further line breaks and spaces, so a run of
            ' blank lines forms one separator and an empty paragraph never becomes the target.
            Dim pattern As String = "\r\n?\s*\r\n?" ' 空行表示段落分隔（Word 的段落标记是单个 \r）
            Dim matches As MatchCollection = Regex.Matches(fullText, pattern)

            ' 查找光标之前最近的段落分隔
            Dim currentParagraphMatch As Match = Nothing
            ' Matches arrive in ascending index order, so stopping at the first one at or past the
            ' cursor leaves the last separator before it.
            For Each sepMatch As Match In matches
                If sepMatch.Index < cursorPosition Then
                    currentParagraphMatch = sepMatch
                Else
                    Exit For
                End If
            Next

            If currentParagraphMatch IsNot Nothing Then
                ' 查找该分隔之前的上一个分隔
                Dim previousParagraphMatch As Match = Nothing
                For Each prevMatch As Match In matches
                    If prevMatch.Index < currentParagraphMatch.Index Then
                        previousParagraphMatch = prevMatch
                    Else
                        Exit For
                    End If
                Next

                ' With no earlier separator the target is the document's first paragraph, starting
                ' at offset 0.
                Dim paragraphStart As Integer = If(previousParagraphMatch IsNot Nothing, previousParagraphMatch.Index + previousParagraphMatch.Length, 0)
                Dim paragraphEnd As Integer = currentParagraphMatch.Index

                currentSelection.SetRange(paragraphStart, paragraphEnd)
                sentenceStart = paragraphStart
                sentenceEnd = paragraphEnd

                CopySelectionToClipboard()
                rtbSentence1.Rtf = Clipboard.GetData(DataFormats.Rtf).ToString()
                rtbReplace1.Rtf = rtbSentence1.Rtf
                rtbReplace1.SelectAll()
                rtbReplace1.SelectionStart = 0

                UpdateStatus("已加载上一段", "Green")
            Else
                ' Reached when no separator precedes the cursor, meaning the cursor is already in
                ' the first paragraph.
                UpdateStatus("已经是第一段", "Green")
            End If
        Catch ex As Exception
            UpdateStatus("读取上一段失败: " & ex.Message, "Red")
        End Try
    End Sub
    ' 跳到上一段
    Private Sub MoveToPreviousParagraph()
        Try
            ' -1 moves back one paragraph.
            currentSelection.Move(wdParagraph, -1) ' 向前移动一个段落
            ' Collapsing to the start leaves a zero-length cursor, so
            ' ReadCurrentParagraphFromCursor picks the paragraph just moved into rather than the
            ' old selection.
            currentSelection.Collapse(wdCollapseStart) ' 将光标移动到段落开头
            ReadCurrentParagraphFromCursor()
        Catch ex As Exception
            UpdateStatus("无法移动到上一段: " & ex.Message, "Red")
        End Try
    End Sub

    ''' <summary>
    ''' Moves forward one paragraph and reloads through ReadNextSentence, which stops at the
    ''' document end and disables the replace and skip buttons there. A failed move calls
    ''' collectDocx from the handler.
    ''' </summary>
    Private Sub MoveToNextParagraph()
        Try
            currentSelection.Move(wdParagraph, 1) ' 向后移动一个段落
            currentSelection.Collapse(wdCollapseStart)
            ReadNextSentence()
        Catch ex As Exception
            UpdateStatus("无法移动到下一段: " & ex.Message, "Blue")
            collectDocx()
        End Try
    End Sub

    ''' <summary>
    ''' Calls SelectCurrentParagraph, then loads the span held in sentenceStart and sentenceEnd as
    ''' RTF; an empty span falls back to loading the next paragraph as plain text.
    ''' </summary>
    Private Sub ReadNextSentence(Optional removeEmptyLines As Boolean = False)
        Try
            ' Once the selection reaches the end of the document range nothing is left to read,
            ' and disabling both buttons stops further replaces from acting at the end.
            If currentSelection.End >= currentDoc.Range.End Then
                UpdateStatus("已到文档末尾", "Blue")
                btnReplace.Enabled = False
                btnSkip.Enabled = False
                Return
            End If
            SelectCurrentParagraph()

            If sentenceEnd > sentenceStart Then
                currentSelection.SetRange(sentenceStart, sentenceEnd)
                CopySelectionToClipboard()
                rtbSentence1.Rtf = Clipboard.GetData(DataFormats.Rtf).ToString()
                rtbReplace1.Rtf = rtbSentence1.Rtf

                rtbReplace1.SelectAll()
                rtbReplace1.SelectionStart = 0
            Else
                ' For an empty span the selection is extended by one paragraph and shown as
                ' trimmed plain text, with an empty replacement so btnReplace_Click reports empty
                ' content instead of pasting.
                currentSelection.MoveEnd(wdParagraph, 1)
                rtbSentence1.Text = currentSelection.Text.Trim
                rtbReplace1.Text = ""
                UpdateStatus("未找到句子结束符，已选择段落", "Blue")
            End If
            ' Deletes only a paragraph whose loaded text is exactly one newline (a rich text box
            ' reports a line feed alone), then reloads from the cursor.
            If removeEmptyLines AndAlso rtbSentence1.Text = vbLf Then
                currentSelection.Delete()
                UpdateStatus("空行已删除", "Blue")
                ReadCurrentParagraphFromCursor()
            End If
        Catch ex As Exception
            UpdateStatus("读取错误: " & ex.Message, "Red")
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the user's clipboard in originalClipboardContent before overwriting it, and
    ''' btnReplace_Click puts it back after pasting. Clearing first means a copy that never arrives
    ''' leaves no RTF behind for the caller to read.
    ''' </summary>
    Private Sub CopySelectionToClipboard()
        originalClipboardContent = Clipboard.GetDataObject()
        Clipboard.Clear()
        currentSelection.Copy()
        ' The copy is performed by the document application through COM, so the fixed 100 ms pause
        ' gives its clipboard write time to land before callers read the RTF.
        System.Threading.Thread.Sleep(100)  ' 给系统时间处理
    End Sub


    ''' <summary>
    ''' Scans forward from the cursor for the first sentence terminator and sets sentenceStart and
    ''' sentenceEnd around it, end exclusive. A character in chineseEndChars ends at once; one in
    ''' englishEndChars ends only before whitespace, a character in extraEndChars or the end of
    ''' text. Example: if '.' is in englishEndChars, then from "Pi is 3.14 now. Next" the first '.'
    ''' is skipped and the second, at offset 14, gives sentenceEnd = start + 15.
    ''' </summary>
    Private Sub SelectCurrentSentence()

        Dim startPos As Long = currentSelection.Start


        Dim rng As Object = currentDoc.Range(startPos, currentDoc.Range.End)
        Dim txt As String = rng.Text
        Dim relEnd As Integer = -1

        For i As Integer = 0 To txt.Length - 1
            Dim c As Char = txt(i)

            ' 中文强结束符：立即返回
            If chineseEndChars.Contains(c) Then
                relEnd = i
                Exit For
            ElseIf englishEndChars.Contains(c) Then

                ' 到文末：视为结束
                If i < txt.Length - 1 Then
                    Dim nextChar As Char = txt(i + 1)
                    ' A period followed by a digit is treated as a decimal point, so a number such
                    ' as 3.14 does not split the sentence.
                    If c = "."c AndAlso Char.IsDigit(nextChar) Then
                        Continue For
                    ElseIf Char.IsWhiteSpace(nextChar) OrElse extraEndChars.Contains(nextChar) Then
                        relEnd = i
                        Exit For
                    End If
                Else
                    relEnd = i
                    Exit For
                End If
            End If

            ' Checked for every character, including an englishEndChars character that was not
            ' followed by a break, so any character in extraEndChars ends the sentence on its own.
            If extraEndChars.Contains(c) Then
                relEnd = i
                Exit For
            End If
        Next


        sentenceStart = startPos
        If relEnd >= 0 Then
            sentenceEnd = startPos + relEnd + 1
        Else

            ' With no terminator before the document end, the span shrinks to the single character
            ' after the cursor.
            currentSelection.SetRange(startPos, startPos)
            currentSelection.MoveEnd(wdCharacter, 1)
            sentenceEnd = currentSelection.End
        End If

    End Sub

    ''' <summary>
    ''' Reports whether the text holds a tab or one of the control characters 11, 12 or 14; an empty
    ''' string returns False.
    ''' </summary>
    Private Function ContainsBreakSymbols(inputText As String) As Boolean
        ' 检查是否包含换行符（＾L）
        If inputText.Contains(Chr(12)) OrElse inputText.Contains(Chr(14)) OrElse inputText.Contains(Chr(11)) Then
            Return True
        End If
        ' 检查是否包含制表符（^t）
        If inputText.Contains(Chr(9)) Then
            Return True ' tab的字符码是9
        End If
        Return False ' 不包含任何特殊字符
    End Function

    ''' <summary>
    ''' Writes rtbReplace1 back over the span last loaded into the document, then reloads the
    ''' paragraph at the cursor. The button stays disabled while this runs and is re-enabled after
    ''' the Try block, whether or not a step failed.
    ''' </summary>
    Private Sub btnReplace_Click(sender As Object, e As EventArgs) Handles btnReplace.Click
        Try
            btnReplace.Enabled = False
            ' 如果 rtbReplace1 有内容，则用替换内容
            If Not String.IsNullOrEmpty(rtbReplace1.Text) Then
                Dim originalEnd As Long = sentenceEnd
                Dim rtfString As String = rtbReplace1.Rtf
                ' Replacing the whole text with its trimmed form strips leading and trailing
                ' whitespace, such as a paragraph break carried over from the copy, before the
                ' box's RTF is placed on the clipboard.
                rtbReplace1.SelectAll()
                Dim selectedRtfText As String = rtbReplace1.SelectedText.Trim()

                ' 如果有选中的内容，更新rtbReplace1
                If Not String.IsNullOrEmpty(selectedRtfText) Then
                    ' 保存原始选择
                    Dim originalSelectionStart As Integer = rtbReplace1.SelectionStart
                    Dim originalSelectionLength As Integer = rtbReplace1.SelectionLength
                    rtbReplace1.SelectedText = selectedRtfText
                    ' 恢复原始选择
                    rtbReplace1.Select(originalSelectionStart, selectedRtfText.Length)
                    ' 将 rtbReplace1 的内容放入剪贴板，保留格式
                    Clipboard.Clear()
                    Clipboard.SetData(DataFormats.Rtf, rtbReplace1.Rtf) ' 这里保留了rtbReplace1的原始格式
                Else
                    ' 如果没有选中任何内容，清空剪贴板
                    Clipboard.Clear()
                End If
                ' currentSelection still spans sentenceStart to sentenceEnd from the last load, so
                ' Paste overwrites exactly that span.
                currentSelection.Paste()

                Dim offset As Long
                offset = rtbReplace1.Text.Length - (sentenceEnd - sentenceStart)
                ' The new end is measured from the start by the box's text length; for example, a
                ' 12-character span replaced by 9 characters moves sentenceEnd from start+12 to
                ' start+9.
                sentenceEnd = sentenceStart + rtbReplace1.Text.Length
                currentSelection.Collapse(wdCollapseEnd)

                ' 确保 Selection 使用更新后的 sentenceEnd 值
                currentSelection.Start = sentenceEnd
                currentSelection.End = sentenceEnd
                wpsApp.Activate()
                currentSelection.Select()
                UpdateStatus("已替换", "Green")
                LogEntry(rtbSentence1.Text, rtbNote1.Text, "替换")

                ' Puts back the data object saved by CopySelectionToClipboard, so the user's own
                ' clipboard contents return after the round trip.
                If originalClipboardContent IsNot Nothing Then
                    Clipboard.SetDataObject(originalClipboardContent)
                End If

            Else
                UpdateStatus("替换内容为空", "Blue")
            End If
            ReadCurrentParagraphFromCursor()
        Catch ex As Exception
            UpdateStatus("替换错误: " & ex.Message, "Red")
        End Try
        btnReplace.Enabled = True
    End Sub


    ''' <summary>
    ''' Releases the selection, then the document, then the application object. Setting the fields
    ''' to Nothing in Finally means the null check in ReadCurrentParagraphFromCursor reports no
    ''' document afterwards instead of touching released objects.
    ''' </summary>
    Private Sub ReleaseCOMObjects()
        Try
            ' 如果 currentSelection 不是 Nothing，尝试释放它
            If currentSelection IsNot Nothing Then
                Marshal.ReleaseComObject(currentSelection) ' 释放 selection 对象
            End If

            ' 检查 currentDoc 是否为 Nothing，如果不为 Nothing，则释放它
            If currentDoc IsNot Nothing Then
                Marshal.ReleaseComObject(currentDoc) ' 释放 doc 对象
            End If

            ' 检查 wpsApp 是否为 Nothing，如果不为 Nothing，则释放它
            If wpsApp IsNot Nothing Then
                Marshal.ReleaseComObject(wpsApp) ' 释放 app 对象
            End If
        Catch ex As Exception
            ' 如果 release 失败，可能是因为该对象已被释放，捕获异常但不做处理
        Finally
            ' 在 finally 块中，无论是否发生异常，都将所有对象设置为 Nothing，避免重复访问已经释放的 COM 对象
            currentSelection = Nothing
            currentDoc = Nothing
            wpsApp = Nothing
        End Try
    End Sub


    Private Sub rtbReplace1_KeyDown(sender As Object, e As KeyEventArgs) Handles rtbReplace1.KeyDown
        ' Plain Enter submits the replacement through the button, while Ctrl+Enter is left to the
        ' box's default handling.
        If e.KeyCode = Keys.Enter AndAlso Not e.Control Then
            btnReplace.PerformClick()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Places Form2 against the lower left of this form, overlapping its left edge by 10 pixels.
    ''' Example: with Top 100, Height 500 and a Form2 height of 200, Form2.Top = 100 + 500 - 80 -
    ''' 200 = 320.
    ''' </summary>
    Private Sub setForm2()
        Form2.Top = Me.Top + Me.Height - 80 - Form2.Height
        Form2.Left = Me.Left - Form2.Width + 10
        Form2.BringToFront()
    End Sub

    ' 鼠标按下
    Private Sub Form_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        If e.Button = Windows.Forms.MouseButtons.Left Then
            isDragging = True
            ' startPoint holds the grab offset in client coordinates, measured from the form's
            ' top-left corner.
            startPoint = New System.Drawing.Point(e.X, e.Y)
        End If
    End Sub

    ' 鼠标移动
    Private Sub Form_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        If isDragging Then
            ' 计算窗体的位置变化
            Dim newPoint As System.Drawing.Point = Me.PointToScreen(New System.Drawing.Point(e.X, e.Y))
            ' Subtracting the grab offset from the pointer's screen position keeps the same point
            ' of the form under the cursor as it moves.
            Me.Location = New System.Drawing.Point(newPoint.X - startPoint.X, newPoint.Y - startPoint.Y)

        End If
    End Sub

    ' 鼠标松开
    Private Sub Form_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        isDragging = False
    End Sub

    Private Sub TorviFenEditor_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.Control AndAlso e.Shift AndAlso e.KeyCode = Keys.S Then
            CaptureWindowToClipboard()
            e.Handled = True
        End If
        If e.KeyCode = Keys.Escape Then
            Me.Close()
        End If

    End Sub


    ''' <summary>
    ''' Posts sendMessage as a single user chat message to GlobalVariables.apiUrl with a bearer key,
    ''' in a JSON body built by JavaScriptSerializer. A missing choices field, an HTTP error status,
    ''' a network failure or any other exception replaces rtbNote1's text with a description.
    ''' </summary>
    Private Sub CallAPI(sendMessage As String)
        Try
            ' 使用 TLS 1.2
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            ' 构造 JSON 请求体
            Dim requestBody As New Dictionary(Of String, Object)
            requestBody.Add("model", "deepseek-chat")
            requestBody.Add("messages", New List(Of Object) From {New Dictionary(Of String, String) From {
                 {"role", "user"},
                 {"content", sendMessage}
             }})
            ' A temperature of 0.1 keeps replies close to deterministic, and max_tokens caps the
            ' reply at 2000 tokens.
            requestBody.Add("temperature", 0.1)
            requestBody.Add("max_tokens", 2000)

            ' 序列化为 JSON 字符串
            Dim serializer As New JavaScriptSerializer()
            Dim jsonRequest As String = serializer.Serialize(requestBody)

            ' 创建 HTTP 请求
            Dim request As HttpWebRequest = DirectCast(WebRequest.Create(GlobalVariables.apiUrl), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/json"
            request.Accept = "application/json"
            request.Headers.Add("Authorization", "Bearer " & GlobalVariables.apiKey)

            ' 写入请求体
            Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes(jsonRequest)
            ' ContentLength must be the UTF-8 byte count, not the character count, so Chinese
            ' text, at three bytes per character, is sized correctly.
            request.ContentLength = data.Length
            Using requestStream As Stream = request.GetRequestStream()
                requestStream.Write(data, 0, data.Length)
            End Using

            ' 发送请求并获取响应
            Using response As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)
                Using responseStream As Stream = response.GetResponseStream()
                    Using reader As New StreamReader(responseStream)
                        Dim responseText As String = reader.ReadToEnd()

                        ' 解析 JSON 响应
                        Dim responseObject As Dictionary(Of String, Object) = serializer.Deserialize(Of Dictionary(Of String, Object))(responseText)

                        ' 检查 choices 字段
                        If responseObject.ContainsKey("choices") Then
                            Dim choicesObj As Object = responseObject("choices")
                            Dim choicesList As Dictionary(Of String, Object) = Nothing

                            ' 尝试不同的类型转换
                            If TypeOf choicesObj Is Object() Then
                                Dim choicesArray As Object() = CType(choicesObj, Object())
                                If choicesArray.Length > 0 Then
                                    choicesList = CType(choicesArray(0), Dictionary(Of String, Object))
                                End If
                            ElseIf TypeOf choicesObj Is ArrayList Then
                                Dim choicesArrayList As ArrayList = CType(choicesObj, ArrayList)
                                If choicesArrayList.Count > 0 Then
                                    choicesList = CType(choicesArrayList(0), Dictionary(Of String, Object))
                                End If
                            End If

                            If choicesList IsNot Nothing AndAlso choicesList.ContainsKey("message") Then
                                Dim message As Dictionary(Of String, Object) = CType(choicesList("message"), Dictionary(Of String, Object))
                            End If
                        Else
                            rtbNote1.Text = "响应中未找到choices字段: " & responseText
                        End If
                    End Using
                End Using
            End Using

        Catch ex As System.Net.WebException
            ' An HTTP error status raises WebException with the response attached, so its numeric
            ' status, such as 401, and its body are shown together.
            If ex.Response IsNot Nothing Then
                Using reader As New StreamReader(ex.Response.GetResponseStream())
                    Dim errorText As String = reader.ReadToEnd()
                    rtbNote1.Text = "API 错误 (" & CStr(CInt(CType(ex.Response, HttpWebResponse).StatusCode)) & "): " & errorText
                End Using
            Else
                rtbNote1.Text = "网络错误: " & ex.Message
            End If
        Catch ex As Exception
            rtbNote1.Text = "错误: " & ex.Message
        End Try
    End Sub


    Private Sub SetToolTip(tipStr As String, control As System.Windows.Forms.Control)
        ToolTip1.SetToolTip(control, tipStr)
    End Sub
    ''' <summary>
    ''' Clears the note on every change to the sentence box, including each programmatic load.
    ''' </summary>
    Private Sub rtbSentence1_TextChanged(sender As Object, e As EventArgs) Handles rtbSentence1.TextChanged
        rtbNote1.Clear()
    End Sub
    Private Sub rtbReplace1_MouseHover(sender As Object, e As EventArgs) Handles rtbReplace1.MouseHover
        SetToolTip("Modified content", rtbReplace1)

    End Sub

    Private Sub rtbNote1_DoubleClick(sender As Object, e As EventArgs) Handles rtbNote1.DoubleClick
    End Sub

    ''' <summary>
    ''' Selects from the clicked character up to, but not including, the next '〗' and passes it to
    ''' revise2 through the shared tmpStr. Example: clicking 'a' at index 1 in "〖ab〗" finds '〗' at 3
    ''' and selects "ab". Clicking on a '〗' itself gives an empty selection, and clicking past the
    ''' last one does nothing.
    ''' </summary>
    Private Sub rtbNote1_Click(sender As Object, e As EventArgs) Handles rtbNote1.Click
        Dim noteBox As RichTextBox = DirectCast(sender, RichTextBox)
        ' Control.MousePosition is in screen coordinates, and GetCharIndexFromPosition needs the
        ' box's client coordinates.
        Dim clickPoint As Point = noteBox.PointToClient(Control.MousePosition)
        Dim charIndex As Integer = noteBox.GetCharIndexFromPosition(clickPoint)

        ' 检查 charIndex 是否有效
        If charIndex >= 0 AndAlso charIndex < noteBox.TextLength Then
            ' 查找文本中第一个出现的 "〗" 之前的内容
            Dim startIndex As Integer = noteBox.Text.IndexOf("〗"c, charIndex)
            If startIndex >= 0 Then
                ' 设置起始索引和选择长度
                noteBox.SelectionStart = charIndex
                noteBox.SelectionLength = startIndex - charIndex
                tmpStr = noteBox.SelectedText
                ' 处理当前选中的文本
                If tmpStr <> "" Then
                    revise2()
                End If
            End If
        End If
    End Sub


End Class
