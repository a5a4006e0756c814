Namespace Logging

    ''' <summary>
    ''' Implements ILogger with no effect, so code using this logger writes no log files and never
    ''' throws from logging.
    ''' </summary>
    Public Class DebugLogger
        Implements ILogger

        Public Sub LogToFile(ex As Exception) Implements ILogger.LogToFile
            ' Do nothing. Debug logger doesn't save log.
        End Sub

        Public Sub UnhandledExceptionHandler(sender As Object, e As UnhandledExceptionEventArgs) Implements ILogger.UnhandledExceptionHandler
            ' Do nothing. Debug logger doesn't save log.
        End Sub
    End Class

End Namespace
