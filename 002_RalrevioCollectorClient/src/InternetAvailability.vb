' Reports whether Windows' WinINet connection check says the machine is online, passing zero for
' both the flags argument and the reserved argument.
Imports System.Runtime.InteropServices

Public Class InternetAvailability

    Public Shared Function IsInternetAvailable() As Boolean
        Return InternetGetConnectedState(0, 0)
    End Function

    <DllImport("wininet.dll")>
    Private Shared Function InternetGetConnectedState(ByRef description As Integer, ByVal reservedValue As Integer) As Boolean
    End Function
End Class
