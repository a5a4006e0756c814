' Writes exceptions as ELMAH XML error files into a Collector log folder under the public
' directory, through one lazily created shared instance. UnhandledExceptionHandler forwards to
' LogToFile, and both swallow every failure so that logging never throws back to callers.
Imports Elmah

Namespace Logging

    Friend Class Logger
        Implements ILogger

        Private SUB_DIRECTORY_FOR_COLLECTOR As String = "\RALREVIO\Collector\Logs"

        Private Shared _default As Logger

        Private Sub New()
            'do not allow outsider to call ctor
        End Sub

        ''' <summary>
        ''' The instance is created on the first read; the private constructor and setter leave this
        ''' as the only way to obtain one from outside the class.
        ''' </summary>
        Public Shared Property [Default] As Logger
            Get
                If _default Is Nothing Then
                    _default = New Logger()
                End If
                Return _default
            End Get
            Private Set(value As Logger)
                _default = value
            End Set
        End Property

        Public Sub LogToFile(ex As Exception) Implements ILogger.LogToFile
            Try
                ' The sub-path begins with a backslash, so it is appended straight to the
                ' directory path with no separator added.
                Dim logsDir = Me.GetSystemPublicDirectory & SUB_DIRECTORY_FOR_COLLECTOR
                Dim xmlErrorLog = New XmlFileErrorLog(logsDir)
                xmlErrorLog.Log(New [Error](ex))
            Catch exc As Exception
                'do nothing
            End Try
        End Sub

        Public Sub UnhandledExceptionHandler(ByVal sender As Object, ByVal e As System.UnhandledExceptionEventArgs) Implements ILogger.UnhandledExceptionHandler
            Try
                ' ExceptionObject need not be an Exception; in that case DirectCast throws and the
                ' surrounding catch absorbs it.
                Me.LogToFile(DirectCast(e.ExceptionObject, Exception))
            Catch ex As Exception
                'do not throw from here - that would cause crash
            End Try
        End Sub

        Private Function GetSystemPublicDirectory() As String
            Dim commonDocuments As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments)
            ' GetFolderPath returns an empty string when the folder is unavailable; the
            ' application data folder is then returned as is, not its parent.
            If commonDocuments = "" Then Return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            Dim directoryInfo = New IO.DirectoryInfo(commonDocuments)
            Return directoryInfo.Parent.FullName
        End Function

    End Class

End Namespace
