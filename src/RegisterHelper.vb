' Registers an email with a remote service and records usage by email or machine code, turning
' each JSON reply into a result object. Both flows build the request body by hand with EscapeJson
' and send it in a blocking POST with a 30-second timeout. The reply is then read by text search
' through ExtractStringValue and ExtractIntValue, with no JSON library. Neither public flow
' throws: request failures become code 500 with the exception text, and parse failures set success
' to False. All members are shared and keep no state between calls.
Imports System.Net
Imports System.Text

''' <summary>
''' 注册接口辅助类
''' 用于调用邮箱注册接口
''' </summary>
Public Class RegisterHelper
    ' API地址
    Private Const API_URL As String = "https://www.service.example/ai/register_by_tool.php"
    Private Const UPDATE_USAGE_URL As String = "https://www.service.example/ai/update_usage.php"

    ''' <summary>
    ''' 注册结果
    ''' </summary>
    Public Class RegisterResult
        ''' <summary>
        ''' Each property mirrors a key read by ParseRegisterResponse, and a key missing from the
        ''' reply leaves its default of False, 0 or an empty string.
        ''' </summary>
        Public Property success As Boolean = False
        Public Property code As Integer = 0
        Public Property message As String = ""
        Public Property user_id As String = ""
        Public Property username As String = ""
        Public Property email As String = ""
        Public Property password As String = ""
        Public Property organization As String = ""
        Public Property scene_text As String = ""
        Public Property machine_code As String = ""
        Public Property usage_count As Integer = 0
        Public Property created_at As String = ""
    End Class

    ''' <summary>
    ''' 使用量更新结果
    ''' </summary>
    Public Class UsageResult
        ''' <summary>
        ''' Filled by ParseUsageResponse in the same way, so absent keys keep their defaults.
        ''' </summary>
        Public Property success As Boolean = False
        Public Property code As Integer = 0
        Public Property message As String = ""
        Public Property user_id As String = ""
        Public Property username As String = ""
        Public Property usage_count As Integer = 0
        Public Property last_login As String = ""
        Public Property total_usage As Integer = 0
    End Class

    ''' <summary>
    ''' 注册邮箱
    ''' </summary>
    Public Shared Function Register(email As String, organization As String, sceneText As String, machineCode As String) As RegisterResult
        Dim result As New RegisterResult()
        
        Try
            ' 构建JSON数据
            Dim jsonData As String = BuildJsonData(email, organization, sceneText, machineCode)
            ' ContentLength must be the UTF-8 byte count, not the string length, because non-ASCII
            ' characters such as Chinese text take several bytes each.
            Dim byteData As Byte() = Encoding.UTF8.GetBytes(jsonData)
            
            ' 创建请求
            Dim request As HttpWebRequest = CType(WebRequest.Create(API_URL), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/json"
            request.ContentLength = byteData.Length
            ' In milliseconds; it bounds GetRequestStream and GetResponse, and a timeout surfaces
            ' as an exception that the Catch below turns into code 500.
            request.Timeout = 30000 ' 30秒超时
            
            ' 发送数据
            Using stream As IO.Stream = request.GetRequestStream()
                ' The request stream is closed by the Using block before GetResponse, so the full
                ' body is sent first.
                stream.Write(byteData, 0, byteData.Length)
            End Using
            
            ' 获取响应
            Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                ' StreamReader decodes as UTF-8 by default and does not read the charset from the
                ' response headers.
                Using reader As New IO.StreamReader(response.GetResponseStream())
                    Dim responseText As String = reader.ReadToEnd()
                    
                    ' 解析响应
                    ParseRegisterResponse(responseText, result)
                End Using
            End Using
            
        Catch ex As Exception
            ' GetResponse throws for non-success HTTP statuses, so a server error reply is never
            ' parsed. Code is set to 500 whatever the real status was.
            result.success = False
            result.code = 500
            result.message = "注册失败: " & ex.Message
        End Try
        
        Return result
    End Function

    ''' <summary>
    ''' 更新使用量（通过邮箱）
    ''' </summary>
    Public Shared Function UpdateUsageByEmail(email As String) As UsageResult
        ' Passing Nothing for the machine code makes UpdateUsage send the email field.
        Return UpdateUsage(email, Nothing)
    End Function

    ''' <summary>
    ''' 更新使用量（通过机器码）
    ''' </summary>
    Public Shared Function UpdateUsageByMachineCode(machineCode As String) As UsageResult
        Return UpdateUsage(Nothing, machineCode)
    End Function

    ''' <summary>
    ''' 更新使用量
    ''' </summary>
    Private Shared Function UpdateUsage(email As String, machineCode As String) As UsageResult
        Dim result As New UsageResult()
        
        Try
            ' 构建JSON数据
            Dim jsonData As String = "{"
            ' When both values are given, email wins and machineCode is ignored. When both are
            ' empty the body is just {} and is still posted.
            If Not String.IsNullOrEmpty(email) Then
                jsonData &= """email"":""" & EscapeJson(email) & """"
            ElseIf Not String.IsNullOrEmpty(machineCode) Then
                jsonData &= """machine_code"":""" & EscapeJson(machineCode) & """"
            End If
            jsonData &= "}"
            
            Dim byteData As Byte() = Encoding.UTF8.GetBytes(jsonData)
            
            ' 创建请求
            Dim request As HttpWebRequest = CType(WebRequest.Create(UPDATE_USAGE_URL), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/json"
            request.ContentLength = byteData.Length
            request.Timeout = 30000
            
            ' 发送数据
            Using stream As IO.Stream = request.GetRequestStream()
                stream.Write(byteData, 0, byteData.Length)
            End Using
            
            ' 获取响应
            Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                Using reader As New IO.StreamReader(response.GetResponseStream())
                    Dim responseText As String = reader.ReadToEnd()
                    
                    ' 解析响应
                    ParseUsageResponse(responseText, result)
                End Using
            End Using
            
        Catch ex As Exception
            result.success = False
            result.code = 500
            result.message = "更新失败: " & ex.Message
        End Try
        
        Return result
    End Function

    ''' <summary>
    ''' 构建JSON数据
    ''' </summary>
    Private Shared Function BuildJsonData(email As String, organization As String, sceneText As String, machineCode As String) As String
        ' 清理输入，防止注入
        email = EscapeJson(email)
        organization = EscapeJson(organization)
        sceneText = EscapeJson(sceneText)
        machineCode = EscapeJson(machineCode)
        
        ' The machine code goes out under the key disk_serial, while the reply is read back from
        ' machine_code. For email a"b the body begins {"email":"a\"b",…}, and a null field is sent
        ' as an empty string.
        Return "{""email"":""" & email & """,""organization"":""" & organization & """,""scene_text"":""" & sceneText & """,""disk_serial"":""" & machineCode & """}"
    End Function

    ''' <summary>
    ''' 转义JSON字符串
    ''' </summary>
    Private Shared Function EscapeJson(str As String) As String
        If String.IsNullOrEmpty(str) Then Return ""
        
        ' Backslashes are doubled first so the backslashes added by later replacements are not
        ' doubled again. CRLF is replaced before LF and CR so that it becomes a single \n; any
        ' other control character, such as a tab, becomes \u00XX. Null and empty input both give
        ' an empty string.
        Return Text.RegularExpressions.Regex.Replace(str.Replace("\", "\\").Replace("""", "\""").Replace(vbCrLf, "\n").Replace(vbLf, "\n").Replace(vbCr, "\r"), "[\x00-\x1f]", Function(m) "\u" & AscW(m.Value).ToString("x4"))
    End Function

    ''' <summary>
    ''' 解析注册响应
    ''' </summary>
    Private Shared Sub ParseRegisterResponse(json As String, result As RegisterResult)
        Try
            ' 简单的JSON解析（不依赖JSON库）
            result.success = json.Contains("""success"":true") OrElse json.Contains("""success"": true")
            ' A missing or non-numeric code gives 0.
            result.code = ExtractIntValue(json, "code")
            result.message = ExtractStringValue(json, "message")
            result.user_id = ExtractStringValue(json, "user_id")
            result.username = ExtractStringValue(json, "username")
            result.email = ExtractStringValue(json, "email")
            result.password = ExtractStringValue(json, "password")
            result.organization = ExtractStringValue(json, "organization")
            result.scene_text = ExtractStringValue(json, "scene_text")
            result.machine_code = ExtractStringValue(json, "machine_code")
            result.usage_count = ExtractIntValue(json, "usage_count")
            result.created_at = ExtractStringValue(json, "created_at")
        Catch
            ' Regex.Unescape in ExtractStringValue can throw for an escape it does not recognise,
            ' which lands here. Fields filled before the failure, including code, keep their
            ' values.
            result.success = False
            result.message = "解析响应失败"
        End Try
    End Sub

    ''' <summary>
    ''' 解析使用量更新响应
    ''' </summary>
    Private Shared Sub ParseUsageResponse(json As String, result As UsageResult)
        Try
            ' The same literal matching as in ParseRegisterResponse, so the same spacing limits
            ' apply.
            result.success = json.Contains("""success"":true") OrElse json.Contains("""success"": true")
            result.code = ExtractIntValue(json, "code")
            result.message = ExtractStringValue(json, "message")
            result.user_id = ExtractStringValue(json, "user_id")
            result.username = ExtractStringValue(json, "username")
            result.usage_count = ExtractIntValue(json, "usage_count")
            result.last_login = ExtractStringValue(json, "last_login")
            result.total_usage = ExtractIntValue(json, "total_usage")
        Catch
            ' As in ParseRegisterResponse, fields read before the failure stay set.
            result.success = False
            result.message = "解析响应失败"
        End Try
    End Sub

    ''' <summary>
    ''' 从JSON提取字符串值
    ''' </summary>
    Private Shared Function ExtractStringValue(json As String, key As String) As String
        ' This matches only the first occurrence anywhere in the text, ignores nesting, and
        ' requires no space after the colon. The value ends at the next unescaped quote.
        Dim pattern As String = """" & key & """:"""
        Dim startIdx As Integer = json.IndexOf(pattern)
        If startIdx = -1 Then Return ""
        
        ' For {"message":"ok"} the pattern starts at index 1 and is 11 characters long, so the
        ' value starts at 12, ends at the quote at 14, and "ok" is returned. A quote behind a
        ' backslash is part of the value, and the value's escapes are undone.
        startIdx += pattern.Length
        Dim endIdx As Integer = startIdx
        While endIdx < json.Length AndAlso json(endIdx) <> """"c
            ' Stepping two past a backslash keeps an escaped quote from ending the scan, even when
            ' it appears as the second character of a pair.
            endIdx += If(json(endIdx) = "\"c, 2, 1)
        End While
        ' A value with no closing quote gives an empty string rather than a partial value.
        If endIdx >= json.Length Then Return ""
        
        Return Text.RegularExpressions.Regex.Unescape(json.Substring(startIdx, endIdx - startIdx))
    End Function

    ''' <summary>
    ''' 从JSON提取整数值
    ''' </summary>
    Private Shared Function ExtractIntValue(json As String, key As String) As Integer
        ' No space may follow the colon, and only the first occurrence of the key anywhere in the
        ' text is used.
        Dim pattern As String = """" & key & """:"
        Dim startIdx As Integer = json.IndexOf(pattern)
        If startIdx = -1 Then Return 0
        
        startIdx += pattern.Length
        Dim endIdx As Integer = startIdx
        ' Only the digits 0–9 are read. For {"code":200,"x":1} the scan stops at the comma and
        ' returns 200. A negative number, a quoted number or null all stop at once and give 0.
        While endIdx < json.Length AndAlso Char.IsDigit(json(endIdx))
            endIdx += 1
        End While
        
        If endIdx = startIdx Then Return 0
        
        Dim valueStr As String = json.Substring(startIdx, endIdx - startIdx)
        Dim result As Integer = 0
        ' TryParse fails on a value above Integer.MaxValue, such as 3000000000, and then leaves
        ' result at 0.
        Integer.TryParse(valueStr, result)
        Return result
    End Function

End Class
