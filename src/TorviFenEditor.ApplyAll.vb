Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports BelbeRia.SharedUtilities


Partial Public Class TorviFenEditor
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Attaches to a running instance registered as "Kwps.Application" and pastes rtbReplace1 into
    ''' its active document. It then logs the sentence and note as a 替换 entry. Any failure along the
    ''' way ends in a red status line instead of an exception leaving the handler.
    ''' </summary>
    Private Sub btnPasteToWps_Click0(sender As Object, e As EventArgs)

        Try
            ' 获取已打开的WPS实例
            Dim wps As Object = GetObject(, "Kwps.Application")
            If wps Is Nothing Then
                Throw New Exception("无法找到已打开的WPS应用。")
            End If

            ' 获取活动文档
            Dim wpsDoc As Object = wps.ActiveDocument

            ' 处理富文本内容（支持复杂格式）
            PasteRtfToWps(rtbReplace1, wps, wpsDoc)

            wps.Activate() ' 将窗口置于前台

            UpdateStatus("已替换", "DarkGray")

            ' The log entry is written only after the paste and activation succeed, so a failed
            ' paste records nothing.
            LogEntry(rtbSentence1.Text, rtbNote1.Text, "替换")
            ' 恢复原始剪贴板内容 （可选）
            If originalClipboardContent IsNot Nothing Then
                ' The clipboard is put back only when originalClipboardContent holds something;
                ' when it is Nothing, the clipboard is left as it is.
                Clipboard.SetDataObject(originalClipboardContent)
            End If

        Catch ex As Exception
            UpdateStatus("替换错误: " & ex.Message, "Red")
        End Try
    End Sub
    Private Sub btnProof_Click(sender As System.Object, e As System.EventArgs) Handles btnProof.Click
        ReviseAll()
    End Sub

    ''' <summary>
    ''' Two gates run in order before any AI call: the shared-key quota, which is skipped when
    ''' isYourAPI is set, and the trial count, which is skipped when isAuthored is set. Failing
    ''' either gate opens Form2 and returns before the editors are touched.
    ''' </summary>
    Private Sub btnDeepSeek1_Click(sender As Object, e As EventArgs) Handles btnDeepSeek1.Click
        If isYourAPI Then
            ' 使用用户自己的API密钥，不限次数
        Else
            ' Example: apiN 100 and TAEN 100 give 0, which is not above 0, so the shared key is
            ' refused. TAEN 99 still allows one more use.
            If Not (apiN - TAEN > 0) Then
                Me.Focus()
                MsgBox("程序预置的开发者在DeepSeek申请的公用API密钥已过期，为了保障您使用deepseek API接口的私密性、稳定性、高效性，请从https://www.deepseek.com  官网右上角【API开放平台】申请您私有的API密钥，填入本程序【设置】菜单中的deepseek API输入框，更新后可继续使用。", MsgBoxStyle.OkOnly, softNameEN & softVersion)
                setForm2()
                My.Forms.Form2.Show()
                Return
            End If
        End If
        If Not isAuthored Then
            ' A leftTryN of 0 or below stops here. The message shows the serial number of drive C
            ' together with TAEN.
            If Not (leftTryN > 0) Then
                Me.Focus()
                MsgBox(CommonFunctions.GetDiskSerialNumber("C") & vbCrLf & TAEN & ":程序试用次数已用尽，请从程序【设置】菜单中申请序列号，输入序列号并更新后，可继续使用。", MsgBoxStyle.OkOnly, softNameEN & softVersion)
                setForm2()
                My.Forms.Form2.Show()
                Return
            End If
        End If
        ' 初始化rtbReplace
        rtbReplace1.Rtf = rtbSentence1.Rtf
        ' These three buttons are disabled while a request is pending; on this method's own paths,
        ' only the empty-text branch below turns them back on.
        btnPasteToDoc.Enabled = False
        btnPrevParagraph.Enabled = False
        btnSkip.Enabled = False
        ' TAEN is incremented and saved before the request is sent, so a call that later fails
        ' still counts against both the quota and the trial.
        If Not String.IsNullOrEmpty(rtbSentence1.Text) Then
            ' 累积审改次数
            TAEN += 1
            SaveSetting("MyApp", "bin", "TAEN", TAEN)
            ' 禁止重复按按钮
            btnDeepSeek1.Enabled = False
            ' 判断 EndOfDocument 的次数是否已经超过一次
            If endOfDocumentCount <= 1 Then
                ' SendToAI receives the trimmed text. On this path the method leaves btnDeepSeek1
                ' disabled.
                SendToAI(rtbSentence1.Text.Trim())

            Else
                ' 如果EndOfDocument 已经超过一次，允许返回上一段
                btnPrevParagraph.Enabled = True
            End If

            ' This status is shown on both the send path and the end-of-document path.
            UpdateStatus($"已累计使用AI次数：({TAEN})", "DarkGray")
        Else
            ' Empty text re-enables the three navigation controls and does not count as a use.
            MsgBox("没有读出内容或读出了一个空行，在确保已打开word或WPS稿件的情况下，再按【>】读取下一段内容。")
            btnDeepSeek1.Enabled = True
            btnPrevParagraph.Enabled = True
            btnSkip.Enabled = True
        End If

    End Sub
    ''' <summary>
    ''' Finds a running Word, falling back to "Kwps.Application", and collapses its selection to the
    ''' end so the next read starts after it. With neither program running, or no document open, it
    ''' only shows a message.
    ''' </summary>
    Private Sub SkipToParagraphEnd()
        ' 尝试获取已经运行的 Word 实例
        Dim wordApp As Object = Nothing
        Try
            ' 获取已打开的 Word 实例
            wordApp = Marshal.GetActiveObject("Word.Application")
        Catch ex As Exception
            Try
                ' 获取已打开的 wps 实例
                wordApp = Marshal.GetActiveObject("Kwps.Application")
            Catch ex2 As Exception

                Me.Focus()
                MsgBox("请先打开 Word 或 WPS 并加载文档。", vbExclamation)
                Return
            End Try
        End Try

        ' 确保有文档打开
        If wordApp.Documents.Count = 0 Then
            Me.Focus()
            MsgBox("当前没有打开的文档。", vbExclamation)
            Return
        End If

        ' 将选区折叠到末尾
        wordApp.Selection.Collapse(Direction:=wdCollapseEnd)
    End Sub

    ''' <summary>
    ''' Applies each entry of GlobalVariables.edits, with revisions on, to the whole document when
    ''' fromStart is set or else to the current selection. It then writes the HTML report and the
    ''' log, and saves a copy named "AI修改：" plus the original name in the same folder.
    ''' </summary>
    Private Sub EditDocEx(fromStart As Boolean)
        UpdateStatus("程序正在修改word稿件，请耐心等待。", "DarkGray")
        Dim wordApp As Object = Nothing
        Try
            wordApp = Marshal.GetActiveObject("Word.Application")
        Catch ex As Exception
            Try
                wordApp = Marshal.GetActiveObject("Kwps.Application")
            Catch ex2 As Exception
                Me.Focus()
                MsgBox("请先打开 Word 或 WPS 并加载文档。", vbExclamation)
                Return
            End Try
        End Try
        If wordApp.Documents.Count = 0 Then
            Me.Focus()
            MsgBox("当前没有打开的文档。", vbExclamation)
            Return
        End If

        ' =====设置显示文档===保存原始界面状态=====================
        Dim originalVisible As Boolean = wordApp.Visible
        ' These three values are read before the Try, so the Finally block can restore them even
        ' when processing throws.
        Dim originalScreenUpdating As Boolean = wordApp.ScreenUpdating
        Dim currentUser As String = wordApp.UserName '获取原本者的批注用户名

        ' ========强制文档可见===并禁用屏幕刷新（提升性能）=====================================
        Try
            wordApp.Visible = True ' 确保Word窗口显示
            wordApp.ScreenUpdating = False ' 禁用屏幕刷新（提升性能）
        Catch
            ' 忽略权限错误
        End Try

        ' =============开始处理文档==========================================
        Try
            ' originalRange fixes the span: either the whole content or a Duplicate of the
            ' selection, so later Select calls don't move it.
            Dim originalRange As Object


            If fromStart Then
                ' 处理整篇文档
                originalRange = wordApp.ActiveDocument.Content
            Else
                ' 处理当前选区
                originalRange = wordApp.Selection.Range.Duplicate
            End If
            ToggleRevision(True) ' 开启修订

            ' 初始化计数器
            Dim successCount As Integer = 0
            Dim commentCount As Integer = 0
            Dim notModifiedCount As Integer = 0
            Dim LogItems As String = "" ' 日志记录
            Dim idx As Integer = 0
            Dim totalItems As Integer = GlobalVariables.edits.Count

            ' Without authorisation, the author name is replaced with a fixed name plus
            ' softVersion. An existing name that already contains it is kept as "User", so the
            ' final restore does not bring back the fixed name.
            If Not isAuthored Then
                If String.IsNullOrEmpty(currentUser) Then
                ElseIf currentUser.Contains("林智编") Then
                    currentUser = "User"
                End If
                wordApp.UserName = "林智编" & softVersion '设置批注用户名
            End If
            ' 处理每种错误类型
            For Each item As Dictionary(Of String, String) In GlobalVariables.edits
                idx += 1
                ' Only findText and replacedText are trimmed. Each entry needs all five keys, or
                ' the indexer throws and the Finally block runs.
                Dim findText As String = item("findText").Trim
                Dim replacedText As String = item("replacedText").Trim
                Dim editReason As String = item("editReason")
                Dim decision As String = item("decision")
                Dim suggest As String = item("suggest")

                ' 判断是 "改" 还是 "不改"
                If decision.Contains("不改") Then

                    ' Declined entries are only counted; they are never searched, replaced,
                    ' commented or reported.
                    notModifiedCount += 1
                Else
                    ' 确定批注颜色
                    Dim commentColor As String
                    ' The colour rule is: "改" gives red, any other accepted decision gives green,
                    ' and 需核 below overrides both with orange.
                    commentColor =
                        If(decision = "改", "红色", "绿色") ' 默认绿色/将改的用红色
                    If suggest = "需核" Then
                        commentColor = "橙色" ' 需核改的用橙色
                    End If
                    ' 创建搜索范围（在原始范围内搜索）

                    Dim searchRange As Object = originalRange.Duplicate
                    With searchRange.Find
                        .ClearFormatting()
                        .Text = findText
                        .MatchCase = False ' 不区分大小写
                        .MatchWholeWord = False ' 不要求全字匹配
                        .Forward = True
                        .Wrap = 0 'wdFindStop
                        .Format = False
                    End With

                    ' 带格式搜索
                    If searchRange.Find.Execute() Then
                        ' In selection mode, a match outside the original bounds is skipped; in
                        ' whole-document mode, every first match counts.
                        If Not fromStart AndAlso Not searchRange.InRange(originalRange) Then
                            GoTo NextItem
                        End If
                        ' successCount numbers the report rows, so it counts matched entries only.
                        successCount += 1
                        searchRange.HighlightColorIndex = 7 ' 黄色高亮
                        ' 执行替换（保留格式）
                        ReplaceAndFormatInWord(searchRange, replacedText, wordApp, commentColor)

                        ' 插入带颜色的批注
                        If chkNote.Checked OrElse suggest = "需核" Then
                            commentCount += 1
                            ' ClearSymbol strips the formatting markers so the comment shows plain
                            ' text, while the report below turns the same markers into HTML spans.
                            Dim clearText As String = ClearSymbol(replacedText)
                            Dim commentText As String = $"修改：【{findText}】→【{(clearText)}】{vbCrLf}理由：{editReason}"
                            If suggest = "需核" Then
                                commentText &= vbCrLf & "建议：『需核』"
                            End If

                            ' 插入带样式的批注
                            If isAuthored Then
                                ' Authorised users comment under their saved name. Otherwise the
                                ' comment goes under the current UserName, which already ends in
                                ' softVersion, with softVersion appended once more.
                                InsertCommentWithStyle(wordApp, searchRange, currentUser, commentText, commentColor)
                            Else
                                InsertCommentWithStyle(wordApp, searchRange, wordApp.UserName & softVersion, commentText, commentColor)
                            End If

                        End If
                    Else
                        ' An edit whose text is not in the paper changed nothing and is not reported.
                        GoTo NextItem
                    End If

                    ' 生成报告
                    Dim partialStyle As String = If(decision = "可改", "partial", "") ' 使用 partial 样式 仅用于仅替换文本的处理
                    Dim noverifyStyle As String = If(suggest = "不核", "noverify", "") ' 不核改处理：隐藏核改列
                    ' Every field is HTML-escaped before the markers are swapped for spans, so
                    ' only the inserted tags reach the report as markup.
                    Dim findTextCell As String = EscapeHtml(findText)
                    Dim replacedTextCell As String = EscapeHtml(replacedText)
                    Dim editReasonCell As String = EscapeHtml(editReason)
                    Dim decisionCell As String = EscapeHtml(decision)
                    Dim suggestCell As String = EscapeHtml(suggest)

                    ' Each marker pair wraps its text in a mod-highlight span. For example, "『，』"
                    ' becomes a highlighted comma.
                    replacedTextCell = replacedTextCell.Replace("『", "<span class=""mod-highlight"">").Replace("』", "</span>") ' 橙色实心标点签
                    replacedTextCell = replacedTextCell.Replace("┌", "<span class=""mod-highlight""><sub>").Replace("┐", "</sub></span>") ' 桔色实心下角标签
                    replacedTextCell = replacedTextCell.Replace("└", "<span class=""mod-highlight""><sup>").Replace("┘", "</sup></span>") ' 桔色实心上角标签
                    replacedTextCell = replacedTextCell.Replace("«", "<span class=""mod-highlight""><i>").Replace("»", "</i></span>") ' 桔色实心倾斜体签
                    replacedTextCell = replacedTextCell.Replace("╠", "<span class=""mod-highlight""><b>").Replace("╣", "</b></span>") ' 桔色实心加粗签
                    replacedTextCell = replacedTextCell.Replace("┣", "<span class=""mod-highlight""><b><i>").Replace("┫", "</i></b></span>") ' 桔色实心加粗倾斜签

                    ' Each row is an object literal ending in a comma, for insertion into
                    ' JSONITEMS. The after value uses single quotes because replacedTextCell now
                    ' contains double-quoted class attributes.
                    Dim logItem = $"{{no:{successCount},before:""{findTextCell}"",after:'{replacedTextCell}',reason:""{editReasonCell}"",decision:""{decisionCell}"",decisionClass:""{partialStyle}"",suggest:""{suggestCell}"",suggestClass:""{noverifyStyle}""}},"

                    LogItems &= logItem & vbCrLf
                    ' idx counts every entry, including declined and unmatched ones, but the bar
                    ' moves only on reported ones. Example: reaching entry 3 of 4 sets 0.75. With
                    ' no edits the loop never runs, so nothing is divided.
                    setProgress(idx / totalItems) ' 更新进度条
                End If

NextItem:
            Next
            ' The name is restored before the opening note, so the note is inserted under the
            ' original author name.
            wordApp.UserName = currentUser '恢复默认的批注用户名

            ' 将插入点光标移到文档首段起始插入一个批注
            Dim currentDoc = wordApp.ActiveDocument
            ' The note is anchored at position 0, ahead of all the edit comments.
            Dim firstRange = currentDoc.Range(0, 0)
            firstRange.Select()
            Dim firstNote As String = "温馨提示：本文采用智能编校，请逐一审核。" & vbCrLf &
                           "审核后，若同意修改，请删除那一条批注；" & vbCrLf &
                           "若不同意修改或修改错误，请保留那条批注，" & vbCrLf &
                           "并在批注中回复您的意见。"
            Dim commentRange = currentDoc.Range(0, 0)
            commentRange.Select()
            InsertCommentWithStyle(wordApp, commentRange, currentUser, firstNote, "")

            ' 重置光标到文档开头
            wordApp.Selection.HomeKey(6) ' wdStory
            wordApp.Selection.Collapse() ' wdCollapseStart

            ' 生成新文件名
            originalDir = System.IO.Path.GetDirectoryName(currentDoc.FullName)
            ' originalDir and originalName are shared fields; HtmReport reads originalDir, so both
            ' must be set before it is called.
            originalName = System.IO.Path.GetFileName(currentDoc.FullName)
            HtmReport(FirstLine, LogItems) '生成报告
            WriteLog()
            ' The copy is written next to the original. After SaveAs2, the open document refers to
            ' the copy.
            newFileName = "AI修改：" & originalName
            newFullPath = Path.Combine(originalDir, newFileName)

            ' 执行另存为操作
            currentDoc.SaveAs2(newFullPath)

        Finally
            ' 恢复原始界面状态（安全方式）
            Try
                wordApp.ScreenUpdating = originalScreenUpdating
                wordApp.Visible = originalVisible
                wordApp.UserName = currentUser ' 出错时也恢复批注用户名
            Catch
                ' 忽略恢复时的权限错误
            End Try

            ' This status is set in the Finally block, so it also appears after an exception. The
            ' early returns before the Try never reach it.
            UpdateStatus("恭喜：替换完成！", "Orange")
        End Try
    End Sub

    ''' <summary>
    ''' Takes the template from inc\ReportTemplate.htm beside the program, falling back to
    ''' rtbReportTemplate, and fills three placeholders. It then writes 审改报告：FirstLine.htm into
    ''' originalDir, overwriting any file of that name.
    ''' </summary>
    Public Sub HtmReport(title As String, JsonItems As String)

        ' 读取模板内容
        Dim ReportTemplate As String = Path.Combine(Application.StartupPath, "inc\ReportTemplate.htm")
        If File.Exists(ReportTemplate) Then
            htmlTemplate = File.ReadAllText(ReportTemplate, Encoding.UTF8)
        Else
            htmlTemplate = rtbReportTemplate.Text
        End If
        ' 替换占位符
        htmlTemplate = htmlTemplate.Replace("{{TITLE}}", EscapeHtml(title))
        ' JsonItems is inserted as it is, because its cells were escaped when they were built;
        ' only the title is escaped here.
        htmlTemplate = htmlTemplate.Replace("{{JSONITEMS}}", JsonItems)
        htmlTemplate = htmlTemplate.Replace("{{SOFTWARE}}", softNameEN & softVersion)

        ' 写入最终文件（覆盖原始文件）
        Dim originalFilePath As String = Path.Combine(originalDir, "审改报告：" & FirstLine & ".htm")
        File.WriteAllText(originalFilePath, htmlTemplate, Encoding.UTF8)

    End Sub

    ''' <summary>
    ''' Removes all twelve marker characters, leaving the plain replacement text; the value returned
    ''' is a String even though the function is declared As Object.
    ''' </summary>
    Private Function ClearSymbol(inputStr As String) As Object
        Dim outputStr As String = ""
        outputStr = inputStr.Replace("『", "").Replace("』", "").Replace("┌", "").Replace("┐", "").Replace("└", "").Replace("┘", "")
        outputStr = outputStr.Replace("«", "").Replace("»", "").Replace("╠", "").Replace("╣", "").Replace("┣", "").Replace("┫", "")
        Return outputStr
    End Function

End Class
