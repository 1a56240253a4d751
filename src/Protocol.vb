' Frames WireMessage values on a stream as a 4-byte big-endian length followed by the UTF-8 JSON,
' and the write and read paths both cap the payload at 32 MB. It also builds short-lived
' self-signed RSA certificates held only in memory, and reduces any certificate to an uppercase
' SHA-256 hex fingerprint. RandomBytes supplies both the certificate serial and the throwaway PFX
' password.
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.Json
Imports Org.BouncyCastle.Asn1.X509
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Crypto.Operators
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.Security

Public Module Protocol
    Public Const TcpPort As Integer = 45873
    Public Const DiscoveryPort As Integer = 45872

    ''' <summary>
    ''' Always throws, and is typed as WireMessage so it can sit in an If(...) and turn a null
    ''' deserialisation result into an exception.
    ''' </summary>
    Private Function ThrowInvalid() As WireMessage
        Throw New IOException("Invalid message.")
    End Function

    Public Function NewCertificate() As X509Certificate2
        ' Self-signed RSA 3072 with SHA-256, made with BouncyCastle because Mono has no
        ' CertificateRequest.
        Dim random As New SecureRandom()
        Dim keys As New RsaKeyPairGenerator()
        keys.Init(New KeyGenerationParameters(random, 3072))
        Dim rsa = keys.GenerateKeyPair()
        Dim generator As New Org.BouncyCastle.X509.X509V3CertificateGenerator()
        ' Sign 1 makes BigInteger read the 8 random bytes as a positive number, so the serial is
        ' never negative.
        generator.SetSerialNumber(New Org.BouncyCastle.Math.BigInteger(1, RandomBytes(8)))
        generator.SetIssuerDN(New X509Name("CN=PCTransfer"))
        generator.SetSubjectDN(New X509Name("CN=PCTransfer"))
        ' Starting five minutes back keeps the certificate valid on a peer whose clock runs up to
        ' five minutes behind; the lifetime is about two days.
        generator.SetNotBefore(DateTime.UtcNow.AddMinutes(-5))
        generator.SetNotAfter(DateTime.UtcNow.AddDays(2))
        generator.SetPublicKey(rsa.Public)
        Dim c = generator.Generate(New Asn1SignatureFactory("SHA256WithRSA", rsa.Private, random))
        Dim store = New Pkcs12StoreBuilder().Build()
        store.SetKeyEntry("PCTransfer", New AsymmetricKeyEntry(rsa.Private), {New X509CertificateEntry(c)})
        ' The PFX lives only in memory. Mono imports it only with a non-empty password.
        Dim password = ToHex(RandomBytes(16))
        Using pfx As New MemoryStream()
            store.Save(pfx, password.ToCharArray(), random)
            Return New X509Certificate2(pfx.ToArray(), password, X509KeyStorageFlags.UserKeySet)
        End Using
    End Function

    ''' <summary>Uppercase hex, two characters a byte.</summary>
    Public Function ToHex(bytes As Byte()) As String
        ' BitConverter gives "0A-FF" for {&H0A, &HFF}, and removing the dashes leaves "0AFF".
        Return BitConverter.ToString(bytes).Replace("-", "")
    End Function

    Public Function Sha256Hex(bytes As Byte()) As String
        Using sha = SHA256.Create()
            Return ToHex(sha.ComputeHash(bytes))
        End Using
    End Function

    Public Function RandomBytes(count As Integer) As Byte()
        ' The array bound is count - 1, so it holds count elements; a count of 0 gives an empty
        ' array.
        Dim bytes(count - 1) As Byte
        Using generator = RandomNumberGenerator.Create()
            generator.GetBytes(bytes)
        End Using
        Return bytes
    End Function

    ''' <summary>
    ''' Waits for work that takes no token on .NET Framework, and gives up with
    ''' OperationCanceledException once ct is cancelled.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Async Function WaitAsync(Of T)(work As Task(Of T), ct As Threading.CancellationToken) As Task(Of T)
        ' An infinite delay ends only when ct is cancelled, so WhenAny returns either when work
        ' finishes or on cancellation; the work itself keeps running.
        Await Task.WhenAny(work, Task.Delay(Threading.Timeout.Infinite, ct))
        ct.ThrowIfCancellationRequested()
        ' Reached only if work finished first, so this returns its result or rethrows its
        ' exception.
        Return Await work
    End Function

    Private Async Function ReadExactlyAsync(s As Stream, buffer As Byte(), ct As Threading.CancellationToken) As Task
        Dim done = 0
        While done < buffer.Length
            Dim count = Await s.ReadAsync(buffer, done, buffer.Length - done, ct)
            ' A read of 0 means the stream ended early, so a truncated frame throws rather than
            ' looping forever.
            If count = 0 Then Throw New EndOfStreamException()
            done += count
        End While
    End Function

    Public Function Fingerprint(cert As X509Certificate) As String
        Return Sha256Hex(cert.GetRawCertData())
    End Function

    Public Async Function WriteMessage(s As Stream, value As WireMessage, ct As Threading.CancellationToken) As Task
        Dim bytes = JsonSerializer.SerializeToUtf8Bytes(value)
        If bytes.Length > 32 * 1024 * 1024 Then Throw New IOException("Manifest exceeds 32 MB. Select fewer files.")
        ' Length 300 goes on the wire as 00 00 01 2C.
        Await s.WriteAsync(BitConverter.GetBytes(IPAddress.HostToNetworkOrder(bytes.Length)), 0, 4, ct)
        Await s.WriteAsync(bytes, 0, bytes.Length, ct)
        Await s.FlushAsync(ct)
    End Function

    Public Async Function ReadMessage(s As Stream, ct As Threading.CancellationToken) As Task(Of WireMessage)
        Dim header(3) As Byte
        Await ReadExactlyAsync(s, header, ct)
        Dim len = IPAddress.NetworkToHostOrder(BitConverter.ToInt32(header, 0))
        ' Two bytes is the shortest JSON object, "{}"; a negative length from a corrupt header
        ' also fails here, before allocating.
        If len < 2 OrElse len > 32 * 1024 * 1024 Then Throw New IOException("Invalid message size.")
        Dim bytes(len - 1) As Byte
        Await ReadExactlyAsync(s, bytes, ct)
        ' Deserialize returns Nothing for a JSON null body, which then throws.
        Return If(JsonSerializer.Deserialize(Of WireMessage)(bytes), ThrowInvalid())
    End Function
End Module
