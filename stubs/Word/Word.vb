' Stand-in for Word/WPS (Microsoft.Office.Interop.Word is a host program's object model that no
' registry serves). It is one plain in-memory document with per-character bold, italic, sub- and
' superscript, colour, shading and highlight, comments, find/replace, paragraphs, sentences and a
' selection with clipboard copy and paste as RTF, with only the members the program calls. It
' opens the UTF-8 text file named by the environment variable WORD_STANDIN_DOC (one paragraph a
' line). SaveAs2 writes the text to the path given; after every change the document as it stands
' goes to "<doc>.live.txt" with the program's own tags (┌sub┐ └sup┘ «italic» ╠bold╣, 『』 around
' highlighted or coloured text), then one line per comment.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Global.Microsoft.Office.Interop.Word

    Public Enum WdColorIndex
        wdNoHighlight = 0
        wdTurquoise = 3
        wdBrightGreen = 4
        wdYellow = 7
    End Enum

    Public Enum WdFindWrap
        wdFindStop = 0
        ''' <summary>
        ''' Word also defines wdFindAsk (2), which this stub leaves out.
        ''' </summary>
        wdFindContinue = 1
    End Enum

    Friend Structure CharFormat
        Public Bold, Italic, Subscript, Superscript, Underline As Boolean
        Public Color, Shade, Highlight As Integer
    End Structure

    Public Class Application
        Public Property Visible As Boolean = True
        Public Property ScreenUpdating As Boolean = True
        ''' <summary>
        ''' Word takes UserName from its own options. This stub starts from the operating system's
        ''' account name instead.
        ''' </summary>
        Public Property UserName As String = Environment.UserName
        Public ReadOnly Property Documents As New Documents
        Public ReadOnly Property Selection As Selection
        Public ReadOnly Property CommandBars As CommandBars
        Public ReadOnly Property ActiveWindow As New Window

        ''' <summary>Opens the file named by WORD_STANDIN_DOC, when there is one.</summary>
        Public Sub New()
            Dim path As String = Environment.GetEnvironmentVariable("WORD_STANDIN_DOC")
            If Not String.IsNullOrEmpty(path) AndAlso File.Exists(path) Then Documents.Items.Add(New Document(System.IO.Path.GetFullPath(path)) With {.App = Me})
            If Documents.Count > 0 Then Selection = New Selection(ActiveDocument)
            CommandBars = New CommandBars(Me)
        End Sub

        Public ReadOnly Property ActiveDocument As Document
            Get
                If Documents.Count = 0 Then Throw New InvalidOperationException("没有打开的文档")
                ' Word returns the document of the active window and raises a COM error when none
                ' is open. This stub always returns the first document and throws
                ' InvalidOperationException instead.
                Return Documents.Items(0)
            End Get
        End Property

        Public Sub Activate()
            ' Word's Activate brings its window to the front. Here it only sets Visible, so
            ' keystrokes sent afterwards go to whichever window already has focus.
            Visible = True
        End Sub
    End Class

    Public Class Documents
        Friend ReadOnly Items As New List(Of Document)
        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property
    End Class

    Public Class Window
        Public ReadOnly Property View As New View

        ''' <summary>An in-memory document has no screen to scroll; the range is only checked.</summary>
        Public Sub ScrollIntoView(obj As Object, Optional Start As Boolean = True)
            If obj Is Nothing Then Throw New ArgumentNullException(NameOf(obj))
        End Sub
    End Class

    Public Class View
        Public Property Type As Integer = 3
    End Class

    ''' <summary>Only the Track Changes control (ID 204) is there: Execute toggles TrackRevisions.</summary>
    Public Class CommandBars
        Private ReadOnly app As Application
        Friend Sub New(owner As Application)
            app = owner
        End Sub

        Public Function FindControl(Optional ID As Integer = 0) As CommandBarControl
            If ID <> 204 Then Return Nothing
            Return New CommandBarControl(app)
        End Function
    End Class

    Public Class CommandBarControl
        Private ReadOnly app As Application
        Friend Sub New(owner As Application)
            app = owner
        End Sub

        Public Sub Execute()
            app.ActiveDocument.TrackRevisions = Not app.ActiveDocument.TrackRevisions
        End Sub
    End Class

    Public Class Document
        Friend ReadOnly Chars As New StringBuilder()
        Friend ReadOnly Formats As New List(Of CharFormat)
        Private ReadOnly liveRanges As New List(Of WeakReference)
        Private ReadOnly livePath As String
        Private ReadOnly owner As Document
        Public Property FullName As String
        Friend App As Application
        Friend Selection As Selection
        ''' <summary>
        ''' This is only a flag. Edits made while it is True are not recorded as revisions here,
        ''' unlike Word, which tracks them.
        ''' </summary>
        Public Property TrackRevisions As Boolean
        Public ReadOnly Property Comments As New Comments
        Public ReadOnly Property ActiveWindow As New Window

        Friend Sub New(path As String)
            FullName = path
            livePath = path & ".live.txt"
            For Each line In File.ReadAllLines(path, Encoding.UTF8)
                Insert(Chars.Length, line & vbCr, New CharFormat())
            Next
            If Chars.Length = 0 Then Insert(0, vbCr, New CharFormat())
            Comments.Doc = Me
            Changed()
        End Sub

        ''' <summary>A separate story, such as a comment's text, whose changes are written with its owner.</summary>
        Friend Sub New(text As String, storyOwner As Document)
            owner = storyOwner
            Insert(0, text, New CharFormat())
        End Sub

        Public ReadOnly Property Content As Range
            Get
                Return New Range(Me, 0, Chars.Length)
            End Get
        End Property

        Public Function Range(Optional Start As Object = Nothing, Optional [End] As Object = Nothing) As Range
            Return New Range(Me, If(Start Is Nothing, 0, CInt(Start)), If([End] Is Nothing, Chars.Length, CInt([End])))
        End Function

        Public ReadOnly Property Paragraphs As Paragraphs
            Get
                Return Content.Paragraphs
            End Get
        End Property

        Public Sub SaveAs2(FileName As Object)
            ' Only the plain text is written, whatever the file name's extension, and formatting
            ' and comments are dropped. Word saves a full document instead.
            File.WriteAllLines(CStr(FileName), Chars.ToString().TrimEnd(ControlChars.Cr).Split(ControlChars.Cr), New UTF8Encoding(False))
            FullName = Path.GetFullPath(CStr(FileName))
        End Sub

        Friend Sub Track(r As Range)
            liveRanges.Add(New WeakReference(r))
        End Sub

        Friend Sub Insert(pos As Integer, text As String, fmt As CharFormat)
            Chars.Insert(pos, text)
            Formats.InsertRange(pos, Enumerable.Repeat(fmt, text.Length))
        End Sub

        ''' <summary>
        ''' Replaces [s, e) with text, which takes the formatting of the character before it. Every live
        ''' range follows: positions after the span shift, positions inside it move to its edges.
        ''' </summary>
        Friend Sub Replace(s As Integer, e As Integer, text As String)
            Dim fmt As CharFormat = If(s > 0, Formats(s - 1), If(e < Formats.Count, Formats(e), New CharFormat()))
            Chars.Remove(s, e - s)
            Formats.RemoveRange(s, e - s)
            Insert(s, text, fmt)
            Dim delta As Integer = text.Length - (e - s)
            liveRanges.RemoveAll(Function(w) Not w.IsAlive)
            For Each w In liveRanges
                Dim r = TryCast(w.Target, Range)
                If r Is Nothing Then Continue For
                r.SetBounds(Shift(r.StartPos, s, e, delta, False), Shift(r.EndPos, s, e, delta, True))
            Next
            Changed()
        End Sub

        Private Shared Function Shift(p As Integer, s As Integer, e As Integer, delta As Integer, isEnd As Boolean) As Integer
            If p <= s Then Return p
            If p >= e Then Return p + delta
            Return If(isEnd, e + delta, s)
        End Function

        Friend Sub Changed()
            If owner IsNot Nothing Then owner.Changed() : Return
            If livePath Is Nothing Then Return
            Dim sb As New StringBuilder(Tagged(0, Chars.Length).Replace(vbCr, vbLf))
            For Each c In Comments.Items
                sb.Append("【批注】").Append(c.Author).Append("｜").Append(c.Scope.Text).Append("｜")
                sb.Append(c.Range.Document.Tagged(0, c.Range.Document.Chars.Length).Replace(vbCr, " ").Replace(vbLf, " ")).Append(vbLf)
            Next
            File.WriteAllText(livePath, sb.ToString(), New UTF8Encoding(False))
        End Sub

        ''' <summary>The text of [s, e) with the program's own formatting tags.</summary>
        Friend Function Tagged(s As Integer, e As Integer) As String
            Dim opens As String() = {"『", "╠", "«", "┌", "└"}
            Dim closes As String() = {"』", "╣", "»", "┐", "┘"}
            Dim sb As New StringBuilder()
            Dim prev(4) As Boolean
            For i As Integer = s To e
                Dim cur(4) As Boolean
                If i < e AndAlso Chars(i) <> vbCr Then
                    Dim f = Formats(i)
                    cur = {f.Highlight <> 0 OrElse f.Color <> 0, f.Bold, f.Italic, f.Subscript, f.Superscript}
                End If
                For k As Integer = 4 To 0 Step -1
                    If prev(k) AndAlso Not cur(k) Then sb.Append(closes(k))
                Next
                For k As Integer = 0 To 4
                    If cur(k) AndAlso Not prev(k) Then sb.Append(opens(k))
                Next
                If i < e Then sb.Append(Chars(i))
                prev = cur
            Next
            Return sb.ToString()
        End Function

        ''' <summary>Paragraph bounds [start, end) around position p, the end including the mark.</summary>
        Friend Function ParagraphAt(p As Integer) As Tuple(Of Integer, Integer)
            Dim text As String = Chars.ToString()
            p = Math.Min(Math.Max(p, 0), text.Length - 1)
            Dim st As Integer = If(p = 0, 0, text.LastIndexOf(vbCr, p - 1) + 1)
            Dim en As Integer = text.IndexOf(vbCr, p)
            Return Tuple.Create(st, If(en < 0, text.Length, en + 1))
        End Function

        ''' <summary>RTF of [s, e): the form the program reads back from the clipboard.</summary>
        Friend Function ToRtf(s As Integer, e As Integer) As String
            Dim sb As New StringBuilder("{\rtf1\ansi\deff0{\fonttbl{\f0 SimSun;}}\f0 ")
            For i As Integer = s To e - 1
                Dim f = Formats(i)
                Dim c As Char = Chars(i)
                Dim body As String
                If c = vbCr Then
                    sb.Append("\par" & vbCrLf) : Continue For
                ElseIf c = "\"c OrElse c = "{"c OrElse c = "}"c Then
                    body = "\" & c
                ElseIf Convert.ToInt32(c) > 127 Then
                    body = "\u" & (Convert.ToInt32(c) - If(Convert.ToInt32(c) > 32767, 65536, 0)) & "?"
                Else
                    body = c
                End If
                Dim codes As String = If(f.Bold, "\b", "") & If(f.Italic, "\i", "") & If(f.Subscript, "\sub", "") & If(f.Superscript, "\super", "")
                sb.Append(If(codes = "", body, "{" & codes & " " & body & "}"))
            Next
            Return sb.Append("}").ToString()
        End Function
    End Class

    Public Class Paragraphs
        Implements IEnumerable
        Private ReadOnly list As New List(Of Paragraph)

        Friend Sub New(doc As Document, s As Integer, e As Integer)
            Dim p As Integer = s
            Do
                Dim b = doc.ParagraphAt(p)
                list.Add(New Paragraph(New Range(doc, b.Item1, b.Item2)))
                p = b.Item2
            Loop While p < e AndAlso p < doc.Chars.Length
        End Sub

        Default Public ReadOnly Property Item(Index As Integer) As Paragraph
            Get
                Return list(Index - 1)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return list.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return list.GetEnumerator()
        End Function
    End Class

    Public Class Paragraph
        Public ReadOnly Property Range As Range

        Friend Sub New(r As Range)
            Range = r
        End Sub

        ''' <summary>The following paragraph, or Nothing after the last one.</summary>
        Public Function [Next](Optional Count As Integer = 1) As Paragraph
            ' The Count argument is ignored, so this always returns the very next paragraph. Word
            ' returns the paragraph Count places on.
            If Range.End >= Range.Document.Chars.Length Then Return Nothing
            Return Range.Document.Range(Range.End, Range.End).Paragraphs(1)
        End Function
    End Class

    Public Class Range
        Private ReadOnly doc As Document
        Friend StartPos, EndPos As Integer
        Private findObj As Find

        Friend Sub New(d As Document, s As Integer, e As Integer)
            doc = d
            SetBounds(s, e)
            doc.Track(Me)
        End Sub

        Friend Sub SetBounds(s As Integer, e As Integer)
            StartPos = Math.Min(Math.Max(s, 0), doc.Chars.Length)
            EndPos = Math.Min(Math.Max(e, StartPos), doc.Chars.Length)
        End Sub

        Public ReadOnly Property Document As Document
            Get
                Return doc
            End Get
        End Property

        Public Property Start As Integer
            Get
                Return StartPos
            End Get
            Set(value As Integer)
                SetBounds(value, Math.Max(value, EndPos))
            End Set
        End Property

        Public Property [End] As Integer
            Get
                Return EndPos
            End Get
            Set(value As Integer)
                SetBounds(Math.Min(StartPos, value), value)
            End Set
        End Property

        ''' <summary>Setting the text makes the range span the new text.</summary>
        Public Property Text As String
            Get
                Return doc.Chars.ToString(StartPos, EndPos - StartPos)
            End Get
            Set(value As String)
                Dim s As Integer = StartPos
                doc.Replace(StartPos, EndPos, value)
                SetBounds(s, s + value.Length)
            End Set
        End Property

        Public ReadOnly Property Duplicate As Range
            Get
                Return New Range(doc, StartPos, EndPos)
            End Get
        End Property

        Public ReadOnly Property Find As Find
            Get
                If findObj Is Nothing Then findObj = New Find(Me)
                Return findObj
            End Get
        End Property

        Public ReadOnly Property Font As New Font(Me)

        Public ReadOnly Property Shading As Shading
            Get
                Return New Shading(Me)
            End Get
        End Property

        Public ReadOnly Property Paragraphs As Paragraphs
            Get
                Return New Paragraphs(doc, StartPos, EndPos)
            End Get
        End Property

        ''' <summary>The sentences of the range, each ending after 。！？!? or a "." before a space, or at a paragraph mark.</summary>
        Public ReadOnly Property Sentences As List(Of Range)
            Get
                ' Word's Sentences collection is indexed from 1. This list is indexed from 0.
                Dim result As New List(Of Range)
                Dim text As String = Me.Text
                Dim st As Integer = 0
                For i As Integer = 0 To text.Length - 1
                    Dim c As Char = text(i)
                    Dim isEnd As Boolean = "。！？!?".IndexOf(c) >= 0 OrElse c = vbCr OrElse
                        (c = "."c AndAlso (i = text.Length - 1 OrElse Char.IsWhiteSpace(text(i + 1))))
                    If isEnd OrElse i = text.Length - 1 Then
                        Dim en As Integer = i + 1
                        While en < text.Length AndAlso text(en) = " "c
                            en += 1
                        End While
                        result.Add(New Range(doc, StartPos + st, StartPos + en))
                        st = en
                        i = en - 1
                    End If
                Next
                Return result
            End Get
        End Property

        ''' <summary>Word's highlight index; 9999999 (wdUndefined) on a range of mixed highlights.</summary>
        Public Property HighlightColorIndex As WdColorIndex
            Get
                Return CType(Common(Function(f) f.Highlight), WdColorIndex)
            End Get
            Set(value As WdColorIndex)
                Apply(Sub(ByRef f) f.Highlight = value)
            End Set
        End Property

        Friend Function Common(getter As Func(Of CharFormat, Integer)) As Integer
            If EndPos = StartPos Then Return getter(doc.Formats(Math.Min(StartPos, doc.Formats.Count - 1)))
            Dim v As Integer = getter(doc.Formats(StartPos))
            For i As Integer = StartPos + 1 To EndPos - 1
                If getter(doc.Formats(i)) <> v Then Return 9999999
            Next
            Return v
        End Function

        Friend Delegate Sub FormatSetter(ByRef f As CharFormat)

        Friend Sub Apply(setter As FormatSetter)
            For i As Integer = StartPos To EndPos - 1
                Dim f = doc.Formats(i)
                setter(f)
                doc.Formats(i) = f
            Next
            doc.Changed()
        End Sub

        Public Sub Delete()
            doc.Replace(StartPos, EndPos, "")
        End Sub

        ''' <summary>Inserts after the range, which grows to take the text in.</summary>
        Public Sub InsertAfter(Text As String)
            Dim s As Integer = StartPos, e As Integer = EndPos
            doc.Replace(e, e, Text)
            SetBounds(s, e + Text.Length)
        End Sub

        ''' <summary>0 collapses to the end, 1 (Word's default) to the start.</summary>
        Public Sub Collapse(Optional Direction As Integer = 1)
            If Direction = 0 Then StartPos = EndPos Else EndPos = StartPos
        End Sub

        Public Function InRange(other As Range) As Boolean
            Return other.Document Is doc AndAlso StartPos >= other.StartPos AndAlso EndPos <= other.EndPos
        End Function

        ''' <summary>Makes the application's selection this range.</summary>
        Public Sub [Select]()
            doc.Selection.SetRange(StartPos, EndPos)
        End Sub

        ''' <summary>Puts the range on the clipboard as RTF and plain text.</summary>
        Public Sub Copy()
            Dim data As New System.Windows.Forms.DataObject()
            data.SetData(System.Windows.Forms.DataFormats.Rtf, doc.ToRtf(StartPos, EndPos))
            data.SetData(System.Windows.Forms.DataFormats.UnicodeText, Text)
            System.Windows.Forms.Clipboard.SetDataObject(data, True)
        End Sub
    End Class

    Public Class Selection
        Private ReadOnly r As Range

        Friend Sub New(doc As Document)
            r = New Range(doc, 0, 0)
            doc.Selection = Me
        End Sub

        Public ReadOnly Property Range As Range
            Get
                Return r
            End Get
        End Property

        Public Property Start As Integer
            Get
                Return r.Start
            End Get
            Set(value As Integer)
                r.Start = value
            End Set
        End Property

        Public Property [End] As Integer
            Get
                Return r.End
            End Get
            Set(value As Integer)
                r.End = value
            End Set
        End Property

        Public ReadOnly Property Text As String
            Get
                Return r.Text
            End Get
        End Property

        Public ReadOnly Property Paragraphs As Paragraphs
            Get
                Return r.Paragraphs
            End Get
        End Property

        Public Sub SetRange(Start As Integer, [End] As Integer)
            r.SetBounds(Start, [End])
        End Sub

        ''' <summary>Unit 4 moves the end past the next paragraph mark, unit 1 by characters; returns how far it moved.</summary>
        Public Function MoveEnd(Optional Unit As Integer = 1, Optional Count As Integer = 1) As Integer
            Dim before As Integer = r.EndPos
            Dim text As String = r.Document.Chars.ToString()
            ' A zero or negative Count leaves the end where it is, while Word moves it backwards
            ' for a negative Count. Any unit other than 4 is counted in characters.
            For k As Integer = 1 To Count
                If Unit = 4 Then
                    Dim idx As Integer = text.IndexOf(vbCr, r.EndPos)
                    If idx >= 0 Then r.SetBounds(r.StartPos, idx + 1)
                Else
                    r.SetBounds(r.StartPos, r.EndPos + 1)
                End If
            Next
            Return r.EndPos - before
        End Function

        Public Sub Collapse(Optional Direction As Integer = 1)
            r.Collapse(Direction)
        End Sub

        ''' <summary>Unit 6 (wdStory) moves the selection to the start of the document.</summary>
        Public Sub HomeKey(Optional Unit As Integer = 5, Optional Extend As Integer = 0)
            ' Unit 5 goes to the start of the paragraph here. In Word it goes to the start of the
            ' displayed line.
            Dim home As Integer = If(Unit = 6, 0, r.Document.ParagraphAt(r.StartPos).Item1)
            r.SetBounds(home, If(Extend = 0, home, r.EndPos))
        End Sub

        Public Sub Copy()
            r.Copy()
        End Sub

        ''' <summary>
        ''' Puts the clipboard's RTF, read through a RichTextBox as the program reads it, in place of
        ''' the selection with the character formatting that reading reports, and collapses after it.
        ''' </summary>
        Public Sub Paste()
            Using box As New System.Windows.Forms.RichTextBox()
                ' Only the RTF format is read. Word would also paste plain text when the clipboard
                ' holds no RTF.
                box.Rtf = CStr(System.Windows.Forms.Clipboard.GetData(System.Windows.Forms.DataFormats.Rtf))
                Dim s As Integer = r.StartPos
                r.Text = box.Text.Replace(vbLf, vbCr)
                For i As Integer = 0 To box.TextLength - 1
                    box.Select(i, 1)
                    Dim c As System.Drawing.Color = box.SelectionColor
                    r.Document.Formats(s + i) = New CharFormat() With {.Bold = box.SelectionFont.Bold, .Italic = box.SelectionFont.Italic,
                        .Underline = box.SelectionFont.Underline, .Subscript = box.SelectionCharOffset < 0, .Superscript = box.SelectionCharOffset > 0, .Color = RGB(c.R, c.G, c.B)}
                Next
            End Using
            r.Document.Changed()
            r.Collapse(0)
        End Sub

        ''' <summary>The selection is the application's selection already, so it stays as it is.</summary>
        Public Sub [Select]()
        End Sub
    End Class

    Public Class Font
        Private ReadOnly r As Range

        Friend Sub New(owner As Range)
            r = owner
        End Sub

        Public Property Bold As Boolean
            Get
                ' On a range of mixed formatting these getters give False, where Word returns
                ' wdUndefined (9999999). Word's Underline is also a numeric underline style, not a
                ' Boolean.
                Return r.Common(Function(f) If(f.Bold, 1, 0)) = 1
            End Get
            Set(value As Boolean)
                r.Apply(Sub(ByRef f) f.Bold = value)
            End Set
        End Property

        Public Property Italic As Boolean
            Get
                Return r.Common(Function(f) If(f.Italic, 1, 0)) = 1
            End Get
            Set(value As Boolean)
                r.Apply(Sub(ByRef f) f.Italic = value)
            End Set
        End Property

        ''' <summary>Setting sub- or superscript clears the other, as in Word.</summary>
        Public Property Subscript As Boolean
            Get
                Return r.Common(Function(f) If(f.Subscript, 1, 0)) = 1
            End Get
            Set(value As Boolean)
                r.Apply(Sub(ByRef f)
                            f.Subscript = value
                            If value Then f.Superscript = False
                        End Sub)
            End Set
        End Property

        Public Property Superscript As Boolean
            Get
                Return r.Common(Function(f) If(f.Superscript, 1, 0)) = 1
            End Get
            Set(value As Boolean)
                r.Apply(Sub(ByRef f)
                            f.Superscript = value
                            If value Then f.Subscript = False
                        End Sub)
            End Set
        End Property

        Public Property Underline As Boolean
            Get
                Return r.Common(Function(f) If(f.Underline, 1, 0)) = 1
            End Get
            Set(value As Boolean)
                r.Apply(Sub(ByRef f) f.Underline = value)
            End Set
        End Property

        Public Property Color As Integer
            Get
                ' Text with no colour set reads 0 here, while Word reports wdColorAutomatic for
                ' it.
                Return r.Common(Function(f) f.Color)
            End Get
            Set(value As Integer)
                r.Apply(Sub(ByRef f) f.Color = value)
            End Set
        End Property

        Public ReadOnly Property Shading As Shading
            Get
                Return New Shading(r)
            End Get
        End Property

        ''' <summary>Clears manual character formatting; highlight is not font formatting and stays.</summary>
        Public Sub Reset()
            r.Apply(Sub(ByRef f) f = New CharFormat() With {.Highlight = f.Highlight})
        End Sub
    End Class

    Public Class Shading
        Private ReadOnly r As Range

        Friend Sub New(owner As Range)
            r = owner
        End Sub

        Public Property BackgroundPatternColor As Integer
            Get
                Return r.Common(Function(f) f.Shade)
            End Get
            Set(value As Integer)
                r.Apply(Sub(ByRef f) f.Shade = value)
            End Set
        End Property

        ''' <summary>Only a solid fill is kept, so the texture index is accepted and not stored.</summary>
        Public Property Texture As Integer
    End Class

    Public Class Replacement
        Public Property Text As String = ""
        ''' <summary>9999999 while not set; VB's True is -1 and False is 0.</summary>
        Public Property Highlight As Integer = 9999999

        Public Sub ClearFormatting()
            Highlight = 9999999
        End Sub
    End Class

    Public Class Find
        Private ReadOnly owner As Range
        Public Property Text As String = ""
        Public Property MatchWildcards As Boolean
        Public Property MatchCase As Boolean
        Public Property MatchWholeWord As Boolean
        Public Property Forward As Boolean = True
        Public Property Wrap As WdFindWrap
        Public Property Format As Boolean
        Public Property Highlight As Integer = 9999999
        Public ReadOnly Property Replacement As New Replacement
        Public ReadOnly Property Found As Boolean

        Friend Sub New(r As Range)
            owner = r
        End Sub

        Public ReadOnly Property Parent As Range
            Get
                Return owner
            End Get
        End Property

        Public Sub ClearFormatting()
            Highlight = 9999999
        End Sub

        ''' <summary>
        ''' Finds in the range, or from a collapsed range to the end of the document. With Replace
        ''' 0 a hit redefines the range; 1 replaces the first hit, 2 (wdReplaceAll) every hit. An empty
        ''' Text with Highlight set matches highlighted runs, and an empty replacement then changes
        ''' only the formatting. Wildcard patterns use Word's ( ) [ ] {n} groups and \1 back-references.
        ''' </summary>
        Public Function Execute(Optional Replace As Object = Nothing) As Boolean
            Dim doc As Document = owner.Document
            ' Word's Execute takes FindText, MatchCase and further arguments before Replace. Here
            ' Replace is the only parameter, so a call that passes Word's arguments by position
            ' does not fit.
            Dim mode As Integer = If(Replace Is Nothing, 0, CInt(Replace))
            Dim s As Integer = owner.StartPos
            ' Forward, MatchWholeWord and Format are stored but never used, so the search always
            ' runs forward and also matches inside words.
            Dim e As Integer = If(owner.StartPos = owner.EndPos OrElse Wrap = WdFindWrap.wdFindContinue, doc.Chars.Length, owner.EndPos)
            If Wrap = WdFindWrap.wdFindContinue AndAlso owner.StartPos = owner.EndPos Then s = 0
            Dim formatOnly As Boolean = Text = "" AndAlso Highlight <> 9999999
            ' With MatchWildcards the text goes straight to .NET regular expressions, so Word
            ' wildcards such as * or < > mean something else here.
            Dim pattern As Regex = If(formatOnly, Nothing, New Regex(If(MatchWildcards, Text, Regex.Escape(Text)), If(MatchCase, RegexOptions.None, RegexOptions.IgnoreCase)))
            Dim any As Boolean = False
            Dim pos As Integer = s
            Do While pos < e
                Dim hitStart As Integer, hitLen As Integer, replaced As String = Replacement.Text
                If formatOnly Then
                    hitStart = pos
                    While hitStart < e AndAlso (doc.Formats(hitStart).Highlight <> 0) <> (Highlight <> 0)
                        hitStart += 1
                    End While
                    If hitStart >= e Then Exit Do
                    hitLen = 0
                    While hitStart + hitLen < e AndAlso (doc.Formats(hitStart + hitLen).Highlight <> 0) = (Highlight <> 0)
                        hitLen += 1
                    End While
                Else
                    If Text = "" Then Exit Do
                    Dim m As Match = pattern.Match(doc.Chars.ToString(pos, e - pos))
                    If Not m.Success OrElse m.Length = 0 Then Exit Do
                    hitStart = pos + m.Index
                    hitLen = m.Length
                    If MatchWildcards Then replaced = m.Result(Regex.Replace(Replacement.Text, "\\(\d)", "$$$1"))
                End If
                any = True
                If mode = 0 Then
                    owner.SetBounds(hitStart, hitStart + hitLen)
                    Exit Do
                End If
                Dim hit As New Range(doc, hitStart, hitStart + hitLen)
                If Not formatOnly Then hit.Text = replaced
                ' Word applies its current default highlight colour. This stub always uses yellow.
                If Replacement.Highlight <> 9999999 Then hit.HighlightColorIndex = If(Replacement.Highlight = 0, 0, WdColorIndex.wdYellow)
                e += hit.EndPos - (hitStart + hitLen)
                pos = hit.EndPos
                If mode = 1 Then Exit Do
            Loop
            _Found = any
            Return any
        End Function
    End Class

    Public Class Comments
        Implements IEnumerable
        Friend ReadOnly Items As New List(Of Comment)
        Friend Doc As Document

        Public Function Add(Range As Range, Optional Text As Object = Nothing) As Comment
            Dim c As New Comment(Me, Range.Duplicate, CStr(If(Text, "")))
            Items.Add(c)
            Doc.Changed()
            Return c
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Integer) As Comment
            Get
                Return Items(Index - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

    Public Class Comment
        Private ReadOnly parentList As Comments
        Private authorName As String
        ''' <summary>The commented text in the document.</summary>
        Public ReadOnly Property Scope As Range
        ''' <summary>The comment's own text, a story of its own.</summary>
        Public ReadOnly Property Range As Range

        Friend Sub New(list As Comments, commentedRange As Range, text As String)
            parentList = list
            Scope = commentedRange
            authorName = list.Doc.App.UserName
            Range = New Document(text, list.Doc).Content
        End Sub

        Public Property Author As String
            Get
                Return authorName
            End Get
            Set(value As String)
                authorName = value
                parentList.Doc.Changed()
            End Set
        End Property

        Public Sub Delete()
            parentList.Items.Remove(Me)
            parentList.Doc.Changed()
        End Sub
    End Class
End Namespace
