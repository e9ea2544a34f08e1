Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Interop.SmarTeam.SmUtil

' The PDM's part for SmartDocCreator: logs in to the PDM (its stand-in) and calls the SmarTeam class
' as the PDM's events do, on the sample assembly ASM-0001 of 005_SmartDocCreator/db, then the
' Application class's Connect and DisConnect as the viewer's side does. The jobs' windows are
' answered as their user would (Answers). Each step prints its result as the database and the work
' folder show it.
Module Example

    Private Session As SmSession
    Private ReadOnly Smart As New SmartDocCreator.SmarTeam
    Private Work As String

    Sub Main()
        Using Answers As New Answers
            Session = CType(New SmEngine().CreateSession("SmartDocExample"), SmSession)
            If Not Session.UserLogin("admin") Then Throw New Exception("PDM login failed")
            ' The user's work folder: a new one for each run.
            Work = Path.Combine(Path.GetTempPath(), "sdc-example-" & Now.ToString("yyyyMMddHHmmss"))
            Directory.CreateDirectory(Work)
            Session.Config.Value("$Local\Directory Structure\USER_DIR") = Work
            Console.WriteLine("Work folder " & Work & ", COMPOSERZIP=" & Environment.GetEnvironmentVariable("COMPOSERZIP"))
            Dim Util As SmSessionUtil = Session.GetService("SmUtil.SmSessionUtil")

            ' Before add: the PDM adds a project of its own; the script prepares its files and hands
            ' back where they are, which the PDM writes into the object it adds.
            Dim Empty As ISmObject = Session.ObjectStore.NewObject(Session.MetaInfo.SmClassByName("Composer Project").ClassId)
            Empty.AddAllAttributes()
            Empty.Value("TDM_ID") = "P101"
            Empty.Value("TDM_DESCRIPTION") = "Project without an assembly"
            Dim Given As New SmRecordList
            [Step]("Before add P101", Function() Smart.BeforeAddComposerProject(Session, Records(Empty), Given))
            For Each Name As String In {"DIRECTORY", "FILE_NAME", "FILE_TYPE"}
                Empty.Value(Name) = Given.Value(Name, 0)
            Next
            Empty.InsertEx()
            Show(Empty)

            ' Add: a project for the assembly, with the ID the profile card is given.
            Dim Assembly As ISmObject = Session.ObjectStore.RetrieveObject(501, 9002)
            Answers.ProjectId = "P100"
            [Step]("Add a project for " & Assembly.Value("TDM_ID"), Function() Smart.AddComposerProject(Session, Records(Assembly), New SmRecordList))
            Dim Project As ISmObject = Find("P100")
            Show(Project)

            Dim Housing As ISmObject = Session.ObjectStore.RetrieveObject(501, 9003)
            [Step]("Change the XML document of PRT-0001", Function() Smart.ChangeXMLDocument(Housing, "CATIA"))
            Console.WriteLine("  shared meta: " & String.Join(", ", Meta(Path.Combine(SharedFolder(), "Housing_CATPart.smgXml"))))

            [Step]("Check in", Function() Smart.LifeCycleComposerProject(Session, "CHECKIN", Records(Project), Records(Project), Nothing))
            Show(Project)
            Console.WriteLine("  its file holds: " & String.Join(", ", Entries(Path.Combine(Work, "P100.smgProj"))))

            Dim Target As New SmRecordList
            Target.AddHeader("DIRECTORY", 255, SmDataTypesEnum.smString)
            Target.Value("DIRECTORY", 0) = Path.Combine(Work, "P100-copy")
            [Step]("Copy file to " & Target.Value("DIRECTORY", 0), Function() Smart.LifeCycleComposerProject(Session, "CopyFile", Records(Project), Target, Nothing))
            Console.WriteLine("  copied: " & String.Join(", ", Listing(Target.ValueAsString("DIRECTORY", 0))))

            ' Vault to local: the PDM copies the vault's file into the work folder, the script unpacks it.
            Util.CopyObjectFileFromVaultPermission(Project, Project.Data.ValueAsString("FILE_NAME"), Work, FileModeEnum.fmePublicRW)
            [Step]("Vault to local", Function() Smart.LFVaultToLocal(Session, "", Project.ClassId, Project.ObjectId))
            Show(Project)

            ' Check out: the PDM copies the vault's file and marks the project, the script unpacks it.
            Util.CheckOut(Project)
            [Step]("Check out", Function() Smart.LifeCycleComposerProject(Session, "CHECKOUT", Records(Project), Records(Project), Nothing))
            Show(Project)

            ' Replace selected version: the link to revision A of the impeller, as its row is given.
            Dim Link As New SmRecordList
            Dim Row As New Dictionary(Of String, Integer) From {{"S.CLASS_ID", 501}, {"S.OBJECT_ID", 9004}, {"L.CLASS_ID", 512}, {"L.CLASS_ID1", Project.ClassId}, {"L.OBJECT_ID1", Project.ObjectId}, {"L.CLASS_ID2", 501}, {"L.OBJECT_ID2", 9004}}
            For Each Cell As KeyValuePair(Of String, Integer) In Row
                Link.AddHeader(Cell.Key, 4, SmDataTypesEnum.smDataTypeNumber)
                Link.Value(Cell.Key, 0) = Cell.Value
            Next
            [Step]("Replace the selected version of PRT-0002", Function() Smart.ReplaceSelectedVersion(Session, Link))
            Show(Project)
            [Step]("Refresh by latest", Function() Smart.RefreshByLatest(Project))
            Show(Project)

            [Step]("Save view file", Function() Smart.SaveViewFile(Session, Records(Project)))
            [Step]("Save scene file", Function() Smart.SaveSceneFile(Session, Records(Project)))
            [Step]("Save SMG", Function() Smart.SaveSmgFile(Session, Records(Project)))
            Show(Project)

            [Step]("Approve", Function() Smart.LifeCycleComposerProject(Session, "APPROVE", Records(Project), Records(Project), Nothing))
            Show(Project)

            [Step]("Delete P101", Function() Smart.DeleteComposerProject(Session, Records(Empty)))
            Console.WriteLine("  P101 in the database: " & (Find("P101") IsNot Nothing) & ", its folder: " & Directory.Exists(Path.Combine(Work, "P101")))
            [Step]("Delete P100", Function() Smart.DeleteComposerProject(Session, Records(Project)))
            Console.WriteLine("  P100 in the database: " & (Find("P100") IsNot Nothing) & ", its folder: " & Directory.Exists(Path.Combine(Work, "P100")))

            ' The viewer's side.
            Dim Viewer As New SmartDocCreator.Application
            [Step]("Viewer: connect", Function() Viewer.Connect("admin"))
            [Step]("Viewer: disconnect", Function() Viewer.DisConnect())
            [Step]("Viewer: disconnect again", Function() Viewer.DisConnect())

            For Each Message As String In Answers.Messages
                Console.WriteLine("Message shown: " & Message)
            Next
        End Using
    End Sub

    ' Runs a job and prints what it returns, or the error it ends with.
    Private Sub [Step](ByVal Title As String, ByVal Job As Func(Of Object))
        Try
            Console.WriteLine(Title & ": " & CStr(Job()))
        Catch ex As Exception
            Console.WriteLine(Title & ": failed, " & ex.GetType().Name & ": " & ex.Message)
        End Try
    End Sub

    ' The object's data as the PDM hands an event its records.
    Private Function Records(ByVal Obj As ISmObject) As SmRecordList
        Dim Objs As ISmObjects = Session.ObjectStore.NewObjects
        Objs.Add(Obj)
        Return Objs.Data
    End Function

    Private Function Find(ByVal Id As String) As ISmObject
        Dim Query As ISmQuery = Session.ObjectStore.NewQuery
        Query.QueryDefinition.Roles.Add(502, "F")
        Query.QueryDefinition.Where.Add("", "TDM_ID", "=", Id)
        Query.Run()
        Return Session.ObjectStore.ObjectsFromData(Query.QueryResult).FirstOrDefault()
    End Function

    ' A project as the database holds it (state, file, linked documents and item) and its folder.
    Private Sub Show(ByVal Project As ISmObject)
        Project.Retrieve()
        Dim Linked As IEnumerable(Of String) = Project.RetrieveRelationsAndLinks().Select(Function(C) CStr(C(0).SmClass.Name & ": " & C(1).Value("TDM_ID") & " " & C(1).Value("REVISION")))
        Console.WriteLine("  " & Project.Value("TDM_ID") & ": state " & If(Project.RetrieveDisplayValue("STATE") = "", "(none)", Project.RetrieveDisplayValue("STATE")) & ", file " & Project.Value("DIRECTORY") & "/" & Project.Value("FILE_NAME"))
        Console.WriteLine("  links: " & String.Join(", ", Linked))
        Console.WriteLine("  folder: " & String.Join(", ", Listing(Path.Combine(Work, CStr(Project.Value("TDM_ID"))))))
    End Sub

    Private Function Listing(ByVal Folder As String) As IEnumerable(Of String)
        If Not Directory.Exists(Folder) Then Return {"(none)"}
        Return Directory.GetFiles(Folder, "*", SearchOption.AllDirectories).Select(Function(F) F.Substring(Folder.Length + 1)).OrderBy(Function(F) F)
    End Function

    Private Function Entries(ByVal Zip As String) As IEnumerable(Of String)
        Using Archive As ZipArchive = ZipFile.OpenRead(Zip)
            Return Archive.Entries.Select(Function(E) E.FullName).ToList()
        End Using
    End Function

    Private Function SharedFolder() As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ComposerFiles")
    End Function

    Private Function Meta(ByVal File As String) As IEnumerable(Of String)
        Dim Doc As New XmlDocument
        Doc.Load(File)
        Return Doc.SelectNodes("//*[starts-with(local-name(), 'Meta.')]").Cast(Of XmlElement).Select(Function(E) E.LocalName & "=" & E.GetAttribute("Value") & " (" & E.GetAttribute("ClassId") & "." & E.GetAttribute("ObjectId") & " " & E.GetAttribute("Attribute") & ")")
    End Function

End Module
