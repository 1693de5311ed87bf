' Turns the form into a small always-on-top panel docked at the right edge of the screen, and
' gives it four switchable editing roles, each with its own colour theme and system prompt, plus a
' persisted font size. Switching roles rebuilds the shared systemPrompt and appends a fresh
' system/user pair to messagesHistory through InitializeSettings. The `edits` collection of
' suggestions and user decisions is summarised into two text logs: an hourly or daily review
' report and a per-softID record of rejected edits. The RTF of one sentence and its AI reply can
' also be saved to EditedContent.docx through a COM office application and the clipboard.
Imports System.IO
Imports System.Net.Http
Imports System.Web.Script.Serialization
Imports Microsoft.Office.Interop
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Drawing
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Partial Public Class TorviFenEditor
    Inherits System.Windows.Forms.Form

    Private WithEvents btnReplace As Button
    Private WithEvents menuStrip As MenuStrip
    Private WithEvents fileMenuItem As ToolStripMenuItem
    Private WithEvents openWpsMenuItem As ToolStripMenuItem
    Private WithEvents settingsMenuItem As ToolStripMenuItem
    Private WithEvents apiSettingsMenuItem As ToolStripMenuItem
    Private WithEvents promptSettingsMenuItem As ToolStripMenuItem
    Private WithEvents loginSettingsMenuItem As ToolStripMenuItem
    Private WithEvents myMenuItem As ToolStripMenuItem
    Private WithEvents helpMenuItem As ToolStripMenuItem
    Private WithEvents aboutMenuItem As ToolStripMenuItem
    Private WithEvents feedbackMenuItem As ToolStripMenuItem

    ''' <summary>
    ''' Only the form, Label1 and the two panels get background colours, and only the four text
    ''' boxes and two title labels get foreground colours; all other controls keep their current
    ''' colours.
    ''' </summary>
    Private Sub ApplyTheme(ByVal theme As ThemeColor)
        Me.BackColor = theme.FormBack
        Label1.BackColor = theme.PanelBack
        Panel1.BackColor = theme.PanelBack
        Panel2.BackColor = theme.FormBack
        rtbReplace1.ForeColor = theme.ForeColor
        rtbNote1.ForeColor = theme.ForeColor
        rtbAImsgs.ForeColor = theme.ForeColor
        rtbSentence1.ForeColor = theme.ForeColor
        lblTitleEN.ForeColor = theme.ForeColor
        lblTitleCN.ForeColor = theme.ForeColor
    End Sub

    ''' <summary>
    ''' Cycles Chinese → English → SSCI → Proof → Chinese. It persists the new role and calls
    ''' changeRole before reading Samples. It then rebuilds systemPrompt and appends it to the
    ''' history, so the order of these steps matters.
    ''' </summary>
    Private Sub ToggleRole()
        ' 切换CurrentRole的值
        Select Case CurrentRole
            Case Role.Chinese
                CurrentRole = Role.English
                lblRoleToggle.Text = "英"
            Case Role.English
                CurrentRole = Role.SSCI
                lblRoleToggle.Text = "社"
            Case Role.SSCI
                CurrentRole = Role.Proof
                lblRoleToggle.Text = "校"
            Case Role.Proof
                CurrentRole = Role.Chinese
                lblRoleToggle.Text = "中"
        End Select
        ' SaveSetting stores the role name in the registry under MyApp/bin, so it survives a
        ' restart.
        SaveSetting("MyApp", "bin", "CurrentRole", CurrentRole.ToString())
        changeRole(CurrentRole.ToString())
        Samples = My.Settings("Samples")
        ' With no stored samples the prompt is the role prompt alone. The \n sequences are literal
        ' backslash-n characters in a VB string and are passed on as written.
        If Samples <> "" Then
            Samples = "\n\n##参考样例：\n" & Samples
        End If
        systemPrompt = GetSystemPromptByRole() & Samples
        ' InitializeSettings appends a new system/user pair without clearing messagesHistory, so
        ' each toggle adds two entries.
        InitializeSettings()
        UpdateStatus("当前角色已切换为：" & lblRoleToggle.Text, "DarkGray")
    End Sub

    ''' <summary>
    ''' For unknown roles this returns the current systemPrompt unchanged.
    ''' </summary>
    Private Function GetSystemPromptByRole() As String
        ' Applying the theme here is a side effect, so every caller (the constructor and
        ' ToggleRole) also recolours the form.
        Select Case CurrentRole
            Case Role.Chinese
                ApplyTheme(CNTheme)
                Return systemPromptCN
            Case Role.English
                ApplyTheme(ENTheme)
                Return systemPromptSCI
            Case Role.SSCI
                ApplyTheme(SSCITheme)
                Return systemPromptSSCI
            Case Role.Proof
                ApplyTheme(ProofTheme)
                Return systemPromptProof
            Case Else
                Return systemPrompt
        End Select
    End Function

    ''' <summary>
    ''' Only the trimmed first and last characters are checked, so "{ not json }" passes and a
    ''' top-level array fails.
    ''' </summary>
    Private Function IsValidJson(ByVal input As String) As Boolean
        ' 检查输入字符串是否以 "{" 开始并以 "}" 结束
        input = input.Trim()
        Return input.StartsWith("{") AndAlso input.EndsWith("}")
    End Function

    ''' <summary>
    ''' Strips a wrapper such as callback(...) and then keeps the span from the first "{" to the
    ''' last "}". For example, "cb({\"a\":1})" becomes "{\"a\":1}", and "x {a} y" gives "{a}".
    ''' </summary>
    Private Function TryFixJson(ByVal input As String) As String
        ' 尝试修复 JSON 格式
        If input.Contains("(") AndAlso input.LastIndexOf(")") > input.IndexOf("(") Then
            ' This takes the text after the first "(", then cuts it at the last ")" of that
            ' remainder.
            input = input.Substring(input.IndexOf("(") + 1)
            input = input.Substring(0, input.LastIndexOf(")"))
        End If
        ' A missing "{" gives start 0, and a missing "}" gives end 0. In that second case endIndex
        ' is not greater than startIndex, so "abc" returns an empty string.
        Dim startIndex As Integer = Math.Max(input.IndexOf("{"), 0)
        Dim endIndex As Integer = Math.Min(input.LastIndexOf("}") + 1, input.Length)
        Return If(endIndex > startIndex, input.Substring(startIndex, endIndex - startIndex), "")
    End Function

    ''' <summary>
    ''' Builds a closed path from four arcs, each drawn in a radius-by-radius box at one corner of
    ''' the form, and uses it as the window region. A form smaller than twice the radius in either
    ''' direction keeps its region unchanged.
    ''' </summary>
    Private Sub ApplyRoundedCorners(ByVal form As Form, ByVal radius As Integer)
        ' 确保窗体的宽度和高度足以容纳圆角
        If form.Width < radius * 2 OrElse form.Height < radius * 2 Then Return

        Try
            Using path As New System.Drawing.Drawing2D.GraphicsPath()
                ' 添加带圆角的矩形
                path.AddArc(0, 0, radius, radius, 180, 90) ' 左上角
                path.AddArc(form.Width - radius - 1, 0, radius, radius, 270, 90) ' 右上角
                path.AddArc(form.Width - radius - 1, form.Height - radius - 1, radius, radius, 0, 90) ' 右下角
                path.AddArc(0, form.Height - radius - 1, radius, radius, 90, 90) ' 左下角
                path.CloseFigure()

                ' 应用圆角路径到表单
                form.Region = New Region(path)
            End Using
        Catch ex As Exception
            ' If building the path fails, the region is cleared and the window stays rectangular.
            form.Region = Nothing
            Return
        End Try


    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' HWND_TOPMOST with SWP_NOSIZE, SWP_NOMOVE and SWP_NOACTIVATE keeps the
        ' window above others without moving, resizing or focusing it. Reading Me.Handle creates
        ' the window handle first.
        Dim result As Boolean = SetWindowPos(Me.Handle, New IntPtr(HWND_TOPMOST), 0, 0, 0, 0, SWP_NOSIZE Or SWP_NOMOVE Or SWP_NOACTIVATE)
        If Not result Then
            MessageBox.Show("无法设置窗口为置顶。")
        End If
        ' These fixed colours are overwritten by ApplyTheme when GetSystemPromptByRole runs at the
        ' end of the constructor for a known role.
        Me.BackColor = Color.CornflowerBlue
        Me.Label1.BackColor = Color.LightSteelBlue
        Me.Panel1.BackColor = Color.LightSteelBlue
        ' 禁用系统自带的拖动功能
        Me.FormBorderStyle = FormBorderStyle.None ' 设置窗体无边框  

        Me.Opacity = 1.0 ' 1 不透明

        '-----------字体大小---------------------
        FontSize = 12 + CInt(Me.Width / 300)
        If FontSize < 10 Then FontSize = 10
        If FontSize > 15 Then FontSize = 15
        rtbNote1.Font = New Font("Arial", FontSize)
        ' The stored size replaces the width-based size, which stays until a size is stored.
        FontSize = GetSetting("MyApp", "bin", "FS", FontSize)
        ' SetFontSize writes the value back under the same key, so on a first run the width-based
        ' size gets stored.
        SetFontSize(FontSize)

        lblTitleEN.Text = softNameEN & softVersion
        lblTitleCN.Text = softNote

        Dim workingArea As Rectangle = Screen.PrimaryScreen.WorkingArea
        Dim LocationX As Integer = workingArea.Right - Me.Width
        ' Integer division centres the form vertically, then raises it 50 pixels. For example, a
        ' working-area bottom of 1040 and a height of 255 give 785 \ 2 − 50 = 342.
        Dim LocationY As Integer = (workingArea.Bottom - Me.Height) \ 2 - 50
        Me.Location = New Point(LocationX, LocationY)
        ' This is called last so that the role's theme is applied after the default colours above.
        systemPrompt = GetSystemPromptByRole()

    End Sub

    Private Sub lblFontSize_Click(sender As Object, e As EventArgs) Handles lblFontSize.Click
        Dim NewFontSize As Integer = 0

        ' The label holds the current size set by SetFontSize. Clicks step 10, 12, … 24 and then
        ' wrap back to 10.
        NewFontSize = Int(lblFontSize.Text)

        If NewFontSize < 24 Then
            NewFontSize = NewFontSize + 2
        Else
            NewFontSize = 10
        End If
        SetFontSize(NewFontSize)

    End Sub
    ''' <summary>
    ''' Updates the shared FontSize, the label and the stored setting together. rtbNote1 only gets a
    ''' new font above 10, so at size 10 it keeps its previous font.
    ''' </summary>
    Private Sub SetFontSize(ByVal FS As Integer)
        FontSize = FS
        lblFontSize.Text = FS
        SaveSetting("MyApp", "bin", "FS", FontSize)

        '-----备注不使用仿宋----
        If FontSize > 10 Then
            rtbNote1.Font = New Font("黑体", FontSize)

        End If
    End Sub

    ''' <summary>
    ''' Sets the expanded size to 643×255 and anchors it to the full screen bounds, not the working
    ''' area. On a 1920-pixel-wide screen Left becomes 1920 − 643 − 50 = 1227.
    ''' </summary>
    Private Sub MaxForm()

        Dim PrimaryScreenWidth As Integer = Screen.PrimaryScreen.Bounds.Width    '获取分辨率宽度（当前显示器的宽度）  
        Dim PrimaryScreenHeight As Integer = Screen.PrimaryScreen.Bounds.Height '获取分辨率高度（当前显示器的高度）  
        Me.Panel2.Visible = True
        Me.Width = 643
        Me.Height = 255
        Me.Left = PrimaryScreenWidth - Me.Width - 50
        Me.Top = PrimaryScreenHeight - Me.Height - 100

    End Sub
    ''' <summary>
    ''' Keeps the current size, hides Panel2, and sits 60 pixels above the screen bottom instead of
    ''' 100.
    ''' </summary>
    Private Sub MinForm()

        Dim PrimaryScreenWidth As Integer = Screen.PrimaryScreen.Bounds.Width    '获取分辨率宽度（当前显示器的宽度）  
        Dim PrimaryScreenHeight As Integer = Screen.PrimaryScreen.Bounds.Height '获取分辨率高度（当前显示器的高度）  

        Me.Panel2.Visible = False
        Me.Left = PrimaryScreenWidth - Me.Width - 50
        Me.Top = PrimaryScreenHeight - Me.Height - 60

    End Sub
    Private Sub ToolTip1_Draw(sender As Object, e As System.Windows.Forms.DrawToolTipEventArgs)
        ' Draws white-background tooltips with red, vertically centred text. The ToolTip raises
        ' Draw only when its OwnerDraw is enabled.
        e.Graphics.FillRectangle(Brushes.White, e.Bounds)
        TextRenderer.DrawText(e.Graphics, e.ToolTipText, e.Font, e.Bounds, Color.Red, TextFormatFlags.VerticalCenter)
    End Sub

    Private Sub InitializeLogFile()
        ' The "yyyy-M-d-H" stamp in the name gives a separate report file for each hour.
        appName = "【林智编】审改报告[" & DateTime.Now().ToString("yyyy-M-d-H") & "]"  '某时修改日志
        logFilePath = System.IO.Path.Combine(Application.StartupPath, appName & ".txt")
        Dim NoteStr As String = Now & vbCrLf & "AI工具：" & softNameEN & softVersion & "(" & AIversion & ")" & vbCrLf
        LogEntry("", "", NoteStr)
    End Sub
    Private Sub Initialize_declined_LogFile()
        ' Copies the report, edit and index templates from the hidden rich text boxes into shared
        ' fields before logging starts.
        htmlTemplate = rtbReportTemplate.Text
        EditTemplate = rtbEditTemplate.Text
        IndexTemplate = rtbIndexTemplate.Text

        ' The name depends only on softID, so this record accumulates across runs and days.
        ' Passing "" creates the file or adds a blank line.
        appName = "【林智编】不改记录[" & softID & "]"  '某时修改日志
        declinedLogFilePath = System.IO.Path.Combine(Application.StartupPath, appName & ".txt")
        declined_LogEntry("")
    End Sub

    ''' <summary>
    ''' Summarises `edits` into two appended batches: rejected suggestions go to the softID record,
    ''' and accepted ones go to a dated report. Both batches carry the same timestamp and rejection
    ''' rate. Every edit must contain the keys findText, replacedText, editReason, decision and
    ''' suggest.
    ''' </summary>
    Private Sub WriteLog()
        Dim AI_Edit_declined As String = ""
        Dim AI_Edit As String = ""
        Dim AI_Edit_Can As Integer = 0
        Dim AI_Edit_No As Integer = 0
        Dim AI_Edit_Decline As Double
        Dim AI_Edit_Decline_Status As String
        ' 遍历每个编辑建议，并根据用户的操作更新文档
        For Each edit As Dictionary(Of String, String) In edits
            Dim originalText As String = edit("findText").Trim
            Dim suggestedText As String = edit("replacedText").Trim
            Dim editReason As String = edit("editReason")
            Dim userDecision As String = edit("decision")
            Dim userSuggest As String = edit("suggest")
            Dim isUnchanged As Boolean = (originalText = ClearSymbol(suggestedText))
            ' A rejection is counted only when the cleaned suggestion actually differs from the
            ' original, so rejected no-op suggestions are left out of the list.
            If userDecision = "不改" And isUnchanged = False Then
                AI_Edit_No += 1
                AI_Edit_declined = AI_Edit_declined & AI_Edit_No & ". " & "【" & originalText & "】不用改为【" & ClearSymbol(suggestedText) & "】" & vbCrLf
            End If
            If userDecision = "改" Or userDecision = "可改" Then
                AI_Edit_Can += 1
                AI_Edit = AI_Edit & AI_Edit_Can & ". " & "【" & originalText & "】→【" & ClearSymbol(suggestedText) & "】。理由：" & editReason & "。" & "决定：" & userDecision & "。"
                If userSuggest = "需核" Then
                    AI_Edit += "建议：需人工审核。"
                End If
                AI_Edit += vbCrLf
            End If
        Next
        ' The denominator is every edit, including unchanged or undecided ones. For example, 3
        ' rejections out of 8 edits gives 37.5.
        AI_Edit_Decline = Math.Round((AI_Edit_No / edits.Count) * 100, 1)
        AI_Edit_Decline_Status = "不改率：" & AI_Edit_No & "/" & edits.Count & " = " & AI_Edit_Decline & "%"

        appName = "【林智编】不改记录[" & softID & "]"  '某时修改日志
        declinedLogFilePath = System.IO.Path.Combine(Application.StartupPath, appName & ".txt")

        AI_Edit_declined = "批号[" & DateTime.Now().ToString("yyyy-MM-dd HH:mm:ss") & "]" & "  " & AI_Edit_Decline_Status & vbCrLf & AI_Edit_declined & vbCrLf

        ' 将日志记录到文件
        If File.Exists(declinedLogFilePath) Then
            File.AppendAllText(declinedLogFilePath, Environment.NewLine)
        Else
            File.Create(declinedLogFilePath).Close()
        End If

        File.AppendAllText(declinedLogFilePath, AI_Edit_declined)

        ' This reassigns logFilePath to a daily file named "yyyy-MM-dd", so later LogEntry calls
        ' write there instead of to the hourly file.
        appName = "【林智编】审改报告[" & DateTime.Now().ToString("yyyy-MM-dd") & "]"  '某时修改日志
        logFilePath = System.IO.Path.Combine(Application.StartupPath, appName & ".txt")

        AI_Edit = "批号[" & DateTime.Now().ToString("yyyy-MM-dd HH:mm:ss") & "]" & "  " & AI_Edit_Decline_Status & vbCrLf & AI_Edit & vbCrLf
        ' 将日志记录到文件
        If File.Exists(logFilePath) Then
            File.AppendAllText(logFilePath, Environment.NewLine)
        Else
            File.Create(logFilePath).Close()
        End If

        File.AppendAllText(logFilePath, AI_Edit)


    End Sub
    ''' <summary>
    ''' Appends one "【original】→【reply】。理由：note" line, preceded by a newline if the file exists. On
    ''' Error Resume Next makes I/O failures silent.
    ''' </summary>
    Private Sub LogEntry(ByVal originalText As String, ByVal aiReply As String, ByVal NoteStr As String)
        On Error Resume Next
        If File.Exists(logFilePath) Then
            File.AppendAllText(logFilePath, Environment.NewLine)
        Else
            File.Create(logFilePath).Close()
        End If
        Dim logEntryContent As String = "【" & originalText & "】→【" & aiReply & "】。理由：" & NoteStr & vbCrLf
        ' The entry is written once, whichever of its parts are empty.
        File.AppendAllText(logFilePath, logEntryContent)

    End Sub
    ''' <summary>
    ''' Same create-or-separate pattern as LogEntry, with the text written as given and errors
    ''' suppressed.
    ''' </summary>
    Private Sub declined_LogEntry(ByVal AI_Edit As String)
        On Error Resume Next
        If File.Exists(declinedLogFilePath) Then
            File.AppendAllText(declinedLogFilePath, Environment.NewLine)
        Else
            File.Create(declinedLogFilePath).Close()
        End If
        File.AppendAllText(declinedLogFilePath, AI_Edit)

    End Sub
    ''' <summary>
    ''' The empty user entry follows the system prompt as a placeholder for the next request.
    ''' </summary>
    Private Sub InitializeSettings()
        On Error Resume Next
        ' 初始化messagesHistory

        messagesHistory.Add(New Dictionary(Of String, String) From {
            {"role", "system"},
            {"content", systemPrompt}
        })
        messagesHistory.Add(New Dictionary(Of String, String) From {
            {"role", "user"},
            {"content", ""}
        })

    End Sub
    ''' <summary>
    ''' Builds one combined RTF in an off-screen RichTextBox, holding a timestamp header, the
    ''' sentence, the AI reply and the action. It pastes this into a new document through the
    ''' clipboard and saves it as EditedContent.docx in the startup folder. The parameters shadow
    ''' the form's fields of the same names.
    ''' </summary>
    Private Sub WriteRtfToDocx(ByVal rtbSentence1 As RichTextBox, ByVal rtbNote1 As RichTextBox, ByVal action As String)
        Dim docxPath As String = System.IO.Path.Combine(Application.StartupPath, "EditedContent.docx")

        Dim wordApp As Object = Nothing
        Try
            ' 创建 Word 应用程序实例
            wordApp = CreateObject("Kwps.Application")
            wordApp.Visible = True

            ' 创建新的 Word 文档
            Dim doc As Object = wordApp.Documents.Add()

            ' 将 RichTextBox 内容转换为 RTF 格式并添加到 Word 文档：两段富文本插入一个文档，得到一份有效的 RTF
            Dim edBox As New RichTextBox()
            edBox.AppendText($"{DateTime.Now}" & vbCrLf &
                              $"AI工具：{Application.ProductName} {Application.ProductVersion} ({AIversion})" & vbCrLf & "原句：")
            ' Selecting the empty range at the end and assigning SelectedRtf inserts the other
            ' box's formatted text at the end instead of replacing the contents.
            edBox.Select(edBox.TextLength, 0) : edBox.SelectedRtf = rtbSentence1.Rtf
            edBox.AppendText(vbCrLf & "AI回复：")
            edBox.Select(edBox.TextLength, 0) : edBox.SelectedRtf = rtbNote1.Rtf
            edBox.AppendText(vbCrLf & $"操作：{action}" & vbCrLf)
            Dim edRtf As String = edBox.Rtf

            ' 使用剪贴板将 RTF 内容添加到 Word
            Dim dataObject As New DataObject()
            ' Clearing and setting the clipboard replaces whatever the user had copied. The
            ' boolean allows conversion to other formats.
            dataObject.SetData(DataFormats.Rtf, True, edRtf)
            Clipboard.Clear()
            Clipboard.SetDataObject(dataObject)
            Dim ra = wordApp.Selection.Range()
            ra.Paste()

            ' 保存文档为 DOCX 格式
            doc.SaveAs2(docxPath)

            ' 关闭文档
            doc.Close()

            ' 关闭应用程序
            wordApp.Quit()

            UpdateStatus("内容已成功写入到 DOCX 文件中。", "DarkGray")
        Catch ex As Exception
            ' Failures are only shown in the status line and are not rethrown; the application
            ' started here is closed without saving.
            UpdateStatus("错误: " & ex.Message, "DarkGray")
            ' Quit(0) closes the application without saving changes.
            If wordApp IsNot Nothing Then wordApp.Quit(0)
        End Try
    End Sub
End Class
