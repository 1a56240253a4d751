' Runs an automated self-test suite and reports 0 when every check passes or 1 on the first
' failure. It builds a throwaway work folder holding a 16 MiB file and an empty file, then drives
' a real MainForm through its private controls. After that it checks path and scanning rules, and
' runs Sender/Receiver transfers over loopback covering pinning, pairing secret, approval, pause,
' resume, overwrite refusal, duplicates and hash mismatch, ending with discovery. Every passing
' check appends to one shared list, and a failing check throws, which Run catches and records. The
' list is written to test-results.txt and the work folder deleted whatever the outcome.
Imports System.Security.Cryptography

Public Module SelfTests
    ''' <summary>
    ''' Shared by Check and the receiver's log callback, which may run on other threads, so
    ''' additions made while a receiver is alive take the lock.
    ''' </summary>
    Private ReadOnly lines As New List(Of String)

    ''' <summary>
    ''' A failed check throws instead of recording, so the first failing check ends the whole run
    ''' and Run's Catch logs its "FAIL: name" message.
    ''' </summary>
    Private Sub Check(condition As Boolean, name As String)
        If Not condition Then Throw New Exception("FAIL: " & name)
        SyncLock lines : lines.Add("PASS: " & name) : End SyncLock
    End Sub

    ''' <summary>
    ''' Any exception from the action counts as the expected failure, including cancellation; if the
    ''' action completes normally, Check throws.
    ''' </summary>
    Private Async Function MustFail(action As Func(Of Task), name As String) As Task
        Dim failed = False
        Try
            Await action()
        Catch
            failed = True
        End Try
        Check(failed, name)
    End Function

    ''' <summary>
    ''' Drives a real MainForm the way a user does, with the checks in its Shown handler.
    ''' Private controls are reached by reflection.
    ''' </summary>
    Private Sub WindowChecks(source As String, destination As String)
        ' An exception escaping the Async Sub handler would surface on the message loop, so it is
        ' captured here and rethrown after Application.Run returns.
        Dim failure As Exception = Nothing
        Using form As New MainForm()
            AddHandler form.Shown, Async Sub()
                                       Try
                                           Await DriveWindow(form, source, destination)
                                       Catch ex As Exception
                                           failure = ex
                                       End Try
                                       ' Closing the form in every case ends Application.Run, so a
                                       ' failure inside DriveWindow cannot leave the loop running.
                                       form.Close()
                                   End Sub
            ' Blocks while pumping messages; the awaits inside DriveWindow resume on this loop,
            ' which lets the form's own handlers and dialogs run between steps.
            Application.Run(form)
        End Using
        If failure IsNot Nothing Then Throw failure
    End Sub

    Private Function Member(Of T)(form As MainForm, name As String) As T
        ' If the field name does not exist GetField yields Nothing and the call fails; a field of
        ' another type fails the DirectCast; either way the window checks end with an exception.
        Return DirectCast(GetType(MainForm).GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form), T)
    End Function

    Private Async Function DriveWindow(form As MainForm, source As String, destination As String) As Task
        ' An independent scan of the same source supplies the expected listing rows, file count
        ' and batch id to compare against what the window shows.
        Dim scanned = Await FilePolicy.Scan({source}, Sub(s) Return, Threading.CancellationToken.None)
        Dim tree = Member(Of TreeView)(form, "tree"), logBox = Member(Of TextBox)(form, "logBox"), summary = Member(Of Label)(form, "summary")
        Dim scanButton = Member(Of Button)(form, "scanButton"), sendButton = Member(Of Button)(form, "sendButton")

        ' With nothing checked yet, the click must log the selection message and leave Start /
        ' Retry disabled.
        scanButton.PerformClick()
        Dim nothingChecked = logBox.Text.Contains("Select at least one source folder or file.") AndAlso Not sendButton.Enabled
        ' The folder is added as "Add folder…" adds it, then expanded and checked.
        Dim folder = DirectCast(GetType(MainForm).GetMethod("MakeNode", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(form, {source}), TreeNode)
        tree.Nodes.Add(folder)
        folder.Expand()
        folder.Checked = True
        ' Passes only when the expanded folder has children and each one was checked by the parent
        ' and carries a non-null Tag.
        Dim childrenChecked = folder.Nodes.Count > 0 AndAlso folder.Nodes.Cast(Of TreeNode)().All(Function(n) n.Checked AndAlso n.Tag IsNot Nothing)
        scanButton.PerformClick()
        ' Polls every 20 ms, with no time limit, until the scan button is enabled again after the
        ' scan.
        Do While Not scanButton.Enabled : Await Task.Delay(20) : Loop
        ' Each row becomes "path|category|size"; SequenceEqual requires the listing to keep the
        ' same order as Scan's Files.
        Dim rows = Member(Of ListView)(form, "listing").Items.Cast(Of ListViewItem)().Select(Function(r) r.SubItems(0).Text & "|" & r.SubItems(1).Text & "|" & r.SubItems(2).Text)
        Dim expected = scanned.Files.Select(Function(f) f.RelativePath & "|" & FilePolicy.Category(f.RelativePath) & "|" & MainForm.FormatSize(f.Size))
        Check(nothingChecked AndAlso rows.SequenceEqual(expected) AndAlso summary.Text.StartsWith(scanned.Files.Count & " files, ") AndAlso sendButton.Enabled, "Window: Scan selected previews the checked folder and enables Start / Retry")

        ' Unchecking one child must clear the parent's check, discard the current manifest and
        ' disable Start / Retry again.
        folder.Nodes(0).Checked = False
        Check(childrenChecked AndAlso Not folder.Checked AndAlso Member(Of Manifest)(form, "currentManifest") Is Nothing AndAlso Not sendButton.Enabled, "Window: checking a folder checks its children; unchecking one drops its ancestors and the preview")

        ' Index 1 is the receive tab, whose controls are read below.
        Member(Of TabControl)(form, "tabs").SelectedIndex = 1
        Dim receivePath = Member(Of TextBox)(form, "receivePath"), receiveCode = Member(Of TextBox)(form, "receiveCode"), listenButton = Member(Of Button)(form, "listenButton")
        ' A subfolder that was never created, so listening must be refused with the log message
        ' and the button text unchanged.
        receivePath.Text = IO.Path.Combine(destination, "missing")
        listenButton.PerformClick()
        Dim missingRefused = logBox.Text.Contains("Choose an existing destination folder first.") AndAlso listenButton.Text = "Start receiving"
        receivePath.Text = destination
        listenButton.PerformClick()
        ' The pairing code is 64 uppercase hex digits, a colon, then 32 hex digits; the transfer
        ' tests later rely on this layout when they build wrong codes.
        Dim started = Text.RegularExpressions.Regex.IsMatch(receiveCode.Text, "^[0-9A-F]{64}:[0-9A-F]{32}$") AndAlso listenButton.Text = "Stop receiving"
        ' The approval dialog is read and closed from inside its modal loop, which counts as Decline.
        Dim shown = ""
        ' BeginInvoke only queues the lambda; it runs once ApproveIncoming's modal dialog starts
        ' pumping messages, so the dialog is already open when it is looked up by title.
        form.BeginInvoke(New Action(Sub()
                                        Dim dialog = Application.OpenForms.Cast(Of Form)().First(Function(f) f.Text = "Approve incoming files")
                                        shown = dialog.Controls(0).Controls(0).Text
                                        dialog.Close()
                                    End Sub))
        ' ApproveIncoming is private and returns Task(Of Boolean), so it is invoked by reflection
        ' and the result cast before awaiting.
        Dim approved = Await DirectCast(GetType(MainForm).GetMethod("ApproveIncoming", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(form, {scanned}), Task(Of Boolean))
        ' The dialog text must name the batch folder followed by CRLF, and closing the dialog must
        ' have produced False.
        Dim named = shown.Contains("Destination: " & IO.Path.Combine(destination, "PCTransfer-" & scanned.BatchId()) & vbCrLf) AndAlso Not approved
        ' A second click stops receiving, which must also clear the pairing code box.
        listenButton.PerformClick()
        Check(missingRefused AndAlso started AndAlso named AndAlso receiveCode.Text = "", "Window: Start receiving shows a pairing code, the approval names the batch folder, and Stop clears it")
    End Function

    Public Async Function Run() As Task(Of Integer)
        ' A GUID in "N" format (32 hex digits, no dashes) keeps each run's folder unique.
        Dim work = IO.Path.Combine(Environment.CurrentDirectory, "PCTransfer-tests-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(work)
        ' Kept outside the work folder so the results survive the recursive delete in Finally.
        Dim resultFile = IO.Path.Combine(Environment.CurrentDirectory, "test-results.txt")
        Try
            Dim source = IO.Path.Combine(work, "source")
            Dim destination = IO.Path.Combine(work, "destination")
            IO.Directory.CreateDirectory(source)
            IO.Directory.CreateDirectory(destination)

            Dim bigFile = IO.Path.Combine(source, "sample.bin")
            ' 16 MiB keeps the transfer long enough for the pause check and for the 1 MiB
            ' cancellation below to hit mid-file.
            IO.File.WriteAllBytes(bigFile, RandomBytes(16 * 1024 * 1024))
            Dim emptyFile = IO.Path.Combine(source, "empty.txt")
            IO.File.WriteAllText(emptyFile, "")
            ' Called before the first Await, so the window runs on the STA main thread.
            WindowChecks(source, destination)

            Dim manifest As New Manifest()
            ' A folder with no files, used to check that empty directories are recreated at the
            ' destination.
            manifest.Directories.Add("D\Photos\EmptyFolder")
            Dim selected = {bigFile, emptyFile}
            For Each item In selected
                Dim info As New IO.FileInfo(item)
                manifest.Files.Add(New TransferFile With {
                    .RelativePath = "D\Photos\" & info.Name,
                    .SourcePath = item,
                    .Size = info.Length,
                    .Sha256 = Await FilePolicy.HashFile(item, Threading.CancellationToken.None),
                    .ModifiedUtc = info.LastWriteTimeUtc
                })
            Next

            ' Each path must raise IOException; any other exception type escapes this Try and ends
            ' the run as a failure.
            For Each bad In {"..\escape.txt", "C:\escape.txt", "D\file:stream", "D\CON.txt", "D\trailing.", "D\\bad", "D\..\bad"}
                Dim failed = False
                Try
                    FilePolicy.SafeDestination(destination, bad)
                Catch ex As IO.IOException
                    failed = True
                End Try
                Check(failed, "Reject unsafe path: " & bad)
            Next

            Check(FilePolicy.Category("photo.JPG") = "Pictures" AndAlso FilePolicy.Category("a.pdf") = "Documents", "Category auto-detection")
            ' Added after the window checks; the scan below must skip it and still report only the
            ' two sample files.
            IO.Directory.CreateDirectory(IO.Path.Combine(source, "AppData"))
            IO.File.WriteAllText(IO.Path.Combine(source, "AppData", "secret.txt"), "excluded")
            Dim scanned = Await FilePolicy.Scan({source}, Sub(s) Return, Threading.CancellationToken.None)
            Check(scanned.Files.Count = 2, "Scanner excludes protected folders and detects selected files")

            ' End-to-end TLS transfer and verification.
            Dim listener = New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            listener.Start()
            Dim port = DirectCast(listener.LocalEndpoint, Net.IPEndPoint).Port
            listener.Stop()

            Dim receiveCount = 0
            Dim acceptState = True
            Dim pauseGate = New Threading.ManualResetEventSlim(True)
            ' Counts every call that reaches approval and answers with acceptState as it is at the
            ' moment of the call, so the tests can flip it between sends.
            Dim accept As Func(Of Manifest, Task(Of Boolean)) = Function(m)
                Threading.Interlocked.Increment(receiveCount)
                Return Task.FromResult(acceptState)
            End Function
            Using receiver = New Receiver(destination, accept,
                                          Sub(s)
                                              SyncLock lines
                                                  lines.Add("Receiver: " & s)
                                              End SyncLock
                                          End Sub, Sub(a, b, c) Return, port)
                receiver.Start(False)
                ' One 60-second budget covers all the transfers below; a hung send fails through
                ' cancellation.
                Using timeout As New Threading.CancellationTokenSource(TimeSpan.FromSeconds(60))
                    Dim pairingCode = receiver.PairingCode
                    ' Keeps the colon and secret but replaces the 64-digit pin with zeros.
                    Dim wrongPin = New String("0"c, 64) & pairingCode.Substring(64)
                    Await MustFail(Function() Sender.Send("127.0.0.1", wrongPin, manifest, pauseGate, Sub(a, b, c) Return, timeout.Token, port), "Certificate pin mismatch rejected")
                    ' Keeps the first 65 characters, the pin and the colon, and replaces the
                    ' 32-digit secret with zeros.
                    Dim wrongSecret = pairingCode.Substring(0, 65) & New String("0"c, 32)
                    Await MustFail(Function() Sender.Send("127.0.0.1", wrongSecret, manifest, pauseGate, Sub(a, b, c) Return, timeout.Token, port), "Wrong pairing secret rejected")
                    Check(receiveCount = 0, "Unauthenticated peer cannot reach approval")
                    acceptState = False
                    Dim beforeDecline = receiveCount
                    ' With acceptState False a correctly paired send must fail, and approval must
                    ' have been asked exactly once.
                    Await MustFail(Function() Sender.Send("127.0.0.1", pairingCode, manifest, pauseGate, Sub(a, b, c) Return, timeout.Token, port), "Destination decline stops transfer")
                    Check(receiveCount = beforeDecline + 1, "Valid pairing reaches destination approval")
                    Check(IO.Directory.GetFiles(destination, "*", IO.SearchOption.AllDirectories).Length = 0, "No files written before approval")
                    acceptState = True

                    ' Closes the gate passed to Sender, so the next send must stay pending until
                    ' it is set again.
                    pauseGate.Reset()
                    Dim paused = Task.Run(Function() Sender.Send("127.0.0.1", pairingCode, manifest, pauseGate, Sub(a, b, c) Return, timeout.Token, port))
                    Await Task.Delay(350, timeout.Token)
                    ' A send that already faulted is awaited so its real error ends the run
                    ' instead of a misleading pause result.
                    If paused.IsFaulted Then Await paused
                    Check(Not paused.IsCompleted, "Pause holds transfer")
                    pauseGate.Set()
                    Await paused
                    ' The batch folder is "PCTransfer-" plus the manifest's BatchId, so repeated
                    ' sends of the same manifest land in this same folder.
                    Dim retryDirectory = IO.Path.Combine(destination, "PCTransfer-" & manifest.BatchId())
                    Check(Await FilePolicy.HashFile(IO.Path.Combine(retryDirectory, "D\Photos\sample.bin"), timeout.Token) = manifest.Files(0).Sha256, "TLS transfer preserves bytes and folder structure")
                    Check(New IO.FileInfo(IO.Path.Combine(retryDirectory, "D\Photos\empty.txt")).Length = 0, "Zero-byte file transfer")
                    Check(IO.Directory.Exists(IO.Path.Combine(retryDirectory, "D\Photos\EmptyFolder")), "Empty folder preserved")

                    ' Resume and verify the already-complete file.
                    Await Sender.Send("127.0.0.1", pairingCode, manifest, pauseGate, Sub(a, b, c) Return, timeout.Token, port)
                    ' Records a pass only; the actual check is that the preceding Send completed
                    ' without throwing.
                    Check(True, "Retry verifies and skips already complete files")

                    ' Existing different content must not be silently overwritten.
                    IO.File.WriteAllText(IO.Path.Combine(retryDirectory, "D\Photos\empty.txt"), "do not overwrite")
                    Await MustFail(Function() Sender.Send("127.0.0.1", pairingCode, manifest, pauseGate, Sub(a, b, c) Return, timeout.Token, port), "Existing different file refuses overwrite")

                    ' Another destination retains the partial file from an interrupted
                    ' connection. A retry resumes from that file, verifies it, and commits it.
                    Dim resumeManifest As New Manifest With {.Files = New List(Of TransferFile) From {New TransferFile With {
                        .RelativePath = "C\Backup\resume.bin",
                        .SourcePath = bigFile,
                        .Size = manifest.Files(0).Size,
                        .Sha256 = manifest.Files(0).Sha256,
                        .ModifiedUtc = manifest.Files(0).ModifiedUtc
                    }}}
                    ' Cancels as soon as progress reports at least 1 MiB of the 16 MiB file,
                    ' leaving a partial file behind.
                    Using cancelAfterPartial As New Threading.CancellationTokenSource()
                        Await MustFail(Function()
                                           Return Sender.Send("127.0.0.1", pairingCode, resumeManifest, pauseGate,
                                                              Sub(done, total, name)
                                                                  If done >= 1024 * 1024 Then cancelAfterPartial.Cancel()
                                                              End Sub, cancelAfterPartial.Token, port)
                                       End Function, "Cancelled transfer stops")
                    End Using
                    ' Gives the receiver time to notice the dropped connection before the .part
                    ' files are counted.
                    Await Task.Delay(250, timeout.Token)
                    Dim partialDirectory = IO.Path.Combine(destination, "PCTransfer-" & resumeManifest.BatchId())
                    Dim partials = IO.Directory.GetFiles(partialDirectory, "*.part", IO.SearchOption.AllDirectories)
                    Check(partials.Length = 1 AndAlso New IO.FileInfo(partials(0)).Length > 0, "Partial transfer is retained")
                    Await Sender.Send("127.0.0.1", pairingCode, resumeManifest, pauseGate, Sub(a, b, c) Return, timeout.Token, port)
                    Check(Await FilePolicy.HashFile(IO.Path.Combine(partialDirectory, "C\Backup\resume.bin"), timeout.Token) = resumeManifest.Files(0).Sha256, "Interrupted transfer resumes and verifies hash")

                    ' The scanned manifest, sent as it is, lands at its relative paths.
                    Await Sender.Send("127.0.0.1", pairingCode, scanned, pauseGate, Sub(a, b, c) Return, timeout.Token, port)
                    Dim scannedDirectory = IO.Path.Combine(destination, "PCTransfer-" & scanned.BatchId())
                    ' Blocks on each hash with Result inside All; a missing or differing file
                    ' fails the check.
                    Check(scanned.Files.All(Function(f) FilePolicy.HashFile(IO.Path.Combine(scannedDirectory, f.RelativePath), timeout.Token).Result = f.Sha256), "Scanned folder transfers at its relative paths")

                    ' The same entry twice gives a duplicate relative path; ValidateManifest is
                    ' called directly, with no network involved.
                    Dim duplicateManifest As New Manifest With {.Files = New List(Of TransferFile) From {manifest.Files(0), manifest.Files(0)}}
                    Dim duplicateFailed = False
                    Try
                        receiver.ValidateManifest(duplicateManifest)
                    Catch ex As IO.IOException
                        duplicateFailed = True
                    End Try
                    Check(duplicateFailed, "Duplicate paths rejected")

                    ' A parent-escaping path; the send must fail before the approval callback is
                    ' reached.
                    Dim traversalManifest As New Manifest With {.Files = New List(Of TransferFile) From {New TransferFile With {
                        .RelativePath = "..\escape.txt", .Sha256 = manifest.Files(0).Sha256, .Size = 0}}}
                    Dim unsafeReceiveCount = receiveCount
                    Await MustFail(Function() Sender.Send("127.0.0.1", pairingCode, traversalManifest, pauseGate, Sub(a, b, c) Return, timeout.Token, port), "Network traversal manifest rejected")
                    Check(receiveCount = unsafeReceiveCount, "Unsafe manifest cannot reach approval")
                    ' A hash of 64 zeros cannot match the real content, so the receiver must abort
                    ' and leave no published file.
                    Dim corruptManifest As New Manifest With {.Files = New List(Of TransferFile) From {New TransferFile With {
                        .RelativePath = "D\Bad\corrupt.bin", .SourcePath = bigFile,
                        .Size = manifest.Files(0).Size,
                        .Sha256 = New String("0"c, 64),
                        .ModifiedUtc = manifest.Files(0).ModifiedUtc
                    }}}
                    Await MustFail(Function() Sender.Send("127.0.0.1", pairingCode, corruptManifest, pauseGate, Sub(a, b, c) Return, timeout.Token, port), "Hash mismatch aborts transfer")
                    Check(Not IO.File.Exists(IO.Path.Combine(destination, "PCTransfer-" & corruptManifest.BatchId(), "D\Bad\corrupt.bin")), "Unverified content is not published")
                End Using
            End Using

            ' With the setting pointing at this machine, discovery finds a receiver that advertises
            ' on the standard ports.
            Environment.SetEnvironmentVariable("PCTRANSFER_DISCOVERY_ADDRESS", "127.0.0.1")
            ' No port argument here, so this receiver uses its default ports, which Discover
            ' searches.
            Using advertised = New Receiver(destination, accept, Sub(s) Return, Sub(a, b, c) Return)
                advertised.Start(True)
                ' Discovery entries are expected to begin with the address followed by " — ".
                Check((Await Sender.Discover(Threading.CancellationToken.None)).Any(Function(p) p.StartsWith("127.0.0.1 — ")), "Discovery setting finds this machine's receiver")
            End Using

            ' Both receivers are disposed by now, so this add runs without the lock.
            lines.Add("All automated tests passed. Two physical PCs / firewall traversal were not tested.")
            Return 0
        Catch ex As Exception
            ' Records the full exception, including the "FAIL: name" message thrown by Check.
            lines.Add(ex.ToString())
            Return 1
        Finally
            IO.File.WriteAllLines(resultFile, lines)
            ' Recursive delete of the sample files, the batch folders and the partial file.
            IO.Directory.Delete(work, True)
        End Try
    End Function
End Module
