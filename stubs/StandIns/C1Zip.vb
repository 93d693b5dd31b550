' Stand-in for ComponentOne's C1.C1Zip, which no registry serves: only the members that AutoUpdate calls,
' doing the work with System.IO.Compression.
Namespace C1.C1Zip
    Public Class C1ZipFile
        Public ReadOnly Entries As New C1ZipEntryCollection

        'Makes a new empty zip on disk.
        Public Sub Create(fileName As String)
            ZipFile.Open(fileName, ZipArchiveMode.Create).Dispose()
            Entries.ZipName = fileName
        End Sub

        Public Sub Open(fileName As String)
            Entries.ZipName = fileName
        End Sub
    End Class

    Public Class C1ZipEntryCollection
        Friend ZipName As String

        'Adds the file to the zip on disk at once, under its file name.
        Public Sub Add(fileName As String)
            Using zip = ZipFile.Open(ZipName, ZipArchiveMode.Update)
                zip.CreateEntryFromFile(fileName, fileName.Substring(fileName.LastIndexOfAny({"\"c, "/"c}) + 1))
            End Using
        End Sub

        'Extracts every entry into the folder, over the files there.
        Public Sub ExtractFolder(folder As String)
            Using zip = ZipFile.OpenRead(ZipName)
                For Each entry In zip.Entries
                    Dim target = Path.Combine(folder, entry.FullName)
                    Directory.CreateDirectory(Path.GetDirectoryName(target))
                    If entry.Name <> "" Then entry.ExtractToFile(target, True)
                Next
            End Using
        End Sub
    End Class
End Namespace
