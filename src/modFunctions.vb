''' <summary>
''' Helpers for the update: downloading a file, backing up and replacing an application's files, and
''' uploading a zip to Google Drive. DownloadFile fetches a link into tempDLLocation, and ExtractZip
''' later unpacks that same path, so it must be set and downloaded first. During the download the
''' two event handlers write dlProgress and report late errors while Form1.Timer1 runs.
''' InitializeGoogleApi fills the shared DriveService that UploadZipFile uses, so it must run first.
''' Every routine catches its own errors and reports them through Form1.ErrorMessage with its name
''' instead of throwing.
''' </summary>
Module modFunctions
    Public tempDLLocation As String
    Public ApplicationName As String
    Public dlProgress As Integer
    Public OverallProgress As Integer
    ''' <summary>
    ''' Stays Nothing until InitializeGoogleApi succeeds.
    ''' </summary>
    Private DriveService As Google.Apis.Drive.v3.DriveService
    ''' <summary>
    ''' Declared WithEvents so the two Handles subs below receive this client's events, and a new
    ''' client replaces it on each DownloadFile call.
    ''' </summary>
    Private WithEvents Downloader As System.Net.WebClient

    Public Function GetAppPath() As String
        Return My.Application.Info.DirectoryPath
    End Function

    Public Function NullCheckStr(value As Object) As String
        ' Nothing becomes an empty string, so callers can concatenate the result without a check.
        If value Is Nothing Then Return ""
        Return value.ToString
    End Function

    Public Sub DownloadFile(link As String)
        On Error GoTo ErrHandle
        Downloader = New System.Net.WebClient()
        ' The timer runs only while the download is in progress, and it is switched off on both
        ' the normal and the error exit.
        Form1.Timer1.Enabled = True
        Downloader.DownloadFileAsync(New Uri(link), tempDLLocation)
        ' DownloadFileAsync returns at once, so this loop blocks the caller until the transfer
        ' ends, and DoEvents lets the progress and completion events run meanwhile.
        While Downloader.IsBusy
            My.Application.DoEvents()
        End While
        Form1.Timer1.Enabled = False
        Exit Sub

ErrHandle:
        Form1.Timer1.Enabled = False
        Form1.ErrorMessage("DownloadFile")
    End Sub

    Private Sub Downloader_DownloadProgressChanged(sender As Object, e As System.Net.DownloadProgressChangedEventArgs) Handles Downloader.DownloadProgressChanged
        ' Holds a whole percentage, for example 50 once half the expected bytes have arrived.
        dlProgress = e.ProgressPercentage
    End Sub

    Private Sub Downloader_DownloadFileCompleted(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs) Handles Downloader.DownloadFileCompleted
        ' Failures during the transfer arrive here rather than in ErrHandle, because
        ' DownloadFileAsync has already returned by then.
        If e.Error IsNot Nothing Then Form1.ErrorMessage("DownloadFile")
    End Sub

    'The backup of the application's files before the update.
    Public Sub ZipFiles(folder As String)
        On Error GoTo ErrHandle
        If Not My.Computer.FileSystem.DirectoryExists(folder & "\Backups\") Then My.Computer.FileSystem.CreateDirectory(folder & "\Backups\")
        Dim myZip As New C1.C1Zip.C1ZipFile()
        ' '/' and ':' from the current date and time become '-' and a colon-like character, since
        ' neither is allowed in a Windows file name; for example 1/2/2020 3:04:05 PM gives
        ' "1-2-2020 3꞉04꞉05 PM.zip".
        myZip.Create(folder & "\Backups\" & Now.ToString.Replace("/", "-").Replace(":", "꞉") & ".zip")
        ' GetFiles lists only the top-level files, so the Backups subfolder and earlier backups
        ' are not zipped again.
        For Each _file In My.Computer.FileSystem.GetFiles(folder)
            myZip.Entries.Add(_file)
        Next
        Exit Sub

ErrHandle:
        Form1.ErrorMessage("ZipFiles")
    End Sub

    Public Sub KillDLLs()
        On Error GoTo ErrHandle
        Kill(Form1.ApplicationFolder & "\*.dll")
        Exit Sub

ErrHandle:
        Form1.ErrorMessage("KillDLLs")
    End Sub

    Public Sub ExtractZip(folder As String)
        On Error GoTo ErrHandle
        Dim myZip As New C1.C1Zip.C1ZipFile()
        myZip.Open(tempDLLocation)
        ' Entry paths recreate their subfolders, and files of the same name are overwritten.
        myZip.Entries.ExtractFolder(folder)
        Exit Sub

ErrHandle:
        Form1.ErrorMessage("ExtractZip")
    End Sub

    Public Sub InitializeGoogleApi()
        On Error GoTo ErrHandle
        Dim initializer As New Google.Apis.Services.BaseClientService.Initializer()
        ' The key file must sit beside the executable, and the scope grants full Drive access.
        initializer.HttpClientInitializer = Google.Apis.Auth.OAuth2.GoogleCredential.FromFile(GetAppPath() & "\GoogleDriveKey.json").CreateScoped(Google.Apis.Drive.v3.DriveService.Scope.Drive)
        initializer.ApplicationName = "AutoUpdate"
        ' The Drive address comes from the DRIVE_BASE_URI environment variable.
        initializer.BaseUri = Environment.GetEnvironmentVariable("DRIVE_BASE_URI")
        DriveService = New Google.Apis.Drive.v3.DriveService(initializer)
        Exit Sub

ErrHandle:
        Form1.ErrorMessage("InitializeGoogleApi")
    End Sub

    'Uploads the zip under a name that carries the computer's id (UMID).
    Public Sub UploadZipFile(_file As String, UMID As String)
        On Error GoTo ErrHandle
        Dim fileMetadata As New Google.Apis.Drive.v3.Data.File()
        ' Takes the text after the last slash or backslash, so "C:\x\RhinoDB 1.zip" with UMID
        ' "PC-42" becomes "PC-42 RhinoDB 1.zip", and a path without separators is used whole.
        fileMetadata.Name = UMID & " " & _file.Substring(_file.LastIndexOfAny({"\"c, "/"c}) + 1)
        Dim stream As New System.IO.FileStream(_file, System.IO.FileMode.Open)
        Dim progress = DriveService.Files.Create(fileMetadata, stream, "application/zip").Upload()
        stream.Close()
        ' Upload reports a failure in its result rather than throwing, so rethrowing sends the
        ' failure to ErrHandle.
        If progress.Exception IsNot Nothing Then Throw progress.Exception
        Exit Sub

ErrHandle:
        Form1.ErrorMessage("UploadZipFile")
    End Sub
End Module
