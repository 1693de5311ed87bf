' Stand-in for the COM running-object table, which Mono does not have (its
' Marshal.GetActiveObject throws NotImplementedException). Visual Basic binds this class, declared
' in the project's own source, before the framework's Marshal, so every call as the program writes
' it reaches these two members. GetActiveObject hands out the Word stand-in while
' WORD_STANDIN_DOC names a file, and otherwise throws as the real lookup does when nothing runs.
Imports System.IO

Namespace Global.System.Runtime.InteropServices
    Public NotInheritable Class Marshal
        Private Shared wordApp As Microsoft.Office.Interop.Word.Application

        Public Shared Function GetActiveObject(progID As String) As Object
            Dim path As String = Environment.GetEnvironmentVariable("WORD_STANDIN_DOC")
            If progID = "Word.Application" AndAlso Not String.IsNullOrEmpty(path) AndAlso File.Exists(path) Then
                If wordApp Is Nothing Then wordApp = New Microsoft.Office.Interop.Word.Application()
                Return wordApp
            End If
            Throw New COMException("操作无法使用 (" & progID & ")", &H800401E3)
        End Function

        ''' <summary>The stand-in holds no COM reference count; nothing is left to release.</summary>
        Public Shared Function ReleaseComObject(o As Object) As Integer
            Return 0
        End Function
    End Class
End Namespace
