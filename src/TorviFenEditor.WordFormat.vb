' Replaces text in an open Word or WPS document through late-bound COM calls and turns marker
' characters into character formatting. ReplaceAndFormatInWord deletes a range, inserts the new
' text in chunks, stretches the range back over the inserted text and hands it to FormatRevision.
' FormatRevision runs one pass per marker pair and then the highlight pass. Each pass formats the
' text between the first start marker and the next end marker, deletes both markers and repeats
' until no pair is left. ToggleRevision and EditDoc attach to the running Word instance, falling
' back to WPS.
Imports system.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports System.Threading
Imports System.Net.Http
Imports System.Web.Script.Serialization
Imports System.Windows.Forms.VisualStyles
Imports Microsoft.Office.Interop.Word
Imports system.runtime.interopservices.Marshal
Imports System.Security.Cryptography
Imports System.Drawing.Drawing2D

Partial Public Class TorviFenEditor
    Inherits System.Windows.Forms.Form

    Private Sub ReplaceAndFormatInWord(rng As Object, replText As String, app As Object, highlightMode As String)
        ' 1. 记录位置并删除
        Dim rStart As Integer = rng.Start
        rng.Delete()

        ' Duplicate gives an independent range, so collapsing mark while inserting leaves rng
        ' where it is.
        Dim mark As Object = rng.Duplicate

        ' 2. 重置格式
        Try
            Dim f = mark.Font
            f.Bold = False
            f.Italic = False
            f.Subscript = False
            f.Superscript = False
            f.Underline = False
            ' Failures while clearing the font are swallowed, so insertion still goes ahead with
            ' whatever formatting the position already has.
            f.Reset()
        Catch
        End Try

        ' 3. 分段插入
        Dim pos As Integer = 0
        While pos < replText.Length
            ' The text goes in as pieces of at most 220 characters. For example, 500 characters
            ' are inserted as 220, 220 and 60.
            Dim take As Integer = Math.Min(220, replText.Length - pos)
            Dim piece As String = replText.Substring(pos, take)
            mark.InsertAfter(piece)
            ' mark collapses to its end, so the next piece follows the previous one.
            mark.Collapse(wdCollapseEnd)
            pos += take
        End While

        ' 4. 同步 Range
        rng.Start = rStart
        ' rng now covers exactly the inserted text, so the formatting passes only search and
        ' change the new text.
        rng.End = mark.End

        ' 5. 触发格式化
        FormatRevision(rng, highlightMode)
    End Sub

    Private Sub FormatRevision(rng As Object, highlightMode As String)
        ' Each pass clears bold, italic, subscript and superscript on its own inner text before
        ' setting its format. With nested markers, the pass that runs later decides the inner
        ' text's format.
        ProcessTag_FixedColor(rng, "┣", "┫", "BoldItalic")    ' 加粗+斜体
        ProcessTag_FixedColor(rng, "┌", "┐", "Subscript")   ' 下标
        ProcessTag_FixedColor(rng, "└", "┘", "Superscript") ' 上标
        ProcessTag_FixedColor(rng, "«", "»", "Italic")      ' 斜体
        ProcessTag_FixedColor(rng, "╠", "╣", "Bold")        ' 加粗
        ProcessHighlight_Dynamic(rng, highlightMode)        ' 突出显示
    End Sub

    Private Sub ProcessTag_FixedColor(rng As Object, startTag As String, endTag As String, fmt As String)
        Dim startLen As Integer = startTag.Length
        Dim endLen As Integer = endTag.Length

        While True
            Dim rangeText As String = rng.Text
            ' The text is read again on each loop, because the previous loop deleted markers and
            ' shifted the offsets.
            If rangeText = "" Then Exit While

            Dim stPos As Integer = rangeText.IndexOf(startTag)
            If stPos = -1 Then Exit While

            ' The end marker is searched only after the start marker. An unmatched start marker
            ' ends the whole pass, so later pairs of that kind stay unformatted.
            Dim enPos As Integer = rangeText.IndexOf(endTag, stPos + startLen)
            If enPos = -1 Then Exit While

            Dim rFix As Object = rng.Duplicate
            ' Offsets in rangeText are added to rng.Start. For example, with rng.Start 100 and
            ' text "H┌2┐O", stPos is 1 and enPos is 3, so rFix spans 102 to 103, which is "2".
            rFix.Start = rng.Start + stPos + startLen
            rFix.End = rng.Start + enPos

            With rFix.Font
                .Bold = False
                .Italic = False
                .Subscript = False
                .Superscript = False
                Select Case fmt
                    Case "Subscript" : .Subscript = True
                    Case "Superscript" : .Superscript = True
                    Case "Italic" : .Italic = True
                    Case "Bold" : .Bold = True
                    Case "BoldItalic" : .Bold = True : .Italic = True
                End Select
                .Color = RGB(0, 0, 180)
            End With

            rFix.Shading.BackgroundPatternColor = RGB(220, 240, 255)

            Dim endTagRange As Object = rng.Duplicate
            endTagRange.Start = rng.Start + enPos
            endTagRange.End = endTagRange.Start + endLen
            ' In that example the end marker at 103 to 104 is removed first, then the start marker
            ' at 101 to 102, which leaves "H2O".
            endTagRange.Delete()

            ' The end tag is deleted before the start tag so that stPos still points at the start
            ' tag. Deleting the start tag first would shift the end tag left by startLen.
            Dim startTagRange As Object = rng.Duplicate
            startTagRange.Start = rng.Start + stPos
            startTagRange.End = startTagRange.Start + startLen
            startTagRange.Delete()
        End While
    End Sub

    Private Sub ProcessHighlight_Dynamic(rng As Object, mode As String)
        Dim startTag As String = "『"
        Dim endTag As String = "』"
        Dim startLen As Integer = startTag.Length
        Dim endLen As Integer = endTag.Length

        While True
            Dim rangeText As String = rng.Text
            If rangeText = "" Then Exit While

            Dim st = rangeText.IndexOf(startTag)
            If st = -1 Then Exit While

            Dim en = rangeText.IndexOf(endTag, st + startLen)
            If en = -1 Then Exit While

            Dim rFix As Object = rng.Duplicate
            rFix.Start = rng.Start + st + startLen
            rFix.End = rng.Start + en

            Dim fontColor As Integer, bgColor As Integer
            ' The mode is matched against three colour names. Any other value, including an empty
            ' one, falls back to the same blue used for fixed tags.
            Select Case LCase(mode)
                Case "红色"
                    fontColor = RGB(200, 0, 0) : bgColor = RGB(255, 220, 220)
                Case "橙色"
                    fontColor = RGB(200, 100, 0) : bgColor = RGB(255, 240, 200)
                Case "绿色"
                    fontColor = RGB(0, 120, 0) : bgColor = RGB(220, 255, 220)
                Case Else
                    fontColor = RGB(0, 0, 180) : bgColor = RGB(220, 240, 255)
            End Select

            rFix.Font.Color = fontColor
            rFix.Font.Shading.BackgroundPatternColor = bgColor
            rFix.Font.Shading.Texture = 1

            Dim endTagRange = rng.Duplicate
            endTagRange.Start = rng.Start + en
            endTagRange.End = endTagRange.Start + endLen
            endTagRange.Delete()

            Dim startTagRange = rng.Duplicate
            startTagRange.Start = rng.Start + st
            startTagRange.End = startTagRange.Start + startLen
            startTagRange.Delete()
        End While
    End Sub

    Private Sub ToggleRevision(Optional isOn As Boolean = True)
        Dim appObj As Object = Nothing
        Try
            appObj = System.Runtime.InteropServices.Marshal.GetActiveObject("Word.Application")
        Catch
            appObj = System.Runtime.InteropServices.Marshal.GetActiveObject("Kwps.Application")
        End Try

        Try
            ' The control toggles track changes, so it is used only when the state differs.
            If appObj.ActiveDocument.TrackRevisions <> isOn Then appObj.CommandBars.FindControl(ID:=204).Execute()
            ' After a successful toggle the method returns, so the keyboard fallback is skipped.
            Exit Sub
        Catch
        End Try

        Try
            appObj.Activate()
            ' Unlike the first path, this shortcut toggles track changes without checking the
            ' current state.
            SendKeys.Send("^+e")
        Catch
        End Try
    End Sub

    Private Sub EditDoc()
        Dim appObj As Object = Nothing
        Try
            appObj = System.Runtime.InteropServices.Marshal.GetActiveObject("Word.Application")
        Catch
            Try
                appObj = System.Runtime.InteropServices.Marshal.GetActiveObject("Kwps.Application")
            Catch
                Me.Focus()
                MsgBox("请先打开 Word 或 WPS 并加载文档。", MsgBoxStyle.Exclamation)
                Exit Sub
            End Try
        End Try

        ' An application with no open document has nothing to paste into, so the method stops
        ' here.
        If appObj.Documents.Count = 0 Then
            Me.Focus()
            MsgBox("当前没有打开的文档。", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        Dim rng As Object = appObj.Selection

        ' The clipboard is overwritten with the editor's RTF, so the pasted text keeps its
        ' formatting. Whatever the clipboard held before is lost.
        Clipboard.Clear()
        Clipboard.SetData(DataFormats.Rtf, rtbReplace1.Rtf)
        ' Paste replaces the current selection, or inserts at the cursor when nothing is selected.
        rng.Paste()
        ' The short pause gives the host time to finish the paste before NoteToDocx runs.
        Thread.Sleep(50)
        NoteToDocx()
        UpdateStatus("已粘贴", "DarkGray")
    End Sub
End Class
