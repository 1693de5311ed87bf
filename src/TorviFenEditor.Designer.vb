Partial Public Class TorviFenEditor
    Inherits System.Windows.Forms.Form

    Private WithEvents btnProof As System.Windows.Forms.Button
    Private WithEvents btnReviseFromCursor As System.Windows.Forms.Button
    Private WithEvents btnDeepSeek1 As System.Windows.Forms.Button

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TorviFenEditor))
        Me.rtbSentence1 = New System.Windows.Forms.RichTextBox()
        Me.rtbReplace1 = New System.Windows.Forms.RichTextBox()
        Me.btnReplace = New System.Windows.Forms.Button()
        Me.rtbNote1 = New System.Windows.Forms.RichTextBox()
        Me.rtbAImsgs = New System.Windows.Forms.RichTextBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.CBoxNote = New System.Windows.Forms.CheckBox()
        Me.ckbMinToMax = New System.Windows.Forms.CheckBox()
        Me.btnReviseFromCursor = New System.Windows.Forms.Button()
        Me.btnDeepSeek1 = New System.Windows.Forms.Button()
        Me.btnProof = New System.Windows.Forms.Button()
        Me.btnPasteToDoc = New System.Windows.Forms.Button()
        Me.btnSkip = New System.Windows.Forms.Button()
        Me.WebTime = New System.Windows.Forms.WebBrowser()
        Me.lblClose = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnSaveWebPage = New System.Windows.Forms.Button()
        Me.lblmin = New System.Windows.Forms.Label()
        Me.lblTitleCN = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblTitleEN = New System.Windows.Forms.Label()
        Me.lblSetting = New System.Windows.Forms.Label()
        Me.lblAbout = New System.Windows.Forms.Label()
        Me.lblRoleToggle = New System.Windows.Forms.Label()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.lblFontSize = New System.Windows.Forms.Label()
        Me.SegmentInputBox1 = New System.Windows.Forms.RichTextBox()
        Me.SegmentInputBox2 = New System.Windows.Forms.RichTextBox()
        Me.ReviewTextBox = New System.Windows.Forms.RichTextBox()
        Me.NoteTextBox = New System.Windows.Forms.RichTextBox()
        Me.OutputTextBox = New System.Windows.Forms.RichTextBox()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.btnClear = New System.Windows.Forms.Button()
        Me.lblUpdateNotify = New System.Windows.Forms.Label()
        Me.lblZoom = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.btnReplaceAll = New System.Windows.Forms.Button()
        Me.cboxAuto = New System.Windows.Forms.CheckBox()
        Me.chkNote = New System.Windows.Forms.CheckBox()
        Me.btnNext = New System.Windows.Forms.Button()
        Me.btnPrev = New System.Windows.Forms.Button()
        Me.chkNotToReplace = New System.Windows.Forms.CheckBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.lblProgress = New System.Windows.Forms.Label()
        Me.PageBrowser = New System.Windows.Forms.WebBrowser()
        Me.PicLogo = New System.Windows.Forms.PictureBox()
        Me.btnStart = New System.Windows.Forms.Button()
        Me.chkManualInput = New System.Windows.Forms.CheckBox()
        Me.btnSend = New System.Windows.Forms.Button()
        Me.TimerMonitor = New System.Windows.Forms.Timer(Me.components)
        Me.btnPrevParagraph = New System.Windows.Forms.Button()
        Me.rtbEditTemplate = New System.Windows.Forms.RichTextBox()
        Me.rtbReportTemplate = New System.Windows.Forms.RichTextBox()
        Me.rtbIndexTemplate = New System.Windows.Forms.RichTextBox()
        Me.TimerNotifyFlash = New System.Windows.Forms.Timer(Me.components)
        Me.Panel1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        CType(Me.PicLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'rtbSentence1
        '
        resources.ApplyResources(Me.rtbSentence1, "rtbSentence1")
        Me.rtbSentence1.Name = "rtbSentence1"
        '
        'rtbReplace1
        '
        resources.ApplyResources(Me.rtbReplace1, "rtbReplace1")
        Me.rtbReplace1.Name = "rtbReplace1"
        '
        'btnReplace
        '
        Me.btnReplace.BackColor = System.Drawing.Color.White
        Me.btnReplace.FlatAppearance.BorderColor = System.Drawing.Color.CornflowerBlue
        Me.btnReplace.FlatAppearance.MouseDownBackColor = System.Drawing.Color.LightBlue
        resources.ApplyResources(Me.btnReplace, "btnReplace")
        Me.btnReplace.ForeColor = System.Drawing.Color.Black
        Me.btnReplace.Name = "btnReplace"
        Me.btnReplace.UseVisualStyleBackColor = False
        '
        'rtbNote1
        '
        Me.rtbNote1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        resources.ApplyResources(Me.rtbNote1, "rtbNote1")
        Me.rtbNote1.Name = "rtbNote1"
        '
        'rtbAImsgs
        '
        Me.rtbAImsgs.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.rtbAImsgs, "rtbAImsgs")
        Me.rtbAImsgs.Name = "rtbAImsgs"
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.Transparent
        Me.Panel1.Controls.Add(Me.CBoxNote)
        Me.Panel1.Controls.Add(Me.ckbMinToMax)
        Me.Panel1.Controls.Add(Me.btnReviseFromCursor)
        Me.Panel1.Controls.Add(Me.btnDeepSeek1)
        Me.Panel1.Controls.Add(Me.btnProof)
        Me.Panel1.Controls.Add(Me.btnPasteToDoc)
        Me.Panel1.Controls.Add(Me.btnSkip)
        resources.ApplyResources(Me.Panel1, "Panel1")
        Me.Panel1.Name = "Panel1"
        '
        'CBoxNote
        '
        resources.ApplyResources(Me.CBoxNote, "CBoxNote")
        Me.CBoxNote.Checked = True
        Me.CBoxNote.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CBoxNote.Name = "CBoxNote"
        Me.CBoxNote.UseVisualStyleBackColor = True
        '
        'ckbMinToMax
        '
        resources.ApplyResources(Me.ckbMinToMax, "ckbMinToMax")
        Me.ckbMinToMax.FlatAppearance.BorderSize = 0
        Me.ckbMinToMax.Name = "ckbMinToMax"
        Me.ckbMinToMax.UseVisualStyleBackColor = True
        '
        'btnReviseFromCursor
        '
        Me.btnReviseFromCursor.BackColor = System.Drawing.Color.White
        Me.btnReviseFromCursor.FlatAppearance.BorderColor = System.Drawing.Color.CornflowerBlue
        Me.btnReviseFromCursor.FlatAppearance.MouseDownBackColor = System.Drawing.Color.LightBlue
        resources.ApplyResources(Me.btnReviseFromCursor, "btnReviseFromCursor")
        Me.btnReviseFromCursor.ForeColor = System.Drawing.Color.Black
        Me.btnReviseFromCursor.Name = "btnReviseFromCursor"
        Me.btnReviseFromCursor.UseVisualStyleBackColor = False
        '
        'btnDeepSeek1
        '
        Me.btnDeepSeek1.BackColor = System.Drawing.Color.White
        Me.btnDeepSeek1.FlatAppearance.BorderColor = System.Drawing.Color.CornflowerBlue
        Me.btnDeepSeek1.FlatAppearance.MouseDownBackColor = System.Drawing.Color.LightBlue
        resources.ApplyResources(Me.btnDeepSeek1, "btnDeepSeek1")
        Me.btnDeepSeek1.ForeColor = System.Drawing.Color.Black
        Me.btnDeepSeek1.Name = "btnDeepSeek1"
        Me.btnDeepSeek1.UseVisualStyleBackColor = False
        '
        'btnProof
        '
        Me.btnProof.BackColor = System.Drawing.Color.White
        Me.btnProof.FlatAppearance.BorderColor = System.Drawing.Color.CornflowerBlue
        Me.btnProof.FlatAppearance.MouseDownBackColor = System.Drawing.Color.LightBlue
        resources.ApplyResources(Me.btnProof, "btnProof")
        Me.btnProof.ForeColor = System.Drawing.Color.Black
        Me.btnProof.Name = "btnProof"
        Me.btnProof.UseVisualStyleBackColor = False
        '
        'btnPasteToDoc
        '
        Me.btnPasteToDoc.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.btnPasteToDoc, "btnPasteToDoc")
        Me.btnPasteToDoc.FlatAppearance.BorderColor = System.Drawing.Color.CornflowerBlue
        Me.btnPasteToDoc.FlatAppearance.MouseDownBackColor = System.Drawing.Color.LightBlue
        Me.btnPasteToDoc.ForeColor = System.Drawing.Color.Black
        Me.btnPasteToDoc.Name = "btnPasteToDoc"
        Me.btnPasteToDoc.UseVisualStyleBackColor = False
        '
        'btnSkip
        '
        Me.btnSkip.BackColor = System.Drawing.Color.White
        Me.btnSkip.FlatAppearance.BorderColor = System.Drawing.Color.CornflowerBlue
        Me.btnSkip.FlatAppearance.MouseDownBackColor = System.Drawing.Color.LightBlue
        resources.ApplyResources(Me.btnSkip, "btnSkip")
        Me.btnSkip.ForeColor = System.Drawing.Color.Black
        Me.btnSkip.Name = "btnSkip"
        Me.btnSkip.UseVisualStyleBackColor = False
        '
        'WebTime
        '
        resources.ApplyResources(Me.WebTime, "WebTime")
        Me.WebTime.Name = "WebTime"
        Me.WebTime.ScriptErrorsSuppressed = True
        '
        'lblClose
        '
        resources.ApplyResources(Me.lblClose, "lblClose")
        Me.lblClose.Name = "lblClose"
        '
        'btnSaveWebPage
        '
        Me.btnSaveWebPage.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.btnSaveWebPage, "btnSaveWebPage")
        Me.btnSaveWebPage.FlatAppearance.BorderColor = System.Drawing.Color.CornflowerBlue
        Me.btnSaveWebPage.FlatAppearance.MouseDownBackColor = System.Drawing.Color.LightBlue
        Me.btnSaveWebPage.ForeColor = System.Drawing.Color.Black
        Me.btnSaveWebPage.Image = My.Resources.JT31
        Me.btnSaveWebPage.Name = "btnSaveWebPage"
        Me.ToolTip1.SetToolTip(Me.btnSaveWebPage, resources.GetString("btnSaveWebPage.ToolTip"))
        Me.btnSaveWebPage.UseVisualStyleBackColor = False
        '
        'lblmin
        '
        resources.ApplyResources(Me.lblmin, "lblmin")
        Me.lblmin.Name = "lblmin"
        '
        'lblTitleCN
        '
        resources.ApplyResources(Me.lblTitleCN, "lblTitleCN")
        Me.lblTitleCN.BackColor = System.Drawing.Color.Transparent
        Me.lblTitleCN.ForeColor = System.Drawing.Color.DarkGreen
        Me.lblTitleCN.Name = "lblTitleCN"
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.LightSteelBlue
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlLight
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'lblTitleEN
        '
        resources.ApplyResources(Me.lblTitleEN, "lblTitleEN")
        Me.lblTitleEN.BackColor = System.Drawing.Color.Transparent
        Me.lblTitleEN.ForeColor = System.Drawing.Color.DarkGreen
        Me.lblTitleEN.Name = "lblTitleEN"
        '
        'lblSetting
        '
        resources.ApplyResources(Me.lblSetting, "lblSetting")
        Me.lblSetting.Name = "lblSetting"
        '
        'lblAbout
        '
        resources.ApplyResources(Me.lblAbout, "lblAbout")
        Me.lblAbout.Name = "lblAbout"
        '
        'lblRoleToggle
        '
        resources.ApplyResources(Me.lblRoleToggle, "lblRoleToggle")
        Me.lblRoleToggle.BackColor = System.Drawing.Color.Transparent
        Me.lblRoleToggle.Name = "lblRoleToggle"
        '
        'Timer1
        '
        Me.Timer1.Interval = 2000
        '
        'lblFontSize
        '
        resources.ApplyResources(Me.lblFontSize, "lblFontSize")
        Me.lblFontSize.BackColor = System.Drawing.Color.Transparent
        Me.lblFontSize.Name = "lblFontSize"
        '
        'SegmentInputBox1
        '
        Me.SegmentInputBox1.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.SegmentInputBox1, "rtb1")
        Me.SegmentInputBox1.Name = "rtb1"
        '
        'SegmentInputBox2
        '
        Me.SegmentInputBox2.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.SegmentInputBox2, "rtb2")
        Me.SegmentInputBox2.Name = "rtb2"
        '
        'ReviewTextBox
        '
        Me.ReviewTextBox.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.ReviewTextBox, "rtb3")
        Me.ReviewTextBox.Name = "rtb3"
        '
        'NoteTextBox
        '
        Me.NoteTextBox.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.NoteTextBox, "rtb4")
        Me.NoteTextBox.Name = "rtb4"
        '
        'OutputTextBox
        '
        Me.OutputTextBox.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.OutputTextBox, "rtb5")
        Me.OutputTextBox.Name = "rtb5"
        '
        'Panel2
        '
        Me.Panel2.BackColor = System.Drawing.Color.PowderBlue
        Me.Panel2.Controls.Add(Me.btnClear)
        Me.Panel2.Controls.Add(Me.lblUpdateNotify)
        Me.Panel2.Controls.Add(Me.lblZoom)
        Me.Panel2.Controls.Add(Me.Label4)
        Me.Panel2.Controls.Add(Me.Label3)
        Me.Panel2.Controls.Add(Me.btnReplaceAll)
        Me.Panel2.Controls.Add(Me.cboxAuto)
        Me.Panel2.Controls.Add(Me.chkNote)
        Me.Panel2.Controls.Add(Me.btnNext)
        Me.Panel2.Controls.Add(Me.btnPrev)
        Me.Panel2.Controls.Add(Me.chkNotToReplace)
        Me.Panel2.Controls.Add(Me.Label2)
        Me.Panel2.Controls.Add(Me.rtbNote1)
        Me.Panel2.Controls.Add(Me.lblStatus)
        Me.Panel2.Controls.Add(Me.lblProgress)
        Me.Panel2.Controls.Add(Me.btnSaveWebPage)
        Me.Panel2.Controls.Add(Me.PageBrowser)
        Me.Panel2.Controls.Add(Me.lblClose)
        Me.Panel2.Controls.Add(Me.lblmin)
        Me.Panel2.Controls.Add(Me.lblSetting)
        Me.Panel2.Controls.Add(Me.lblRoleToggle)
        Me.Panel2.Controls.Add(Me.lblTitleEN)
        Me.Panel2.Controls.Add(Me.lblAbout)
        Me.Panel2.Controls.Add(Me.lblTitleCN)
        Me.Panel2.Controls.Add(Me.PicLogo)
        Me.Panel2.Controls.Add(Me.btnStart)
        Me.Panel2.Controls.Add(Me.chkManualInput)
        Me.Panel2.Controls.Add(Me.btnSend)
        Me.Panel2.Cursor = System.Windows.Forms.Cursors.SizeAll
        resources.ApplyResources(Me.Panel2, "Panel2")
        Me.Panel2.Name = "Panel2"
        '
        'btnClear
        '
        Me.btnClear.BackColor = System.Drawing.Color.BlanchedAlmond
        Me.btnClear.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnClear.FlatAppearance.BorderColor = System.Drawing.Color.CornflowerBlue
        Me.btnClear.FlatAppearance.MouseDownBackColor = System.Drawing.Color.LightBlue
        resources.ApplyResources(Me.btnClear, "btnClear")
        Me.btnClear.ForeColor = System.Drawing.Color.Black
        Me.btnClear.Name = "btnClear"
        Me.btnClear.UseVisualStyleBackColor = False
        '
        'lblUpdateNotify
        '
        resources.ApplyResources(Me.lblUpdateNotify, "lblUpdateNotify")
        Me.lblUpdateNotify.BackColor = System.Drawing.Color.Transparent
        Me.lblUpdateNotify.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblUpdateNotify.ForeColor = System.Drawing.Color.Red
        Me.lblUpdateNotify.Name = "lblUpdateNotify"
        '
        'lblZoom
        '
        resources.ApplyResources(Me.lblZoom, "lblZoom")
        Me.lblZoom.BackColor = System.Drawing.Color.Transparent
        Me.lblZoom.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblZoom.Name = "lblZoom"
        '
        'Label4
        '
        resources.ApplyResources(Me.Label4, "Label4")
        Me.Label4.BackColor = System.Drawing.Color.Transparent
        Me.Label4.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Label4.ForeColor = System.Drawing.Color.White
        Me.Label4.Name = "Label4"
        '
        'Label3
        '
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Label3.ForeColor = System.Drawing.Color.White
        Me.Label3.Name = "Label3"
        '
        'btnReplaceAll
        '
        Me.btnReplaceAll.BackColor = System.Drawing.Color.Gold
        Me.btnReplaceAll.Cursor = System.Windows.Forms.Cursors.Hand
        resources.ApplyResources(Me.btnReplaceAll, "btnReplaceAll")
        Me.btnReplaceAll.FlatAppearance.BorderColor = System.Drawing.Color.CornflowerBlue
        Me.btnReplaceAll.FlatAppearance.MouseDownBackColor = System.Drawing.Color.LightBlue
        Me.btnReplaceAll.ForeColor = System.Drawing.Color.Black
        Me.btnReplaceAll.Name = "btnReplaceAll"
        Me.btnReplaceAll.UseVisualStyleBackColor = False
        '
        'cboxAuto
        '
        resources.ApplyResources(Me.cboxAuto, "cboxAuto")
        Me.cboxAuto.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cboxAuto.Name = "cboxAuto"
        Me.cboxAuto.UseVisualStyleBackColor = True
        '
        'chkNote
        '
        resources.ApplyResources(Me.chkNote, "chkNote")
        Me.chkNote.Checked = True
        Me.chkNote.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkNote.Cursor = System.Windows.Forms.Cursors.Hand
        Me.chkNote.Name = "chkNote"
        Me.chkNote.UseVisualStyleBackColor = True
        '
        'btnNext
        '
        Me.btnNext.Cursor = System.Windows.Forms.Cursors.Hand
        resources.ApplyResources(Me.btnNext, "btnNext")
        Me.btnNext.Name = "btnNext"
        Me.btnNext.UseVisualStyleBackColor = True
        '
        'btnPrev
        '
        Me.btnPrev.Cursor = System.Windows.Forms.Cursors.Hand
        resources.ApplyResources(Me.btnPrev, "btnPrev")
        Me.btnPrev.Name = "btnPrev"
        Me.btnPrev.UseVisualStyleBackColor = True
        '
        'chkNotToReplace
        '
        resources.ApplyResources(Me.chkNotToReplace, "chkNotToReplace")
        Me.chkNotToReplace.BackColor = System.Drawing.Color.Transparent
        Me.chkNotToReplace.Cursor = System.Windows.Forms.Cursors.Hand
        Me.chkNotToReplace.Name = "chkNotToReplace"
        Me.chkNotToReplace.UseVisualStyleBackColor = False
        '
        'Label2
        '
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Label2.Name = "Label2"
        '
        'lblStatus
        '
        Me.lblStatus.BackColor = System.Drawing.Color.White
        Me.lblStatus.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        resources.ApplyResources(Me.lblStatus, "lblStatus")
        Me.lblStatus.Name = "lblStatus"
        '
        'lblProgress
        '
        Me.lblProgress.BackColor = System.Drawing.Color.Azure
        resources.ApplyResources(Me.lblProgress, "lblProgress")
        Me.lblProgress.ForeColor = System.Drawing.SystemColors.MenuHighlight
        Me.lblProgress.Name = "lblProgress"
        '
        'PageBrowser
        '
        resources.ApplyResources(Me.PageBrowser, "web1")
        Me.PageBrowser.Name = "web1"
        '
        'PicLogo
        '
        Me.PicLogo.Image = My.Resources.logo
        resources.ApplyResources(Me.PicLogo, "PicLogo")
        Me.PicLogo.Name = "PicLogo"
        Me.PicLogo.TabStop = False
        '
        'btnStart
        '
        Me.btnStart.BackColor = System.Drawing.Color.PaleGreen
        Me.btnStart.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnStart.FlatAppearance.BorderColor = System.Drawing.Color.CornflowerBlue
        Me.btnStart.FlatAppearance.MouseDownBackColor = System.Drawing.Color.LightBlue
        resources.ApplyResources(Me.btnStart, "btnStart")
        Me.btnStart.ForeColor = System.Drawing.Color.Black
        Me.btnStart.Name = "btnStart"
        Me.btnStart.UseVisualStyleBackColor = False
        '
        'chkManualInput
        '
        resources.ApplyResources(Me.chkManualInput, "chkManualInput")
        Me.chkManualInput.Name = "chkManualInput"
        Me.chkManualInput.UseVisualStyleBackColor = True
        '
        'btnSend
        '
        Me.btnSend.BackColor = System.Drawing.Color.DeepSkyBlue
        Me.btnSend.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnSend.FlatAppearance.BorderColor = System.Drawing.Color.CornflowerBlue
        Me.btnSend.FlatAppearance.MouseDownBackColor = System.Drawing.Color.LightBlue
        resources.ApplyResources(Me.btnSend, "btnSend")
        Me.btnSend.ForeColor = System.Drawing.Color.Black
        Me.btnSend.Name = "btnSend"
        Me.btnSend.UseVisualStyleBackColor = False
        '
        'TimerMonitor
        '
        Me.TimerMonitor.Enabled = True
        Me.TimerMonitor.Interval = 3000
        '
        'btnPrevParagraph
        '
        Me.btnPrevParagraph.BackColor = System.Drawing.Color.White
        Me.btnPrevParagraph.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnPrevParagraph.FlatAppearance.BorderColor = System.Drawing.Color.CornflowerBlue
        Me.btnPrevParagraph.FlatAppearance.MouseDownBackColor = System.Drawing.Color.LightBlue
        resources.ApplyResources(Me.btnPrevParagraph, "btnPrevParagraph")
        Me.btnPrevParagraph.ForeColor = System.Drawing.Color.Black
        Me.btnPrevParagraph.Name = "btnPrevParagraph"
        Me.btnPrevParagraph.UseVisualStyleBackColor = False
        '
        'rtbEditTemplate
        '
        resources.ApplyResources(Me.rtbEditTemplate, "rtbEditTemplate")
        Me.rtbEditTemplate.Name = "rtbEditTemplate"
        '
        'rtbReportTemplate
        '
        resources.ApplyResources(Me.rtbReportTemplate, "rtbReportTemplate")
        Me.rtbReportTemplate.Name = "rtbReportTemplate"
        '
        'rtbIndexTemplate
        '
        resources.ApplyResources(Me.rtbIndexTemplate, "rtbIndexTemplate")
        Me.rtbIndexTemplate.Name = "rtbIndexTemplate"
        '
        'TimerNotifyFlash
        '
        Me.TimerNotifyFlash.Interval = 500
        '
        'TorviFenEditor
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.CornflowerBlue
        Me.Controls.Add(Me.rtbIndexTemplate)
        Me.Controls.Add(Me.rtbReportTemplate)
        Me.Controls.Add(Me.rtbEditTemplate)
        Me.Controls.Add(Me.btnPrevParagraph)
        Me.Controls.Add(Me.OutputTextBox)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.NoteTextBox)
        Me.Controls.Add(Me.rtbAImsgs)
        Me.Controls.Add(Me.ReviewTextBox)
        Me.Controls.Add(Me.lblFontSize)
        Me.Controls.Add(Me.SegmentInputBox2)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.SegmentInputBox1)
        Me.Controls.Add(Me.rtbSentence1)
        Me.Controls.Add(Me.btnReplace)
        Me.Controls.Add(Me.rtbReplace1)
        Me.Controls.Add(Me.WebTime)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "TorviFenEditor"
        Me.TransparencyKey = System.Drawing.Color.CornflowerBlue
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        CType(Me.PicLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
