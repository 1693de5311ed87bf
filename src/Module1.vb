' Opens Word, walks every paragraph of its active document and rewrites each run of digits in
' place, grouping it in threes with spaces through FormatNumberWithSpaces. Within a paragraph,
' matches are replaced from last to first so that the offsets of earlier matches still point at
' the right text after a replacement changes its length. The other functions are string helpers
' that Main does not call. They wrap ions, formulas and citations in box-drawing marker
' characters, mark the changed span between two strings with 『』, add 【】 brackets, and flag text by
' counting markers.
Imports System.Text.RegularExpressions
Imports System.Text
Imports Word = Microsoft.Office.Interop.Word

Module Module1
    Sub Main()
        Dim app As New Word.Application
        app.Visible = True
        Dim doc As Word.Document = app.ActiveDocument

        ' Digit groups of 1–3 then 3 repeat, so any digit run of length one or more matches, plus
        ' an optional fraction; "1234567.89" matches whole.
        Dim pattern As String = "\b\d{1,3}(?:\d{3})*(?:\.\d+)?\b"
        Dim regex As New Regex(pattern)

        For Each para As Word.Paragraph In doc.Paragraphs
            Dim prange As Word.Range = para.Range
            ' paraStart and pText are captured once, before any edits, because prange is later
            ' narrowed to each match and its text changed.
            Dim paraStart As Integer = prange.Start
            Dim pText As String = prange.Text

            Dim matches As MatchCollection = regex.Matches(pText)
            ' Reverse order keeps m.Index valid, since replacing a later number never shifts
            ' characters before it.
            For i As Integer = matches.Count - 1 To 0 Step -1
                Dim m As Match = matches(i)
                Dim matchVal = m.Value

                ' 跳过含空格或逗号的匹配，防止重复处理
                If matchVal.Contains(" ") OrElse matchVal.Contains(",") Then
                    Continue For
                End If

                Dim withSpaces = FormatNumberWithSpaces(matchVal)

                ' 设置选区
                prange.Start = paraStart + m.Index
                prange.End = prange.Start + m.Length

                ' 替换
                prange.Text = withSpaces
            Next
        Next

        Console.WriteLine("处理完成。")
        Console.ReadLine()
    End Sub

    ''' <summary>
    ''' Splits at the first dot, groups the integer part from the right and the fraction from the
    ''' left; "1234567.1234" gives "1 234 567.123 4".
    ''' </summary>
    Function FormatNumberWithSpaces(input As String) As String
        ' 分离整数和小数部分
        Dim parts = input.Split("."c)
        Dim intPart As String = parts(0)
        Dim decimalPart As String = If(parts.Length > 1, parts(1), "")

        ' 整数部分加空格（从右向左，每3位）
        Dim sb As New StringBuilder()
        For i = intPart.Length - 1 To 0 Step -1
            sb.Insert(0, intPart(i))
            ' The count is taken from the right end, so a space goes before every third digit from
            ' the right, and i <> 0 stops a leading space on "123456".
            If (intPart.Length - i) Mod 3 = 0 AndAlso i <> 0 Then
                sb.Insert(0, " ")
            End If
        Next

        ' 小数部分加空格（从左向右，每3位）
        If Not String.IsNullOrEmpty(decimalPart) Then
            sb.Append("."c)
            For i = 0 To decimalPart.Length - 1
                sb.Append(decimalPart(i))
                ' Skips the space after the last fractional digit, so "123" stays "123" rather
                ' than "123 ".
                If (i + 1) Mod 3 = 0 AndAlso i <> decimalPart.Length - 1 Then
                    sb.Append(" "c)
                End If
            Next
        End If

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' 自动格式化基本化学符号，仅对未添加过上下标的文本处理
    ''' </summary>
    ''' <param name="text">待处理文本</param>
    ''' <returns>格式化后文本</returns>
    Function AutoFormatChemicalFormula(text As String) As String
        ' Any existing marker character means the text was already handled, and it is returned
        ' unchanged.
        If String.IsNullOrWhiteSpace(text) Then Return text
        ' 已有上下标标记则直接返回
        If text.Contains("┌") OrElse text.Contains("┐") OrElse text.Contains("└") OrElse text.Contains("┘") Then
            Return text
        End If

        Dim result As String = text

        ' 基本离子替换规则
        Dim replacements As New Dictionary(Of String, String) From {
            {"Li+", "Li└+┘"}, {"Na+", "Na└+┘"}, {"K+", "K└+┘"},
            {"Ag+", "Ag└+┘"}, {"Cu+", "Cu└+┘"}, {"H+", "H└+┘"},
            {"F-", "F└-┘"}, {"Cl-", "Cl└-┘"}, {"Br-", "Br└-┘"},
            {"I-", "I└-┘"}, {"OH-", "OH└-┘"},
            {"Mg2+", "Mg└2+┘"}, {"Ca2+", "Ca└2+┘"}, {"Ba2+", "Ba└2+┘"},
            {"Zn2+", "Zn└2+┘"}, {"Fe2+", "Fe└2+┘"}, {"Cu2+", "Cu└2+┘"},
            {"Mn2+", "Mn└2+┘"}, {"Co2+", "Co└2+┘"}, {"Ni2+", "Ni└2+┘"},
            {"O2-", "O└2-┘"}, {"S2-", "S└2-┘"},
            {"Al3+", "Al└3+┘"}, {"Fe3+", "Fe└3+┘"}, {"Cr3+", "Cr└3+┘"},
            {"NH4+", "NH┌4┐└+┘"}, {"NO3-", "NO┌3┐└-┘"}, {"NO2-", "NO┌2┐└-┘"},
            {"ClO4-", "ClO┌4┐└-┘"}, {"MnO4-", "MnO┌4┐└-┘"},
            {"SO42-", "SO┌4┐└2-┘"}, {"SO32-", "SO┌3┐└2-┘"},
            {"CO32-", "CO┌3┐└2-┘"}, {"CrO42-", "CrO┌4┐└2-┘"},
            {"PO43-", "PO┌4┐└3-┘"},
            {"H2O", "H┌2┐O"}, {"CO2", "CO┌2┐"}, {"CH4", "CH┌4┐"},
            {"NH3", "NH┌3┐"}, {"H2SO4", "H┌2┐SO┌4┐"}, {"HNO3", "HNO┌3┐"},
            {"NaOH", "NaOH"}, {"CaCO3", "CaCO┌3┐"}, {"NaCl", "NaCl"},
            {"KCl", "KCl"}, {"MgO", "MgO"}, {"Al2O3", "Al┌2┐O┌3┐"},
            {"Fe2O3", "Fe┌2┐O┌3┐"}, {"Fe3O4", "Fe┌3┐O┌4┐"}
        }

        ' Each rule runs on the running result, so longer keys go first: O2- lies inside NO2-.
        For Each entry In replacements.OrderByDescending(Function(kv) kv.Key.Length)
            ' Keys of equal length keep the dictionary's order, because OrderByDescending is
            ' stable.
            If result.Contains(entry.Key) Then
                result = result.Replace(entry.Key, entry.Value)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' 格式化文献引用中的上标标记，将行内引用编号加上标记
    ''' </summary>
    ''' <param name="inputText">输入文本</param>
    ''' <returns>格式化后文本</returns>
    Public Function FormatCitationSuperscript(inputText As String) As String
        If String.IsNullOrWhiteSpace(inputText) Then Return inputText
        If inputText.Contains("└") OrElse inputText.Contains("┘") OrElse inputText.Contains("┌") OrElse inputText.Contains("┐") Then
            Return inputText
        End If

        Dim result As String = inputText
        ' Matches "[12]" or "[3-5,7]" and wraps it as "└[12]┘". The lookbehind needs some
        ' character before the bracket, so a citation at index 0 is left as it is.
        Dim citationPattern As String = "(?<=\S|\s)\[\d+[\d\-,]*\]"
        result = Regex.Replace(result, citationPattern, Function(m) "└" & m.Value & "┘")

        Return result
    End Function

    ''' <summary>
    ''' 对比两段文本，提取两者之间的差异部分，并用『 』高亮显示。
    ''' 该函数会先去除空的『』标记，已经有高亮时不重复添加高亮。
    ''' </summary>
    ''' <param name="Str1">原始文本字符串</param>
    ''' <param name="Str2">改写后的字符串</param>
    ''' <returns>带有高亮差异提示的改写字符串</returns>
    Public Function AddHighlightByCompare(Str1 As String, Str2 As String) As String
        ' Text that already holds a non-empty 『…』 pair is returned as it is, after any empty 『』
        ' pairs are removed.
        If String.IsNullOrWhiteSpace(Str2) Then Return Str2
        Str2 = Str2.Replace("『』", "")
        If Str2.Contains("『") AndAlso Str2.Contains("』") Then Return Str2
        ' 完全相同直接返回
        If Str1 = Str2 Then Return Str2

        Dim len1 = Str1.Length
        Dim len2 = Str2.Length

        ' 从前往后找开头第一个不同的位置
        Dim startDiff = 0
        ' startDiff ends as the length of the common prefix.
        While startDiff < Math.Min(len1, len2) AndAlso Str1(startDiff) = Str2(startDiff)
            startDiff += 1
        End While

        ' 从后往前找结尾第一个不同的位置
        Dim endDiff = 0
        ' The shared suffix stops where the shared prefix ends, so the two never overlap when
        ' characters repeat.
        While endDiff < Math.Min(len1, len2) - startDiff AndAlso Str1(len1 - 1 - endDiff) = Str2(len2 - 1 - endDiff)
            ' The suffix is capped at the shorter length minus the prefix; for "abcdef" against
            ' "abXdef", startDiff is 2 and endDiff is 3.
            endDiff += 1
        End While

        ' 如果差异区间为空或重叠，则不添加高亮
        If len2 - endDiff <= startDiff Then Return Str2

        ' 向前后多补一个字符，增加上下文，尽量区分原始文本相同词汇
        Dim highlightStart = Math.Max(0, startDiff - 1)
        ' One extra character is kept on each side, clamped to the string: "abXdef" becomes
        ' "a『bXd』ef".
        Dim highlightEnd = Math.Min(len2, len2 - endDiff + 1)

        Dim before = Str2.Substring(0, highlightStart)
        Dim diffPart = Str2.Substring(highlightStart, highlightEnd - highlightStart)
        Dim after = Str2.Substring(highlightEnd)

        Return before & "『" & diffPart & "』" & after
    End Function


    Function FixReviewMissingBrackets(Str As String) As String
        If String.IsNullOrWhiteSpace(Str) Then Return Str
        ' The lazy capture takes the text between → and 。理由 as long as it has no 【, 】 or '.', then
        ' wraps it in 【】.
        Dim pattern = "→([^【】.]+?)。理由"
        Dim replacement = "→【$1】。理由"
        Dim result = System.Text.RegularExpressions.Regex.Replace(Str, pattern, replacement)
        Return result
    End Function

    Function IsHallucination(str As String) As Boolean
        If String.IsNullOrWhiteSpace(str) Then Return False
        ' Split gives one more piece than there are separators, so this needs at least two → and
        ' at least three 【.
        If UBound(Split(str, "→")) >= 2 AndAlso UBound(Split(str, "【")) >= 3 Then Return True
        ' True when a ┌ is followed on the same line, with at least one character between, by a ┘.
        If Regex.IsMatch(str, "┌.+?┘") Then Return True
        Return False
    End Function

End Module
