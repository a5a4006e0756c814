Imports System.Collections.Concurrent
Imports System.Net
Imports System.Threading.Tasks
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports Newtonsoft.Json.Linq
Imports Ralrevio.Collector.Client.Collector
Imports Ralrevio.Collector.Client.Collector.SendService
Imports Ralrevio.Collector.Client.Collector.SendService.Authorization
Imports Ralrevio.Collector.Client.Logging
Imports Ralrevio.Collector.Client.Shared
Imports Ralrevio.Collector.XchangeObjects
Imports Ralrevio.Collector.XchangeObjects.Types

' The tests change the shared My.Settings, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The collector stand-in (stubs/CollectorServer) run as its own process for the class.</summary>
Public Class CollectorStandIn
    Implements IDisposable

    ''' <summary>
    ''' Passed to the server process on its command line and reused by SendTests.Info, so signatures
    ''' made with PassPhrase verify and any other pass phrase fails.
    ''' </summary>
    Public Const AppId As String = "TestApp"
    Public Const PassPhrase As String = "TestSecret"
    ''' <summary>
    ''' A fresh temp file for each fixture instance. The tests read it back as one JSON object per
    ''' line, each with a body property.
    ''' </summary>
    Public ReadOnly Received As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".jsonl")
    Private ReadOnly _server As Process

    Public Sub New()
        Dim exe = Path.Combine(Path.GetDirectoryName(GetType(CollectorStandIn).Assembly.Location), "CollectorServer.exe")
        ' Standard input is redirected so that Dispose can stop the server by closing it, and
        ' --stdin is passed to the server with that arrangement.
        _server = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" {1} {2} ""{3}"" --stdin", exe, AppId, PassPhrase, Received)) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True})
        ' Blocks until the server prints its first line, so no test sends before the process has
        ' started answering.
        _server.StandardOutput.ReadLine() ' "listening on ..."
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _server.StandardInput.Close()
        ' Gives the process 5 s to exit after its input closes, then kills it, so a hung server
        ' cannot keep the test run alive.
        If Not _server.WaitForExit(5000) Then _server.Kill()
        File.Delete(Received)
    End Sub
End Class

''' <summary>Sending to the stand-in, the URL and timeout settings, the XML error log and the HMAC header.</summary>
Public Class SendTests
    Implements IClassFixture(Of CollectorStandIn)

    Private ReadOnly _standIn As CollectorStandIn
    ''' <summary>
    ''' The send events may be raised on other threads, and BlockingCollection lets NextResult block
    ''' safely until one of them adds a result.
    ''' </summary>
    Private ReadOnly _results As New BlockingCollection(Of SendResult)

    Public Class SendResult
        Public Completed As Boolean
        Public Text As String
    End Class

    Public Sub New(standIn As CollectorStandIn)
        _standIn = standIn
    End Sub

    ''' <summary>
    ''' Writes into the shared My.MySettings.Default, which the client reads when choosing its URL
    ''' and timeout. This is why parallel test runs are disabled for the assembly.
    ''' </summary>
    Private Shared Sub SetSettings(debug As Boolean, local As Boolean)
        Global.Ralrevio.Collector.Client.My.MySettings.Default("Debug") = debug
        Global.Ralrevio.Collector.Client.My.MySettings.Default("Local") = local
    End Sub

    ''' <summary>The program's own logger (Debug and Local: the stand-in) with its events recorded.</summary>
    Private Function NewLogger(Optional sendService As ISendService = Nothing) As UserActionLogger
        ' Debug and Local both True select the local collector URL, as UrlAndTimeoutPerSetting
        ' asserts.
        SetSettings(True, True)
        ' With no service given, the logger is built from Nothing alone. The first two tests
        ' expect its requests to reach the CollectorServer process.
        Dim logger = If(sendService Is Nothing, New UserActionLogger(Nothing), New UserActionLogger(sendService, Global.Ralrevio.Collector.Client.Logging.Logger.Default))
        ' Completed tells the two events apart. Text is ResponseData.ToString(), the form the
        ' tests compare, such as "OK; " or "GeneralError; Invalid signature".
        AddHandler logger.SendCompleted, Sub(s, e) _results.Add(New SendResult With {.Completed = True, .Text = e.ResponseData.ToString()})
        AddHandler logger.SendFailed, Sub(s, e) _results.Add(New SendResult With {.Completed = False, .Text = e.ResponseData.ToString()})
        Return logger
    End Function

    Private Function NextResult() As SendResult
        Dim result As SendResult = Nothing
        ' Waits up to 60000 ms for one event. A send that raises neither event fails the test here
        ' rather than hanging it.
        Assert.True(_results.TryTake(result, 60000), "no SendCompleted/SendFailed")
        Return result
    End Function

    Private Shared Function Info(passPhrase As String) As UserInfo
        Return New UserInfo With {.ApplicationId = CollectorStandIn.AppId, .PassPhrase = passPhrase, .ProductType = eProductType.Olymp, .CustomerID = "C1"}
    End Function

    Private Shared Function ErrorFilesWith(text As String) As String()
        Dim docs = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments)
        Dim root = If(docs = "", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), Directory.GetParent(docs).FullName)
        Dim folder = Path.Combine(root, "RALREVIO", "Collector", "Logs")
        ' A missing folder yields an empty array, so a count taken before any error file exists is
        ' 0.
        If Not Directory.Exists(folder) Then Return New String() {}
        Return Directory.GetFiles(folder, "*.xml").Where(Function(f) File.ReadAllText(f).Contains(text)).ToArray()
    End Function

    <Fact>
    Public Sub SendLogsAndSendLogsAsyncArriveSigned()
        Dim logger = NewLogger()
        logger.LogFormOpen("F1")
        logger.SendLogs(Info(CollectorStandIn.PassPhrase))
        ' SendLogs raises its event before NextResult's wait ends, and the text of a successful
        ' send is expected to be "OK; ".
        Assert.Equal("OK; ", NextResult().Text)
        logger.LogAction("A", "B")
        logger.SendLogsAsync(Info(CollectorStandIn.PassPhrase))
        Assert.True(NextResult().Completed)

        Dim lines = File.ReadAllLines(_standIn.Received).Select(Function(l) JObject.Parse(l)("body")).ToArray()
        Assert.Equal(2, lines.Length)
        Dim first = lines(0)("userLogs")(0)
        ' The event type travels as its integer value, not as its name.
        Assert.Equal(CInt(eEventType.FormOpen), first("type").Value(Of Integer)())
        ' Only Value1 to Value6 travel; the named properties are JSON-ignored.
        Assert.Equal({"value1", "value2", "value3", "value4", "value5", "value6"}, DirectCast(first("data"), JObject).Properties().Select(Function(p) p.Name).ToArray())
        Assert.Equal("F1", first("data")("value4").ToString())
        Assert.Equal("A", lines(1)("userLogs")(0)("data")("value4").ToString())
    End Sub

    <Fact>
    Public Sub WrongPassPhraseFailsWithServerMessageAndXmlError()
        Dim logger = NewLogger()
        ' Error files pile up across runs, so the test checks for exactly one more matching file
        ' instead of an absolute count.
        Dim before = ErrorFilesWith("Invalid signature").Length
        logger.LogFormOpen("F1")
        logger.SendLogs(Info("wrong"))

        Dim result = NextResult()
        Assert.False(result.Completed)
        Assert.Equal("GeneralError; Invalid signature", result.Text)
        Assert.Equal(before + 1, ErrorFilesWith("Invalid signature").Length)
    End Sub

    <Fact>
    Public Sub SuccessStatusWithErrorResultInBodyFails()
        ' A different port from the configured local collector, so this listener and the
        ' CollectorServer process do not collide.
        Const url As String = "http://localhost:13112/api/v1/collector/"
        Using server As New HttpListener()
            server.Prefixes.Add(url)
            server.Start()
            ' Answers exactly one request with the listener's default success status and a body
            ' whose Result is 2. A second request would find no one answering.
            Dim answer = Task.Run(Sub()
                                      Dim ctx = server.GetContext()
                                      Dim body = Encoding.UTF8.GetBytes("{""Result"":2,""Message"":""Unknown customer""}")
                                      ctx.Response.OutputStream.Write(body, 0, body.Length)
                                      ctx.Response.Close()
                                  End Sub)
            ' The service gets the URL and a 30 s timeout directly, so this send bypasses the
            ' settings.
            Dim logger = NewLogger(New WebApiSendService(url, TimeSpan.FromSeconds(30), Nothing))
            logger.LogFormOpen("F1")
            logger.SendLogs(Info(CollectorStandIn.PassPhrase))

            Dim result = NextResult()
            Assert.False(result.Completed)
            ' The failure comes from the body's Result and Message even though the HTTP status was
            ' a success.
            Assert.Equal("FAIL; Unknown customer", result.Text)
            ' Ensures the listener task has finished, and surfaces any exception it threw, before
            ' the listener is disposed.
            answer.Wait()
        End Using
    End Sub

    <Fact>
    Public Sub UrlAndTimeoutPerSetting()
        ' Debug False selects the production URL with a 30 s timeout. Debug True with Local False
        ' selects the test URL with a one-hour timeout. Both True select the localhost URL.
        SetSettings(False, True)
        Assert.Equal("https://collector.example/api/v1/collector", CustomConfig.WebApiUrl())
        Assert.Equal(TimeSpan.FromSeconds(30), CustomConfig.WebApiTimeout())
        SetSettings(True, False)
        Assert.Equal("http://test.collector.example/api/v1/collector", CustomConfig.WebApiUrl())
        Assert.Equal(TimeSpan.FromHours(1), CustomConfig.WebApiTimeout())
        SetSettings(True, True)
        Assert.Equal("http://localhost:13111/api/v1/collector", CustomConfig.WebApiUrl())
    End Sub

    <Fact>
    Public Sub LoggerWritesXmlForExceptionAndUnhandledEvent()
        ' A unique tag lets ErrorFilesWith find only the files this run wrote, among older ones in
        ' the shared folder.
        Dim tag = Guid.NewGuid().ToString()
        Logger.Default.LogToFile(New InvalidOperationException("logged " & tag))
        Logger.Default.UnhandledExceptionHandler(Me, New UnhandledExceptionEventArgs(New ArgumentException("unhandled " & tag), True))
        ' The event object here is a string, not an Exception. Because only two tagged files are
        ' expected, this call must not write one that contains the tag.
        Logger.Default.UnhandledExceptionHandler(Me, New UnhandledExceptionEventArgs("not an exception " & tag, True))

        ' Sorting by message puts "logged …" before "unhandled …", which fixes which file is
        ' errors(0).
        Dim errors = ErrorFilesWith(tag).Select(Function(f) XElement.Load(f)).OrderBy(Function(x) x.@message).ToArray()
        Assert.Equal(2, errors.Length)
        Assert.Equal({"System.InvalidOperationException", "logged " & tag}, {errors(0).@type, errors(0).@message})
        Assert.Equal({"System.ArgumentException", "unhandled " & tag}, {errors(1).@type, errors(1).@message})
        Assert.Contains("unhandled " & tag, errors(1).<detail>.Value)
    End Sub

    <Fact>
    Public Sub HmacHeader_SignsAppMethodUrlTimestampNonceAndBodyHash()
        Const url As String = "http://localhost:13111/api/v1/collector"
        Dim header = New HmacAuthentication().GetAuthorizationHeader("app", "secret", "POST", url, "{""a"":1}")
        ' 43 Base64 characters plus "=" encode the 32-byte HMAC-SHA256 output. 32 lowercase hex
        ' digits are a Guid in "N" format. The timestamp is digits only.
        Dim m = Regex.Match(header, "^hmac app:([A-Za-z0-9+/]{43}=):([0-9a-f]{32}):(\d+)$")
        Assert.True(m.Success, header)
        Dim timestamp = m.Groups(3).Value
        ' The timestamp must lie between 0 and 60 seconds before now, which confirms Unix seconds
        ' in UTC.
        Assert.InRange(DateTimeOffset.UtcNow.ToUnixTimeSeconds() - CLng(timestamp), 0L, 60L)

        Dim bodyHash = Convert.ToBase64String(SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes("{""a"":1}")))
        ' Rebuilds the signed string in GetSignature's order: app id, upper-case method, URL,
        ' timestamp, nonce, then the Base64 SHA-256 of the body.
        Dim data = "app" & "POST" & url & timestamp & m.Groups(2).Value & bodyHash
        Dim expected = Convert.ToBase64String(New HMACSHA256(Encoding.UTF8.GetBytes("secret")).ComputeHash(Encoding.UTF8.GetBytes(data)))
        Assert.Equal(expected, m.Groups(1).Value)
        ' A second header must carry a different nonce, because each call draws a new Guid.
        Assert.NotEqual(m.Groups(2).Value, Regex.Match(New HmacAuthentication().GetAuthorizationHeader("app", "secret", "POST", url, "{}"), ":([0-9a-f]{32}):").Groups(1).Value)
    End Sub

End Class
