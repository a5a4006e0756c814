Imports Ralrevio.Collector.Client.Collector
Imports Ralrevio.Collector.Client.Collector.SendService
Imports Ralrevio.Collector.Client.Shared
Imports Ralrevio.Collector.XchangeObjects
Imports Ralrevio.Collector.XchangeObjects.Types

''' <summary>
''' Example of the collector client: records user actions, clears some, and sends them three times
''' (SendLogs, SendLogsAsync, and SendLogs with a wrong pass phrase) to the collector its App.config
''' selects (Debug and Local True: http://localhost:13111/).
''' Usage: CollectorExample.exe [applicationId] [passPhrase]
''' </summary>
Module Program

    ''' <summary>
    ''' Signalled by Report from either send event and consumed by Wait, so each send is awaited
    ''' before the next batch is recorded. As an AutoResetEvent it releases one WaitOne and then
    ''' resets, so a signal raised before Wait is called (for example by a synchronous send) is not
    ''' lost.
    ''' </summary>
    Private ReadOnly _done As New AutoResetEvent(False)

    ''' <summary>
    ''' The first argument replaces the application id and the second the pass phrase; missing ones
    ''' fall back to the defaults. Main returns 0 whatever the sends report.
    ''' </summary>
    Function Main(args As String()) As Integer
        Dim appId As String = If(args.Length > 0, args(0), "ExampleApp")
        Dim passPhrase As String = If(args.Length > 1, args(1), "ExampleSecret")
        ' Prints the URL and timeout that CustomConfig derives from the Debug and Local settings,
        ' so the console shows which collector this run talks to.
        Console.WriteLine("Collector: {0} (timeout {1})", CustomConfig.WebApiUrl(), CustomConfig.WebApiTimeout())

        UserActionLogger.InitDefaultLogger()
        ' Default is read only after InitDefaultLogger has run.
        Dim logger As UserActionLogger = UserActionLogger.Default
        ' Both outcomes go to Report, which sets _done. Without a handler for one of them, Wait
        ' would sit out its full 60 s for that outcome.
        AddHandler logger.SendCompleted, Sub(s, e) Report("SendCompleted", e)
        AddHandler logger.SendFailed, Sub(s, e) Report("SendFailed", e)

        ' This info signs the first two sends. The one built for the third send has no CompanyID.
        Dim info As New UserInfo With {.ApplicationId = appId, .PassPhrase = passPhrase, .ProductType = eProductType.Olymp, .CustomerID = "C-001", .CompanyID = "F-01"}

        ' Each round records the same batch again, including deliberate repeats, so the sent data
        ' shows how repeated events are merged.
        Record(logger)
        ' Keep only form opens, actions and the user and computer info.
        logger.ClearLogsExceptAllowedTypes({eEventType.FormOpen, eEventType.DoAction, eEventType.UserInfo, eEventType.ComputerInfo})
        Console.WriteLine("1) SendLogs")
        logger.SendLogs(info)
        ' Waits for this send's event before recording the next batch, so the batches do not mix.
        Wait()

        Record(logger)
        Console.WriteLine("2) SendLogsAsync")
        ' The async call returns before the result exists. Only Wait keeps Main from moving on or
        ' exiting before an event arrives.
        logger.SendLogsAsync(info)
        Wait()

        Record(logger)
        Console.WriteLine("3) SendLogs with a wrong pass phrase")
        ' Appending to the pass phrase changes the HMAC key, so the signature no longer matches
        ' what the collector expects for this application id.
        Dim wrong As New UserInfo With {.ApplicationId = appId, .PassPhrase = passPhrase & "-wrong", .ProductType = eProductType.Olymp, .CustomerID = "C-001"}
        logger.SendLogs(wrong)
        Wait()

        ' A failed send is expected to leave an XML error file here.
        Console.WriteLine("Error log folder: {0}", ErrorLogFolder())
        Return 0
    End Function

    Private Sub Record(logger As UserActionLogger)
        logger.LogUserInfo("jana", "Firma s.r.o.", "C-001", "1.0")
        logger.LogComputerInfo("16 GB", Environment.ProcessorCount & " CPU", "1920x1080", Environment.OSVersion.ToString())
        logger.LogFormOpen("Employees")
        ' Repeated on purpose. The logger tests expect a second open of the same form to raise its
        ' view count to 2 rather than add an entry.
        logger.LogFormOpen("Employees")
        logger.LogFormRecordsCount("Employees", 42)
        logger.LogAction("Export", "xlsx")
        logger.LogAction("Export", "xlsx")
        logger.LogButtonClick("Save", 1)
        logger.LogSupportAction("RemoteHelp", 2)
        logger.LogFirmOpen("Firma s.r.o.", 7)
        logger.LogEtlDuration(TimeSpan.FromSeconds(90))
        logger.LogAutomaticAnalyseEmail(1, 3, 2)
        logger.LogAnalyseOpen("a1", "Payroll costs")
        logger.LogDashboardOpen("d1", "Overview")
    End Sub

    Private Sub Report(name As String, e As WebApiSendServiceEventArgs)
        Console.WriteLine("   {0}: {1}", name, e.ResponseData)
        _done.Set()
    End Sub

    Private Sub Wait()
        ' After 60 s the program prints a note and carries on, so an outcome that never arrives
        ' cannot hang it. A signal that arrives later stays set and releases the next Wait at
        ' once.
        If Not _done.WaitOne(TimeSpan.FromSeconds(60)) Then Console.WriteLine("   no result within 60 s")
    End Sub

    ''' <summary>The folder the client's Logger writes to (the public folder, or CommonApplicationData).</summary>
    Private Function ErrorLogFolder() As String
        Dim docs As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments)
        ' If the common documents folder comes back empty, CommonApplicationData is the root.
        ' Otherwise the root is the parent of the common documents folder.
        ' SendTests.ErrorFilesWith derives the same folder, so both look in one place.
        Dim root As String = If(docs = "", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), Directory.GetParent(docs).FullName)
        Return Path.Combine(root, "RALREVIO", "Collector", "Logs")
    End Function

End Module
