' One test a job (J1–J20 of the plan), driven through the program's own controls, then tests of
' the rules and error paths the jobs rest on.
Imports System.IO

Module Tests
    ''' <summary>
    ''' Each case pairs a name with an async Body that takes a phase number. ApiUp = False, Phases =
    ''' 2 and WithDocument = False are set only where a case needs something other than the
    ''' defaults. The bodies of the three two-phase cases branch on phase: 1 changes the program's
    ''' state, and the later phase checks what is there afterwards.
    ''' </summary>
    Public ReadOnly Cases As New List(Of TestCase) From {
        New TestCase With {.Name = "start", .Body = AddressOf StartsAsTrialUser},
        New TestCase With {.Name = "api-down", .ApiUp = False, .Body = AddressOf ApiCheckFailsWhenTheServiceIsDown},
        New TestCase With {.Name = "restore", .Phases = 2, .Body = AddressOf RoleZoomAndFontComeBackAtStart},
        New TestCase With {.Name = "role", .Body = AddressOf RoleToggleChangesPromptAndColours},
        New TestCase With {.Name = "font", .Body = AddressOf FontSizeCyclesAndIsSaved},
        New TestCase With {.Name = "zoom", .Body = AddressOf ZoomScalesTheWindow},
        New TestCase With {.Name = "compact", .Phases = 2, .Body = AddressOf CompactModeIsRestored},
        New TestCase With {.Name = "window", .Body = AddressOf WindowControls},
        New TestCase With {.Name = "trial", .Body = AddressOf TrialApplicationIsSent},
        New TestCase With {.Name = "trial-checks", .Body = AddressOf TrialApplicationChecksItsInput},
        New TestCase With {.Name = "settings", .Phases = 2, .Body = AddressOf OwnApiKeyAndSerial},
        New TestCase With {.Name = "review", .Body = AddressOf WholeDocumentReview},
        New TestCase With {.Name = "manual", .Body = AddressOf ManualReviewOfPastedText},
        New TestCase With {.Name = "manual-read", .Body = AddressOf ManualReviewReadsSelectionThenCursor},
        New TestCase With {.Name = "stream", .Body = AddressOf BatchStreamingReview},
        New TestCase With {.Name = "stream-long", .WithDocument = False, .Body = AddressOf LongPaperIsStreamedBatchByBatch},
        New TestCase With {.Name = "browse", .Body = AddressOf BrowseEdits},
        New TestCase With {.Name = "apply-all", .Body = AddressOf ApplyAllEdits},
        New TestCase With {.Name = "apply-selection", .Body = AddressOf ApplyEditsInSelection},
        New TestCase With {.Name = "revise-paragraph", .Body = AddressOf ReviseCurrentParagraph},
        New TestCase With {.Name = "revise-all", .Body = AddressOf ReviseWholeDocument},
        New TestCase With {.Name = "clear", .Body = AddressOf ClearHighlightsAndComments},
        New TestCase With {.Name = "note-click", .Body = AddressOf NoteLineIsTakenUp},
        New TestCase With {.Name = "replace-paragraph", .Body = AddressOf EnterPutsTheReplacementInThePaper},
        New TestCase With {.Name = "save-page", .Body = AddressOf PreviewPageIsSavedAsPng},
        New TestCase With {.Name = "wait-doc", .WithDocument = False, .Body = AddressOf WaitsForADocument},
        New TestCase With {.Name = "progress", .Body = AddressOf BatchProgressIsShown},
        New TestCase With {.Name = "update-notice", .Body = AddressOf UpdateNotice},
        New TestCase With {.Name = "trial-exhausted", .Body = AddressOf ExhaustedTrialStopsTheReview},
        New TestCase With {.Name = "parse-rules", .Body = AddressOf ReplyParsingRules},
        New TestCase With {.Name = "text-rules", .Body = AddressOf TextRules},
        New TestCase With {.Name = "paper-info", .Body = AddressOf PaperInfoIsReadByParagraph},
        New TestCase With {.Name = "highlight-selection", .Body = AddressOf ReplacementsAreHighlightedInTheSelection}
    }

    ''' <summary>
    ''' Three reply lines in the form the parser reads: 【found text】→【replacement with the change in
    ''' 『』】, then 理由, 决定 and 建议. Only the second line is marked 〖需核〗. It is 〖可改〗 where the others
    ''' are 〖改〗, and several tests rely on that difference.
    ''' </summary>
    Private Const Reply As String =
        "1.【材料的粘度适中，】→【材料的『黏度』适中，】。理由：术语规范。决定：〖改〗。建议：〖不核〗。" & vbLf &
        "2.【参数及分子量对材】→【参数及『相对分子质量』对材】。理由：术语规范。决定：〖可改〗。建议：〖需核〗。" & vbLf &
        "3.【溶液PH值需控制】→【溶液『pH』需控制】。理由：知识性错误。决定：〖改〗。建议：〖不核〗。"

    ''' <summary>Fills GlobalVariables.edits from an AI reply the way the program parses one.</summary>
    Private Sub LoadReply(text As String)
        ' The note box is where the parser reads from, so the text has to be there before
        ' ExtractEdits2 runs. isProofed is set to False beforehand, so every call parses from the
        ' same state.
        C("rtbNote1").Text = text
        SetFld("isProofed", False)
        Run("ExtractEdits2")
    End Sub

    ' J1: the licence check asks for a serial number, the trial goes on with 30 uses, the main
    ' window and index page come up, the paper is connected and the API check passes.
    Private Async Function StartsAsTrialUser(phase As Integer) As Task
        ' The checks read the startup state only after a 1500 ms pause, so they do not race the
        ' program's own start-up.
        Await Task.Delay(1500)
        Check(Messages.Contains("请输入序列号"), "the licence check asked for a serial number")
        Check(Not Messages.Any(Function(m) m.StartsWith("API key不可用")), "the API check passed")
        ' A new user has not been granted a licence (isAuthored is False) and has all 30 trial
        ' uses left, which matches the 已用次数：0 shown on the next line.
        Check(Not CBool(Glob("isAuthored")) AndAlso CInt(Glob("leftTryN")) = 30, "30 trial uses left")
        Check(C("lblProgress").Text = "已用次数：0", "used count shown")
        Check(Fld("currentDoc") IsNot Nothing, "the paper is connected")
        Check(C("lblRoleToggle").Text = "中" AndAlso C("lblZoom").Text = "100%", "role and zoom")
        ' The trial form has to be open for a new user. The trial and trial-checks cases rely on
        ' this, because they take the first open FormDirection without opening one.
        Check(Application.OpenForms.OfType(Of FormDirection)().Any(), "the trial form is shown to a new user")
        ' The index page is read from the program's startup folder. It must carry the version
        ' string for the check to pass.
        Check(File.ReadAllText(Path.Combine(Application.StartupPath, "Readme.htm")).Contains("SmartEditorV1.78"), "index page written")
        Check(Not C("lblUpdateNotify").Visible, "no update notice while the update service is absent")
    End Function

    Private Async Function ApiCheckFailsWhenTheServiceIsDown(phase As Integer) As Task
        ' This case runs with ApiUp = False. The only condition is that a message starting with
        ' API key不可用 appears within the limit of 20000.
        Await Until(Function() Messages.Any(Function(m) m.StartsWith("API key不可用")), 20000, "the API check's message")
    End Function

    ' J4–J7: role, zoom and font size are saved, and come back at the next start.
    Private Async Function RoleZoomAndFontComeBackAtStart(phase As Integer) As Task
        ' Phase 1 changes all three settings with one click each, then closes the window. The exit
        ' that follows ends this run, so the checks below run only in a later phase, against
        ' values read back at start.
        If phase = 1 Then
            Click("lblRoleToggle")
            Click("lblZoom")
            Click("lblFontSize")
            Click("lblClose")
            ' Clicking × may either dispose the form or only hide it, and both count as closed.
            Check(Form.IsDisposed OrElse Not Form.Visible, "× closes the window")
            ' One zoom click moves from 100% to 130%, so 130 is the value that must be saved when
            ' the window closes.
            Check(GetSetting("MyApp", "bin", "WindowZoom", "") = "130", "zoom saved on close")
            ' The process exits here so that the next phase starts the program fresh and reads the
            ' saved settings.
            Environment.Exit(0)
        End If
        ' One click on the role toggle moves from 中 to 英, so the restored role must be English
        ' with its label 英.
        Check(C("lblRoleToggle").Text = "英" AndAlso Glob("CurrentRole").ToString() = "English", "role restored")
        Check(CStr(Glob("systemPrompt")).Contains("【英文期刊编校规则】"), "the role's prompt restored")
        ' 643 is the window width at 100%. Since CInt(643 * 1.3) = CInt(835.9) = 836, the restored
        ' width must be 836.
        Check(C("lblZoom").Text = "130%" AndAlso Form.Width = CInt(643 * 1.3), "zoom restored")
        Check(C("lblFontSize").Text = "16", "font size restored")
        Await Task.CompletedTask
    End Function

    Private Async Function RoleToggleChangesPromptAndColours(phase As Integer) As Task
        ' This is the order the toggle cycles through after 中: 英, 社, 校. Each step must bring its
        ' own rule heading into the prompt and set its own form colour.
        Dim expected = {("英", "【英文期刊编校规则】", Color.SteelBlue), ("社", "【社科期刊编校规则】", Color.DarkSeaGreen), ("校", "【书稿校对规则】", Color.Peru)}
        For Each e In expected
            Click("lblRoleToggle")
            Check(C("lblRoleToggle").Text = e.Item1, "role label " & e.Item1)
            Check(CStr(Glob("systemPrompt")).Contains(e.Item2), "prompt of " & e.Item1)
            Check(Form.BackColor = e.Item3, "colours of " & e.Item1)
        Next
        ' A fourth click wraps the cycle back to 中 and the CornflowerBlue background.
        Click("lblRoleToggle")
        Check(C("lblRoleToggle").Text = "中" AndAlso Form.BackColor = Color.CornflowerBlue, "back to Chinese")
        Dim prompt As String = CStr(Glob("systemPrompt"))
        ' Splitting on the Chinese rule heading gives exactly 2 parts only when the heading occurs
        ' once. The check therefore catches a prompt that was added to again and again instead of
        ' replaced. It also checks that none of the other three roles' headings are left in the
        ' prompt.
        Check(prompt.Split({"【科技期刊编校规则】"}, StringSplitOptions.None).Length = 2 AndAlso Not expected.Any(Function(e) prompt.Contains(e.Item2)), "the Chinese prompt back, once")
        Check(GetSetting("MyApp", "bin", "CurrentRole", "") = "Chinese", "role saved")
        Await Task.CompletedTask
    End Function

    Private Async Function FontSizeCyclesAndIsSaved(phase As Integer) As Task
        Dim seen As New List(Of String)
        ' A new user starts at 14, which the program derives from the window's width.
        Check(C("lblFontSize").Text = "14", "a new user gets the size from the window's width")
        ' Thirteen clicks cover more than one full cycle. Starting at 14, the size steps by 2 up
        ' to 24, wraps to 10, and climbs to 24 again.
        For i As Integer = 1 To 13
            Click("lblFontSize")
            seen.Add(C("lblFontSize").Text)
        Next
        ' Because the sequence ends on 24, that value must also be the one saved under FS.
        Check(String.Join(",", seen) = "16,18,20,22,24,10,12,14,16,18,20,22,24", "sizes cycle: " & String.Join(",", seen))
        Check(GetSetting("MyApp", "bin", "FS", "") = "24", "size saved")
        Await Task.CompletedTask
    End Function

    Private Async Function ZoomScalesTheWindow(phase As Integer) As Task
        ' The start button's width is recorded at 100% so that scaling can be checked against it,
        ' not only the form's width.
        Dim startButton As Control = C("btnStart")
        Dim baseWidth As Integer = startButton.Width
        Click("lblZoom")
        ' At 130% the form is 836 wide (643 × 1.3 = 835.9, rounded). The start button must also be
        ' 1.3 times its recorded width.
        Check(C("lblZoom").Text = "130%" AndAlso Form.Width = CInt(643 * 1.3) AndAlso startButton.Width = CInt(baseWidth * 1.3), "130%")
        Click("lblZoom")
        ' CInt rounds half to even, so 643 × 1.5 = 964.5 becomes 964, not 965.
        Check(C("lblZoom").Text = "150%" AndAlso Form.Width = CInt(643 * 1.5), "150%")
        Click("lblZoom")
        ' A third click wraps back to 100%. Both the form and the button must return exactly to
        ' their starting widths, with no rounding drift from the scaling back and forth.
        Check(C("lblZoom").Text = "100%" AndAlso Form.Width = 643 AndAlso startButton.Width = baseWidth, "back to 100%")
        Await Task.CompletedTask
    End Function

    Private Async Function CompactModeIsRestored(phase As Integer) As Task
        If phase = 1 Then
            ' Phase 1 only switches compact mode on. A later phase must find it still on when the
            ' program starts again.
            Click("ckbMinToMax")
            Check(Not C("Panel2").Visible, "compact mode hides the full panel")
        Else
            ' At start the checkbox must be ticked and Panel2 hidden. Unticking it must show the
            ' full panel again.
            Check(CType(C("ckbMinToMax"), CheckBox).Checked AndAlso Not C("Panel2").Visible, "compact mode restored")
            Click("ckbMinToMax")
            Check(C("Panel2").Visible, "full mode again")
        End If
        Await Task.CompletedTask
    End Function

    ' J7: about, drag, window capture and Esc.
    Private Async Function WindowControls(phase As Integer) As Task
        Click("lblAbout")
        Check(Messages.Any(Function(m) m.Contains("发布时间")), "about text shown")
        ' The protected mouse handlers are called through reflection, because no real input is
        ' sent. This drives whatever drag logic the panel has hooked to them.
        Dim onMouse = GetType(Control).GetMethod("OnMouseDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dim before As Point = Form.Location
        Dim panel As Control = C("Panel2")
        ' The button goes down at (10, 10) on the panel and moves to (40, 30) while held. That is
        ' a drag of 30 across and 20 down, which the form's location must follow exactly.
        onMouse.Invoke(panel, {New MouseEventArgs(MouseButtons.Left, 1, 10, 10, 0)})
        GetType(Control).GetMethod("OnMouseMove", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(panel, {New MouseEventArgs(MouseButtons.Left, 0, 40, 30, 0)})
        GetType(Control).GetMethod("OnMouseUp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(panel, {New MouseEventArgs(MouseButtons.Left, 1, 40, 30, 0)})
        Check(Form.Location = New Point(before.X + 30, before.Y + 20), "dragged by the panel")
        Dim onKey = GetType(Form).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        ' The clipboard is cleared first, so an image found afterwards can only have come from the
        ' key press.
        Clipboard.Clear()
        onKey.Invoke(Form, {New KeyEventArgs(Keys.Control Or Keys.Shift Or Keys.S)})
        Check(Clipboard.ContainsImage(), "Ctrl+Shift+S puts the window on the clipboard")
        onKey.Invoke(Form, {New KeyEventArgs(Keys.Escape)})
        ' Esc has to close the window. The process then exits, because nothing after this point
        ' could run against a closed form.
        Check(Form.IsDisposed OrElse Not Form.Visible, "Esc closes the window")
        Environment.Exit(0)
    End Function

    ' J2: the trial form saves the user's answers and sends the registration; the maker's service
    ' is absent, so its failure is shown and the button comes back.
    Private Async Function TrialApplicationIsSent(phase As Integer) As Task
        ' The trial form opened at start is reused, not opened again.
        Dim f As FormDirection = Application.OpenForms.OfType(Of FormDirection)().First()
        f.txtAffiliation.Text = "青禾大学"
        f.txtEmail.Text = "user@example.com"
        ' Setting the fields and ticking the boxes must save the answers at once, with no click.
        ' The checks below read the saved settings before btnApply is pressed. The SSCI box maps
        ' to 社科 and the book-editor box to 图书编校.
        f.chkSSCI.Checked = True
        f.chkBookEditor.Checked = True
        Check(GetSetting("MyApp", "bin", "Affiliation", "") = "青禾大学" AndAlso GetSetting("MyApp", "bin", "Email_User", "") = "user@example.com", "affiliation and email saved")
        Check(GetSetting("MyApp", "bin", "SubjectCategory", "") = "社科" AndAlso GetSetting("MyApp", "bin", "ApplicationScenarios", "") = "图书编校", "subject and scenario saved")
        Check(f.txtSceneText.Text = "中文、社科、图书编校", "scene text follows the choices")
        ' The button must go disabled straight after the click and stay that way until the
        ' registration answers. With the registration service absent, the answer is a failure
        ' beginning 注册失败.
        f.btnApply.PerformClick()
        Check(Not f.btnApply.Enabled, "the button waits for the answer")
        ' The test waits up to 40000 for the button to come back. That is the only sign it uses
        ' that the request has finished.
        Await Until(Function() f.btnApply.Enabled, 40000, "the registration's answer")
        Check(f.lblStatus.Text.StartsWith("注册失败"), "the failure shown: " & f.lblStatus.Text)
    End Function

    Private Async Function TrialApplicationChecksItsInput(phase As Integer) As Task
        Dim f As FormDirection = Application.OpenForms.OfType(Of FormDirection)().First()
        ' Each row leaves exactly one field empty or invalid, with the message expected for it. An
        ' address with nothing after @ must be refused as invalid, not as missing.
        Dim cases = {("", "青禾大学", "中文、自科、期刊编校", "请输入邮箱地址！"),
                     ("user@", "青禾大学", "中文、自科、期刊编校", "请输入有效的邮箱地址！"),
                     ("user@example.com", "", "中文、自科、期刊编校", "请输入单位名称！"),
                     ("user@example.com", "青禾大学", "", "请选择应用场景！")}
        For Each item In cases
            f.txtEmail.Text = item.Item1
            f.txtAffiliation.Text = item.Item2
            f.txtSceneText.Text = item.Item3
            ' Messages is emptied before each click. SequenceEqual then proves that exactly one
            ' message came, and that it was the expected one.
            Messages.Clear()
            f.btnApply.PerformClick()
            ' The button must still be enabled after a refusal, so nothing was sent.
            Check(Messages.SequenceEqual({item.Item4}) AndAlso f.btnApply.Enabled, item.Item4)
        Next
        Await Task.CompletedTask
    End Function

    ' J3: the user's own API key is used by the next request and is there at the next start; the
    ' serial number is stored, checked and refused without the licence service.
    Private Async Function OwnApiKeyAndSerial(phase As Integer) As Task
        ' Phase 1 saves an API key and a serial number through the settings form, then checks that
        ' the key is used. A later phase checks that both are still there after a restart.
        If phase = 1 Then
            Click("lblSetting")
            Dim f As Form2 = Application.OpenForms.OfType(Of Form2)().First()
            ' The settings form sits 10 pixels over the main window's left edge, with its bottom
            ' 80 pixels above the main window's bottom.
            Check(f.Location = New Point(Form.Left - f.Width + 10, Form.Top + Form.Height - 80 - f.Height), "opened where setForm2 puts it: " & f.Location.ToString())
            f.txtAPI.Text = "sk-own-key-1"
            f.txtSerial.Text = "SERIAL-123"
            ' The licence service is absent, so the serial number must be refused and must grant
            ' no licence. The API key is still taken, and isYourAPI is set.
            f.btnUpdate.PerformClick()
            Check(f.lblStatus.Text.StartsWith("序列号验证失败"), "serial refused: " & f.lblStatus.Text)
            Check(Not CBool(Glob("isAuthored")), "no licence from an unchecked serial")
            Check(CStr(Glob("apiKey")) = "sk-own-key-1" AndAlso CBool(Glob("isYourAPI")), "own key in use")
            ' Manual input is used so that a short sentence, not the whole paper, is sent as the
            ' request that must carry the new key.
            Click("chkManualInput")
            C("rtbNote1").Text = "该材料的粘度适中。"
            Click("btnSend")
            Await Until(Function() Edits().Count > 0, 30000, "the review's edits")
            ' DEEPSEEK_LOG names a file holding the requests as they are received. The key must
            ' appear there as a Bearer authorisation value.
            Check(File.ReadAllText(Environment.GetEnvironmentVariable("DEEPSEEK_LOG")).Contains("auth=Bearer sk-own-key-1"), "the key reached the request")
        Else
            ' After the restart the key must come back from the stored settings. The stored serial
            ' number must still be refused, so the serial prompt appears again.
            Check(CStr(Glob("apiKey")) = "sk-own-key-1" AndAlso CBool(Glob("isYourAPI")), "own key back at start")
            Check(Messages.Contains("请输入序列号") AndAlso Not CBool(Glob("isAuthored")), "the stored serial is still refused")
            Click("lblSetting")
            Dim f As Form2 = Application.OpenForms.OfType(Of Form2)().First()
            Check(f.txtAPI.Text = "sk-own-key-1" AndAlso f.txtSerial.Text = "SERIAL-123", "settings shown again")
        End If
    End Function

    ' J8: the whole paper is reviewed in batches, reviewed again, summarised and, with 自动
    ' checked, applied to the paper at once.
    Private Async Function WholeDocumentReview(phase As Integer) As Task
        ' Ticking 自动 makes the review apply its edits to the paper as soon as it ends. Without it,
        ' the paper would not contain the replacements checked at the end.
        Click("cboxAuto")
        Click("btnStart")
        ' The review counts as ended only when there are edits and btnStart is enabled again.
        ' Edits alone could appear while the batches are still running.
        Await Until(Function() Edits().Count > 0 AndAlso C("btnStart").Enabled, 60000, "the review's end")
        Check(Edits().Any(Function(e) e("findText").Contains("粘度") AndAlso e("replacedText").Contains("『黏度』")), "粘度 found")
        Check(Edits().Any(Function(e) e("findText").Contains("分子量") AndAlso e("suggest") = "需核"), "分子量 found, to be checked")
        Check(C("rtbNote1").Text.Contains("【") AndAlso C("rtbNote1").Text.Contains("亟须"), "note box lists the edits")
        ' web1 is late-bound through CObj because PlainText is not a member of Control.
        Check(CObj(C("web1")).PlainText.Contains("原文：" & Edits()(0)("findText")), "first edit previewed")
        Dim paper As String = Live()
        ' Live() must show the replacement with its 『』 marks and at least one comment.
        Check(paper.Contains("『黏度』") AndAlso paper.Contains("【批注】"), "edits applied with comments: " & paper)
    End Function

    ' J9: text pasted into the note box goes through the same pipeline.
    Private Async Function ManualReviewOfPastedText(phase As Integer) As Task
        ' Manual input swaps btnStart for btnSend.
        Click("chkManualInput")
        Check(C("btnSend").Visible AndAlso Not C("btnStart").Visible, "send button shown")
        C("rtbNote1").Text = "溶液PH值需控制在7左右，其它条件不变。"
        Dim statuses As New List(Of String)
        ' Every status change is recorded, so that a message shown only briefly during the review
        ' can still be checked afterwards.
        AddHandler C("lblStatus").TextChanged, Sub() statuses.Add(Status())
        Click("btnSend")
        Await Until(Function() Edits().Count = 2 AndAlso C("btnStart").Enabled, 30000, "the review's edits")
        Check(Edits().Any(Function(e) e("replacedText").Contains("『pH』")) AndAlso Edits().Any(Function(e) e("replacedText").Contains("『其他』")), "both errors found")
        ' TAEN must stay at 0, because reviewing pasted text does not use up a trial use.
        Check(CInt(Glob("TAEN")) = 0, "a manual review of pasted text is not a counted use")
        Check(statuses.Contains("✅ 手动文本已拆分：1个片段，AI正在审校。"), "one segment reported: " & String.Join(" | ", statuses))
    End Function

    Private Async Function ManualReviewReadsSelectionThenCursor(phase As Integer) As Task
        Click("chkManualInput")
        Dim text As String = Word().ActiveDocument.Content.Text
        ' The 9-character range starting at 该材料的粘度 covers that sentence only. Every edit that
        ' comes back must therefore be inside it.
        Dim at As Integer = text.IndexOf("该材料的粘度")
        Word().Selection.SetRange(at, at + 9)
        Click("btnSend")
        Await Until(Function() Edits().Count > 0 AndAlso C("btnStart").Enabled, 30000, "edits from the selection")
        Check(Edits().All(Function(e) e("findText").Contains("粘度")), "only the selection was reviewed")
        ' In the second round the range is empty, at 取5mL, and the note box is cleared. This
        ' leaves only the cursor for the program to read from, and it must take up the whole
        ' paragraph around it.
        at = text.IndexOf("取5mL")
        Word().Selection.SetRange(at, at)
        C("rtbNote1").Text = ""
        Click("btnSend")
        Await Until(Function() Edits().Any(Function(e) e("findText").Contains("其它")), 30000, "edits from the cursor paragraph")
        Check(C("rtbSentence1").Text.Contains("取5mL电解液"), "the cursor paragraph was read with its formatting")
    End Function

    ' J13: 下一批 reads the batch, streams the reply into the note box and the AI message box, and
    ' moves past the batch.
    Private Async Function BatchStreamingReview(phase As Integer) As Task
        Dim statuses As New List(Of String)
        ' Only statuses starting with 读取 are recorded. Each batch reports one such status as it is
        ' read, so the count equals the number of batches.
        AddHandler C("lblStatus").TextChanged, Sub() If Status().StartsWith("读取") Then statuses.Add(Status())
        Click("btnSkip")
        Await Until(Function() C("rtbAImsgs").Text.Contains("亟须"), 30000, "the streamed reply")
        ' The first batch's reply contains 亟须. The second batch ends with 无修改意见。, so the run is
        ' finished only once the AI message box ends with that text.
        Await Until(Function() C("rtbAImsgs").Text.EndsWith("无修改意见。"), 30000, "the second batch")
        Check(C("rtbAImsgs").Text.Contains("『黏度』") AndAlso C("rtbNote1").Text = "无修改意见。", "replies gathered, the last one in the note box")
        Check(Word().Selection.Start = Word().ActiveDocument.Content.End, "selection moved past the batch")
        ' The paper is read as 9 paragraphs and then 2. The references heading must begin the
        ' second batch, not be joined to the first.
        Check(statuses.Count = 2 AndAlso statuses(0).StartsWith("读取 9 段") AndAlso statuses(1).StartsWith("读取 2 段"), "the references heading opens the second batch: " & String.Join(" | ", statuses))
        ' Two batches were read, so TAEN must be saved as 2: one use for each batch.
        Check(GetSetting("MyApp", "bin", "TAEN", "") = "2", "one use counted a batch")
    End Function

    ' J13 on a paper of 8750 words: batches of at most 4000 words, each request answered and closed
    ' before the next one waits on it.
    Private Async Function LongPaperIsStreamedBatchByBatch(phase As Integer) As Task
        ' 25 lines, each made of 25 repeats of a 14-character string, give 25 paragraphs of 350
        ' characters: 8750 in all. The document is written before the path is set, so the
        ' connection sees the whole text.
        File.WriteAllLines(DocPath, Enumerable.Repeat(String.Concat(Enumerable.Repeat("该材料的粘度适中循环性能良好", 25)), 25))
        Environment.SetEnvironmentVariable("WORD_STANDIN_DOC", DocPath)
        ' This case runs with WithDocument = False. The test points WORD_STANDIN_DOC at its own
        ' file and waits up to 6000 for the connection.
        Await Until(Function() Fld("currentDoc") IsNot Nothing, 6000, "the connection")
        Dim statuses As New List(Of String)
        AddHandler C("lblStatus").TextChanged, Sub() If Status().StartsWith("读取") Then statuses.Add(Status())
        Click("btnSkip")
        ' The wait ends after at least three batches, once the selection has reached the end of
        ' the content. Either condition alone could still be met in the middle of the run.
        Await Until(Function() statuses.Count >= 3 AndAlso Word().Selection.Start = Word().ActiveDocument.Content.End, 60000, "the end of the paper: " & String.Join(" | ", statuses))
        ' 25 paragraphs are split 11 + 11 + 3. Each 11-paragraph batch reports the same size, and
        ' the last one holds the remainder.
        Check(String.Join(" | ", statuses) = "读取 11 段 962 字 | 读取 11 段 962 字 | 读取 3 段 262 字", "three batches: " & String.Join(" | ", statuses))
    End Function

    ' J10: the preview shows one edit, the edit is found and highlighted, and can be marked 不改.
    Private Async Function BrowseEdits(phase As Integer) As Task
        ' This case runs in whole-document mode, with Reply loaded directly and no request made.
        LoadReply(Reply)
        Click("btnNext")
        ' currentIndex counts from 0 but the status counts from 1. After one Next from the first
        ' edit, index 1 is shown as 第 2/3 条.
        Check(CInt(Fld("currentIndex")) = 1 AndAlso Status() = "第 2/3 条", "second edit: " & Status())
        Check(Live().Contains("『参数及分子量对材』"), "second edit highlighted in the paper")
        ' The second reply line is marked 〖需核〗, so its preview must carry the verify badge.
        Check(CStr(CObj(C("web1")).DocumentText).Contains("badge badge-verify"), "an edit to be checked has the verify badge")
        Click("btnPrev")
        Check(Live().Contains("『材料的粘度适中，』") AndAlso Not Live().Contains("『参数及分子量对材』"), "only the first edit highlighted")
        ' Ticking the box changes the decision of the edit being shown. After Prev, that edit is
        ' edit 0.
        Click("chkNotToReplace")
        Check(Edits()(0)("decision") = "不改", "marked 不改")
        Await Task.CompletedTask
    End Function

    ' J11: all edits are applied with track changes, highlights and comments, then the report,
    ' logs and saved copy are written and the dictionary corrects the rest.
    Private Async Function ApplyAllEdits(phase As Integer) As Task
        ' A fourth edit is added whose found text is not in the paper. It must be left out of the
        ' report, while the three that are found are applied.
        LoadReply(Reply & vbLf & "4.【不在文中的句子】→【不在『本』文中的句子】。理由：用词。决定：〖改〗。建议：〖不核〗。")
        Click("btnReplaceAll")
        Dim paper As String = Live()
        Check(paper.Contains("材料的『黏度』适中") AndAlso paper.Contains("溶液『pH』需控制"), "edits applied: " & paper)
        ' The expected comment text is matched exactly: the author tag, the replacement, the
        ' modification with the 『』 marks removed from the replacement, the reason, and the 需核
        ' suggestion.
        Check(paper.Contains("【批注】林智编V1.78V1.78｜参数及相对分子质量对材｜『修改：【参数及分子量对材】→【参数及相对分子质量对材】』 『 理由：术语规范。』 『 建议：『需核』』"), "coloured comment")
        Check(paper.Contains("【批注】" & Environment.UserName & "｜｜温馨提示"), "first note at the start")
        ' Only the text before the first comment counts as the body. The comment texts themselves
        ' quote the original wording, so they are excluded from this check.
        Dim body As String = paper.Substring(0, paper.IndexOf("【批注】"))
        Check(body.Contains("其他工艺参数") AndAlso Not body.Contains("粘度") AndAlso Not body.Contains("亟需"), "dictionary corrections")
        Check(Word().ActiveDocument.TrackRevisions, "track changes on")
        Dim dir As String = Path.GetDirectoryName(DocPath)
        Check(File.Exists(Path.Combine(dir, "AI修改：论文.txt")), "saved as AI修改")
        ' Single() expects exactly one report file to match the pattern in the paper's folder.
        Dim report As String = File.ReadAllText(Directory.GetFiles(dir, "审改报告：*.htm").Single())
        Check(report.Contains("before:""材料的粘度适中，""") AndAlso report.Contains("<span class=""mod-highlight"">黏度</span>"), "report items")
        ' {no:3, shows that the report numbers the three edits that were found, with the missing
        ' fourth left out.
        Check(Not report.Contains("不在文中的句子") AndAlso report.Contains("{no:3,"), "an edit not in the paper is not reported")
        ' The edit log's name carries today's date in yyyy-MM-dd form. Its entry shows the
        ' replacement with the 『』 marks removed.
        Check(File.ReadAllText(Path.Combine(Application.StartupPath, "【林智编】审改报告[" & Date.Now.ToString("yyyy-MM-dd") & "].txt")).Contains("【材料的粘度适中，】→【材料的黏度适中，】"), "edit log")
        Await Task.CompletedTask
    End Function

    ' J12: only the edits inside the selection are applied; declined ones go to the log.
    Private Async Function ApplyEditsInSelection(phase As Integer) As Task
        ' The fourth reply line is marked 〖不改〗. It must be written to the declined log, not
        ' applied.
        LoadReply(Reply & vbLf & "4.【2 实验】→【2 『试验』】。理由：用词。决定：〖不改〗。建议：〖不核〗。")
        Edits().Add(New Dictionary(Of String, String) From {{"findText", "取5mL"}, {"replacedText", "取『5 mL』"}, {"editReason", "单位"}, {"decision", "不改"}, {"suggest", "不核"}})
        Dim text As String = Word().ActiveDocument.Content.Text
        Dim para As Integer = text.IndexOf("2008-2012")
        Edits().Add(New Dictionary(Of String, String) From {{"findText", "的"}, {"replacedText", "之"}, {"editReason", "文言"}, {"decision", "改"}, {"suggest", "需核"}})
        ' The selection runs from the start of the paragraph containing 2008-2012 through its
        ' paragraph mark (vbCr + 1). Only edits whose text falls inside it may be applied.
        Word().Selection.SetRange(para, text.IndexOf(vbCr, para) + 1)
        Word().ActiveDocument.TrackRevisions = True
        ' The log's length is taken before the click. Substring(logged) then reads only what this
        ' apply wrote.
        Dim log As String = CStr(Fld("logFilePath")), logged As Integer = File.ReadAllText(log).Length
        Click("btnPasteToDoc")
        Check(Word().ActiveDocument.TrackRevisions, "track changes, already on, stay on")
        ' The expected rate is 1/5 = 20%, figured from the edits this apply counts.
        Check(File.ReadAllText(log).Substring(logged).Contains("需核率：1/5 = 20%"), "an edit found twice counts once in the review rate: " & File.ReadAllText(log).Substring(logged))
        Dim paper As String = Live()
        ' 的 is replaced by 之 inside the selected paragraph, so 的含量 must be gone there. The edits
        ' outside the selection must keep their original text.
        Check(paper.Contains("溶液『pH』需控制") AndAlso Not paper.Contains("的含量"), "edits inside the selection applied")
        Check(paper.Contains("材料的粘度适中") AndAlso paper.Contains("分子量"), "edits outside untouched")
        Dim declined As String = File.ReadAllText(Path.Combine(Application.StartupPath, "【林智编】不改记录[270101].txt"))
        Check(declined.Contains("【取5mL】不能改为【取『5 mL』】"), "declined log")
        Await Task.CompletedTask
    End Function

    ' J14: format revision of the paragraph at the cursor.
    Private Async Function ReviseCurrentParagraph(phase As Integer) As Task
        Dim text As String = Word().ActiveDocument.Content.Text
        ' The cursor is placed 3 characters into 2008-2012, so the paragraph it is in is the one
        ' revised.
        Word().Selection.SetRange(text.IndexOf("2008-2012") + 3, text.IndexOf("2008-2012") + 3)
        Click("btnReviseFromCursor")
        Dim paper As String = Live()
        Check(paper.Contains("2008—2012"), "year range dash: " & paper)
        Check(paper.Contains("『CO┌2┐』与『Fe└3+┘』") AndAlso paper.Contains("『SO┌4┐└2-┘』"), "chemical sub/superscripts")
        Check(paper.Contains("└[1]┘"), "citation superscript")
        Check(paper.Contains("取5mL"), "other paragraphs untouched")
        Await Task.CompletedTask
    End Function

    ' J14: format revision of the whole paper, references included.
    Private Async Function ReviseWholeDocument(phase As Integer) As Task
        ' The whole-paper revision ends with the message 格式修订已完成。, and the test waits for that
        ' message. Before it, a separate notice must say that the references are being revised.
        Click("btnProof")
        Await Until(Function() Messages.Contains("格式修订已完成。"), 30000, "the revision's end")
        Dim paper As String = Live()
        Check(Messages.Any(Function(m) m.StartsWith("现在开始修订参考文献")), "references notice")
        ' 『 』 marks a space inserted between a number and its unit.
        Check(paper.Contains("取5『 』mL") AndAlso paper.Contains("反应2『 』h"), "number–unit spaces")
        Check(paper.Contains("[1] WANG JJ,YANG JL,TANG YJ,et al. Size"), "reference format")
    End Function

    ' J15
    Private Async Function ClearHighlightsAndComments(phase As Integer) As Task
        Dim doc As Object = Word().ActiveDocument
        ' A highlight (colour index 7) and a comment are added to the first 6 characters, so the
        ' clear has something of each kind to remove.
        doc.Range(0, 6).HighlightColorIndex = 7
        doc.Comments.Add(doc.Range(0, 6), "请核对")
        Click("btnClear")
        ' Afterwards the whole document must report a highlight index of 0 and no comments.
        Check(doc.Comments.Count = 0 AndAlso doc.Content.HighlightColorIndex = 0, "highlights and comments cleared")
        Check(Not Live().Contains("『") AndAlso Not Live().Contains("【批注】"), "the paper shows none")
        Await Task.CompletedTask
    End Function

    ' J17: a click on a line of the note box takes that edit up.
    Private Async Function NoteLineIsTakenUp(phase As Integer) As Task
        ' Manual input is switched on before the reply is loaded.
        Click("chkManualInput")
        LoadReply(Reply)
        Dim box As RichTextBox = CType(C("rtbNote1"), RichTextBox)
        ' The short pauses let the note box lay out and scroll before character positions are
        ' turned into screen points.
        Await Task.Delay(300)
        Dim inFind As Integer = box.Text.IndexOf("PH值需控制")
        box.Select(inFind, 0)
        box.ScrollToCaret()
        Await Task.Delay(300)
        ' The mouse is moved to 2 pixels inside the glyph at the start of PH值需控制, so the click
        ' lands on the third reply line.
        Cursor.Position = box.PointToScreen(box.GetPositionFromCharIndex(inFind) + New Size(2, 2))
        Await Task.Delay(300)
        Click(box)
        ' The third line takes up edit index 2, which is shown as 第 3/3 条.
        Check(CInt(Fld("currentIndex")) = 2 AndAlso Status() = "第 3/3 条", "third edit taken up: " & Status())
        Check(Live().Contains("『溶液PH值需控制』"), "and found in the paper")
    End Function

    ' J21: Enter in the compact view's replacement box loads the cursor paragraph while the box is
    ' empty; with a corrected text in it, Enter puts that text into the paper in its place.
    Private Async Function EnterPutsTheReplacementInThePaper(phase As Integer) As Task
        ' All status changes are recorded, because 已替换 may be overwritten before the check.
        Dim statuses As New List(Of String)
        AddHandler C("lblStatus").TextChanged, Sub() statuses.Add(Status())
        Click("ckbMinToMax")
        Dim at As Integer = Word().ActiveDocument.Content.Text.IndexOf("取5mL")
        Word().Selection.SetRange(at + 2, at + 2)
        Dim box As Control = C("rtbReplace1")
        Dim onKey = GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        ' The first Enter, with the replacement box still empty, must load the paragraph at the
        ' cursor into rtbSentence1.
        onKey.Invoke(box, {New KeyEventArgs(Keys.Enter)})
        Check(C("rtbSentence1").Text.StartsWith("取5mL电解液"), "the cursor paragraph loaded: " & C("rtbSentence1").Text)
        ' With text in the box, the second Enter must put that text into the paper in place of the
        ' whole paragraph.
        box.Text = "Take 5 mL of the electrolyte."
        ' Only the log text added after this point is checked.
        Dim log As String = CStr(Fld("logFilePath")), logged As Integer = File.ReadAllText(log).Length
        onKey.Invoke(box, {New KeyEventArgs(Keys.Enter)})
        Dim entry As String = File.ReadAllText(log).Substring(logged)
        ' Splitting on 。理由：替换 gives 2 parts only when the replacement was logged exactly once.
        Check(entry.Split({"。理由：替换"}, StringSplitOptions.None).Length = 2, "the replacement logged once: " & entry)
        Check(statuses.Contains("已替换"), "replaced: " & String.Join(" | ", statuses))
        ' The preceding heading, a line feed and then the replacement must appear together, with
        ' none of the old paragraph left.
        Check(Live().Contains("2 实验" & vbLf & "Take 5 mL of the electrolyte.") AndAlso Not Live().Contains("取5mL"), "the paper holds the replacement: " & Live())
        Await Task.Delay(500)
        Check(Form.Visible AndAlso C("btnReplace").Enabled, "the program runs on, ready for the next")
    End Function

    ' J16: the preview page of the edit shown is saved as a PNG.
    Private Async Function PreviewPageIsSavedAsPng(phase As Integer) As Task
        ' One Next makes the second edit the one previewed.
        LoadReply(Reply)
        Click("btnNext")
        Check(CObj(C("web1")).PlainText.Contains("修改：参数及相对分子质量对材"), "preview of the second edit")
        ' The PNG's path is set in SaveAs before the save is clicked.
        SaveAs = Path.Combine(Path.GetDirectoryName(DocPath), "preview.png")
        Click("btnSaveWebPage")
        Await Until(Function() Status() = "保存成功", 20000, "the PNG")
        ' The bitmap is opened in a Using block, so the file is released when the checks finish.
        Using png As New Bitmap(SaveAs)
            Check(png.Size = C("web1").Size, "the page's size")
            ' The page counts as drawn if any pixel has a brightness below 0.5. A blank white
            ' capture would fail.
            Dim inked As Boolean = Enumerable.Range(0, png.Width).Any(Function(x) Enumerable.Range(0, png.Height).Any(Function(y) png.GetPixel(x, y).GetBrightness() < 0.5))
            Check(inked, "the page's text is in the picture")
        End Using
        ' After saving, the button must be visible again and web1 back at a height of 150.
        Check(C("btnSaveWebPage").Visible AndAlso C("web1").Height = 150, "layout restored")
    End Function

    ' J18: without a document the program waits, and connects once one is open.
    Private Async Function WaitsForADocument(phase As Integer) As Task
        ' The status may already have moved on, so the check also accepts a state with no document
        ' connected.
        Check(Status() = "等待 Word 或 WPS 加载文档。" OrElse Fld("currentDoc") Is Nothing, "waiting")
        Check(CType(Fld("Timer1"), Timer).Enabled, "retry timer on")
        Await Task.Delay(2500)
        Check(Fld("currentDoc") Is Nothing AndAlso CType(Fld("Timer1"), Timer).Enabled, "still waiting with no document")
        ' Setting the variable opens a document. The retry timer must find it within 6000, then
        ' switch itself off.
        Environment.SetEnvironmentVariable("WORD_STANDIN_DOC", DocPath)
        Await Until(Function() Fld("currentDoc") IsNot Nothing, 6000, "the connection")
        Check(Status() = "已连接到 Word。" AndAlso Not CType(Fld("Timer1"), Timer).Enabled, "connected, timer off")
    End Function

    ' J19: the batch monitor shows the share done.
    Private Async Function BatchProgressIsShown(phase As Integer) As Task
        ' Three pieces with a current batch of 1, and one matching reply line in each box, must
        ' show 67% within 8000.
        SetFld("PiecesTotal", 3)
        SetFld("currentBatch", 1)
        C("rtb1").Text = "1.【a】→【b】"
        C("rtb2").Text = "1.【a】→【b】"
        Await Until(Function() C("lblProgress").Text = "进度：67%", 8000, "progress: " & C("lblProgress").Text)
    End Function

    ' J20: the update service is absent, so no notice comes; a notice flashes and then settles, and
    ' only an http(s) download link is opened.
    Private Async Function UpdateNotice(phase As Integer) As Task
        Await Task.Delay(1000)
        Check(Not C("lblUpdateNotify").Visible, "no notice without the update service")
        ' A file URL stands for any link that is not http(s). Clicking the notice must refuse it
        ' without stopping the flashing.
        SetFld("updateDownloadUrl", "file:///etc/passwd")
        Dim flash As Timer = CType(Fld("TimerNotifyFlash"), Timer)
        ' The flash timer is started by hand, because no update notice arrives while the update
        ' service is absent.
        flash.Enabled = True
        Click("lblUpdateNotify")
        Check(Status() = "下载链接无效" AndAlso flash.Enabled, "a non-web link is refused")
        ' The flashing must stop on its own within 10000. The label then settles on a transparent
        ' background.
        Await Until(Function() Not flash.Enabled, 10000, "the flashing to end")
        Check(C("lblUpdateNotify").BackColor = Color.Transparent, "settled")
    End Function

    ' The licence check stays in force: with the trial used up nothing is reviewed.
    Private Async Function ExhaustedTrialStopsTheReview(phase As Integer) As Task
        ' With -1 uses left, btnStart must be refused with the trial-used-up message, and the
        ' settings form must open.
        SetGlob("leftTryN", -1)
        Click("btnStart")
        Check(Messages.Contains("试用次数已用完，请获取正式版") AndAlso Application.OpenForms.OfType(Of Form2)().Any(), "refused and settings shown")
        ' At 0 uses left, btnSkip at the start of the paper must also refuse, with a different
        ' message. Nothing may be streamed into the AI message box.
        SetGlob("leftTryN", 0)
        Word().Selection.SetRange(0, 0)
        Click("btnSkip")
        Await Task.Delay(500)
        Check(Messages.Any(Function(m) m.Contains("程序试用次数已用尽")) AndAlso C("rtbAImsgs").Text = "", "batch review refused")
        Check(Edits().Count = 0, "no edits")
    End Function

    ' The reply parser keeps only well-formed edits that change something.
    Private Async Function ReplyParsingRules(phase As Integer) As Task
        LoadReply("1.【其它条件】→【『其他』条件】。理由：用词。决定：〖改〗。建议：〖不核〗。" & vbLf &
                  "2.【保持不变】→【保持不变】。理由：无。决定：〖改〗。建议：〖不核〗。" & vbLf &
                  "3.【粘度适中】→【黏度适中】。理由：术语。决定：〖不改〗。建议：〖不核〗。" & vbLf &
                  "4.【CO2含量】→【CO₂含量】。理由：下标。决定：〖改〗。建议：〖不核〗。" & vbLf &
                  "5.【锂 电池】→【锂离子电池】。理由：术语。决定：〖改〗。建议：〖需核〗。" & vbLf &
                  "6.【A】→【B】→【C】。理由：两个箭头。决定：〖改〗。建议：〖不核〗。" & vbLf &
                  "7.【分子量】→【相对分子质量】。理由：术语。建议：〖需核〗。" & vbLf &
                  "8.【摘要：本文】→【摘要本文】。理由：摘要后删除冒号。决定：〖改〗。建议：〖不核〗。")
        ' The message lists the kept found texts, so a failure shows which lines got through.
        Check(Edits().Count = 2, "two kept: " & String.Join(";", Edits().Select(Function(e) e("findText"))))
        Check(Edits()(0)("findText") = "其它条件" AndAlso Edits()(0)("replacedText") = "『其他』条件" AndAlso Edits()(0)("editReason") = "用词。", "well-formed edit")
        Check(Edits()(1)("findText") = "分子量" AndAlso Edits()(1)("decision") = "改" AndAlso Edits()(1)("suggest") = "需核", "missing decision counts as 改")
        Dim note As String = C("rtbNote1").Text
        Check(note.StartsWith("1.【其它条件】→【『其他』条件】。理由：用词。决定：〖改〗。建议：〖不核〗。") AndAlso note.Contains("决定：〖改〗。建议：〖需核〗。"), "note box rewritten with the kept edits, each with its suggestion: " & note)
        Await Task.CompletedTask
    End Function

    ' The text rules under the review: ion formulas, difference marks, reply repair, the
    ' registration's JSON, a reply line without a decision, and edits left as they are.
    Private Async Function TextRules(phase As Integer) As Task
        ' Members of the program that the forms do not expose are reached by reflection. The
        ' private shared helpers on RegisterHelper need NonPublic Or Static.
        Dim asm = GetType(TorviFenEditor).Assembly
        Dim module1 As Type = asm.GetType("BelbeRia.Module1")
        Check(CStr(module1.GetMethod("AutoFormatChemicalFormula").Invoke(Nothing, {"亚硝酸根NO2-"})) = "亚硝酸根NO┌2┐└-┘", "nitrite keeps its subscript")
        Check(CStr(module1.GetMethod("AddHighlightByCompare").Invoke(Nothing, {"abc", "abbc"})) = "a『bbc』", "an inserted repeat is marked")
        ' An unclosed brace, or a bracket that closes before it opens, must give an empty string
        ' from TryFixJson.
        Check(CStr(Run("TryFixJson", "{""a"":1")) = "" AndAlso CStr(Run("TryFixJson", "x)y(z")) = "", "unmatched braces or brackets give an empty string")
        Dim register As Type = asm.GetType("BelbeRia.RegisterHelper")
        Dim escape = register.GetMethod("EscapeJson", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Check(CStr(escape.Invoke(Nothing, {"中文" & vbTab & "期刊"})) = "中文\u0009期刊", "a tab is escaped in the registration")
        Dim extract = register.GetMethod("ExtractStringValue", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Check(CStr(extract.Invoke(Nothing, {"{""message"":""邮箱\""a\""已注册\u3002"",""code"":1}", "message"})) = "邮箱""a""已注册。", "escaped quotes and unicode in a reply")
        C("rtbNote1").Text = "1.【分子量】→【相对分子质量】。理由：术语。"
        ' ExtractEdits, unlike ExtractEdits2, keeps a line without a decision and leaves its
        ' decision empty.
        Run("ExtractEdits")
        Check(Edits().Count = 1 AndAlso Edits()(0)("decision") = "", "a line without a decision is kept")
        C("rtbSentence1").Text = "The viscosity is fine, the viscosity stable."
        Edits().Clear()
        ' A decision of 待定, neither 改 nor 不改, must leave both occurrences of viscosity unchanged
        ' when ApplyEdits runs.
        Edits().Add(New Dictionary(Of String, String) From {{"findText", "viscosity"}, {"replacedText", "v"}, {"decision", "待定"}, {"suggest", "需核"}, {"HLText", ""}})
        Run("ApplyEdits")
        Check(C("rtbReplace1").Text.StartsWith("The viscosity is fine, the viscosity stable."), "an undecided edit leaves the text as it is")
        Await Task.CompletedTask
    End Function

    ' The paper's abstract, keywords and section headings are found paragraph by paragraph.
    Private Async Function PaperInfoIsReadByParagraph(phase As Integer) As Task
        Run("ExtractTitles")
        Run("ExtractAbstracts")
        Run("ExtractKeywords")
        ' sectionTitles is reset before ExtractSectionTitles, so the check sees only the headings
        ' found by this call.
        SetFld("sectionTitles", New List(Of String))
        Run("ExtractSectionTitles")
        Check(CStr(Fld("chineseTitle")) = "锂离子电池正极材料的制备与性能研究", "title: " & CStr(Fld("chineseTitle")))
        Check(CStr(Fld("chineseAbstract")).StartsWith("本文研究了") AndAlso CStr(Fld("chineseKeywords")) = "锂离子电池；正极材料；磷酸铁锂", "abstract and keywords")
        Check(String.Join("|", CType(Fld("sectionTitles"), List(Of String))) = "1 引言|2 实验|3 结论", "section headings: " & String.Join("|", CType(Fld("sectionTitles"), List(Of String))))
        Await Task.CompletedTask
    End Function

    ' Each edit's replacement is highlighted and commented inside the selected passage only.
    Private Async Function ReplacementsAreHighlightedInTheSelection(phase As Integer) As Task
        ' These edits carry replacedText but no findText. HighlightReplaced has to find the
        ' replacement text itself in the paper.
        Edits().Clear()
        Edits().Add(New Dictionary(Of String, String) From {{"replacedText", "的"}, {"editReason", "用词"}, {"decision", "改"}})
        Edits().Add(New Dictionary(Of String, String) From {{"replacedText", "电解液"}, {"editReason", "术语"}, {"decision", "改"}})
        Dim text As String = Word().ActiveDocument.Content.Text
        Dim para As Integer = text.IndexOf("2008-2012")
        ' The selection is the paragraph with 2008-2012, through its paragraph mark. Occurrences
        ' of 的 and 电解液 in later paragraphs must stay unmarked.
        Word().Selection.SetRange(para, text.IndexOf(vbCr, para) + 1)
        Run("HighlightReplaced")
        Dim paper As String = Live()
        Check(paper.Contains("『电解液』中") AndAlso paper.Contains("『的』含量"), "both edits highlighted in the passage: " & paper)
        ' 该材料的粘度 and 取5mL电解液 lie outside the selection. They must appear without 『』 marks.
        Check(paper.Contains("该材料的粘度") AndAlso paper.Contains("取5mL电解液"), "nothing after the passage: " & paper)
        Await Task.CompletedTask
    End Function
End Module
