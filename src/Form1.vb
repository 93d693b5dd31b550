''' <summary>
''' Form1 acts as an updater and database-backup launcher, and all of its work happens in the Load
''' handler. The handler reads UpdateInfo.txt from the application path and chooses a job from the
''' number of lines it finds. With 4 or 6 lines it downloads the update, zips the current
''' application folder, kills DLLs and extracts the update. With 6, 2 or 3 lines it also calls
''' UploadDatabases, which stops the SQL Server services, zips the newest database files, uploads
''' the archive and restarts the services. The frmProgress1 window created in Load is later updated
''' by UploadDatabases and Timer1_Tick, and the handler finally launches the application and ends
''' the process.
''' </summary>
Public Class Form1
    Public frmProgress1 As frmProgress
    Public ApplicationFolder As String

    Private Sub btnStart_Click(sender As Object, e As EventArgs) Handles btnStart.Click
        ' The wait cursor is set and then restored straight away, so the button does no other
        ' work.
        Me.Cursor = Cursors.WaitCursor
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim myInfoList As New ArrayList
        Dim IsBackup As Boolean
        Dim DropBoxLink As String
        Dim currentLine As String
        Using sr As New System.IO.StreamReader(GetAppPath() & "\UpdateInfo.txt")
            ' Reading stops at the first line equal to "", so a blank line in the middle of the
            ' file drops every line after it.
            currentLine = NullCheckStr(sr.ReadLine()) 'Read first line.
            While Not currentLine = ""

                myInfoList.Add(currentLine)

                currentLine = NullCheckStr(sr.ReadLine()) 'Read next line.
            End While
        End Using

        IsBackup = False

        ' In a 4-line file the lines are the download link, temporary location, application folder
        ' and application name. A 6-line file puts the database location and machine ID first, so
        ' the same four values start at index 2.
        If myInfoList.Count = 4 Or myInfoList.Count = 6 Then
            If myInfoList.Count = 6 Then
                DropBoxLink = myInfoList(2)
                tempDLLocation = myInfoList(3)
                ApplicationFolder = myInfoList(4)
                ApplicationName = myInfoList(5)
                IsBackup = True
            ElseIf myInfoList.Count = 4 Then
                DropBoxLink = myInfoList(0)
                tempDLLocation = myInfoList(1)
                ApplicationFolder = myInfoList(2)
                ApplicationName = myInfoList(3)
                IsBackup = False
            End If

            frmProgress1 = New frmProgress
            ' UseTimer is set to False here, and the progress window is then shown and refreshed
            ' through DoEvents so it paints before the blocking download starts.
            frmProgress1.UseTimer = False
            frmProgress1.ProgressBar1.Style = ProgressBarStyle.Continuous
            frmProgress1.ProgressBar1.Maximum = 100
            frmProgress1.lblMessageLabel.Text = "Downloading Update...."
            frmProgress1.StartPosition = FormStartPosition.CenterScreen
            frmProgress1.ShowInTaskbar = False
            frmProgress1.Show()
            frmProgress1.BringToFront()
            frmProgress1.Refresh()
            My.Application.DoEvents()

            Me.Cursor = Cursors.WaitCursor
            ' The steps run in a fixed order. The download happens first, then the existing folder
            ' is zipped as a backup before extraction can overwrite it, and DLLs are killed just
            ' before extraction.
            DownloadFile(DropBoxLink)
            frmProgress1.lblMessageLabel.Text = "Creating Backup..."
            My.Application.DoEvents()
            ZipFiles(ApplicationFolder)

            frmProgress1.lblMessageLabel.Text = "Extracting Update..."
            My.Application.DoEvents()
            KillDLLs()
            ExtractZip(ApplicationFolder)
        ElseIf myInfoList.Count = 2 Or myInfoList.Count = 3 Then
            If frmProgress1 Is Nothing Then
                frmProgress1 = New frmProgress
                frmProgress1.UseTimer = False
                frmProgress1.ProgressBar1.Style = ProgressBarStyle.Continuous
                frmProgress1.ProgressBar1.Maximum = 100
                frmProgress1.lblMessageLabel.Text = "Backing Up Databases...."
                frmProgress1.StartPosition = FormStartPosition.CenterScreen
                frmProgress1.ShowInTaskbar = False
                frmProgress1.Show()
                frmProgress1.BringToFront()
                frmProgress1.Refresh()
                My.Application.DoEvents()
            End If
            If myInfoList.Count = 3 Then ApplicationName = myInfoList(2)
            IsBackup = True

        End If


        ' Both the 6-line and the 2/3-line layouts keep the database location and ID at indexes 0
        ' and 1. Any other line count leaves IsBackup False, and the code skips straight to the
        ' launch step.
        If IsBackup = True Then UploadDatabases(myInfoList(0), myInfoList(1))

        Me.Cursor = Cursors.Default

        ' In VB an unset string compares equal to "". For example, a 2-line file leaves both
        ' values unset, so it shows the completion message. A 4-line file with an empty name line
        ' starts RhinoFab.exe in the folder. After launching, End terminates the whole process.
        If ApplicationName = "" Then
            If ApplicationFolder = "" Then
                MsgBox("Update/Backup Complete. You may now start the software.")
            Else
                Process.Start(ApplicationFolder & "\RhinoFab.exe")
            End If
        Else
            Process.Start(ApplicationFolder & "\" & ApplicationName)
        End If
        End

    End Sub


    ''' <summary>
    ''' UploadDatabases relies on frmProgress1 already existing, because it writes status text to
    ''' it.
    ''' </summary>
    Private Sub UploadDatabases(DBLocation As String, UMID As String)
        'dbLocation = Download Location on Google Drive (from webserver Updates table)
        'UMID = the ID of the computer (call sheetsFunctions UMID function to get the HDD serial)
        On Error GoTo ErrHandle


        'Must take ownership of rhinoDB files before renaming them!!!!
        Dim batExist = My.Computer.FileSystem.FileExists(GetAppPath() + "\TakeOwnershipOfRhinoDB.bat")
        ' If the ownership batch file is missing, the method returns before any service is
        ' stopped, so nothing has to be restored.
        If Not batExist Then
            MsgBox("COULD NOT LOCATE PERMISSIONS BATCH FILE, DATABASE BACKUP WILL BE CANCELLED")
            Exit Sub
        End If

        Dim myProcessStart As New ProcessStartInfo()
        myProcessStart.FileName = GetAppPath() + "\TakeOwnershipOfRhinoDB.bat"
        myProcessStart.UseShellExecute = True
        myProcessStart.WindowStyle = ProcessWindowStyle.Normal
        ' Process.Start does not wait for the batch file to finish. The fixed one-second sleep is
        ' the only gap the batch gets before the later steps run.
        Process.Start(myProcessStart)
        System.Threading.Thread.Sleep(1000)

        InitializeGoogleApi()
        Dim backupFolder As String

        ' Both the SQL Express instance and the SQL writer service are stopped so that the
        ' .mdf/.ldf files can be added to the archive. WaitForStatus has no timeout and blocks
        ' until each service reports Stopped.
        Dim SQLservice = New System.ServiceProcess.ServiceController("MSSQL$SQLEXPRESS")
        Dim SQLWriter = New System.ServiceProcess.ServiceController("SQLWriter")
        'stop sql service before taking backup
        If Not SQLservice.Status.Equals(ServiceProcess.ServiceControllerStatus.Stopped) And Not SQLservice.Status.Equals(ServiceProcess.ServiceControllerStatus.StopPending) Then
            SQLservice.Stop()
        End If
        If Not SQLWriter.Status.Equals(ServiceProcess.ServiceControllerStatus.Stopped) And Not SQLWriter.Status.Equals(ServiceProcess.ServiceControllerStatus.StopPending) Then
            SQLWriter.Stop()
        End If
        SQLservice.WaitForStatus(ServiceProcess.ServiceControllerStatus.Stopped)
        SQLWriter.WaitForStatus(ServiceProcess.ServiceControllerStatus.Stopped)


        ' The backup folder is chosen by fallback. It is Backups under ApplicationFolder when that
        ' is set, otherwise Backups under the fixed install directory if it exists, otherwise a
        ' folder on the root of C:.
        If ApplicationFolder IsNot Nothing Then
            If Not ApplicationFolder = "" Then
                If Not My.Computer.FileSystem.DirectoryExists(ApplicationFolder & "\Backups\") Then My.Computer.FileSystem.CreateDirectory(ApplicationFolder & "\Backups\")
                backupFolder = ApplicationFolder & "\Backups\"
            End If
        End If
        If backupFolder Is Nothing Then
            If My.Computer.FileSystem.DirectoryExists("C:\Program Files\SoltaLin Group\RhinoFab") Then
                If Not My.Computer.FileSystem.DirectoryExists("C:\Program Files\SoltaLin Group\RhinoFab\Backups\") Then My.Computer.FileSystem.CreateDirectory("C:\Program Files\SoltaLin Group\RhinoFab\Backups\")
                backupFolder = "C:\Program Files\SoltaLin Group\RhinoFab\Backups\"
            Else
                If Not My.Computer.FileSystem.DirectoryExists("C:\RhinoDB Backups\") Then My.Computer.FileSystem.CreateDirectory("C:\RhinoDB Backups\")
                backupFolder = "C:\RhinoDB Backups\"
            End If
        End If

        frmProgress1.lblMessageLabel.Text = "Compressing Databases...."
        ' The archive name comes from the current time. Slashes become hyphens and colons become a
        ' colon-like character, because ':' is not allowed in Windows file names.
        Dim _file As String = backupFolder & "RhinoDB " & Now.ToString.Replace("/", "-").Replace(":", "꞉") & ".zip"
        Dim myZip As New C1.C1Zip.C1ZipFile()
        myZip.Create(_file)

        ' When both databases exist, only the one with the later LastWriteTime is archived
        ' together with its log file. If neither exists, the archive stays empty and is still
        ' uploaded.
        If My.Computer.FileSystem.FileExists("C:\RhinoDB\RhinoFab.mdf") And My.Computer.FileSystem.FileExists("C:\RhinoDB\Rhino1100.mdf") Then
            If My.Computer.FileSystem.GetFileInfo("C:\RhinoDB\RhinoFab.mdf").LastWriteTime > My.Computer.FileSystem.GetFileInfo("C:\RhinoDB\Rhino1100.mdf").LastWriteTime Then
                myZip.Entries.Add("C:\RhinoDB\RhinoFab.mdf")
                myZip.Entries.Add("C:\RhinoDB\RhinoFab_log.ldf")
            Else
                myZip.Entries.Add("C:\RhinoDB\Rhino1100.mdf")
                myZip.Entries.Add("C:\RhinoDB\Rhino1100_log.ldf")
            End If
        ElseIf My.Computer.FileSystem.FileExists("C:\RhinoDB\RhinoFab.mdf") And My.Computer.FileSystem.FileExists("C:\RhinoDB\Rhino1100.mdf") = False Then
            myZip.Entries.Add("C:\RhinoDB\RhinoFab.mdf")
            myZip.Entries.Add("C:\RhinoDB\RhinoFab_log.ldf")
        ElseIf My.Computer.FileSystem.FileExists("C:\RhinoDB\RhinoFab.mdf") = False And My.Computer.FileSystem.FileExists("C:\RhinoDB\Rhino1100.mdf") Then
            myZip.Entries.Add("C:\RhinoDB\Rhino1100.mdf")
            myZip.Entries.Add("C:\RhinoDB\Rhino1100_log.ldf")
        End If

        frmProgress1.lblMessageLabel.Text = "Uploading Databases...."
        ' The upload runs while the services are still stopped, so the database is offline for the
        ' whole transfer.
        UploadZipFile(_file, UMID)

        frmProgress1.lblMessageLabel.Text = "Restarting SQL Service...."

        SQLservice.Start()
        SQLWriter.Start()

        ' ServiceController caches Status, so each loop pass calls Refresh and polls every 100 ms
        ' until the service reports Running.
        While Not SQLservice.Status.Equals(ServiceProcess.ServiceControllerStatus.Running)
            System.Threading.Thread.Sleep(100)
            SQLservice.Refresh()
        End While
        While Not SQLWriter.Status.Equals(ServiceProcess.ServiceControllerStatus.Running)
            System.Threading.Thread.Sleep(100)
            SQLWriter.Refresh()
        End While

        Exit Sub

ErrHandle:
        ' On a file-locked error the code sleeps 500 ms and retries the same statement with
        ' Resume, repeating for as long as the error recurs. Errors whose text names an
        ' application are skipped silently. Any other error is shown and execution continues with
        ' the next statement.
        If Err.Description.Contains("being used by another process") Then System.Threading.Thread.Sleep(500) : Resume
        If Err.Description.ToUpper.Contains("RHINOFAB") Then Resume Next
        If Err.Description.ToUpper.Contains("GASKETMACHINE") Then Resume Next
        If ApplicationName IsNot Nothing Then
            If Err.Description.ToUpper.Contains(ApplicationName.ToUpper) Then Resume Next
        End If

        MsgBox(Err.Description)
        Resume Next

    End Sub

    Public Sub ErrorMessage(Method As String)
        MsgBox("Error in Method: " & Method & vbCrLf)
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' The download percentage is halved before display, so a dlProgress of 60 shows as 30 on
        ' the bar, whose Maximum is 100.
        OverallProgress = modFunctions.dlProgress / 2

        frmProgress1.CurIteration = OverallProgress
        frmProgress1.ProgressBar1.Value = OverallProgress
        frmProgress1.ProgressBar1.Refresh()
    End Sub
End Class
