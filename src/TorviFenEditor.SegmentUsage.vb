' Keeps running totals of tokens, elapsed milliseconds and segment calls, which
' AccumulateSegmentUsage adds to and ResetSegmentUsage sets back to zero.
Imports System.Management
Imports System.Threading
Imports System.Timers

Partial Public Class TorviFenEditor
    Inherits System.Windows.Forms.Form

    Private WithEvents btnPasteToDoc As System.Windows.Forms.Button
    Private WithEvents btnSkip As System.Windows.Forms.Button
    Private WithEvents btnSaveWebPage As System.Windows.Forms.Button
    Private WithEvents btnPrevParagraph As System.Windows.Forms.Button
    Private WithEvents btnStart As System.Windows.Forms.Button
    Private WithEvents btnSend As System.Windows.Forms.Button
    Private WithEvents btnReplaceAll As System.Windows.Forms.Button
    Private WithEvents btnClear As Windows.Forms.Button

    ''' <summary>
    ''' Each call adds its tokens and time and counts one call; each Interlocked addition is atomic
    ''' on its own, but the three totals are updated one after another, not as a group.
    ''' </summary>
    Private Sub AccumulateSegmentUsage(tokenUsed As Integer, elapsedMs As Long)
        System.Threading.Interlocked.Add(TaskTokenUsed, CLng(tokenUsed))
        System.Threading.Interlocked.Add(TaskDurationMs, elapsedMs)
        System.Threading.Interlocked.Increment(TaskSegmentCalls)
    End Sub

    ''' <summary>
    ''' After this, a call to AccumulateSegmentUsage(120, 450) leaves 120 tokens, 450 ms and 1 call.
    ''' </summary>
    Private Sub ResetSegmentUsage()
        TaskTokenUsed = 0
        TaskDurationMs = 0
        TaskSegmentCalls = 0
    End Sub

End Class
