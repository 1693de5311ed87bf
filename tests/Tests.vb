' One test a job (J1–J20 of the plan), driven through the program's own controls, then tests of
' the rules and error paths the jobs rest on.
Module Tests
    Public ReadOnly Cases As New List(Of TestCase) From {
        New TestCase With {.Name = "start", .Body = AddressOf StartsAsTrialUser}
    }

    ' J1: the licence check asks for a serial number, the trial goes on with 30 uses, the main
    ' window and index page come up, the paper is connected and the API check passes.
    Private Async Function StartsAsTrialUser(phase As Integer) As Task
        Await Task.Delay(1500)
        Check(Messages.Contains("请输入序列号"), "the licence check asked for a serial number")
        Check(Not Messages.Any(Function(m) m.StartsWith("API key不可用")), "the API check passed")
        Check(Not CBool(Glob("isAuthored")) AndAlso CInt(Glob("leftTryN")) = 30, "30 trial uses left")
        Check(C("lblProgress").Text = "已用次数：0", "used count shown")
        Check(Fld("currentDoc") IsNot Nothing, "the paper is connected")
        Check(C("lblRoleToggle").Text = "中" AndAlso C("lblZoom").Text = "100%", "role and zoom")
        Check(Application.OpenForms.OfType(Of FormDirection)().Any(), "the trial form is shown to a new user")
        Check(Not C("lblUpdateNotify").Visible, "no update notice while the update service is absent")
    End Function
End Module
