' Shared helpers plus public module-level state that any code in the project can read or write:
' serial strings, Boolean flags, counters, dates and a fixed string table. The small helpers cut
' substrings out between markers, encode text as letter pairs and back, build minimal RTF and
' check e-mail shape. The document functions attach late-bound through COM to a running Word
' instance, falling back to WPS, and act on its active document. Each one releases the application
' object in Finally and reports the outcome as a status string instead of throwing, so callers can
' display the result directly.
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions

Module CommonFunctions
    ''' <summary>
    ''' Public module fields have no initialisation here; strings start as Nothing, Booleans as
    ''' False and Integers as 0 until some caller assigns them.
    ''' </summary>
    Public DiskSerial, UserSerial, Email, SerialNumber, LicenseSerial As String
    Public AuDataLab, AuSegCapacity, AuGITT, AuPseudoCap, AuthQdvEnabled, AuthSptEnabled, AuRotaSurf As Boolean
    ''' <summary>
    ''' Upper bounds are inclusive, so this is a 31 by 7 grid indexed 0–30 and 0–6.
    ''' </summary>
    Public JsonData(30, 6) As String
    ''' <summary>
    ''' Declared without a type or size, so it is an Object array that stays Nothing until ReDim or
    ''' assignment.
    ''' </summary>
    Public Disks()
    Public times, TotalTimes, leftTimes As Integer
    Public DeadLine, FirstDate As Date
    Public Authored, uAuthored As Boolean
    ''' <summary>
    ''' These names have no As clause, so each is typed Object.
    ''' </summary>
    Public AuthoredStr, lineK, lineB, ExpA, ExpB, Version
    Public vMaxMin() As String
    Public expAB() As String
    Public leftDays, note, JsonSlot0, JsonSlot1, JsonSlot2 As String
    ''' <summary>
    ''' MymachineC and GetVolumeInformation bind to the same ANSI kernel32 entry point under two
    ''' names.
    ''' </summary>
    Public Declare Function MymachineC Lib "kernel32" Alias "GetVolumeInformationA" (ByVal lpRootPathName As String, ByVal lpVolumeNameBuffer As String, ByVal nVolumeNameSize As Long, ByVal lpVolumeSerialNumber As Long, ByVal lpMaximumComponentLength As Long, ByVal lpFileSystemFlags As Long, ByVal lpFileSystemNameBuffer As String, ByVal nFileSystemNameSize As Long) As Long
    Public Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hWnd As Long, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Long) As Long
    Public Declare Function GetVolumeInformation Lib "kernel32" Alias "GetVolumeInformationA" (ByVal lpRootPathName As String, ByVal lpVolumeNameBuffer As String, ByVal nVolumeNameSize As Long, ByVal lpVolumeSerialNumber As Long, ByVal lpMaximumComponentLength As Long, ByVal lpFileSystemFlags As Long, ByVal lpFileSystemNameBuffer As String, ByVal nFileSystemNameSize As Long) As Long
    Public Declare Function GetDriveType Lib "kernel32" Alias "GetDriveTypeA" (ByVal lpRootPathName As String) As Long
    ''获取磁盘序列号
    Public Function GetDiskSerialNumber(ByVal driveLetter As String) As String
        Dim serialNumber As String = ""
        Try
            ' DriveType=3 limits the match to local fixed disks. Backslashes and quotes are
            ' escaped for the WQL string literal, and ":" is appended, so the caller passes a bare
            ' letter: "C" becomes DeviceID='C:'.
            Dim query As New Management.ManagementObjectSearcher("SELECT * FROM Win32_LogicalDisk WHERE DriveType=3 AND DeviceID='" & Replace(Replace(driveLetter, "\", "\\"), "'", "\'") & ":'")
            ' If several disks match, the last one read wins. No match, or any exception, leaves
            ' the value assigned so far, which is "" when nothing was read.
            For Each disk As Management.ManagementObject In query.Get()
                Dim deviceID As String = disk("DeviceID").ToString
                Dim tmp As String = disk("VolumeSerialNumber").ToString()
                serialNumber = tmp
            Next

        Catch ex As Management.ManagementException
            Console.WriteLine("WMI查询失败：" & ex.Message)
        Catch ex As Exception
            Console.WriteLine("获取磁盘信息时出错：" & ex.Message)
        End Try
        Return serialNumber
    End Function
    '获取中间值
    Public Function GetBetween(originalStr As String, startStr As String, endStr As String) As String

        ' A worked case: "a[xy]b" with "[" and "]" gives startInd 1. The end search starts at 2
        ' and finds 4, so the result is Substring(2, 4-1-1) = "xy". Either marker missing returns
        ' "".
        Dim startInd As Integer = originalStr.IndexOf(startStr)
        Dim endInd As Integer
        Dim ssInd As Integer
        Dim ssEndInd As Integer

        If startInd = -1 Then Return ""
        ' The end marker is searched only after the start marker, so an end marker that appears
        ' earlier in the string is ignored.
        endInd = originalStr.IndexOf(endStr, startInd + startStr.Length)
        If endInd = -1 Then Return ""
        ssInd = startInd + startStr.Length
        ssEndInd = endInd - startInd - startStr.Length
        Return originalStr.Substring(ssInd, ssEndInd)
    End Function

    ''获取时间戳后4为数字
    Public Function GetTimestampLast4Digits() As String
        ' Whole seconds since the Unix epoch in UTC; CLng rounds the fractional part.
        Dim timestamp As Long = CLng(DateTime.UtcNow.Subtract(New DateTime(1970, 1, 1)).TotalSeconds)
        ' Substring uses the unpadded length, so this keeps the last four characters, and leading
        ' zeros stay as text: a value ending in ...0123 gives "0123".
        Dim last4Digits As String = timestamp.ToString().PadLeft(4, "0"c).Substring(timestamp.ToString().Length - 4)
        Return last4Digits
    End Function

    ''获取[]中间内容
    Public Function GetBetween0(input As String, startBracket As String, endBracket As String) As String

        ' Unlike GetBetween, the delimiters are regex-escaped, the lazy group stops at the first
        ' closing delimiter, Singleline lets the match span line breaks, and the result is
        ' trimmed, so "[ a ]" gives "a".
        Dim pattern As String = System.Text.RegularExpressions.Regex.Escape(startBracket) & "(.*?)" & System.Text.RegularExpressions.Regex.Escape(endBracket)
        Dim regex As New Regex(pattern, RegexOptions.Singleline)

        Dim match As Match = regex.Match(input)
        If match.Success Then
            Return match.Groups(1).Value.Trim()
        Else
            Return String.Empty
        End If
    End Function
    Public Function IsValidEmail(email As String) As Boolean
        If String.IsNullOrWhiteSpace(email) Then Return False

        Dim pattern As String = "^[^@\s]+@[^@\s]+\.[^@\s]+$"
        Return Regex.IsMatch(email, pattern)
    End Function
    ' 将 RichTextBox 转为 RTF 字符串
    Public Function GetRtfFromRichTextBox(richTextBox As RichTextBox) As String
        ' 富文本框数据处理

        Dim rtfString As String
        Dim textString As String
        textString = richTextBox.Text
        textString = textString.Replace(Environment.NewLine, "").Replace(vbCrLf, "").Replace(vbLf, "").Replace(vbCr, "")
        rtfString = richTextBox.Rtf

        Return rtfString
    End Function
    ''转换为字母乱码
    Public Function EncryptToAlpha(ByRef text As String) As String
        ' Each character code is split into two 4-bit halves mapped to letters, so the output is
        ' twice as long. For example "A" is 65, which splits into 4 and 1 and gives "EB". The A–P
        ' mapping holds for codes 0–255.
        Dim result As String = ""
        For i As Integer = 1 To Len(text)
            Dim code As Integer = Asc(Mid(text, i, 1))
            Dim high As Integer = code \ 16  ' 高4位（0-15，对应0-F）
            Dim low As Integer = code Mod 16  ' 低4位（0-15，对应0-F）
            ' 每个4位值转为A-P（0→A，1→B，...，15→P）
            result &= Chr(65 + high) & Chr(65 + low)
        Next
        Return result
    End Function
    ''字母乱码翻译

    Public Function DecryptFromAlpha(ByRef encryptedText As String) As String
        ' With Resume Next, a statement that fails, such as Chr on an out-of-range code, is
        ' skipped and the loop goes on with the next pair.
        On Error Resume Next
        Dim result As String = ""
        For i As Integer = 1 To Len(encryptedText) Step 2
            If i + 1 > Len(encryptedText) Then Exit For  ' 避免读取越界（如奇数长度时）
            ' 读取两位字母，转为4位二进制值
            Dim highChar As String = Mid(encryptedText, i, 1)
            Dim lowChar As String = Mid(encryptedText, i + 1, 1)
            Dim high As Integer = Asc(highChar) - Asc("A")  ' A-P→0-15
            Dim low As Integer = Asc(lowChar) - Asc("A")    ' A-P→0-15
            ' 组合为原始ASCII码
            Dim code As Integer = high * 16 + low
            result &= Chr(code)
        Next
        Return result
    End Function
    Public Function ContainsString(str1 As String, str2 As String) As Boolean
        ''判断两组string是否有匹配的
        If String.IsNullOrEmpty(str1) Or String.IsNullOrEmpty(str2) Then

            Return False
        Else
            ' String.Contains is ordinal and case-sensitive, so "Abc" does not contain "abc".
            Return str1.Contains(str2)
        End If
    End Function

    ''未来N天日期
    Public Function GetDateAfterDays(n As Integer) As Date
        ' Counts from local midnight today; a negative n gives a past date.
        Dim nextDate As Date = Date.Today.AddDays(n)
        Return nextDate
    End Function

    ''rtf格式包装

    Public Function RtfTransformor(textString As String) As String
        ' A one-font RTF header with a single paragraph. Only backslash and braces are escaped
        ' below; other characters and line breaks are inserted as they are.
        Dim rtfHeader As String = "{\rtf1\ansi\deff0{\fonttbl{\f0\fcharset0 Microsoft YaHei;}}\pard "
        Dim rtfString As String = ""
        Dim rtfFooter As String = "\par}"

        ' Backslashes must be escaped first; otherwise the backslashes added before braces would
        ' themselves be doubled.
        textString = textString.Replace("\", "\\")
        textString = textString.Replace("{", "\{")
        textString = textString.Replace("}", "\}")
        rtfString = rtfHeader & textString & rtfFooter

        Return rtfString
    End Function

    ' 统一的清除函数：清除批注和/或高亮
    ''' <summary>
    ''' 统一的清除函数：清除批注和/或高亮
    ''' </summary>
    ''' <param name="includeComments">是否清除批注</param>
    ''' <param name="includeHighlights">是否清除高亮</param>
    ''' <returns>操作结果信息</returns>
    Public Function ClearAllHighlightsAndComments(Optional includeComments As Boolean = True, Optional includeHighlights As Boolean = True) As String
        ' Word and WPS objects are held as Object so the same late-bound calls work against either
        ' application.
        Dim wordApp As Object = Nothing
        Dim wordDoc As Object = Nothing
        Dim sb As New System.Text.StringBuilder()
        Dim highlightClearedCount As Integer = 0
        Dim commentCount As Integer = 0
        Dim errorMessage As String = ""

        Try
            ' 1. 获取 Word/WPS 实例
            Try
                ' The Word ProgID is tried first, then WPS. An early Return still runs the outer
                ' Finally, where a Nothing wordApp is skipped.
                wordApp = Marshal.GetActiveObject("Word.Application")
            Catch
                Try
                    wordApp = Marshal.GetActiveObject("Kwps.Application")
                Catch
                    Return "错误：请先打开 Word 或 WPS 并加载文档。"
                End Try
            End Try

            ' OrElse keeps Documents from being touched when no application was obtained.
            If wordApp Is Nothing OrElse wordApp.Documents.Count = 0 Then
                Return "错误：当前没有打开的文档。"
            End If

            wordDoc = wordApp.ActiveDocument

            ' 2. 清除高亮
            If includeHighlights Then
                Try
                    ' 方法1：遍历所有段落，清除段落级高亮（最可靠）
                    Dim para As Object = wordDoc.Paragraphs(1)
                    While para IsNot Nothing
                        Try
                            Dim paraRange As Object = para.Range
                            If paraRange.HighlightColorIndex <> 0 Then
                                paraRange.HighlightColorIndex = 0 ' 0 = wdNoHighlight
                                highlightClearedCount += 1
                            End If
                        Catch
                            ' 忽略单个段落的错误
                        End Try
                        Try
                            para = para.Next
                        Catch
                            Exit While
                        End Try
                    End While

                    ' 方法2：使用Find/Replace批量清除所有高亮（更彻底）
                    Dim docContent As Object = wordDoc.Content
                    ' An empty Text with Highlight=True matches any highlighted run. The empty
                    ' replacement with Highlight=False keeps the text and strips only the
                    ' highlight, and Replace:=2 applies this to every match.
                    With docContent.Find
                        .ClearFormatting()
                        .Highlight = True
                        .Text = "" ' 匹配所有文本
                        With .Replacement
                            .Text = ""
                        End With
                        .Replacement.ClearFormatting()
                        With .Replacement
                            .Highlight = False
                        End With
                        .Forward = True
                        .Wrap = 1 ' wdFindContinue
                        .Execute(Replace:=2) ' wdReplaceAll = 2
                    End With

                    sb.AppendLine("已清除高亮")
                Catch ex As Exception
                    errorMessage &= "清除高亮时出错：" & ex.Message & vbCrLf
                End Try
            End If

            ' 3. 清除批注
            If includeComments Then
                Try
                    Dim commentsCollection As Object = wordDoc.Comments
                    ' The count is taken before deleting, and the message reports it even if some
                    ' Delete calls fail silently.
                    commentCount = commentsCollection.Count

                    If commentCount > 0 Then
                        ' 倒序删除（避免索引偏移）
                        For i As Integer = commentCount To 1 Step -1
                            Try
                                commentsCollection(i).Delete()
                            Catch
                            End Try
                        Next
                        sb.AppendLine("已清除 " & commentCount & " 条批注")
                    Else
                        sb.AppendLine("文档中没有批注")
                    End If
                Catch ex As Exception
                    errorMessage &= "清除批注时出错：" & ex.Message & vbCrLf
                End Try
            End If

            ' 4. 恢复屏幕刷新
            Try
                ' Errors here, such as a document without an active window, are ignored so the
                ' result message is still returned.
                wordApp.ScreenUpdating = True
                wordDoc.ActiveWindow.View.Type = 1 ' 普通视图
            Catch
            End Try

            ' 5. 返回结果
            If String.IsNullOrEmpty(errorMessage) Then
                Return "清除完成！" & vbCrLf & sb.ToString()
            Else
                Return "清除完成（部分操作失败）：" & vbCrLf & sb.ToString() & vbCrLf & errorMessage
            End If

        Catch ex As Exception
            Return "清除失败：" & ex.Message
        Finally
            ' 释放 COM 对象
            If wordApp IsNot Nothing Then
                Try
                    ' Only the application RCW is released; Word itself and the document stay
                    ' open.
                    ReleaseComObject(wordApp)
                Catch
                End Try
            End If
        End Try
    End Function

    ' 兼容旧调用（只清除高亮）
    Public Function ClearHighlights() As String
        ' Thin wrappers that fix the two flags for callers that need only one kind of cleanup.
        Return ClearAllHighlightsAndComments(includeComments:=False, includeHighlights:=True)
    End Function

    ' 兼容旧调用（只清除批注）
    Public Function ClearComments() As String
        Return ClearAllHighlightsAndComments(includeComments:=True, includeHighlights:=False)
    End Function

    ' 兼容旧调用（清除所有）
    Public Function ClearAll() As String
        Return ClearAllHighlightsAndComments(includeComments:=True, includeHighlights:=True)
    End Function

    ''' <summary>
    ''' 重置文档格式（清除所有样式，恢复默认）
    ''' </summary>
    Public Function ResetDocumentFormat() As String
        ' Unlike ClearAllHighlightsAndComments, the steps here are not guarded one by one: the
        ' first failure skips the rest and goes to the outer Catch, after the inner Finally has
        ' restored screen updating.
        Dim wordApp As Object = Nothing
        Dim wordDoc As Object = Nothing
        Dim sb As New System.Text.StringBuilder()

        Try
            ' 1. 获取 Word/WPS 实例
            Try
                wordApp = Marshal.GetActiveObject("Word.Application")
            Catch
                Try
                    wordApp = Marshal.GetActiveObject("Kwps.Application")
                Catch
                    Return "错误：请先打开 Word 或 WPS 并加载文档。"
                End Try
            End Try

            If wordApp Is Nothing OrElse wordApp.Documents.Count = 0 Then
                Return "错误：当前没有打开的文档。"
            End If

            wordDoc = wordApp.ActiveDocument

            ' 2. 选择全部文档内容
            Dim selection As Object = wordApp.Selection
            ' The prior setting is saved so the inner Finally can restore it whether or not the
            ' steps succeed.
            Dim originalScreenUpdating As Boolean = wordApp.ScreenUpdating

            wordApp.ScreenUpdating = False

            Try
                ' 选择全部
                selection.WholeStory()

                ' 清除文字底纹（三层方法确保有效）
                ' 方法1：使用 Shading 清除
                selection.Shading.Texture = 0 ' wdTextureNone
                selection.Shading.BackgroundPatternColor = -16777216 ' wdColorAutomatic, not black (0)
                selection.Shading.ForegroundPatternColor = -16777216

                ' 方法2：强制设置字体底纹为无
                selection.Font.Shading.Texture = 0
                selection.Font.Shading.BackgroundPatternColor = -16777216
                selection.Font.Shading.ForegroundPatternColor = -16777216

                ' 方法3：段落级别底纹也清除
                selection.Paragraphs.Shading.Texture = 0
                selection.Paragraphs.Shading.BackgroundPatternColor = -16777216
                selection.Paragraphs.Shading.ForegroundPatternColor = -16777216

                ' 3. 清除高亮
                selection.HighlightColorIndex = 0 ' wdNoHighlight (不高亮)

                ' 清除所有段落的高亮（更彻底）
                Dim docContent As Object = wordDoc.Content
                ' Same highlight-only replace-all pass as in ClearAllHighlightsAndComments, run
                ' after the Selection-level reset.
                With docContent.Find
                    .ClearFormatting()
                    .Highlight = True
                    .Text = ""
                    With .Replacement
                        .Text = ""
                    End With
                    .Replacement.ClearFormatting()
                    With .Replacement
                        .Highlight = False
                    End With
                    .Forward = True
                    .Wrap = 1
                    .Execute(Replace:=2)
                End With

                ' 4. 恢复字体颜色（设置为黑色）
                selection.Font.Color = RGB(0, 0, 0)

                ' 5. 清除所有批注（倒序删除）
                Dim commentsCollection As Object = wordDoc.Comments
                Dim commentCount As Integer = commentsCollection.Count
                ' Reverse order for the same renumbering reason as in
                ' ClearAllHighlightsAndComments.
                For i As Integer = commentCount To 1 Step -1
                    Try
                        commentsCollection(i).Delete()
                    Catch
                    End Try
                Next

                ' 6. 恢复到文档开头
                selection.HomeKey(6) ' wdStory
                selection.Collapse()

                ' 收集操作信息
                sb.AppendLine("✓ 文字底纹已清除（包括范围、字体、段落）")
                sb.AppendLine("✓ 高亮已清除")
                sb.AppendLine("✓ 字体颜色已重置为黑色")
                ' commentCount is the total before deletion, including any Delete that failed
                ' silently.
                sb.AppendLine("✓ 已删除 " & commentCount & " 条批注")

            Finally
                wordApp.ScreenUpdating = originalScreenUpdating
            End Try

            Return "文档格式已重置！" & vbCrLf & sb.ToString()

        Catch ex As Exception
            Return "重置失败：" & ex.Message
        Finally
            ' 释放 COM 对象
            If wordApp IsNot Nothing Then
                Try
                    ReleaseComObject(wordApp)
                Catch
                End Try
            End If
        End Try
    End Function

    ' ========== 自动更正函数 ==========

    ''' <summary>
    ''' 执行自动更正（全文档查找替换）
    ''' </summary>
    ''' <param name="customDict">自定义替换规则字典（可选，为null时使用全局词典）</param>
    ''' <returns>操作结果信息</returns>
    Public Function AutoCorrectDocument(Optional customDict As Dictionary(Of String, String) = Nothing) As String
        Dim wordApp As Object = Nothing
        Dim wordDoc As Object = Nothing
        Dim replaceCount As Integer = 0
        Dim sb As New System.Text.StringBuilder()
        Dim replaceDict As Dictionary(Of String, String)

        ' 使用传入的词典或全局词典
        If customDict IsNot Nothing AndAlso customDict.Count > 0 Then
            replaceDict = customDict
        Else
            replaceDict = GlobalVariables.GetFindReplaceDict()
        End If

        Try
            ' 1. 获取 Word/WPS 实例
            Try
                wordApp = Marshal.GetActiveObject("Word.Application")
            Catch
                Try
                    wordApp = Marshal.GetActiveObject("Kwps.Application")
                Catch
                    Return "错误：请先打开 Word 或 WPS 并加载文档。"
                End Try
            End Try

            If wordApp Is Nothing OrElse wordApp.Documents.Count = 0 Then
                Return "错误：当前没有打开的文档。"
            End If

            wordDoc = wordApp.ActiveDocument
            Dim originalScreenUpdating As Boolean = wordApp.ScreenUpdating

            ' 2. 优化性能
            wordApp.ScreenUpdating = False

            Try
                ' 3. 批量查找替换（循环执行，保留高亮标记）
                For Each kvp As KeyValuePair(Of String, String) In replaceDict
                    Try
                        Dim findText As String = kvp.Key
                        Dim replaceWith As String = kvp.Value

                        ' Entries with an empty key or value are skipped, so a rule cannot delete
                        ' text.
                        If String.IsNullOrEmpty(findText) OrElse String.IsNullOrEmpty(replaceWith) Then Continue For
                        If findText = replaceWith Then Continue For ' 相同则跳过

                        ' 执行查找替换（Find.Execute保留原文档高亮标记）
                        Dim docContent As Object = wordDoc.Content
                        With docContent.Find
                            .ClearFormatting()
                            .Text = findText
                            .Replacement.Text = replaceWith
                            .Forward = True
                            .Wrap = 1 ' wdFindContinue
                            .Format = False
                            ' Case-insensitive and not limited to whole words, so "abc" also
                            ' matches inside "XABCY".
                            .MatchCase = False
                            .MatchWholeWord = False

                            .Execute(Replace:=2) ' wdReplaceAll = 2
                        End With

                        ' Success is logged whether or not the text occurred, and replaceCount
                        ' counts rules executed, not occurrences replaced.
                        sb.AppendLine("✓ " & findText & " → " & replaceWith)
                        replaceCount += 1
                    Catch ex As Exception
                        sb.AppendLine("✗ 处理失败：" & kvp.Key & " - " & ex.Message)
                    End Try
                Next

                ' 4. 移动到文档开头
                wordApp.Selection.HomeKey(6) ' wdStory
                wordApp.Selection.Collapse()

                ' The header is inserted at the front only after the loop, because the total is
                ' not known until then.
                sb.Insert(0, "自动更正完成！" & vbCrLf & "共处理 " & replaceCount & " 项" & vbCrLf & "----------------------------" & vbCrLf)

            Finally
                ' Restores the caller's screen-updating state even when a replacement step throws.
                wordApp.ScreenUpdating = originalScreenUpdating
            End Try

            Return sb.ToString()

        Catch ex As Exception
            Return "自动更正失败：" & ex.Message
        Finally
            ' 5. 释放 COM 对象
            If wordApp IsNot Nothing Then
                Try
                    ' Only the application RCW is released; the document and Word itself are left
                    ' open.
                    ReleaseComObject(wordApp)
                Catch
                End Try
            End If
        End Try
    End Function

End Module
