' Runs each test as a new trial user: a child process of this program with its own HOME (Mono keeps
' the VB settings there), a fresh copy of the sample paper for the Word stand-in, and apiUrl
' pointed at the DeepSeek stand-in. The child starts the program from its own entry point and
' drives the real main form from a timer on the UI thread; message boxes are answered as a user
' would and their texts kept in Messages.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection

Public Class TestCase
    Public Name As String
    Public Phases As Integer = 1
    Public WithDocument As Boolean = True
    Public ApiUp As Boolean = True
    Public Body As Func(Of Integer, Task)
End Class

Module Harness
    Public ReadOnly Messages As New List(Of String)
    Public Form As TorviFenEditor
    ''' <summary>The path a save dialog is answered with; Nothing cancels it.</summary>
    Public SaveAs As String
    Private Const All As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static

    Sub Main(args As String())
        ' No arguments runs every test, test names run those, a name and a phase is one child.
        If args.Length = 2 AndAlso IsNumeric(args(1)) Then RunChild(args(0), CInt(args(1))) Else RunAll(args)
    End Sub

    Private Sub RunAll(only As String())
        Dim binDir As String = AppDomain.CurrentDomain.BaseDirectory
        Dim root As String = binDir
        While Not File.Exists(Path.Combine(root, "stubs", "Word", "sample.txt"))
            root = Path.GetDirectoryName(root.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Dim port As Integer = FreePort(), closedPort As Integer = FreePort()
        Dim requestLog As String = Path.GetTempFileName()
        Dim standIn = Process.Start(New ProcessStartInfo("mono", $"""{Path.Combine(binDir, "DeepSeekStandIn.exe")}"" {port} ""{requestLog}""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        standIn.StandardOutput.ReadLine()
        Dim passed As Integer = 0, failed As Integer = 0
        For Each t In Tests.Cases.Where(Function(c) only.Length = 0 OrElse only.Contains(c.Name))
            Dim home As String = Path.Combine(Path.GetTempPath(), "belberia-test-" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(home)
            File.Copy(Path.Combine(root, "stubs", "Word", "sample.txt"), Path.Combine(home, "论文.txt"))
            Dim ok As Boolean = True
            For phase As Integer = 1 To t.Phases
                Dim info As New ProcessStartInfo("mono", $"""{Assembly.GetExecutingAssembly().Location}"" {t.Name} {phase}") With {.UseShellExecute = False}
                info.EnvironmentVariables("HOME") = home
                info.EnvironmentVariables("MONO_IOMAP") = "all"
                info.EnvironmentVariables("TEST_DOC") = Path.Combine(home, "论文.txt")
                info.EnvironmentVariables("WORD_STANDIN_DOC") = If(t.WithDocument, Path.Combine(home, "论文.txt"), "")
                info.EnvironmentVariables("DEEPSEEK_URL") = $"http://127.0.0.1:{If(t.ApiUp, port, closedPort)}/v1/chat/completions"
                info.EnvironmentVariables("DEEPSEEK_LOG") = requestLog
                Using child = Process.Start(info)
                    If Not child.WaitForExit(180000) Then child.Kill() : Console.WriteLine($"  {t.Name}: timed out")
                    ok = ok AndAlso child.HasExited AndAlso child.ExitCode = 0
                End Using
                If Not ok Then Exit For
            Next
            Console.WriteLine(If(ok, "PASS ", "FAIL ") & t.Name)
            If ok Then passed += 1 Else failed += 1
        Next
        standIn.Kill()
        Console.WriteLine($"{passed} passed, {failed} failed")
        Environment.Exit(If(failed > 0, 1, 0))
    End Sub

    Private Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    <STAThread>
    Private Sub RunChild(name As String, phase As Integer)
        SaveSetting("MyApp", "bin", "apiUrl", Environment.GetEnvironmentVariable("DEEPSEEK_URL"))
        Dim t As TestCase = Tests.Cases.First(Function(c) c.Name = name)
        Dim answerer As New Timer() With {.Interval = 100}
        AddHandler answerer.Tick, AddressOf AnswerBoxes
        answerer.Start()
        Dim starter As New Timer() With {.Interval = 300}
        AddHandler starter.Tick, Sub()
                                     starter.Stop()
                                     RunScript(t, phase)
                                 End Sub
        starter.Start()
        GetType(TorviFenEditor).Assembly.EntryPoint.Invoke(Nothing, {New String() {}})
        Console.WriteLine($"  {name}/{phase}: the program ended before the test did")
        Environment.Exit(1)
    End Sub

    Private Async Sub RunScript(t As TestCase, phase As Integer)
        Try
            Await Until(Function() Application.OpenForms.OfType(Of TorviFenEditor)().Any(Function(f) f.Visible AndAlso f.Controls.Find("lblProgress", True)(0).Text.StartsWith("已用次数")), 30000)
            Form = Application.OpenForms.OfType(Of TorviFenEditor)().First()
            Await t.Body(phase)
            Console.WriteLine($"  {t.Name}/{phase}: ok")
            Environment.Exit(0)
        Catch ex As Exception
            Console.WriteLine($"  {t.Name}/{phase}: {ex.Message}")
            Console.WriteLine("  messages: " & String.Join(" | ", Messages))
            If File.Exists(DocPath & ".live.txt") Then Console.WriteLine("  paper: " & Live())
            Environment.Exit(1)
        End Try
    End Sub

    ''' <summary>Answers every open message box with its default button and keeps its text, and a save dialog with SaveAs.</summary>
    Private Sub AnswerBoxes(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If f.GetType().Name = "DialogForm" AndAlso f.Visible AndAlso f.Text = "Save As" Then
                Dim buttons = f.Controls.OfType(Of Button)()
                If SaveAs Is Nothing Then buttons.First(Function(b) b.Text = "Cancel").PerformClick() : Continue For
                f.Controls.OfType(Of ComboBox)().First(Function(b) b.DropDownStyle = ComboBoxStyle.DropDown).Text = SaveAs
                buttons.First(Function(b) b.Text = "Save").PerformClick()
            End If
            If f.GetType().Name <> "MessageBoxForm" OrElse Not f.Visible Then Continue For
            Messages.Add(CStr(f.GetType().GetField("msgbox_text", All).GetValue(f)))
            f.DialogResult = DialogResult.OK
        Next
    End Sub

    Public Async Function Until(condition As Func(Of Boolean), Optional timeoutMs As Integer = 20000, Optional what As String = "") As Task
        Dim sw As Stopwatch = Stopwatch.StartNew()
        While Not condition()
            If sw.ElapsedMilliseconds > timeoutMs Then Throw New Exception("timed out waiting: " & what)
            Await Task.Delay(100)
        End While
    End Function

    Public Sub Check(condition As Boolean, what As String)
        If Not condition Then Throw New Exception("failed: " & what)
    End Sub

    Public Function C(name As String) As Control
        Return Form.Controls.Find(name, True)(0)
    End Function

    ''' <summary>A user's click: PerformClick on a button, the Click event (and its toggle) elsewhere.</summary>
    Public Sub Click(target As Control)
        If TypeOf target Is Button Then
            DirectCast(target, Button).PerformClick()
        Else
            GetType(Control).GetMethod("OnClick", All).Invoke(target, {EventArgs.Empty})
        End If
    End Sub

    Public Sub Click(name As String)
        Click(C(name))
    End Sub

    ' A field of the main form; a WithEvents field is read through its property.
    Public Function Fld(name As String) As Object
        Dim field = GetType(TorviFenEditor).GetField(name, All)
        If field Is Nothing Then Return GetType(TorviFenEditor).GetProperty(name, All).GetValue(Form)
        Return field.GetValue(Form)
    End Function

    Public Sub SetFld(name As String, value As Object)
        GetType(TorviFenEditor).GetField(name, All).SetValue(Form, value)
    End Sub

    Public Function Run(name As String, ParamArray args As Object()) As Object
        Return GetType(TorviFenEditor).GetMethod(name, All).Invoke(Form, args)
    End Function

    ''' <summary>A member of the GlobalVariables module.</summary>
    Public Function Glob(name As String) As Object
        Return GetType(TorviFenEditor).Assembly.GetType("BelbeRia.GlobalVariables").GetField(name, All).GetValue(Nothing)
    End Function

    Public Sub SetGlob(name As String, value As Object)
        GetType(TorviFenEditor).Assembly.GetType("BelbeRia.GlobalVariables").GetField(name, All).SetValue(Nothing, value)
    End Sub

    Public Function Edits() As List(Of Dictionary(Of String, String))
        Return CType(Glob("edits"), List(Of Dictionary(Of String, String)))
    End Function

    Public ReadOnly Property DocPath As String
        Get
            Return Environment.GetEnvironmentVariable("TEST_DOC")
        End Get
    End Property

    ''' <summary>The paper as the Word stand-in last wrote it, with its formatting tags and comments.</summary>
    Public Function Live() As String
        Return File.ReadAllText(DocPath & ".live.txt")
    End Function

    ''' <summary>The Word stand-in's application, as the program connected to it.</summary>
    Public Function Word() As Object
        Return Fld("wpsApp")
    End Function

    Public Function Status() As String
        Return C("lblStatus").Text
    End Function
End Module
