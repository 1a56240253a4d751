' Builds and checks the file list for a transfer batch. Scan walks the selected roots, filters
' each path through IsAllowed, hashes each file with HashFile and returns a sorted Manifest whose
' BatchId comes from its serialized contents. SafeDestination turns a manifest relative path into
' a full path under a chosen root, refusing any path that could leave it or pass through a link.
Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Security.Cryptography

Public Class TransferFile
    Public Property RelativePath As String = ""
    Public Property Size As Long
    Public Property Sha256 As String = ""
    Public Property ModifiedUtc As DateTime
    ''' <summary>
    ''' Left out of JSON, so the local source location never reaches a serialized manifest or
    ''' BatchId.
    ''' </summary>
    <JsonIgnore> Public Property SourcePath As String = ""
End Class

Public Class Manifest
    Public Property Files As New List(Of TransferFile)
    Public Property Directories As New List(Of String)
    ''' <summary>
    ''' Hashes the JSON of the whole manifest and keeps the first 24 characters, so the id depends
    ''' on relative paths, sizes, hashes, times and folders. Scan sorts both lists, so the same
    ''' selection gives the same id whatever order the disk returned it in.
    ''' </summary>
    Public Function BatchId() As String
        Dim bytes = JsonSerializer.SerializeToUtf8Bytes(Me)
        Return Sha256Hex(bytes).Substring(0, 24)
    End Function
End Class

Public Class WireMessage
    Public Property Kind As String = ""
    Public Property Token As String = ""
    Public Property Manifest As Manifest
    Public Property Offset As Long
    Public Property Text As String = ""
End Class

Public Module FilePolicy
    Private ReadOnly Blocked As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "Windows", "Program Files", "Program Files (x86)", "ProgramData", "AppData", "$Recycle.Bin",
        "System Volume Information", ".ssh", ".aws", ".azure", ".gnupg", ".codex"}

    ''' <summary>
    ''' Refuses paths beginning with two backslashes and any path with a whole segment in Blocked:
    ''' C:\Users\me\.ssh\key fails, but C:\Users\me\ssh-notes passes. A drive root is accepted
    ''' before its attributes are read; anything else must be neither hidden, system nor a reparse
    ''' point, and GetAttributes throws if the path is missing.
    ''' </summary>
    Public Function IsAllowed(path As String) As Boolean
        Dim full = IO.Path.GetFullPath(path)
        If full.StartsWith("\\", StringComparison.Ordinal) OrElse full.Split(IO.Path.DirectorySeparatorChar).Any(Function(p) Blocked.Contains(p)) Then Return False
        If full.Equals(IO.Path.GetPathRoot(full), StringComparison.OrdinalIgnoreCase) Then Return True
        Return (File.GetAttributes(full) And (FileAttributes.Hidden Or FileAttributes.System Or FileAttributes.ReparsePoint)) = 0
    End Function

    Public Function SafeDestination(root As String, relative As String) As String
        If String.IsNullOrWhiteSpace(relative) OrElse Path.IsPathRooted(relative) Then
            Throw New IOException("Invalid destination path.")
        End If

        ' With / treated as \, this refuses empty segments (from doubled or trailing separators),
        ' . and .., names ending in a dot or space, control characters and characters Windows
        ' forbids in names.
        For Each segment In relative.Replace("/"c, "\"c).Split("\"c)
            If segment = "" OrElse segment = "." OrElse segment = ".." OrElse segment.EndsWith(".") OrElse segment.EndsWith(" ") OrElse
               segment.Any(Function(c) c < " "c OrElse "\/:*?""<>|".Contains(c)) Then
                Throw New IOException("Unsafe path component.")
            End If
            ' Only the text before the first dot is tested, so "nul.txt" and "com1.log" count as
            ' reserved names, just like "NUL".
            Dim deviceName = segment.Split("."c)(0).ToUpperInvariant()
            If {"CON", "PRN", "AUX", "NUL", "CONIN$", "CONOUT$"}.Contains(deviceName) OrElse
               Text.RegularExpressions.Regex.IsMatch(deviceName, "^(COM|LPT)[0-9¹²³]$") Then
                Throw New IOException("Reserved filename.")
            End If
        Next

        ' The trailing separator makes the prefix test exact: with root C:\dest, C:\dest2\x does
        ' not start with C:\dest\ and is refused.
        Dim rootWithSeparator = Path.GetFullPath(root).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim destination = Path.GetFullPath(Path.Combine(rootWithSeparator, relative))
        If Not destination.StartsWith(rootWithSeparator, StringComparison.OrdinalIgnoreCase) Then
            Throw New IOException("Path escapes destination.")
        End If

        ' Walks every component down from the drive root, including the root's own ancestors, and
        ' refuses any existing one that is a link or junction; parts not yet created are passed
        ' over.
        Dim checked = Path.GetPathRoot(destination)
        For Each part In destination.Substring(checked.Length).Split(Path.DirectorySeparatorChar)
            checked = Path.Combine(checked, part)
            If (Directory.Exists(checked) OrElse File.Exists(checked)) AndAlso
               (File.GetAttributes(checked) And FileAttributes.ReparsePoint) <> 0 Then
                Throw New IOException("Links and junctions are not permitted.")
            End If
        Next
        Return destination
    End Function

    Public Function Category(path As String) As String
        Select Case IO.Path.GetExtension(path).ToLowerInvariant()
            Case ".doc", ".docx", ".pdf", ".txt", ".xlsx", ".csv", ".pptx", ".odt" : Return "Documents"
            Case ".jpg", ".jpeg", ".png", ".gif", ".heic", ".bmp", ".webp" : Return "Pictures"
            Case ".mp4", ".mkv", ".mov", ".avi", ".webm" : Return "Videos"
            Case ".mp3", ".wav", ".flac", ".m4a", ".ogg" : Return "Music"
            Case Else : Return "Other files"
        End Select
    End Function

    ''' <summary>
    ''' The 128 KiB buffer matches the stream's buffer size. The final read returns 0, which adds an
    ''' empty block, and TransformFinalBlock then completes the hash.
    ''' </summary>
    Public Async Function HashFile(path As String, ct As Threading.CancellationToken) As Task(Of String)
        Using stream As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read, 131072, useAsync:=True), sha = SHA256.Create()
            ' Hashed a block at a time so that ct can stop a large file.
            Dim buffer(131071) As Byte, count As Integer
            Do
                count = Await stream.ReadAsync(buffer, 0, buffer.Length, ct)
                sha.TransformBlock(buffer, 0, count, Nothing, 0)
            Loop While count > 0
            sha.TransformFinalBlock(buffer, 0, 0)
            Return ToHex(sha.Hash)
        End Using
    End Function

    ''' <summary>
    ''' Depth-first: a folder's children are pushed and handled later, and seen drops a full path
    ''' met twice, as with overlapping roots. An IOException or UnauthorizedAccessException skips
    ''' only the current entry, with a report. The 100,000 limits throw InvalidOperationException,
    ''' which is not caught here and ends the whole scan.
    ''' </summary>
    Public Async Function Scan(roots As IEnumerable(Of String), report As Action(Of String), ct As Threading.CancellationToken) As Task(Of Manifest)
        Dim result As New Manifest()
        Dim pending As New Stack(Of String)(roots)
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        While pending.Count > 0
            ct.ThrowIfCancellationRequested()
            Dim entry = Path.GetFullPath(pending.Pop())
            If Not seen.Add(entry) Then Continue While
            Try
                If Not IsAllowed(entry) Then
                    report("Excluded protected/hidden/link path: " & entry)
                    Continue While
                End If
                ' Paths are recorded with the drive letter in place of the root, e.g. "D:\Photos"
                ' becomes "D\Photos". A root without a drive letter, such as "/" under Mono, is
                ' left out, so "/tmp/src" becomes "tmp/src".
                Dim rootName = If(Path.GetPathRoot(entry).EndsWith(":\"), Path.GetPathRoot(entry).Substring(0, 1).ToUpperInvariant() & "\", "")
                If Directory.Exists(entry) Then
                    Dim relativeFolder = entry.Substring(Path.GetPathRoot(entry).Length).TrimEnd("\"c)
                    ' The bare root is not recorded.
                    If relativeFolder <> "" Then result.Directories.Add(rootName & relativeFolder)
                    If result.Directories.Count > 100000 Then Throw New InvalidOperationException("Select fewer than 100,000 folders per batch.")
                    For Each child In Directory.EnumerateFileSystemEntries(entry) : pending.Push(child) : Next
                    Continue While
                End If
                Dim info As New FileInfo(entry)
                Dim rel = info.FullName.Substring(Path.GetPathRoot(entry).Length)
                Dim item As New TransferFile With {
                    .SourcePath = entry,
                    .RelativePath = rootName & rel,
                    .Size = info.Length,
                    .ModifiedUtc = info.LastWriteTimeUtc}
                item.Sha256 = Await HashFile(entry, ct)
                info.Refresh()
                ' Size and write time are taken before hashing and compared afterwards. If either
                ' moved, the hash may not match the recorded values, so the file is skipped
                ' through the IOException handler.
                If info.Length <> item.Size OrElse info.LastWriteTimeUtc <> item.ModifiedUtc Then Throw New IOException("File changed during scan.")
                result.Files.Add(item)
                ' The test comes after the add, so the 100,001st file is the one that throws.
                If result.Files.Count > 100000 Then Throw New InvalidOperationException("Select fewer than 100,000 files per batch.")
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                report("Skipped: " & entry & " — " & ex.Message)
            End Try
        End While
        result.Files = result.Files.OrderBy(Function(f) f.RelativePath, StringComparer.OrdinalIgnoreCase).ToList()
        result.Directories = result.Directories.Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(Function(p) p, StringComparer.OrdinalIgnoreCase).ToList()
        Return result
    End Function
End Module
