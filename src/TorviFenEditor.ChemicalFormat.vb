' Normalizes typography in a Word document range, one sentence at a time, and lets the form be
' dragged by its title label or panel. CorrectBodyFormat drives the pass: for each sentence it
' turns hyphens between four-digit numbers into dashes with Word's wildcard Find. If the sentence
' passes a text filter, it then calls CorrectChemicalSubSup, ReviseCustomChemical,
' CorrectNumberUnitSpacingWithHighlight and SetReferenceSuperscript in that order. Each helper
' reads the range's Text, finds matches with .NET regular expressions or the chemicalRules
' dictionary, and maps a string offset to a document position by adding it to the range's Start.
' Changes are marked with highlight colours: bright green for dictionary rules and inserted
' spaces, turquoise for regex rules.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Microsoft.Office.Interop.Word

Partial Public Class TorviFenEditor
    Inherits System.Windows.Forms.Form

    '使用Dictionary来管理化学式规则。键是需要处理的化学式，值是一个由Tuple定义的规则集合。
    '每个Tuple包含三部分：开始字符的索引、需要处理的字符长度以及是上标还是下标。

    '对输入的化学式进行上/下标的处理
    '这个方法将检测化学式中的数字和符号，并给它们应用正确的上下标格式
    Private Sub ReviseCustomChemical(rng As Object)
        ' rng is Object, so every call on it is late-bound; a failing call simply moves on to the
        ' next statement, so one bad rule or range does not stop the other rules.
        On Error Resume Next

        Dim rngTxt As String = rng.Text

        For Each rule In chemicalRules
            Dim formulaText As String = rule.Key
            Dim position As Integer = 0

            Do
                ' Ordinal, case-insensitive search from the current position, so a key "H2O" also
                ' matches "h2o".
                position = rngTxt.IndexOf(formulaText, position, StringComparison.OrdinalIgnoreCase)
                If position < 0 Then Exit Do

                ' Example: rule (1,1,"sub") for "H2O" found at position 0 of a range starting at
                ' 50 gives targetRange 50–53 and formats 51–52, the "2".
                Dim targetRange = rng.Document.Range(rng.Start + position, rng.Start + position + formulaText.Length)
                For Each formatRule In rule.Value
                    Dim startIndex As Integer = formatRule.Item1
                    Dim formatLength As Integer = formatRule.Item2
                    Dim subOrSuper As String = formatRule.Item3

                    ' Item2 is the length formatted. With rule (2,1,"sub") and "CO2" found
                    ' at offset 10, only the "2" at offsets 12–13 is formatted.
                    Dim formatRange = rng.Document.Range(targetRange.Start + startIndex, targetRange.Start + startIndex + formatLength)
                    ' Both flags are set from Item3 on every rule, so any value other than "sub"
                    ' or "super" clears both.
                    formatRange.Font.Subscript = If(subOrSuper = "sub", True, False)
                    formatRange.Font.Superscript = If(subOrSuper = "super", True, False)

                    targetRange.HighlightColorIndex = WdColorIndex.wdBrightGreen
                Next

                ' Searching resumes after the whole match, so occurrences never overlap: "CO2CO2"
                ' yields hits at 0 and 3.
                position += formulaText.Length
            Loop
        Next


    End Sub

    Private Sub CorrectChemicalSubSup(rng As Object)
        '在此实现矫正逻辑，将符合正则表达式标准的化学式和数字进行下标规范化

        Dim rngTxt As String = rng.Text
        '化学式矫正为下标
        '格式规则：前面是闭括号")"，后面是数字或与n，且不含英文字符
        Dim rule2Matches As MatchCollection = Regex.Matches(rngTxt, "\)\s*([0-9n]+(?:-[0-9]+)?)(?!\w)", RegexOptions.IgnoreCase)
        ' Group 1 always ends where the whole match ends, so this range is exactly the number.
        ' Example: in "Ca(OH)2" the match ")2" is at 5, so only offsets 6–7 get subscript.
        For Each m As Match In rule2Matches
            With rng.Document.Range(rng.Start + m.Groups(0).Index + m.Groups(0).Length - m.Groups(1).Length, rng.Start + m.Groups(0).Index + m.Groups(0).Length)
                .Font.Subscript = True
                ' Italic only when the whole group is "n" or "N"; "n-1" stays upright.
                .Font.Italic = (m.Groups(1).Value.ToLower() = "n")
                .HighlightColorIndex = WdColorIndex.wdTurquoise
            End With
        Next


        '处理化学式中的上下标，规则3：1.同时出现一个英文字母和多个数字，则后面接着的数字作下标处理。
        Dim Rule3Matches As MatchCollection = Regex.Matches(rngTxt, "(?<=[A-Za-z])(\d+)|([\+-]+)", RegexOptions.IgnoreCase)
        For Each chemMatch As Match In Rule3Matches
            Dim matchRange = rng.Document.Range(rng.Start + chemMatch.Index, rng.Start + chemMatch.Index + chemMatch.Length)

            ' The alternation also matches runs of + and -; those are only highlighted here, not
            ' raised.
            If chemMatch.Value.All(Function(c) Char.IsDigit(c)) Then
                '如果只有数字，设置为下标
                matchRange.Font.Subscript = True
            End If
            matchRange.HighlightColorIndex = WdColorIndex.wdTurquoise

        Next

        '规则3：处理前面是字母，后面是多个数字加+或-的情况
        '示例：CO$2+， H$2-
        Dim regex3 As New Regex("(?<=[A-Za-z])(\d+[\+-])(?!\s)", RegexOptions.IgnoreCase)
        ' This must run after the loop above: in Word, turning superscript on turns subscript off,
        ' so in "Fe3+" the "3" subscripted there ends up superscript with the sign. A charge
        ' followed by whitespace is left untouched.
        For Each ionMatch As Match In regex3.Matches(rngTxt)
            With rng.Document.Range(rng.Start + ionMatch.Index, rng.Start + ionMatch.Index + ionMatch.Length)
                .Font.Superscript = True
                .HighlightColorIndex = WdColorIndex.wdTurquoise
            End With
        Next

    End Sub

    Private Sub CorrectChemicalSub(rng As Object)
        '在此实现矫正逻辑，将符合正则表达式标准的化学式和数字及正负符号进行上下标规范化
        Dim rngTxt As String = rng.Text

        '化学式矫正为下标
        '格式规则：前面是闭括号")"，后面是数字或与n，且不含英文字符
        Dim rule2Matches As MatchCollection = Regex.Matches(rngTxt, "\)\s*([0-9n]+)(?!\w)", RegexOptions.IgnoreCase)
        For Each bracketMatch As Match In rule2Matches
            ' The range starts just after ")" and runs to the match end, so any whitespace before
            ' the number is subscripted too; ") 2" formats " 2".
            With rng.Document.Range(rng.Start + bracketMatch.Index + 1, rng.Start + bracketMatch.Index + 1 + bracketMatch.Length - 1)
                .Font.Subscript = True
                If bracketMatch.Groups(1).Value.ToLower() = "n" Then
                    .Font.Italic = True
                Else
                    .Font.Italic = False
                End If
                .HighlightColorIndex = WdColorIndex.wdTurquoise
            End With
        Next


        ' 规则1：带负号的上标，如CO$-
        ' Case matters: an element starts with a capital letter.
        Dim regex1 As New Regex("([A-Z][a-z]?)(\d*)([\+-]?)")
        ' Example: "SO4-" gives two matches, "S" with empty digit and sign groups, and "O4-" with
        ' "4" subscripted and "-" superscripted.
        For Each symbolMatch As Match In regex1.Matches(rngTxt)
            ' 选择匹配的化学符号部分
            With rng.Document.Range(rng.Start + symbolMatch.Groups(1).Index, rng.Start + symbolMatch.Groups(1).Index + symbolMatch.Groups(1).Length)
                .Font.Bold = False
                .Font.Italic = False
                .HighlightColorIndex = WdColorIndex.wdTurquoise
            End With

            ' 数字部分作下标
            If symbolMatch.Groups(2).Success AndAlso symbolMatch.Groups(2).Length > 0 Then
                With rng.Document.Range(rng.Start + symbolMatch.Groups(2).Index, rng.Start + symbolMatch.Groups(2).Index + symbolMatch.Groups(2).Length)
                    .Font.Subscript = True     '数字作下标
                    .HighlightColorIndex = WdColorIndex.wdTurquoise
                End With

            End If

            ' 正负号部分作上标
            If symbolMatch.Groups(3).Success AndAlso symbolMatch.Groups(3).Length > 0 Then
                With rng.Document.Range(rng.Start + symbolMatch.Groups(3).Index, rng.Start + symbolMatch.Groups(3).Index + symbolMatch.Groups(3).Length)
                    .Font.Superscript = True
                    .HighlightColorIndex = WdColorIndex.wdTurquoise
                End With

            End If
        Next

    End Sub

    '在数字与紧跟的单位之间插入空格，并高亮标记
    Private Sub CorrectNumberUnitSpacingWithHighlight(rng As Microsoft.Office.Interop.Word.Range)
        ' 定义匹配模式：处理数字后面紧跟的单位
        Dim regexPattern As String = "(?<![A-Za-z])(\d+)([A-Za-z]+(?![A-Za-z0-9])(?<!%|°))"
        Dim unitRegex As New Regex(regexPattern)
        Dim rngText As String = rng.Text
        Dim matches As MatchCollection = unitRegex.Matches(rngText)

        ' 反向遍历匹配项，确保后面的替换不会影响前面的匹配位置
        For i As Integer = matches.Count - 1 To 0 Step -1
            Dim unitMatch As Match = matches(i)
            ' 需要进行截断的条件：如果单位前是一个空格和字母，这类情况不是需要替换的单位，需要排除，例如：EUR1
            If unitMatch.Index > 1 Then
                Dim precedingChars As String = rngText.Substring(unitMatch.Index - 2, 2)
                If Regex.IsMatch(precedingChars, "[A-Za-z]\d$") Then
                    Continue For
                End If
            End If
            ' 设置范围以在数字和单位之间插入空格
            Dim rng2 As Microsoft.Office.Interop.Word.Range = rng.Document.Range(rng.Start + unitMatch.Groups(1).Index + unitMatch.Groups(1).Length, rng.Start + unitMatch.Groups(1).Index + unitMatch.Groups(1).Length)

            ' rng2 is collapsed at the end of the digits; setting Text inserts the space and the
            ' range then covers it, so the highlight marks just that space. Example: "5kg" becomes
            ' "5 kg".
            rng2.Text = " " ' 注意：根据实际需要插入“←→”，或空格
            rng2.HighlightColorIndex = WdColorIndex.wdBrightGreen
            ' Pauses the calling thread 50 ms per inserted space.
            Thread.Sleep(50)

        Next

    End Sub


    '数字格式化
    Private Function FormatNumberWithSpaces(input As String) As String
        ' Only the first two pieces are used; text after a second "." is not read.
        Dim parts As String() = input.Split(New Char() {"."c})
        Dim integerPart = parts(0)
        Dim decimalPart = If(parts.Length > 1, parts(1), "")

        ' The decimal part is then left ungrouped as well: "123.45678" comes back unchanged.
        If integerPart.Length < 4 Then Return input ' 如果数字不足四位，不需要添加空格

        Dim result As New StringBuilder()
        ' Digits are prepended right to left, with a space before every third one except at the
        ' front. Example: "1234567" yields "1 234 567".
        For i As Integer = integerPart.Length - 1 To 0 Step -1
            result.Insert(0, integerPart(i))
            If ((integerPart.Length - i) Mod 3 = 0 AndAlso i <> 0) Then result.Insert(0, " ")
        Next

        If Not String.IsNullOrEmpty(decimalPart) Then
            result.Append("."c)
            For i As Integer = 0 To decimalPart.Length - 1
                result.Append(decimalPart(i))
                ' Decimals are grouped from the left without a trailing space: "12345" becomes
                ' "123 45".
                If ((i + 1) Mod 3 = 0 AndAlso i <> decimalPart.Length - 1) Then result.Append(" "c)
            Next
        End If

        Return result.ToString()
    End Function

    ' 逐句矫正正文格式：年份间的连接号、化学式上下标、数字与单位间距、参考文献角标
    Private Sub CorrectBodyFormat(rng As Microsoft.Office.Interop.Word.Range)
        ' Any error jumps to L0, which abandons the remaining sentences.
        On Error GoTo L0

        ' 修正所有阿拉伯数字间的"-"为“—”，如：2008-2012，应为2008—2012；
        Dim sentence As Microsoft.Office.Interop.Word.Range
        For Each sentence In rng.Sentences

            '修改文本，例如，处理函数可以改变文本的某些部分
            Dim originalText As String = sentence.Text

            ' Find moves the range it runs on, so a duplicate keeps the sentence range intact for
            ' the calls below.
            Dim findRange As Range = sentence.Duplicate

            ' 创建Find对象，并设置正则表达式模式和替换文本
            With findRange.Find
                .ClearFormatting()
                ' Word wildcard syntax, not .NET regex; \1 and \2 in the replacement refer to the
                ' two parenthesised groups.
                .Text = "([0-9]{4})-([0-9]{4})" ' 正则表达式，用于匹配阿拉伯数字-数字模式
                .MatchWildcards = True ' 启用通配符
                .Replacement.Text = "\1—\2" ' 替换文本，注意符号“—”
                .Forward = True
                .Wrap = WdFindWrap.wdFindStop
                ' 执行替换
                .Execute(Replace:=2) ' wdReplaceAll

            End With

            ' 如果在'‘段落中存在“编号”，“2010年”，有位置在"2011—”等模式，则跳过不做任何处理，因为这可能是日期、数量、编号等有意义的文本
            If Not originalText.Contains("编号") AndAlso Not Regex.IsMatch(originalText, "\d年") AndAlso Not Regex.IsMatch(originalText, "\d—\d") OrElse Regex.IsMatch(originalText, "\d-\d") Then

                ' Reached when the pre-replacement text has no "编号", no digit before "年" and no
                ' digit–dash–digit, or whenever it has a hyphen between digits, since And binds
                ' tighter than OrElse. So "编号2010-2011" is still processed.
                sentence.Select()

                '1. 矫正化学下标
                '2015年8月21＆26日，徐州主城区臭氧1和臭氧8h超标天数<10 d;空气质量达标天数比例37.5%；PM2.5、PM10、SO2平均浓度分别为52.4和86.3、47.8 ug/m3；
                '在CO$2后输入+（上标）或-（下标），会自动变成上标+或下标-，输入的条件，中、英文输入法应该为英文半角，否则正则表达式无法处理；
                CorrectChemicalSubSup(sentence) ''处理前面是字母，后面是多个数字加+或-的情况
                ' Runs after the regex rules, so where both match, its formatting and green
                ' highlight are the ones left.
                ReviseCustomChemical(sentence) ' More reliable
                ' Each helper rereads the sentence text, so the spaces inserted here do not shift
                ' offsets for the earlier passes.
                CorrectNumberUnitSpacingWithHighlight(sentence)

                SetReferenceSuperscript(sentence)
                Thread.Sleep(50)

            End If
        Next

        Exit Sub
L0:
        ' Returns focus to the form and reports the error text in the status bar.
        Me.Focus()
        UpdateStatus("发生错误：" & Err.Description, "DarkGray")
    End Sub

    Private Sub lblTitleEN_MouseDown(sender As Object, e As MouseEventArgs) Handles lblTitleEN.MouseDown
        If e.Button = MouseButtons.Left Then
            ' startPoint holds the press position in the control's own coordinates; MouseMove
            ' subtracts it so the grabbed point stays under the cursor.
            isDragging = True
            startPoint = New Point(e.X, e.Y)
        End If
    End Sub

    Private Sub lblTitleEN_MouseHover(sender As Object, e As EventArgs) Handles lblTitleEN.MouseHover
        ' A four-way arrow cursor signals that the label can be dragged.
        lblTitleEN.Cursor = Cursors.SizeAll
    End Sub

    Private Sub lblTitleEN_MouseMove(sender As Object, e As MouseEventArgs) Handles lblTitleEN.MouseMove
        If isDragging Then
            ' Here we need to translate the current position of the mouse cursor
            ' to screen coordinates before setting the new top left location of the form.
            Dim newLocation As Point = Me.PointToScreen(New Point(e.X, e.Y))
            ' The new top-left corner is the cursor's screen position minus the offset recorded on
            ' MouseDown.
            Me.Location = New Point(newLocation.X - startPoint.X, newLocation.Y - startPoint.Y)
        End If
    End Sub

    Private Sub lblTitleEN_MouseUp(sender As Object, e As MouseEventArgs) Handles lblTitleEN.MouseUp
        ' Ends dragging so later mouse moves no longer reposition the form.
        isDragging = False
    End Sub

    ''' <summary>
    ''' Sets the same isDragging and startPoint fields as the label handlers.
    ''' </summary>
    Private Sub Panel1_MouseDown(sender As Object, e As MouseEventArgs) Handles Panel1.MouseDown
        If e.Button = MouseButtons.Left Then
            isDragging = True
            startPoint = New Point(e.X, e.Y)
        End If
    End Sub
End Class
