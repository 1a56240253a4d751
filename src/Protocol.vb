Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.Json

Public Module Protocol
    Public Const TcpPort As Integer = 45873
    Public Const DiscoveryPort As Integer = 45872

    Private Function ThrowInvalid() As WireMessage
        Throw New IOException("Invalid message.")
    End Function

    Public Function NewCertificate() As X509Certificate2
        Using rsa = RSA.Create(3072)
            Dim req = New CertificateRequest("CN=PCTransfer", rsa, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            Using c = req.CreateSelfSigned(DateTimeOffset.UtcNow.AddMinutes(-5), DateTimeOffset.UtcNow.AddDays(2))
                ' Reloading from PFX gives a key the Windows TLS stack can use.
                Return X509CertificateLoader.LoadPkcs12(c.Export(X509ContentType.Pfx), Nothing, X509KeyStorageFlags.UserKeySet)
            End Using
        End Using
    End Function

    Public Function Fingerprint(cert As X509Certificate) As String
        ' Uppercase hex, 64 characters.
        Return Convert.ToHexString(SHA256.HashData(cert.GetRawCertData()))
    End Function

    Public Async Function WriteMessage(s As Stream, value As WireMessage, ct As Threading.CancellationToken) As Task
        Dim bytes = JsonSerializer.SerializeToUtf8Bytes(value)
        If bytes.Length > 32 * 1024 * 1024 Then Throw New IOException("Manifest exceeds 32 MB. Select fewer files.")
        ' The 4-byte length prefix is big-endian, whatever the host byte order.
        Await s.WriteAsync(BitConverter.GetBytes(IPAddress.HostToNetworkOrder(bytes.Length)), ct)
        Await s.WriteAsync(bytes, ct)
        Await s.FlushAsync(ct)
    End Function

    Public Async Function ReadMessage(s As Stream, ct As Threading.CancellationToken) As Task(Of WireMessage)
        Dim header(3) As Byte
        Await s.ReadExactlyAsync(header, ct)
        Dim len = IPAddress.NetworkToHostOrder(BitConverter.ToInt32(header))
        ' Two bytes is the shortest JSON object. A negative length from a set high bit is
        ' rejected, and the cap matches WriteMessage.
        If len < 2 OrElse len > 32 * 1024 * 1024 Then Throw New IOException("Invalid message size.")
        Dim bytes(len - 1) As Byte
        Await s.ReadExactlyAsync(bytes, ct)
        ' If evaluates ThrowInvalid only when Deserialize returns Nothing, as for a JSON null
        ' body; it is typed WireMessage so it fits If.
        Return If(JsonSerializer.Deserialize(Of WireMessage)(bytes), ThrowInvalid())
    End Function
End Module
