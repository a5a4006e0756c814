' Contract for writing an exception to a log file and handling unhandled-exception events.
Namespace Logging

    Public Interface ILogger


        Sub LogToFile(ByVal ex As Exception)
        Sub UnhandledExceptionHandler(ByVal sender As Object, ByVal e As System.UnhandledExceptionEventArgs)
    End Interface

End Namespace
