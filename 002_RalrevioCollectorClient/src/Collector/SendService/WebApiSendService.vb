' Posts a batch of user action logs and user info as camel-cased JSON to a web API, and reports
' the outcome only through the SendFailed and SendCompleted events. Both public send methods build
' the same task. The task checks connectivity, sends a signed POST and returns the response body.
' A continuation then turns that body, or any exception, into a WebApiSendServiceEventArgs. The
' methods differ only in whether the task is started on a scheduler or run on the calling thread.
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Threading.Tasks
Imports Ralrevio.Collector.Client.Collector.SendService.Authorization
Imports Ralrevio.Collector.XchangeObjects
Imports Newtonsoft.Json
Imports System.Net
Imports System.Net.Http
Imports Ralrevio.Collector.Client.Shared

Namespace Collector.SendService
Public Class WebApiSendService
    Implements ISendService

    Public Event SendFailed As EventHandler(Of WebApiSendServiceEventArgs) Implements ISendService.SendFailed
    Public Event SendCompleted As EventHandler(Of WebApiSendServiceEventArgs) Implements ISendService.SendCompleted
    Private _apiUrl As String
    Private _apiTimeout As TimeSpan
    Private _proxyAddress As String

    ''' <summary>
    ''' Takes the URL and timeout from CustomConfig, so that configuration must supply a non-empty
    ''' URL or the chained constructor throws.
    ''' </summary>
    Public Sub New(proxyAddress As String)
        Me.New(CustomConfig.WebApiUrl(), CustomConfig.WebApiTimeout(), proxyAddress)
    End Sub

    Public Sub New(apiUrl As String, apiTimeout As TimeSpan, proxyAddress As String)
        ' An empty string is rejected the same way as Nothing, both with ArgumentNullException.
        If String.IsNullOrEmpty(apiUrl) Then Throw New ArgumentNullException("apiUrl")

        _apiUrl = apiUrl
        _apiTimeout = apiTimeout
        _proxyAddress = proxyAddress
    End Sub

    Public Sub Send(userLogs As IEnumerable(Of UserActionLog), productInfo As UserInfo) Implements ISendService.Send
        Send(userLogs, productInfo, False)
    End Sub

    Public Sub SendAsync(userLogs As IEnumerable(Of UserActionLog), productInfo As UserInfo) Implements ISendService.SendAsync
        Send(userLogs, productInfo, True)
    End Sub

    ''' <summary>
    ''' Builds one unstarted task for the HTTP round trip and attaches its continuation before Run
    ''' starts it. No ExecuteSynchronously option is given, so events may still be raised after a
    ''' synchronous call returns.
    ''' </summary>
    Private Sub Send(userLogs As IEnumerable(Of UserActionLog), userInfo As UserInfo, runAsync As Boolean)
        Dim task As New Task(Of String)(Function()
                                            Dim content As String = Nothing
                                            ' Throwing here, like any failure in the task body,
                                            ' faults the task, so the caller sees a SendFailed
                                            ' event whose message is "NoInternetConnection".
                                            If Not InternetAvailability.IsInternetAvailable() Then
                                                Throw New Exception("NoInternetConnection")
                                            End If

                                            Dim httpClientHandler As New HttpClientHandler()
                                            ' With no proxy address the handler keeps its default
                                            ' proxy behaviour.
                                            If Not String.IsNullOrWhiteSpace(_proxyAddress) Then
                                                httpClientHandler.Proxy = New WebProxy(_proxyAddress)
                                            End If

                                            Using httpClient As New HttpClient(httpClientHandler)
                                                httpClient.Timeout = _apiTimeout
                                                ' The JSON is serialized once and reused for both
                                                ' the authorization header and the request body, so
                                                ' both use the same text.
                                                Dim requestJson As String = JsonConvert.SerializeObject(New UserRequestData(userLogs, userInfo), New JsonSerializerSettings() With {.ContractResolver = New Newtonsoft.Json.Serialization.CamelCasePropertyNamesContractResolver()})

                                                Dim request As HttpRequestMessage = GetRequest(userInfo, requestJson)

                                                ' Blocks inside the task until the response arrives.
                                                ' The client's Timeout bounds this wait, and a
                                                ' timeout or network error faults the task.
                                                Dim response As HttpResponseMessage = httpClient.SendAsync(request).Result

                                                If response.IsSuccessStatusCode Then
                                                    content = response.Content.ReadAsStringAsync().Result
                                                Else
                                                    ' The error body becomes the exception message,
                                                    ' which the continuation copies into
                                                    ' ResponseData.Message.
                                                    Dim errorContent As String = response.Content.ReadAsStringAsync().Result
                                                    Throw New Exception(errorContent)
                                                End If
                                            End Using
                                            Return content
                                        End Function)

        task.ContinueWith(Function(t As Task(Of String))
                              Dim e As New WebApiSendServiceEventArgs()
                              If (t.IsFaulted) Then
                                  e.ResponseData = New CollectorResponseData() With {.Result = Types.eResultType.GeneralError}
                                  ' Flatten unwraps nested AggregateExceptions, and InnerException
                                  ' takes the first underlying exception, so this carries the
                                  ' message thrown in the task body.
                                  e.ResponseData.Message = t.Exception.Flatten().InnerException.Message
                                  ' Events are raised with Nothing as sender.
                                  RaiseEvent SendFailed(Nothing, e)
                              ElseIf (JsonConvert.DeserializeObject(Of CollectorResponseData)(t.Result).Result = Types.eResultType.OK) Then
                                  ' Handlers get a fresh object holding only the OK result, not
                                  ' the server's other fields.
                                  e.ResponseData = New CollectorResponseData() With {.Result = Types.eResultType.OK}
                                  RaiseEvent SendCompleted(Nothing, e)
                              Else
                                  ' Any non-OK result passes the server's full response data to
                                  ' SendFailed.
                                  e.ResponseData = JsonConvert.DeserializeObject(Of CollectorResponseData)(t.Result)
                                  RaiseEvent SendFailed(Nothing, e)
                              End If
                              Return String.Empty
                          End Function)

        Run(task, runAsync)
    End Sub

    ''' <summary>
    ''' Start queues the task on the current task scheduler. RunSynchronously executes the body on
    ''' the calling thread before returning.
    ''' </summary>
    Private Sub Run(task As Task, runAsync As Boolean)
        If runAsync Then
            task.Start()
        Else
            task.RunSynchronously()
        End If
    End Sub

    Private Function GetRequest(userInfo As UserInfo, jsonData As String) As HttpRequestMessage
        Dim url As String = _apiUrl
        ' The header is built from the application id, pass phrase, method name "POST", URL and
        ' JSON body, and the same URL and body text are then used for the request itself.
        Dim authorizationHeader As String = New HmacAuthentication().GetAuthorizationHeader(userInfo.ApplicationId, userInfo.PassPhrase, HttpMethod.Post.ToString(), url, jsonData)

        Dim request As New HttpRequestMessage(HttpMethod.Post, url)
        request.Content = New StringContent(jsonData, Encoding.UTF8, "application/json")
        ' The product type name is sent as the User-Agent.
        request.Headers.Add("User-Agent", userInfo.ProductType.ToString())
        request.Headers.Add("Authorization", authorizationHeader)

        Return request
    End Function
End Class
End Namespace
