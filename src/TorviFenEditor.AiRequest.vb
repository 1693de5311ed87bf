' Sends text to a chat-completion HTTP endpoint and writes the reply, or an error message, into a
' RichTextBox. AiRequest.SendRequest builds a JSON body from a system prompt and the input, posts
' it with a blocking HttpWebRequest, reads the first choice's content and the token usage, and
' reports the usage and elapsed time to the owning editor. Every write to Display goes through
' Display.Invoke, which runs the write on the thread that owns the control. Each small appender
' object carries its text and its AiRequest so that a parameterless Action can do the write.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.IO
Imports System.Text
Imports System.Drawing.Drawing2D
Imports System.Web.Script.Serialization
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Net


Partial Public Class TorviFenEditor
    Inherits System.Windows.Forms.Form

    Partial Friend NotInheritable Class AiRequest
        Public InputText As String
        Public Display As RichTextBox
        Public Editor As TorviFenEditor
        ''' <summary>
        ''' Used only for empty input. When it is Nothing, SendRequest sets it to AppendNoContent
        ''' before invoking it.
        ''' </summary>
        Public Processor As Action

        ''' <summary>
        ''' Blocks until the response arrives or the request times out. Request and parse failures
        ''' become text in Display rather than exceptions thrown to the caller.
        ''' </summary>
        Friend Sub SendRequest()
            ' Taken before any work, so the elapsed time passed to AccumulateSegmentUsage covers
            ' building, sending and parsing.
            Dim startTime As DateTime = DateTime.Now
            Dim totalTokens As Integer = 0
            Try
                ' Blank input sends no request and reports no usage; only the Processor output
                ' appears.
                If String.IsNullOrWhiteSpace(InputText) Then
                    If Processor Is Nothing Then
                        Processor = New Action(AddressOf AppendNoContent)
                    End If
                    Display.Invoke(Processor)
                    Return
                End If

                Dim wordCount As Integer = GlobalVariables.CountWords(InputText)
                ' The / operator gives a floating-point result, and CInt rounds half to even. For
                ' example, 500 words with AnswerRate 1 gives 2.5, which becomes 2; with AnswerRate
                ' 2 it gives 5.
                Dim answerCount As Integer = CInt(wordCount / 200 * GlobalVariables.AnswerRate)
                ' Uses Prompt when it is not Nothing, else the global prompt. "10条" is first
                ' parked as a NUL placeholder so that the "20条" replacement cannot re-match text
                ' inserted for it. With answerCount 5, "10条" becomes "5条" and "20条" becomes "10条".
                Dim prompt As String = If(Me.Prompt, GlobalVariables.systemPrompt).Replace("10条", vbNullChar).Replace("20条", String.Format("{0}条", answerCount * 2)).Replace(vbNullChar, String.Format("{0}条", answerCount))

                ' This setting is process-wide and affects every later ServicePointManager
                ' connection, not just this request.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

                Dim messages As List(Of Dictionary(Of String, Object))
                Dim requestBody As Dictionary(Of String, Object)
                Dim serializer As JavaScriptSerializer
                Dim json As String
                Dim request As HttpWebRequest
                Dim data As Byte()

                messages = New List(Of Dictionary(Of String, Object)) From {
                    New Dictionary(Of String, Object) From {{"role", "system"}, {"content", prompt}},
                    New Dictionary(Of String, Object) From {{"role", "user"}, {"content", InputText}}
                }

                ' With stream False the server returns one complete JSON document, which ReadToEnd
                ' below relies on.
                requestBody = New Dictionary(Of String, Object) From {
                    {"model", GlobalVariables.AIversion},
                    {"messages", messages},
                    {"temperature", GlobalVariables.temperature},
                    {"max_tokens", GlobalVariables.maxTokens},
                    {"stream", False},
                    {"thinking", New Dictionary(Of String, String) From {{"type", "disabled"}}}
                }

                serializer = New JavaScriptSerializer()
                json = serializer.Serialize(requestBody)

                ' The logged JSON contains the full prompt and user text. Debug output only
                ' appears in DEBUG builds.
                Debug.WriteLine(String.Format("请求URL: {0}", GlobalVariables.apiUrl))
                Debug.WriteLine(String.Format("请求数据: {0}", json))

                request = DirectCast(WebRequest.Create(GlobalVariables.apiUrl), HttpWebRequest)
                request.Method = "POST"
                request.ContentType = "application/json; charset=utf-8"
                request.Headers.Add("Authorization", "Bearer " & GlobalVariables.apiKey)
                ' 300000 ms is five minutes; the timeout applies to both GetRequestStream and
                ' GetResponse.
                request.Timeout = 300000
                request.KeepAlive = False
                request.ProtocolVersion = HttpVersion.Version11

                data = Encoding.UTF8.GetBytes(json)
                ' The length is the UTF-8 byte count, not the character count, since Chinese
                ' characters take several bytes each. It must be set before GetRequestStream.
                request.ContentLength = data.Length

                Using requestStream As Stream = request.GetRequestStream()
                    requestStream.Write(data, 0, data.Length)
                End Using

                ' A non-success HTTP status makes GetResponse throw a WebException, which the
                ' outer Catch handles.
                Using response As WebResponse = request.GetResponse()
                    Using responseStream As Stream = response.GetResponseStream()
                        Using reader As New StreamReader(responseStream, Encoding.UTF8)
                            Dim responseText As String = reader.ReadToEnd()
                            Try
                                Dim parser As New JavaScriptSerializer()
                                Dim result As Dictionary(Of String, Object) = parser.Deserialize(Of Dictionary(Of String, Object))(responseText)

                                ' Each nested check is a TryCast, so a missing or differently
                                ' shaped field just skips the append, with no message. Only the
                                ' first choice is used.
                                If result IsNot Nothing AndAlso result.ContainsKey("choices") Then
                                    Dim choices As ArrayList = TryCast(result("choices"), ArrayList)
                                    If choices IsNot Nothing AndAlso choices.Count > 0 Then
                                        Dim firstChoice As Dictionary(Of String, Object) = TryCast(choices(0), Dictionary(Of String, Object))
                                        If firstChoice IsNot Nothing AndAlso firstChoice.ContainsKey("message") Then
                                            Dim message As Dictionary(Of String, Object) = TryCast(firstChoice("message"), Dictionary(Of String, Object))
                                            If message IsNot Nothing AndAlso message.ContainsKey("content") Then
                                                Dim appender As New ContentAppender()
                                                appender.Owner = Me
                                                appender.Content = message("content").ToString()
                                                ' Empty content appends nothing, but usage is still
                                                ' recorded below.
                                                If Not String.IsNullOrEmpty(appender.Content) Then
                                                    Display.Invoke(New Action(AddressOf appender.AppendContent))
                                                End If
                                            End If
                                        End If
                                    End If
                                End If

                                If result IsNot Nothing AndAlso result.ContainsKey("usage") Then
                                    Dim usage As Dictionary(Of String, Object) = TryCast(result("usage"), Dictionary(Of String, Object))
                                    If usage IsNot Nothing AndAlso usage.ContainsKey("total_tokens") Then
                                        ' Converting through Double accepts whatever numeric type
                                        ' the serializer produced. If usage is absent, totalTokens
                                        ' stays 0.
                                        totalTokens = CInt(Convert.ToDouble(usage("total_tokens")))
                                    End If
                                End If

                                ' Reached only after a successful parse. A parse failure skips
                                ' usage reporting and shows nothing in Display.
                                Editor.AccumulateSegmentUsage(totalTokens, CLng((DateTime.Now - startTime).TotalMilliseconds))
                            Catch ex As Exception
                                ' Parse errors go to debug output only. The user sees no message
                                ' for a malformed response.
                                Debug.WriteLine(String.Format("JSON解析错误: {0}", ex.Message))
                                Debug.WriteLine(String.Format("错误数据: {0}", responseText))
                            End Try
                        End Using
                    End Using
                End Using
            Catch webEx As WebException
                ' Covers both HTTP error statuses, where Response is set, and connection failures,
                ' where it is Nothing.
                Dim errorAppender As New HttpErrorAppender()
                errorAppender.Owner = Me
                Dim errorDetail As String = "网络错误"
                Dim statusText As String = ""
                ' Reading the error body is best effort. The empty Catch swallows any failure
                ' there, including a failed cast, so the WebException message is still reported.
                Try
                    If webEx.Response IsNot Nothing Then
                        statusText = String.Format("状态码: {0}", DirectCast(webEx.Response, HttpWebResponse).StatusCode)
                        Using errorReader As New StreamReader(webEx.Response.GetResponseStream())
                            errorDetail = errorReader.ReadToEnd()
                        End Using
                    End If
                Catch
                End Try

                errorAppender.ErrorText = String.Format("【HTTP错误】{0}", webEx.Message)
                If Not String.IsNullOrEmpty(statusText) Then
                    errorAppender.ErrorText = errorAppender.ErrorText & String.Format(" - {0}", statusText)
                End If
                ' "网络错误" is the default value. Detail is appended only when a non-empty body was
                ' actually read.
                If Not String.IsNullOrEmpty(errorDetail) AndAlso errorDetail <> "网络错误" Then
                    errorAppender.ErrorText = errorAppender.ErrorText & String.Format(" - 详情: {0}", errorDetail)
                End If
                Display.Invoke(New Action(AddressOf errorAppender.AppendHttpError))
                Debug.WriteLine(errorAppender.ErrorText)
            Catch ex As Exception
                ' Any other failure is reported here; only one level of InnerException is
                ' included.
                Dim exceptionAppender As New ExceptionAppender()
                exceptionAppender.Owner = Me
                exceptionAppender.ErrorText = String.Format("【错误】{0}", ex.Message)
                If ex.InnerException IsNot Nothing Then
                    exceptionAppender.ErrorText = exceptionAppender.ErrorText & String.Format(" - 内部错误: {0}", ex.InnerException.Message)
                End If
                Display.Invoke(New Action(AddressOf exceptionAppender.AppendErrorMessage))
                Debug.WriteLine(exceptionAppender.ErrorText)
            End Try
        End Sub

        ''' <summary>
        ''' Default Processor for blank input. It runs on Display's thread through Invoke.
        ''' </summary>
        Friend Sub AppendNoContent()
            Display.AppendText("【无内容】")
        End Sub
    End Class

    ''' <summary>
    ''' Action takes no arguments, so each appender carries its text and the AiRequest whose
    ''' Display receives it.
    ''' </summary>
    Friend NotInheritable Class ContentAppender
        Public Content As String
        Public Owner As AiRequest

        ''' <summary>
        ''' Scrolling to the caret after appending keeps the newest reply in view. The error
        ''' appenders below do not scroll.
        ''' </summary>
        Friend Sub AppendContent()
            Owner.Display.AppendText(Content)
            Owner.Display.ScrollToCaret()
        End Sub
    End Class

    Friend NotInheritable Class HttpErrorAppender
        Public ErrorText As String
        Public Owner As AiRequest

        Friend Sub AppendHttpError()
            Owner.Display.AppendText(ErrorText)
        End Sub
    End Class

    Friend NotInheritable Class ExceptionAppender
        Public ErrorText As String
        Public Owner As AiRequest

        Friend Sub AppendErrorMessage()
            Owner.Display.AppendText(ErrorText)
        End Sub
    End Class

    ''' <summary>
    ''' Pairs a Point with an integer radius.
    ''' </summary>
    Private Structure ANCHORCOR
        Dim point As Point
        Dim radius As Integer
    End Structure

    ''' <summary>
    ''' Holds an original text, its replacement, and a comment about the change.
    ''' </summary>
    Private Structure EditItem
        Dim OriginalText As String
        Dim NewText As String
        Dim Comment As String
    End Structure

    Private Structure ThemeColor
        Dim FormBack As Color    ' 窗体背景
        Dim PanelBack As Color   ' Panel背景
        Dim ForeColor As Color   ' 文本颜色
    End Structure


End Class
