Imports System.Net
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Management

Public Class QuareraKeyInfo

#Region "Key格式说明"
    ' ==========================================================================
    ' Key格式：SN-XXXXXX-XXXXXX-XXXXXX
    '
    ' 第一段 XXXXXX:
    '   - 产品缩写: 2位 (C1=春林智编, M1=马克智绘, C2=春林智版, E1=ECbox)
    '   - 会员标识: 1位 (1=会员, 其他=非会员)
    '   - 用户ID: 3位16进制
    '
    ' 第二段 XXXXXX (设备码Hash - 机器码的MD5前6位):
    '   - 用于绑定设备，防止Key被复制到其他机器
    '
    ' 第三段 XXXXXX (到期天数16进制 + 校验码):
    '   - 到期天数: 4位16进制，从2026-01-01起算
    '   - 校验码: 2位16进制 = MD5(产品缩写+会员标识+用户ID+设备码+到期天数)的前2位
    ' ==========================================================================

    ''' <summary>
    ''' 产品缩写到产品代码的映射
    ''' </summary>
    Private Shared ReadOnly ProductMap As New Dictionary(Of String, String)() From {
        {"C1", "春林智编"},
        {"M1", "马克智绘"},
        {"C2", "春林智版"},
        {"E1", "ECbox"}
    }

    ''' <summary>
    ''' 产品缩写到完整产品代码的映射
    ''' </summary>
    Private Shared ReadOnly ProductCodeMap As New Dictionary(Of String, String)() From {
        {"C1", "CA-E-2026"},
        {"M1", "MP-2026"},
        {"C2", "CA-P-2026"},
        {"E1", "ECb-2026"}
    }

#End Region

#Region "Key信息数据结构"
    ''' <summary>
    ''' Key详细信息结构（用于UI显示）
    ''' </summary>
    Public Class KeyDetail
        ''' <summary>
        ''' Only GetFullInfo and QueryApiKeyDetails ever set this to True. ParseKey leaves it False
        ''' and reports its checksum outcome through IsLocalValid instead.
        ''' </summary>
        Public Property IsValid As Boolean = False
        Public Property IsLocalValid As Boolean = False
        ''' <summary>
        ''' Holds 1 only when the member digit of the first segment is exactly "1" or the server
        ''' reports 1. Any other digit yields 0.
        ''' </summary>
        Public Property IsMember As Integer = 0
        Public Property UsageCount As Integer = 0
        Public Property KeyString As String = ""
        Public Property UserId As String = ""
        Public Property ProductShortCode As String = ""
        Public Property ProductCode As String = ""
        Public Property ProductName As String = ""
        Public Property MachineCodeHash As String = ""
        ''' <summary>
        ''' Kept as text so that the locally derived "yyyy-MM-dd HH:mm:ss" value and whatever string
        ''' the server returns can share one field.
        ''' </summary>
        Public Property ExpiresAt As String = ""
        ''' <summary>
        ''' ParseKey clamps this at 0, so an expired key shows 0 rather than a negative count.
        ''' </summary>
        Public Property DaysLeft As Integer = 0
        Public Property CreatedAt As String = ""
        Public Property Message As String = ""
        ''' <summary>
        ''' GetFullInfo sets 200 on a successful server check. Every other path leaves the default
        ''' 0.
        ''' </summary>
        Public Property ErrorCode As Integer = 0
    End Class

    ''' <summary>
    ''' 验证结果
    ''' </summary>
    Public Class VerifyResult
        ''' <summary>
        ''' True only when the server response contained a success flag of true. A locally
        ''' well-formed key alone never sets it.
        ''' </summary>
        Public Property Success As Boolean = False
        Public Property Message As String = ""
        Public Property UserId As String = ""
        Public Property ProductName As String = ""
        Public Property ExpiresAt As String = ""
        Public Property DaysLeft As Integer = 0
        Public Property IsMember As Integer = 0
        Public Property UsageCount As Integer = 0
    End Class
#End Region

#Region "API Key 本地解析 - 不需要服务器"
    ''' <summary>
    ''' 解析 API Key 格式（本地解析，不需要服务器）
    ''' 格式：SN-XXXXXX-XXXXXX-XXXXXX
    ''' </summary>
    Public Shared Function ParseKey(apiKey As String) As KeyDetail
        ' Fills the detail step by step and returns early with only Message set when the key is
        ' empty, lacks the prefix, or has the wrong shape. Later fields stay at their defaults on
        ' those paths.
        Dim detail As New KeyDetail
        detail.KeyString = apiKey

        If String.IsNullOrEmpty(apiKey) Then
            detail.Message = "API Key为空"
            Return detail
        End If

        If Not apiKey.StartsWith("SN-") Then
            detail.Message = "API Key格式错误（应以SN-开头）"
            Return detail
        End If

        Try
            ' Drops the three-character "SN-" prefix. Any extra dash in the body gives more than
            ' three parts and is rejected just below.
            Dim keyBody As String = apiKey.Substring(3)
            Dim parts As String() = keyBody.Split("-"c)
            If parts.Length <> 3 Then
                detail.Message = "API Key格式错误（应为 SN-XXXXXX-XXXXXX-XXXXXX）"
                Return detail
            End If

            Dim part1 As String = parts(0)
            Dim part2 As String = parts(1)
            Dim part3 As String = parts(2)

            ' 长度校验
            If part1.Length <> 6 OrElse part2.Length <> 6 OrElse part3.Length <> 6 Then
                detail.Message = "API Key各部分长度不正确"
                Return detail
            End If

            ' === 第一段: 产品缩写(2) + 会员标识(1) + 用户ID(3) ===
            Dim productShortCode As String = part1.Substring(0, 2)
            ' An unknown short code is not rejected. The key still goes through decoding, and the
            ' checksum alone decides IsLocalValid.
            If ProductMap.ContainsKey(productShortCode) Then
                detail.ProductShortCode = productShortCode
                detail.ProductName = ProductMap(productShortCode)
                detail.ProductCode = ProductCodeMap(productShortCode)
            Else
                detail.ProductShortCode = productShortCode
                detail.ProductName = "未知产品"
                detail.ProductCode = "UNKNOWN"
            End If

            Dim memberDigit As String = part1.Substring(2, 1)
            detail.IsMember = If(memberDigit = "1", 1, 0)

            Dim userIdHex As String = part1.Substring(3, 3)
            ' The three hex digits become a decimal id padded to five digits. For example, "01F"
            ' is 31 and yields "A00031".
            Dim userIdNum As Integer = Convert.ToInt32(userIdHex, 16)
            detail.UserId = "A" + userIdNum.ToString("D5")

            ' === 第二段: 设备码Hash ===
            detail.MachineCodeHash = part2

            ' === 第三段: 到期天数 + 校验码 ===
            Dim daysHex As String = part3.Substring(0, 4)
            ' Four hex digits count days from 2026-01-01. For example, "016D" is 365, so the key
            ' expires at 2027-01-01 00:00:00.
            Dim daysNum As Integer = Convert.ToInt32(daysHex, 16)
            Dim expireDate As DateTime = New DateTime(2026, 1, 1).AddDays(daysNum)
            detail.ExpiresAt = expireDate.ToString("yyyy-MM-dd HH:mm:ss")
            ' TimeSpan.Days truncates toward zero, so an expiry 30 hours away counts as 1 day, and
            ' any past expiry becomes 0.
            detail.DaysLeft = If((expireDate - DateTime.Now).Days > 0, (expireDate - DateTime.Now).Days, 0)

            ' 校验码验证
            Dim sumString As String = productShortCode + memberDigit + userIdHex + part2 + daysHex
            ' The check code is the first two lowercase hex characters of the MD5 of the
            ' concatenated raw segments. Changing any encoded field without recomputing it fails
            ' this comparison.
            Dim sum As String = GetMD5Hash(sumString).Substring(0, 2)
            Dim checkCode As String = part3.Substring(4, 2)

            If checkCode = sum Then
                detail.IsLocalValid = True
                detail.Message = "本地解析成功"
            Else
                detail.IsLocalValid = False
                detail.Message = "校验码验证失败，Key可能被篡改"
            End If

        Catch ex As Exception
            ' Non-hex characters in the user id or day fields make Convert.ToInt32 throw. The
            ' exception text then becomes the message, and IsLocalValid stays False.
            detail.Message = "解析失败: " & ex.Message
        End Try

        Return detail
    End Function

    ''' <summary>
    ''' 本地解析结果
    ''' </summary>
    Public Class LocalParseResult
        ''' <summary>
        ''' In this result, IsValid can be True while IsExpired is also True, because expiry does
        ''' not stop the final step.
        ''' </summary>
        Public Property IsValid As Boolean = False
        Public Property IsExpired As Boolean = False
        Public Property IsMember As Integer = 0
        Public Property UserId As String = ""
        Public Property ProductCode As String = ""
        Public Property ProductName As String = ""
        Public Property MachineCodeHash As String = ""
        Public Property ExpiresAt As DateTime = DateTime.MinValue
        Public Property DaysLeft As Integer = 0
        Public Property Message As String = ""
    End Class

    ''' <summary>
    ''' 本地解析 API Key（注册激活用，需要验证设备码）
    ''' </summary>
    Public Shared Function ParseKeyLocal(apiKey As String, Optional currentMachineCode As String = "") As LocalParseResult
        ' Runs the same segment decoding as ParseKey but returns early on a checksum or device
        ' mismatch. It never contacts the server.
        Dim result As New LocalParseResult

        If String.IsNullOrEmpty(apiKey) Then
            result.Message = "API Key为空"
            Return result
        End If

        If Not apiKey.StartsWith("SN-") Then
            result.Message = "API Key格式错误（应以SN-开头）"
            Return result
        End If

        Try
            Dim keyBody As String = apiKey.Substring(3)
            Dim parts As String() = keyBody.Split("-"c)
            If parts.Length <> 3 Then
                result.Message = "API Key格式错误"
                Return result
            End If

            ' Segment lengths are not checked here. A segment that is too short makes Substring
            ' throw, which the Catch turns into the failure message. Characters beyond the read
            ' positions are ignored.
            Dim part1 As String = parts(0)
            Dim part2 As String = parts(1)
            Dim part3 As String = parts(2)

            ' === 第一段: 产品缩写(2) + 会员标识(1) + 用户ID(3) ===
            Dim productShortCode As String = part1.Substring(0, 2)
            ' These names and codes mirror ProductMap and ProductCodeMap. Editing a product means
            ' changing both places so that ParseKey and this method stay in agreement.
            Select Case productShortCode
                Case "C1" : result.ProductName = "春林智编" : result.ProductCode = "CA-E-2026"
                Case "M1" : result.ProductName = "马克智绘" : result.ProductCode = "MP-2026"
                Case "C2" : result.ProductName = "春林智版" : result.ProductCode = "CA-P-2026"
                Case "E1" : result.ProductName = "ECbox" : result.ProductCode = "ECb-2026"
                Case Else : result.ProductName = "未知产品" : result.ProductCode = "UNKNOWN"
            End Select

            Dim memberDigit As String = part1.Substring(2, 1)
            result.IsMember = If(memberDigit = "1", 1, 0)

            Dim userIdHex As String = part1.Substring(3, 3)
            Dim userIdNum As Integer = Convert.ToInt32(userIdHex, 16)
            result.UserId = "A" + userIdNum.ToString("D5")

            ' === 第二段: 设备码Hash ===
            result.MachineCodeHash = part2

            ' === 第三段: 到期天数 + 校验码 ===
            Dim daysHex As String = part3.Substring(0, 4)
            Dim daysNum As Integer = Convert.ToInt32(daysHex, 16)
            Dim expireDate As DateTime = New DateTime(2026, 1, 1).AddDays(daysNum)
            result.ExpiresAt = expireDate

            ' 校验码验证
            Dim sumString As String = productShortCode + memberDigit + userIdHex + part2 + daysHex
            Dim sum As String = GetMD5Hash(sumString).Substring(0, 2)
            Dim checkCode As String = part3.Substring(4, 2)

            ' On a checksum mismatch, ExpiresAt and the decoded fields are already filled, but
            ' IsValid stays False.
            If checkCode <> sum Then
                result.Message = "校验码验证失败"
                Return result
            End If

            ' 到期检查
            If result.ExpiresAt < DateTime.Now Then
                ' An expired key does not return here. It still reaches the device check and can
                ' end with IsValid True, so callers must also read IsExpired.
                result.IsExpired = True
                result.Message = "API Key已过期"
            Else
                ' Set only for unexpired keys. The value is truncated whole days, so it can be 0
                ' for a key with less than a day left.
                result.DaysLeft = (result.ExpiresAt - DateTime.Now).Days
                result.Message = "解析成功"
            End If

            ' 设备码校验
            If Not String.IsNullOrEmpty(currentMachineCode) Then
                ' The device segment must equal the first six lowercase hex characters of the MD5
                ' of the given machine code. Passing an empty machine code skips this check
                ' entirely.
                Dim machineHash As String = GetMD5Hash(currentMachineCode).Substring(0, 6)
                If result.MachineCodeHash <> machineHash Then
                    result.Message = "机器码不匹配"
                    Return result
                End If
            End If

            result.IsValid = True
        Catch ex As Exception
            result.Message = "解析失败: " & ex.Message
        End Try

        Return result
    End Function
#End Region

#Region "API Key 验证（服务器）"

    ''' <summary>
    ''' VerifyKey calls this endpoint with api_key, product_code and machine_code as query
    ''' parameters.
    ''' </summary>
    Private Const API_VERIFY_URL As String = "https://www.keyservice.example/ai/api_verify_short.php"

    ''' <summary>
    ''' 完整验证 API Key（先本地解析，再服务器验证）
    ''' </summary>
    Public Shared Function VerifyKey(apiKey As String, Optional machineCode As String = "") As VerifyResult
        ' Validation runs in order: a local checksum gate, then a server round trip whose response
        ' fields are copied into the result.
        Dim result As New VerifyResult

        If String.IsNullOrEmpty(apiKey) Then
            result.Message = "API Key为空"
            Return result
        End If

        If String.IsNullOrEmpty(machineCode) Then
            ' The default comes from GetMachineCode, so the server receives the same identifier
            ' the key's device segment is meant to be derived from.
            machineCode = GetMachineCode()
        End If

        ' 第一步：本地解析
        Dim keyDetail As KeyDetail = ParseKey(apiKey)
        ' A key that fails the local checksum never reaches the network.
        If Not keyDetail.IsLocalValid Then
            result.Message = "Key格式无效: " & keyDetail.Message
            Return result
        End If

        ' 第二步：服务器验证
        Dim productCode As String = keyDetail.ProductCode
        ' Unknown short codes are sent to the server under the default product code that
        ' GetCurrentProductCode also falls back to.
        If String.IsNullOrEmpty(productCode) OrElse productCode = "UNKNOWN" Then
            productCode = "CA-E-2026"
        End If

        Dim url As String = $"{API_VERIFY_URL}?api_key={Uri.EscapeDataString(apiKey)}&product_code={productCode}&machine_code={Uri.EscapeDataString(machineCode)}"

        Try
            ' GetApiResult catches its own request errors and returns success False with the
            ' exception text. A failed request therefore usually lands in the Else branch with
            ' that text as Message, not in the Catch below.
            Dim apiResult = GetApiResult(url)

            If apiResult.ContainsKey("success") AndAlso Convert.ToBoolean(apiResult("success")) Then
                result.Success = True
                result.Message = "验证成功"
                If apiResult.ContainsKey("user_id") Then result.UserId = apiResult("user_id").ToString()
                If apiResult.ContainsKey("product_name") Then result.ProductName = apiResult("product_name").ToString()
                If apiResult.ContainsKey("expires_at") Then result.ExpiresAt = apiResult("expires_at").ToString()
                ' ParseJsonToDict stores these values as integers already. TryParse of their
                ' string form leaves the field at 0 if the value is unusable.
                If apiResult.ContainsKey("days_left") Then Integer.TryParse(apiResult("days_left").ToString(), result.DaysLeft)
                If apiResult.ContainsKey("is_member") Then Integer.TryParse(apiResult("is_member").ToString(), result.IsMember)
                If apiResult.ContainsKey("usage_count") Then Integer.TryParse(apiResult("usage_count").ToString(), result.UsageCount)
            Else
                result.Success = False
                result.Message = If(apiResult.ContainsKey("message"), apiResult("message").ToString(), "验证失败")
            End If
        Catch ex As Exception
            result.Success = False
            result.Message = "网络错误: " & ex.Message
        End Try

        Return result
    End Function

    ''' <summary>
    ''' 异步验证 API Key
    ''' </summary>
    Public Shared Async Function VerifyKeyAsync(apiKey As String, Optional machineCode As String = "") As Task(Of VerifyResult)
        ' Wraps the blocking call, including the WMI query and the HTTP request, in a thread-pool
        ' task so UI callers are not blocked.
        Return Await Task.Run(Function() VerifyKey(apiKey, machineCode))
    End Function

    ''' <summary>
    ''' 简单验证（只返回布尔值）
    ''' </summary>
    Public Shared Function IsValid(apiKey As String, Optional machineCode As String = "") As Boolean
        ' This still performs the full network verification synchronously. Every failure reason is
        ' reduced to False.
        Dim result = VerifyKey(apiKey, machineCode)
        Return result.Success
    End Function

    ''' <summary>
    ''' 获取完整的 Key 信息（用于UI显示）
    ''' </summary>
    Public Shared Function GetFullInfo(apiKey As String, Optional machineCode As String = "") As KeyDetail
        ' Local parse results form the base, and a successful server check then overrides them.
        ' When the local checksum fails, the parsed detail is returned without any network call.
        Dim detail As KeyDetail = ParseKey(apiKey)
        If Not detail.IsLocalValid Then
            Return detail
        End If

        If String.IsNullOrEmpty(machineCode) Then
            machineCode = GetMachineCode()
        End If

        ' VerifyKey parses the key again on its own. The local result above serves only as the
        ' display base.
        Dim verifyResult As VerifyResult = VerifyKey(apiKey, machineCode)
        detail.IsValid = verifyResult.Success

        If verifyResult.Success Then
            detail.Message = "验证成功"
            detail.ErrorCode = 200
            ' Server strings replace local values only when non-empty. The integer fields below
            ' are always overwritten, and a missing server field becomes 0.
            If Not String.IsNullOrEmpty(verifyResult.UserId) Then detail.UserId = verifyResult.UserId
            If Not String.IsNullOrEmpty(verifyResult.ProductName) Then detail.ProductName = verifyResult.ProductName
            If Not String.IsNullOrEmpty(verifyResult.ExpiresAt) Then detail.ExpiresAt = verifyResult.ExpiresAt
            detail.DaysLeft = verifyResult.DaysLeft
            detail.IsMember = verifyResult.IsMember
            detail.UsageCount = verifyResult.UsageCount
        Else
            ' On failure, the locally decoded fields stay in place, and only Message reflects the
            ' server or network outcome.
            detail.Message = verifyResult.Message
        End If

        Return detail
    End Function

#End Region

#Region "查询 API Key（购买后使用）"

    ''' <summary>
    ''' 查询 API Key（用户通过邮箱查询已购买的 Key）
    ''' </summary>
    Public Shared Function QueryApiKey(email As String, machineCode As String) As String
        ' Returns the key string on success. Any error, a non-success response, or a missing
        ' api_key field all yield an empty string.
        Dim url As String = $"https://www.keyservice.example/ai/api_query_key.php?email={Uri.EscapeDataString(email)}&machine_code={Uri.EscapeDataString(machineCode)}"

        Try
            Dim request As HttpWebRequest = DirectCast(WebRequest.Create(url), HttpWebRequest)
            request.Method = "GET"
            ' The timeout is in milliseconds. A non-success HTTP status makes GetResponse throw,
            ' which the Catch absorbs.
            request.Timeout = 10000

            Using response As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)
                Using reader As StreamReader = New StreamReader(response.GetResponseStream())
                    Dim jsonResponse As String = reader.ReadToEnd()
                    ' Success is recognized only by these two exact spellings of the flag, with
                    ' either no space or one space after the colon.
                    If jsonResponse.Contains("""success"":true") OrElse jsonResponse.Contains("""success"": true") Then
                        Return ExtractJsonValue(jsonResponse, "api_key")
                    End If
                End Using
            End Using
        Catch ex As Exception
            Debug.WriteLine("查询Key失败: " & ex.Message)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' 查询 API Key（带详细信息）
    ''' </summary>
    Public Shared Function QueryApiKeyDetails(email As String, machineCode As String) As KeyDetail
        ' Performs the same query as QueryApiKey but returns the server's fields, or its message,
        ' in a KeyDetail for display.
        Dim result As New KeyDetail()
        Dim url As String = $"https://www.keyservice.example/ai/api_query_key.php?email={Uri.EscapeDataString(email)}&machine_code={Uri.EscapeDataString(machineCode)}"

        Try
            Dim request As HttpWebRequest = DirectCast(WebRequest.Create(url), HttpWebRequest)
            request.Method = "GET"
            request.Timeout = 10000

            Using response As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)
                Using reader As StreamReader = New StreamReader(response.GetResponseStream())
                    Dim jsonResponse As String = reader.ReadToEnd()

                    If jsonResponse.Contains("""success"":true") OrElse jsonResponse.Contains("""success"": true") Then
                        result.IsValid = True
                        result.KeyString = ExtractJsonValue(jsonResponse, "api_key")
                        result.ProductName = ExtractJsonValue(jsonResponse, "product_name")
                        result.ProductCode = ExtractJsonValue(jsonResponse, "product_code")
                        result.ExpiresAt = ExtractJsonValue(jsonResponse, "expires_at")
                        result.CreatedAt = ExtractJsonValue(jsonResponse, "created_at")
                        ' Integer fields sent as quoted strings are not read by ExtractIntValue
                        ' and come back as 0.
                        result.UsageCount = ExtractIntValue(jsonResponse, "usage_count")
                        result.IsMember = ExtractIntValue(jsonResponse, "is_member")
                        result.Message = "查询成功"
                    Else
                        result.IsValid = False
                        ' A missing or non-string message field yields an empty value, which is
                        ' replaced by the generic not-found text.
                        result.Message = ExtractJsonValue(jsonResponse, "message")
                        If String.IsNullOrEmpty(result.Message) Then
                            result.Message = "未找到可用的Key"
                        End If
                    End If
                End Using
            End Using
        Catch ex As Exception
            result.IsValid = False
            result.Message = "查询失败: " & ex.Message
        End Try

        Return result
    End Function

#End Region

#Region "机器码获取"
    ''' <summary>
    ''' Returns the volume serial number of drive C: reported by WMI, trimmed. It falls back to the
    ''' machine name when the query fails or no serial is found.
    ''' </summary>
    Public Shared Function GetMachineCode() As String
        Try
            ' Key device segments are hashed from this value, so changing the query or the
            ' fallback makes existing keys fail the device check.
            Using mos As New ManagementObjectSearcher("SELECT SerialNumber FROM Win32_LogicalDisk WHERE DeviceID='C:'")
                For Each mo As ManagementObject In mos.Get()
                    Dim serial As String = mo("SerialNumber")?.ToString()
                    If Not String.IsNullOrEmpty(serial) Then
                        Return serial.Trim()
                    End If
                Next
            End Using
        Catch ex As Exception
            Debug.WriteLine("获取机器码失败: " & ex.Message)
        End Try
        ' The fallback keeps the result non-empty, so VerifyKey always sends some machine code.
        Return Environment.MachineName
    End Function
#End Region

#Region "当前产品代码 - 用于多产品验证"
    ''' <summary>
    ''' 获取当前应用的产品代码
    ''' </summary>
    Public Shared Function GetCurrentProductCode() As String
        ' Matches substrings of the lowercased application domain name in a fixed order. The first
        ' hit wins.
        Dim name As String = AppDomain.CurrentDomain.FriendlyName.ToLower()

        ' Order matters: a name containing both "make" and "ban" maps to the second product, and
        ' an unmatched name falls through to the default.
        If name.Contains("春林智编") OrElse name.Contains("quarera") Then
            Return "CA-E-2026"
        ElseIf name.Contains("马克智绘") OrElse name.Contains("make") Then
            Return "MP-2026"
        ElseIf name.Contains("春林智版") OrElse name.Contains("ban") Then
            Return "CA-P-2026"
        ElseIf name.Contains("ecbox") Then
            Return "ECb-2026"
        Else
            Return "CA-E-2026"
        End If
    End Function
#End Region

#Region "私有辅助方法"
    ''' <summary>
    ''' Hashes the UTF-8 bytes of the input and renders all 16 bytes as 32 lowercase hex characters.
    ''' Callers take prefixes of this string for check codes and device hashes.
    ''' </summary>
    Private Shared Function GetMD5Hash(input As String) As String
        Using hasher As MD5 = MD5.Create()
            Dim inputBytes As Byte() = Encoding.UTF8.GetBytes(input)
            Dim hashBytes As Byte() = hasher.ComputeHash(inputBytes)
            Dim sb As New StringBuilder()
            For Each b As Byte In hashBytes
                sb.Append(b.ToString("x2"))
            Next
            Return sb.ToString()
        End Using
    End Function

    ''' <summary>
    ''' Never throws to its caller. On a request or read error, it returns a dictionary holding only
    ''' success False and the exception message.
    ''' </summary>
    Private Shared Function GetApiResult(url As String) As Dictionary(Of String, Object)
        Dim result As New Dictionary(Of String, Object)()
        Try
            Dim request As HttpWebRequest = DirectCast(WebRequest.Create(url), HttpWebRequest)
            request.Method = "GET"
            request.Timeout = 10000
            Using response As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)
                Using reader As StreamReader = New StreamReader(response.GetResponseStream())
                    Dim jsonResponse As String = reader.ReadToEnd()
                    result = ParseJsonToDict(jsonResponse)
                End Using
            End Using
        Catch ex As Exception
            ' Because the assignment replaces result only after a full read, an exception leaves
            ' the empty dictionary, which these two entries then fill.
            result("success") = False
            result("message") = ex.Message
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Fills a fixed set of keys from the raw text, so ContainsKey checks in VerifyKey succeed for
    ''' each of them. Absent fields come back as empty strings or 0.
    ''' </summary>
    Private Shared Function ParseJsonToDict(json As String) As Dictionary(Of String, Object)
        Dim result As New Dictionary(Of String, Object)()
        Try
            ' Same two exact success spellings as the query methods. Any other spacing counts as
            ' failure.
            result("success") = json.Contains("""success"":true") OrElse json.Contains("""success"": true")
            result("code") = ExtractIntValue(json, "code")
            result("message") = ExtractStringValue(json, "message")
            result("user_id") = ExtractStringValue(json, "user_id")
            result("product_code") = ExtractStringValue(json, "product_code")
            result("product_name") = ExtractStringValue(json, "product_name")
            result("expires_at") = ExtractStringValue(json, "expires_at")
            result("days_left") = ExtractIntValue(json, "days_left")
            result("is_member") = ExtractIntValue(json, "is_member")
            result("usage_count") = ExtractIntValue(json, "usage_count")
        Catch ex As Exception
            result("success") = False
            result("message") = ex.Message
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Finds the first occurrence of "key":" with no whitespace allowed after the colon and returns
    ''' the text up to the next double quote. For example, {"user_id":"A00031"} yields A00031.
    ''' Escape sequences are not decoded.
    ''' </summary>
    Private Shared Function ExtractStringValue(json As String, key As String) As String
        Dim searchKey As String = """" & key & """:"""
        Dim index As Integer = json.IndexOf(searchKey)
        If index = -1 Then Return ""
        index += searchKey.Length
        Dim endIndex As Integer = json.IndexOf("""", index)
        If endIndex = -1 Then Return ""
        Return json.Substring(index, endIndex - index)
    End Function

    ''' <summary>
    ''' Reads an unquoted integer after "key":, skipping spaces. For example, "days_left": 42,
    ''' yields 42. A quoted number, a missing key, or an out-of-range value all yield 0.
    ''' </summary>
    Private Shared Function ExtractIntValue(json As String, key As String) As Integer
        Dim searchKey As String = """" & key & """:"
        Dim index As Integer = json.IndexOf(searchKey)
        If index = -1 Then Return 0
        index += searchKey.Length
        While index < json.Length AndAlso json(index) = " "c
            index += 1
        End While
        Dim endIndex As Integer = index
        ' Only digits and minus signs are collected, so the scan stops at the comma, brace or
        ' decimal point that follows.
        While endIndex < json.Length AndAlso (Char.IsDigit(json(endIndex)) OrElse json(endIndex) = "-"c)
            endIndex += 1
        End While
        If endIndex = index Then Return 0
        Dim valueStr As String = json.Substring(index, endIndex - index)
        Dim result As Integer = 0
        Integer.TryParse(valueStr, result)
        Return result
    End Function

    ''' <summary>
    ''' Applies the same matching rules as ExtractStringValue. The query methods use this one to
    ''' read api_key and the other string fields.
    ''' </summary>
    Private Shared Function ExtractJsonValue(json As String, key As String) As String
        Dim searchKey As String = """" & key & """:"""
        Dim index As Integer = json.IndexOf(searchKey)
        If index = -1 Then Return ""
        index += searchKey.Length
        Dim endIndex As Integer = json.IndexOf("""", index)
        If endIndex = -1 Then Return ""
        Return json.Substring(index, endIndex - index)
    End Function

#End Region

End Class
