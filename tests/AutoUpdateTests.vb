'Each test starts the built AutoUpdate.exe as an installed application does: UpdateInfo.txt beside it, a fresh
'working folder standing in for drive C:, and the Google Drive stand-in taking the uploads.
Public Class AutoUpdateTests
    ''' <summary>
    ''' The folder the executables run from, where UpdateInfo.txt is written for them.
    ''' </summary>
    Private ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Each instance gets a fresh random temporary folder, which is also AutoUpdate's working
    ''' directory, so relative "C:/..." paths land inside it.
    ''' </summary>
    Private ReadOnly Work As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
    Private ReadOnly App As String = Directory.CreateDirectory(Path.Combine(Work, "app")).FullName
    ''' <summary>
    ''' The local Drive server writes each uploaded file here.
    ''' </summary>
    Private ReadOnly Drive As String = Directory.CreateDirectory(Path.Combine(Work, "drive")).FullName

    'Runs AutoUpdate until done(its output) holds or 90 seconds pass, answering each message box with Return,
    'then ends it and the stand-in.
    Private Function RunAutoUpdate(done As Func(Of String, Boolean), ParamArray info As String()) As String
        File.WriteAllLines(Path.Combine(Bin, "UpdateInfo.txt"), info)
        ' Port 8765 matches both the DRIVE_BASE_URI set below and the token address the server
        ' answers.
        Dim driveStandIn = Process.Start("mono", $"""{Path.Combine(Bin, "DriveStandIn.exe")}"" http://127.0.0.1:8765/ ""{Drive}""")
        Dim start As New ProcessStartInfo("mono", $"""{Path.Combine(Bin, "AutoUpdate.exe")}""") With {.UseShellExecute = False, .WorkingDirectory = Work, .RedirectStandardOutput = True}
        ' Lets Mono resolve the Windows-style paths the application uses.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        ' Sends InitializeGoogleApi's Drive calls to the local server.
        start.EnvironmentVariables("DRIVE_BASE_URI") = "http://127.0.0.1:8765/drive/v3/"
        ' A concurrent queue because output lines arrive on another thread while this loop reads
        ' them.
        Dim output As New Concurrent.ConcurrentQueue(Of String)()
        Dim autoUpdate = Process.Start(start)
        AddHandler autoUpdate.OutputDataReceived, Sub(sender, e) output.Enqueue(e.Data)
        autoUpdate.BeginOutputReadLine()
        Dim watch = Stopwatch.StartNew()
        ' Checks every 200 ms against all output lines joined by line feeds, and presses Return
        ' each round to close any open message box.
        Do Until done(String.Join(vbLf, output)) OrElse watch.Elapsed.TotalSeconds > 90
            Threading.Thread.Sleep(200)
            Shell("xdotool key Return")
        Loop
        ' Both processes are ended whether the condition held or time ran out, and callers make
        ' their own assertions.
        For Each child In {autoUpdate, driveStandIn}
            If Not child.HasExited Then child.Kill()
        Next
        Return String.Join(vbLf, output)
    End Function

    Private Sub Shell(command As String)
        ' Runs under sh in Work, so relative paths such as app/start.sh resolve there.
        Process.Start("sh", $"-c ""cd '{Work}' && {command}""").WaitForExit()
    End Sub

    'An application with an old .dll and a start script, an update zip with a new .dll; gives the 4 lines.
    Private Function MakeUpdate() As String()
        File.WriteAllText(Path.Combine(App, "old.dll"), "old")
        ' The script touches "started" beside itself, which is what Started checks.
        File.WriteAllText(Path.Combine(App, "start.sh"), "#!/bin/sh" & vbLf & "touch ""$(dirname ""$0"")/started""")
        Shell("chmod +x app/start.sh")
        Using zip = ZipFile.Open(Path.Combine(Work, "update.zip"), ZipArchiveMode.Create)
            ' The entries are empty, because only their names are checked.
            zip.CreateEntry("new.dll")
            zip.CreateEntry("notes.txt")
        End Using
        Return {"file://" & Path.Combine(Work, "update.zip"), Path.Combine(Work, "download.zip"), App, "start.sh"}
    End Function

    'A database pair under drive C:, each file under both names that Mono reads it by.
    Private Sub MakeDatabase(name As String, lastWrite As Date)
        ' Relative to Work, so "C:" is an ordinary folder inside it.
        Directory.CreateDirectory(Path.Combine(Work, "C:/RhinoDB"))
        For Each fileName In {name & ".mdf", name & "_log.ldf"}
            File.WriteAllText(Path.Combine(Work, "C:/RhinoDB", fileName), fileName)
            ' The write times decide which pair counts as newer.
            File.SetLastWriteTime(Path.Combine(Work, "C:/RhinoDB", fileName), lastWrite)
            ' A hard link under the backslash name, so either form of the path reaches the same
            ' file.
            Shell($"ln C:/RhinoDB/{fileName} 'C:\RhinoDB\{fileName}'")
        Next
    End Sub

    Private Function EntriesOf(zipFile As String) As String()
        Using zip = IO.Compression.ZipFile.OpenRead(zipFile)
            ' Sorted, so comparisons do not depend on the order of the entries.
            Return zip.Entries.Select(Function(entry) entry.FullName).OrderBy(Function(name) name).ToArray()
        End Using
    End Function

    Private Function Started() As Boolean
        Return File.Exists(Path.Combine(App, "started"))
    End Function

    <Fact>
    Public Sub UpdateReplacesTheDllsKeepsABackupAndStartsTheApplication()
        RunAutoUpdate(Function(output) Started(), MakeUpdate())

        Assert.True(Started())
        ' old.dll is gone, the zip's files have been extracted, and a Backups folder has been
        ' made.
        Assert.Equal({"Backups", "new.dll", "notes.txt", "start.sh", "started"}, Directory.GetFileSystemEntries(App).Select(AddressOf Path.GetFileName).OrderBy(Function(name) name))
        ' The only backup holds the application's files as they were before the update.
        Assert.Equal({"old.dll", "start.sh"}, EntriesOf(Assert.Single(Directory.GetFiles(Path.Combine(App, "Backups")))))
    End Sub

    <Fact>
    Public Sub UpdateWithBackupUploadsTheNewerDatabaseUnderTheComputerId()
        MakeDatabase("RhinoFab", #1/1/2020#)
        MakeDatabase("Rhino1100", #1/1/2021#)
        ' "Backups" and the computer id come before the four update lines.
        RunAutoUpdate(Function(output) Started(), {"Backups", "PC-42"}.Concat(MakeUpdate()).ToArray())

        Assert.True(Started())
        Dim upload = Assert.Single(Directory.GetFiles(Drive))
        Assert.StartsWith("PC-42 RhinoDB ", Path.GetFileName(upload))
        ' Rhino1100, dated 2021, is newer than RhinoFab, dated 2020, so only its pair is uploaded.
        Assert.Equal({"Rhino1100.mdf", "Rhino1100_log.ldf"}, EntriesOf(upload))
    End Sub

    <Fact>
    Public Sub BackupOnlyStopsTheServicesUploadsAndStartsThemAgain()
        MakeDatabase("RhinoFab", Now)
        Dim output = RunAutoUpdate(Function(text) text.Contains("Started SQLWriter"), "Backups", "PC-7")

        Assert.Equal({"RhinoFab.mdf", "RhinoFab_log.ldf"}, EntriesOf(Assert.Single(Directory.GetFiles(Drive))))
        ' Both services stop before either is started again, and the starts follow the same order.
        Assert.Matches("Stopped MSSQL\$SQLEXPRESS\s+Stopped SQLWriter\s+Started MSSQL\$SQLEXPRESS\s+Started SQLWriter", output)
    End Sub

    <Fact>
    Public Sub BackupGoesOnAfterItsErrorIsShown()
        MakeDatabase("Rhino1100", Now)
        ' Removing both names of the log file makes the backup hit an error, whose message box
        ' gets closed by Return.
        Shell("rm C:/RhinoDB/Rhino1100_log.ldf 'C:\RhinoDB\Rhino1100_log.ldf'")
        RunAutoUpdate(Function(text) text.Contains("Started SQLWriter"), "Backups", "PC-7")

        ' The upload still happens with the one file that is left.
        Assert.Equal({"Rhino1100.mdf"}, EntriesOf(Assert.Single(Directory.GetFiles(Drive))))
    End Sub
End Class
