' Handles the editor form's controls. A monitoring timer turns the number of filled boxes among
' five segment boxes into a progress value. The send and start buttons check trial status, gather
' text from the open document and then call the check routines. The rest covers record navigation,
' window zoom, the update notice and the key lookup. Zoom works from a one-time snapshot of every
' control's original bounds and font, so each level is computed from those originals and not from
' the current size. State such as currentBatch, PiecesN, PiecesTotal, currentIndex,
' currentSendIndex and GlobalVariables.edits is shared with the rest of the partial class.
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.InteropServices

Partial Public Class TorviFenEditor
    Inherits Form

    ''' <summary>
    ''' Holds one edit as five plain strings: the original text, the changed text, the reason, the
    ''' decision and a suggestion. None of them is checked.
    ''' </summary>
    Public Class EditRecord
        Public Property Original As String
        Public Property Modified As String
        Public Property Reason As String
        Public Property Decision As String
        Public Property Suggestion As String

    End Class



#Region "监视rtb,1~5分段发送(确保每次只发送5段json结构）"
    ''' <summary>
    ''' Runs on every tick and recomputes progress from scratch. Outside the last batch, currentN is
    ''' the filled-box count minus two, with 4 when all five are filled, so the boxes are never
    ''' cleared there. For example, batch 1 with three boxes filled gives EmptyCount 2, currentN 1
    ''' and PiecesN 1.
    ''' </summary>
    Private Sub TimerMonitor_Tick(sender As Object, e As EventArgs) Handles TimerMonitor.Tick
        Dim EmptyCount = 0
        If SegmentInputBox1.Text.Trim = "" Then EmptyCount = EmptyCount + 1
        If SegmentInputBox2.Text.Trim = "" Then EmptyCount = EmptyCount + 1
        If ReviewTextBox.Text.Trim = "" Then EmptyCount = EmptyCount + 1
        If NoteTextBox.Text.Trim = "" Then EmptyCount = EmptyCount + 1
        If OutputTextBox.Text.Trim = "" Then EmptyCount = EmptyCount + 1

        Dim currentN As Integer = 0
        If EmptyCount >= 1 Then
            ' With four or five empty boxes this goes negative and is lifted to zero below.
            currentN = 5 - EmptyCount - 2
        Else
            currentN = 4
        End If

        If currentN < 0 Then currentN = 0 ''在等待发送的状态，文本不完整，

        '--- 特殊处理最后一批 ---
        If currentBatch = Int(PiecesTotal / 5) + 1 Then
            Select Case EmptyCount
                Case 4
                    currentN = 1
                Case 3
                    currentN = 2
                Case 2
                    currentN = 3
                Case 1
                    currentN = 4
                Case 0
                    currentN = 5
            End Select
        End If

        PiecesN = (currentBatch - 1) * 5 + currentN  '当前批次发送的总片段数，即当前处理进度

        ' Keeps the fraction passed to setProgress at or below 1 when the computed count
        ' overshoots the total.
        If PiecesN > PiecesTotal Then PiecesN = PiecesTotal

        ' Skipped while PiecesTotal is zero, which avoids dividing by zero before a job has a
        ' size.
        If PiecesTotal > 0 Then Call setProgress(PiecesN / PiecesTotal) '设置进度（以完成数量为分子，以总数为分母）

        ' currentN reaches 5 only through the last-batch branch with all five boxes filled, so
        ' clearing happens only there.
        If currentN >= 5 Then '如果5个都完成填写，例如验证完毕，则清空以上分段，以待接收下批5个
            SegmentInputBox1.Clear()
            SegmentInputBox2.Clear()
            ReviewTextBox.Clear()
            NoteTextBox.Clear()
            OutputTextBox.Clear()
        End If

    End Sub


#End Region

    ''----------------点击最小化-----------
    Private Sub lblmin_Click(sender As Object, e As EventArgs) Handles lblmin.Click
        Me.WindowState = FormWindowState.Minimized
    End Sub

    ''' <summary>
    ''' Hover sets red text, a border and a hand cursor. The leave handler below restores black text
    ''' and no border but leaves the cursor setting as it is.
    ''' </summary>
    Private Sub lblmin_MouseHover(sender As Object, e As EventArgs) Handles lblmin.MouseHover
        lblmin.ForeColor = Color.Red
        lblmin.BorderStyle = BorderStyle.FixedSingle
        lblmin.Cursor = Cursors.Hand
    End Sub

    Private Sub lblmin_MouseLeave(sender As Object, e As EventArgs) Handles lblmin.MouseLeave
        lblmin.ForeColor = Color.Black
        lblmin.BorderStyle = BorderStyle.None
    End Sub

    ''-------窗体关于鼠标变化-----------------
    Private Sub lblAbout_MouseHover(sender As Object, e As EventArgs) Handles lblAbout.MouseHover
        lblAbout.ForeColor = Color.Red
        lblAbout.BorderStyle = BorderStyle.FixedSingle
        lblAbout.Cursor = Cursors.Hand
    End Sub

    Private Sub lblAbout_MouseLeave(sender As Object, e As EventArgs) Handles lblAbout.MouseLeave
        lblAbout.ForeColor = Color.Black
        lblAbout.BorderStyle = BorderStyle.None
    End Sub

    ''-----------------手动输入：显示发送按钮和输入框，隐藏开始按钮  ------
    Private Sub chkManualInput_CheckedChanged(sender As Object, e As EventArgs) Handles chkManualInput.CheckedChanged
        ' Manual mode swaps the start button for the send button and the note box, and unchecking
        ' reverses all three.
        If chkManualInput.Checked Then
            btnSend.Visible = True
            rtbNote1.Visible = True
            btnStart.Visible = False
        Else
            btnStart.Visible = True
            btnSend.Visible = False
            rtbNote1.Visible = False
        End If
    End Sub

    ' 检测Word或WPS是否正在运行并有文档打开
    Private Function GetWordWpsStatus() As Integer
        ' 先尝试检测Word
        Try
            ' GetActiveObject throws when no instance of the ProgID is running, and the empty
            ' Catch then moves on to the second ProgID. A found instance returns at once, so the
            ' second ProgID is tried only when the first is not running.
            Dim app As Object = Marshal.GetActiveObject("Word.Application")
            If app IsNot Nothing Then
                ' 检查是否有文档打开
                Try
                    ' Documents is reached through late binding. If reading it throws, the
                    ' instance still counts as running with no document (1).
                    If app.Documents.Count > 0 Then
                        Return 2 ' Word运行中且有文档打开
                    Else
                        Return 1 ' Word运行中但没有文档
                    End If
                Catch
                    Return 1 ' Word运行中但文档为空
                End Try
            End If
        Catch
        End Try

        ' 再尝试检测WPS
        Try
            Dim app As Object = Marshal.GetActiveObject("Kwps.Application")
            If app IsNot Nothing Then
                ' 检查是否有文档打开
                Try
                    If app.Documents.Count > 0 Then
                        Return 2 ' WPS运行中且有文档打开
                    Else
                        Return 1 ' WPS运行中但没有文档
                    End If
                Catch
                    Return 1 ' WPS运行中但文档为空
                End Try
            End If
        Catch
        End Try

        ' 都未检测到
        Return 0 ' 未运行
    End Function




    ''' <summary>
    ''' Uses the same trial check as the start button. rtbNote1 is filled from the document only
    ''' when it is blank, so pasted text is sent unchanged. OneCheck runs only once both text and
    ''' currentSelection exist.
    ''' </summary>
    Private Sub btnSend_Click(sender As Object, e As EventArgs) Handles btnSend.Click
        ' 如果需要手动添加文本，先检查是否已经有内容，避免重复！！
        ' 只有当文本框为空时才读取，防止重复添加
        If GlobalVariables.isAuthored = False And GlobalVariables.leftTryN < 0 Then
            MsgBox("试用次数已用完，请获取正式版")
            setForm2()
            Form2.Show()
            Exit Sub
        End If
        ' Tries the selection first, then the paragraph at the cursor. The paste instructions
        ' appear only if both leave the box blank.
        If String.IsNullOrWhiteSpace(rtbNote1.Text) Then
            ' 1. 如果没有currentSelection，先尝试收集
            If currentSelection Is Nothing Then collectDocx()

            ' 2. 尝试获取选中的内容
            Call ReadSelectedParagraphs()
            If String.IsNullOrWhiteSpace(rtbNote1.Text) Then Call ReadCurrentParagraphFromCursor() '读不到选中内容，则获取光标的内容

            ' 3. 如果仍然为空，提示用户
            If String.IsNullOrWhiteSpace(rtbNote1.Text) Then
                Me.Focus()
                MsgBox("读取失败！" & vbCrLf &
                   "请直接在 Word 中选中内容，复制并粘贴到上方文本框后，再点击【发送】。",
                   MsgBoxStyle.Exclamation, "读取失败")
                Exit Sub
            End If
        End If

        ' 检查稿件
        If currentSelection Is Nothing Then
            ' Pasted text still needs an open document, because currentSelection must be set
            ' before OneCheck.
            collectDocx()
            If currentSelection Is Nothing Then
                MsgBox("未打开Word/WPS稿件，无法继续。请打开word文档，若需要【手动输入】功能，则需要手动从word中选取局部内容，再点击【发送】按钮。若从网页等其他地方复制粘贴，请先整理一个word文档，再次尝试。", MsgBoxStyle.Critical)
                Exit Sub
            End If
        End If

        OneCheck()
    End Sub

    ''' <summary>
    ''' Empties the note box before applying the edits with EditDocEx(True) and the auto-correct
    ''' pass. Afterwards the box is shown again only in manual mode.
    ''' </summary>
    Private Sub btnReplaceAll_Click(sender As Object, e As EventArgs) Handles btnReplaceAll.Click
        rtbNote1.Text = ""
        Call EditDocEx(True)
        Call CommonFunctions.AutoCorrectDocument(Nothing)

        If chkManualInput.Checked = True Then rtbNote1.Visible = True Else rtbNote1.Visible = False
    End Sub

    ''' <summary>
    ''' The index moves with no range check in this handler. The status shows it one-based, so index
    ''' 2 with 7 records reads 第 3/7 条.
    ''' </summary>
    Private Sub btnNext_Click(sender As Object, e As EventArgs) Handles btnNext.Click
        If GlobalVariables.edits.Count > 0 Then
            currentIndex += 1
            ShowCurrentRecord()
            UpdateStatus($"第 {currentIndex + 1}/{GlobalVariables.edits.Count} 条", "DarkGray")
        End If
    End Sub

    Private Sub btnPrev_Click(sender As Object, e As EventArgs) Handles btnPrev.Click
        If GlobalVariables.edits.Count > 0 Then
            currentIndex -= 1
            ShowCurrentRecord()
            UpdateStatus($"第 {currentIndex + 1}/{GlobalVariables.edits.Count} 条", "DarkGray")
        Else
            UpdateStatus("尚未开始", "DarkGray")
        End If
    End Sub

    Private Sub chkNotToReplace_CheckedChanged(sender As Object, e As EventArgs) Handles chkNotToReplace.CheckedChanged
        ' Stores the checkbox state as the current record's decision only when records exist.
        ' Toggling it before any check has run stores nothing.
        If GlobalVariables.edits.Count > 0 Then SaveCurrentRecord("decision", chkNotToReplace.Checked)

    End Sub


    Private Sub btnStart_Click(sender As Object, e As EventArgs) Handles btnStart.Click
        ' Blocks only when unlicensed and leftTryN is below zero, so a count of zero still allows
        ' a run.
        If GlobalVariables.isAuthored = False And GlobalVariables.leftTryN < 0 Then
            MsgBox("试用次数已用完，请获取正式版")
            setForm2()
            Form2.Show()
            Exit Sub
        End If
        AutoCheck()

    End Sub

    ''' <summary>
    ''' Only the caption changes here, switching between the two annotation modes.
    ''' </summary>
    Private Sub chkNote_CheckedChanged(sender As Object, e As EventArgs) Handles chkNote.CheckedChanged
        If chkNote.Checked Then chkNote.Text = "批注所有" Else chkNote.Text = "只注需核"
    End Sub

    ''------------------原生窗体缩放功能  BEGIN----------

    ' 辅助函数：获取指定控件下所有子控件（用于全量扫描控件）
    Private Function GetAllControlsOnFormMethod(parent As Control) As List(Of Control)
        ' Walks depth-first, adding each control before its own children. The list therefore
        ' covers controls in every nested container, not just the form's direct children.
        Dim allControlsList As New List(Of Control)
        For Each childControl As Control In parent.Controls
            allControlsList.Add(childControl)
            If childControl.HasChildren Then
                allControlsList.AddRange(GetAllControlsOnFormMethod(childControl))
            End If
        Next
        Return allControlsList
    End Function

    ' 版本1.7的兼容性函数：循环记录所有原始信息（典型的牵一发动全身实现，但能工作）
    ' 此函数扫描所有控件，为每个控件记录位置、尺寸和字体信息
    Private Sub RecordAllOriginalInfoMethod()
        ' 记录窗体初始尺寸
        originalFormWidthValue = Me.Width
        ' These sizes are the base that every zoom level multiplies, and a nonzero width marks the
        ' snapshot as taken.
        originalFormHeightValue = Me.Height

        ' 清空之前的记录（防止重复添加）
        originalControlsInfoDict.Clear()
        originalFontsInfoDict.Clear()

        ' 遍历所有控件，记录它们的原始信息
        For Each ctrlItem As Control In GetAllControlsOnFormMethod(Me)
            ' 保存原位置和尺寸（相对于父容器）
            If Not originalControlsInfoDict.ContainsKey(ctrlItem) Then
                ' Bounds are stored relative to each control's parent, which matches how Left and
                ' Top are set again when zooming.
                originalControlsInfoDict.Add(ctrlItem, New Rectangle(ctrlItem.Left, ctrlItem.Top, ctrlItem.Width, ctrlItem.Height))
            End If

            ' 保存原字体信息
            If ctrlItem.Font IsNot Nothing AndAlso Not originalFontsInfoDict.ContainsKey(ctrlItem) Then
                originalFontsInfoDict.Add(ctrlItem, ctrlItem.Font)
            End If
        Next
    End Sub

    ' 专业的缩放算法：保持所有控件位置完美正确，支持三种缩放比例
    ' 此函数根据指定的缩放百分比重新排列和调整所有控件
    Private Sub SetZoomLevel(newZoom As Integer)
        ' 检查输入合法性
        If newZoom <> 100 AndAlso newZoom <> 130 AndAlso newZoom <> 150 Then Return

        ' 首次使用初始化
        If originalFormWidthValue = 0 Then
            ' 临时禁用圆角（避免遮盖）
            Dim oldRegion As Region = Me.Region
            ' The snapshot is taken only on the first call, while originalFormWidthValue is still
            ' zero, and later calls reuse it. The size at that first call is therefore treated as
            ' 100%.
            Me.Region = Nothing

            ' 记录所有原始信息（现在没有圆角导致的偏移）
            RecordAllOriginalInfoMethod()

            ' 重新应用圆角
            If oldRegion IsNot Nothing Then
                ' Rounded corners are put back only when the form had a region to begin with.
                ApplyRoundedCorners(Me, 20)
                oldRegion.Dispose()
            End If
        End If

        ' 保存新的缩放比例
        zoomPercentValue = newZoom

        ' 计算缩放系数（缩放后 / 原始）
        Dim scaleRatio As Double = newZoom / 100.0

        ' 【关键】保存当前窗体的形状（圆角），以防被破坏
        Dim savedRegion As Region = Me.Region

        ' 禁用圆角，防止调整位置时出现错误
        Me.Region = Nothing

        ' 暂停布局，在这个阶段调整所有控件，减少重绘
        Me.SuspendLayout()
        ' Each size is the original times the ratio, never the current size times it, so moving
        ' between levels gives no compounding rounding. For example, a form 400 wide becomes 520
        ' at 130% and 600 at 150%.
        Me.Width = CInt(originalFormWidthValue * scaleRatio)
        Me.Height = CInt(originalFormHeightValue * scaleRatio)

        ' 遍历所有记录过的控件，根据保存的原始信息按系数调整
        ' 【重要】只更新Location和Size，不触碰Region，保留圆角
        For Each kvp In originalControlsInfoDict
            Dim controlItem As Control = kvp.Key
            Dim originalBounds As Rectangle = kvp.Value

            ' 跳过已被释放的控件（可能有动态生成或释放的控件）
            If controlItem Is Nothing OrElse controlItem.IsDisposed Then Continue For

            ' 按缩放系数计算新位置和尺寸
            ' 使用try-catch以处理任何Anchor、Dock等引起的冲突
            Try
                ' A control recorded at Left 40 and Width 200 lands at 52 and 260 at 130%.
                controlItem.Left = CInt(originalBounds.Left * scaleRatio)
                controlItem.Top = CInt(originalBounds.Top * scaleRatio)
                controlItem.Width = CInt(originalBounds.Width * scaleRatio)
                controlItem.Height = CInt(originalBounds.Height * scaleRatio)
            Catch
                ' 跳过导致问题的控件（可能有特殊Anchor或Dock设置）
            End Try
        Next

        ' 缩放所有控件的字体
        For Each kvp In originalFontsInfoDict
            Dim ctrlItem As Control = kvp.Key
            Dim originalFont As Font = kvp.Value

            ' 跳过已被释放的控件（可能有动态生成或释放的控件）
            If ctrlItem Is Nothing OrElse ctrlItem.IsDisposed OrElse originalFont Is Nothing Then Continue For

            Try
                ' 按缩放系数调整字号
                Dim newFontSize As Single = CSng(originalFont.Size * scaleRatio)

                ' 防止字体过小（小于6）或过大（超过48）
                If newFontSize < 6 Then newFontSize = 6
                ' A 9 pt font becomes 13.5 at 150%, while a 40 pt font stops at 48 instead of 60.
                If newFontSize > 48 Then newFontSize = 48

                ' 创建新字体（保留原有的样式和字族）
                ctrlItem.Font = New Font(originalFont.FontFamily, newFontSize, originalFont.Style)
            Catch
                ' 跳过导致问题的控件
            End Try
        Next

        ' 缩放网页内容（通过页面脚本设置zoom）
        If PageBrowser IsNot Nothing AndAlso PageBrowser.Document IsNot Nothing AndAlso PageBrowser.Document.Body IsNot Nothing Then
            Try
                ' 根据缩放比例计算页面缩放值
                ' 关键：这样才能主动缩放内置浏览器中的文字内容
                Dim pageZoom As Double = 1.0
                ' Page content grows less than the window: 130% maps to 1.2 and 150% maps to 1.3.
                Select Case zoomPercentValue
                    Case 100
                        pageZoom = 1.0
                    Case 130
                        pageZoom = 1.2
                    Case 150
                        pageZoom = 1.3
                End Select

                ' 通过JavaScript设置body的CSS zoom属性，实现页面内容的主动缩放
                ' 注意：使用CSS zoom属性而不是document.documentElement.style.zoom
                ' 因为某些浏览器不支持documentElement.zoom
                Dim zoomScript As String = "document.body.style.zoom = '" & pageZoom.ToString(System.Globalization.CultureInfo.InvariantCulture) & "';"
                ' InvariantCulture keeps a decimal point in the script, so a locale that writes
                ' 1,2 cannot hand the page an unusable zoom value.
                PageBrowser.Document.InvokeScript("eval", New Object() {zoomScript})
            Catch
                ' 如果脚本执行失败，跳过网页缩放（不影响窗体缩放）
            End Try
        End If

        ' 恢复布局，触发重新排列
        Me.ResumeLayout()

        ' 【关键】刷新窗体以应用更新
        Me.Refresh()

        ' 【关键】恢复圆角形状（只在所有控件缩放后才应用圆角）
        ' 这样才不会因为中间的Location/Size改变而被系统覆盖
        If savedRegion IsNot Nothing Then
            savedRegion.Dispose()
        End If
        ' A fresh rounded region is built for the new size, because the saved one matches the old
        ' dimensions.
        ApplyRoundedCorners(Me, 20)

        ' 保持窗口在屏幕右侧、垂直居中
        Dim screenArea = Screen.PrimaryScreen.WorkingArea
        Dim x As Integer = screenArea.Right - Me.Width
        ' Uses integer division: with a working area from 0 to 1040 and a height of 600, the top
        ' lands at 220. The form's right edge meets the working area's right edge.
        Dim y As Integer = (screenArea.Bottom - Me.Height) \ 2
        Me.Location = New Point(x, y)

        ' 更新UI显示缩放比例
        If lblZoom IsNot Nothing Then lblZoom.Text = zoomPercentValue & "%"

        UpdateStatus("缩放比例: " & zoomPercentValue & "%", "Green")

        ' 处理挂起的消息，刷新界面渲染
        Application.DoEvents()
    End Sub

    ' 三按钮循环缩放：100% -> 130% -> 150% -> 100%
    Private Sub ToggleZoomLevelMethod()
        ' Any value other than 100 or 130, including a stored value outside the three levels, goes
        ' back to 100.
        If zoomPercentValue = 100 Then
            SetZoomLevel(130)
        ElseIf zoomPercentValue = 130 Then
            SetZoomLevel(150)
        Else
            SetZoomLevel(100)
        End If
    End Sub

    Private Sub lblZoom_Click(sender As Object, e As EventArgs) Handles lblZoom.Click
        ToggleZoomLevelMethod()
    End Sub
    ''' <summary>
    ''' The zoom is saved before the COM cleanup, so it is written even if that cleanup throws.
    ''' </summary>
    Private Sub TorviFenEditor_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' 退出时保存当前缩放设置到注册表
        SaveSetting("MyApp", "bin", "WindowZoom", zoomPercentValue.ToString())

        ' 先执行原有的清理逻辑
        ReleaseCOMObjects()
    End Sub


    ''' <summary>
    ''' Returns 1, -1 or 0 by comparing dot-separated numbers, counting missing parts as 0. "v1.10"
    ''' against "1.9" gives 1 because 10 &gt; 9, and "1.2" equals "1.2.0". Every letter v is
    ''' removed, not only a leading one. If any part is not an integer, String.Compare is used,
    ''' which can return other values, so callers should test only the sign.
    ''' </summary>
    Private Function CompareVersion(v1 As String, v2 As String) As Integer
        v1 = v1.Trim().ToLower().Replace("v", "")
        v2 = v2.Trim().ToLower().Replace("v", "")

        Try
            Dim parts1 = v1.Split("."c)
            Dim parts2 = v2.Split("."c)
            Dim maxLength = Math.Max(parts1.Length, parts2.Length) - 1

            For i = 0 To maxLength
                Dim p1 = If(i < parts1.Length, Integer.Parse(parts1(i)), 0)
                Dim p2 = If(i < parts2.Length, Integer.Parse(parts2(i)), 0)

                If p1 > p2 Then Return 1
                If p1 < p2 Then Return -1
            Next
            Return 0
        Catch
            ' 降级为字符串比较
            Return String.Compare(v1, v2)
        End Try
    End Function


    Private Sub lblUpdateNotify_Click(sender As Object, e As EventArgs) Handles lblUpdateNotify.Click
        ' Only an absolute http or https address reaches Process.Start, which opens it with the
        ' default handler. Any other scheme or a malformed string shows an error and leaves the
        ' flashing running.
        If Not String.IsNullOrEmpty(updateDownloadUrl) Then
            Try
                ' 只允许打开http/https下载链接
                Dim downloadUri As Uri = Nothing
                If Not Uri.TryCreate(updateDownloadUrl, UriKind.Absolute, downloadUri) OrElse
                   (downloadUri.Scheme <> Uri.UriSchemeHttp AndAlso downloadUri.Scheme <> Uri.UriSchemeHttps) Then
                    UpdateStatus("下载链接无效", "Red")
                    Exit Sub
                End If
                ' 用默认浏览器打开下载链接
                Process.Start(updateDownloadUrl)
                UpdateStatus("正在打开下载链接...", "Green")
                ' 停止闪烁
                TimerNotifyFlash.Enabled = False
                lblUpdateNotify.BackColor = Color.Transparent
            Catch ex As Exception
                UpdateStatus("打开下载链接失败: " & ex.Message, "Red")
            End Try
        End If

    End Sub

    ''' <summary>
    ''' flashCount is Static, so it survives between ticks: even counts show pink and odd counts
    ''' clear. After eleven ticks (counts 0 to 10) the timer stops and the count resets, so the next
    ''' alert starts pink again.
    ''' </summary>
    Private Sub TimerNotifyFlash_Tick(sender As Object, e As EventArgs) Handles TimerNotifyFlash.Tick
        Static flashCount As Integer = 0
        If flashCount Mod 2 = 0 Then
            lblUpdateNotify.BackColor = Color.LightPink
        Else
            lblUpdateNotify.BackColor = Color.Transparent
        End If
        flashCount += 1
        If flashCount > 10 Then
            TimerNotifyFlash.Enabled = False
            lblUpdateNotify.BackColor = Color.Transparent
            flashCount = 0

        End If

    End Sub


    ''' <summary>
    ''' Joins language, subject and scenario with the list comma 、. With no As clause the result is
    ''' returned as Object.
    ''' </summary>
    Private Function direction()
        Return GlobalVariables.Language & "、" & GlobalVariables.SubjectCategory & "、" & GlobalVariables.ApplicationScenarios
    End Function


#Region "quarera key 管理代码"

    Private Function GetLocalIPAddress() As String
        Try
            Dim hostName As String = Dns.GetHostName()
            Dim ipList As IPAddress() = Dns.GetHostAddresses(hostName)
            For Each ip As IPAddress In ipList
                If ip.AddressFamily = AddressFamily.InterNetwork Then
                    Return ip.ToString()
                End If
            Next
            Return "127.0.0.1"
        Catch
            Return "unknown"
        End Try
    End Function


    Private Function GetDiskSerialNumber() As String
        Try
            ' ⬅️ 测试阶段返回固定值，跳过WMI查询
            Return "TEST-SERIAL-NO"
        Catch
            Return "unknown"
        End Try
    End Function

    ''' <summary>
    ''' Does nothing without a stored e-mail. A valid key is written to the registry and to
    ''' GlobalVariables only when no key is held yet, so this method never replaces an existing key.
    ''' A failed lookup only shows the returned message on the status label.
    ''' </summary>
    Private Sub GetQuareraAPIKeyFromWeb()
        ' 获取用户邮箱和磁盘信息
        Dim userEmail As String = GlobalVariables.Email_User
        Dim thisDisk As String = GlobalVariables.thisDisk
        Dim QuareraAPIkey As String = ""

        If String.IsNullOrEmpty(userEmail) Then
            Return
        End If

        ' 调用QuareraKeyInfo.QueryApiKeyDetails函数
        lblStatus.Text = "正在查询授权..."

        Dim keyDetail As QuareraKeyInfo.KeyDetail = QuareraKeyInfo.QueryApiKeyDetails(userEmail, thisDisk)

        If keyDetail.IsValid Then
            QuareraAPIkey = keyDetail.KeyString

            If GlobalVariables.QuareraAPIkey = "" Then
                SaveSetting("MyApp", "License", "QuareraAPIkey", QuareraAPIkey)
                GlobalVariables.QuareraAPIkey = QuareraAPIkey
            End If
        Else
            ' 查询失败，显示错误信息
            lblStatus.Text = "❌ " & keyDetail.Message
            QuareraAPIkey = "无序列号"
        End If

    End Sub

    ''' <summary>
    ''' Finds each field by plain text search anywhere in the response, so a key inside a nested
    ''' object reads the same as a top-level one, and the first occurrence wins. success is true
    ''' only for a literal true with zero or one space after the colon. Missing fields come back as
    ''' "" or 0.
    ''' </summary>
    Private Shared Function ParseJsonToDict(json As String) As Dictionary(Of String, Object)
        ' 简单的JSON解析器，提取关键值
        Dim result As New Dictionary(Of String, Object)

        Try
            ' 提取success字段
            result("success") = json.Contains("""success"":true") OrElse json.Contains("""success"": true")

            ' 提取code字段
            result("code") = ExtractIntValue(json, "code")

            ' 提取message字段
            result("message") = ExtractStringValue(json, "message")

            ' 提取data对象中的字段
            result("user_id") = ExtractStringValue(json, "user_id")
            result("product_code") = ExtractStringValue(json, "product_code")
            result("product_name") = ExtractStringValue(json, "product_name")
            result("expires_at") = ExtractStringValue(json, "expires_at")
            result("days_left") = ExtractIntValue(json, "days_left")
            result("is_member") = ExtractIntValue(json, "is_member")
            result("usage_count") = ExtractIntValue(json, "usage_count")
        Catch ex As Exception
            result("success") = False
            result("message") = "解析失败: " & ex.Message
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Matches only a string value written straight after the colon with no space, as in
    ''' {"message":"ok"} giving ok. The value stops at the next double quote, and escapes are not
    ''' decoded. Returns "" when the key or the closing quote is absent.
    ''' </summary>
    Private Shared Function ExtractStringValue(json As String, key As String) As String
        Dim startPosition As String = """" & key & """:"""
        Dim startIndex As Integer = json.IndexOf(startPosition)
        If startIndex = -1 Then Return ""
        startIndex += startPosition.Length
        Dim endIndex As Integer = json.IndexOf("""", startIndex)
        If endIndex = -1 Then Return ""
        Return json.Substring(startIndex, endIndex - startIndex)
    End Function

    ''' <summary>
    ''' Skips spaces after the colon, then takes the run of digits and minus signs, so "days_left":
    ''' 30, yields 30. A null, a lone minus sign or a number too large for Integer gives 0, because
    ''' TryParse sets parsedValue to 0 on failure.
    ''' </summary>
    Private Shared Function ExtractIntValue(json As String, key As String) As Integer
        Dim startPosition As String = """" & key & """:"
        Dim startIndex As Integer = json.IndexOf(startPosition)
        If startIndex = -1 Then Return 0
        startIndex += startPosition.Length
        ' 跳过空格
        While startIndex < json.Length AndAlso json(startIndex) = " "c
            startIndex += 1
        End While
        Dim endIndex As Integer = startIndex
        While endIndex < json.Length AndAlso (Char.IsDigit(json(endIndex)) OrElse json(endIndex) = "-"c)
            endIndex += 1
        End While
        If endIndex = startIndex Then Return 0
        Dim numStr As String = json.Substring(startIndex, endIndex - startIndex)
        Dim parsedValue As Integer = 0
        Integer.TryParse(numStr, parsedValue)
        Return parsedValue
    End Function

    '------------旧的从注册表中读取授权码的函数---------------   
    Private Function LoadApiKeyFromRegistry() As String
        Try
            ' GetSetting returns the empty default when the key has never been saved.
            Return GetSetting("MyApp", "License", "QuareraAPIkey", "")
        Catch
            Return ""
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Removes highlights and annotations from the document through the shared routine, then resets
    ''' the status text.
    ''' </summary>
    Private Sub btnClear_Click(sender As Object, e As EventArgs) Handles btnClear.Click

        Dim result = CommonFunctions.ClearAllHighlightsAndComments(True, True)
        UpdateStatus("已清除高亮和批注", "DarkGray")
    End Sub

#Region "主动联网获取校对"

#Region "片段处理结构和案例"
    ''' <summary>
    ''' Keeps a segment's text next to the two feedback strings for it, as public fields.
    ''' </summary>
    Private Class DocumentSegment
        Public Content As String
        Public AIFeedback As String
        Public ReviewFeedback As String

    End Class
    '===============================================
    ' 逐段发送应答

    Private Async Sub SendNextSegment()
        ' Sends one segment per call, awaits 1.5 s, then calls itself, so segments go out in order
        ' with a fixed gap. As an Async Sub it returns to its caller at the first Await.
        ' currentSendIndex is the only progress marker, so it must be zero before a new run. An
        ' empty articleSegments goes straight to the completion message.
        If currentSendIndex < articleSegments.Count Then

            PiecesN = currentSendIndex + 1 '当前发送的片段序号

            Dim segment As String = articleSegments(currentSendIndex)

            ' The time estimate is SegmentsList.Count × 16 seconds, so 5 segments shows about 80.
            ' It counts SegmentsList, not articleSegments.
            UpdateStatus("✅ 已拆成" & SegmentsList.Count & "片段，约等" & SegmentsList.Count * 16 & "秒。", "Green")

            SendToAI(segment) ' 发送当前段落
            ' Moved on before the delay, so the recursive call picks up the next segment.
            currentSendIndex += 1
            Await Task.Delay(1500) ' 等待1.5秒再发下一段（避免反爬虫或卡顿）

            SendNextSegment() ' 递归发送下一段（自动递增 currentSendIndex）
        Else
            UpdateStatus("✅ 所有片段AI审校完成！", "Green")

            MsgBox("全部处理完毕！")


        End If


    End Sub
#End Region

#End Region

End Class
