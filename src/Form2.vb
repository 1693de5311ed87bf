Public Class Form2

    Private Sub Form2_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' isAuthoredUser read both settings at start, and 更新 keeps them current.
        txtAPI.Text = GlobalVariables.TAEdsAPI
        txtSerial.Text = GlobalVariables.QuareraAPIkey
    End Sub

    Private Sub btnUpdate_Click(sender As Object, e As EventArgs) Handles btnUpdate.Click
        ' The user's own DeepSeek key is used by the next request at once and read back by
        ' isAuthoredUser at the next start.
        Dim ownKey As String = txtAPI.Text.Trim
        SaveSetting("MyApp", "bin", "TAEdsAPI", ownKey)
        GlobalVariables.TAEdsAPI = ownKey
        If ownKey <> "" Then
            GlobalVariables.apiKey = ownKey
            GlobalVariables.isYourAPI = True
        End If

        ' The serial number is stored, and only the licence service's answer authorises it.
        Dim serial As String = txtSerial.Text.Trim
        SaveSetting("MyApp", "License", "QuareraAPIkey", serial)
        GlobalVariables.QuareraAPIkey = serial
        If serial = "" Then
            lblStatus.Text = "已更新"
        ElseIf GlobalVariables.VerifyApiKey(serial) Then
            GlobalVariables.isAuthored = True
            lblStatus.Text = "序列号验证成功"
        Else
            lblStatus.Text = "序列号验证失败：" & GlobalVariables.LastVerifyMessage
        End If
    End Sub

    Private Sub btnApplySerial_Click(sender As Object, e As EventArgs) Handles btnApplySerial.Click
        FormDirection.Show()
    End Sub
End Class
