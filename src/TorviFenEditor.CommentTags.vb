' Formats text enclosed by marker pairs inside a document range object and then strips the
' markers. Each routine loops the same way. It re-reads the range text, finds the first opening
' marker and the first closing marker after it, and builds duplicate ranges offset from rng.Start.
' It then formats the enclosed text and deletes both markers. It stops once no complete pair
' remains. Two routines take caller-supplied markers and a mode word; the quote routine always
' uses straight double quotes and red. Markers are deleted in an order that keeps the remaining
' offsets valid.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System
Imports Microsoft.Win32
Imports System.Web.Script.Serialization

Partial Public Class TorviFenEditor
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Example: text "x&lt;b&gt;yz&lt;/b&gt;" with markers "&lt;b&gt;" and "&lt;/b&gt;" gives
    ''' startPos 1 and endPos 6. The formatted span is rng.Start+4 to rng.Start+6 ("yz"). The end
    ''' marker is removed from 6 to 10, then the start marker from 1 to 4.
    ''' </summary>
    Private Sub ProcessFormat_Comment(rng As Object, startTag As String, endTag As String, formatType As String)


        ' 第四步：处理标签格式，为开始标记与结束标记之间的文字应用格式，开始和结束标记需要删除
        Dim startTagLength As Integer = startTag.Length
        Dim endTagLength As Integer = endTag.Length

        ' Only one pair is handled per pass; the text is re-read each time because the deletions
        ' change it.
        Do
            Dim docText As String = rng.Text

            If docText = "" Then Exit Sub '嵌套等格式没有了，才能结束退出
            Dim startPos As Integer = docText.IndexOf(startTag)  '只处理第一个开始标记的格式

            If startPos = -1 Then Exit Sub   '下文再找不到开始标记就退出
            ' The search begins after the opening marker so that an end marker overlapping it is
            ' not matched.
            Dim endPos As Integer = docText.IndexOf(endTag, startPos + startTagLength) '找开始标记后面的第一个结束标记


            ' 检查是否找到了结束标记
            If endPos = -1 Then Exit Sub '没有结束标记，就停止后续的字体设置，退出Sub

            ' 创建一个范围，选中标签之间的文字
            Dim rngstartTag As Object = rng.Duplicate

            With rngstartTag
                .Start = rng.Start + startPos + startTagLength
                .End = rng.Start + endPos
            End With

            ' Subscript and superscript each clear the other. Italic and bold only add to the
            ' existing font.
            Select Case LCase(formatType)
                Case "下标"
                    rngstartTag.Font.Subscript = True
                    rngstartTag.Font.Superscript = False
                Case "上标"
                    rngstartTag.Font.Superscript = True
                    rngstartTag.Font.Subscript = False  '把另一个上标或下标的标记在此调整为FALSE
                Case "斜体"
                    rngstartTag.Font.Italic = True
                Case "粗体"
                    rngstartTag.Font.Bold = True
                Case "红色"
                    rngstartTag.Font.Color = VB.RGB(200, 0, 0)     ' 红色字体
                    rngstartTag.Shading.BackgroundPatternColor = VB.RGB(255, 220, 220)    ' 红色浅粉底纹
                Case "橙色"
                    rngstartTag.Font.Color = VB.RGB(200, 100, 0) ' 橙色字体
                    rngstartTag.Shading.BackgroundPatternColor = VB.RGB(255, 240, 200)    ' 浅橘色背景
                Case "绿色"
                    rngstartTag.Font.Color = VB.RGB(0, 120, 0)  '深绿色字体
                    rngstartTag.Shading.BackgroundPatternColor = VB.RGB(220, 255, 220)        ' 浅绿色背景
                ' Any mode word not listed above, including an unknown one, gets dark blue text on
                ' light blue shading.
                Case Else
                    rngstartTag.Font.Color = VB.RGB(0, 0, 180)    '其他颜色，深蓝色字体
                    rngstartTag.Shading.BackgroundPatternColor = VB.RGB(220, 240, 255)    '其他颜色，浅蓝底纹
            End Select

            ' The end marker is deleted before the start marker, so startPos still points at the
            ' start marker. Deleting the start marker first would shift endPos left by
            ' startTagLength.
            Dim rngendTag As Object = rng.Duplicate
            With rngendTag
                .Start = rng.Start + endPos
                .End = .Start + endTagLength      ' 得到：结束标记符号
            End With

            ' 删掉结束标记
            rngendTag.Delete()

            Dim startTagRange As Object = rng.Duplicate
            With startTagRange
                .Start = rng.Start + startPos
                .End = .Start + startTagLength
            End With

            ' 删掉开始标记
            startTagRange.Delete()

        Loop


    End Sub

    ''' <summary>
    ''' Colours the text between each pair of straight double quotes red on pink and removes both
    ''' quotes, one pair per pass.
    ''' </summary>
    Private Sub ProcessQuotes_Comment(rng As Object)  '处理【自动采集】拼接连接到的彩色段落的关键信息

        Do ' 设置双引号之间文字的红色字体，并删除双引号

            Dim docText As String = rng.Text
            If docText = "" Then Exit Sub '没有内容了，就停止找下一个带双引号的段落
            Dim startPos As Integer = docText.IndexOf("""") '找本段落是否还有下一个双引号

            If startPos = -1 Then Exit Sub   ' 找不到下一个双引号就退出




            ' An unmatched final quote ends the loop and is left in the text.
            Dim endPos As Integer = docText.IndexOf("""", startPos + 1) ' 用startPos + 1 跳过第一个双引号，看是否还有结束的双引号
            ' 检查是否找到了结束的双引号
            If endPos = -1 Then Exit Sub '没有结束的双引号，就停止后续的字体设置，退出Sub

            Dim rngstartquotes As Object = rng.Duplicate  '为双引号之间的文字做一个副本，方便设定颜色为红色
            With rngstartquotes

                ' Example: text a"bc"d gives startPos 1 and endPos 4, so the red span covers
                ' offsets 2 to 4, which is "bc".
                .Start = rng.Start + startPos + 1
                .End = rng.Start + endPos
            End With

            rngstartquotes.Font.Color = VB.RGB(200, 0, 0)     ' 红色字体
            rngstartquotes.Shading.BackgroundPatternColor = VB.RGB(255, 220, 220)   ' 红色浅粉底纹

            '取出前边的需要删除的引号，直接当副本
            Dim startQuoteRange As Object = rng.Duplicate   '
            ' Unlike the tag routines, the opening quote is deleted first, so the closing quote's
            ' offset must be adjusted below.
            With startQuoteRange
                .Start = rng.Start + startPos
                .End = .Start + 1    '引号的长度为1
            End With
            startQuoteRange.Delete() ' 删掉前边的引号

            Dim endQuoteRange As Object = rng.Duplicate   ' 删掉后边的引号
            ' 前边的引号已删掉，后边的引号前移了1位
            With endQuoteRange
                ' After the opening quote is removed, the closing quote moves left by one. In the
                ' a"bc"d example it moves from 4 to 3.
                .Start = rng.Start + endPos - 1
                .End = .Start + 1
            End With
            endQuoteRange.Delete() ' 删掉后边的引号

        Loop

    End Sub

    ''' <summary>
    ''' Works the same way as ProcessFormat_Comment, but the colour modes compute their colours into
    ''' variables and apply them after the Select.
    ''' </summary>
    Private Sub ProcessHighlight_Comment(rng As Object, startTag As String, endTag As String, mode As String)
        Dim startTagLength As Integer = startTag.Length
        Dim endTagLength As Integer = endTag.Length

        Do
            Dim docText As String = rng.Text

            If docText = "" Then Exit Sub '嵌套等格式没有了，才能结束退出
            Dim startPos As Integer = docText.IndexOf(startTag)  '只处理第一个开始标记的格式

            If startPos = -1 Then Exit Sub   '下文再找不到开始标记就退出
            Dim endPos As Integer = docText.IndexOf(endTag, startPos + startTagLength) '找开始标记后面的第一个结束标记


            ' 检查是否找到了结束标记
            If endPos = -1 Then Exit Sub '没有结束标记，就停止后续的字体设置，退出Sub

            ' 创建一个范围，选中标签之间的文字
            Dim rngstartTag As Object = rng.Duplicate

            With rngstartTag
                .Start = rng.Start + startPos + startTagLength
                .End = rng.Start + endPos
            End With


            ' RGB packs red + green*256 + blue*65536; for example, RGB(0,0,180) is 11796480.
            Dim fontColors As Integer, bgColors As Integer

            ' The four font modes format the span directly and leave fontColors and bgColors at 0.
            Select Case LCase(mode)
                Case "红色"
                    fontColors = RGB(200, 0, 0)     ' 红色字体
                    bgColors = RGB(255, 220, 220)    ' 红色浅粉底纹
                Case "橙色"
                    fontColors = RGB(200, 100, 0) ' 橙色字体
                    bgColors = RGB(255, 240, 200)    ' 浅橘色背景
                Case "绿色"
                    fontColors = RGB(0, 120, 0)  '深绿色字体
                    bgColors = RGB(220, 255, 220)        ' 浅绿色背景
                Case "下标"
                    rngstartTag.Font.Subscript = True
                    rngstartTag.Font.Superscript = False
                Case "上标"
                    rngstartTag.Font.Superscript = True
                    rngstartTag.Font.Subscript = False  '把另一个上标或下标的标记在此调整为FALSE
                Case "斜体"
                    rngstartTag.Font.Italic = True
                Case "粗体"
                    rngstartTag.Font.Bold = True
                Case Else
                    fontColors = RGB(0, 0, 180)    '其他颜色，深蓝色字体
                    bgColors = RGB(220, 240, 255)    '其他颜色，浅蓝底纹
            End Select

            ' 下标、上标、斜体、粗体不设置颜色
            If mode <> "下标" And mode <> "上标" And mode <> "斜体" And mode <> "粗体" Then
                ' This test compares mode without LCase, so it excludes only the exact four
                ' Chinese font words. Any other mode gets the colours chosen above.
                rngstartTag.Font.Color = fontColors
                rngstartTag.Shading.BackgroundPatternColor = bgColors
            End If

            ' As in ProcessFormat_Comment, the end marker must be deleted first so that startPos
            ' stays valid.
            Dim rngendTag As Object = rng.Duplicate
            With rngendTag
                .Start = rng.Start + endPos
                .End = .Start + endTagLength      ' 得到：结束标记符号
            End With
            rngendTag.Delete()  ' 删掉结束标记

            ' Once this deletion is done, the next pass re-reads rng.Text and searches again from
            ' the beginning of the range.
            Dim startTagRange As Object = rng.Duplicate
            With startTagRange
                .Start = rng.Start + startPos
                .End = .Start + startTagLength
            End With
            startTagRange.Delete()  ' 删掉开始标记
        Loop
    End Sub

End Class
