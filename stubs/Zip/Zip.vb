' Stand-in for the command-line zip program that the environment variable COMPOSERZIP names. It
' takes an archiver's command line and does the work with System.IO.Compression:
'   /a <zip> <files>                adds the files to the zip (made when missing) under their names;
'   /m /r /p <zip> <patterns>       /m deletes what was added, /r takes the folders below the pattern's
'                                   folder too, /p names the entries by their path below that folder;
'   /e /d /o <zip> /p<folder>       extracts into the folder, /d with the entries' folders, /o over
'                                   files that are there.
' Paths may be written with backslashes; an argument that names no file adds nothing. The exit code is
' 0, or 1 with the reason on the error output.
Module Zip

    Function Main(ByVal Args() As String) As Integer
        Try
            Dim Switches As New List(Of String), Rest As New List(Of String)
            For Each A As String In Args
                If Rest.Count = 0 AndAlso A.Length = 2 AndAlso A.StartsWith("/") Then Switches.Add(A.ToLower()) Else Rest.Add(A)
            Next
            Dim Archive As String = Local(Rest(0))
            If Switches.Contains("/e") Then
                Dim Target As String = Rest.Skip(1).Where(Function(A) A.StartsWith("/p")).Select(Function(A) Local(A.Substring(2))).DefaultIfEmpty(Directory.GetCurrentDirectory()).First()
                Extract(Archive, Target, Switches.Contains("/d"), Switches.Contains("/o"))
            Else
                Add(Archive, Rest.Skip(1), Switches.Contains("/r"), Switches.Contains("/p"), Switches.Contains("/m"))
            End If
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function

    Private Function Local(ByVal Name As String) As String
        Return Name.Replace("\", "/")
    End Function

    Private Sub Add(ByVal Archive As String, ByVal Specs As IEnumerable(Of String), ByVal Recurse As Boolean, ByVal Paths As Boolean, ByVal Move As Boolean)
        Dim Files As New List(Of KeyValuePair(Of String, String))
        For Each Spec As String In Specs.Select(AddressOf Local)
            Dim Folder As String = Path.GetDirectoryName(Spec)
            If Folder = "" Then Folder = "."
            If Not Directory.Exists(Folder) Then Continue For
            For Each F As String In Directory.GetFiles(Folder, Path.GetFileName(Spec), If(Recurse, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly))
                Files.Add(New KeyValuePair(Of String, String)(F, If(Paths, F.Substring(Folder.Length).TrimStart("/"c), Path.GetFileName(F))))
            Next
        Next
        Using Zip As ZipArchive = ZipFile.Open(Archive, ZipArchiveMode.Update)
            For Each F As KeyValuePair(Of String, String) In Files
                Dim Old As ZipArchiveEntry = Zip.GetEntry(F.Value)
                If Old IsNot Nothing Then Old.Delete()
                Zip.CreateEntryFromFile(F.Key, F.Value)
            Next
        End Using
        If Move Then Files.ForEach(Sub(F) File.Delete(F.Key))
    End Sub

    Private Sub Extract(ByVal Archive As String, ByVal Target As String, ByVal Folders As Boolean, ByVal Overwrite As Boolean)
        Using Zip As ZipArchive = ZipFile.OpenRead(Archive)
            For Each Entry As ZipArchiveEntry In Zip.Entries
                Dim Name As String = Local(Entry.FullName)
                If Not Folders Then Name = Path.GetFileName(Name)
                If Name = "" OrElse Name.EndsWith("/") Then Continue For
                Dim Destination As String = Path.Combine(Target, Name)
                Directory.CreateDirectory(Path.GetDirectoryName(Destination))
                If Overwrite OrElse Not File.Exists(Destination) Then Entry.ExtractToFile(Destination, True)
            Next
        End Using
    End Sub

End Module
