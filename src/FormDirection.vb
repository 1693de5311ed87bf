''' <summary>
''' Collects a user's affiliation, email, language, subject category and application scenario, then
''' submits them for registration. Each group of check boxes acts as a single choice: checking one
''' clears the others, saves a short label with SaveSetting and copies it into GlobalVariables. The
''' same GlobalVariables fields are read back on load to restore the boxes, and they feed the
''' summary text box. The apply button validates the inputs, then runs RegisterHelper.Register on a
''' BackgroundWorker and closes the form with an OK result on success.
''' </summary>
Public Class FormDirection
    ''' <summary>
    ''' Win32 call used only to raise the form above other windows; it returns False when the system
    ''' call fails.
    ''' </summary>
    Private Declare Function SetWindowPos Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal X As Int32, ByVal Y As Int32, ByVal cx As Int32, ByVal cy As Int32, ByVal uFlags As Int32) As Boolean
    ' 定义窗口置顶所需的常量
    Const HWND_TOPMOST As Int32 = -1
    ''' <summary>
    ''' These flags are combined to &amp;H13, so the call changes only the z-order and leaves
    ''' position, size and focus untouched.
    ''' </summary>
    Const SWP_NOMOVE As Int32 = &H2
    Const SWP_NOSIZE As Int32 = &H1
    Const SWP_NOACTIVATE As Int32 = &H10

    ''' <summary>
    ''' Saves only while the raw text is non-empty, so clearing the box keeps the last saved value.
    ''' Whitespace-only text passes the check and is saved trimmed, e.g. "   " is stored as "".
    ''' Assigning the text on load also runs this handler.
    ''' </summary>
    Private Sub txtAffiliation_TextChanged(sender As Object, e As EventArgs) Handles txtAffiliation.TextChanged
        If txtAffiliation.Text <> "" Then
            SaveSetting("MyApp", "bin", "Affiliation", txtAffiliation.Text.Trim)
            GlobalVariables.Affiliation = txtAffiliation.Text.Trim
        End If
    End Sub

    ''' <summary>
    ''' All six subject handlers follow one pattern. Only a check acts; an uncheck does nothing, so
    ''' the stored category stays at the last checked box. Clearing the sibling boxes raises their
    ''' handlers, but those exit at once because their Checked is False.
    ''' </summary>
    Private Sub chkMedi_CheckedChanged(sender As Object, e As EventArgs) Handles chkMedi.CheckedChanged
        If chkMedi.Checked = True Then
            chkSCI.Checked = False
            chkSSCI.Checked = False
            chkMix.Checked = False
            chkEngneer.Checked = False
            chkAgriculture.Checked = False
            SaveSetting("MyApp", "bin", "SubjectCategory", "医药")
            GlobalVariables.SubjectCategory = "医药"
            updatetxtSceneText()
        End If
    End Sub

    ''' <summary>
    ''' Language group with three boxes, handled like the subject group; it stores "中文", "英文" or
    ''' "中英文".
    ''' </summary>
    Private Sub chkCN_CheckedChanged(sender As Object, e As EventArgs) Handles chkCN.CheckedChanged
        If chkCN.Checked = True Then
            chkEN.Checked = False
            chkCNEN.Checked = False
            SaveSetting("MyApp", "bin", "Language", "中文")
            GlobalVariables.Language = "中文"
            updatetxtSceneText()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the summary from the three globals joined by "、". For example, Chinese plus natural
    ''' science gives "中文、自科、" followed by the scenario. An unset global adds nothing between its
    ''' separators.
    ''' </summary>
    Private Sub updatetxtSceneText()
        txtSceneText.Text = GlobalVariables.Language & "、" & GlobalVariables.SubjectCategory & "、" & GlobalVariables.ApplicationScenarios
    End Sub

    ''' <summary>
    ''' Unlike the other groups, the scenario group stores the box's own trimmed caption rather than
    ''' a fixed label.
    ''' </summary>
    Private Sub chkJournalEditor_CheckedChanged(sender As Object, e As EventArgs) Handles chkJournalEditor.CheckedChanged
        If chkJournalEditor.Checked = True Then
            chkBookEditor.Checked = False
            chkWritor.Checked = False
            SaveSetting("MyApp", "bin", "ApplicationScenarios", chkJournalEditor.Text.Trim)
            GlobalVariables.ApplicationScenarios = chkJournalEditor.Text.Trim
            updatetxtSceneText()
        End If
    End Sub

    Private Sub chkBookEditor_CheckedChanged(sender As Object, e As EventArgs) Handles chkBookEditor.CheckedChanged
        If chkBookEditor.Checked = True Then
            chkJournalEditor.Checked = False
            chkWritor.Checked = False
            SaveSetting("MyApp", "bin", "ApplicationScenarios", chkBookEditor.Text.Trim)
            GlobalVariables.ApplicationScenarios = chkBookEditor.Text.Trim
            updatetxtSceneText()
        End If
    End Sub

    Private Sub chkWritor_CheckedChanged(sender As Object, e As EventArgs) Handles chkWritor.CheckedChanged
        If chkWritor.Checked = True Then
            chkJournalEditor.Checked = False
            chkBookEditor.Checked = False
            SaveSetting("MyApp", "bin", "ApplicationScenarios", chkWritor.Text.Trim)
            GlobalVariables.ApplicationScenarios = chkWritor.Text.Trim
            updatetxtSceneText()
        End If
    End Sub

    Private Sub chkEN_CheckedChanged(sender As Object, e As EventArgs) Handles chkEN.CheckedChanged
        If chkEN.Checked = True Then
            chkCN.Checked = False
            chkCNEN.Checked = False
            SaveSetting("MyApp", "bin", "Language", "英文")
            GlobalVariables.Language = "英文"
            updatetxtSceneText()
        End If
    End Sub

    Private Sub chkCNEN_CheckedChanged(sender As Object, e As EventArgs) Handles chkCNEN.CheckedChanged
        If chkCNEN.Checked = True Then
            chkCN.Checked = False
            chkEN.Checked = False
            SaveSetting("MyApp", "bin", "Language", "中英文")
            GlobalVariables.Language = "中英文"
            updatetxtSceneText()
        End If
    End Sub

    Private Sub chkSCI_CheckedChanged(sender As Object, e As EventArgs) Handles chkSCI.CheckedChanged
        If chkSCI.Checked = True Then
            chkSSCI.Checked = False
            chkMix.Checked = False
            chkEngneer.Checked = False
            chkAgriculture.Checked = False
            chkMedi.Checked = False
            SaveSetting("MyApp", "bin", "SubjectCategory", "自科")
            GlobalVariables.SubjectCategory = "自科"
            updatetxtSceneText()
        End If
    End Sub

    Private Sub chkSSCI_CheckedChanged(sender As Object, e As EventArgs) Handles chkSSCI.CheckedChanged
        If chkSSCI.Checked = True Then
            chkSCI.Checked = False
            chkMix.Checked = False
            chkEngneer.Checked = False
            chkAgriculture.Checked = False
            chkMedi.Checked = False
            SaveSetting("MyApp", "bin", "SubjectCategory", "社科")
            GlobalVariables.SubjectCategory = "社科"
            updatetxtSceneText()
        End If
    End Sub

    Private Sub chkMix_CheckedChanged_1(sender As Object, e As EventArgs) Handles chkMix.CheckedChanged
        If chkMix.Checked = True Then
            chkSCI.Checked = False
            chkSSCI.Checked = False
            chkEngneer.Checked = False
            chkAgriculture.Checked = False
            chkMedi.Checked = False
            SaveSetting("MyApp", "bin", "SubjectCategory", "文理")
            GlobalVariables.SubjectCategory = "文理"
            updatetxtSceneText()
        End If
    End Sub

    Private Sub chkEngneer_CheckedChanged(sender As Object, e As EventArgs) Handles chkEngneer.CheckedChanged
        If chkEngneer.Checked = True Then
            chkSCI.Checked = False
            chkSSCI.Checked = False
            chkMix.Checked = False
            chkAgriculture.Checked = False
            chkMedi.Checked = False
            SaveSetting("MyApp", "bin", "SubjectCategory", "工程")
            GlobalVariables.SubjectCategory = "工程"
            updatetxtSceneText()
        End If
    End Sub

    Private Sub chkAgriculture_CheckedChanged(sender As Object, e As EventArgs) Handles chkAgriculture.CheckedChanged
        If chkAgriculture.Checked = True Then
            chkSCI.Checked = False
            chkSSCI.Checked = False
            chkMix.Checked = False
            chkEngneer.Checked = False
            chkMedi.Checked = False
            SaveSetting("MyApp", "bin", "SubjectCategory", "农业")
            GlobalVariables.SubjectCategory = "农业"
            updatetxtSceneText()
        End If
    End Sub

    ''' <summary>
    ''' Places the form beside the editor, keeps it on top, then restores every choice from
    ''' GlobalVariables.
    ''' </summary>
    Private Sub FormDirection_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' 获取主屏幕的工作区域
        Dim workingArea As Rectangle = Screen.PrimaryScreen.WorkingArea
        ' 计算窗体的坐标
        Dim x As Integer = TorviFenEditor.Left - Me.Width
        ' 设置窗体的位置
        Dim y As Integer = (workingArea.Bottom - Me.Height) \ 2
        ' The right edge of this form meets the left edge of TorviFenEditor. The vertical position
        ' uses integer division: with a work-area bottom of 1040 and a height of 400, y = 320.
        Me.Location = New Point(x, y)
        ' 调用 SetWindowPos 函数将窗口置顶
        Dim result As Boolean = SetWindowPos(Me.Handle, New IntPtr(HWND_TOPMOST), 0, 0, 0, 0, SWP_NOMOVE Or SWP_NOSIZE Or SWP_NOACTIVATE)
        ' A failed topmost call only shows a message; loading still continues.
        If result = False Then
            MessageBox.Show("无法设置窗口为置顶。")
        End If

        ' Assigning the text fires txtAffiliation_TextChanged, which saves the value again.
        txtAffiliation.Text = GlobalVariables.Affiliation

        ' Setting Checked to True raises that box's handler, which saves the short label. A stored
        ' long name is therefore rewritten, e.g. "自然科学" checks chkSCI and is saved back as "自科".
        ' An unknown or empty value falls back to "自科". Each handler also refreshes the summary,
        ' so the final text is settled only after the scenario group below.
        Select Case GlobalVariables.SubjectCategory
            Case "自然科学"
                chkSCI.Checked = True
            Case "自科"
                chkSCI.Checked = True
            Case "社会科学"
                chkSSCI.Checked = True
            Case "社科"
                chkSSCI.Checked = True
            Case "文理混合"
                chkMix.Checked = True
            Case "文理"
                chkMix.Checked = True
            Case "工程技术"
                chkEngneer.Checked = True
            Case "工程"
                chkEngneer.Checked = True
            Case "农业科学"
                chkAgriculture.Checked = True
            Case "农业"
                chkAgriculture.Checked = True
            Case "医药卫生"
                chkMedi.Checked = True
            Case "医学健康"
                chkMedi.Checked = True
            Case "医药"
                chkMedi.Checked = True
            Case Else
                chkSCI.Checked = True
                SaveSetting("MyApp", "bin", "SubjectCategory", "自科")
                GlobalVariables.SubjectCategory = "自科"
        End Select

        ' Unknown or empty languages fall back to "中文"; that box's handler also saves the value.
        Select Case GlobalVariables.Language
            Case "中文"
                chkCN.Checked = True
            Case "英文"
                chkEN.Checked = True
            Case "中英文"
                chkCNEN.Checked = True
            Case Else
                chkCN.Checked = True
                SaveSetting("MyApp", "bin", "Language", "中文")
                GlobalVariables.Language = "中文"
        End Select

        ' Both the short and long spellings map to the same box. In the fallback, the handler has
        ' already saved the caption before the explicit save repeats it.
        Select Case GlobalVariables.ApplicationScenarios
            Case "期刊", "期刊编校"
                chkJournalEditor.Checked = True
            Case "图书", "图书编校"
                chkBookEditor.Checked = True
            Case "写作", "科研写作"
                chkWritor.Checked = True
            Case Else
                chkJournalEditor.Checked = True
                SaveSetting("MyApp", "bin", "ApplicationScenarios", chkJournalEditor.Text.Trim)
                GlobalVariables.ApplicationScenarios = chkJournalEditor.Text.Trim
        End Select

    End Sub

    ''' <summary>
    ''' The colour gives live feedback on validity. The value is saved whenever the box is
    ''' non-empty, even when it is invalid, so the check is enforced only at apply time.
    ''' </summary>
    Private Sub txtEmail_TextChanged(sender As Object, e As EventArgs) Handles txtEmail.TextChanged
        If CommonFunctions.IsValidEmail(txtEmail.Text.Trim) Then
            txtEmail.ForeColor = Color.Green
        Else
            txtEmail.ForeColor = Color.Red
        End If

        If txtEmail.Text <> "" Then
            SaveSetting("MyApp", "bin", "Email_User", txtEmail.Text.Trim)
            GlobalVariables.Email_User = txtEmail.Text.Trim
        End If

    End Sub

    ''' <summary>
    ''' The checks run in order and stop at the first failure. The email is checked for emptiness
    ''' first and then for format, followed by affiliation and the summary text. Only the two email
    ''' failures and the affiliation failure move focus.
    ''' </summary>
    Private Sub btnApply_Click(sender As Object, e As EventArgs) Handles btnApply.Click

        Dim email As String = txtEmail.Text.Trim()
        Dim affiliation As String = txtAffiliation.Text.Trim
        Dim secne As String = txtSceneText.Text.Trim
        ' The disk value is sent with the form inputs as the fourth registration argument.
        Dim disk As String = GlobalVariables.thisDisk
        ' 1. 非空校验
        If String.IsNullOrEmpty(email) Then
            MessageBox.Show("请输入邮箱地址！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtEmail.Focus()
            Return
        ElseIf Not CommonFunctions.IsValidEmail(email) Then
            MessageBox.Show("请输入有效的邮箱地址！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtEmail.Focus()
            Return
        ElseIf String.IsNullOrEmpty(affiliation) Then
            MessageBox.Show("请输入单位名称！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtAffiliation.Focus()
            Return
        ElseIf String.IsNullOrEmpty(secne) Then
            MessageBox.Show("请选择应用场景！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        Else

            ' 如果有异步操作，需防止重复点击
            btnApply.Enabled = False

            ' 防止 UI 卡死，可执行异步注册
            Dim bw As New System.ComponentModel.BackgroundWorker()
            ' The worker reads the argument array by position, so its order must match the array
            ' built in RunWorkerAsync: email, affiliation, summary, disk.
            AddHandler bw.DoWork, Sub(senderBg, eBg)
                                      Dim args = DirectCast(eBg.Argument, Object())
                                      eBg.Result = RegisterHelper.Register(CStr(args(0)), CStr(args(1)), CStr(args(2)), CStr(args(3)))
                                  End Sub
            ' The worker was created on the UI thread, so this completion handler runs there and
            ' can safely touch controls. On failure the message from RegisterHelper is shown in
            ' the status label.
            AddHandler bw.RunWorkerCompleted, Sub(senderBg, eBg)
                                                  Dim result = DirectCast(eBg.Result, RegisterHelper.RegisterResult)
                                                  If result.success Then
                                                      lblStatus.Text = "申请成功"

                                                      MsgBox("申请成功，程序将自动关闭，请再次运行程序即可正常使用。")
                                                      Me.DialogResult = DialogResult.OK
                                                      Me.Close()
                                                  Else
                                                      lblStatus.Text = result.message
                                                  End If
                                                  ' Reached after both outcomes, so the button becomes
                                                  ' usable again for a retry.
                                                  btnApply.Enabled = True
                                                  btnApply.Text = "申请试用"
                                              End Sub
            ' Starts the work and returns at once; the button stays disabled until the completion
            ' handler runs.
            bw.RunWorkerAsync(New Object() {email, affiliation, secne, disk})
        End If


    End Sub
End Class
