' Drives a running Word or WPS instance through late-bound COM from this form: it highlights and
' comments replaced text, narrows edit pairs to the part that changed, superscripts citation
' markers and revises paragraphs one at a time or across the whole document. The edits list links
' TrimEditsAdv, which rewrites each entry's findText and replacedText, to HighlightReplaced, which
' searches for replacedText. Startup sets the window topmost, restores role and zoom from saved
' settings, and checks the DeepSeek key on a background task that reports back on the UI thread.
' Paragraph revision from the cursor is blocked for unlicensed users with no trials left.
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization

Partial Public Class TorviFenEditor
    Inherits Form

    ''' <summary>
    ''' Attaches to Word first and falls back to WPS. For each edit it marks every case-insensitive
    ''' match of the trimmed replacedText inside the selected passage: each hit is highlighted,
    ''' selected and given a comment made from editReason and decision.
    ''' </summary>
    Public Sub HighlightReplaced()
        Dim app = Nothing

        Try
            app = Marshal.GetActiveObject("Word.Application")
        Catch
            Try
                app = Marshal.GetActiveObject("Kwps.Application")   ' ★ 兼容 WPS

            Catch
                MsgBox("请先打开 Word 或 WPS 并加载文档。", MsgBoxStyle.Exclamation)
                Return
            End Try
        End Try


        If app.Documents.Count = 0 Then
            MsgBox("当前没有打开的文档。", MsgBoxStyle.Exclamation)
            Return
        End If

        Dim sel = app.Selection

        ' 先检查是否选中了文本
        If sel.Range.Text.Trim = "" Then
            MsgBox("请先选中要处理的部分文本。", MsgBoxStyle.Exclamation)
            Return
        End If

        ' The passage is kept apart from the selection, which Select moves to each hit.
        Dim selectedRange = sel.Range.Duplicate
        ' Each edit must have the replacedText, editReason and decision keys.
        For Each edit In edits
            Dim replacedText = edit("replacedText").Trim()
            Dim editReason = edit("editReason")
            Dim decision = edit("decision")

            ' Each edit gets a fresh copy, so one edit's search never shifts where the next edit
            ' starts.
            Dim keywordRange = selectedRange.Duplicate
            With keywordRange.Find
                .ClearFormatting()
                .Text = replacedText
                .Replacement.Text = ""
                .Forward = True
                ' Wrap 0 stops Find at the end instead of wrapping to the document start, so
                ' earlier hits are never found again.
                .Wrap = 0
                .Format = False
                .MatchCase = False
                .Execute()
            End With

            ' After the first hit the search runs on from a collapsed range to the document's end,
            ' so a hit past the passage ends the loop.
            While keywordRange.Find.Found AndAlso keywordRange.InRange(selectedRange)
                keywordRange = keywordRange.Find.Parent
                keywordRange.HighlightColorIndex = 7
                keywordRange.Select()

                ' 自动添加批注
                Dim commentText As String = "修改理由：" & editReason & vbCrLf & "决定：" & decision


                ' A failed comment insert is ignored, so the hit stays highlighted and the
                ' remaining hits and edits are still processed.
                Try
                    app.ActiveDocument.Comments.Add(keywordRange, commentText)
                Catch
                    ' 出错时忽略
                End Try

                ' The range collapses to the end of the hit, so the next Execute searches after it instead
                ' of finding the same text again.
                keywordRange.Collapse(wdCollapseEnd)
                keywordRange.Find.Execute()
            End While
        Next

        ' This message also appears when no edit matched anything.
        MsgBox("已高亮全部替换位置并完成批注。", MsgBoxStyle.Information)
    End Sub

    Private Sub btnPasteToDoc_Click(sender As Object, e As EventArgs) Handles btnPasteToDoc.Click
        EditDoc3()
    End Sub

    ''' <summary>
    ''' Shrinks each edit pair to the differing span by removing a shared prefix and suffix, while
    ''' keeping at least four characters of each string as context; the results overwrite the same
    ''' entry. Example: "abcdefXghij" to "abcdefYghij" becomes "Xghi" to "Yghi". A later
    ''' HighlightReplaced then looks for this shorter text.
    ''' </summary>
    Sub TrimEditsAdv()
        For i As Integer = 0 To edits.Count - 1
            Dim edit = edits(i)
            Dim findText As String = edit("findText")
            Dim replaceText As String = edit("replacedText")

            ' Pairs containing a space are left whole.
            If findText.Contains(" ") OrElse replaceText.Contains(" ") Then
                Continue For ' 不处理包含空格的
            End If

            Dim prefixLen As Integer = 0
            ' The prefix stops at the first mismatch or while four characters still remain in the
            ' shorter string. In the example it stops at 6, on X against Y.
            While prefixLen < findText.Length - 4 AndAlso prefixLen < replaceText.Length - 4 AndAlso findText(prefixLen) = replaceText(prefixLen)
                prefixLen += 1
            End While

            Dim suffixLen As Integer = 0
            ' The suffix limit subtracts the prefix, so the middle keeps at least four characters.
            ' In the example the limit is 11-6-4=1, so only "j" is dropped.
            While suffixLen < findText.Length - prefixLen - 4 AndAlso suffixLen < replaceText.Length - prefixLen - 4 AndAlso
               findText(findText.Length - 1 - suffixLen) = replaceText(replaceText.Length - 1 - suffixLen)
                suffixLen += 1
            End While

            ' Strings of four characters or fewer pass through unchanged, because neither loop
            ' runs.
            Dim newFind = findText.Substring(prefixLen, findText.Length - prefixLen - suffixLen)
            Dim newReplace = replaceText.Substring(prefixLen, replaceText.Length - prefixLen - suffixLen)
            If newFind.Length = 0 AndAlso prefixLen > 0 Then
                newFind = findText.Substring(Math.Max(0, prefixLen - 1), 2)
            End If

            If newReplace.Length = 0 AndAlso prefixLen > 0 Then
                newReplace = replaceText.Substring(Math.Max(0, prefixLen - 1), 2)
            End If
            edit("findText") = newFind
            edit("replacedText") = newReplace
        Next
    End Sub

    ' 将参考文献序号设为上标（适用于 Word 和 WPS）
    Private Sub SetReferenceSuperscript(sel As Object)
        ' Text that starts with a marker such as [12] is taken as a reference-list entry and left
        ' unformatted.
        Dim selText As String = sel.Text
        If Regex.IsMatch(selText.TrimStart(), "^\[\d+\]") Then
            Exit Sub
        End If

        ' Matches bracketed digits, commas and hyphens, such as [3], [1,4] and [2-5], including
        ' the brackets.
        Dim refs As MatchCollection = Regex.Matches(selText, "\[([\d,\-]+)\]")
        ' Superscripting changes no characters, so each match index stays valid in either order.
        For i As Integer = refs.Count - 1 To 0 Step -1
            Dim m As Match = refs(i)

            ' 使用 sel.Start 偏移，不依赖 sel.Find
            Dim r = sel.Document.Range(sel.Start + m.Index, sel.Start + m.Index + m.Length)
            ' The match offset from sel.Text is added to sel.Start, which assumes each character
            ' of the text is one document position.
            r.Font.Superscript = True
        Next
    End Sub

    Private Sub btnReviseFromCursor_Click(sender As Object, e As EventArgs) Handles btnReviseFromCursor.Click
        If Not isAuthored Then
            ' Licensed users and those with trials left go straight to revision. Others get the
            ' message and the settings form instead.
            If leftTryN <= 0 Then
                Me.Focus()
                MsgBox(GetDiskSerialNumber("C") & vbCrLf & TAEN & ":程序试用次数已用尽，请从程序【设置】菜单中申请序列号，输入序列号并更新后，可继续使用。", MsgBoxStyle.OkOnly, softNameEN + softVersion)
                setForm2()
                Form2.Show()
                Exit Sub
            End If
        End If

        ReviseCurrentParagraph()
    End Sub

    ''' <summary>
    ''' Attaches the same way as HighlightReplaced, passes the paragraph holding the start of the
    ''' selection to ProcessParagraph, and then brings the application forward with that paragraph
    ''' selected.
    ''' </summary>
    Private Sub ReviseCurrentParagraph()
        Dim app = Nothing
        Try
            app = Marshal.GetActiveObject("Word.Application")
        Catch
            Try
                app = Marshal.GetActiveObject("Kwps.Application")
            Catch
                Me.Focus()
                MsgBox("请先打开 Word 或 WPS 并加载文档。", MsgBoxStyle.Exclamation)
                Exit Sub
            End Try
        End Try
        If app.Documents.Count = 0 Then
            Me.Focus()
            MsgBox("当前没有打开的文档。", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        Dim sel = app.Selection
        Dim doc = app.ActiveDocument
        ' 获取当前段落
        Dim currentPara = sel.Paragraphs(1)
        If currentPara IsNot Nothing Then
            ' 获取段落的 Range 对象
            Dim paraRange = currentPara.Range
            ProcessParagraph(paraRange)
            app.Visible = True            ' Word 会到前台
            app.Activate()                ' Word 窗口激活
            paraRange.Select()            ' 选中当前段落
        End If
    End Sub

    ' 修订整篇文档
    Private Sub ReviseAll()
        ' Walks the paragraphs from the first by Next. Each one is processed, and Word is brought
        ' forward with it selected, so the user can follow the progress.
        Dim app = Nothing
        Try
            app = Marshal.GetActiveObject("Word.Application")
        Catch
            Try
                app = Marshal.GetActiveObject("Kwps.Application")
            Catch
                Me.Focus()
                MsgBox("请先打开 Word 或 WPS 并加载文档。", MsgBoxStyle.Exclamation)
                Exit Sub
            End Try
        End Try
        If app.Documents.Count = 0 Then
            Me.Focus()
            MsgBox("当前没有打开的文档。", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        Dim sel = app.Selection
        Dim doc = app.ActiveDocument

        Dim para = doc.Paragraphs(1) ' 起始段落
        While para IsNot Nothing
            Dim paraRange = para.Range
            ProcessParagraph(paraRange)
            app.Visible = True            ' Word 会到前台
            app.Activate()                ' Word 窗口激活
            paraRange.Select()
            ' Next gives Nothing after the last paragraph, which ends the loop. An exception from
            ' Next also ends it.
            Try
                para = para.Next
            Catch
                Exit While
            End Try
            ' The pause blocks the calling thread for 200 ms per paragraph, so 300 paragraphs add
            ' at least 60 seconds.
            Threading.Thread.Sleep(200)
        End While

        Me.Focus()
        MsgBox("格式修订已完成。", MsgBoxStyle.Information)
    End Sub


    ''' <summary>
    ''' The order matters: licensing state is read before the status text that reports it, and
    ''' changeRole runs after InitializeSettings. The update check and the API test start last.
    ''' </summary>
    Private Sub TorviFenEditor_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' 设置窗口为最顶层
        SetWindowPos(Me.Handle, New IntPtr(-1), 0, 0, 0, 0, &H13)
        WebTime.Navigate("https://time.example/AI/datetime.htm")
        ToolTip1.OwnerDraw = True
        AddHandler ToolTip1.Draw, AddressOf ToolTip1_Draw
        originalFontSize = Int(lblFontSize.Text)
        isAuthoredUser()
        ' An empty Affiliation opens FormDirection in addition to the main form.
        If Affiliation = "" Then
            FormDirection.Show()
        End If
        GetQuareraAPIKeyFromWeb()
        If isAuthored Then
            UpdateStatus("序列号将于" & ExpirationDate & "过期。", "DarkGray")
        Else

            UpdateStatus("剩余试用次数： " & leftTryN, "DarkGray")
        End If
        collectDocx()
        InitializeSettings()
        InitializeLogFile()
        Initialize_declined_LogFile()


        ' A missing value returns "0", which changeRole maps to Chinese.
        Dim cr = GetSetting("MyApp", "bin", "CurrentRole", 0)
        Call changeRole(cr)
        SetWebBrowserFeatures(11001)
        WriteIndexHtm()
        RecordAllOriginalInfoMethod()

        ' ===== 每次启动先把“显示比例”标签重置为 100% =====
        If lblZoom IsNot Nothing Then
            lblZoom.Text = "100%"
            lblZoom.Cursor = Cursors.Hand
            lblZoom.TextAlign = ContentAlignment.MiddleCenter
        End If
        ' ===== 启动时从注册表恢复上次缩放比例（仅允许 100/130/150），其余回退到 100% =====
        Dim saved = GetSetting("MyApp", "bin", "WindowZoom", "100")
        ' The zoom is whitelisted. "130" is kept, "120" parses but falls back to 100, and a
        ' non-number such as "abc" fails TryParse and also gets 100.
        Dim z As Integer = 100
        If Integer.TryParse(saved, z) Then
            Select Case z
                Case 100, 130, 150
                    ' 合法，保持
                Case Else
                    z = 100
            End Select
            SetZoomLevel(z)
        Else
            SetZoomLevel(100)
        End If

        lblProgress.Text = "已用次数：" & TAEN
        ckbMinToMax.Checked = My.Settings.IsMinForm
        ' The saved minimise preference is applied immediately at startup.
        If ckbMinToMax.Checked Then MinForm()
        CheckUpdateAsync()
        TestDeepSeekApiOnStartup()
    End Sub

    ''' <summary>
    ''' The request runs on a pool thread so startup is not blocked. Any failure, including an
    ''' exception, leads to one warning on the UI thread.
    ''' </summary>
    Private Sub TestDeepSeekApiOnStartup()
        Task.Run(Sub()
                     Dim ok = False
                     Try
                         ok = TestDeepSeekOnce()
                     Catch
                         ok = False
                     End Try

                     If Not ok Then
                         Dim Msg As Action =
                         Sub()
                             MsgBox("API key不可用，请前往DeepSeek官网开放平台查询是否欠费，充值后立即可用。",
                           MsgBoxStyle.Exclamation, softNameEN & softVersion)
                             Try
                                 Process.Start("https://platform.deepseek.com/")
                             Catch
                             End Try
                         End Sub
                         ' Invoke marshals the message box and the browser launch back onto the
                         ' form's thread.
                         Me.Invoke(Msg)
                     End If
                 End Sub)
    End Sub


    ''' <summary>
    ''' Sends the smallest chat request, with one "ping" message and a one-token answer, not
    ''' streamed, to apiUrl with apiKey. It returns True only for HTTP 200 with a JSON body
    ''' containing choices.
    ''' </summary>
    Private Function TestDeepSeekOnce() As Boolean
        Try
            ' The process-wide protocol is set to TLS 1.2 before the request is created.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            ' 最小请求体：只发一个 ping，max_tokens=1，走非流式
            Dim messages As New List(Of Dictionary(Of String, String))
            messages.Add(New Dictionary(Of String, String) From {
                {"role", "user"},
                {"content", "ping"}
            })
            Dim payload As New Dictionary(Of String, Object) From {
                {"model", "deepseek-chat"},
                {"messages", messages},
                {"temperature", 0},
                {"max_tokens", 1},
                {"stream", False}
            }

            Dim js As New JavaScriptSerializer()
            Dim jsonData As String = js.Serialize(payload)
            Dim bytes() As Byte = Encoding.UTF8.GetBytes(jsonData)

            Dim req As HttpWebRequest = CType(WebRequest.Create(apiUrl), HttpWebRequest)
            req.Method = "POST"
            req.ContentType = "application/json"
            req.Headers.Add("Authorization", "Bearer " & apiKey)
            req.Timeout = 15000            ' 总超时 15s
            req.ReadWriteTimeout = 15000
            req.ContentLength = bytes.Length

            Using s = req.GetRequestStream()
                s.Write(bytes, 0, bytes.Length)
            End Using

            Using resp As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse)
                ' HttpWebRequest throws for error status codes, so most failures reach the Catch
                ' rather than this check.
                If resp.StatusCode <> HttpStatusCode.OK Then Return False
                Using sr As New StreamReader(resp.GetResponseStream())
                    Dim body = sr.ReadToEnd()
                    Dim obj As Dictionary(Of String, Object) = js.Deserialize(Of Dictionary(Of String, Object))(body)
                    ' 有 choices 字段即认为鉴权与路由可用
                    Return Not obj Is Nothing AndAlso obj.ContainsKey("choices")
                End Using
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Any name other than the four known ones falls back to Chinese. The result sets the toggle
    ''' label, CurrentRole, the theme and systemPrompt.
    ''' </summary>
    Private Sub changeRole(RoleStr As String)
        Select Case RoleStr
            Case "English"
                lblRoleToggle.Text = "英"
            Case "SSCI"
                lblRoleToggle.Text = "社"
            Case "Chinese"
                lblRoleToggle.Text = "中"
            Case "Proof"
                lblRoleToggle.Text = "校"
            Case Else
                RoleStr = "Chinese"
                lblRoleToggle.Text = "中"
        End Select

        CurrentRole = [Enum].Parse(GetType(Role), RoleStr)
        Try
            CurrentRole = [Enum].Parse(GetType(Role), RoleStr)
        Catch ex As Exception
            CurrentRole = Role.Chinese ' 或其他默认值
        End Try

        ' Role value 0 gets CNTheme and English gets ENTheme; every other role, Proof included,
        ' gets SSCITheme.
        ApplyTheme(If(CurrentRole = 0, CNTheme, If(CurrentRole = Role.English, ENTheme, SSCITheme)))
        Samples = My.Settings("Samples")
        If Samples <> "" Then
            Samples = "\n\n##参考样例：\n" + Samples
        End If

        ' Saved samples are appended under a heading after the role's prompt; when there are none,
        ' the prompt is used alone.
        systemPrompt = GetSystemPromptByRole() + Samples
    End Sub

    ''' <summary>
    ''' Sets a hand cursor and a tooltip explaining that this button revises the formatting of the
    ''' current paragraph.
    ''' </summary>
    Private Sub btnReviseFromCursor_MouseHover(sender As Object, e As EventArgs) Handles btnReviseFromCursor.MouseHover
        btnReviseFromCursor.Cursor = Cursors.Hand
        SetToolTip("修订当前段落格式", btnReviseFromCursor)
    End Sub

    Private Sub lblSetting_Click(sender As Object, e As EventArgs) Handles lblSetting.Click
        setForm2()
        Form2.Show()
    End Sub
End Class
