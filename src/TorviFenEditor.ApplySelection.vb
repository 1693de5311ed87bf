' Applies the user's stored edit list to the text selected in the running Word or WPS instance,
' reached through COM late binding. For each edit it finds and replaces the text inside the
' selection, and may add a comment. Edits marked as declined are skipped and logged instead. It
' then writes batch rates for declined and to-be-checked edits to two logs and moves the cursor
' past the selection.
Imports System.Runtime.InteropServices
Imports System.Web.Script.Serialization
Imports System.Net.Http
Imports System.Net.Http.Headers

Partial Public Class TorviFenEditor
    Inherits System.Windows.Forms.Form

    Private Sub EditDoc3()

        '获取当前 Word 或 WPS 应用程序实例
        Dim wordApp As Object = Nothing
        ' The Word ProgID is tried first and WPS second; only if both lookups throw does the
        ' method show a warning and return.
        Try
            ' 尝试获取已经打开的 Word 应用程序实例
            wordApp = Marshal.GetActiveObject("Word.Application")
        Catch
            Try
                ' 尝试获取已经打开的 WPS 应用程序实例
                wordApp = Marshal.GetActiveObject("Kwps.Application")
            Catch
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

        '获取选中的内容
        Dim selection As Object = wordApp.Selection
        ' The duplicate fixes the selection's bounds, because each search range below moves and
        ' shrinks independently of it.
        Dim selectedRange As Object = selection.Range.Duplicate

        ToggleRevision(True)

        Dim isJiheBi As Integer = 0
        Dim isJiheContent As String = ""
        Dim isNotChangedCount As Integer = 0
        Dim isNotChangedContent As String = ""

        '遍历用户编辑修改意见
        For Each row In GlobalVariables.edits

            Dim findText As String = row("findText").Trim()
            Dim replacedText As String = row("replacedText").Trim()
            Dim editReason As String = row("editReason")
            Dim decision As String = row("decision")
            Dim suggest As String = row("suggest")

            ' A suggestion of "需核" overrides the decision's colour: decision "改" with suggest "需核"
            ' ends as "橙色".
            Dim bubbleStyle As String = "绿色"
            If decision = "改" Then
                bubbleStyle = "红色"
            Else
                bubbleStyle = "绿色"
            End If
            If suggest = "需核" Then bubbleStyle = "橙色"

            ' This substring test also matches "不改" inside longer text, whereas the colour test
            ' above needs an exact "改"; declined edits are only numbered and logged, never
            ' applied.
            If decision.Contains("不改") Then
                isNotChangedCount += 1
                isNotChangedContent &= isNotChangedCount & ".【" & findText & "】不能改为【" & replacedText & "】" & vbCrLf
                Continue For
            End If

            ' Each edit searches a fresh copy of the whole selection, so earlier edits' range
            ' movements do not affect it.
            Dim rangeToUse As Object = selectedRange.Duplicate
            With rangeToUse.Find
                .ClearFormatting()
                .Text = findText
                .Forward = True
                .Wrap = 0     'wdFindStop = 0
                .Format = False
                .MatchCase = False
            End With

            Dim foundCount As Integer = 0 ' 本条修改在选区内的匹配数
            Do While rangeToUse.Find.Execute    '逐个 windows 匹配文字
                rangeToUse = rangeToUse.Find.Parent
                ' After a collapse the range is a single point, so the search can run past the
                ' selection; the first match outside it ends this edit.
                If Not rangeToUse.InRange(selectedRange) Then Exit Do
                foundCount += 1

                rangeToUse.HighlightColorIndex = 7 '可选步骤：高亮
                ' Replacing first lets the range cover the new text, so the highlight's neighbour,
                ' the comment, is anchored on the replacement.
                ReplaceAndFormatInWord(rangeToUse, replacedText, wordApp, bubbleStyle) '先更新 InRange 选区

                Dim selected As Object = rangeToUse.Duplicate  '获取选中内容 并写入批注
                selected.Select()

                Debug.Print(suggest)
                Dim strNameAndVersion As String = "" '批注的开头
                If GlobalVariables.isAuthored Then strNameAndVersion = "【林智编" & GlobalVariables.softVersion & "】"

                If suggest = "需核" Then
                    ' An edit counts once towards the review rate, however often it matches.
                    If foundCount = 1 Then isJiheBi += 1
                    Dim newComment As String = strNameAndVersion & "修改" & vbCrLf & "【" & findText & "】" & vbCrLf & "【" & replacedText & "】" & vbCrLf & "理由" & editReason & vbCrLf & "建议：『需核』" & vbCrLf & "请答复【改】 Or 【不改】"
                    InsertCommentWithStyle(wordApp, selected, strNameAndVersion, newComment, bubbleStyle)
                End If

                ' With SpeedFactor 5, messages are pumped at matches 5, 10, 15 and so on, keeping
                ' the form responsive during long runs.
                If foundCount Mod GlobalVariables.SpeedFactor = 0 Then
                    Application.DoEvents() ' 允许窗口刷新
                End If

                ' Without collapsing to the end, the next Execute would find the same text again
                ' and loop forever.
                rangeToUse.Collapse(wdCollapseEnd) '关键用法：range.Collapse(wdCollapseEnd) ' 将范围折叠到尾部并开始下一轮

            Loop  '逐个 windows 匹配文字


        Next

        ' Example: 3 declined out of 20 edits gives 15.0; the divisor counts every edit, including
        ' declined ones.
        Dim 不改率 As Double = Math.Round(isNotChangedCount / GlobalVariables.edits.Count * 100, 1)
        isNotChangedContent = "批号[" & DateTime.Now.ToString("yyyy-M-d-H-m-s") & "]" & "  不改率：" & isNotChangedCount & "/" & GlobalVariables.edits.Count & " = " & 不改率 & "%" & vbCrLf & isNotChangedContent
        declined_LogEntry(isNotChangedContent)

        Dim chat As String = rtbNote1.Text  '之口令实时显示区

        ' The numerator counts edits, not matches, so an edit matching four times adds only 1.
        Dim 需核率 As Double = Math.Round(isJiheBi / GlobalVariables.edits.Count * 100, 1)
        chat = "批号[" & DateTime.Now.ToString("yyyy-M-d-H-m-s") & "]" & "  不改率：" & isNotChangedCount & "/" & GlobalVariables.edits.Count & " = " & 不改率 & "%，需核率：" & isJiheBi & "/" & GlobalVariables.edits.Count & " = " & 需核率 & "%" & vbCrLf & "AI回复：" & vbCrLf & chat
        LogEntry("", "", chat) '把最后的结果写 chat 到 EDIT_TEXT 记录
        UpdateStatus("选中区内 替换+高亮+批注 已全部完成！", "DarkGray") '稍纵即逝

        ' The cursor is placed at the end of the paragraph after the selection, and any COM error
        ' here is ignored.
        Try  '保险起见光标回首
            wordApp.Selection.Collapse(wdCollapseEnd)  ' 将选区折叠到末尾
            wordApp.Selection.MoveEnd(Unit:=wdParagraph, Count:=1) ' 先扩展选区到 1 个段落
            wordApp.Selection.Collapse(wdCollapseEnd)  ' 折叠到末尾
        Catch ex As Exception ' 你可以选择输出错误或不执行任何操作
        End Try

    End Sub
End Class
