' Checks email format: blank input fails at once, and any other input must match the whole
' pattern.
Imports System.Text.RegularExpressions

Namespace [Shared]

    Public Class Validations

        Const REGEX_EMAIL_PATTERN As String = "^[A-Za-z0-9\._-]+@[a-zA-Z0-9][A-Za-z0-9\._-]*[a-zA-Z0-9]\.[a-zA-Z][a-zA-Z\.]*[a-zA-Z]$"

        Public Shared Function IsValidEmail(ByVal email As String) As Boolean
            If String.IsNullOrWhiteSpace(email) Then
                Return False
            Else
                Return Regex.IsMatch(email, REGEX_EMAIL_PATTERN)
            End If
        End Function

    End Class

End Namespace
