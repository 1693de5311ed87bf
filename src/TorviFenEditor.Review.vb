Imports System.Drawing

Partial Public Class TorviFenEditor
    Inherits System.Windows.Forms.Form

    Partial Friend NotInheritable Class AiRequest
        ''' <summary>The system prompt of this request; Nothing means the role's systemPrompt.</summary>
        Public Prompt As String
    End Class

    ''' <summary>The API pair in use: where the requests go and the key they carry.</summary>
    Private ReadOnly Property currentApi As (InputAPI As String, OutputAPI As String)
        Get
            Return (apiUrl, apiKey)
        End Get
    End Property

    ''' <summary>
    ''' Adds a comment on the range in the active document under the author given ("" keeps the
    ''' application's user name), its text coloured as ProcessHighlight_Dynamic colours the edit.
    ''' </summary>
    Private Sub InsertCommentWithStyle(app As Object, rng As Object, author As String, text As String, style As String)
        Dim comment As Object = app.ActiveDocument.Comments.Add(rng, text)
        If author <> "" Then comment.Author = author
        Select Case style
            Case "红色" : comment.Range.Font.Color = RGB(200, 0, 0)
            Case "橙色" : comment.Range.Font.Color = RGB(200, 100, 0)
            Case "绿色" : comment.Range.Font.Color = RGB(0, 120, 0)
        End Select
    End Sub

    ''' <summary>Shows the share done, 0 to 1, on lblProgress.</summary>
    Private Sub setProgress(fraction As Double)
        lblProgress.Text = "进度：" & Format(fraction, "0%")
    End Sub

    Private Sub MoveToDocumentStart()
        currentSelection.HomeKey(6) ' wdStory
    End Sub

    ''' <summary>Splits the connected document's text into SegmentsList as the note box's text is split.</summary>
    Private Sub LoadAllSegmentsToArray()
        LoadRtbSegmentsToArray(currentDoc.Content.Text)
    End Sub

    ''' <summary>The first review of one segment; the reply lands in rtb.</summary>
    Private Sub ProcessSegmentsWithAIOptimized(content As String, rtb As RichTextBox, inputApi As String, outputApi As String)
        Dim request As New AiRequest() With {.InputText = content, .Display = rtb, .Editor = Me}
        request.SendRequest()
    End Sub

    ''' <summary>
    ''' The second review (AI二审): each segment's first-review reply goes through the secondary
    ''' review prompt and the answer is kept in its ReviewFeedback; then the task's usage is reported.
    ''' </summary>
    Private Sub ProcessAllSegmentsWithAI(actionLabel As String)
        For Each segment In SegmentsList
            ReviewTextBox.Clear()
            Dim request As New AiRequest() With {.InputText = segment.AIFeedback, .Display = ReviewTextBox, .Editor = Me, .Prompt = SecondaryReviewPrompt_Simple2}
            request.SendRequest()
            segment.ReviewFeedback = ReviewTextBox.Text
        Next
        SendUsageLog(actionLabel, TaskSegmentCalls, CInt(TaskDurationMs / 1000), CInt(TaskTokenUsed))
    End Sub

    ''' <summary>Gathers the reviewed lines into the note box and edits, then shows the first edit.</summary>
    Private Sub SummarizeAllAIEdits()
        rtbNote1.Text = String.Join(vbCrLf, SegmentsList.Select(Function(s) s.ReviewFeedback))
        isProofed = False
        ExtractEdits2()
        currentIndex = 0
        If edits.Count > 0 Then
            ShowCurrentRecord()
            UpdateStatus($"第 {currentIndex + 1}/{edits.Count} 条", "DarkGray")
        End If
    End Sub

    ''' <summary>Takes up the edit whose 【find】 text starts the note box's line at the click (its selection start).</summary>
    Private Sub revise2()
        Dim lineStart As Integer = rtbNote1.Text.LastIndexOf(vbLf, Math.Max(rtbNote1.SelectionStart - 1, 0)) + 1
        Dim findText As String = GetBetween(rtbNote1.Text.Substring(lineStart), "【", "】")
        Dim index As Integer = edits.FindIndex(Function(ed) ed("findText") = findText)
        If index < 0 Then Return
        currentIndex = index
        ShowCurrentRecord()
        UpdateStatus($"第 {currentIndex + 1}/{edits.Count} 条", "DarkGray")
    End Sub

    Private Sub CaptureWindowToClipboard()
        Dim bmp As New Bitmap(Me.Width, Me.Height)
        Me.DrawToBitmap(bmp, New Rectangle(0, 0, Me.Width, Me.Height))
        Clipboard.SetImage(bmp)
        UpdateStatus("窗口截图已复制到剪贴板", "Green")
    End Sub

    Private Sub lblClose_Click(sender As Object, e As EventArgs) Handles lblClose.Click
        Me.Close()
    End Sub
End Class
