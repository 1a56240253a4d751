' Builds the whole window in code and wires its events. The send tab lets the user check folders
' and files in a drive tree that loads on demand, then scan and send them. The receive tab starts
' or stops a Receiver, which shows a pairing code and asks for approval of each incoming manifest.
' Background work reports back through Log and ReportProgress, which marshal onto the UI thread
' via Ui. The pauseGate, operation and busy fields are shared by the button handlers and the
' transfer methods, and closing the form cancels the operation, opens the gate and disposes the
' receiver.
Imports System.IO
Imports System.Net

Public Class MainForm

    ''' <summary>
    ''' Created signalled, meaning not paused. Pause resets it, and Resume, Cancel, a new send and
    ''' closing the form all set it again, so it is not left reset after a stop.
    ''' </summary>
    Private ReadOnly pauseGate As New Threading.ManualResetEventSlim(True)

    ''' <summary>
    ''' Replaced for every scan and send; Cancel and FormClosing cancel whichever source is current.
    ''' </summary>
    Private operation As Threading.CancellationTokenSource
    Private server As Receiver
    Private currentManifest As Manifest
    ''' <summary>
    ''' The checking flag makes the nested AfterCheck events, raised while the handler changes other
    ''' nodes, return at once.
    ''' </summary>
    Private busy, checking As Boolean
    ''' <summary>
    ''' Millisecond timestamp of the last progress update shown. It is accessed through Interlocked
    ''' because ReportProgress is handed to background transfer code.
    ''' </summary>
    Private lastProgress As Long

    Public Sub New()
        Text = "PC Transfer — Wi-Fi / LAN File Migration"
        Size = New Size(1050, 810)
        MinimumSize = New Size(920, 700)
        BackColor = SystemColors.Control
        Font = New Font("Microsoft Sans Serif", 9.0!)
        StartPosition = FormStartPosition.CenterScreen

        ' Six rows hold the title, the tabs (which take all remaining height), the progress bar,
        ' the status line, the log and the footer note.
        Dim root As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 6, .Padding = New Padding(10)}
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 43))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 24))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 24))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 95))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))

        Dim title As New Label With {.Text = "PC TRANSFER    |    Private, approved file transfer",
            .Dock = DockStyle.Fill, .Font = New Font(Font.FontFamily, 15.0!, FontStyle.Bold)}
        root.Controls.Add(title, 0, 0)
        root.Controls.Add(tabs, 0, 1)
        root.Controls.Add(bar, 0, 2)
        root.Controls.Add(state, 0, 3)
        root.Controls.Add(logBox, 0, 4)
        root.Controls.Add(New Label With {.Text = "Files only. Installed applications, Windows settings, permissions and credentials are not migrated.", .AutoSize = True}, 0, 5)
        Controls.Add(root)

        BuildSendTab()
        BuildReceiveTab()
        PopulateDrives()
        ' The gate is set as well as the token cancelled, so closing while paused does not leave
        ' the gate reset.
        AddHandler FormClosing, Sub(s, e)
                                    operation?.Cancel()
                                    pauseGate.Set()
                                    server?.Dispose()
                                End Sub
    End Sub

    ''' <summary>
    ''' Lays out its controls left to right without wrapping; each labelled row of the form is built
    ''' this way.
    ''' </summary>
    Private Function Row(ParamArray items As Control()) As FlowLayoutPanel
        Dim panel As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoSize = True, .WrapContents = False, .Padding = New Padding(2)}
        For Each child In items : panel.Controls.Add(child) : Next
        Return panel
    End Function

    ''' <summary>
    ''' The top margin of 7 lowers the caption so it sits level with the text boxes and buttons
    ''' beside it in a Row.
    ''' </summary>
    Private Function Caption(value As String) As Label
        Return New Label With {.Text = value, .AutoSize = True, .Margin = New Padding(4, 7, 4, 0)}
    End Function

    Private Sub BuildSendTab()
        Dim page As New TabPage("1. Send files") With {.BackColor = SystemColors.Control}
        Dim grid As New TableLayoutPanel With {.Dock = DockStyle.Fill, .RowCount = 6, .ColumnCount = 1}
        grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))
        grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))
        grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
        grid.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 40))

        Dim findPeers As New Button With {.Text = "Find PCs", .AutoSize = True}
        ' The button stays disabled until discovery returns, which prevents overlapping searches.
        ' The first result is preselected so the user can send without picking one.
        AddHandler findPeers.Click, Async Sub(s, e)
                                        findPeers.Enabled = False
                                        Try
                                            Dim found = Await Sender.Discover(Threading.CancellationToken.None)
                                            peers.Items.Clear()
                                            peers.Items.AddRange(found.Cast(Of Object).ToArray())
                                            If found.Count > 0 Then peers.SelectedIndex = 0
                                            Log("Found " & found.Count & " receiving PC(s). You may also enter the destination IPv4 address.")
                                        Catch ex As Exception
                                            Log(ex.Message)
                                        Finally
                                            findPeers.Enabled = True
                                        End Try
                                    End Sub

        grid.Controls.Add(Row(Caption("Destination IP / PC:"), peers, findPeers), 0, 0)
        grid.Controls.Add(Row(Caption("Pairing code:"), pair), 0, 1)
        grid.Controls.Add(Caption("Check folders or files below. Protected system, hidden and credential folders are excluded."), 0, 2)

        Dim splitter As New SplitContainer With {.Size = New Size(970, 350), .Dock = DockStyle.Fill, .SplitterDistance = 330, .FixedPanel = FixedPanel.Panel1}
        Dim leftPanel As New TableLayoutPanel With {.Dock = DockStyle.Fill, .RowCount = 2}
        leftPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        leftPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        leftPanel.Controls.Add(tree, 0, 0)
        Dim add As New Button With {.Text = "Add folder…", .AutoSize = True}
        ' An added folder becomes another root node, which is checkable and loads on demand like
        ' the drive roots.
        AddHandler add.Click, Sub(s, e)
                                  Using dialog As New FolderBrowserDialog With {.Description = "Choose a source folder to add"}
                                      If dialog.ShowDialog(Me) = DialogResult.OK Then tree.Nodes.Add(MakeNode(dialog.SelectedPath))
                                  End Using
                              End Sub
        leftPanel.Controls.Add(Row(add, scanButton), 0, 1)
        splitter.Panel1.Controls.Add(leftPanel)

        listing.Columns.Add("Preserved path", 365)
        listing.Columns.Add("Category", 95)
        listing.Columns.Add("Size", 95)
        splitter.Panel2.Controls.Add(listing)
        grid.Controls.Add(splitter, 0, 3)
        grid.Controls.Add(summary, 0, 4)
        grid.Controls.Add(Row(sendButton, pauseButton, cancelOperationButton), 0, 5)
        page.Controls.Add(grid)
        tabs.TabPages.Add(page)

        AddHandler tree.BeforeExpand, AddressOf ExpandFolder
        ' Checking a node checks its whole loaded subtree, and unchecking it also unchecks every
        ' ancestor, so a checked parent never covers an unchecked child. For example, unchecking
        ' C:\Users\a\Docs clears C:\Users\a, C:\Users and C:\. Any change drops the manifest and
        ' disables Send until the next scan.
        AddHandler tree.AfterCheck, Sub(s, e)
                                        If checking Then Exit Sub
                                        checking = True
                                        For Each child As TreeNode In e.Node.Nodes : SetChecked(child, e.Node.Checked) : Next
                                        If Not e.Node.Checked Then
                                            Dim ancestor = e.Node.Parent
                                            Do While ancestor IsNot Nothing : ancestor.Checked = False : ancestor = ancestor.Parent : Loop
                                        End If
                                        checking = False
                                        currentManifest = Nothing
                                        sendButton.Enabled = False
                                        summary.Text = "Selection changed. Scan again to preview."
                                    End Sub
        AddHandler scanButton.Click, Async Sub(s, e) Await ScanSelection()
        AddHandler sendButton.Click, Async Sub(s, e) Await SendSelection()
        AddHandler pauseButton.Click, Sub(s, e)
                                          ' The gate toggles between reset (paused) and set
                                          ' (running), and the caption shows the action the next
                                          ' click will take.
                                          If pauseGate.IsSet Then
                                              pauseGate.Reset()
                                              pauseButton.Text = "Resume"
                                              state.Text = "Paused — some data may still be in the network buffer."
                                          Else
                                              pauseGate.Set()
                                              pauseButton.Text = "Pause"
                                          End If
                                      End Sub
        ' Setting the gate as well as cancelling means a paused transfer is not left waiting on
        ' the gate after Cancel.
        AddHandler cancelOperationButton.Click, Sub(s, e)
                                                    operation?.Cancel()
                                                    pauseGate.Set()
                                                End Sub
    End Sub

    Private Sub BuildReceiveTab()
        Dim page As New TabPage("2. Receive files") With {.BackColor = SystemColors.Control}
        Dim grid As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .Padding = New Padding(12), .RowCount = 8}
        ' Rows 0 to 6 have fixed heights (65 for the intro text, 42 for the rest), and row 7 takes
        ' the remaining space for the firewall note.
        For i = 0 To 6 : grid.RowStyles.Add(New RowStyle(SizeType.Absolute, If(i = 0, 65, 42))) : Next
        grid.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        grid.Controls.Add(New Label With {.Text = "Choose a destination folder and click Start receiving. Share the pairing code through a trusted channel or copy it directly between your PCs. Approve only file lists you expect.", .Dock = DockStyle.Fill}, 0, 0)
        Dim browse As New Button With {.Text = "Browse…", .AutoSize = True}
        AddHandler browse.Click, Sub(s, e)
                                     Using dialog As New FolderBrowserDialog With {.Description = "Choose a folder for incoming transfer batches"}
                                         If dialog.ShowDialog(Me) = DialogResult.OK Then receivePath.Text = dialog.SelectedPath
                                     End Using
                                 End Sub
        grid.Controls.Add(Row(Caption("Save to:"), receivePath, browse), 0, 1)
        grid.Controls.Add(Row(listenButton), 0, 2)
        grid.Controls.Add(Caption("Pairing code — changes each time receiving starts:"), 0, 3)
        grid.Controls.Add(Row(receiveCode), 0, 4)
        Dim copy As New Button With {.Text = "Copy pairing code", .AutoSize = True}
        AddHandler copy.Click, Sub(s, e) If receiveCode.Text <> "" Then Clipboard.SetText(receiveCode.Text)
        grid.Controls.Add(Row(copy), 0, 5)
        ' Lists only this host's IPv4 addresses, read once when the tab is built.
        grid.Controls.Add(Caption("Local IPv4: " & String.Join(", ", Dns.GetHostAddresses(Dns.GetHostName()).Where(Function(ip) ip.AddressFamily = Sockets.AddressFamily.InterNetwork))), 0, 6)
        grid.Controls.Add(New Label With {.Dock = DockStyle.Fill, .Text = "On trusted private networks, allow this app through Windows Firewall if prompted. TCP 45873 carries encrypted files; UDP 45872 discovers PCs. Guest Wi-Fi / client isolation may require a different network. No firewall or system settings are changed by this app."}, 0, 7)
        ' The button toggles. While a receiver exists, a click disposes it and clears the code;
        ' otherwise it starts a new receiver. Browse stays locked while receiving, so the
        ' destination folder cannot change underneath it.
        AddHandler listenButton.Click, Sub(s, e)
                                           If server IsNot Nothing Then
                                               server.Dispose() : server = Nothing : receiveCode.Clear() : listenButton.Text = "Start receiving" : browse.Enabled = True
                                               Log("Receiving stopped. Pairing code revoked.")
                                               Exit Sub
                                           End If
                                           Try
                                               If Not Directory.Exists(receivePath.Text) Then Throw New IOException("Choose an existing destination folder first.")
                                               server = New Receiver(receivePath.Text, AddressOf ApproveIncoming, AddressOf Log, AddressOf ReportProgress, Protocol.TcpPort)
                                               server.Start(True)
                                               receiveCode.Text = server.PairingCode
                                               listenButton.Text = "Stop receiving"
                                               browse.Enabled = False
                                               Log("Receiving is enabled. Only this PC's name and address are advertised; no file list is shared.")
                                           Catch ex As Exception
                                               ' A partly created receiver is disposed and cleared,
                                               ' so the next click tries to start again instead of
                                               ' stopping.
                                               server?.Dispose() : server = Nothing : Log(ex.Message)
                                           End Try
                                       End Sub
        page.Controls.Add(grid)
        tabs.TabPages.Add(page)
    End Sub

    Private Function MakeNode(fullPath As String) As TreeNode
        ' Tag keeps the full path, and the text shows only the last segment; trimming the
        ' backslash makes "D:\Photos\" show as "Photos". For a root such as "C:\", the name comes
        ' out empty, so the next line falls back to the full path.
        Dim node As New TreeNode(If(Path.GetFileName(fullPath.TrimEnd("\"c)), fullPath)) With {.Tag = fullPath}
        If node.Text = "" Then node.Text = fullPath
        ' A folder gets one placeholder child whose Tag is Nothing; this shows the expand sign and
        ' marks the folder for ExpandFolder to load on first expand.
        If Directory.Exists(fullPath) Then node.Nodes.Add(New TreeNode("Expand to load…") With {.Tag = Nothing})
        Return node
    End Function

    Private Sub PopulateDrives()
        ' Only fixed drives that report ready are listed, and each root's text is replaced by the
        ' drive name and volume label.
        For Each drive In DriveInfo.GetDrives().Where(Function(d) d.DriveType = DriveType.Fixed)
            If Not drive.IsReady Then Continue For
            Dim root = MakeNode(drive.RootDirectory.FullName)
            root.Text = drive.Name & "  " & drive.VolumeLabel
            tree.Nodes.Add(root)
        Next
    End Sub

    Private Sub ExpandFolder(source As Object, e As TreeViewCancelEventArgs)
        ' The folder is loaded only when its single child is the placeholder. A loaded folder with
        ' one real child has a non-null Tag and is skipped, so contents are never loaded twice.
        If e.Node.Nodes.Count <> 1 OrElse e.Node.Nodes(0).Tag IsNot Nothing Then Exit Sub
        e.Node.Nodes.Clear()
        Try
            ' Entries are sorted case-insensitively, and those FilePolicy rejects are hidden. An
            ' IO or access error on one entry skips only that entry, while a failure to list the
            ' folder itself is logged.
            For Each entry In Directory.EnumerateFileSystemEntries(CStr(e.Node.Tag)).OrderBy(Function(p) p, StringComparer.OrdinalIgnoreCase)
                Try
                    If Not FilePolicy.IsAllowed(entry) Then Continue For
                    Dim child = MakeNode(entry)
                    ' New children inherit the parent's check, so a checked folder's contents
                    ' appear checked once loaded.
                    child.Checked = e.Node.Checked
                    e.Node.Nodes.Add(child)
                Catch ex As IOException
                Catch ex As UnauthorizedAccessException
                End Try
            Next
        Catch ex As Exception
            Log("Cannot browse: " & ex.Message)
        End Try
    End Sub

    Private Sub SetChecked(node As TreeNode, value As Boolean)
        node.Checked = value
        For Each child As TreeNode In node.Nodes : SetChecked(child, value) : Next
    End Sub

    ''' <summary>
    ''' Collects only the topmost checked nodes. A checked node adds its path and is not descended
    ''' into, so with C:\Users\a checked, its files are not listed separately. Placeholders are
    ''' skipped by their Nothing Tag.
    ''' </summary>
    Private Sub CollectSelection(nodes As TreeNodeCollection, result As List(Of String))
        For Each node As TreeNode In nodes
            If node.Tag Is Nothing Then Continue For
            If node.Checked Then result.Add(CStr(node.Tag)) Else CollectSelection(node.Nodes, result)
        Next
    End Sub

    ''' <summary>
    ''' Send is enabled only when idle and when the manifest holds at least one file or folder.
    ''' Pause is always disabled here, and SendSelection re-enables it for the duration of a send.
    ''' </summary>
    Private Sub SetBusy(value As Boolean)
        busy = value
        tree.Enabled = Not value
        scanButton.Enabled = Not value
        sendButton.Enabled = Not value AndAlso currentManifest IsNot Nothing AndAlso (currentManifest.Files.Count > 0 OrElse currentManifest.Directories.Count > 0)
        cancelOperationButton.Enabled = value
        pauseButton.Enabled = False
    End Sub

    ''' <summary>
    ''' The dialog runs on the UI thread via Ui, and the answer is handed back through the
    ''' TaskCompletionSource. RunContinuationsAsynchronously keeps the awaiting code from running
    ''' inline inside TrySetResult on the UI thread. Approval also requires the receiver to still
    ''' exist, so stopping receiving while the dialog is open counts as a decline.
    ''' </summary>
    Private Function ApproveIncoming(m As Manifest) As Task(Of Boolean)
        Dim completion As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        Ui(New Action(Sub()
                          Using dialog As New Form With {.Text = "Approve incoming files", .Size = New Size(740, 530), .StartPosition = FormStartPosition.CenterParent, .MinimizeBox = False, .MaximizeBox = False}
                              Dim grid As New TableLayoutPanel With {.Dock = DockStyle.Fill, .RowCount = 3, .ColumnCount = 1, .Padding = New Padding(10)}
                              grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 65))
                              grid.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
                              grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 42))
                              ' The destination shown is the receive folder plus "PCTransfer-" and
                              ' the manifest's batch id.
                              grid.Controls.Add(New Label With {.Dock = DockStyle.Fill, .Text = "A paired sender requests " & m.Files.Count & " files, " & FormatSize(m.Files.Sum(Function(f) f.Size)) & "." & vbCrLf & "Destination: " & Path.Combine(receivePath.Text, "PCTransfer-" & m.BatchId()) & vbCrLf & "Approve only if you recognize this transfer. Existing different files will never be overwritten."}, 0, 0)
                              Dim fileList As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .WordWrap = False}
                              fileList.Text = String.Join(vbCrLf, m.Directories.Select(Function(d) "[Folder] " & d).Concat(m.Files.Select(Function(f) f.RelativePath & "   [" & FormatSize(f.Size) & "]")))
                              grid.Controls.Add(fileList, 0, 1)
                              Dim approve As New Button With {.Text = "Approve transfer", .AutoSize = True, .DialogResult = DialogResult.OK}
                              Dim decline As New Button With {.Text = "Decline", .DialogResult = DialogResult.Cancel}
                              grid.Controls.Add(Row(decline, approve), 0, 2)
                              dialog.Controls.Add(grid)
                              dialog.CancelButton = decline
                              completion.TrySetResult(dialog.ShowDialog(Me) = DialogResult.OK AndAlso server IsNot Nothing)
                          End Using
                      End Sub))
        Return completion.Task
    End Function

    ''' <summary>
    ''' Runs work directly on the UI thread; from any other thread it queues the work with
    ''' BeginInvoke and does not wait. Work is dropped once the form is disposed or disposing, and
    ''' an InvalidOperationException from BeginInvoke is swallowed for the same reason.
    ''' </summary>
    Private Sub Ui(work As Action)
        If IsDisposed OrElse Disposing Then Exit Sub
        If InvokeRequired Then
            Try
                BeginInvoke(work)
            Catch ex As InvalidOperationException
            End Try
        Else
            work()
        End If
    End Sub

    Private Sub Log(value As String)
        Ui(New Action(Sub()
                          ' Past 50,000 characters the whole log is cleared rather than trimmed,
                          ' so older lines go in one block.
                          If logBox.TextLength > 50000 Then logBox.Clear()
                          logBox.AppendText(DateTime.Now.ToString("HH:mm:ss") & "  " & value & vbCrLf)
                      End Sub))
    End Sub

    Private Sub ReportProgress(done As Long, total As Long, currentPath As String)
        ' Converts stopwatch ticks to milliseconds by dividing by the number of ticks per
        ' millisecond.
        Dim now As Long = Stopwatch.GetTimestamp() \ (Stopwatch.Frequency \ 1000)
        ' Updates within 100 ms of the last shown one are dropped unless done equals total, so the
        ' final state always shows. For example, calls at 0, 40 and 120 ms display only those at 0
        ' and 120.
        If done <> total AndAlso now - Threading.Interlocked.Read(lastProgress) < 100 Then Exit Sub
        Threading.Interlocked.Exchange(lastProgress, now)
        Ui(New Action(Sub()
                          ' The percentage is clamped to the range 0 to 100, and a zero total
                          ' shows a full bar; 512 done of 2,048 gives 25.
                          bar.Value = If(total = 0, 100, CInt(Math.Max(0.0, Math.Min(done / total * 100.0, 100.0))))
                          state.Text = FormatSize(done) & " / " & FormatSize(total) & " — " & currentPath
                      End Sub))
    End Sub

    ''' <summary>
    ''' Uses binary units with 1,024 steps, so 1,572,864 bytes gives "1.5 MB", and anything under
    ''' 1,024 prints as raw bytes. The N formats follow the current culture's separators.
    ''' </summary>
    Public Shared Function FormatSize(value As Long) As String
        If value >= 1073741824 Then Return (value / 1073741824.0).ToString("N2") & " GB"
        If value >= 1048576 Then Return (value / 1048576.0).ToString("N1") & " MB"
        If value >= 1024 Then Return (value / 1024.0).ToString("N1") & " KB"
        Return value & " bytes"
    End Function
End Class
