' Sends usage telemetry and checks license keys against a remote HTTP service, then shows the
' license state when the form loads. SendUsageLog collects values from GlobalVariables and posts
' them as JSON. VerifyApiKey and VerifyKeyWithStats send the key and machine code in a GET query
' and return the parsed JSON reply as a dictionary. On load, a key saved in the registry is
' verified, and a successful check sets GlobalVariables.isAuthored, which later log entries report
' as license_status.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Web.Script.Serialization


Partial Public Class TorviFenEditor
    Inherits Form

#Region "日志发送 JS和后续完善"

    ' 日志发送函数
    Public Async Sub SendUsageLog(actionStr As String, Optional pointsUsed As Integer = 0, Optional durationSeconds As Integer = 0, Optional tokenUsed As Integer = 0)
        ' Because this is an Async Sub, callers cannot await it or see its errors. Every failure
        ' ends in the Catch below and only writes a debug line.
        Try
            ' The values are read from GlobalVariables at call time. license_status becomes "已授权"
            ' when isAuthored is true and "试用版" otherwise. The three counters default to 0 when
            ' the caller omits them.
            Dim logData = New Dictionary(Of String, Object) From {
                    {"local_ip", GetLocalIPAddress()},
                    {"program_id", GlobalVariables.softID},        ' 程序ID
                    {"program_name", GlobalVariables.softNameEN},    ' 程序名称
                    {"program_version", GlobalVariables.softVersion},    ' 版本号
                    {"total_usage_count", GlobalVariables.TAEN},    '统计共计使用？次
                    {"action", actionStr},            ' 动作类型点击
                    {"os_version", GlobalVariables.os_version},         ' 操作系统版本
                    {"dotnet_version", GlobalVariables.dotnet_version},     '框架
                    {"machine_code", GlobalVariables.thisDisk},                 '机器码
                    {"license_status", If(GlobalVariables.isAuthored, "已授权", "试用版")},
                    {"license_email", GlobalVariables.Email_User},
                    {"affiliation", GlobalVariables.Affiliation},
                    {"subject_category", direction()},          '段位
                    {"points_used", pointsUsed},        '消耗积分数量
                    {"duration_seconds", durationSeconds},    '点击耗时
                    {"token_used", tokenUsed} '消耗token数量
                }
            Dim serializer As New JavaScriptSerializer()
            Dim json As String = serializer.Serialize(logData)

            Using client As New HttpClient()
                Dim content = New StringContent(json, Encoding.UTF8, "application/json")
                ' The 10-second limit covers the whole request. When it expires, the call throws
                ' and the Catch handles it.
                client.Timeout = TimeSpan.FromSeconds(10)

                Dim response As HttpResponseMessage = Await client.PostAsync("https://www.service-host.example/AI/log.php", content)
                ' The body is read whatever the status code, so both branches below log the
                ' server's text.
                Dim result As String = Await response.Content.ReadAsStringAsync()

                If response.IsSuccessStatusCode Then
                    Debug.WriteLine("日志发送成功: " & result)
                Else
                    Debug.WriteLine("日志发送失败: " & result)
                End If
            End Using
        Catch ex As Exception
            Debug.WriteLine("日志发送异常: " & ex.Message)
        End Try
    End Sub

#End Region

#Region "序列号验证"

    ''' <summary>
    ''' 验证API密钥并获取会员信息
    ''' </summary>
    ''' <param name="apiKey">API密钥</param>
    ''' <param name="machineCode">机器码</param>
    ''' <returns>包含会员信息的字典</returns>
    Public Async Function VerifyApiKey(apiKey As String, machineCode As String) As Task(Of Dictionary(Of String, Object))
        ' EscapeDataString percent-encodes the values, so characters such as & or = in a key
        ' cannot split the query string.
        Dim url As String = $"https://www.service-host.example/ai/api_verify_key.php?api_key={Uri.EscapeDataString(apiKey)}&machine_code={Uri.EscapeDataString(machineCode)}"

        Using client As New System.Net.Http.HttpClient()
            ' There is no Try here. A failed request, or a non-success status that makes
            ' GetStringAsync throw, reaches the caller as an exception.
            Dim response As String = Await client.GetStringAsync(url)

            Dim deserializer As New JavaScriptSerializer()
            ' Raising MaxJsonLength stops large replies from failing to deserialize. Nested JSON
            ' objects come back as nested dictionaries.
            deserializer.MaxJsonLength = Integer.MaxValue
            deserializer.RecursionLimit = 100

            Return deserializer.Deserialize(Of Dictionary(Of String, Object))(response)
        End Using
    End Function

#End Region


#Region "序列号使用统计 "


    ' 方式1: 一次性获取验证结果和统计 ===
    Public Shared Async Function VerifyKeyWithStats(apiKey As String) As Task(Of Dictionary(Of String, Object))
        Dim machineCode As String = GlobalVariables.thisDisk
        Dim productCode As String = GlobalVariables.ProductCode
        Dim verifyUrl As String = $"https://www.service-host.example/ai/api_verify_short.php?api_key={Uri.EscapeDataString(apiKey)}&product_code={productCode}&machine_code={Uri.EscapeDataString(machineCode)}"

        Try
            Dim response As String = Await GetJsonAsync(verifyUrl)
            Dim result = ParseJsonToDict(response)

            Return result
        Catch ex As Exception
            ' Failures of the request or of parsing come back as a dictionary with success False
            ' and the exception text. Callers therefore check "success" instead of catching.
            Return New Dictionary(Of String, Object) From {
                {"success", False},
                {"message", ex.Message}
            }
        End Try
    End Function

    Private Shared Async Function GetJsonAsync(url As String) As Task(Of String)
        Dim request = DirectCast(WebRequest.Create(url), HttpWebRequest)
        request.Method = "GET"
        ' HttpWebRequest.Timeout is set in milliseconds, so 10000 is ten seconds.
        request.Timeout = 10000 ' 10秒超时

        ' GetResponseAsync throws a WebException for error status codes. That exception lands in
        ' the Catch of VerifyKeyWithStats.
        Using response = DirectCast(Await request.GetResponseAsync(), HttpWebResponse)
            Using reader = New StreamReader(response.GetResponseStream())
                Return Await reader.ReadToEndAsync()
            End Using
        End Using
    End Function


#End Region


#Region "登录器从主程序菜单下载 "

    Private Async Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim savedApiKey As String = LoadApiKeyFromRegistry()
        ' Verification only runs when a key was saved earlier. A failed check leaves the label and
        ' isAuthored unchanged.
        If Not String.IsNullOrEmpty(savedApiKey) Then
            Dim verifyResult = Await QuareraKeyInfo.VerifyKeyAsync(savedApiKey, GlobalVariables.thisDisk)
            If verifyResult.Success Then
                ' For example, IsMember = 1 shows 正式会员, and any other value shows 试用者.
                lblStatus.Text = $"✅ 已授权 | {verifyResult.ProductName} | {If(verifyResult.IsMember = 1, "正式会员", "试用者")} | 剩余{verifyResult.DaysLeft}天 | 已使用{verifyResult.UsageCount}次"
                '更新本地注册表统计
                SaveSetting("MyApp", "License", "UsageCount", verifyResult.UsageCount.ToString())
                SaveSetting("MyApp", "License", "ExpiresAt", verifyResult.ExpiresAt)
                ' Setting this flag makes later SendUsageLog calls report the licensed status.
                GlobalVariables.isAuthored = True
                Debug.Print(lblStatus.Text)
            Else
            End If
        Else
            lblStatus.Text = "⚠️ 序列号可能未激活或已失效"
        End If

    End Sub

#End Region

End Class
