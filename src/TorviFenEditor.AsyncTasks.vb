' Runs the editor's slow operations without freezing the window: the batch AI review, the web page
' screenshot and the update check. StartBatchConcurrentSend walks SegmentsList in groups of three.
' It starts one background task per segment through ProcessSingleSegmentAsync, each writing into
' its own RichTextBox, then copies each box's text into that segment's AIFeedback before the next
' group clears the boxes. SaveWebPageToPng waits on WaitForPageReady, stretches the browser, panel
' and form to the page's full height, captures that screen area as a PNG, and always restores the
' layout. CheckUpdateAsync compares a remote version string with the running one and flags a newer
' release.
Imports System.Collections.Generic
Imports System.Collections.Concurrent
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Net.Http
Imports System.Threading
Imports System.Threading.Tasks

Partial Public Class TorviFenEditor
    Inherits Form

    ''' <summary>
    ''' Moves the synchronous ProcessSegmentsWithAIOptimized onto a thread-pool thread so the
    ''' segments of one batch can run at the same time; the returned task is what the batch loop
    ''' collects for Task.WhenAll. currentApi is read when the task body runs, not when it is
    ''' queued.
    ''' </summary>
    Private Async Function ProcessSingleSegmentAsync(content As String, rtb As RichTextBox) As Task
        Await Task.Run(
        Sub()
            ' 内部调用 ProcessSegmentsWithAIOptimized
            ProcessSegmentsWithAIOptimized(content, rtb, currentApi.InputAPI, currentApi.OutputAPI)
        End Sub)
    End Function

    ''' <summary>
    ''' As an Async Sub it cannot be awaited by callers, so every failure is caught here. Progress
    ''' fields are reset before the first batch, and Start stays disabled until Finally.
    ''' </summary>
    Private Async Sub StartBatchConcurrentSend(Optional actionLabel As String = "")
        If SegmentsList.Count = 0 Then
            UpdateStatus("⚠️ 没有可发送的片段", "Red")
            Exit Sub
        End If
        ResetSegmentUsage()
        PiecesTotal = SegmentsList.Count
        currentBatch = 0
        lastCompletedCount = 0
        groupCompleted = False
        btnStart.Enabled = False
        Dim segmentsPerMinute As Integer = 3
        Dim total As Integer = SegmentsList.Count
        ' Example: 7 segments give 7 / 3 = 2.33, rounded up to 3 batches.
        Dim totalBatches As Integer = Math.Ceiling(total / CDbl(segmentsPerMinute))
        ' 记录开始时间
        Dim startTime As DateTime = Date.Now
        Try
            Dim lastStartIndex As Integer = SegmentsList.Count - 1    ' 最后一行的索引  
            Dim batchSize As Integer = segmentsPerMinute   ' 每次处理的行数，可根据需求调整  
            ' With 7 segments startIndex takes 0, 3 and 6, so the last batch holds only index 6.
            For startIndex As Integer = 0 To lastStartIndex Step batchSize
                currentBatch += 1
                ' All boxes are emptied before each batch so text from the previous batch cannot
                ' be read back as feedback for the new segments.
                SegmentInputBox1.Clear()
                SegmentInputBox2.Clear()
                ReviewTextBox.Clear()
                NoteTextBox.Clear()
                OutputTextBox.Clear()
                ' Two-second pause before every batch, the first included, to space out the
                ' requests.
                Await Task.Delay(2000)
                ' 收集本批次的行索引  
                Dim batchIndices As New List(Of Integer)()
                For k As Integer = 0 To segmentsPerMinute - 1
                    ' The bound check trims the final batch when the total is not a multiple of
                    ' three.
                    If startIndex + k < total Then batchIndices.Add(startIndex + k)
                Next
                Dim sendTasks As New List(Of Task)()
                For Each globalIdx In batchIndices
                    Dim localIdx As Integer = globalIdx
                    Dim targetRtb As RichTextBox = Nothing
                    ' The box is picked by global index Mod 3, for example index 4 gives 1 and
                    ' goes to SegmentInputBox2. Consecutive indices have different remainders, so
                    ' no two segments in one batch share a box.
                    Select Case localIdx Mod segmentsPerMinute
                        Case 0 : targetRtb = SegmentInputBox1
                        Case 1 : targetRtb = SegmentInputBox2
                        Case 2 : targetRtb = ReviewTextBox
                        Case 3 : targetRtb = NoteTextBox
                        Case 4 : targetRtb = OutputTextBox
                    End Select
                    ' 把任务加入列表，而不是Await  
                    sendTasks.Add(ProcessSingleSegmentAsync(SegmentsList(localIdx).Content, targetRtb))
                Next
                ' 等待本批次所有任务完成  
                Await Task.WhenAll(sendTasks)
                ' Runs only after WhenAll and uses the same Mod mapping, so each segment receives
                ' the text of the box its own task wrote to. A blank box is stored as "无返回".
                For Each globalIdx In batchIndices
                    Select Case globalIdx Mod segmentsPerMinute
                        Case 0 : SegmentsList(globalIdx).AIFeedback = If(String.IsNullOrWhiteSpace(SegmentInputBox1.Text), "无返回", SegmentInputBox1.Text)
                        Case 1 : SegmentsList(globalIdx).AIFeedback = If(String.IsNullOrWhiteSpace(SegmentInputBox2.Text), "无返回", SegmentInputBox2.Text)
                        Case 2 : SegmentsList(globalIdx).AIFeedback = If(String.IsNullOrWhiteSpace(ReviewTextBox.Text), "无返回", ReviewTextBox.Text)
                        Case 3 : SegmentsList(globalIdx).AIFeedback = If(String.IsNullOrWhiteSpace(NoteTextBox.Text), "无返回", NoteTextBox.Text)
                        Case 4 : SegmentsList(globalIdx).AIFeedback = If(String.IsNullOrWhiteSpace(OutputTextBox.Text), "无返回", OutputTextBox.Text)
                    End Select
                Next
            Next
            ' 记录结束时间
            Dim elapsed As Integer = CInt((Date.Now - startTime).TotalSeconds)
            ' The second review pass starts only after every first-pass feedback is stored, and it
            ' runs on the UI thread.
            UpdateStatus("AI一审结束，AI二审开始...", "DarkGray")
            Debug.Print("AI一审结束，AI二审开始...")
            ProcessAllSegmentsWithAI(actionLabel)
            Debug.Print("AI二审已结束")
            SummarizeAllAIEdits()
            ' With the auto box checked the edits are applied at once and Replace All stays
            ' disabled; otherwise the user applies them.
            If Me.cboxAuto.Checked Then
                btnReplaceAll.Enabled = False
                EditDocEx(True)
            Else
                btnReplaceAll.Enabled = True
            End If
        Catch ex As Exception
            ' Any exception ends the remaining batches; Finally still re-enables Start.
            UpdateStatus("处理异常：" & ex.Message, "Red")
        Finally
            btnStart.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' The image is taken with CopyFromScreen, which reads pixels actually on screen, so the
    ''' browser must be enlarged to the full page height before capture.
    ''' </summary>
    Private Async Sub SaveWebPageToPng(FileNm As String)
        ' 保存当前滚动偏移

        ' 保存 Panel/Form 的位置高度偏移
        Dim originalHeight As Integer = PageBrowser.Height
        Dim originalFormHeight As Integer = Me.Height
        Dim originalTop As Integer = Me.Top
        Dim originalPanel2Height As Integer = Panel2.Height
        ' Starts at 0 so the restore in Finally has a value even when no document is loaded.
        Dim originalScrollTop As Integer = 0
        Dim heightDiff As Integer = 0
        Try
            btnSaveWebPage.Visible = False
            '=======保存Web页为图片=============
            Dim editDict = GlobalVariables.edits(currentIndex)
            ' Only FileNm and the edit reason go into the file name, followed by a timestamp.
            Dim findText As String = GetDictValue(editDict, "findText")
            Dim replacedText As String = GetDictValue(editDict, "replacedText")
            Dim editReason As String = GetDictValue(editDict, "editReason")
            Dim decision As String = GetDictValue(editDict, "decision")
            Dim suggest As String = GetDictValue(editDict, "suggest")
            ' 净化编组名和编辑原因
            Dim safeGroupName As String = SanitizeFileName(FileNm, "")
            Dim safeEditReason As String = SanitizeFileName(editReason, "")

            ' 当前时间（到秒）
            Dim timeStamp As String = Date.Now.ToString("yyyyMMdd_HHmmss")

            ' 拼接文件名
            Dim rawFileName As String = $"{safeGroupName}{safeEditReason}_{timeStamp}"

            ' 可选：长度限制
            If rawFileName.Length > 200 Then
                ' The cap covers the whole name, timestamp included.
                rawFileName = rawFileName.Substring(0, 200)
            End If

            Await WaitForPageReady()
            ' 设置 PageBrowser 高度为完整内容高度
            Dim fullHeight As Integer = GetWebPageFullHeight()
            ' The browser is never shrunk below its current height.
            If fullHeight < originalHeight Then fullHeight = originalHeight

            If PageBrowser.Document IsNot Nothing AndAlso PageBrowser.Document.Body IsNot Nothing Then
                originalScrollTop = PageBrowser.Document.Body.ScrollTop
            End If
            PageBrowser.Height = fullHeight
            ' The form is later moved up by this difference. Example: a 1500-pixel page in a
            ' 600-pixel browser gives 900, so the top edge rises 900 pixels while the bottom stays
            ' where it was.
            heightDiff = fullHeight - originalHeight      ' 计算高度差

            ' 同时升高 Panel2 和 Form 的高度
            Panel2.Height = PageBrowser.Height + 10               ' 可视具体添加量
            Me.Height = PageBrowser.Height + 15                   ' 窗体也适度调整

            ' 上调 Top：往上移，使底部锚定不动、顶部往上伸展
            Me.Top = originalTop - heightDiff

            ' 等待布局刷新
            Await Task.Delay(200)
            ' Lets the pending resize and paint messages run so the screen shows the enlarged page
            ' before capture.
            Application.DoEvents()

            ' 截图区域前，先滚动页面到顶部！
            If PageBrowser.Document IsNot Nothing AndAlso PageBrowser.Document.Body IsNot Nothing Then
                ' Scrolls to the top so the capture starts at the beginning of the page.
                PageBrowser.Document.Body.ScrollTop = 0
            End If

            ' 等待滚动生效
            Await Task.Delay(100)


            ' 创建图像
            Using bmp As New Bitmap(PageBrowser.Width, PageBrowser.Height)
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighQuality
                    g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
                    Dim pt As Point = PageBrowser.PointToScreen(Point.Empty)
                    ' Copies the screen pixels at the browser's on-screen position, so any window
                    ' lying over it would appear in the image.
                    g.CopyFromScreen(pt.X, pt.Y, 0, 0, PageBrowser.Size)
                End Using

                Using sfd As New SaveFileDialog()
                    sfd.Filter = "PNG图片|*.png"
                    sfd.DefaultExt = "png"
                    sfd.FileName = rawFileName
                    sfd.RestoreDirectory = True

                    ' The dialog opens only after the capture, so it is not in the image.
                    If sfd.ShowDialog() = DialogResult.OK Then
                        bmp.Save(sfd.FileName, ImageFormat.Png)
                        UpdateStatus("保存成功", "Green")
                    Else
                        UpdateStatus("已取消保存", "DarkGray")
                    End If
                End Using
            End Using

        Catch ex As Exception
            UpdateStatus($"保存失败: {ex.Message}", "Red")
            MessageBox.Show($"保存失败:{vbCrLf}{ex.Message}", "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally

            ' 无论成功或出错，都恢复原来的控件尺寸与窗体布局
            PageBrowser.Height = originalHeight
            ' Runs on success, cancel or error, putting the sizes and position back from the
            ' values saved before the Try.
            Me.Height = originalFormHeight
            Panel2.Height = originalPanel2Height
            Me.Top = originalTop
            ' 恢复原来滚动高度
            If PageBrowser.Document IsNot Nothing AndAlso PageBrowser.Document.Body IsNot Nothing Then
                PageBrowser.Document.Body.ScrollTop = originalScrollTop
            End If
            Application.DoEvents()

            btnSaveWebPage.Visible = True
        End Try
    End Sub

    Private Async Function WaitForPageReady() As Task
        ' Polls every 100 ms and pumps messages until the browser reports Complete; there is no
        ' time limit.
        Do Until PageBrowser.ReadyState = WebBrowserReadyState.Complete
            Await Task.Delay(100)
            Application.DoEvents()
        Loop

        ' 额外缓冲时间，确保动态内容加载完
        Await Task.Delay(300)
    End Function

    Private Async Sub CheckUpdateAsync()
        Dim verStr As String
        Try
            Dim latestVersionUrl As String = "https://downloads.example/AI/CAE/"
            Dim latestFileName As String = "version.txt"
            Using http As New System.Net.Http.HttpClient()
                http.Timeout = TimeSpan.FromSeconds(10)
                ' The request is abandoned after 10 seconds. The response is trimmed so trailing
                ' line breaks do not affect the comparison.
                verStr = Await http.GetStringAsync(latestVersionUrl & latestFileName)
                verStr = verStr.Trim()
                ' A positive result is treated as the remote version being newer. The download
                ' name then depends on isAuthored.
                If CompareVersion(verStr, GlobalVariables.softVersion) > 0 Then
                    updateVersion = verStr
                    If GlobalVariables.isAuthored Then
                        updateDownloadUrl = latestVersionUrl & "TorviFen-EditorV" & verStr & ".zip"
                    Else
                        updateDownloadUrl = latestVersionUrl & "TorviFen-Editor-Trial.zip"
                    End If
                    ' Marshals the label changes to the UI thread and starts the timer that
                    ' flashes the notice.
                    Me.Invoke(Sub()
                                  lblUpdateNotify.Text = "下载新版"
                                  lblUpdateNotify.Visible = True
                                  lblUpdateNotify.ForeColor = Color.Red
                                  lblUpdateNotify.Font = New Font(lblUpdateNotify.Font, FontStyle.Bold)
                                  TimerNotifyFlash.Enabled = True
                              End Sub)
                Else
                    ' When no newer version is found the notice is hidden.
                    Me.Invoke(Sub()
                                  lblUpdateNotify.Visible = False
                              End Sub)
                End If
            End Using
        Catch ex As HttpRequestException
            ' 网络错误处理（如果需要）
            Debug.WriteLine("更新检测失败: " & ex.Message)
        Catch ex As Exception
            ' 可通过 Debug.Print 输出异常，避免打扰用户
            Debug.WriteLine("更新检测异常: " & ex.Message)
        End Try
    End Sub


End Class
