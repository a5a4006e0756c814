' Collects user-activity statistics in memory and hands them to a send service in batches. Most
' Log methods look up an existing entry with the same type and key fields in the shared `_data`
' list, creating and appending one if none exists, and then update its counters in place, so
' repeated actions become one entry with a growing count. The ETL duration is the one event that
' appends a fresh entry on every call. SendLogs and SendLogsAsync snapshot the list, empty it and
' pass the snapshot on. The send service's outcome events are relayed to this class's own
' subscribers.
Imports Ralrevio.Collector.Client.Collector.SendService
Imports Ralrevio.Collector.Client.Logging
Imports Ralrevio.Collector.XchangeObjects
Imports Ralrevio.Collector.XchangeObjects.Types

Namespace Collector
''' <summary>
''' Logger for user actions in application. Performs the work with <see cref="UserActionLog"/> instances.
''' </summary>
''' <seealso cref="Ralrevio.Collector.Client.Collector.IUserActionLogger" />
Public Class UserActionLogger
    Implements IUserActionLogger

#Region "Declarations"

    ''' <summary>
    ''' Backing store for Default. It stays Nothing until InitDefaultLogger has been called.
    ''' </summary>
    Private Shared _default As UserActionLogger

    ''' <summary>
    ''' Ordered list of logged entries. Each entry's Data object is found again and mutated by later
    ''' Log calls instead of being replaced, so it acts as the running tally until the next send or
    ''' clear.
    ''' </summary>
    Private ReadOnly _data As List(Of UserActionLog)
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses at the end of the class subscribe to this
    ''' service's SendFailed and SendCompleted. It is assigned only in the constructor.
    ''' </summary>
    Private WithEvents _sendService As ISendService
    ''' <summary>
    ''' Receives exceptions written to file and, via the constructor, the application domain's
    ''' unhandled exceptions.
    ''' </summary>
    Private _logger As ILogger
    Private _lockObj As New Object

#End Region

#Region "Public default instance"

    ''' <summary>
    ''' Gets the default instance of user action logger.
    ''' </summary>
    Public Shared Property [Default] As UserActionLogger
        Get
            ' Returns Nothing if InitDefaultLogger has not run yet, so callers need the
            ' null-conditional form or a prior init.
            Return _default
        End Get
        Private Set(value As UserActionLogger)
            _default = value
        End Set
    End Property

    ''' <summary>
    ''' Creates, inits, setups and sets the Default instance of user action logger.
    ''' </summary>
    Public Shared Sub InitDefaultLogger()
        ' Empties the previous default's buffered entries before it is replaced, so anything not
        ' yet sent is dropped rather than carried into the new instance.
        [Default]?.Clear()
        ' Passes Nothing as the proxy address to the string constructor, which builds a
        ' WebApiSendService with it and uses Logger.Default.
        [Default] = New UserActionLogger(Nothing)
    End Sub

#End Region

#Region "Events"

    ''' <summary>
    ''' Raised when a send fails.
    ''' </summary>
    Public Event SendFailed As EventHandler(Of WebApiSendServiceEventArgs)

    ''' <summary>
    ''' Raised when a send is completed successfully.
    ''' </summary>
    Public Event SendCompleted As EventHandler(Of WebApiSendServiceEventArgs)

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Creates a new instance of <see cref="UserActionLogger"/>.
    ''' </summary>
    ''' <param name="proxyAddress">Address of proxy server.</param>
    Public Sub New(proxyAddress As String)
        ' Chains to the main constructor with a WebApiSendService built from the address and the
        ' shared Logger.Default.
        Me.New(New WebApiSendService(proxyAddress), Logger.Default)
    End Sub

    ''' <summary>
    ''' Creates a new instance of <see cref="UserActionLogger"/>.
    ''' </summary>
    ''' <param name="sendService">Send service.</param>
    ''' <param name="logger">Logger.</param>
    Public Sub New(sendService As ISendService, logger As ILogger)

        ' Both dependencies are required. Every send path and event handler dereferences them
        ' without further checks.
        If sendService Is Nothing Then
            Throw New ArgumentNullException("sendService")
        End If

        If logger Is Nothing Then
            Throw New ArgumentNullException("logger")
        End If

        _data = New List(Of UserActionLog)
        _sendService = sendService
        _logger = logger

        ' Unhandled exceptions anywhere in the application domain are passed to this logger's
        ' handler from the moment an instance is built, once however many instances share it.
        RemoveHandler System.AppDomain.CurrentDomain.UnhandledException, AddressOf _logger.UnhandledExceptionHandler
        AddHandler System.AppDomain.CurrentDomain.UnhandledException, AddressOf _logger.UnhandledExceptionHandler

    End Sub

#End Region

#Region "Logging of events to log"

    ''' <inheritdoc/>
    Private Sub Log(userActionLog As UserActionLog) Implements IUserActionLogger.Log
        ' Private but bound to the interface, so outside code can append a raw entry only through
        ' an IUserActionLogger reference. The Get helpers use it to register the entries they
        ' create.
        _data.Add(userActionLog)
    End Sub

    ''' <inheritdoc/>
    Public Sub LogFormOpen(formID As String) Implements IUserActionLogger.LogFormOpen
        ' Finds or creates the FormOpen entry keyed by form ID. The counter starts unset, so the
        ' first call sets it to 1 rather than adding to an empty value: three calls for the same
        ' ID leave ViewCount at 3.
        Dim logData As LogDataForm = GetForm(formID)
        If logData.ViewCount IsNot Nothing Then
            logData.ViewCount += 1
        Else
            logData.ViewCount = 1
        End If
    End Sub

    ''' <inheritdoc/>
    Public Sub LogFormRecordsCount(formID As String, count As Integer) Implements IUserActionLogger.LogFormRecordsCount
        ' Overwrites rather than accumulates. If the form has never been opened, this creates its
        ' entry with only RecordCount set and ViewCount still unset.
        GetForm(formID).RecordCount = count
    End Sub

    ''' <inheritdoc/>
    Public Sub LogAction(actionName As String) Implements IUserActionLogger.LogAction
        ' Uses an empty description as the key, so LogAction("Save") and LogAction("Save", "")
        ' update the same entry.
        LogAction(actionName, String.Empty)
    End Sub

    ''' <inheritdoc/>
    Public Sub LogAction(actionName As String, description As String) Implements IUserActionLogger.LogAction
        ' Entries are keyed on the pair of name and description, so the same action with two
        ' different descriptions keeps two separate counts.
        Dim logData As LogDataAction = GetAction(actionName, description)
        If logData.UseCount IsNot Nothing Then
            logData.UseCount += 1
        Else
            logData.UseCount = 1
        End If
    End Sub

    ''' <inheritdoc/>
    Public Sub LogButtonClick(buttonName As String, [variant] As Integer) Implements IUserActionLogger.LogButtonClick
        ' The integer variant is stored as its string form, for example 2 becomes "2", because
        ' that is how the entry's Variant field is compared and kept.
        Dim logData As LogDataButtonClick = GetButtonClick(buttonName, [variant].ToString)
        If logData.UseCount IsNot Nothing Then
            logData.UseCount += 1
        Else
            logData.UseCount = 1
        End If
    End Sub

    ''' <inheritdoc/>
    Public Sub LogSupportAction(supportAction As String, [variant] As Integer) Implements IUserActionLogger.LogSupportAction
        ' Same find-or-create-then-increment pattern as button clicks, keyed on support action
        ' plus stringified variant.
        Dim logData As LogDataSupportAction = GetSupportAction(supportAction, [variant].ToString)
        If logData.UseCount IsNot Nothing Then
            logData.UseCount += 1
        Else
            logData.UseCount = 1
        End If
    End Sub

    ''' <inheritdoc/>
    Public Sub LogFirmOpen(firmName As String, firmID As Long) Implements IUserActionLogger.LogFirmOpen
        ' The numeric firm ID is turned into a string so that it can take part in the name-plus-ID
        ' key. The same ID under a different name counts separately.
        Dim logData As LogDataFirmOpen = GetOpenFirm(firmName, firmID.ToString)
        If logData.OpenCount IsNot Nothing Then
            logData.OpenCount += 1
        Else
            logData.OpenCount = 1
        End If
    End Sub

    ''' <inheritdoc/>
    Public Sub LogEtlDuration(duration As TimeSpan) Implements IUserActionLogger.LogEtlDuration
        ' Stored as total minutes in text form, for example a duration of 90 seconds gives 1.5,
        ' written with the current culture's number format.
        Dim logData As New LogDataEtlDuration With {
            .Duration = duration.TotalMinutes.ToString()
        }
        ' Goes straight to Log instead of a Get helper, so each call adds its own entry and
        ' durations are never merged.
        Me.Log(New UserActionLog With {.Type = eEventType.EtlDuration, .Data = logData})
    End Sub

    ''' <inheritdoc/>
    Public Sub LogAutomaticAnalyseEmail([variant] As Integer, nrAnalyses As Integer, nrEmails As Integer) Implements IUserActionLogger.LogAutomaticAnalyseEmail
        ' Keyed on variant only. Both totals are accumulated by the given amounts rather than by
        ' one: calls (2, 3, 5) then (2, 1, 0) leave AnalyseCount 4 and EmailCount 5 on a single
        ' entry.
        Dim logData As LogDataAutomaticAnalyseEmail = GetAnalyseEmail([variant])
        If logData.AnalyseCount IsNot Nothing Then
            logData.AnalyseCount += nrAnalyses
        Else
            logData.AnalyseCount = nrAnalyses
        End If
        ' Email count is handled independently of the analyse count, so each can start from its
        ' own first value.
        If logData.EmailCount IsNot Nothing Then
            logData.EmailCount += nrEmails
        Else
            logData.EmailCount = nrEmails
        End If
    End Sub

    ''' <inheritdoc/>
    Public Sub LogAnalyseOpen(guid As String, name As String) Implements IUserActionLogger.LogAnalyseOpen
        ' Keyed on the guid and name together. A renamed analysis with the same guid is counted as
        ' a new entry.
        Dim logData As LogDataAnalyseOpen = GetAnalyseOpen(guid, name)
        If logData.OpenCount IsNot Nothing Then
            logData.OpenCount += 1
        Else
            logData.OpenCount = 1
        End If
    End Sub

    ''' <inheritdoc/>
    Public Sub LogDashboardOpen(guid As String, name As String) Implements IUserActionLogger.LogDashboardOpen
        ' Same guid-plus-name keying as analyses, but in its own event type, so an analysis and a
        ' dashboard sharing a guid do not collide.
        Dim logData As LogDataDashboardOpen = GetDashboardOpen(guid, name)
        If logData.OpenCount IsNot Nothing Then
            logData.OpenCount += 1
        Else
            logData.OpenCount = 1
        End If
    End Sub

    ''' <inheritdoc/>
    Public Sub ClearLogsExceptAllowedTypes(allowedTypes As IEnumerable(Of eEventType)) Implements IUserActionLogger.ClearLogsExceptAllowedTypes
        ' Takes an array snapshot first because the list is emptied on the next line, and the
        ' filter must read the old contents.
        Dim logs = Me.GetLogs()
        Me.Clear()
        ' Re-adds the surviving entries in their original order and as the same objects, so later
        ' Log calls keep incrementing them. An empty allowedTypes leaves the list empty.
        Me._data.AddRange(logs.Where(
            Function(log)
                Return allowedTypes.Contains(log.Type)
            End Function))
    End Sub

#End Region

#Region "Logging of events to UserInfo"

    ''' <inheritdoc/>
    Public Sub LogUserInfo(userName As String, firmName As String, customerID As String, version As String) Implements IUserActionLogger.LogUserInfo
        ' Only the first call has any effect. Once a UserInfo entry exists, GetUserInfo returns it
        ' unchanged and the new arguments are not written to it.
        GetUserInfo(userName, firmName, customerID, version)
    End Sub

    ''' <inheritdoc/>
    Public Sub LogComputerInfo(memory As String, processor As String, resolution As String, operatingSystem As String) Implements IUserActionLogger.LogComputerInfo
        ' Like LogUserInfo, only the first call's values are stored until the list is cleared.
        GetComputerInfo(memory, processor, resolution, operatingSystem)
    End Sub

#End Region

#Region "Sending of logged events"

    ''' <inheritdoc/>
    Public Sub SendLogs(userInfo As UserInfo) Implements IUserActionLogger.SendLogs
        ' Snapshot and clear happen before sending, so anything logged while the send runs lands
        ' in the next batch. If the send throws, the exception is written to the log file and the
        ' captured entries are not put back.
        Try
            Dim logs = Me.GetLogs()
            Me.Clear()
            _sendService.Send(logs, userInfo)
        Catch ex As Exception
            _logger.LogToFile(ex)
        End Try
    End Sub

    ''' <inheritdoc/>
    Public Sub SendLogsAsync(userInfo As UserInfo) Implements IUserActionLogger.SendLogsAsync
        ' Same snapshot-and-clear order as SendLogs. The catch only covers exceptions raised while
        ' starting the call; later results come back through the send service's events handled
        ' below.
        Try
            Dim logs = Me.GetLogs()
            Me.Clear()
            _sendService.SendAsync(logs, userInfo)
        Catch ex As Exception
            _logger.LogToFile(ex)
        End Try
    End Sub

#End Region

#Region "Working with data"

    ''' <summary>
    ''' ToArray copies the list itself, so clearing `_data` afterwards leaves the returned batch
    ''' intact. The entry objects inside are still shared with nothing else once cleared.
    ''' </summary>
    Private Function GetLogs() As IEnumerable(Of UserActionLog)
        Return _data.ToArray()
    End Function

    Private Sub Clear()
        _data.Clear()
    End Sub

    ''' <summary>
    ''' Linear scan of all entries. Relies on every DoAction entry holding a LogDataAction, which
    ''' holds for entries created here, since the cast would fail otherwise.
    ''' </summary>
    Private Function GetAction(actionName As String, description As String) As LogDataAction
        Dim search As LogDataAction = Nothing
        For Each item As UserActionLog In _data
            If item.Type <> eEventType.DoAction Then Continue For
            Dim logData As LogDataAction = DirectCast(item.Data, LogDataAction)
            ' VB string equality treats Nothing and "" as equal, so a Nothing description matches
            ' an entry stored with an empty one.
            If logData.ActionName = actionName AndAlso logData.Description = description Then
                search = logData
                Exit For
            End If
        Next
        ' No match means this is the first occurrence, so a fresh entry with unset counters is
        ' appended and returned for the caller to initialise.
        If search Is Nothing Then
            search = New LogDataAction With {.ActionName = actionName, .Description = description}
            Me.Log(New UserActionLog With {.Type = eEventType.DoAction, .Data = search})
        End If
        Return search
    End Function

    ''' <summary>
    ''' Same lookup as GetAction, keyed on form ID only. A Nothing ID matches an entry whose ID is
    ''' "" because of VB string comparison.
    ''' </summary>
    Private Function GetForm(formID As String) As LogDataForm
        Dim search As LogDataForm = Nothing
        For Each item As UserActionLog In _data
            If item.Type <> eEventType.FormOpen Then Continue For
            If DirectCast(item.Data, LogDataForm).FormID = formID Then
                search = DirectCast(item.Data, LogDataForm)
                Exit For
            End If
        Next
        If search Is Nothing Then
            search = New LogDataForm With {.FormID = formID}
            Me.Log(New UserActionLog With {.Type = eEventType.FormOpen, .Data = search})
        End If
        Return search
    End Function

    ''' <summary>
    ''' The query is evaluated lazily by FirstOrDefault, which stops at the first match and yields
    ''' Nothing when there is none. That Nothing triggers creation below.
    ''' </summary>
    Private Function GetButtonClick(btnName As String, [variant] As String) As LogDataButtonClick
        Dim search As LogDataButtonClick = _data.Where(Function(logData As UserActionLog)
                                                           Return logData.Type = eEventType.ButtonClick
                                                       End Function).Select(Function(logData As UserActionLog)
                                                                                Return DirectCast(logData.Data, LogDataButtonClick)
                                                                            End Function).Where(Function(logDataBtnClick As LogDataButtonClick)
                                                                                                    Return logDataBtnClick.ButtonName = btnName AndAlso logDataBtnClick.Variant = [variant]
                                                                                                End Function).FirstOrDefault()

        ' A new entry carries only its key fields. The caller supplies the first count.
        If search Is Nothing Then
            search = New LogDataButtonClick With {.ButtonName = btnName, .Variant = [variant]}
            Me.Log(New UserActionLog With {.Type = eEventType.ButtonClick, .Data = search})
        End If
        Return search
    End Function

    ''' <summary>
    ''' Filters to SupportAction entries before casting, so entries of other types never reach the
    ''' cast.
    ''' </summary>
    Private Function GetSupportAction(supportAction As String, [variant] As String) As LogDataSupportAction
        Dim search As LogDataSupportAction = _data.Where(Function(logData As UserActionLog)
                                                             Return logData.Type = eEventType.SupportAction
                                                         End Function).Select(Function(logData As UserActionLog)
                                                                                  Return DirectCast(logData.Data, LogDataSupportAction)
                                                                              End Function).Where(Function(logDataSupAction As LogDataSupportAction)
                                                                                                      Return logDataSupAction.SupportAction = supportAction AndAlso logDataSupAction.Variant = [variant]
                                                                                                  End Function).FirstOrDefault()
        If search Is Nothing Then
            search = New LogDataSupportAction With {.SupportAction = supportAction, .Variant = [variant]}
            Me.Log(New UserActionLog With {.Type = eEventType.SupportAction, .Data = search})
        End If
        Return search
    End Function

    ''' <summary>
    ''' The firm ID arrives already as a string, so it is compared as text against the stored value.
    ''' </summary>
    Private Function GetOpenFirm(firmName As String, firmID As String) As LogDataFirmOpen
        Dim search As LogDataFirmOpen = _data.Where(Function(logData As UserActionLog)
                                                        Return logData.Type = eEventType.FirmOpen
                                                    End Function).Select(Function(logData As UserActionLog)
                                                                             Return DirectCast(logData.Data, LogDataFirmOpen)
                                                                         End Function).Where(Function(logDataFirmOpen As LogDataFirmOpen)
                                                                                                 Return logDataFirmOpen.FirmName = firmName AndAlso logDataFirmOpen.FirmID = firmID
                                                                                             End Function).FirstOrDefault()
        If search Is Nothing Then
            search = New LogDataFirmOpen With {.FirmName = firmName, .FirmID = firmID}
            Me.Log(New UserActionLog With {.Type = eEventType.FirmOpen, .Data = search})
        End If
        Return search
    End Function

    ''' <summary>
    ''' The integer variant is converted to text both when matching and when storing, so the lookup
    ''' and the stored key always use the same form.
    ''' </summary>
    Private Function GetAnalyseEmail([variant] As Integer) As LogDataAutomaticAnalyseEmail
        Dim search As LogDataAutomaticAnalyseEmail = _data.Where(Function(logData As UserActionLog)
                                                                     Return logData.Type = eEventType.AutomaticAnalyseEmail
                                                                 End Function).Select(Function(logData As UserActionLog)
                                                                                          Return DirectCast(logData.Data, LogDataAutomaticAnalyseEmail)
                                                                                      End Function).Where(Function(logDataAutoAnalEmail As LogDataAutomaticAnalyseEmail)
                                                                                                              Return logDataAutoAnalEmail.Variant = [variant].ToString()
                                                                                                          End Function).FirstOrDefault()
        If search Is Nothing Then
            search = New LogDataAutomaticAnalyseEmail With {.Variant = [variant].ToString()}
            Me.Log(New UserActionLog With {.Type = eEventType.AutomaticAnalyseEmail, .Data = search})
        End If
        Return search
    End Function

    ''' <summary>
    ''' Match requires both guid and name, mirroring how LogAnalyseOpen treats them as one key.
    ''' </summary>
    Private Function GetAnalyseOpen(guid As String, name As String) As LogDataAnalyseOpen
        Dim search As LogDataAnalyseOpen = _data.Where(Function(logData As UserActionLog)
                                                           Return logData.Type = eEventType.AnalyseOpen
                                                       End Function).Select(Function(logData As UserActionLog)
                                                                                Return DirectCast(logData.Data, LogDataAnalyseOpen)
                                                                            End Function).Where(Function(logDataAnalOpen As LogDataAnalyseOpen)
                                                                                                    Return logDataAnalOpen.Guid = guid AndAlso logDataAnalOpen.Name = name
                                                                                                End Function).FirstOrDefault()
        If search Is Nothing Then
            search = New LogDataAnalyseOpen With {.Guid = guid, .Name = name}
            Me.Log(New UserActionLog With {.Type = eEventType.AnalyseOpen, .Data = search})
        End If
        Return search
    End Function

    ''' <summary>
    ''' Same shape as GetAnalyseOpen, but it searches DashboardOpen entries only.
    ''' </summary>
    Private Function GetDashboardOpen(guid As String, name As String) As LogDataDashboardOpen
        Dim search As LogDataDashboardOpen = _data.Where(Function(logData As UserActionLog)
                                                             Return logData.Type = eEventType.DashboardOpen
                                                         End Function).Select(Function(logData As UserActionLog)
                                                                                  Return DirectCast(logData.Data, LogDataDashboardOpen)
                                                                              End Function).Where(Function(logDataDashOpen As LogDataDashboardOpen)
                                                                                                      Return logDataDashOpen.Guid = guid AndAlso logDataDashOpen.Name = name
                                                                                                  End Function).FirstOrDefault()
        If search Is Nothing Then
            search = New LogDataDashboardOpen With {.Guid = guid, .Name = name}
            Me.Log(New UserActionLog With {.Type = eEventType.DashboardOpen, .Data = search})
        End If
        Return search
    End Function

    ''' <summary>
    ''' No key is compared. The first UserInfo entry is returned whatever the arguments, so the list
    ''' holds at most one such entry between clears.
    ''' </summary>
    Private Function GetUserInfo(userName As String, firmName As String, customerID As String, version As String) As LogUserInfo
        Dim search As LogUserInfo = _data.Where(Function(logData As UserActionLog)
                                                    Return logData.Type = eEventType.UserInfo
                                                End Function).Select(Function(logData As UserActionLog)
                                                                         Return DirectCast(logData.Data, LogUserInfo)
                                                                     End Function).FirstOrDefault()
        ' The arguments are used only when no entry exists yet.
        If search Is Nothing Then
            search = New LogUserInfo With {.FirmName = firmName,
                                    .UserName = userName,
                                    .CustomerID = customerID,
                                    .Version = version}
            Me.Log(New UserActionLog With {.Type = eEventType.UserInfo, .Data = search})
        End If
        Return search
    End Function

    ''' <summary>
    ''' Like GetUserInfo, this keeps a single ComputerInfo entry and ignores the arguments once it
    ''' exists.
    ''' </summary>
    Private Function GetComputerInfo(memory As String, processor As String, resolution As String, operatingSystem As String) As LogComputerInfo
        Dim search As LogComputerInfo = _data.Where(Function(logData As UserActionLog)
                                                        Return logData.Type = eEventType.ComputerInfo
                                                    End Function).Select(Function(logData As UserActionLog)
                                                                             Return DirectCast(logData.Data, LogComputerInfo)
                                                                         End Function).FirstOrDefault()
        If search Is Nothing Then
            search = New LogComputerInfo With {.Memory = memory,
                                                .Processor = processor,
                                                .Resolution = resolution,
                                                .OperatingSystem = operatingSystem}
            Me.Log(New UserActionLog With {.Type = eEventType.ComputerInfo, .Data = search})
        End If
        Return search
    End Function

#End Region

#Region "Send events"

    ''' <summary>
    ''' Writes the failure's response data to the log file as an exception before notifying
    ''' subscribers, so failures are recorded even if nobody listens to SendFailed.
    ''' </summary>
    Private Sub SendServise_SendFailed(sender As Object, e As WebApiSendServiceEventArgs) Handles _sendService.SendFailed
        _logger.LogToFile(New Exception(e.ResponseData.ToString()))
        ' The sender passed on is the send service, not this logger.
        RaiseEvent SendFailed(sender, e)
    End Sub

    ''' <summary>
    ''' Passes the completion straight through with the service as sender and does nothing else.
    ''' </summary>
    Private Sub SendServise_SendCompleted(sender As Object, e As WebApiSendServiceEventArgs) Handles _sendService.SendCompleted
        RaiseEvent SendCompleted(sender, e)
    End Sub

#End Region

End Class
End Namespace
