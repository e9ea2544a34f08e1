Imports SmarTeam.Std.Interop.SmarTeam.SmApplic

''' <summary>
''' Copies Composer files into working folders: an object's converted files from the shared Composer
''' folder into its project's folder, and the files of a product into a folder beside the open
''' document.
''' </summary>
Public Class cFileManager
    Private ReadOnly MySettings As Settings

    Public Sub New(ByVal TheSettings As Settings)
        MySettings = TheSettings
    End Sub

    ''' <summary>
    ''' Copies &lt;name&gt;_&lt;ext&gt;.smgXml of RefFile (unless OnlyGeom) and its .smgGeom (when Geom
    ''' or OnlyGeom) from the shared folder into &lt;work folder&gt;\ProjectId; VersionBased takes the
    ''' object's version copies (&lt;class&gt;.&lt;object&gt;.&lt;name&gt;...). False when a file is
    ''' missing.
    ''' </summary>
    Public Function CopyFileToWorking(ByVal RefFile As String, ByVal ProjectId As String, ByVal Obj As ISmObject, ByVal VersionBased As Boolean, ByVal OnlyGeom As Boolean, ByVal Geom As Boolean) As Boolean
        Dim Name As String = IO.Path.GetFileNameWithoutExtension(RefFile) & Replace(IO.Path.GetExtension(RefFile), ".", "_")
        Dim Source As String = If(VersionBased, Obj.ClassId & "." & Obj.ObjectId & "." & Name, Name)
        Dim Target As String = IO.Path.Combine(New FunctionPool().GetWorkDir(Obj.ObjectStore.Session), ProjectId)
        IO.Directory.CreateDirectory(Target)
        Dim Copied As Boolean = True
        If Not OnlyGeom Then Copied = CopyShared(Source & ".smgXml", IO.Path.Combine(Target, Name & ".smgXml"))
        If Geom Or OnlyGeom Then Copied = CopyShared(Source & ".smgGeom", IO.Path.Combine(Target, Name & ".smgGeom")) And Copied
        Return Copied
    End Function

    Private Function CopyShared(ByVal Name As String, ByVal Target As String) As Boolean
        Dim Source As String = IO.Path.Combine(MySettings.ComposerGeomFilesLocation, Name)
        If Not IO.File.Exists(Source) Then Return False
        IO.File.Copy(Source, Target, True)
        Return True
    End Function

    ''' <summary>
    ''' Copies each file, and the .smgGeom beside it, into TargetDir: the file of that name in the
    ''' shared Composer folder where there is one, else the file itself. Overwrite replaces files
    ''' already in TargetDir. Returns the first file's copy, the product to insert.
    ''' </summary>
    Public Function CopyFilesToWorking(ByVal Files As Collection, ByVal TargetDir As String, ByVal Overwrite As Boolean) As String
        IO.Directory.CreateDirectory(TargetDir)
        Dim First As String = ""
        For Each File As String In Files
            Dim Target As String = IO.Path.Combine(TargetDir, IO.Path.GetFileName(File))
            If First = "" Then First = Target
            CopyOne(File, Target, Overwrite)
            CopyOne(IO.Path.ChangeExtension(File, ".smgGeom"), IO.Path.ChangeExtension(Target, ".smgGeom"), Overwrite)
        Next
        Return First
    End Function

    Private Sub CopyOne(ByVal File As String, ByVal Target As String, ByVal Overwrite As Boolean)
        Dim Source As String = IO.Path.Combine(MySettings.ComposerGeomFilesLocation, IO.Path.GetFileName(File))
        If Not IO.File.Exists(Source) Then Source = File
        If Not IO.File.Exists(Source) Then Return
        If IO.Path.GetFullPath(Source) = IO.Path.GetFullPath(Target) Then Return
        If Overwrite OrElse Not IO.File.Exists(Target) Then IO.File.Copy(Source, Target, True)
    End Sub
End Class
