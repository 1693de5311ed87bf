' Turns edit suggestions written into rtbNote1 into a list of edits, applies them to a copy of the
' current sentence with highlighting, and can attach them as a comment to the document open in a
' running word processor over COM. The shared edits list holds one dictionary per edit with the
' keys findText, replacedText, editReason, decision, suggest and HLText. ExtractEdits2 fills that
' list, and proofEdits, ApplyEdits and NoteToDocx only read it, so extraction has to run first.
' The isProofed flag makes the note get rewritten only on the first extraction. The paragraph
' readers fill the shared sentenceStart and sentenceEnd fields from the word processor's
' selection. They then load that text into rtbSentence1 and rtbReplace1 through the clipboard.
Imports System.IO.Ports
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Net.Http
Imports System.Xml.Serialization
Imports System.Web.Script.Serialization
Imports System.Collections.Generic
Partial Public Class TorviFenEditor
    Inherits System.Windows.Forms.Form


#Region "ExtractEdits函数用于从note RichTextBox中提取修改，以执行修改"
    ''' <summary>
    ''' Parses each note line of the form 【find】→【replacement】, then the reason marker, reason text,
    ''' 决定：〖decision〗 and 建议：〖suggest〗, and keeps the lines that pass the filters below. Because of
    ''' On Error Resume Next, a statement that raises an error is skipped and the loop carries on
    ''' instead of leaving the method.
    ''' </summary>
    Private Sub ExtractEdits2()
        On Error Resume Next
        ' Each run rebuilds the list from the note, so earlier extractions never accumulate.
        edits.Clear()

        Dim note = rtbNote1.Text 'AI落实编辑意见结果
        Dim findText As String = "", i As Integer = 0
        Dim replacedText As String = "", cnt As String = ""
        Dim decision As String = "", editReason As String = ""
        Dim proofSuggest As String = ""
        ' Besides real CRLF and LF breaks, the literal two-character sequences backslash-n and
        ' backslash-r also split lines. Empty entries stay in the array but fail the marker test.
        Dim lines() As String = note.Split(New String() {vbCrLf, vbLf, "\n", "\r"}, StringSplitOptions.None)
        For Each line In lines
            ' Only lines that carry both the arrow and the reason marker are treated as edits.
            If line.Contains("→") AndAlso line.Contains("。理由：") Then
                Dim parts() As String = line.Split(New String() {"→"}, StringSplitOptions.None)
                ' Exactly one arrow is required, so a line whose quoted text itself contains an
                ' arrow splits into three parts and is dropped.
                If parts.Length = 2 Then
                    findText = parts(0).Trim()
                    findText = GetBetween(findText, "【", "】")

                    ' The replacement is the right-hand side up to the reason marker, trimmed and
                    ' passed to GetBetween with the 【 】 markers.
                    replacedText = parts(1).Split(New String() {"。理由："}, StringSplitOptions.None)(0).Trim()
                    replacedText = GetBetween(replacedText, "【", "】")

                    Dim editReasonDiff As String = "" '校对结论
                    If parts(1).Contains("。理由：") Then
                        ' The reason is the text after the reason marker and up to the 决定： marker.
                        editReasonDiff = parts(1).Split(New String() {"。理由："}, StringSplitOptions.None)(1).Split(New String() {"决定："}, StringSplitOptions.None)(0).Trim()
                    End If
                    decision = GetBetween(parts(1), "决定：〖", "〗")
                    proofSuggest = GetBetween(parts(1), "建议：〖", "〗")
                    ' A line with no decision value is treated as "改", so it will be applied.
                    If decision = "" Then decision = "改"
                    ' HLText is computed before filtering and stored with the edit for later
                    ' readers.
                    Dim HLText As String = FindDifferences(findText, replacedText)
                    Dim hasScript As Boolean = HasSuperscriptOrSubscript(replacedText)

                    ' An edit is kept only when all of these hold: it is not marked "不改", its find
                    ' text is non-empty and differs from the replacement, the replacement has no
                    ' super- or subscript, isErrorProof rejects the reason, and
                    ' ChineseCharsHaveSpace is false for the find text.
                    If decision <> "不改" AndAlso
                        findText <> "" AndAlso
                        findText <> replacedText AndAlso
                        Not hasScript AndAlso
                        Not isErrorProof(editReasonDiff) AndAlso
                        Not ChineseCharsHaveSpace(findText) Then
                        edits.Add(New Dictionary(Of String, String) From {{"findText", findText}, {"replacedText", replacedText}, {"editReason", editReasonDiff}, {"decision", decision}, {"suggest", proofSuggest}, {"HLText", HLText}})
                        Debug.Print(decision & "-" & proofSuggest)
                    End If
                End If
            End If
        Next

        Threading.Thread.Sleep(50)

        ' The rebuilt note uses the same markers, so it parses again. For example, find 的,
        ' replacement 地, reason X and decision 改 give 1.【的】→【地】。理由：X决定：〖改〗。建议：〖〗。, and
        ' re-extraction reads the reason back as X. Lines dropped by the filter disappear from the
        ' note.
        If Not isProofed Then '如果还没有添加接受修改按钮，则重新生成note
            For Each edit In edits
                i += 1
                findText = edit("findText")
                replacedText = edit("replacedText")
                decision = edit("decision")
                editReason = edit("editReason")
                cnt &= i & ".【" & findText & "】→【" & replacedText & "】。理由：" & editReason & "决定：〖" & decision & "〗。建议：〖" & edit("suggest") & "〗。" & vbCrLf & vbCrLf
            Next
            rtbNote1.Text = cnt
            ' Once this is set, later extractions leave the note text untouched.
            isProofed = True
        End If
        UpdateStatus("已提取" & edits.Count & "条修改意见。", "DarkGray")
    End Sub

    '--- 实现校对按钮的函数
    Private Sub proofEdits()
        Dim noteText As String = ""
        Dim i As Integer = 0
        For Each edit In edits
            i += 1
            Dim findText As String = edit("findText")
            Dim replacedText As String = edit("replacedText")
            Dim decision As String = edit("decision")
            Dim editReason As String = edit("editReason")
            Dim suggest As String = edit("suggest")
            ' Same layout as the first rewrite in ExtractEdits2, but with a single line break
            ' between entries, and it runs regardless of isProofed.
            noteText &= i & ".【" & findText & "】→【" & replacedText & "】。理由：" & editReason & "决定：〖" & decision & "〗。建议：〖" & suggest & "〗。" & vbCrLf
        Next
        rtbNote1.Text = noteText
    End Sub


    ''' <summary>
    ''' Starts from a fresh RTF copy of rtbSentence1, so running it again does not stack edits. Each
    ''' edit is then applied at every occurrence, in list order. Only the decisions "改" and "可改"
    ''' change text, but the search still advances past every other match.
    ''' </summary>
    Private Sub ApplyEdits()
        On Error Resume Next
        rtbReplace1.Rtf = rtbSentence1.Rtf ' 复制Rtf文本
        For Each edit In edits
            Dim findText As String = edit("findText") '当前句子
            Dim replacedText As String = edit("replacedText") '改后句子
            Dim decision As String = edit("decision")
            Dim suggest As String = edit("suggest")
            Dim HLText As String = edit("HLText")
            Dim startIndex As Integer = 0
            Dim foundIndex As Integer
            '批量修改是逐点逐句的，单点修改的话需要查找光标处findText的位置（多个位置可能find不到）
            While startIndex < rtbReplace1.TextLength
                ' Each search continues from startIndex. For example, a 3-character replacement
                ' inserted at index 10 moves startIndex to 12, and a 1-character one moves it to
                ' 11.
                foundIndex = rtbReplace1.Find(findText, startIndex, RichTextBoxFinds.None)

                ' 如果找到此字符串
                If foundIndex <> -1 Then
                    ' 执行修改操作
                    If decision = "改" Or decision = "可改" Then '不添加接受的修改（3种情况：1.同意改 2.有理据改 3.一般改）
                        rtbReplace1.Select(foundIndex, findText.Length) ' 选定整个需要被替换的文本
                        rtbReplace1.SelectedText = replacedText ' 替换选定的文本
                        ' The start of the inserted text is taken as the first occurrence of
                        ' replacedText at or after startIndex.
                        foundIndex = rtbReplace1.Find(replacedText, startIndex, RichTextBoxFinds.None) '坑：还原改的部分的起始位置
                        rtbReplace1.Select(foundIndex, replacedText.Length) '选择修改部分，然后改为蓝色并背景黄色
                        ' HighlightText colours every occurrence of replacedText in the box, not
                        ' only this one, and then restores the selection made on the line above.
                        HighlightText(rtbReplace1, replacedText)
                    ElseIf decision = "不改" Then
                        '在已有的note中添加接受修改的按钮（已是校对状态，因此已有的note不再添加接受修改按钮）
                    End If
                    ' 更新startIndex以避免重复替换相同的文本部分
                    ' At least one character on, so a match left as it is or a one-character
                    ' replacement is not found again at the same place.
                    startIndex = foundIndex + Math.Max(replacedText.Length - 1, 1) ' 到被替换字符串 - 1
                Else
                    Exit While ' 如果没有找到更多匹配项，退出循环
                End If
            End While
        Next
    End Sub


    '追加note到word末尾
    Private Sub NoteToDocx()
        ' Builds a numbered note from edits and adds it as a comment on the paragraph before the
        ' one holding the selection in the active document. The four COM references it holds are
        ' released in Finally, whichever way the method leaves.
        Dim wpsApp As Object = Nothing
        Dim wpsDoc As Object = Nothing
        Dim wpsSelection As Object = Nothing
        Dim wpsRange As Object = Nothing
        Dim note = "[林智编" & softVersion & "]AI修改意见：" & vbCrLf
        Dim i As Integer
        Try
            ' 尝试获取运行中的 Word 或 WPS 实例
            Try
                ' If no object is registered under the first ProgID, the second is tried. If that
                ' also fails, the exception reaches the outer Catch and is shown in the status
                ' bar.
                wpsApp = Marshal.GetActiveObject("Word.Application")
            Catch
                wpsApp = Marshal.GetActiveObject("Kwps.Application")
            End Try


            ' These objects are typed Object, so members such as Documents and Selection are
            ' resolved at run time through late binding.
            If wpsApp Is Nothing OrElse wpsApp.Documents.Count = 0 Then
                UpdateStatus("没有打开的 Word/WPS 文档。", "DarkGray")
                Return
            End If

            wpsDoc = wpsApp.ActiveDocument
            wpsSelection = wpsApp.Selection

            If wpsSelection Is Nothing OrElse wpsSelection.Paragraphs.Count = 0 Then
                UpdateStatus("当前选择无效。", "DarkGray")
                Return
            End If

            ' 准备添加到段末的note批注的文本
            i = 1
            For Each edit In edits
                ' When chkNote is checked, every edit is listed. Otherwise only edits whose
                ' suggest is "需核" are listed, and the numbering counts only the listed ones. If
                ' none qualify, the comment holds just the header line.
                If chkNote.Checked Then '是否添加接受修改按钮
                    note &= i & ". 【" & edit("findText") & "】→【" & edit("replacedText") & "】。理由：" & edit("editReason") & "。" & vbCrLf & "作者确认：同意改 or 不改" & vbCrLf & vbCrLf
                    i += 1
                Else
                    If edit("suggest") = "需核" Then
                        note &= i & ". 【" & edit("findText") & "】→【" & edit("replacedText") & "】。理由：" & edit("editReason") & "。" & vbCrLf & "作者确认：同意改 or 不改" & vbCrLf & vbCrLf
                        i += 1
                    End If
                End If
            Next

            ' 选定当前选中段落的上一段末尾
            wpsRange = wpsSelection.Paragraphs(1).Previous.Range
            ' 使用 wpsRange 添加批注内容
            wpsRange.Comments.Add(wpsRange, note)

            UpdateStatus("批注已添加至上一段末尾。", "DarkGray")
        Catch ex As Exception
            UpdateStatus("添加批注出错：" & ex.Message, "DarkGray")
        Finally
            ' Release runs in the reverse order of acquisition, and each reference is released
            ' only when it was actually obtained.
            If wpsRange IsNot Nothing Then Marshal.ReleaseComObject(wpsRange)
            If wpsSelection IsNot Nothing Then Marshal.ReleaseComObject(wpsSelection)
            If wpsDoc IsNot Nothing Then Marshal.ReleaseComObject(wpsDoc)
            If wpsApp IsNot Nothing Then Marshal.ReleaseComObject(wpsApp)
        End Try
    End Sub

    ''' <summary>
    ''' Places the box's RTF on the clipboard and pastes it over the application's current selection
    ''' range, replacing whatever the clipboard held before.
    ''' </summary>
    Private Sub PasteRtfToWps(richTextBox As RichTextBox, wpsApp As Object, wpsDoc As Object)
        Dim rtfText As String = GetRtfFromRichTextBox(richTextBox) ' 获取RTF文本
        ' 将RTF数据放置到剪贴板
        Dim dataObject As IDataObject = New DataObject()
        ' The True argument lets the clipboard offer the data converted to other formats that
        ' readers ask for.
        dataObject.SetData(DataFormats.Rtf, True, rtfText)
        Clipboard.Clear()
        Clipboard.SetDataObject(dataObject)

        Dim wpsSelection = wpsApp.Selection.Range
        wpsSelection.Paste()
    End Sub

    ''' <summary>
    ''' Clipboard access and control updates have to happen on the UI thread, so a call from another
    ''' thread re-enters this method through Invoke.
    ''' </summary>
    Private Sub ExtractFirstLineToReplaceBox()
        ' 如果当前不在UI线程，使用 Invoke 确保在UI线程上执行更新
        If Me.InvokeRequired Then
            Me.Invoke(Sub() ExtractFirstLineToReplaceBox())
        Else
            ' Splitting on CR and LF as separate characters while removing empty entries makes the
            ' first element the first non-blank line.
            Dim lines = rtbNote1.Text.Split(vbCrLf.ToCharArray(), StringSplitOptions.RemoveEmptyEntries) ' 从Rich文本噪音框中分开每行文、并去掉空行
            Dim firstLine = lines.FirstOrDefault
            If Not String.IsNullOrEmpty(firstLine) Then
                ' Going through the clipboard pastes the line as plain text over the whole replace
                ' box and leaves that line on the clipboard.
                Clipboard.SetText(firstLine)
                rtbReplace1.SelectAll()
                rtbReplace1.Paste() '此时不可有，因为多条修改意见会重复相同的一段文本然后修改。但是可以提取完整的一行Note的A-B修改，改为一改：只提取第一个AI全文润色的版本。
                rtbReplace1.ScrollToCaret()
                UpdateStatus("AI润色结果已自动填充", "DarkGray")
            End If
        End If
    End Sub

    ''' <summary>
    ''' 提取第一行带格式
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ExtractFirstLineWithFormatting()
        ' Does nothing when the note has no CRLF, or when one sits at index 0. Copying from the
        ' RichTextBox carries the line's RTF formatting into the paste.
        Dim firstLineEndIndex = rtbNote1.Text.IndexOf(vbCrLf)
        If firstLineEndIndex > 0 Then
            rtbNote1.Select(0, firstLineEndIndex)
            rtbNote1.Copy() ' 保留段落的格式
            rtbReplace1.SelectAll()
            rtbReplace1.Paste() ' replaceBox 保留格式的一行
        End If
    End Sub


    ''' <summary>
    ''' Returns the part of str2 that differs from str1, found from the first differing character at
    ''' the front and the last differing character at the back. For example, abcd and abXd give
    ''' start 2 and end 2. The equal-index rule then moves start to 1, so the result is bX. Empty
    ''' input returns "". A span that starts at 0, is empty or is reversed, as well as identical
    ''' strings, returns all of str2.
    ''' </summary>
    Function FindDifferences(str1 As String, str2 As String) As String
        Dim result As String = ""
        If String.IsNullOrEmpty(str1) OrElse String.IsNullOrEmpty(str2) Then Return ""
        Dim minLen As Integer = Math.Min(str1.Length, str2.Length)

        Dim startDiffIndex As Integer = -1
        Dim endDiffIndexStr2 As Integer = -1
        Dim i As Integer = 1
        For i = 0 To minLen - 1
            If str1(i) <> str2(i) Then
                startDiffIndex = i
                Exit For
            End If
        Next

        If startDiffIndex = -1 Then startDiffIndex = minLen - 1 ' 如果没找到不同的字符，则差异从最小长度的字符串的末尾开始

        ' 计算结束差异的索引
        For i = 1 To minLen
            ' Compares from the ends. i runs up to the shorter length, so both indices stay in
            ' range.
            If str1(str1.Length - i) <> str2(str2.Length - i) Then
                endDiffIndexStr2 = str2.Length - i
                Exit For
            End If
        Next

        ' 检查是否仅删除或仅添加
        If endDiffIndexStr2 = startDiffIndex Then
            If startDiffIndex > 0 Then
                startDiffIndex -= 1 '减去前一个字符位置顺便高亮一个字。因为删除一个字时，如果不高亮前一个字，则删除的字符空间不明显
            ElseIf startDiffIndex = 0 Then
                endDiffIndexStr2 += 1  ' 第一个字符不同，没有前一个字符
            End If
        End If

        ' 提取差异并加下波浪线
        If endDiffIndexStr2 = -1 Then
            result = str2
        Else
            If startDiffIndex > 0 AndAlso endDiffIndexStr2 < str2.Length AndAlso endDiffIndexStr2 - startDiffIndex > 0 Then
                result = str2.Substring(startDiffIndex, endDiffIndexStr2 - startDiffIndex + 1)
            Else
                result = str2 ' unchanged 原文本即highlight含下波浪线的文本
            End If
        End If
        If result = "" Then result = str2
        Return result
    End Function

    ''' <summary>
    ''' 计算原始字符串和修改后字符串之间的差异。
    ''' </summary>
    ''' <param name="original">原始字符串</param>
    ''' <param name="modified">修改后的字符串</param>
    ''' <returns>包含差异的新字符串</returns>
    Private Function CalculateDifference(original As String, modified As String) As String
        ' Returns the tail after the longest common prefix, taken from original while original
        ' still has characters left, otherwise from modified. For example, abcd and abXd give cd,
        ' and ab and abc give c.
        Dim i As Integer = 0
        Dim differences As String = ""

        ' 找到第一个不同的字符的索引
        While i < original.Length AndAlso i < modified.Length AndAlso original(i) = modified(i)
            i += 1
        End While

        ' 提取差异部分
        If i < original.Length Then
            differences = original.Substring(i)
        ElseIf i < modified.Length Then
            differences = modified.Substring(i)
        Else
            differences = "" ' 如果字符串完全相同，则没有差异
        End If

        Return differences
    End Function

    ''' <summary>
    ''' 找到HLText，并高亮
    ''' </summary>
    ''' <param name="richTextBox"></param>
    ''' <param name="HLText"></param>
    Private Sub HighlightText(richTextBox As RichTextBox, HLText As String)
        ' 保存当前选中的位置和长度
        Dim currentSelectionStart As Integer = richTextBox.SelectionStart
        Dim currentSelectionLength As Integer = richTextBox.SelectionLength

        Dim searchText As String = HLText
        Dim startIndex As Integer = 0
        Dim foundIndex As Integer

        ' 搜索并高亮指定文本
        While startIndex < richTextBox.TextLength
            foundIndex = richTextBox.Find(searchText, startIndex, RichTextBoxFinds.None)

            ' 如果找到此字符串
            If foundIndex <> -1 Then
                richTextBox.SelectionStart = foundIndex
                richTextBox.SelectionLength = searchText.Length

                ' 设置高亮显示的格式（如背景色、字体颜色）
                richTextBox.SelectionColor = Color.Blue ' 字体颜色设置为蓝色
                richTextBox.SelectionBackColor = Color.Yellow ' 背景颜色设置为黄色

                ' 更新startIndex以避免重复高亮相同的文本部分
                startIndex = foundIndex + searchText.Length
            Else
                Exit While ' 如果没有找到更多匹配项，退出循环
            End If
        End While

        ' 恢复之前的选中状态
        richTextBox.SelectionStart = currentSelectionStart
        richTextBox.SelectionLength = currentSelectionLength
    End Sub


    ''' <summary>
    ''' 设置字体和颜色
    ''' </summary>
    ''' <param name="richTextBox"></param>
    ''' <param name="textColor"></param>
    ''' <param name="highlightText"></param>
    Private Sub SetTextFormat(richTextBox As RichTextBox, textColor As Color, Optional highlightText As String = "")
        ' 保存原始选中位置和长度
        Dim originalSelectionStart = richTextBox.SelectionStart
        Dim originalSelectionLength = richTextBox.SelectionLength
        Dim originalText As String = richTextBox.Text

        ' 清除现有文本和格式
        richTextBox.Clear()

        ' 设置新的默认格式
        richTextBox.Font = New Font("Microsoft YaHei", 10, FontStyle.Regular)
        ' Clearing and re-appending the plain text discards all earlier RTF formatting, so the
        ' whole box takes this font and colour before the red matches are painted.
        richTextBox.ForeColor = textColor

        ' 重新添加文本以应用新的格式
        richTextBox.AppendText(originalText)

        ' 高亮显示指定文本
        If Not String.IsNullOrEmpty(highlightText) Then
            Dim startIndex As Integer = 0
            While startIndex < richTextBox.Text.Length
                startIndex = richTextBox.Find(highlightText, startIndex, RichTextBoxFinds.None)
                If startIndex <> -1 Then
                    richTextBox.SelectionStart = startIndex
                    richTextBox.SelectionLength = highlightText.Length
                    richTextBox.SelectionColor = Color.Red
                    startIndex += highlightText.Length
                Else
                    Exit While
                End If
            End While
        End If

        ' 恢复原始的选中状态，切忌需
        richTextBox.SelectionStart = originalSelectionStart
        richTextBox.SelectionLength = originalSelectionLength
    End Sub

    ''' <summary>
    ''' Sets sentenceStart and sentenceEnd to the paragraph at the start of currentSelection. A
    ''' paragraph spanning one character or less is skipped by moving on and recursing. The static
    ''' counter stops the recursion after 50 levels, and any success or failure resets it to 0. An
    ''' error whose message contains the out-of-range text puts both positions at the document end.
    ''' </summary>
    Private Sub SelectCurrentParagraph()
        ' 使用一个静态变量作为递归计数器
        Static recursionCount As Integer = 0

        Try
            ' 增加递归计数器
            recursionCount += 1

            ' 如果递归计数器大于某个预设的值，抛出异常
            If recursionCount > 50 Then Throw New Exception("超过最大递归深度")

            ' 获取当前选择的起始位置
            Dim pos As Long = currentSelection.Start
            ' 根据当前位置获取范围
            Dim wholeRange = currentDoc.Range(pos, pos)
            ' 获取该范围所在的段落
            Dim term = wholeRange.Paragraphs(1)
            ' 获取段落的起始和结束位置
            sentenceStart = term.Range.Start
            sentenceEnd = term.Range.End

            ' 检查所获取的段落范围是否有效（即，结束位置是否大于起始位置）
            If sentenceEnd - sentenceStart <= 1 Then
                ' 如果当前段落范围无效，移动光标到下一段并重新获取段落
                currentSelection.Move(wdParagraph, 1)
                ' The selection collapses to its start, so the retry reads the paragraph the cursor
                ' just moved into.
                currentSelection.Collapse(wdCollapseStart)
                SelectCurrentParagraph() ' 递归调用自身来获取新的段落范围
            End If

            ' 递归调用成功执行完毕，重置递归计数器
            recursionCount = 0

        Catch ex As Exception
            ' 如果发生异常，重置递归计数器
            recursionCount = 0

            ' 如果由于超出文档范围导致异常，处理它
            If ex.Message.Contains("超出范围") Then
                ' 设置段落的开始和结束位置为文档的末尾
                sentenceStart = currentDoc.Range.End
                sentenceEnd = currentDoc.Range.End

                ' 更新状态提示
                UpdateStatus("已到达文档末尾", "DarkGray")
            Else
                ' 如果是其他类型的异常，更新状态
                UpdateStatus("段落选择错误：" & ex.Message & " (位置：" & sentenceStart & "-" & sentenceEnd & ")", "Red")
            End If
        End Try
    End Sub

    '更新状态栏消息的函数
    Private Sub UpdateStatus(message As String, Optional colorName As String = "DarkGray")
        ' colorName is resolved with Color.FromName, so callers pass known colour names such as
        ' "DarkGray", "Red", "Green" or "Blue".
        lblStatus.Text = message
        lblStatus.ForeColor = Color.FromName(colorName)
    End Sub

    Private Sub ReadCurrentParagraph()
        Try
            ' The original end is saved first because collapsing the selection loses it, and it
            ' later becomes sentenceEnd.
            Dim tmp As Long = currentSelection.End ' 增强Selection逻辑，避免选择分栏符 ChrW(13) 
            currentSelection.Collapse(wdCollapseStart)
            ' 将起始点移到最接近的段落标记前
            currentSelection.MoveStart(wdParagraph, 0)

            ' 检查选择区域是否需要进一步缩小
            sentenceStart = currentSelection.Start
            sentenceEnd = tmp

            ' Text is loaded only when there is a non-empty span between the new start and the
            ' saved end.
            Dim hasSelection As Boolean = sentenceEnd > sentenceStart
            If hasSelection Then
                currentSelection.SetRange(sentenceStart, sentenceEnd)
                CopySelectionToClipboard()
                ' The RTF is read back from the clipboard after CopySelectionToClipboard runs. If
                ' the clipboard holds no RTF, GetData yields nothing, the call fails and the Catch
                ' reports the error.
                rtbSentence1.Rtf = Clipboard.GetData(DataFormats.Rtf).ToString()
                rtbReplace1.Rtf = rtbSentence1.Rtf
                rtbReplace1.SelectAll() ' 全选文本
                rtbReplace1.SelectionStart = 0 ' 将插入点移至开始
                UpdateStatus("当前段落已加载", "Green")

            Else
                ' This path extends the selection but loads no text into
                ' the boxes.
                currentSelection.MoveEnd(wdParagraph, 1) ' 找到一个段落结束 符 ChrW(13)，自动选中段落文本
                ' In this branch rtbSentence1 keeps whatever it held before, so the empty check
                ' below decides whether the cursor-based fallback runs.
                UpdateStatus("未找到段落结束符，已选择部分文本", "Blue")
            End If

            ' 光标未处于段落文本中，则光标移动选中段落文本
            Dim resultIsEmpty As Boolean = (rtbSentence1.Text.Trim() = "")
            If resultIsEmpty Then ReadCurrentParagraphFromCursor() ' 如果段落无内容，则逐段查找段落文本

        Catch ex As Exception
            ' Any failure in the steps above, including the clipboard and selection calls, ends up
            ' here as a red status message.
            UpdateStatus("读取当前段落错误: " & ex.Message, "Red")
        End Try
    End Sub

#End Region
End Class
