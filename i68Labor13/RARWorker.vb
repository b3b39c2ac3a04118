''' <summary>
''' Lists and extracts the files of the RAR archive WorkingArchive that lies in SourcePath.
''' </summary>
Public Class RARWorker
    ''' <summary>The program's data folder.</summary>
    Public ProgramPath As String
    Public SourcePath As String
    Public WorkingArchive As String
    ''' <summary>The archive's file entries, as paths inside the archive.</summary>
    Public FileList As New List(Of String)

    ReadOnly Property ArchiveFileName As String
        Get
            Return SourcePath & "\" & WorkingArchive
        End Get
    End Property

    ''' <summary>Fills FileList; throws when the archive cannot be read.</summary>
    Public Sub ShowFileList()
        FileList.Clear()
        Using archive = RarArchive.Open(ArchiveFileName)
            FileList.AddRange(archive.Entries.Where(Function(entry) Not entry.IsDirectory).Select(Function(entry) entry.Key))
        End Using
    End Sub

    ''' <summary>
    ''' Extracts every entry under SourcePath, keeping its folders. A damaged archive stops the
    ''' extraction without an error: the entries it could not give are then missing.
    ''' </summary>
    Public Sub ExtractFiles()
        Try
            Using archive = RarArchive.Open(ArchiveFileName)
                For Each entry In archive.Entries.Where(Function(archiveEntry) Not archiveEntry.IsDirectory)
                    entry.WriteToDirectory(SourcePath, New ExtractionOptions With {.ExtractFullPath = True, .Overwrite = True})
                Next
            End Using
        Catch ex As Exception
        End Try
    End Sub
End Class
