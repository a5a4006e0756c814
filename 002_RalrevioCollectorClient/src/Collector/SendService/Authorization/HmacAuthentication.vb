Imports System.Security.Cryptography
Imports System.Text

Namespace Collector.SendService.Authorization

    ''' <summary>
    ''' Builds the Authorization header of a collector request: an HMAC-SHA256 keyed by the pass
    ''' phrase over the application id, method, URL, timestamp, nonce and the body's SHA-256 hash.
    ''' Header: "hmac appId:signature:nonce:timestamp" (signature Base64, timestamp in Unix seconds).
    ''' </summary>
    Public Class HmacAuthentication

        Public Const SCHEME As String = "hmac"

        Public Function GetAuthorizationHeader(appId As String, passPhrase As String, method As String, url As String, json As String) As String
            Dim timestamp As String = DateTimeOffset.UtcNow.ToUnixTimeSeconds().ToString()
            Dim nonce As String = Guid.NewGuid().ToString("N")
            Dim signature As String = GetSignature(appId, passPhrase, method, url, timestamp, nonce, json)
            Return String.Format("{0} {1}:{2}:{3}:{4}", SCHEME, appId, signature, nonce, timestamp)
        End Function

        Public Shared Function GetSignature(appId As String, passPhrase As String, method As String, url As String, timestamp As String, nonce As String, json As String) As String
            Dim bodyHash As String
            Using sha As SHA256 = SHA256.Create()
                bodyHash = Convert.ToBase64String(sha.ComputeHash(Encoding.UTF8.GetBytes(If(json, String.Empty))))
            End Using
            Dim data As String = appId & method.ToUpperInvariant() & url & timestamp & nonce & bodyHash
            Using hmac As New HMACSHA256(Encoding.UTF8.GetBytes(If(passPhrase, String.Empty)))
                Return Convert.ToBase64String(hmac.ComputeHash(Encoding.UTF8.GetBytes(data)))
            End Using
        End Function

    End Class

End Namespace
