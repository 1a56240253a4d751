' Receives a batch of files from a paired sender over TLS and saves them under the destination
' folder, resuming interrupted files from partial copies. Start opens the TCP listener and, if
' asked, a UDP discovery responder, and both loops run on background tasks until Dispose cancels
' the shared token. For each connection, AcceptLoop checks the pairing secret, validates the
' offered manifest, asks the caller's approval and hands the stream to ReceiveBatch. ReceiveBatch
' writes each file to a staging file, verifies its SHA-256, then moves it into place. The log and
' progress callbacks run on these background tasks.
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Authentication
Imports System.Text
Imports System.Threading

Public Class Receiver
    Implements IDisposable
    ''' <summary>
    ''' A new certificate is made per instance, and its fingerprint goes into PairingCode, so a
    ''' pairing code fits only this Receiver.
    ''' </summary>
    Private ReadOnly cert As X509Certificate2 = Protocol.NewCertificate()
    ''' <summary>
    ''' 16 random bytes give a 32-character hex secret, which the sender's hello message must match
    ''' exactly.
    ''' </summary>
    Private ReadOnly secret As String = ToHex(RandomBytes(16))
    ''' <summary>
    ''' Both loops poll this source, and each connection's token is linked to it, so one Cancel ends
    ''' everything.
    ''' </summary>
    Private ReadOnly stopSource As New CancellationTokenSource()
    Private listener As TcpListener
    Private discovery As UdpClient
    Private serving As Task
    Private ReadOnly destination As String
    Private ReadOnly approve As Func(Of Manifest, Task(Of Boolean))
    Private ReadOnly log As Action(Of String)
    Private ReadOnly progress As Action(Of Long, Long, String)
    Private ReadOnly port As Integer
    Public ReadOnly Property PairingCode() As String
        Get
            ' The sender needs both parts, the certificate fingerprint and the secret, separated
            ' by a colon.
            Return Protocol.Fingerprint(cert) & ":" & secret
        End Get
    End Property
    Public Sub New(folder As String, approval As Func(Of Manifest, Task(Of Boolean)), logger As Action(Of String), progressCallback As Action(Of Long, Long, String), Optional listenPort As Integer = Protocol.TcpPort)
        ' The path is made absolute once, so every later SafeDestination check is made against a
        ' fixed root.
        destination = Path.GetFullPath(folder)
        approve = approval
        log = logger
        progress = progressCallback
        port = listenPort
    End Sub
    Public Sub Start(Optional advertise As Boolean = True) ' start certificate-pinned service and optional LAN discovery
        ' The same path check used for incoming files runs here before any socket opens, so a bad
        ' destination fails in Start.
        FilePolicy.SafeDestination(destination, "validation.tmp")
        listener = New TcpListener(IPAddress.Any, port)
        ' The backlog is 4 pending connections, and AcceptLoop serves them one at a time.
        listener.Start(4)
        If advertise Then
            discovery = New UdpClient(Protocol.DiscoveryPort)
            ' This task is not kept; it ends when Dispose disposes the UdpClient.
            Task.Run(AddressOf DiscoverLoop)
        End If
        serving = Task.Run(AddressOf AcceptLoop)
    End Sub
    Public Sub ValidateManifest(m As Manifest) ' enforce per-file and batch limits before any disk write
        ' Both lists must exist, at least one entry must be present, and each list holds at most
        ' 100000 entries.
        If m.Files Is Nothing OrElse m.Directories Is Nothing OrElse (m.Files.Count = 0 AndAlso m.Directories.Count = 0) OrElse m.Files.Count > 100000 OrElse m.Directories.Count > 100000 Then Throw New IOException("Invalid file/folder count.")
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) : Dim total = 0L
        For Each file In m.Files
            If file Is Nothing OrElse file.Size < 0 OrElse file.Sha256 Is Nothing OrElse Not Text.RegularExpressions.Regex.IsMatch(file.Sha256, "^[A-F0-9]{64}$") Then Throw New IOException("Invalid file entry.")
            FilePolicy.SafeDestination(destination, file.RelativePath)
            ' Separators are normalized and case is ignored, so "a/B.txt" and "A\b.txt" count as
            ' the same path.
            If Not seen.Add(file.RelativePath.Replace("/"c, "\"c)) Then Throw New IOException("Duplicate destination path.")
            ' The check comes before the addition, so sizes that would sum past Long.MaxValue are
            ' rejected instead of wrapping.
            If file.Size > Long.MaxValue - total Then Throw New IOException("Invalid total size.")
            total += file.Size
        Next
        ' This walks every ancestor of each file path, so a file "a" together with a file
        ' "a\b.txt" is rejected because "a" would have to be a folder.
        For Each child In seen.OrderBy(Function(s) s, StringComparer.OrdinalIgnoreCase).ToArray()
            Dim parent = child
            While parent.Contains("\"c)
                parent = parent.Substring(0, parent.LastIndexOf("\"c))
                If seen.Contains(parent) Then Throw New IOException("File/folder collision.")
            End While
        Next
        ' A folder collides if it or any of its ancestors is a file path, for example folder
        ' "docs\x" with file "docs".
        For Each folderPath In m.Directories
            FilePolicy.SafeDestination(destination, folderPath)
            Dim p = folderPath.Replace("/"c, "\"c)
            While p <> ""
                If seen.Contains(p) Then Throw New IOException("File/folder collision.")
                Dim i = p.LastIndexOf("\"c)
                p = If(i < 0, "", p.Substring(0, i))
            End While
        Next
        ' The top-level name ".pctransfer-partials" is reserved because ReceiveBatch stages
        ' partial files there.
        If (m.Files.Select(Function(f) f.RelativePath).Concat(m.Directories)).Any(Function(p) p.Replace("/"c, "\"c).Split("\"c)(0).Equals(".pctransfer-partials", StringComparison.OrdinalIgnoreCase)) Then Throw New IOException("Reserved staging folder.")
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stopping the listener and disposing discovery ends pending accept and receive calls, and
        ' the loops swallow those exceptions because cancellation is already requested.
        stopSource.Cancel() : listener?.Stop() : discovery?.Dispose()
        ' AcceptLoop may still be using the certificate in a handshake, so it is disposed only
        ' after that task finishes.
        If serving IsNot Nothing Then serving.ContinueWith(Sub(t) cert.Dispose(), TaskScheduler.Default) Else cert.Dispose()
    End Sub
    Private Shared Function FixedTimeEquals(a As Byte(), b As Byte()) As Boolean
        If a.Length <> b.Length Then Return False
        Dim difference = 0
        ' The XOR differences are ORed together without exiting early, so the run time does not
        ' depend on where the first mismatch is.
        For i = 0 To a.Length - 1 : difference = difference Or (a(i) Xor b(i)) : Next
        Return difference = 0
    End Function
    Private Async Function DiscoverLoop() As Task
        Dim reply = Encoding.UTF8.GetBytes("PCTRANSFER_V1|" & Environment.MachineName & "|" & port)
        Try
            While Not stopSource.IsCancellationRequested
                Dim r = Await discovery.ReceiveAsync()
                ' Only the exact probe string gets a reply, and the reply carries the machine name
                ' and TCP port for the sender to connect.
                If Encoding.UTF8.GetString(r.Buffer) = "PCTRANSFER_DISCOVER_V1" Then Await discovery.SendAsync(reply, reply.Length, r.RemoteEndPoint)
            End While
        Catch ex As Exception When stopSource.IsCancellationRequested
        Catch ex As Exception
            log("Discovery stopped: " & ex.Message)
        End Try
    End Function
    Private Async Function AcceptLoop() As Task
        While Not stopSource.IsCancellationRequested
            Try
                Using client = Await listener.AcceptTcpClientAsync()
                    ' Socket reads take no token on .NET Framework, so the token closes the
                    ' connection to end them.
                    Using connectionTokens = CancellationTokenSource.CreateLinkedTokenSource(stopSource.Token), closing = connectionTokens.Token.Register(Sub() client.Close())
                        ' There are 20 seconds for the handshake and hello, then 30 minutes for
                        ' the manifest and approval, and no limit once data starts.
                        connectionTokens.CancelAfter(TimeSpan.FromSeconds(20))
                        Using tls As New SslStream(client.GetStream(), leaveInnerStreamOpen:=False)
                            ' No client certificate is requested, so the sender is authenticated
                            ' only by the secret in its hello.
                            Await tls.AuthenticateAsServerAsync(cert, False, SslProtocols.Tls12 Or SslProtocols.Tls13, False)

                            Dim hello = Await Protocol.ReadMessage(tls, connectionTokens.Token)
                            If hello.Kind <> "hello" OrElse hello.Token Is Nothing OrElse Not FixedTimeEquals(Encoding.UTF8.GetBytes(hello.Token), Encoding.UTF8.GetBytes(secret)) Then Throw New IOException("Pairing code rejected.")
                            connectionTokens.CancelAfter(TimeSpan.FromMinutes(30))
                            Await Protocol.WriteMessage(tls, New WireMessage With {.Kind = "paired"}, connectionTokens.Token)
                            Dim offer = Await Protocol.ReadMessage(tls, connectionTokens.Token)
                            If offer.Kind <> "manifest" OrElse offer.Manifest Is Nothing Then Throw New IOException("Expected file list.")
                            ValidateManifest(offer.Manifest)
                            ' WaitAsync lets the timeout or shutdown abandon an approval that is
                            ' still pending.
                            If Not Await approve(offer.Manifest).WaitAsync(connectionTokens.Token) Then
                                Await Protocol.WriteMessage(tls, New WireMessage With {.Kind = "rejected", .Text = "Destination declined the file list."}, connectionTokens.Token)
                                ' Continuing leaves the Using blocks, which closes this connection
                                ' before the next accept.
                                Continue While
                            End If
                            connectionTokens.CancelAfter(Timeout.InfiniteTimeSpan)
                            Await ReceiveBatch(tls, offer.Manifest, connectionTokens.Token)
                        End Using
                    End Using
                End Using
            Catch ex As Exception When stopSource.IsCancellationRequested
                Exit While
            Catch ex As Exception
                ' Partial files stay in the staging folder, so a later connection for the same
                ' batch resumes them.
                log("Connection ended: " & ex.Message & " Partial data is kept for retry.")
            End Try
        End While
    End Function
    Private Async Function ReceiveBatch(s As Stream, m As Manifest, ct As CancellationToken) As Task
        ' The folder name comes from BatchId, so the same BatchId reuses the same root and its
        ' staging files.
        Dim root = FilePolicy.SafeDestination(destination, "PCTransfer-" & m.BatchId())
        Directory.CreateDirectory(root)
        Dim partials = FilePolicy.SafeDestination(root, ".pctransfer-partials")
        If m.Files.Any(Function(f) f.RelativePath.Split({"\"c, "/"c})(0).Equals(".pctransfer-partials", StringComparison.OrdinalIgnoreCase)) Then Throw New IOException("Reserved folder.")
        Directory.CreateDirectory(partials)
        For Each folderPath In m.Directories
            Directory.CreateDirectory(FilePolicy.SafeDestination(root, folderPath))
        Next
        Dim totalBytes = m.Files.Sum(Function(f) f.Size), done = 0L
        For Each entry In m.Files
            Dim finalPath = FilePolicy.SafeDestination(root, entry.RelativePath)
            Directory.CreateDirectory(Path.GetDirectoryName(finalPath))
            ' Hashing the relative path gives each file a fixed, flat staging name that is the
            ' same on every retry.
            Dim partialName = Sha256Hex(Encoding.UTF8.GetBytes(entry.RelativePath)) & ".part", partialPath = FilePolicy.SafeDestination(partials, partialName)
            Dim offset As Long
            ' A file already in place must match both size and hash, and then an offset equal to
            ' its size tells the sender to skip it.
            If File.Exists(finalPath) Then
                Dim sizeDiffers = New FileInfo(finalPath).Length <> entry.Size
                If sizeDiffers OrElse Await FilePolicy.HashFile(finalPath, ct) <> entry.Sha256 Then Throw New IOException("Existing destination differs; choose a different receive folder.")
                Await Protocol.WriteMessage(s, New WireMessage With {.Kind = "offset", .Offset = entry.Size}, ct)
            Else
                Using output As New FileStream(partialPath, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None, 128 * 1024, useAsync:=True)
                    ' A partial copy longer than the entry is discarded. Otherwise its length is
                    ' the resume point: for example, 40 MB kept out of 100 MB means the offset is
                    ' 40 MB and 60 MB are read.
                    If output.Length > entry.Size Then output.SetLength(0)
                    offset = output.Length : output.Position = offset
                    Await Protocol.WriteMessage(s, New WireMessage With {.Kind = "offset", .Offset = offset}, ct)
                    Dim buffer(128 * 1024 - 1) As Byte, remaining = entry.Size - offset
                    While remaining > 0
                        ' Reads never go past this file's remaining bytes, so the next message
                        ' stays unread in the stream.
                        Dim count = Await s.ReadAsync(buffer, 0, CInt(Math.Min(buffer.Length, remaining)), ct)
                        ' If the sender closes mid-file, the connection ends and the partial file
                        ' is kept for resuming.
                        If count = 0 Then Throw New EndOfStreamException()
                        Await output.WriteAsync(buffer, 0, count, ct)
                        remaining -= count
                        ' The reported count is bytes from earlier files plus the bytes of this
                        ' file received so far.
                        progress(done + entry.Size - remaining, totalBytes, entry.RelativePath)
                    End While
                    Await output.FlushAsync(ct)
                End Using
                ' The hash covers the whole staging file, including resumed bytes, and a mismatch
                ' deletes it so the retry starts from zero.
                If Await FilePolicy.HashFile(partialPath, ct) <> entry.Sha256 Then
                    File.Delete(partialPath)
                    Throw New IOException("Integrity check failed. Retry to resend this file.")
                End If
                ' The destination path is checked again right before the move.
                FilePolicy.SafeDestination(root, entry.RelativePath)
                ' File.Move never overwrites, so the move throws if a file appeared at finalPath
                ' in the meantime.
                File.Move(partialPath, finalPath)
                ' The manifest's modification time is applied to the saved file.
                File.SetLastWriteTimeUtc(finalPath, entry.ModifiedUtc)
            End If
            done += entry.Size
            progress(done, totalBytes, entry.RelativePath)
            ' Each file is acknowledged on its own, and "complete" follows only after every file
            ' has succeeded.
            Await Protocol.WriteMessage(s, New WireMessage With {.Kind = "file-ok"}, ct)
        Next
        Await Protocol.WriteMessage(s, New WireMessage With {.Kind = "complete"}, ct)
        log("Transfer verified and saved: " & root)
    End Function
End Class
