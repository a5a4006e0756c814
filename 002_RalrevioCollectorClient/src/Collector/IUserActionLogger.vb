Imports Ralrevio.Collector.XchangeObjects
Imports Ralrevio.Collector.XchangeObjects.Types

Namespace Collector

    ''' <summary>
    ''' Contract for recording user actions and sending the collected records to the service.
    ''' </summary>
    Public Interface IUserActionLogger

        ''' <summary>
        ''' Adds a record that is already built, unlike the helpers below that build the record from
        ''' their arguments.
        ''' </summary>
        Sub Log(ByVal userActionLog As UserActionLog)

        Sub LogFormOpen(ByVal formID As String)

        Sub LogFormRecordsCount(ByVal formID As String, ByVal count As Integer)

        Sub LogAction(ByVal actionName As String)
        Sub LogAction(ByVal actionName As String, ByVal description As String)

        ''' <summary>
        ''' SendLogs sends the collected records with the given user info.
        ''' </summary>
        Sub SendLogs(ByVal userInfo As UserInfo)

        ''' <summary>
        ''' SendLogsAsync also sends them but returns nothing, so callers cannot learn the outcome
        ''' through this interface.
        ''' </summary>
        Sub SendLogsAsync(ByVal userInfo As UserInfo)

        Sub LogButtonClick(ByVal buttonName As String, ByVal [variant] As Integer)

        Sub LogSupportAction(ByVal supportAction As String, ByVal [variant] As Integer)

        Sub LogFirmOpen(ByVal firmName As String, ByVal firmID As Long)

        Sub LogEtlDuration(ByVal duration As TimeSpan)

        Sub LogAutomaticAnalyseEmail(ByVal [variant] As Integer, ByVal nrAnalyses As Integer, ByVal nrEmails As Integer)

        Sub LogAnalyseOpen(ByVal guid As String, ByVal name As String)

        Sub LogDashboardOpen(ByVal guid As String, ByVal name As String)

        ''' <summary>Clears collected logs except those of allowed type.</summary>
        ''' <param name="allowedTypes">List of log types to be left.</param>
        Sub ClearLogsExceptAllowedTypes(ByVal allowedTypes As IEnumerable(Of eEventType))

        ''' <summary>
        ''' Create log record with information about logged user.
        ''' </summary>
        ''' <param name="userName">User name.</param>
        ''' <param name="firmName">Log in name.</param>
        ''' <param name="customerID">CustomerID : GUID.</param>
        ''' <param name="version">Version.</param>
        Sub LogUserInfo(ByVal userName As String,
                        ByVal firmName As String,
                        ByVal customerID As String,
                        ByVal version As String)

        ''' <summary>
        ''' Create log record with information about current computer.
        ''' </summary>
        ''' <param name="memory">Total amount of physical memory in the computer.</param>
        ''' <param name="processor">Description of the central processor.</param>
        ''' <param name="resolution">Screen resolution.</param>
        ''' <param name="operatingSystem">Operating system description.</param>
        Sub LogComputerInfo(ByVal memory As String,
                            ByVal processor As String,
                            ByVal resolution As String,
                            ByVal operatingSystem As String)
    End Interface

End Namespace
