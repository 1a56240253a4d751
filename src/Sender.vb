' Sends a scanned set of files to a paired receiver over TLS, and finds receivers on the local
' IPv4 network by UDP broadcast. Send checks the pairing code, pins the server certificate to the
' code's first half and proves the second half as a token. It then sends the manifest and streams
' each file from the offset the receiver asks for, waiting for per-file and final confirmations.
' Discover probes every subnet and collects replies for a fixed window.
Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication

Public Module Sender
    Public Async Function Send(host As String, code As String, m As Manifest, pause As Threading.ManualResetEventSlim, progress As Action(Of Long, Long, String), ct As Threading.CancellationToken, Optional port As Integer = Protocol.TcpPort) As Task
        ' The pairing code is "fingerprint:token": 64 hex digits, then 32 hex digits.
        Dim parts = code.Trim().Split(":"c)
        If parts.Length <> 2 OrElse
           Not System.Text.RegularExpressions.Regex.IsMatch(parts(0), "^[A-Fa-f0-9]{64}$") OrElse
           Not System.Text.RegularExpressions.Regex.IsMatch(parts(1), "^[A-Fa-f0-9]{32}$") Then _
           Throw New IOException("Paste the complete pairing code shown on the destination PC.")

        ' Connect, handshake and socket reads take no token on .NET Framework, so ct closes the
        ' connection to end them.
        Using client As New TcpClient(), closing = ct.Register(Sub() client.Close())
            Await client.ConnectAsync(host.Trim(), port)
            ' Chain and name errors are ignored; only a certificate whose fingerprint equals the
            ' code's first part, in any letter case, is accepted.
            Using ssl As New SslStream(client.GetStream(),
                                          False, Function(_s, certificate, _c, _e) certificate IsNot Nothing AndAlso Protocol.Fingerprint(certificate).Equals(parts(0), StringComparison.OrdinalIgnoreCase))
                Await ssl.AuthenticateAsClientAsync("PCTransfer", Nothing, SslProtocols.Tls12 Or SslProtocols.Tls13, False)
                Await Protocol.WriteMessage(ssl, New WireMessage With {.Kind = "hello", .Token = parts(1).ToUpperInvariant()}, ct)
                If (Await Protocol.ReadMessage(ssl, ct)).Kind <> "paired" Then Throw New IOException("Pairing failed.")
                Await Protocol.WriteMessage(ssl, New WireMessage With {.Kind = "manifest", .Manifest = m}, ct)
                ' total feeds progress reporting; sent counts bytes of files the receiver has
                ' already confirmed.
                Dim total = m.Files.Sum(Function(f) f.Size), sent As Long = 0
                For Each f In m.Files
                    Dim o = Await Protocol.ReadMessage(ssl, ct)
                    ' The offset lets the receiver resume a partial file and must lie within
                    ' 0..Size; an offset equal to Size sends no bytes, and a rejection's Text
                    ' becomes the error message.
                    If o.Kind <> "offset" OrElse o.Offset < 0 OrElse o.Offset > f.Size Then Throw New IOException(If(o.Text, "Transfer rejected."))
                    Using fs As New FileStream(f.SourcePath, FileMode.Open, FileAccess.Read, FileShare.Read, 131072, True)
                        ' Size and write time must still match the scan, so resumed bytes line up
                        ' with what the receiver already holds.
                        If fs.Length <> f.Size OrElse IO.File.GetLastWriteTimeUtc(f.SourcePath) <> f.ModifiedUtc Then Throw New IOException("Source changed. Scan again: " & f.SourcePath)
                        fs.Position = o.Offset
                        Dim b(131071) As Byte
                        Do While fs.Position < f.Size
                            ' Blocks while the pause event is reset; cancellation ends the wait
                            ' with an exception.
                            pause.Wait(ct)
                            ' Reads never go past Size: a 300000-byte file from offset 0 goes out
                            ' as 131072, 131072, then 37856 bytes.
                            Dim r = Await fs.ReadAsync(b, 0, CInt(Math.Min(b.Length, f.Size - fs.Position)), ct)
                            If r = 0 Then Throw New IOException("Source file changed.")
                            Await ssl.WriteAsync(b, 0, r, ct)
                            ' The position includes skipped resume bytes, so progress jumps to the
                            ' offset on a resumed file.
                            progress(sent + fs.Position, total, f.RelativePath)
                        Loop
                    End Using
                    If (Await Protocol.ReadMessage(ssl, ct)).Kind <> "file-ok" Then Throw New IOException("Receiver did not verify file.")
                    ' Advances by the full size even when the file was resumed, matching the
                    ' position reported above.
                    sent += f.Size
                    progress(sent, total, f.RelativePath)
                Next
                If (Await Protocol.ReadMessage(ssl, ct)).Kind <> "complete" Then Throw New IOException("Missing completion confirmation.")
            End Using
        End Using
    End Function
    Public Async Function Discover(ct As Threading.CancellationToken) As Task(Of List(Of String))
        Dim r As New HashSet(Of String)
        Using u As New UdpClient(AddressFamily.InterNetwork)
            u.EnableBroadcast = True
            Dim q = Text.Encoding.UTF8.GetBytes("PCTRANSFER_DISCOVER_V1")
            ' PCTRANSFER_DISCOVERY_ADDRESS, when set, is the only target (127.0.0.1 for a try on one
            ' machine), in place of the broadcasts.
            Dim setting = Environment.GetEnvironmentVariable("PCTRANSFER_DISCOVERY_ADDRESS")
            ' A set, so an adapter whose subnet broadcast repeats a target is probed once.
            Dim targets As New HashSet(Of String) From {If(setting, "255.255.255.255")}
            For Each adapter In NetworkInterface.GetAllNetworkInterfaces()
                If adapter.OperationalStatus = OperationalStatus.Up AndAlso setting Is Nothing Then
                    For Each unicast In adapter.GetIPProperties().UnicastAddresses
                        If unicast.Address.AddressFamily = AddressFamily.InterNetwork Then
                            Dim ip = unicast.Address.GetAddressBytes(), mask = unicast.IPv4Mask.GetAddressBytes(), b(3) As Byte
                            For i = 0 To 3 : b(i) = CByte(ip(i) Or (255 Xor mask(i))) : Next
                            targets.Add(New Net.IPAddress(b).ToString())
                        End If
                    Next
                End If
            Next
            For Each t In targets
                ' A send failure on one target is skipped so the others still get the probe.
                Try : Await u.SendAsync(q, q.Length, New System.Net.IPEndPoint(System.Net.IPAddress.Parse(t), Protocol.DiscoveryPort)) : Catch ex As SocketException : End Try
            Next
            Using w = Threading.CancellationTokenSource.CreateLinkedTokenSource(ct)
                ' Replies are collected for 2.5 seconds unless the caller cancels first.
                w.CancelAfter(2500)
                Try
                    While True
                        Dim a = Await u.ReceiveAsync().WaitAsync(w.Token)
                        Dim p = Text.Encoding.UTF8.GetString(a.Buffer).Split("|"c)
                        ' A reply must read "PCTRANSFER_V1|name|port" with the default TCP port;
                        ' anything else is ignored.
                        If p.Length <> 3 OrElse p(0) <> "PCTRANSFER_V1" OrElse p(2) <> Protocol.TcpPort.ToString() Then Continue While
                        ' The name is capped at 64 characters, and the set drops repeat replies.
                        r.Add(a.RemoteEndPoint.Address.ToString() & " — " & p(1).Substring(0, Math.Min(p(1).Length, 64)))
                    End While
                Catch ex As OperationCanceledException When Not ct.IsCancellationRequested
                End Try
            End Using
        End Using
        ' The order follows the set, not arrival.
        Return r.ToList()
    End Function
End Module
