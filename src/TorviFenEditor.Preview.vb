' Drives the editor form's review view. Each polishing record in the shared edit list is rendered
' by filling an HTML template and loading it into the embedded browser, and the matching source
' text is found and highlighted in a running Word or WPS document. ShowCurrentRecord clamps the
' shared index, calls ShowEditPreview to render the record, sets the do-not-replace checkbox from
' the record's decision, then calls FindAndHighlight. Record text is HTML-escaped first, and its
' paired marker characters are then turned into styled tags whose colours follow the decision and
' suggestion. Other handlers persist the compact-window choice, poll for an open document, apply
' browser zoom, drag the form and clean report file names.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Partial Public Class TorviFenEditor
    Inherits Form

    '关于
    Private Sub lblAbout_Click(sender As Object, e As EventArgs) Handles lblAbout.Click
        ' Builds the about text from the shared software name, version and time values, one
        ' paragraph per append.
        Dim str1 As String = ""

        str1 &= GlobalVariables.softNameEN & GlobalVariables.softVersion & "是一款接入deepseek的论文润色程序，由青禾团队开发，开发者享有软件著作权及其支配权。" & vbCrLf & vbCrLf
        str1 &= "软件特点：" & vbCrLf &
                "（1）预制精准的系统提示词工程，控制语言温度与风格，小幅润色修改，不违背原意；" & vbCrLf &
                "（2）逐段逐句润色，避免整篇上传；调用API接口，聊天记录不留痕迹；" & vbCrLf &
                "（3）审改报告html保存本地，方便投稿时作为附件，用于披露AI使用过程。" &
                      vbCrLf & vbCrLf
        str1 &= "发布时间：" & CStr(GlobalVariables.softPubTime) & vbCrLf & "版本时间：" & CStr(GlobalVariables.softVersionTime) & vbCrLf

        ' Focuses the form before showing the box, as the other message paths in this form do.
        Me.Focus()
        MsgBox(str1)
    End Sub

    '最小化、最大化窗体
    Private Sub ckbMinToMax_Click(sender As Object, e As EventArgs) Handles ckbMinToMax.Click
        ' The checkbox state picks the compact or full layout, and the choice is written to user
        ' settings and saved at once so it survives a restart.
        If ckbMinToMax.Checked Then
            Call MinForm()
            My.Settings("IsMinForm") = True
            My.Settings.Save()
        Else
            Call MaxForm()
            My.Settings("IsMinForm") = False
            My.Settings.Save()
        End If

        Call FindDifferences("提高采收率效果主控因素不明确", "提高采收率的主控因素不明确")  '测试差异

    End Sub

    '查看Word状态
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        '自动打开文档检测
        If DocIsOpen Then  ' 文档已打开，检查是否仍然打开
            ' A lookup failure or a Word instance with zero documents clears the flag, so the next
            ' tick goes back to collecting a document.
            Try
                Dim wordApp = Marshal.GetActiveObject("Word.Application")
                If wordApp Is Nothing OrElse wordApp.Documents.Count = 0 Then
                    DocIsOpen = False
                End If
            Catch
                DocIsOpen = False
            End Try
        Else  ' 尝试打开文档
            Try
                ' The flag follows whether collectDocx produced a document, and the timer is
                ' disabled once it has one. Until then, each tick retries.
                Call collectDocx()
                DocIsOpen = currentDoc IsNot Nothing
                Timer1.Enabled = Not DocIsOpen  ' 打开成功，停止定时器
            Catch
                DocIsOpen = False
            End Try
        End If
    End Sub


    ' 更新连接状态显示
    Private Sub UpdateConnectionStatus()
        ' Status codes 0, 1 and 2 map to red, orange and green text. Any other value leaves the
        ' label as it was.
        Dim status As Integer = GetWordWpsStatus()
        Select Case status
            Case 0
                lblStatus.Text = "状态：未检测到Word/WPS"
                lblStatus.ForeColor = Color.Red
            Case 1
                lblStatus.Text = "状态：Word/WPS已启动但无文档"
                lblStatus.ForeColor = Color.Orange
            Case 2
                lblStatus.Text = "状态：已连接Word/WPS"
                lblStatus.ForeColor = Color.Green
        End Select
    End Sub

    '设置文本对比形式
    Private Sub lblFontSize_MouseHover(sender As Object, e As EventArgs) Handles lblFontSize.MouseHover
        lblFontSize.Cursor = Cursors.Hand
        Call SetToolTip("设置字体", lblFontSize)
    End Sub

    '显示当前记录
    Private Sub ShowCurrentRecord()
        On Error GoTo ShowFailed
        ' Clamps the shared index into the list. With an empty list the index ends at -1, the
        ' lookup raises an error, and the handler below reports it.
        If currentIndex < 0 Then currentIndex = 0
        If currentIndex >= GlobalVariables.edits.Count Then currentIndex = GlobalVariables.edits.Count - 1 '避免溢出

        ' Indexing the record directly raises an error on a missing key, unlike GetDictValue. That
        ' error is also routed to ShowFailed.
        Dim record = GlobalVariables.edits(currentIndex)
        Dim findText As String = record("findText")
        Dim replacedText As String = record("replacedText")
        Dim editReason As String = record("editReason")
        Dim decision As String = record("decision")
        Dim suggest As String = record("suggest")

        ' Rendering runs before the document search, so the preview updates even when Word or WPS
        ' is absent.
        Call ShowEditPreview(currentIndex)
        '替换性提示
        Select Case decision
            Case "改"
                chkNotToReplace.Checked = False
            Case "可改" '不确定的句子
                chkNotToReplace.Checked = False
            Case "不改"
                chkNotToReplace.Checked = True
        End Select

        '定位原文位置
        Call FindAndHighlight(record("findText"))
        Exit Sub
ShowFailed:
        MsgBox("显示修改意见出错：" & Err.Description, vbExclamation)
    End Sub

    '定位到文档段落位置
    Private Sub FindAndHighlight(findText As String)
        ' Word is tried first and WPS second. If neither is running, the user is told and nothing
        ' is searched.
        Dim wordApp As Object = Nothing
        Try
            wordApp = Marshal.GetActiveObject("Word.Application")
        Catch
            Try
                wordApp = Marshal.GetActiveObject("Kwps.Application")
            Catch
                Me.Focus()
                MsgBox("请先打开 Word 或 WPS 并加载文档。", vbExclamation)
                Exit Sub
            End Try
        End Try

        If wordApp.Documents.Count = 0 Then
            Me.Focus()
            MsgBox("当前没有打开的文档。", vbExclamation)
            Exit Sub
        End If

        ' Two separate ranges over the whole content are taken: one clears all old highlighting,
        ' and the other is narrowed by Find to the match.
        Dim activeDoc = wordApp.ActiveDocument
        Dim rng = activeDoc.Content
        Dim activeRng = activeDoc.Content
        '取消旧的段落高亮
        activeRng.HighlightColorIndex = 0
        Dim find = rng.Find
        find.ClearFormatting()
        find.Text = findText
        find.Forward = True
        ' A wrap value of 0 stops the search at the end of the document instead of wrapping
        ' around.
        find.Wrap = 0
        find.Format = False
        find.MatchCase = False  '不区分大小写
        find.MatchWholeWord = False

        ' On success Execute moves rng onto the found text, so the highlight and scroll apply to
        ' the match only.
        If rng.Find.Execute() Then
            ' 高亮选中段落（HighlightColorIndex）
            rng.HighlightColorIndex = 7  ' wdYellow
            '滚动视图到选中位置
            Call wordApp.ActiveWindow.ScrollIntoView(rng, True)
            ' 更新连接状态显示
            UpdateStatus($"已高亮定位：【{findText}】", "Green")
        Else
            ' 更新连接状态显示
            UpdateStatus($"未找到：【{findText}】", "Orange")
        End If

    End Sub

    '保存当前记录修改，不改、改
    Private Sub SaveCurrentRecord(FieldStr As String, YesOrNo As Boolean)
        ' An out-of-range index does nothing. A true flag stores 不改, and a false flag stores 改, so
        ' an earlier 可改 becomes 改 once saved this way.
        If currentIndex >= 0 And currentIndex < GlobalVariables.edits.Count Then
            Select Case FieldStr
                Case "decision"   '不改
                    If YesOrNo Then
                        GlobalVariables.edits(currentIndex)("decision") = "不改"
                    Else
                        GlobalVariables.edits(currentIndex)("decision") = "改"
                    End If
                Case "suggest"

            End Select
        End If
    End Sub

    Private Sub HighlightDiff(rtb1 As RichTextBox, rtb2 As RichTextBox)
        ' 示例：简单高亮所有文本或使用外部差异算法
        rtb1.SelectAll()
        rtb1.SelectionBackColor = Color.LightYellow
        rtb2.SelectAll()
        rtb2.SelectionBackColor = Color.LightGreen
    End Sub

    Public Sub ShowEditPreview(recordIndex As Integer)
        ' Rejects an out-of-range index with a message box instead of throwing.
        If recordIndex < 0 OrElse recordIndex >= GlobalVariables.edits.Count Then
            MessageBox.Show("记录索引无效，请检查")
            Return
        End If

        Dim record = GlobalVariables.edits(recordIndex)
        ' GetDictValue turns missing keys and null values into empty strings, so a partial record
        ' still renders.
        Dim findText As String = GetDictValue(record, "findText")
        Dim replacedText As String = GetDictValue(record, "replacedText")
        Dim editReason As String = GetDictValue(record, "editReason")
        Dim decision As String = GetDictValue(record, "decision")
        Dim suggest As String = GetDictValue(record, "suggest")

        ' 设置状态字体颜色
        Dim decisionHlStr As String = "绿色"
        ' Colour code example: 改 gives 红色, 可改 gives 绿色, and anything else gives 灰色. A 需核
        ' suggestion then overrides all of these with 橙色.
        If decision = "改" Then
            decisionHlStr = "红色"
        ElseIf decision = "可改" Then
            decisionHlStr = "绿色"
        Else
            decisionHlStr = "灰色"
        End If
        If suggest = "需核" Then decisionHlStr = "橙色"  '优先级更高

        '替换性提示
        Select Case decision
            Case "不改"
                chkNotToReplace.Checked = True
            Case "可改" '不确定的句子
                chkNotToReplace.Checked = False
            Case "改"
                chkNotToReplace.Checked = False
        End Select
        ' 处理HTML高亮
        Dim modifiedContent As String = ProcessHighlight(replacedText, decisionHlStr)  ' 解析高亮标签
        ' Only the modified text passes through the marker conversion. The original and the reason
        ' are just escaped, so any marker characters in them show literally.
        Dim originalContent As String = EscapeHtml(findText)         ' 原文转义
        Dim editReasonContent As String = EscapeHtml(editReason)     ' 修改理由转义

        '   加载模板
        Dim templatePath As String = Path.Combine(Application.StartupPath, "inc\EditTemplate.htm")
        If File.Exists(templatePath) Then
            EditTemplate = File.ReadAllText(templatePath, Encoding.UTF8)
        Else
            EditTemplate = Me.rtbEditTemplate.Text
        End If

        ' 替换占位符
        EditTemplate = EditTemplate.Replace("{{ORIGINAL}}", originalContent)
        EditTemplate = EditTemplate.Replace("{{MODIFIED}}", modifiedContent)
        EditTemplate = EditTemplate.Replace("{{REASON}}", editReasonContent)
        EditTemplate = EditTemplate.Replace("{{SOFTWARE}}", GlobalVariables.softNameEN & GlobalVariables.softVersion)  '软件信息

        ' 替换Decision徽章
        Dim badgeExtra As String = ""
        ' Decision badge classes: 改 maps to badge-change, 可改 to badge-optional, and every other
        ' value, empty included, to badge-keep.
        If decision = "改" Then
            badgeExtra = "badge-change"
        ElseIf decision = "可改" Then
            badgeExtra = "badge-optional"
        Else
            badgeExtra = "badge-keep"
        End If
        EditTemplate = EditTemplate.Replace("{{DECISION}}", decision)

        ' 替换Suggestion徽章
        Dim suggestExtra As String = ""
        ' Only 需核 adds a suggestion class. 不核 and any other value leave it empty.
        If suggest = "需核" Then
            suggestExtra = "suggest-verify"
            badgeExtra = "badge-verify"
        ElseIf suggest = "不核" Then
            suggestExtra = ""
        Else
            suggestExtra = ""
        End If
        ' The decision badge is filled in after 需核 may have changed its style.
        EditTemplate = EditTemplate.Replace("{{BADGE_EXTRA}}", badgeExtra)
        EditTemplate = EditTemplate.Replace("{{SUGGESTION}}", suggest)
        EditTemplate = EditTemplate.Replace("{{SUGGEST_EXTRA}}", suggestExtra)

        ' 加载到WebBrowser
        PageBrowser.DocumentText = EditTemplate
    End Sub

    ' 写入首页
    Private Sub WriteIndexHtm()
        ' 加载外部模板文件
        Dim templatePath As String = Path.Combine(Application.StartupPath, "inc\IndexTemplate.htm")

        If File.Exists(templatePath) Then
            IndexTemplate = File.ReadAllText(templatePath, Encoding.UTF8)
        Else
            IndexTemplate = rtbIndexTemplate.Text
        End If
        IndexTemplate = IndexTemplate.Replace("{{SOFTWARE}}", GlobalVariables.softNameEN & GlobalVariables.softVersion)  '软件信息

        ' 跳转到首页
        Dim htmlFilePath As String = Path.Combine(Application.StartupPath, "Readme.htm")
        File.WriteAllText(htmlFilePath, IndexTemplate, Encoding.UTF8)
        PageBrowser.Navigate(htmlFilePath)
    End Sub

    ' 从字典安全获取字符串值（处理空值）
    Private Function GetDictValue(dict As Dictionary(Of String, String), key As String) As String
        If dict Is Nothing OrElse Not dict.ContainsKey(key) Then Return ""
        Return If(dict(key), "")
    End Function

    ' 高亮处理入口
    Private Function ProcessHighlight(text As String, hlCode As String) As String
        ' Escaping runs before the marker conversion. The marker characters are untouched by
        ' EscapeHtml, and the text inside each tag is already safe HTML.
        If String.IsNullOrEmpty(text) Then Return ""

        ' 1. 先转义HTML
        Dim result As String = EscapeHtml(text)

        ' 2. 获取高亮颜色（根据hlCode）
        Dim fontColor As String = GetHighlightColor(hlCode)
        Dim bgColor As String = GetHighlightBgColor(hlCode)

        ' 3. 处理文字标签
        result = ProcessTagToHtml(result, "┌", "┐", "sub", fontColor, bgColor)  ' 下标
        result = ProcessTagToHtml(result, "└", "┘", "sup", fontColor, bgColor)  ' 上标
        result = ProcessTagToHtml(result, "«", "»", "em", fontColor, bgColor)   ' 斜体
        result = ProcessTagToHtml(result, "╠", "╣", "strong", fontColor, bgColor) ' 粗体
        result = ProcessTagToHtml(result, "┣", "┫", "strongem", fontColor, bgColor) ' 粗斜体
        result = ProcessTagToHtml(result, "『", "』", "highlight", fontColor, bgColor) ' 背景色高亮

        Return result
    End Function

    ' 根据hlCode获取字体颜色
    Private Function GetHighlightColor(hlCode As String) As String
        ' Maps the Chinese colour words used by ShowEditPreview to text colours. Any unknown code
        ' falls back to the default blue.
        Select Case hlCode
            Case "红色" : Return "#d32f2f"
            Case "绿色" : Return "#2e7d32"
            Case "橙色" : Return "#ed6c02"
            Case "灰色" : Return "#757575"
            Case "蓝色" : Return "#1976d2"
            Case Else : Return "#0066cc" ' 默认蓝色
        End Select
    End Function

    ' 根据hlCode获取背景色
    Private Function GetHighlightBgColor(hlCode As String) As String
        ' Background shades pair with GetHighlightColor by the same codes, with a light blue
        ' fallback.
        Select Case hlCode
            Case "红色" : Return "#ffebee"
            Case "绿色" : Return "#e8f5e9"
            Case "橙色" : Return "#fff3e0"
            Case "灰色" : Return "#f5f5f5"
            Case "蓝色" : Return "#e3f2fd"
            Case Else : Return "#e6f0ff"
        End Select
    End Function

    ' 处理单个类型的文字标签
    Private Function ProcessTagToHtml(text As String, startTag As String, endTag As String, htmlTag As String, color As String, bgColor As String) As String
        Dim result As String = text
        Dim pos As Integer = 0

        ' Worked example: in a«b»c, the start marker is at index 1 and the end marker at 3, so the
        ' content is b and the result becomes a<em …>b</em>c. The search then resumes after the
        ' inserted HTML so the tag is never rescanned.
        While True
            Dim startIdx As Integer = result.IndexOf(startTag, pos)
            If startIdx = -1 Then Exit While

            Dim endIdx As Integer = result.IndexOf(endTag, startIdx + startTag.Length)
            ' A start marker with no closing marker stops the pass and leaves the rest of the text
            ' as it is.
            If endIdx = -1 Then Exit While

            Dim content As String = result.Substring(startIdx + startTag.Length, endIdx - startIdx - startTag.Length)
            ' An empty pair such as «» is deleted, and the loop continues from the same position
            ' without inserting anything.
            If String.IsNullOrEmpty(content) Then
                result = result.Substring(0, startIdx) & result.Substring(endIdx + endTag.Length)
                Continue While
            End If

            Dim htmlContent As String = ""
            Select Case htmlTag
                Case "sub"
                    htmlContent = $"<sub class='fmt-sub' style='color:{color};background-color:{bgColor};'>{content}</sub>"
                Case "sup"
                    htmlContent = $"<sup class='fmt-sup' style='color:{color};background-color:{bgColor};'>{content}</sup>"
                Case "em"
                    htmlContent = $"<em class='fmt-em' style='color:{color};background-color:{bgColor};'>{content}</em>"
                Case "strong"
                    htmlContent = $"<strong class='fmt-strong' style='color:{color};background-color:{bgColor};'>{content}</strong>"
                Case "strongem"
                    htmlContent = $"<strong class='fmt-strong' style='color:{color};background-color:{bgColor};'><em class='fmt-em'>{content}</em></strong>"
                Case "highlight"
                    htmlContent = $"<span class='highlight' style='color:{color};background-color:{bgColor};'>{content}</span>"
                Case "paren-highlight"
                    Return $"<span class='fmt-paren' style='color:{color};background-color:{bgColor};padding:0 2px;border-radius:3px;'>{content}</span>"
                Case Else
                    ' An unknown tag name inserts the bare content, so the markers are stripped
                    ' with no styling.
                    htmlContent = content
            End Select

            result = result.Substring(0, startIdx) & htmlContent & result.Substring(endIdx + endTag.Length)
            pos = startIdx + htmlContent.Length
        End While

        Return result
    End Function

    ' HTML转义
    Private Function EscapeHtml(text As String) As String
        If String.IsNullOrEmpty(text) Then Return ""
        Dim result As String = text
        ' The ampersand must be replaced first, or the ampersands in &lt; and the others would be
        ' escaped again into &amp;lt;.
        result = result.Replace("&", "&amp;")
        result = result.Replace("<", "&lt;")
        result = result.Replace(">", "&gt;")
        ' Both quote kinds are escaped as well, so the output can sit inside attribute values as
        ' well as element text.
        result = result.Replace(ControlChars.Quote, "&quot;")
        result = result.Replace("'", "&#39;")
        Return result
    End Function

    Private Sub PageBrowser_DocumentCompleted(sender As Object, e As WebBrowserDocumentCompletedEventArgs) Handles PageBrowser.DocumentCompleted
        Try
            ' Each load resets the body, so the scroll style and any non-default zoom are
            ' reapplied after every navigation. Errors here are ignored.
            PageBrowser.Document.Body.Style = "overflow: auto;"  '滚动条
            ' 应用缩放
            If zoomPercentValue <> 100 Then Call ApplyZoomToWebBrowser()
        Catch
        End Try
    End Sub

    '页面缩放
    Private Sub ApplyZoomToWebBrowser()
        Try
            ' 确保WebBrowser控件已初始化且文档已加载
            If PageBrowser IsNot Nothing AndAlso PageBrowser.Document IsNot Nothing AndAlso PageBrowser.Document.Body IsNot Nothing Then
                ' 缩放比例
                Dim zoomFactor As Double = 1.0
                ' Only 100, 130 and 150 are recognised. Any other percentage keeps a factor of
                ' 1.0.
                Select Case zoomPercentValue
                    Case 100
                        zoomFactor = 1.0
                    Case 130
                        zoomFactor = 1.3
                    Case 150
                        zoomFactor = 1.5
                End Select

                ' 设置页面缩放比例（使用JavaScript实现）
                ' 这里通过设置CSS zoom属性来实现页面缩放
                Dim script As String = "document.body.style.zoom = '" & zoomFactor.ToString(System.Globalization.CultureInfo.InvariantCulture) & "';"
                PageBrowser.Document.InvokeScript("eval", New Object() {script})
            End If
        Catch
        End Try
    End Sub

    '拖动窗体
    Private Sub Panel2_MouseDown(sender As Object, e As MouseEventArgs) Handles Panel2.MouseDown
        If e.Button = MouseButtons.Left Then
            ' The grab point is kept in panel coordinates. MouseMove subtracts it from the
            ' cursor's screen position so that point stays under the cursor while dragging.
            isDragging = True
            ' 记录起始位置
            startPoint = New Point(e.X, e.Y)
        End If
    End Sub

    Private Sub Panel2_MouseMove(sender As Object, e As MouseEventArgs) Handles Panel2.MouseMove
        If isDragging Then
            ' 获取当前鼠标在屏幕上的位置
            Dim currentScreenPos As Point = Me.PointToScreen(New Point(e.X, e.Y))

            ' 计算窗体应该移动到的位置
            Me.Location = New Point(currentScreenPos.X - startPoint.X, currentScreenPos.Y - startPoint.Y)
        End If
    End Sub

    Private Sub Panel2_MouseHover(sender As Object, e As EventArgs) Handles Panel2.MouseHover
    End Sub

    Private Sub Panel2_MouseUp(sender As Object, e As MouseEventArgs) Handles Panel2.MouseUp
        ' Releasing the button ends the drag, so later moves over the panel no longer shift the
        ' form.
        isDragging = False
    End Sub

    '保存网页
    Private Sub btnSaveWebPage_Click(sender As Object, e As EventArgs) Handles btnSaveWebPage.Click
        ' The report name passed on is a fixed prefix followed by the current record index and a
        ' trailing dot.
        Call SaveWebPageToPng("【林智编】" & currentIndex & ".")
    End Sub

    ' 过滤文件名中的非法字符
    Private Function SanitizeFileName(fileName As String, Optional replacementChar As String = "") As String
        ' 1. 处理空/null（返回默认值）
        If String.IsNullOrEmpty(fileName) Then
            ' Null or empty input returns 未命名, while input that becomes empty after cleaning
            ' returns 审改报告 below.
            Return "未命名"
        End If

        ' 2. 去除文件系统非法字符
        Dim invalidChars As Char() = Path.GetInvalidFileNameChars()
        Dim result As String = fileName

        ' 逐个替换文件系统非法字符
        For Each invalidChar As Char In invalidChars
            ' An empty default replacement deletes characters. For example, 报告：第1节? becomes 报告第1节
            ' after this loop and the one below.
            result = result.Replace(invalidChar.ToString(), replacementChar)
        Next

        ' 3. 去除常见特殊字符
        Dim specialChars As String() = {
        """", "'", "`", "~", "@", "#", "$", "%", "^", "&", "*", "(", ")", "+", "=", "{", "}", "[", "]", "|", "\", ":", ";", "<", ">", "?", "/",
        "，", "。", "；", "：", "？", "！", ChrW(&H201C), ChrW(&H201D), "‘", "’", "·", "…", "—", "～"
    }
        For Each specialChar As String In specialChars
            result = result.Replace(specialChar, replacementChar)
        Next

        ' 5. 移除首尾空格/点号
        result = result.Trim()
        ' Trailing and leading dots are trimmed after the spaces, so a name like  .a.  becomes a.
        result = result.TrimEnd("."c)
        result = result.TrimStart("."c)

        ' 7. 限制长度（防止路径过长）
        If result.Length > 200 Then
            ' Cut to 200 characters to keep the full path short. Trimming has already run, so the
            ' cut can leave a new trailing space or dot.
            result = result.Substring(0, 200)
        End If

        ' 最终兜底：若结果为空，返回默认值
        If String.IsNullOrEmpty(result) Then
            result = "审改报告"
        End If

        Return result
    End Function

    ' 获取网页完整高度
    Private Function GetWebPageFullHeight() As Integer
        Try
            ' 优先通过JS获取完整滚动高度
            If PageBrowser.Document Is Nothing OrElse PageBrowser.Document.Body Is Nothing Then
                ' Without a loaded body, the control's visible height is used as the page height.
                Return PageBrowser.Height
            End If

            ' 执行JS获取实际滚动高度
            Dim script = "document.documentElement.scrollHeight || document.body.scrollHeight;"
            ' The script returns the document element's scroll height, or the body's when that is
            ' 0. A non-numeric result falls back to the control height.
            Dim result = PageBrowser.Document.InvokeScript("eval", New Object() {script})

            ' 防止返回空值/非数字
            If result IsNot Nothing AndAlso IsNumeric(result) Then
                Return Convert.ToInt32(result)
            End If

            ' 兜底返回控件高度
            Return PageBrowser.Height
        Catch ex As Exception
            Return PageBrowser.Height
        End Try
    End Function

    ' 关闭
    Private Sub lblClose_MouseHover(sender As Object, e As EventArgs) Handles lblClose.MouseHover
        ' The hover handlers below share one pattern: red text, a border and a hand cursor on
        ' hover, and black text with no border on leave.
        lblClose.ForeColor = Color.Red
        lblClose.BorderStyle = BorderStyle.FixedSingle
        lblClose.Cursor = Cursors.Hand
    End Sub

    Private Sub lblClose_MouseLeave(sender As Object, e As EventArgs) Handles lblClose.MouseLeave
        lblClose.ForeColor = Color.Black
        lblClose.BorderStyle = BorderStyle.None
    End Sub

    Private Sub lblRoleToggle_MouseHover(sender As Object, e As EventArgs) Handles lblRoleToggle.MouseHover
        lblRoleToggle.ForeColor = Color.Red
        lblRoleToggle.BorderStyle = BorderStyle.FixedSingle
        lblRoleToggle.Cursor = Cursors.Hand
        ' Shows a tooltip asking the user to pick a role (Chinese, English, social science or
        ' proofreading) for more accurate AI polishing.
        Call SetToolTip("选择角色(中文、英文、社科、校对)，AI润色结果更准确。", lblRoleToggle)

    End Sub

    Private Sub lblRoleToggle_MouseLeave(sender As Object, e As EventArgs) Handles lblRoleToggle.MouseLeave
        lblRoleToggle.ForeColor = Color.Black
        lblRoleToggle.BorderStyle = BorderStyle.None
    End Sub

    Private Sub lblSetting_MouseHover(sender As Object, e As EventArgs) Handles lblSetting.MouseHover
        lblSetting.ForeColor = Color.Red
        lblSetting.BorderStyle = BorderStyle.FixedSingle
        lblSetting.Cursor = Cursors.Hand
        Call SetToolTip("设置API、序列号等", lblSetting)
    End Sub

    Private Sub lblSetting_MouseLeave(sender As Object, e As EventArgs) Handles lblSetting.MouseLeave
        lblSetting.ForeColor = Color.Black
        lblSetting.BorderStyle = BorderStyle.None
    End Sub

End Class
