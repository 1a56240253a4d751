' Drives the send side in two steps: ScanSelection turns the checked tree paths into a Manifest on
' a background thread and fills the preview list and summary, then SendSelection hands that
' manifest to Sender.Send with the shared pauseGate. Send needs a manifest that is still current.
' Each method gives operation a new cancellation source and brackets its work with SetBusy, so the
' busy flag and the disabled buttons keep a scan and a send from overlapping. Failures are logged
' rather than rethrown.
Partial Public Class MainForm

    Private Async Function ScanSelection() As Threading.Tasks.Task
        Dim selected As New List(Of String)
        CollectSelection(tree.Nodes, selected)
        If selected.Count = 0 Then Log("Select at least one source folder or file.") : Exit Function
        operation = New Threading.CancellationTokenSource()
        SetBusy(True)
        ' Clearing first means the SetBusy(False) in Finally enables Send only when this scan
        ' actually produced a manifest.
        currentManifest = Nothing
        listing.Items.Clear()
        state.Text = "Scanning selected folders and hashing files…"
        Try
            currentManifest = Await Threading.Tasks.Task.Run(Function() FilePolicy.Scan(selected, AddressOf Log, operation.Token))
            listing.BeginUpdate()
            ' The preview is capped at 10,000 rows, but the manifest keeps every file, so the send
            ' still covers the rest.
            For Each item In currentManifest.Files.Take(10000)
                listing.Items.Add(New ListViewItem({item.RelativePath, FilePolicy.Category(item.RelativePath), FormatSize(item.Size)}))
            Next
            listing.EndUpdate()
            ' Sizes are summed over all files, not just the previewed rows; for example, three
            ' files of 1,024 bytes show as "3.0 KB", followed by a count per category.
            summary.Text = currentManifest.Files.Count & " files, " & currentManifest.Directories.Count & " folders  |  " & FormatSize(currentManifest.Files.Sum(Function(f) f.Size)) & "  |  " & String.Join("; ", currentManifest.Files.GroupBy(Function(f) FilePolicy.Category(f.RelativePath)).Select(Function(g) g.Key & ": " & g.Count))
            If currentManifest.Files.Count > 10000 Then Log("Preview displays the first 10,000 files; all scanned files are included in the transfer.")
            state.Text = "Preview ready. Review the paths and size before starting."
        Catch ex As Exception
            currentManifest = Nothing
            Log("Scan ended: " & ex.Message)
        Finally
            SetBusy(False)
        End Try
    End Function

    Private Async Function SendSelection() As Threading.Tasks.Task
        ' The manifest is Nothing until a scan succeeds, and any change to the checks clears it,
        ' so a stale preview cannot be sent.
        If currentManifest Is Nothing OrElse busy Then Exit Function
        If MessageBox.Show(Me, "Send the previewed " & currentManifest.Files.Count & " files (" & FormatSize(currentManifest.Files.Sum(Function(f) f.Size)) & ") to " & peers.Text & "?", "Confirm selected files", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Function
        operation = New Threading.CancellationTokenSource()
        ' Reopening the gate means a send that follows a paused and then stopped run does not
        ' start out paused.
        pauseGate.Set()
        pauseButton.Text = "Pause"
        ' Only the text before the first space is used, so a list entry with a trailing label
        ' yields just its address, and a bare typed IPv4 passes through unchanged.
        Dim target = peers.Text.Split(" "c)(0)
        Dim pairingCode = pair.Text
        SetBusy(True)
        ' Pause has to be enabled after SetBusy, because SetBusy always disables it.
        pauseButton.Enabled = True
        state.Text = "Connecting; waiting for destination approval…"
        Try
            Await Threading.Tasks.Task.Run(Function() Sender.Send(target, pairingCode, currentManifest, pauseGate, AddressOf ReportProgress, operation.Token, Protocol.TcpPort))
            state.Text = "Complete — destination verified every file."
            Log("Transfer complete. All file hashes verified.")
        Catch ex As Exception
            state.Text = "Stopped — partial data retained."
            Log("Transfer ended: " & ex.Message & " Click Start / Retry with the same selection and receive folder to resume.")
        Finally
            SetBusy(False)
        End Try
    End Function
End Class
