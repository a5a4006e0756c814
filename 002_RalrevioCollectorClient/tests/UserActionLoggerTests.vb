Imports Ralrevio.Collector.Client.Collector
Imports Ralrevio.Collector.Client.Collector.SendService
Imports Ralrevio.Collector.Client.Logging
Imports Ralrevio.Collector.Client.Shared
Imports Ralrevio.Collector.XchangeObjects
Imports Ralrevio.Collector.XchangeObjects.Types

''' <summary>What UserActionLogger records, clears and hands its send service; e-mail validation.</summary>
Public Class UserActionLoggerTests

    ''' <summary>
    ''' Records what each Send and SendAsync call receives and never raises its events, so these
    ''' tests inspect the logger's output without any network.
    ''' </summary>
    Private Class CapturingSendService
        Implements ISendService
        Public ReadOnly Sent As New List(Of UserActionLog())
        Public Event SendFailed As EventHandler(Of WebApiSendServiceEventArgs) Implements ISendService.SendFailed
        Public Event SendCompleted As EventHandler(Of WebApiSendServiceEventArgs) Implements ISendService.SendCompleted
        Public Sub Send(userLogs As IEnumerable(Of UserActionLog), productInfo As UserInfo) Implements ISendService.Send
            ' ToArray takes a snapshot, so clearing the logger after the send cannot change what
            ' was captured.
            Sent.Add(userLogs.ToArray())
        End Sub
        Public Sub SendAsync(userLogs As IEnumerable(Of UserActionLog), productInfo As UserInfo) Implements ISendService.SendAsync
            Sent.Add(userLogs.ToArray())
        End Sub
    End Class

    Private ReadOnly _send As New CapturingSendService()
    ''' <summary>
    ''' xUnit builds a new instance of the test class for each test, so each test starts with an
    ''' empty logger and capture list.
    ''' </summary>
    Private ReadOnly _logger As New UserActionLogger(_send, New DebugLogger())

    Private Function SendAndGet() As UserActionLog()
        ' The capturing service ignores the UserInfo, so an empty one is enough.
        _logger.SendLogs(New UserInfo())
        Return _send.Sent.Last()
    End Function

    ''' <summary>
    ''' Filters by event type, then casts each Data to T. A mismatched T throws InvalidCastException
    ''' instead of silently dropping entries.
    ''' </summary>
    Private Shared Function Data(Of T As LogData)(logs As UserActionLog(), type As eEventType) As T()
        Return logs.Where(Function(l) l.Type = type).Select(Function(l) DirectCast(l.Data, T)).ToArray()
    End Function

    <Fact>
    Public Sub RecordsEachKindAggregatedAndSendClears()
        _logger.LogFormOpen("F1")
        _logger.LogFormOpen("F1")
        _logger.LogFormRecordsCount("F1", 5)
        _logger.LogAction("Export")
        _logger.LogAction("Export")
        _logger.LogButtonClick("Save", 1)
        _logger.LogSupportAction("Help", 2)
        _logger.LogFirmOpen("Firma", 7)
        _logger.LogEtlDuration(TimeSpan.FromMinutes(2))
        _logger.LogEtlDuration(TimeSpan.FromMinutes(3))
        _logger.LogAutomaticAnalyseEmail(1, 3, 2)
        _logger.LogAutomaticAnalyseEmail(1, 1, 0)
        _logger.LogAnalyseOpen("g1", "A")
        _logger.LogDashboardOpen("d1", "D")

        Dim logs = SendAndGet()

        ' There are 10 entries: one each for form, action, button, support, firm, e-mail, analysis
        ' and dashboard, plus two for the ETL durations, which are not merged.
        Assert.Equal(10, logs.Length)
        Dim form = Data(Of LogDataForm)(logs, eEventType.FormOpen).Single()
        Assert.Equal(2, form.ViewCount)
        ' LogFormRecordsCount adds to the same entry that the two opens of F1 created, instead of
        ' adding its own.
        Assert.Equal(5, form.RecordCount)
        Assert.Equal(2, Data(Of LogDataAction)(logs, eEventType.DoAction).Single().UseCount)
        Assert.Equal("1", Data(Of LogDataButtonClick)(logs, eEventType.ButtonClick).Single().Variant)
        Assert.Equal(1, Data(Of LogDataSupportAction)(logs, eEventType.SupportAction).Single().UseCount)
        Assert.Equal("7", Data(Of LogDataFirmOpen)(logs, eEventType.FirmOpen).Single().FirmID)
        Assert.Equal(2, Data(Of LogDataEtlDuration)(logs, eEventType.EtlDuration).Length)
        Dim mail = Data(Of LogDataAutomaticAnalyseEmail)(logs, eEventType.AutomaticAnalyseEmail).Single()
        ' The two calls share their first argument and are summed: analyses 3+1=4 and e-mails
        ' 2+0=2.
        Assert.Equal(4, mail.AnalyseCount)
        Assert.Equal(2, mail.EmailCount)
        Assert.Equal(1, Data(Of LogDataAnalyseOpen)(logs, eEventType.AnalyseOpen).Single().OpenCount)
        Assert.Equal(1, Data(Of LogDataDashboardOpen)(logs, eEventType.DashboardOpen).Single().OpenCount)
        ' The second send finds nothing, so each send empties the logger.
        Assert.Empty(SendAndGet())
    End Sub

    <Fact>
    Public Sub AggregationKeys_NameAndVariant_GuidAndName_NothingEqualsEmptyDescription()
        _logger.LogButtonClick("B", 1)
        _logger.LogButtonClick("B", 1)
        _logger.LogButtonClick("B", 2)
        _logger.LogSupportAction("S", 1)
        _logger.LogSupportAction("S", 2)
        _logger.LogFirmOpen("F", 1)
        _logger.LogFirmOpen("G", 1)
        _logger.LogAnalyseOpen("g", "A")
        _logger.LogAnalyseOpen("g", "B")
        _logger.LogAnalyseOpen("g", "A")
        _logger.LogDashboardOpen("g", "A")
        _logger.LogDashboardOpen("h", "A")
        _logger.LogAction("X")
        _logger.LogAction("X", Nothing)
        _logger.LogAction("X", "")
        _logger.LogAction("X", "pdf")
        _logger.LogFormRecordsCount("NotOpened", 3)

        Dim logs = SendAndGet()

        ' Clicks are keyed by name and variant: "B" with variant 1 twice gives 2, and "B" with
        ' variant 2 gives 1.
        Assert.Equal({2, 1}, Data(Of LogDataButtonClick)(logs, eEventType.ButtonClick).Select(Function(d) d.UseCount.Value))
        Assert.Equal(2, Data(Of LogDataSupportAction)(logs, eEventType.SupportAction).Length)
        Assert.Equal(2, Data(Of LogDataFirmOpen)(logs, eEventType.FirmOpen).Length)
        ' Analysis opens are keyed by id and name: ("g","A") twice gives 2, and ("g","B") gives 1.
        Assert.Equal({2, 1}, Data(Of LogDataAnalyseOpen)(logs, eEventType.AnalyseOpen).Select(Function(d) d.OpenCount.Value))
        Assert.Equal(2, Data(Of LogDataDashboardOpen)(logs, eEventType.DashboardOpen).Length)
        ' A missing description, Nothing and "" count as one key (3 uses), and "pdf" is a separate
        ' key (1 use).
        Assert.Equal({3, 1}, Data(Of LogDataAction)(logs, eEventType.DoAction).Select(Function(d) d.UseCount.Value))
        Dim form = Data(Of LogDataForm)(logs, eEventType.FormOpen).Single()
        ' A record count for a form that was never opened creates its entry with no view count.
        Assert.Null(form.ViewCount)
        Assert.Equal(3, form.RecordCount)
    End Sub

    <Fact>
    Public Sub FirstUserAndComputerInfoStayUntilCleared()
        _logger.LogUserInfo("jana", "Firma", "C1", "1.0")
        _logger.LogUserInfo("peter", "Ina", "C2", "2.0")
        _logger.LogComputerInfo("8 GB", "i5", "1920x1080", "Win10")
        _logger.LogComputerInfo("16 GB", "i7", "800x600", "Win11")

        Dim logs = SendAndGet()

        Dim user = Data(Of LogUserInfo)(logs, eEventType.UserInfo).Single()
        ' The second user info recorded before sending is ignored, and so is the second computer
        ' info below: only the first one is kept.
        Assert.Equal({"jana", "Firma", "C1", "1.0"}, {user.UserName, user.FirmName, user.CustomerID, user.Version})
        Dim pc = Data(Of LogComputerInfo)(logs, eEventType.ComputerInfo).Single()
        Assert.Equal({"8 GB", "i5", "1920x1080", "Win10"}, {pc.Memory, pc.Processor, pc.Resolution, pc.OperatingSystem})

        _logger.LogUserInfo("peter", "Ina", "C2", "2.0")
        ' After a send clears the logger, a new user info is accepted again.
        Assert.Equal("peter", Data(Of LogUserInfo)(SendAndGet(), eEventType.UserInfo).Single().UserName)
    End Sub

    <Fact>
    Public Sub ClearKeepsOnlyAllowedTypesAndTheirCounters()
        _logger.LogFormOpen("F1")
        _logger.LogAction("A")
        _logger.LogUserInfo("jana", "Firma", "C1", "1.0")
        _logger.LogDashboardOpen("d", "D")

        _logger.ClearLogsExceptAllowedTypes({eEventType.FormOpen, eEventType.UserInfo})
        _logger.LogFormOpen("F1")

        Dim logs = SendAndGet()
        ' UserInfo is expected first when sorting by descending enum value, so its value is above
        ' FormOpen's.
        Assert.Equal(New eEventType() {eEventType.UserInfo, eEventType.FormOpen}, logs.Select(Function(l) l.Type).OrderByDescending(Function(t) t).ToArray())
        ' The kept form entry keeps its count, so reopening F1 after the clear gives 2, not 1.
        Assert.Equal(2, Data(Of LogDataForm)(logs, eEventType.FormOpen).Single().ViewCount)

        _logger.LogAction("A")
        ' An empty allowed list removes everything.
        _logger.ClearLogsExceptAllowedTypes(New eEventType() {})
        Assert.Empty(SendAndGet())
    End Sub

    <Fact>
    Public Sub ValidEmail()
        Assert.True(Validations.IsValidEmail("jana.novak@firma-x.sk"))
        ' Rejected cases: Nothing, blank, no @, no dot in the domain, a doubled @, a one-letter
        ' top-level domain, a space, and a domain starting with a hyphen.
        For Each bad In {Nothing, " ", "jana", "jana@firma", "jana@@firma.sk", "jana@firma.s", "ja na@firma.sk", "jana@-firma.sk"}
            Assert.False(Validations.IsValidEmail(bad), bad)
        Next
    End Sub

    <Fact>
    Public Sub RequestData_WritesPlaceholderEmailOnlyWhenEmailAndCustomerAreBlank()
        Dim anonymous As New UserInfo With {.ProductType = eProductType.Olymp}
        Dim request As New UserRequestData(New UserActionLog() {}, anonymous)
        ' A placeholder e-mail is expected when both e-mail and customer id are empty.
        Assert.Equal("Olymp.unknown@mail.example", request.UserInfo.Email)

        Dim customer As New UserInfo With {.ProductType = eProductType.Olymp, .CustomerID = "C1"}
        Dim unused As New UserRequestData(New UserActionLog() {}, customer)
        ' With a customer id set, the UserInfo object passed in keeps Email as Nothing, so no
        ' placeholder is written into it.
        Assert.Null(customer.Email)
    End Sub

End Class
