' Picks the collector web API endpoint and the request timeout from the Debug and Local
' application settings.
Namespace [Shared]

    Public Class CustomConfig
        Const WEB_API_PRODUCTION = "https://collector.example/"
        Const WEB_API_DEBUG = "http://test.collector.example/"
        Const WEB_API_LOCAL = "http://localhost:13111/"

        Const WEB_API_RELATIVE_API_URL = "api/v1/collector"

        Public Shared Function IsDebug() As Boolean
            Return My.Settings.Debug
        End Function

        Public Shared Function IsLocal() As Boolean
            Return My.Settings.Local
        End Function

        ''' <summary>
        ''' Local is consulted only when Debug is on; with Debug off the production base is always
        ''' used. Each base ends with a slash, so the relative path is joined without adding one.
        ''' </summary>
        Public Shared Function WebApiUrl() As String
            Dim baseUrl As String = String.Empty

            If IsDebug Then
                If IsLocal() Then
                    baseUrl = WEB_API_LOCAL
                Else
                    baseUrl = WEB_API_DEBUG
                End If
            Else
                baseUrl = WEB_API_PRODUCTION
            End If

            Return String.Format("{0}{1}", baseUrl, WEB_API_RELATIVE_API_URL)
        End Function

        Public Shared Function WebApiTimeout() As TimeSpan
            Dim result As TimeSpan

            If IsDebug() Then
                ' With the Debug setting on, a request may take up to one hour; otherwise the
                ' limit is 30 seconds.
                result = New TimeSpan(1, 0, 0)
            Else
                result = New TimeSpan(0, 0, 30)
            End If

            Return result
        End Function

    End Class

End Namespace
