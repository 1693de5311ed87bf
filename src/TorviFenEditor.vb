' Holds the designer-declared controls and the working state of a Windows Forms window. That state
' spans a typed Word automation instance, late-bound Word and WPS objects, document metadata
' strings, segment and batch counters, HTML template text, theme colour sets, chemical-formula
' formatting rules and zoom bookkeeping. Dispose releases the designer component container before
' handing off to the base form. Fields declared without New stay Nothing until some code assigns
' them, and numeric and Boolean fields start at 0 and False.
Imports Microsoft.Office.Interop

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class TorviFenEditor
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The container is disposed only on an explicit dispose (disposing True) and only if it
        ' was created; a finalizer-driven call skips it.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Placed in Finally so the base form's own cleanup still runs when components.Dispose
            ' throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets methods in this partial class bind to these controls' events through Handles
    ''' clauses; the fields stay Nothing until assigned.
    ''' </summary>
    Friend WithEvents rtbSentence1 As System.Windows.Forms.RichTextBox
    Friend WithEvents rtbReplace1 As System.Windows.Forms.RichTextBox
    Friend WithEvents rtbNote1 As System.Windows.Forms.RichTextBox
    Friend WithEvents PicLogo As System.Windows.Forms.PictureBox
    Friend WithEvents rtbAImsgs As System.Windows.Forms.RichTextBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents WebTime As System.Windows.Forms.WebBrowser
    Friend WithEvents lblClose As System.Windows.Forms.Label
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents lblmin As System.Windows.Forms.Label
    Friend WithEvents lblTitleCN As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblTitleEN As System.Windows.Forms.Label
    Friend WithEvents lblSetting As System.Windows.Forms.Label
    Friend WithEvents lblAbout As System.Windows.Forms.Label
    Friend WithEvents lblRoleToggle As System.Windows.Forms.Label
    Friend WithEvents ckbMinToMax As System.Windows.Forms.CheckBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents lblFontSize As System.Windows.Forms.Label
    Friend WithEvents CBoxNote As System.Windows.Forms.CheckBox
    Friend WithEvents SegmentInputBox1 As System.Windows.Forms.RichTextBox
    Friend WithEvents SegmentInputBox2 As System.Windows.Forms.RichTextBox
    Friend WithEvents ReviewTextBox As System.Windows.Forms.RichTextBox
    Friend WithEvents NoteTextBox As System.Windows.Forms.RichTextBox
    Friend WithEvents OutputTextBox As System.Windows.Forms.RichTextBox
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents PageBrowser As System.Windows.Forms.WebBrowser
    Friend WithEvents lblProgress As System.Windows.Forms.Label
    Friend WithEvents TimerMonitor As System.Windows.Forms.Timer
    Friend WithEvents chkManualInput As System.Windows.Forms.CheckBox
    Friend WithEvents rtbEditTemplate As System.Windows.Forms.RichTextBox
    Friend WithEvents rtbReportTemplate As System.Windows.Forms.RichTextBox
    Friend WithEvents rtbIndexTemplate As System.Windows.Forms.RichTextBox
    Friend WithEvents cboxAuto As System.Windows.Forms.CheckBox
    Friend WithEvents chkNote As System.Windows.Forms.CheckBox
    Friend WithEvents btnNext As System.Windows.Forms.Button
    Friend WithEvents btnPrev As System.Windows.Forms.Button
    Friend WithEvents chkNotToReplace As System.Windows.Forms.CheckBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lblZoom As System.Windows.Forms.Label
    Friend WithEvents lblUpdateNotify As System.Windows.Forms.Label
    Friend WithEvents TimerNotifyFlash As System.Windows.Forms.Timer

    Dim msgShown As Boolean
    ''' <summary>
    ''' Created empty at construction, so it can be appended to without a prior Nothing check; each
    ''' entry is a string-to-string dictionary.
    ''' </summary>
    Private messagesHistory As New List(Of Dictionary(Of String, String))

    ''' <summary>
    ''' Strongly typed through the Interop import, unlike wordApp, wpsApp, currentDoc and
    ''' currentSelection declared below as Object, whose members are resolved late-bound at run
    ''' time.
    ''' </summary>
    Public app As Word.Application
    Dim logFilePath As String
    Dim declinedLogFilePath As String
    Dim appName As String

    Dim docxFilePath As String
    Dim chineseTitle As String
    Dim englishTitle As String
    Dim chineseAbstract As String
    Dim englishAbstract As String
    Dim chineseKeywords As String
    Dim englishKeywords As String
    Dim chineseClassificationNumber As String

    ''' <summary>
    ''' No New here, so both lists are Nothing until assigned and must be created before Add is
    ''' called.
    ''' </summary>
    Dim chartTitles As List(Of String)
    Dim sectionTitles As List(Of String)

    Dim isProofed As Boolean
    Dim originalFontSize As Single

    Dim wordApp As Object
    Dim FontSize As Integer

    Dim originalUserName As String

    Dim sel_txt_start As Integer
    Dim sel_txt_end As Integer

    Dim isReference As Boolean
    Dim DocIsOpen As Boolean

    Dim PiecesN As Integer
    Dim PiecesN2 As Integer
    Dim PiecesTotal As Integer

    ''' <summary>
    ''' Also Nothing until assigned; currentBatch and the other counters below start at 0 and the
    ''' flags at False.
    ''' </summary>
    Private articleSegments As List(Of String)
    Private currentBatch As Integer
    Private groupCompleted As Boolean
    Private lastCompletedCount As Integer

    Private isEndofDoc As Boolean
    Private endOfDocumentCount As Integer

    Public currentIndex As Integer
    ''' <summary>
    ''' A list of live Word.Range objects; currentIndex is Public, so code outside the form can read
    ''' or change the position.
    ''' </summary>
    Private wordRanges As List(Of Word.Range)
    Dim FirstLine As String

    ' 段落完成状态
    Private CompletedSegments As Integer
    Private TotalSegments As Integer

    ''' <summary>
    ''' Long rather than Integer gives room for totals beyond 2,147,483,647 tokens or milliseconds.
    ''' </summary>
    Private TaskTokenUsed As Long
    Private TaskDurationMs As Long
    Private TaskSegmentCalls As Integer


    Private lastText1 As String
    Private lastText2 As String
    Private lastText3 As String
    Private lastText4 As String
    Private lastText5 As String


    Private rtbN1 As Integer
    Private rtbN2 As Integer
    Private rtbN3 As Integer
    Private rtbN4 As Integer
    Private rtbN5 As Integer

    Private htmlTemplate As String
    Private EditTemplate As String
    Private IndexTemplate As String
    Private originalPath As String
    Private originalDir As String
    Private originalName As String
    Private newFileName As String
    Private newFullPath As String

    Private groupCounted As Boolean


    Private currentBatchSize As Integer

    ''' <summary>
    ''' Starts as an empty list while currentSendIndex starts at 0, so the first index it can
    ''' address is 0.
    ''' </summary>
    Private SegmentsList As New List(Of DocumentSegment)
    Private currentSendIndex As Integer

    Dim wpsApp As Object
    Dim currentDoc As Object
    Dim currentSelection As Object
    Dim SelectMode As Integer
    Dim tmpStr As String

    ' Word常量
    Private Const wdParagraph As Integer = 4
    ''' <summary>
    ''' These match Word's enum values as plain integers: wdCharacter and wdCollapseStart are 1,
    ''' wdCollapseEnd and wdMove are 0, and wdParagraph above is 4. Plain integers suit the
    ''' Object-typed references, which have no typed enums.
    ''' </summary>
    Private Const wdCharacter As Integer = 1
    Private Const wdCollapseStart As Integer = 1
    Private Const wdCollapseEnd As Integer = 0
    Private Const wdMove As Integer = 0

    Dim TempDocPath As String

    ' ====================== 全局变量声明 ======================
    Dim sentenceStart As Long
    Dim sentenceEnd As Long
    Private originalClipboardContent As IDataObject

    ''' <summary>
    ''' SetWindowPos values: -1 places a window in the topmost z-order, 2 and 1 keep its position
    ''' and size, and &amp;H10 stops it from being activated. Or-ing the three flags gives 2 Or 1 Or
    ''' 16 = 19.
    ''' </summary>
    Const HWND_TOPMOST = -1
    Const SWP_NOMOVE = 2
    Const SWP_NOSIZE = 1
    Const SWP_NOACTIVATE = &H10
    Private isDragging As Boolean
    Private startPoint As System.Drawing.Point

    ''' <summary>
    ''' Window handles are marshalled as IntPtr; SendMessage is declared Auto, so the platform picks
    ''' the ANSI or Unicode entry point.
    ''' </summary>
    Private Declare Function SetWindowPos Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As Integer) As Boolean

    Private Declare Auto Function SendMessage Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As IntPtr) As Integer

    ''' <summary>
    ''' Each theme bundles three colours: form background, panel background and text colour.
    ''' </summary>
    Private ReadOnly CNTheme As New ThemeColor With {.FormBack = System.Drawing.Color.CornflowerBlue, .PanelBack = System.Drawing.Color.LightSteelBlue, .ForeColor = System.Drawing.Color.Black}
    Private ReadOnly ENTheme As New ThemeColor With {.FormBack = System.Drawing.Color.SteelBlue, .PanelBack = System.Drawing.Color.LightBlue, .ForeColor = System.Drawing.Color.Navy}
    Private ReadOnly SSCITheme As New ThemeColor With {.FormBack = System.Drawing.Color.DarkSeaGreen, .PanelBack = System.Drawing.Color.Honeydew, .ForeColor = System.Drawing.Color.DarkGreen}
    Private ReadOnly ProofTheme As New ThemeColor With {.FormBack = System.Drawing.Color.Peru, .PanelBack = System.Drawing.Color.Wheat, .ForeColor = System.Drawing.Color.SaddleBrown}
    ''' <summary>
    ''' Maps formula text to (Integer, Integer, "sub"/"super") entries. The numbers fit a zero-based
    ''' start and a length. For "SO42-", (2,1) selects "4" and (3,2) selects "2-". For "Fe3+", (2,2)
    ''' selects "3+".
    ''' </summary>
    Private ReadOnly chemicalRules As New Dictionary(Of String, List(Of Tuple(Of Integer, Integer, String))) From {
        {"CO2", New List(Of Tuple(Of Integer, Integer, String)) From {Tuple.Create(2, 1, "sub")}},
        {"H2O", New List(Of Tuple(Of Integer, Integer, String)) From {Tuple.Create(1, 1, "sub")}},
        {"Fe3+", New List(Of Tuple(Of Integer, Integer, String)) From {Tuple.Create(2, 2, "super")}},
        {"SO42-", New List(Of Tuple(Of Integer, Integer, String)) From {Tuple.Create(2, 1, "sub"), Tuple.Create(3, 2, "super")}}}
    ''' <summary>
    ''' ReadOnly with no initializer, so these arrays can only be set in a constructor of this class
    ''' and otherwise remain Nothing.
    ''' </summary>
    Private ReadOnly chineseEndChars As Char()
    Private ReadOnly englishEndChars As Char()
    Private ReadOnly extraEndChars As Char()

    Private zoomPercentValue As Integer
    Private originalFormWidthValue As Integer
    Private originalFormHeightValue As Integer
    ''' <summary>
    ''' Keyed by control instance, so each control holds one original bounds rectangle and one
    ''' original font. Adding the same control again with Add throws.
    ''' </summary>
    Private originalControlsInfoDict As New Dictionary(Of System.Windows.Forms.Control, System.Drawing.Rectangle)
    Private originalFontsInfoDict As New Dictionary(Of System.Windows.Forms.Control, System.Drawing.Font)
    Private updateVersion As String
    Private updateDownloadUrl As String
End Class
