' Stand-in for the Windows shell's folder objects (Shell32): a folder is a directory or a .zip file.
' CopyHere copies a path (a file or a directory with its contents) into the folder, or extracts an
' item of a zip folder; a zip's items are its top-level files and folders. The work is done at once,
' not in the background.
Public Class Shell

    ' The folder at Path: a directory, or a zip file (which must exist); Nothing when neither.
    Public Function [NameSpace](ByVal Path As Object) As Folder
        Dim Target As String = CStr(Path)
        If Directory.Exists(Target) OrElse File.Exists(Target) Then Return New Folder(Target)
        Return Nothing
    End Function

End Class

Public Class Folder
    Private ReadOnly Location As String

    Friend Sub New(ByVal Path As String)
        Location = Path
    End Sub

    Private ReadOnly Property IsZip As Boolean
        Get
            Return File.Exists(Location)
        End Get
    End Property

    ' Item is a path (a file or a directory, added with its name) or an item of another folder.
    Public Sub CopyHere(ByVal Item As Object, Optional ByVal Options As Object = Nothing)
        Dim Source As FolderItem = TryCast(Item, FolderItem)
        If Source Is Nothing Then Source = New FolderItem(Nothing, CStr(Item))
        If IsZip Then
            Using Zip As ZipArchive = ZipFile.Open(Location, ZipArchiveMode.Update)
                Source.AddTo(Zip, Source.Name)
            End Using
        Else
            Source.CopyTo(Path.Combine(Location, Source.Name))
        End If
    End Sub

    ' The folder's top-level files and folders.
    Public Function Items() As FolderItems
        Dim Result As New FolderItems
        If IsZip Then
            Using Zip As ZipArchive = ZipFile.OpenRead(Location)
                For Each Name As String In Zip.Entries.Select(Function(E) E.FullName.Replace("\", "/").Split("/"c)(0)).Where(Function(N) N <> "").Distinct()
                    Result.Add(New FolderItem(Location, Name))
                Next
            End Using
        Else
            For Each Entry As String In Directory.GetFileSystemEntries(Location)
                Result.Add(New FolderItem(Nothing, Entry))
            Next
        End If
        Return Result
    End Function

End Class

Public Class FolderItems
    Inherits List(Of FolderItem)
End Class

' A file or folder: a path on disk, or an entry (and the entries under it) of the zip file ZipPath.
Public Class FolderItem
    Private ReadOnly ZipPath As String
    Friend ReadOnly Path As String

    Friend Sub New(ByVal ZipPath As String, ByVal Path As String)
        Me.ZipPath = ZipPath
        Me.Path = Path
    End Sub

    Friend ReadOnly Property Name As String
        Get
            Return IO.Path.GetFileName(Path.TrimEnd("\"c, "/"c))
        End Get
    End Property

    ' Writes this item to Target on disk (a directory's contents go below Target).
    Friend Sub CopyTo(ByVal Target As String)
        If ZipPath Is Nothing Then
            If File.Exists(Path) Then
                File.Copy(Path, Target, True)
            Else
                Directory.CreateDirectory(Target)
                For Each Entry As String In Directory.GetFileSystemEntries(Path)
                    Call New FolderItem(Nothing, Entry).CopyTo(IO.Path.Combine(Target, IO.Path.GetFileName(Entry)))
                Next
            End If
            Return
        End If
        Using Zip As ZipArchive = ZipFile.OpenRead(ZipPath)
            For Each Entry As ZipArchiveEntry In Zip.Entries
                Dim EntryName As String = Entry.FullName.Replace("\", "/")
                If EntryName = Path Then
                    Entry.ExtractToFile(Target, True)
                ElseIf EntryName.StartsWith(Path & "/") Then
                    Dim Below As String = IO.Path.Combine(Target, EntryName.Substring(Path.Length + 1))
                    If EntryName.EndsWith("/") Then
                        Directory.CreateDirectory(Below)
                    Else
                        Directory.CreateDirectory(IO.Path.GetDirectoryName(Below))
                        Entry.ExtractToFile(Below, True)
                    End If
                End If
            Next
        End Using
    End Sub

    ' Adds this item (a path on disk) to Zip under EntryName; a directory adds its files below it.
    Friend Sub AddTo(ByVal Zip As ZipArchive, ByVal EntryName As String)
        If File.Exists(Path) Then
            Dim Old As ZipArchiveEntry = Zip.GetEntry(EntryName)
            If Old IsNot Nothing Then Old.Delete()
            Zip.CreateEntryFromFile(Path, EntryName)
        Else
            If Directory.GetFileSystemEntries(Path).Length = 0 Then Zip.CreateEntry(EntryName & "/")
            For Each Entry As String In Directory.GetFileSystemEntries(Path)
                Call New FolderItem(Nothing, Entry).AddTo(Zip, EntryName & "/" & IO.Path.GetFileName(Entry))
            Next
        End If
    End Sub
End Class
