' Carries the collector's response data to SendFailed and SendCompleted handlers.
Imports Ralrevio.Collector.XchangeObjects

Namespace Collector.SendService
Public Class WebApiSendServiceEventArgs
    Inherits EventArgs

    Public Property ResponseData As CollectorResponseData
End Class
End Namespace
