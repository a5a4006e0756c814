' Contract for delivering a batch of UserActionLog records together with a UserInfo, either
' blocking or asynchronously, with SendFailed and SendCompleted events reporting the outcome.
Imports Ralrevio.Collector.XchangeObjects

Namespace Collector.SendService

    Public Interface ISendService

        Sub Send(ByVal userLogs As IEnumerable(Of UserActionLog), ByVal productInfo As UserInfo)

        Sub SendAsync(ByVal userLogs As IEnumerable(Of UserActionLog), ByVal productInfo As UserInfo)

        Event SendFailed As EventHandler(Of WebApiSendServiceEventArgs)

        Event SendCompleted As EventHandler(Of WebApiSendServiceEventArgs)

    End Interface

End Namespace
