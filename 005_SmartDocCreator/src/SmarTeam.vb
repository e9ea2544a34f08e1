' Connects the SmarTeam data store with 3DVIA Composer and is exposed to COM. It creates Composer
' Project objects from an assembly or an item and builds their working folder from templates. It
' links those projects to CAD documents and their children, and runs lifecycle, refresh and
' metadata updates. It also serves commands started inside Composer, such as open, save, check in,
' insert product and show structure. Entry points load the shared MySettings from a session, and
' the Composer-side entries rely on the global GSession; many exit paths call
' TheLicense.UnReleaseLUM. The file layout is `<workdir>\<ID>.smgProj` plus a folder
' `<workdir>\<ID>` holding the .smgXml, .smgSce and .smgView files, with geometry copied from
' ComposerGeomFilesLocation under names built from the CAD reference file name with its dot turned
' into an underscore.
Imports System.Runtime.InteropServices
Imports System.Xml
Imports SmarTeam.Std.Interop.SmarTeam

''' <summary>
''' The ComClass attribute takes its class, interface and events identifiers from the three
''' constants below, so COM clients bind to the public members through those fixed values; changing
''' any of them changes the registered identity.
''' </summary>
<ComClass(SmarTeam.ClassId, SmarTeam.InterfaceId, SmarTeam.EventsId)> Public Class SmarTeam

#Region "COM GUIDs"
    ''' <summary>
    ''' The three identifiers must stay constant between builds for existing COM registrations and
    ''' clients to keep resolving this class.
    ''' </summary>
    Public Const ClassId As String = "3a89ae12-80cf-4bca-9d51-1ad36ea5d0ae"
    Public Const InterfaceId As String = "bca6c77e-f95a-4903-bd30-d911a9771853"
    Public Const EventsId As String = "451b631d-c779-4f4f-a0df-3c63d3f53fc9"
#End Region

    Private LastDone As String = ""
    ''' <summary>
    ''' Set at the end of AddComposerProject to the newly created project, and read by
    ''' AddComposerProjectFromComposer to build the path it opens in Composer, so that method only
    ''' works after a successful AddComposerProject call on the same instance.
    ''' </summary>
    Private LastProject As SmApplic.ISmObject
    ''' <summary>
    ''' Filled by Connect from GSession; GetNLSString reads its DefaultLanguage, so that method
    ''' needs Connect to have run first.
    ''' </summary>
    Public TheSession As SmApplic.SmSession
    Public ErrorCol As New Collection
    ''' <summary>
    ''' Shared settings object that most methods replace with a fresh Settings and Load, while
    ''' several others create it only when it is still Nothing and reuse whatever an earlier call
    ''' loaded.
    ''' </summary>
    Private MySettings As Settings
    ''' <summary>
    ''' Written by CopyDataToProject, ChangeXMLDocument and CopyVersionFiles; CopyVersionFiles puts
    ''' it into its error text.
    ''' </summary>
    Private FuncName As String

#Region "ConstDeclaration"
    ''' <summary>
    ''' Values of the STATE attribute as this class compares them: 0 new, 1 checked in, 2 checked
    ''' out, 3 released, 4 obsolete; OpenComposerProject uses the same numbers as literals.
    ''' </summary>
    Private Const CNEW As Short = 0
    Private Const CCHECKIN As Short = 1
    Private Const CRELEASED As Short = 3
    Private Const COBSOLETE As Short = 4
    Private Const CCHECKOUT As Short = 2

    ''' <summary>
    ''' Class names resolved through MetaInfo.SmClassByName; clsComposerProject and ftProject hold
    ''' the same text, so ftProject serves both as a class name and as the unique name of the
    ''' FILE_TYPE lookup entry.
    ''' </summary>
    Private Const clsComposerProject As String = "Composer Project"
    Private Const clsSpecification As String = "Specification dependency Link"

    ''' <summary>
    ''' Attribute names read and written on project and document records.
    ''' </summary>
    Private Const attrClass As String = "CLASS_ID"
    Private Const attrDirectory As String = "DIRECTORY"
    Private Const attrFileName As String = "FILE_NAME"
    Private Const attrFileType As String = "FILE_TYPE"
    Private Const attrRefFileName As String = "CAD_REF_FILE_NAME"
    Private Const attrState As String = "STATE"
    ''' <summary>
    ''' Lookup names: ftProduct is compared with the FILE_TYPE lookup name when filtering linked
    ''' products, and ftProject picks the lookup id written into a new project's FILE_TYPE.
    ''' </summary>
    Private Const ftProduct As String = "CATProduct"
    Private Const ftProject As String = "Composer Project"

    ''' <summary>
    ''' Operation names matched in LifeCycleComposerProject; operCheckIn and operCheckOut are also
    ''' passed to FunctionPool.LifeCycleOperation.
    ''' </summary>
    Private Const operCheckIn As String = "CHECKIN"
    Private Const operRelease As String = "APPROVE"
    Private Const operCheckOut As String = "CHECKOUT"
    Private Const operCopyFile As String = "CopyFile"
    Private Const operNewRelease As String = "NEWRELEASE"

#End Region

    ''' <summary>
    ''' Only writes a start line to the log; settings and session are attached later by each entry
    ''' point.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        WriteLog(" 3DSmartDocCreator started")
    End Sub

    ''' <summary>
    ''' Composer-side creation path: load settings, let the user pick an assembly, hand it to
    ''' AddComposerProject without the open question, then open the new project file in Composer.
    ''' Returns the opened path, or "" when settings fail, the selection is cancelled or creation
    ''' fails.
    ''' </summary>
    Public Function AddComposerProjectFromComposer(ByVal Composer As DS3DVIAComposer.Application) As String
        Dim fTempstring As String
        MySettings = New Settings
        ' Settings must be loaded before SelectAssemblyFromSmarTeam, which reads
        ' MySettings.AssemblyClass and GSession.
        If Not MySettings.Load(GSession) Then
            TheLicense.UnReleaseLUM()
            Return ""
        End If
        WriteLog("Selecting Assembly...")
        Dim Assy As SmApplic.ISmObject = SelectAssemblyFromSmarTeam()
        Dim ass As Boolean
        If Assy IsNot Nothing Then
            ' Wrapping the selected object in a new objects collection gives a record list whose
            ' first record is the assembly, the shape AddComposerProject reads through
            ' GetRecord(0); ThirdRec is passed as Nothing because AddComposerProject reads it only
            ' when no new project object exists.
            Dim objs As SmApplic.ISmObjects = GSession.ObjectStore.NewObjects
            objs.Add(Assy)
            WriteLog("Adding Assembly...")
            ass = AddComposerProject(GSession, objs.Data, Nothing, False)
        End If

        Dim tut = ""
        ' ass stays False when the dialog was cancelled, so tut remains "" and Composer is not
        ' asked to open anything. For DIRECTORY "C:\Work" and FILE_NAME "P100.smgProj" the opened
        ' path is "C:\Work\P100.smgProj".
        If ass Then
            Dim filename As String
            Dim dir As String
            filename = LastProject.Value(attrFileName)
            dir = LastProject.Value(attrDirectory)
            tut = IO.Path.Combine(dir, filename)
            Composer.Open(tut)
        End If
        Return tut
    End Function

    ''' <summary>
    ''' Builds a complete Composer project from the first record of FirstRec, which must be of the
    ''' assembly class or the item class named in settings. The work runs in order: pick the source
    ''' assembly, create the new object, show the save-as dialog, copy mapped attributes, show the
    ''' profile card until an ID exists, let the user pick templates, write the .smgProj and .smgXml
    ''' files, insert the object, then link it to desktop, parent and assembly. Returns True on
    ''' success and False on cancel or failure; exceptions thrown in the source selection and after
    ''' the template dialog reach the caller.
    ''' </summary>
    Public Function AddComposerProject(ByVal Session As SmApplic.SmSession, ByVal FirstRec As SmRecList.ISmRecordList, ByVal ThirdRec As SmRecList.ISmRecordList, Optional ByVal DoOpenQuestion As Boolean = True) As Boolean
        'The Function creates a new empty composer project and adds it to SmarTeam
        'To open the project composer must be set up such that on open it asks 
        '   what product or assembly should be opened
        'So the selection of the assembly before saving the project is not necessary
        Dim FileType As Short, LinkedProd As Boolean
        Dim item As SmApplic.ISmObject
        Dim assembly As SmApplic.ISmObject = Nothing
        Dim CompFilename As String, ProjectName As String
        Dim Project As String = ""
        Dim AddedProject As SmApplic.ISmObject = Nothing
        Dim rec As SmRecList.ISmRecord
        Dim SaveAs As SmGUISrv.ISmSaveAsDialog
        Dim ConfirmBehavior As SmApplic.ISmBehavior
        Dim clslnkCollection As SmApplic.ISmClasses
        Dim clslnk As SmApplic.ISmClass
        Dim selection As SelectSceneAndView
        Dim dielocation As Point = Nothing
        Dim InsertDirectory As String
        Dim Errmsg As String
        Dim DestinationFolder As String
        Dim IntegrationStore As SmIntegrationTools.SmIntegrationGUIStore
        Dim Treeobjs As SmApplic.ISmCompositeObjects = Nothing

        Dim isintfac As SmIntegrationTools.SmIntegrationStore
        ' The integration GUI store obtained here is used later for OpenObjectForAdd, the profile
        ' card that must supply the project ID.
        isintfac = Session.GetService("SmIntegrationTool.SmIntegrationStore")
        IntegrationStore = isintfac.GetIntegrationGUIStore

        ' Settings are reloaded on every call, so class ids, mappers and template paths reflect
        ' the current configuration.
        MySettings = New Settings
        If Not MySettings.Load(Session) Then
            TheLicense.UnReleaseLUM()
            Return False
        End If
        '******************************************
        '1. Get Source
        '
        WriteLog("Function AddComposerProject...")
        ' FileType is the lookup class referenced by the FILE_TYPE attribute of the Composer
        ' Project class; it is needed both to read lookup names of linked products and to find the
        ' id of the "Composer Project" entry.
        FileType = Session.MetaInfo.SmClassByName(clsComposerProject).Attributes.ItemByName(attrFileType).ReferencedClassId
        item = Nothing
        ProjectName = ""
        Dim NewComposerProject As SmApplic.ISmObject = Nothing
        ' rec starts as the input record but both successful branches below replace it with the
        ' new project's record, so the DIRECTORY, FILE_NAME and FILE_TYPE writes further down land
        ' on the new project.
        rec = FirstRec.GetRecord(0)
        WriteLog("Evaluating selected Object: " & Session.MetaInfo.SmClass(FirstRec.ValueAsSmallInt(attrClass, 0)).Name)
        ' Branch values come from settings rather than constants, so the match depends on the
        ' configured class names; a class that matches neither throws "Invalid class." without any
        ' handler here.
        Select Case Session.MetaInfo.SmClass(FirstRec.ValueAsSmallInt(attrClass, 0)).Name

            Case MySettings.AssemblyClass.Name
                WriteLog("adding Assembly..")
                Errmsg = "Composer Project initialization failed"
                'Input is assembly -> get first item in related class and start empty project to insert item
                assembly = Session.ObjectStore.ObjectFromData(FirstRec.GetRecord(0), True)
                With assembly
                    .Retrieve()

                End With
                ' AddAllAttributes followed by SetDefaultValues gives the new record a header for
                ' every attribute, so the later writes by attribute name find their columns.
                NewComposerProject = Session.ObjectStore.NewObject(Session.MetaInfo.SmClassByName(clsComposerProject).ClassId)
                NewComposerProject.AddAllAttributes()
                NewComposerProject.SetDefaultValues()
                rec = NewComposerProject.Data
                ' LinkedProd is set only in the assembly branch; it gates attribute mapping, the
                ' geometry copy from the vault and LinkAssemblyToProject.
                LinkedProd = True
                '
            Case MySettings.ItemClass.Name
                Errmsg = "Item initialization failed"
                WriteLog("adding Item..")
                ' Item branch: the item is kept and the single CATIA product linked to it through
                ' the specification link becomes the assembly.
                item = Session.ObjectStore.ObjectFromData(FirstRec.GetRecord(0), False)
                Dim oClass As SmApplic.ISmClass
                Dim oQuery As SmApplic.ISmQueryDefinition
                Dim relObjects As SmApplic.ISmObjects
                oClass = Session.MetaInfo.SmClassByName(clsSpecification) 'Context

                'based on linkage direction select 
                oQuery = Session.ObjectStore.NewQueryDefinition
                ' Role "S" is the assembly class and role "L" the specification link class;
                ' FILE_TYPE is selected on the S side so each result carries a lookup id to test.
                oQuery.Roles.Add(MySettings.AssemblyClass.ClassId, "S")
                oQuery.Roles.Add(oClass.ClassId, "L")
                '-------------------------------------
                oQuery.Select.Add(attrFileType, "S")

                'Retrieve assembly
                relObjects = item.RetrieveRelations(oQuery)
                ' Walks backwards so that Remove(i) never shifts an index still to be visited;
                ' with three results, removing index 2 and then index 1 leaves index 0 valid.
                ' Entries whose FILE_TYPE lookup name differs from "CATProduct" are dropped.
                For i = relObjects.Count - 1 To 0 Step -1
                    'The retrieval of FILE_TYPE has no validity - the specification has no attribute
                    '   It is used as store for the query, and may contain property or entity
                    '   so we remove all those objects which are not product for precaution
                    If Session.ObjectStore.GetSmLookUp(FileType, relObjects(i).Data.ValueAsInteger(attrFileType)).Name <> ftProduct Then
                        relObjects.Remove(i)
                    End If
                Next
                ' Exactly one linked product must remain: none or more than one throws, and
                ' neither exception is caught in this method.
                If relObjects.Count = 0 Then
                    Dim Exc As Exception = New Exception("No linked CATIA Products found.")
                    Throw Exc
                End If

                If relObjects.Count > 1 Then
                    Dim Exc As Exception = New Exception("Multiple linked CATIA Products found.")
                    Throw Exc
                End If
                ' A clone is taken before Retrieve so the full record is loaded into a separate
                ' object rather than the query result entry.
                assembly = relObjects.Item(0).Clone()
                assembly.Retrieve()
                NewComposerProject = Session.ObjectStore.NewObject(Session.MetaInfo.SmClassByName(clsComposerProject).ClassId)
                ' When no object could be created the user is told, the license call is made and
                ' False is returned before any file is touched.
                If NewComposerProject Is Nothing Then
                    Errbox(Session.DefaultLanguage, "ProjectCreation", "Project could not be created")
                    TheLicense.UnReleaseLUM()
                    Return False
                End If

                ' In this branch LinkedProd stays False, so no mapping, geometry copy or assembly
                ' linking happens, but assembly is set and the .smgXml edit below still refers to
                ' it.
                rec = NewComposerProject.Data
                '
            Case Else
                Dim Exc As Exception = New Exception("Invalid class.")
                Throw Exc
        End Select
        'get destination folder
        'create empty object
        WriteLog("Select destination Folder..")
        Dim Funcpool As New FunctionPool
        ' The save-as dialog collects parent, main-class object and desktop choice; only OK or
        ' Ignore continue, and any other result leaves through Exit Function, which returns the
        ' Boolean default False.
        SaveAs = SaveAsDialog(NewComposerProject)

        If SaveAs.ModalResult <> SmGUISrv.ModalResultEnum.smOK And SaveAs.ModalResult <> SmGUISrv.ModalResultEnum.smIgnore Then
            TheLicense.UnReleaseLUM()
            Exit Function
        End If
        ' The outer handler reports any failure during attribute mapping as a general error and
        ' lets creation continue with whatever values were copied.
        Try
            If LinkedProd Then
                Dim mapper As New Collection
                ' If reading the assembly mapper fails, the error is shown and mapper keeps the
                ' empty Collection, so CopyDataToProject copies nothing and returns True.
                Try
                    mapper = MySettings.AssemblyMapper
                Catch ex As Exception
                    Errbox(Session.DefaultLanguage, "MappingErrorAss", "Wrong link Information for Item->", ex)
                End Try
                WriteLog("Copy data to project..")

                ' A mapping failure stops the whole creation and returns False, after
                ' CopyDataToProject has already reported it.
                If Not CopyDataToProject(NewComposerProject, assembly, mapper) Then
                    TheLicense.UnReleaseLUM()
                    Return False
                End If

                'Get target of assembly relation -> the actual Item - if it is there
                Try
                    WriteLog("Getting related Item to Assembly...")
                    ' The item related to the assembly is looked up through the specification,
                    ' document and item class ids; when found, its mapped values overwrite or add
                    ' to the project attributes, and its result is not checked.
                    item = Funcpool.GetItemFromCadObject(assembly, MySettings.SpecificationClId, MySettings.DocumentClId, MySettings.ItemClId)
                    If Not item Is Nothing Then
                        mapper = MySettings.ItemMapper()
                        CopyDataToProject(NewComposerProject, item, mapper)
                    End If
                Catch ex As Exception
                    Errbox(Session.DefaultLanguage, "WrongLinkInfo", "Wrong link Information for Item->", ex)
                End Try
            End If
        Catch Ex As Exception
            Errbox(Session.DefaultLanguage, "GeneralError", "General Error", Ex, MsgBoxStyle.Critical, "-ERR0")
        End Try
        '********************************************

        WriteLog("Show profile card...")
        '******************************************
        'call base window to add compiste object
        'Added to avoid access violation with Cadds
        If Not NewComposerProject Is Nothing Then
            ' The profile card is reopened until the ID attribute holds a value, since that ID
            ' names every file and folder below; closing the card returns False.
            Do While Project = ""
                If Not IntegrationStore.OpenObjectForAdd(NewComposerProject, Nothing) Then
                    TheLicense.UnReleaseLUM()
                    Return False
                End If
                Project = NewComposerProject.Data.ValueAsString(MySettings.IDAttributeName)
            Loop
        End If
        '******************************************
        ProjectName = Project & ".smgProj"
        ' For an ID "P100" the names are "P100.smgProj", "P100\P100.smgXml", "P100\P100.smgSce"
        ' and "P100\P100.smgView", all relative to the working directory; ScenarioRoot receives
        ' the .smgSce path and ViewRoot the .smgView path.
        CompFilename = IO.Path.Combine(Project, Project & ".smgXml")
        Dim ViewFilename As String = IO.Path.Combine(Project, Project & ".smgSce")
        Dim SceneFilename As String = IO.Path.Combine(Project, Project & ".smgView")
        '******************************************
        'Compose file name
        WriteLog("Show View/Scene selection...")
        Try
            ' A dialog that cannot be built ends with False; a dialog the user cancels throws
            ' "Project creation canceled." to the caller instead.
            selection = New SelectSceneAndView(MySettings)
        Catch ex As Exception
            Errbox(Session.DefaultLanguage, "SelectionDialog", "View Selection Dialog could not be created", ex, MsgBoxStyle.Critical, "ERR4")
            TheLicense.UnReleaseLUM()
            Return False
        End Try

        If Not selection.ShowDialog = DialogResult.OK Then
            Throw New Exception("Project creation canceled.")
        End If

        'import template files
        Dim xmlDoc As XmlDocument = New XmlDocument
        Dim workpath As String

        ' The working directory from FunctionPool is the root for the .smgProj file and the
        ' project folder, and becomes the project's DIRECTORY value.
        workpath = Funcpool.GetWorkDir(Session)
        Dim destination As String
        destination = IO.Path.Combine(workpath, ProjectName)
        ' File.Copy without the overwrite flag throws when the target already exists, so a
        ' .smgProj with the same ID already in the working directory stops creation here.
        IO.File.Copy(MySettings.ComposerTemplatePrefix & ".smgProj", destination)
        '******************************************
        'Change xml settings
        'load xml file into structure 
        xmlDoc.Load(destination)
        ' Each setValue call needs exactly one element of that tag in the template; otherwise it
        ' reports an error and leaves that value unchanged.
        setValue(xmlDoc, "ProductRoot", "Value", CompFilename)
        setValue(xmlDoc, "ScenarioRoot", "Value", ViewFilename)
        setValue(xmlDoc, "ViewRoot", "Value", SceneFilename)
        xmlDoc.Save(destination)
        '******************************************

        'create directory
        WriteLog("Create workdirectory : " & IO.Path.Combine(workpath, Project))
        ' CreateDirectory does nothing when the folder already exists, so reusing an existing
        ' project folder is not an error here.
        IO.Directory.CreateDirectory(IO.Path.Combine(workpath, Project))


        '******************************************
        'copy files
        WriteLog("Copy templates..")
        ' Each template argument is either a plain file path or a "library;classid;objectid"
        ' string, handled by CopyTemplateToWork.
        CopyTemplateToWork(Session, selection.ViewTemplate, IO.Path.Combine(workpath, SceneFilename))
        CopyTemplateToWork(Session, selection.SceneTemplate, IO.Path.Combine(workpath, ViewFilename))

        ' The .smgXml template is copied without overwrite, so an existing file of that name
        ' throws.
        IO.File.Copy(MySettings.ComposerTemplatePrefix & ".smgXml", IO.Path.Combine(workpath, CompFilename))

        '******************************************
        'Now change the xml structure - get filename of foreign document
        xmlDoc.Load(IO.Path.Combine(workpath, CompFilename))
        Dim node As XmlNode
        Dim itemFile As String
        Dim Actor As String
        WriteLog("Change xml data...")
        ' Without an assembly the whole CLitAssyGroup element is removed, leaving a project with
        ' no product reference.
        If assembly Is Nothing Then
            node = xmlDoc.GetElementsByTagName("CLitAssyGroup").Item(0)
            node.ParentNode.RemoveChild(node)
        Else
            'check file type and change based on type:
            itemFile = CreateFileName(assembly.Data.ValueAsString(attrRefFileName))
            ' The file name is upper-cased and cut at the first "_ASM", a case-sensitive split;
            ' "Pump_asm_CATProduct.smgXml" becomes "PUMP". Without "_ASM" the whole upper-cased
            ' name is used as the actor name.
            Actor = Split(UCase(itemFile), "_ASM", , vbBinaryCompare)(0)

            ' Both attributes are written into the copied .smgXml before it is saved back over
            ' itself.
            setValue(xmlDoc, "CLitAssyGroup", "IsInstanceOf", itemFile)
            setValue(xmlDoc, "Actor.Name", "Value", Actor)
        End If
        xmlDoc.Save(IO.Path.Combine(workpath, CompFilename))

        '******************************************
        'Now store the new project in SmarTeam
        'Put values in entity for insert in database
        rec.ValueAsString(attrDirectory) = workpath
        ' The project record now points at the .smgProj file in the working directory, and
        ' FILE_TYPE is set to the "Composer Project" lookup id so the object is recognised as a
        ' project file.
        rec.ValueAsString(attrFileName) = ProjectName
        rec.ValueAsInteger(attrFileType) = Session.ObjectStore.GetSmLookUpByUniqueName(FileType, ftProject).Id

        'set new expression for third level relation
        '******************************************
        'Add new Composer Project to SmarTeam
        'since we want to take over any function we need toset specific behavior

        ConfirmBehavior = Session.ObjectStore.DefaultBehavior.Clone
        ' The behavior is a clone, so the confirmation and script settings apply only to the
        ' insert and link calls below and not to the store's default.
        ConfirmBehavior.ConfirmOperations = 2
        'During insert no activation of script!!
        ConfirmBehavior.InvokeScripts = False

        'Insert new project into SmarTeam
        'Commit database
        'save As and Check In
        If Not NewComposerProject Is Nothing Then
            WriteLog("Add new Composer Project to database..")
            ' Insert runs with scripts disabled through the cloned behavior.
            NewComposerProject.InsertEx(ConfirmBehavior)

            If LinkedProd Then
                'This Section is only for the Sbl case with assembly
                'Get item and relation ship to the assembly
                'If no item found create new item with relation to assembly?
                'Copy specific mapped info 
                WriteLog("Copy needed smgxml and smggeom files to working directory...")
                ' Geometry and .smgXml files for the assembly and its children are copied into the
                ' project folder, and the returned tree records are what LinkAssemblyToProject
                ' links.
                Treeobjs = CopyGeomFilesfromVault(assembly, Project)

            End If
        Else
            ' Without a new object, the three file attributes are handed back through ThirdRec so
            ' the caller can apply them to its own record.
            WriteLog("Changing Composer Project data...")

            Dim AttrList As New List(Of String)
            AttrList.Add(attrDirectory)
            AttrList.Add(attrFileName)
            AttrList.Add(attrFileType)
            Dim Rech As SmRecList.ISmRecordListHeader

            For Each sAttr As String In AttrList

                'get probable length
                Rech = rec.Headers.ItemByName(sAttr)
                ' Each header is added with the size and type of the project record's header, so
                ' the caller's record list accepts the same values.
                ThirdRec.AddHeader(Rech.Name, Rech.ValueSize, Rech.ValueType)
                ThirdRec.Value(Rech.Name, 0) = rec.Value(Rech.Name)

            Next
        End If

        WriteLog("linking Composer project....")
        ' The checkbox state comes from the dialog returned earlier; classes that allow top-level
        ' assignment go on the desktop, others get a one-level link to the chosen main-class
        ' object.
        If SaveAs.ControlsProperties.ItemByName("chkAddToDesktop").Checked Then
            If NewComposerProject.SmClass.EnabledTopLevelAssignment Then
                NewComposerProject.AddToDesktopEx(SaveAs.SelectedMainClassObject, 0, ConfirmBehavior)
            Else
                NewComposerProject.LinkOneLevelEx(0, SaveAs.SelectedMainClassObject, Nothing, ConfirmBehavior)
            End If
        End If

        ' A parent chosen in the dialog is linked through the class's default hierarchical link
        ' class.
        If Not SaveAs.SelectedParent Is Nothing Then
            WriteLog("Link to parent...")
            NewComposerProject.LinkToParentEx(NewComposerProject.SmClass.DefaultHierachicalClassId, SaveAs.SelectedParent, Nothing, ConfirmBehavior)
        End If

        ' Linking runs only after insert, because the link calls need a stored project object.
        If LinkedProd Then
            LinkAssemblyToProject(compProject:=NewComposerProject, assembly:=assembly, TreeObjs:=Treeobjs, item:=item)
        End If
        ' Stored for AddComposerProjectFromComposer, which opens this project's file afterwards.
        LastProject = NewComposerProject

        ' With DoOpenQuestion, a Yes answer runs the class's "EDIT" operation on the new project
        ' through the object store.
        If DoOpenQuestion Then
            Dim fopen As String = GetNLSText(Session.DefaultLanguage, "OpenComposer", "Open the new Project in Composer?")
            Dim ans As MsgBoxResult
            ans = MsgBox(fopen, MsgBoxStyle.YesNo, "3DSmartDocCreator")

            If ans = MsgBoxResult.Yes Then
                Dim runop As SmApplic.ISmOperation = Session.MetaInfo.OperationsForClass(NewComposerProject.ClassId, True).ItemByName("EDIT")
                Session.ObjectStore.RunApplicationForObject(NewComposerProject, runop)
            End If

        End If

        TheLicense.UnReleaseLUM()
        Return True
    End Function

    Private Sub SetDialogProps(ByVal Dialog As SmGUISrv.ISmSaveAsDialog)
    End Sub

    ''' <summary>
    ''' Prepares the project files before SmarTeam inserts the record, and passes results back
    ''' through ThirdRec. If FILE_NAME is filled and that file exists, only the ID is set from the
    ''' file name; if FILE_NAME is empty, the full template set is built under the ID and the file
    ''' attributes are reported. If FILE_NAME is filled but the file is missing, nothing changes and
    ''' True is returned.
    ''' </summary>
    Public Function BeforeAddComposerProject(ByVal Session As SmApplic.SmSession, ByVal FirstRec As SmRecList.ISmRecordList, ByVal ThirdRec As SmRecList.ISmRecordList) As Boolean
        'The Function checks if the Project file name already exists.
        'If not, it prepares the project files in the working directory from the templates
        Dim FileType As Short
        Dim item As SmApplic.ISmObject
        Dim CompFilename As String, Project As String
        Dim rec As SmRecList.ISmRecord

        '******************************************
        Dim IntegrationStore As SmIntegrationTools.SmIntegrationGUIStore

        Dim isintfac As SmIntegrationTools.SmIntegrationStore
        isintfac = Session.GetService("SmIntegrationTool.SmIntegrationStore")
        IntegrationStore = isintfac.GetIntegrationGUIStore
        ' An existing settings object is reused but still reloaded, so its values are current.
        If MySettings Is Nothing Then
            MySettings = New Settings
        End If
        If Not MySettings.Load(Session) Then
            TheLicense.UnReleaseLUM()
            Return False
        End If
        '******************************************
        '1. Get Source
        '



        FileType = Session.MetaInfo.SmClassByName(clsComposerProject).Attributes.ItemByName(attrFileType).ReferencedClassId
        Project = ""
        item = Nothing

        Dim NewComposerProject As SmApplic.ISmObject = Nothing
        rec = FirstRec.GetRecord(0)
        '******************************************
        'Get the file name from the query object 
        'check if first entity is there
        Project = rec.ValueAsString(MySettings.IDAttributeName)
        ' CompFilename is the record's FILE_NAME; a non-empty value means the record already
        ' points at a file, as after a copy command.
        Dim NewName As Boolean = True
        CompFilename = rec.ValueAsString(attrFileName)
        If CompFilename <> "" Then 'file name could be defined if this is a copy command or a foreign access
            'Check if original file name exists--> this means that we probably have a copy command
            '       If so use the same name for Project and change if not possible
            'If not the folder is changed but the name may already exist. 
            'In this case a new name must be provided by the user.
            CompFilename = IO.Path.Combine(rec.ValueAsString(attrDirectory), rec.ValueAsString(attrFileName))
            ' Any error while testing the path is swallowed, and the method then continues as if
            ' the file were missing.
            Try
                If IO.File.Exists(CompFilename) Then
                    Dim filenmae As String = IO.Path.GetFileName(CompFilename)
                    ' For "C:\Work\P100.smgProj" the ID passed back is "P100", keeping project
                    ' name and file name equal.
                    Project = IO.Path.GetFileNameWithoutExtension(filenmae)
                    ' The ID header is added with a fixed length of 128 and string type before the
                    ' value is set in record 0.
                    ThirdRec.AddHeader(MySettings.IDAttributeName, 128, SmRecList.SmDataTypesEnum.smString)
                    ThirdRec.Value(MySettings.IDAttributeName, 0) = Project
                    TheLicense.UnReleaseLUM()
                    Return True
                End If
            Catch ex As Exception
            End Try
        Else
            ' CompFilename now holds the project file name, for example "P100.smgProj", rather
            ' than the path tested above.
            CompFilename = Project & ".smgProj"

            Dim CompDoc As String = IO.Path.Combine(Project, Project & ".smgXml")
            Dim ViewFilename As String = IO.Path.Combine(Project, Project & ".smgSce")
            Dim SceneFilename As String = IO.Path.Combine(Project, Project & ".smgView")

            '******************************************
            'Compose file name
            Dim selection As SelectSceneAndView
            Try
                selection = New SelectSceneAndView(MySettings)
            Catch ex As Exception
                Errbox(Session.DefaultLanguage, "SelectionDialog", "View Selection Dialog could not be created;", ex, MsgBoxStyle.Critical, "ERR4")
                TheLicense.UnReleaseLUM()
                Return False
            End Try

            If Not selection.ShowDialog = DialogResult.OK Then
                Throw New Exception("Project creation canceled.")
            End If

            'import template files
            Dim xmlDoc As XmlDocument = New XmlDocument
            Dim workpath As String
            ' Unlike AddComposerProject, the template is loaded directly and saved under the new
            ' name; XmlDocument.Save overwrites an existing file, so a leftover .smgProj is
            ' replaced instead of causing an error.
            xmlDoc.Load(MySettings.ComposerTemplatePrefix & ".smgProj")
            setValue(xmlDoc, "ProductRoot", "Value", CompDoc)
            setValue(xmlDoc, "ScenarioRoot", "Value", ViewFilename)
            setValue(xmlDoc, "ViewRoot", "Value", SceneFilename)
            Dim Funcpool As New FunctionPool
            workpath = Funcpool.GetWorkDir(Session)
            xmlDoc.Save(IO.Path.Combine(workpath, CompFilename))
            '******************************************
            'Create simple data for view file since the object is not inserted 
            'create directory
            IO.Directory.CreateDirectory(IO.Path.Combine(workpath, Project))

            '******************************************
            'copy files
            CopyTemplateToWork(Session, selection.ViewTemplate, IO.Path.Combine(workpath, SceneFilename))
            ' These plain copies use File.Copy without overwrite, so existing template targets in
            ' the project folder throw.
            CopyTemplateToWork(Session, selection.SceneTemplate, IO.Path.Combine(workpath, ViewFilename))

            '******************************************
            'Now change the xml structure - get filename of foreign document
            xmlDoc.Load(MySettings.ComposerTemplatePrefix & ".smgXml")
            Dim node As XmlNode
            ' The assembly group is always removed here, because no assembly is known before the
            ' record is inserted.
            node = xmlDoc.GetElementsByTagName("CLitAssyGroup").Item(0)
            node.ParentNode.RemoveChild(node)
            xmlDoc.Save(IO.Path.Combine(workpath, CompDoc))

            '******************************************
            'Now store the new project in SmarTeam
            'Put values in entity for insert in database
            rec.ValueAsString(attrDirectory) = workpath
            ' The record is given the working directory, the project file name and the "Composer
            ' Project" file type id, and the same three values are copied into ThirdRec below.
            rec.ValueAsString(attrFileName) = CompFilename
            rec.ValueAsInteger(attrFileType) = Session.ObjectStore.GetSmLookUpByUniqueName(FileType, ftProject).Id

            Dim Rech As SmRecList.ISmRecordListHeader

            Dim AttrList As New List(Of String)
            AttrList.Add(attrDirectory)
            AttrList.Add(attrFileName)
            AttrList.Add(attrFileType)
            ' Headers take size and type from the record so the caller's list accepts the values.
            For Each sAttr As String In AttrList

                'get probable length
                Rech = rec.Headers.ItemByName(sAttr)
                ThirdRec.AddHeader(Rech.Name, Rech.ValueSize, Rech.ValueType)
                ThirdRec.Value(Rech.Name, 0) = rec.Value(Rech.Name)
            Next
            '******************************************
        End If
        TheLicense.UnReleaseLUM()
        Return True
    End Function


    ''' <summary>
    ''' Reloads the project, builds the path of its .smgXml from DIRECTORY and the ID attribute, and
    ''' lets MetaProperties write SmarTeam values into it; the result is MetaProperties' result, or
    ''' False when settings cannot load.
    ''' </summary>
    Public Function UpdateMetaInSmgXML(ByVal Proj As SmApplic.ISmObject) As Boolean
        'Purpose: Updates Meta Properties in Composer Project file when the composer project is released
        '    This is done based on a definition file which connects the composer file content
        '       with SmarTeam logic.
        '       The definition file is part of the setup and much be changed 
        '       according to the final SmartTeam structure
        Dim Meta As MetaProperties
        Dim Directory As String, Doc As String
        Dim DocFile As String
        ' The global session is replaced by the project's session, so MetaProperties and later
        ' GSession users work on the same store.
        GSession = Proj.ObjectStore.Session

        MySettings = New Settings
        If Not MySettings.Load(GSession) Then
            TheLicense.UnReleaseLUM()
            Return False
        End If

        'Only main document attributes should be added 
        'This is to avoid to get information from linked active objects
        Proj.Retrieve()

        Directory = Proj.Data.ValueAsString(attrDirectory)
        Doc = Proj.Data.ValueAsString(attrFileName)


        ' The path is built as <Directory>\<ID>\<ID>.smgXml. For example, "C:\Work" and "P100"
        ' give "C:\Work\P100\P100.smgXml".
        DocFile = Directory & "\" & Proj.Data.ValueAsString(MySettings.IDAttributeName) & "\" & Proj.Data.ValueAsString(MySettings.IDAttributeName) & ".smgXml"


        Meta = New MetaProperties(GSession)


        ' Only the .smgXml inside the project folder is updated; the .smgProj itself is not
        ' touched.
        Return Meta.UpdateSmgXmlValuesFromSmarTeam(DocFile)
    End Function

    ''' <summary>
    ''' Uses the existing GSession and loads no settings, so a session must already be active; an
    ''' optional list box receives progress lines, starting with the initialisation message.
    ''' </summary>
    Public Function UpdateFileWithMeta(xmlfilename As String, Optional logBox As ListBox = Nothing) As Boolean
        Dim Meta As New MetaProperties(GSession)
        If logBox IsNot Nothing Then
            logBox.Items.Add("SmartDocCreator Lib initialized")
        End If
        UpdateFileWithMeta = Meta.UpdateSmgXmlValuesFromSmarTeam(xmlfilename, logBox)
    End Function
    ''' <summary>
    ''' Turns a CAD reference file name into the .smgXml name used in the geometry folder.
    ''' "Pump.CATProduct" gives "Pump_CATProduct.smgXml" when that file exists in
    ''' ComposerGeomFilesLocation, otherwise "Pump.smgxml"; MySettings must be loaded.
    ''' </summary>
    Private Function CreateFileName(ByVal value As String) As String
        Dim fn1 As String, fn2 As String, extens As String
        fn1 = IO.Path.GetFileNameWithoutExtension(value)
        fn2 = fn1
        extens = IO.Path.GetExtension(value)
        extens = Replace(extens, ".", "_")
        fn1 = fn1 & extens & ".smgXml"
        ' Dir returns "" when no file matches, which selects the fallback name.
        If Dir(IO.Path.Combine(MySettings.ComposerGeomFilesLocation, fn1)) <> "" Then
            Return fn1
        Else
            Return fn2 & ".smgxml"
        End If

    End Function

    ''' <summary>
    ''' Places a selected template at the target path and returns True whenever it returns; failures
    ''' surface as exceptions. A selection with three or more ";"-separated parts is read as
    ''' library, class id and object id, and anything else is treated as a file path.
    ''' </summary>
    Private Function CopyTemplateToWork(ByVal Session As SmApplic.SmSession, ByVal dlgSelection As String, ByVal workpath As String) As Boolean
        'Cases:
        '   dlgSelection = "Name" -> Means the file is just copied into the working directory
        '   dlgSelection = "Cliplib;Classid;objectid" -> copy file from Clipboard library
        Dim ArIni() As String
        Dim ClassId As Short, objectId As Integer
        ' "Lib;123;4567" splits into three parts (UBound 2) and is fetched as class 123, object
        ' 4567; "a;b" has UBound 1 and goes to the plain File.Copy with the whole string as
        ' source.
        ArIni = Split(dlgSelection, ";")
        Dim obj As SmApplic.ISmObject
        If UBound(ArIni) > 1 Then
            'Clipboard library templates
            ClassId = ArIni(1)
            ' The parts are converted implicitly to numbers, so non-numeric text throws an invalid
            ' cast here.
            objectId = ArIni(2)
            obj = Session.ObjectStore.RetrieveObject(ClassId, objectId)
            Dim funcpool As New FunctionPool
            ' FunctionPool.CopyFile receives the target folder and file name separately, taken
            ' from the full target path.
            funcpool.CopyFile(obj, IO.Path.GetDirectoryName(workpath), IO.Path.GetFileName(workpath))
        Else
            'normal file
            IO.File.Copy(dlgSelection, workpath)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Links the assembly and, optionally, its parent-child relation and the item to the project,
    ''' then relinks every tree child under the document link class. Scripts are off for all these
    ''' link calls, and per-child link errors are ignored so one bad child does not stop the rest.
    ''' Returns True whenever it completes.
    ''' </summary>
    Private Function LinkAssemblyToProject(ByVal compProject As SmApplic.ISmObject, ByVal assembly As SmApplic.ISmObject,
                                           ByVal TreeObjs As SmApplic.ISmCompositeObjects, ByVal item As SmApplic.ISmObject, Optional ByVal ShowProgress As Boolean = True, Optional ByVal LinkToParent As Boolean = True) As Boolean
        'At entry treeobjs contains all data necessary for link - this could be only linkage to assy or 
        'linkage to object, assy and item (is this which is calling me)

        '******************************************
        'Now we add the relationship and therefore we need behavior
        Dim ConfirmBehavior As SmApplic.ISmBehavior
        Dim Session As SmApplic.SmSession
        Dim progress As ProgressBarForm
        Dim text As String

        Session = compProject.ObjectStore.Session
        ' The behavior is cloned so these settings apply only to the link calls here.
        ConfirmBehavior = Session.ObjectStore.DefaultBehavior.Clone
        ConfirmBehavior.ConfirmOperations = 2

        'link assy 
        'During the creation of a new project inside CADDS it is necessary to defer 
        '   activation of scripts until after project insertion
        'Otherwise access violation
        ConfirmBehavior.InvokeScripts = False


        WriteLog("Function LinkAssemblyToProject invoked...")
        'Link 3D model to project
        compProject.LinkOneLevelEx(MySettings.DocLinkClassId, assembly, Nothing, ConfirmBehavior)

        'Link0: Link composer project to parent of model
        If LinkToParent Then compProject.LinkToChildEx(0, assembly, Nothing, ConfirmBehavior)

        'Link1: Link composer project to item 
        If Not item Is Nothing Then compProject.LinkOneLevelEx(MySettings.ItemLinkClassId, item, Nothing, ConfirmBehavior)

        text = GetNLSText(Session.DefaultLanguage, "Link3DToProject", "Linking 3D to Project")
        ' TreeObjs must not be Nothing, since its Count sizes the progress form; callers pass the
        ' tree from CopyGeomFilesfromVault.
        progress = New ProgressBarForm(text, TreeObjs.Count)
        If ShowProgress Then progress.Show()


        '******************************************
        'link all cadds children
        'cadds imports the structure itself - we need to link all children too!
        If TreeObjs.Count > 0 Then
            ConfirmBehavior.ConfirmOperations = 2
            ConfirmBehavior.InvokeScripts = False

            Dim childobj As SmApplic.ISmObject
            Dim classID As Short
            Dim ObjectID As Integer
            ' Starts at record 1, since record 0 is the root, which CopyGeomFilesfromVault reads
            ' with the "F." prefix and which has already been linked as the assembly.
            For i = 1 To TreeObjs.Data.RecordCount - 1
                classID = TreeObjs.Data.ValueAsSmallInt("S.CLASS_ID", i)
                ObjectID = TreeObjs.Data.ValueAsInteger("S.OBJECT_ID", i)
                childobj = Session.ObjectStore.RetrieveObject(classID, ObjectID)
                Try
                    ' Unlinking first means an existing link is replaced rather than duplicated;
                    ' failure of either call for a child is ignored.
                    compProject.UnlinkRelationEx(MySettings.DocLinkClassId, childobj, ConfirmBehavior)
                    compProject.LinkOneLevelEx(MySettings.DocLinkClassId, childobj, Nothing, ConfirmBehavior)
                Catch
                End Try
            Next
            If ShowProgress Then progress.PerformStep()
        End If
        If ShowProgress Then progress.Close()
        Return True
    End Function

    ''' <summary>
    ''' Copies values from the source object into the new project according to mapper entries of the
    ''' form "SOURCE:TARGET". Example: "SRC_A:DST_B" copies attribute SRC_A of the source into
    ''' attribute DST_B of the project. Returns False after reporting the first failure, and values
    ''' copied before it stay in place.
    ''' </summary>
    Private Function CopyDataToProject(ByRef newObject As SmApplic.ISmObject, ByVal ass As SmApplic.ISmObject, ByVal Mapper As Collection) As Boolean
        FuncName = "CopyDataToProject"

        Dim id As Short
        Dim attr As String
        '******************************************
        'Real data copy story
        Dim ArIni() As String 'Clib, classid, objid
        Dim i As Integer
        Dim PropName As String

        Try

            ' An empty mapper copies nothing and returns True.
            If Mapper.Count > 0 Then

                ' VB Collection indexes start at 1, hence 1 To Count.
                For i = 1 To Mapper.Count
                    ' An entry without a colon has no second part and throws, which the handler
                    ' reports as a mapping error.
                    ArIni = Split(Mapper(i), ":")
                    PropName = ArIni(0)
                    attr = ArIni(1)

                    newObject.Value(attr) = ass.Value(PropName)
                Next
            End If

        Catch Ex As Exception
            Errbox(newObject.ObjectStore.Session.DefaultLanguage, "MappingError", "Mapping Error, please Check Long Value in Assembly Mapper", Ex, MsgBoxStyle.Critical, "ERR13")
            Return False
        End Try

        Return True
    End Function


    ''' <summary>
    ''' Copies the Composer geometry files for an assembly tree into a project folder and returns
    ''' the tree it retrieved. The folder is `&lt;workdir&gt;\&lt;identifier&gt;` unless dest names
    ''' a different path. The root prefers the `&lt;name&gt;_&lt;ext&gt;` form, and each child
    ''' copies its .smgXml and, if present, its .smgGeom. A child whose .smgXml copy fails is
    ''' skipped together with its .smgGeom.
    ''' </summary>
    Private Function CopyGeomFilesfromVault(assembly As SmApplic.ISmObject, identifier As String, Optional dest As String = "") As SmApplic.ISmCompositeObjects
        Dim fPath As String
        Dim ext As String
        Dim dstring As String
        Dim GeomName As String

        'First get Children information
        Dim Funcpool As New FunctionPool
        ' The tree carries ID and description, and its record 0 is the root assembly while the
        ' following records are children.
        Dim Treeobjs As SmApplic.ISmCompositeObjects = Funcpool.RetrieveTree(assembly, MySettings.IDAttributeName, MySettings.DescriptionAttributeName, Nothing, Nothing, True)


        Dim Session As SmApplic.SmSession = assembly.ObjectStore.Session
        fPath = Funcpool.GetWorkDir(Session)
        fPath = fPath & "\" & identifier
        Dim singlefile As Boolean 'to avoid displaying of percentage for single file
        If dest <> "" Then
            ' The comparison ignores case: dest "C:\Work\P100" and computed "c:\work\P100" count
            ' as equal and the computed path is kept; a different dest replaces it.
            If UCase(dest) <> UCase(fPath) Then
                fPath = dest 'handling of root document: If document is not Part the Zip file name is 
                'derived from the root document itself since no structure determines the
                ' project name - we take then the file name as project name
            End If
        End If
        '******************************************
        'now we copy also geom file and xml file for every linked child for later writing
        dstring = Treeobjs.Data.ValueAsString("F.CAD_REF_FILE_NAME", 0)
        ' For "Pump.CATProduct", GeomName is "Pump" and dstring becomes "Pump_CATProduct", the two
        ' spellings the checks below look for.
        GeomName = IO.Path.GetFileNameWithoutExtension(dstring)
        ext = IO.Path.GetExtension(dstring)
        ext = Replace(ext, ".", "_")
        dstring = IO.Path.GetFileNameWithoutExtension(dstring) & ext

        ' For the root, "<name>_<ext>.smgXml" is preferred. Only if it is missing are
        ' "<name>.smgXml" and "<name>.smgGeom" copied instead. FileCopy overwrites existing
        ' targets. Each test spells the extension as the copy does, for a file system that minds case.
        If Dir(MySettings.ComposerGeomFilesLocation & "\" & dstring & ".smgXml") <> "" Then
            FileCopy(MySettings.ComposerGeomFilesLocation & "\" & dstring & ".smgXml", fPath & "\" & dstring & ".smgXml")

        Else
            singlefile = True
            If Dir(MySettings.ComposerGeomFilesLocation & "\" & GeomName & ".smgXml") <> "" Then
                FileCopy(MySettings.ComposerGeomFilesLocation & "\" & GeomName & ".smgXml", fPath & "\" & GeomName & ".smgXml")
            End If
            If Dir(MySettings.ComposerGeomFilesLocation & "\" & GeomName & ".smgGeom") <> "" Then
                FileCopy(MySettings.ComposerGeomFilesLocation & "\" & GeomName & ".smgGeom", fPath & "\" & GeomName & ".smgGeom")
            End If

        End If

        ' The underscore-named .smgGeom is copied whenever it exists, whichever .smgXml branch ran
        ' above.
        If Dir(MySettings.ComposerGeomFilesLocation & "\" & dstring & ".smgGeom") <> "" Then
            FileCopy(MySettings.ComposerGeomFilesLocation & "\" & dstring & ".smgGeom", fPath & "\" & dstring & ".smgGeom")
        End If
        singlefile = False
        If Not singlefile Then
            Dim progress As ProgressBarForm
            Dim text As String = GetNLSText(Session.DefaultLanguage, "CopyCompFiles", "Copying Composer files")
            progress = New ProgressBarForm(text, Treeobjs.Data.RecordCount)

            progress.Show()
            ' DoEvents lets the progress form paint while the copy loop keeps the UI thread busy.
            System.Windows.Forms.Application.DoEvents()
            For i = 1 To Treeobjs.Data.RecordCount - 1
                Try
                    ' Children use the "S." prefix; the same dot-to-underscore rule as the root
                    ' builds their names.
                    dstring = Treeobjs.Data.ValueAsString("S.CAD_REF_FILE_NAME", i)
                    ext = IO.Path.GetExtension(dstring)
                    ext = Replace(ext, ".", "_")
                    dstring = IO.Path.GetFileNameWithoutExtension(dstring) & ext

                    ' This copy has no existence check, so a missing .smgXml throws into the
                    ' handler, which also skips the .smgGeom copy for that child.
                    FileCopy(MySettings.ComposerGeomFilesLocation & "\" & dstring & ".smgXml", fPath & "\" & dstring & ".smgXml")
                    If Dir(MySettings.ComposerGeomFilesLocation & "\" & dstring & ".smgGeom") <> "" Then
                        FileCopy(MySettings.ComposerGeomFilesLocation & "\" & dstring & ".smgGeom", fPath & "\" & dstring & ".smgGeom")
                    End If
                Catch Ex As Exception
                End Try
                progress.PerformStep()
                System.Windows.Forms.Application.DoEvents()
            Next
            progress.Close()
        End If
        Return Treeobjs
    End Function


    ''' <summary>
    ''' Deletes the project object with scripts off and, when that succeeds and the stored state is
    ''' new or checked out, removes its working folder and the files in it. Returns True after a
    ''' successful delete and False after a failed one; after an exception the license call runs and
    ''' the method ends with its default value False.
    ''' </summary>
    Public Function DeleteComposerProject(ByVal session As SmApplic.SmSession, ByVal compPrj As SmRecList.ISmRecordList) As Boolean
        'This function receives the entity that was not yet inserted because
        ' Manager closed the window
        'First - get the object from SmarTeam so that we are able to run the delete method
        Dim obj As SmApplic.ISmObject = session.ObjectStore.ObjectFromData(compPrj.GetRecord(0), True)
        ' Retrieve loads the full record, which also supplies STATE, DIRECTORY and FILE_NAME for
        ' the cleanup after the delete.
        With obj
            .Retrieve()
        End With
        'then define a behvious and execute -> this will not lead to a lock
        'Modified on 18.4.08 since the SmarTeam delete canno delete an object twice second call does not delete the files
        Dim ConfirmBehavior As SmApplic.ISmBehavior = session.ObjectStore.DefaultBehavior.Clone
        ConfirmBehavior.InvokeScripts = False
        Try
            If obj.DeleteEx2(ConfirmBehavior) = SmApplic.DatabaseOperationResultEnum.SmOperationSuccess Then
                'Deletion was successful -> delete project folder from working directory
                If obj.Data.ValueAsSmallInt(attrState) = CNEW Or obj.Data.ValueAsSmallInt(attrState) = CCHECKOUT Then

                    ' The folder is the project file path without its extension:
                    ' "C:\Work\P100.smgProj" gives "C:\Work\P100".
                    Dim Directory As String = IO.Path.ChangeExtension(GetPath(obj.Data), Nothing)
                    If IO.Directory.Exists(Directory) Then
                        ' GetFiles lists only the top level, and Directory.Delete without the
                        ' recursive flag throws if subfolders remain; that exception lands in the
                        ' outer handler.
                        Dim files() As String = IO.Directory.GetFiles(Directory)
                        Dim progress As ProgressBarForm
                        Dim text As String = GetNLSText(session.DefaultLanguage, "DeleteCompFiles", "Deleting Composer files")
                        ' One extra step is counted for removing the folder itself after all
                        ' files.
                        progress = New ProgressBarForm(text, files.Length + 1)
                        progress.Show()
                        System.Windows.Forms.Application.DoEvents()

                        For Each file As String In files
                            IO.File.Delete(file)
                            progress.PerformStep()
                            System.Windows.Forms.Application.DoEvents()
                        Next
                        IO.Directory.Delete(Directory)
                        progress.PerformStep()
                        System.Windows.Forms.Application.DoEvents()
                    End If
                End If
                TheLicense.UnReleaseLUM()


                Return True
            Else
                TheLicense.UnReleaseLUM()

                Return False
            End If
        Catch ex As Exception
        End Try
        TheLicense.UnReleaseLUM()

    End Function


    ''' <summary>
    ''' Joins DIRECTORY and FILE_NAME; "C:\Work" and "P100.smgProj" give "C:\Work\P100.smgProj".
    ''' </summary>
    Private Function GetPath(ByVal record As SmRecList.ISmRecord) As String
        Return IO.Path.Combine(record.ValueAsString(attrDirectory), record.ValueAsString(attrFileName))
    End Function

    ''' <summary>
    ''' Routes a lifecycle operation name to the matching LifeCycle method; the lifecycle object is
    ''' built from the session and FirstRec, and SecondRec carries the modifiable attributes. This
    ''' method calls TheLicense.UnReleaseLUM only in the unsupported-operation branch.
    ''' </summary>
    Public Function LifeCycleComposerProject(ByVal Session As SmApplic.SmSession, ByVal Operation As String, ByVal FirstRec As SmRecList.ISmRecordList, ByVal SecondRec As SmRecList.ISmRecordList, ByVal ThirdRec As SmRecList.ISmRecordList) As Boolean
        Dim Lifecycle As New LifeCycle(Session, FirstRec)
        'ByValString 1: Recordlist containing 1 entity with classid and objectid of previous version
        'ByValString 2; recordlist containing attributes of this project which can be modified
        'ByValString 3: Recordlist with everything which should be modified after the command
        Select Case Operation
            Case operCheckIn
                Return Lifecycle.CheckIn(SecondRec)
            Case operRelease
                Return Lifecycle.Release(SecondRec)
            Case operCheckOut
                Return Lifecycle.CheckOut
            Case operCopyFile
                Return Lifecycle.CopyFile(SecondRec)
            ' Any other operation name is reported with the name and "-ERR5" and returns False.
            Case Else
                Errbox(Session.DefaultLanguage, "NoOperation", "Unsupported operation:", Nothing, , Operation & " -ERR5")
                TheLicense.UnReleaseLUM()
                Return False
        End Select

    End Function


    ''' <summary>
    ''' Copies a vault object to the local disk through LifeCycle; Operation is used only in the
    ''' error text, and any exception is reported as an unsupported operation with a False result.
    ''' </summary>
    Public Function LFVaultToLocal(ByVal Session As SmApplic.SmSession, ByVal Operation As String, ByVal Classid As Integer, ByVal Objectid As Long) As Boolean
        Dim Lifecycle As New LifeCycle(Session, Nothing)
        Try
            Return Lifecycle.CopyFromVaultToLocal(Classid, Objectid)
        Catch Ex As Exception
            Errbox(Session.DefaultLanguage, "NoOperation", "Unsupported operation:", Ex, , Operation & " -ERR5")
            TheLicense.UnReleaseLUM()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The license call runs after SaveSmg whatever it returned, and the method returns SaveSmg's
    ''' result.
    ''' </summary>
    Public Function SaveSmgFile(ByVal Session As SmApplic.SmSession, ByVal FirstRec As SmRecList.ISmRecordList) As Boolean
        Dim Lifecycle As New LifeCycle(Session, FirstRec)
        SaveSmgFile = Lifecycle.SaveSmg(FirstRec)
        TheLicense.UnReleaseLUM()

    End Function
    ''' <summary>
    ''' Sets or adds one attribute on the single element with the given tag name. Example:
    ''' setValue(doc, "ProductRoot", "Value", "P100\P100.smgXml") gives that element
    ''' Value="P100\P100.smgXml". Zero or several matching elements raise an error that is caught
    ''' and reported in English, leaving the document unchanged.
    ''' </summary>
    Private Sub setValue(ByVal doc As XmlDocument, ByVal name As String, ByVal attribute As String, ByVal value As String)
        Dim nodes As XmlNodeList
        nodes = doc.GetElementsByTagName(name)
        Try
            If nodes.Count = 0 Then
                ' Placeholder {1} is the tag name and {0} the document's BaseURI.
                Throw New Exception(String.Format("The element '{1}' does not exist in {0}.", doc.BaseURI, name))
            ElseIf nodes.Count > 1 Then
                Throw New Exception(String.Format("The element '{1}' exists more than once in {0}.", doc.BaseURI, name))
            End If

            Dim at As Xml.XmlNode = nodes.Item(0).Attributes.GetNamedItem(attribute)
            ' A missing attribute is created and appended, so templates need not contain the
            ' attribute beforehand.
            If at Is Nothing Then
                at = nodes.Item(0).Attributes.Append(doc.CreateAttribute(attribute))
            End If
            at.Value = value
        Catch Ex As Exception
            Errbox("EN", "XMLValueError", "XML Value Error", Ex, MsgBoxStyle.Critical, "ERR14")

        End Try

    End Sub

#Region "Forced Functions"
    ''' <summary>
    ''' Writes the object's properties into its Composer XML through MetaProperties and, on request,
    ''' copies its .smgXml and .smgGeom to version-specific names. Returns False only when obj is
    ''' Nothing or MetaProperties cannot be created; a failure inside ChangeMetaProperties is
    ''' reported or hidden but the result is still True.
    ''' </summary>
    Public Function ChangeXMLDocument(ByVal obj As SmApplic.ISmObject, ByVal Integration As String, Optional ByVal ShowErrors As Boolean = True, Optional ByVal CopyVersionFile As Boolean = False) As Boolean
        FuncName = "ChangeXmlDocument"
        If obj Is Nothing Then
            If ShowErrors = True Then Errbox("EN", "NoObjectXML", "No Object defined in ChangeXMLDocument")
            TheLicense.UnReleaseLUM()

            Return False
        End If

        Dim MetaFunc As MetaProperties
        Try
            MetaFunc = New MetaProperties(obj.ObjectStore.Session)

            ' With ShowErrors False, MetaProperties is told to suppress its own messages as well.
            If ShowErrors = False Then
                MetaFunc.ShowNoError = True
            End If
        Catch ex As Exception
            If ShowErrors Then
                ' The error text names the object by its description attribute.
                Errbox(obj.ObjectStore.Session.DefaultLanguage, "NoPropFound", "No Properties found for :", ex, MsgBoxStyle.Critical, CStr(obj.Value(MySettings.DescriptionAttributeName)) & "-ERR7")
            End If
            TheLicense.UnReleaseLUM()
            Return False
        End Try
        Try

            '******************************************
            'change xml file based on properties
            MetaFunc.ChangeMetaProperties(obj, Integration)
            '******************************************

        Catch ex As Exception
            If ShowErrors Then
                Errbox(obj.ObjectStore.Session.DefaultLanguage, "NoPropChange", "Properties couldn't be changed ", ex, MsgBoxStyle.Critical, " ERR8")
            End If
        End Try
        '******************************************
        'Copy changed file to Checkout folder
        If CopyVersionFile Then


            Dim alpha As String, filename2 As String, filename As String, gfil As String
            Dim NewFilename As String, GeomNewFilename As String
            Try
                filename = obj.Data.ValueAsString(attrRefFileName)
                alpha = IO.Path.GetExtension(filename)
                alpha = Replace(alpha, ".", "_")
                ' "Pump.CATProduct" becomes "Pump_CATProduct", the base of the geometry file
                ' names.
                filename = IO.Path.GetFileNameWithoutExtension(filename) & alpha

                filename2 = filename & ".smgXml"
                gfil = filename & ".smgGeom"
                NewFilename = IO.Path.Combine(MySettings.ComposerGeomFilesLocation, obj.ClassId & "." & obj.ObjectId & "." & filename2)
                GeomNewFilename = IO.Path.Combine(MySettings.ComposerGeomFilesLocation, obj.ClassId & "." & obj.ObjectId & "." & gfil)
                filename2 = IO.Path.Combine(MySettings.ComposerGeomFilesLocation, filename2)
                gfil = IO.Path.Combine(MySettings.ComposerGeomFilesLocation, gfil)

                If Dir(filename) <> "" Then
                    FileCopy(filename2, NewFilename)
                    FileCopy(gfil, GeomNewFilename)
                End If
            Catch ex As Exception
            End Try

        End If
        '******************************************
        TheLicense.UnReleaseLUM()

        Return True
    End Function
    ''' <summary>
    ''' Copies an object's .smgXml and, if present, .smgGeom from the geometry folder to names
    ''' prefixed with its class and object id, the same scheme as ChangeXMLDocument. Settings and
    ''' GSession come from the object's session. Returns False when the source .smgXml does not
    ''' exist; copy errors inside the handler are swallowed and still give True.
    ''' </summary>
    Public Function CopyVersionFiles(ByVal obj As SmApplic.ISmObject, ByVal Integration As String, Optional ByVal ShowErrors As Boolean = True) As Boolean

        FuncName = "CopyVersionFiles"
        If obj Is Nothing Then
            If ShowErrors = True Then Errbox("EN", "NoObjectXML", "No Object defined in" & FuncName)
            Return False
        End If

        Dim Session As SmApplic.SmSession = obj.ObjectStore.Session
        GSession = Session

        MySettings = New Settings
        If Not MySettings.Load(Session) Then
            TheLicense.UnReleaseLUM()
            Return False
        End If

        '******************************************
        'Copy changed file to Checkout folder


        Dim alpha As String, filename2 As String, filename As String, gfil As String
        Dim NewFilename As String, GeomFilename As String
        Try
            filename = obj.Data.ValueAsString(attrRefFileName)
            alpha = IO.Path.GetExtension(filename)
            alpha = Replace(alpha, ".", "_")
            filename = IO.Path.GetFileNameWithoutExtension(filename) & alpha

            filename2 = filename & ".smgXml"
            gfil = filename & ".smgGeom"
            NewFilename = IO.Path.Combine(MySettings.ComposerGeomFilesLocation, obj.ClassId & "." & obj.ObjectId & "." & filename2)
            GeomFilename = IO.Path.Combine(MySettings.ComposerGeomFilesLocation, obj.ClassId & "." & obj.ObjectId & "." & gfil)
            filename2 = IO.Path.Combine(MySettings.ComposerGeomFilesLocation, filename2)
            gfil = IO.Path.Combine(MySettings.ComposerGeomFilesLocation, gfil)

            ' The .smgXml is required, while the .smgGeom below is copied only when it exists.
            If IO.File.Exists(filename2) Then
                FileCopy(filename2, NewFilename)
            Else
                Return False
            End If
            If IO.File.Exists(gfil) Then
                FileCopy(gfil, GeomFilename)
            End If
        Catch ex As Exception
        End Try
        '******************************************
        TheLicense.UnReleaseLUM()

        Return True

    End Function
    ''' <summary>
    ''' Updates the Composer XML of every CAD object linked to the project through the document link
    ''' class, and refreshes the project's working files when at least one update succeeds. Returns
    ''' True once settings load, whatever the individual updates did.
    ''' </summary>
    Public Function ChangeAllXMLDocuments(ByVal obj As SmApplic.ISmObject) As Boolean
        'Purpose: changes composer documentation files corresponding to 
        '       - all objects representing the standard view of this object
        '       - all objects representing the view of the sub level objects and the subobjects of this object
        '       - all sublevelobjects representing the standard view of this object

        '         given the name of the xml file based on customer specific attribute

        'Special case is the composer project - in this case only the project properties will be backgoound changed

        'Step 1: get all subobjects given the linkage class provided by composer project class
        Dim fpool As New FunctionPool
        Dim RelObjects As SmApplic.ISmObjects
        Dim Integration As String
        Dim Setting As New Settings
        If Not Setting.Load(obj.ObjectStore.Session) Then
            TheLicense.UnReleaseLUM()
            Return False
        End If
        ' The related objects are found through the document link class, with the project class's
        ' superclass on both query sides.
        RelObjects = fpool.GetCadObjectsFromCompDoc(obj, Setting.DocLinkClassId, obj.SmClass.SuperClassId, obj.SmClass.SuperClassId)

        'Step 2: Get the item based on the cadobject - actually the assembly
        Dim relob As SmApplic.ISmObject
        Dim anyres As Boolean
        If RelObjects.Count > 0 Then
            Dim progress As ProgressBarForm
            Dim text As String = GetNLSText(obj.ObjectStore.Session.DefaultLanguage, "UpdatingCompFiles", "Updating Composer files")
            progress = New ProgressBarForm(text, RelObjects.Count - 1)
            progress.Show()
            For i = 0 To RelObjects.Count - 1
                ' Each related object is cloned and retrieved before MetaProperties reads its
                ' attributes.
                relob = RelObjects(i).Clone()
                Dim meta As New MetaProperties(relob.ObjectStore.Session)
                ' Every related object is processed with the integration name "CATIA".
                Integration = "CATIA"
                relob.Retrieve()
                Dim res As Boolean = meta.ChangeMetaProperties(relob, Integration)
                If res Then anyres = True
                progress.PerformStep()
            Next
            progress.Close()

        End If
        ' Files are copied back only if some object changed, and without geometry (Geoms False).
        If anyres Then
            CopyFilesToWorking(obj, False)
        End If
        TheLicense.UnReleaseLUM()
        Return True

    End Function

    ''' <summary>
    ''' Returns the documents linked to the project through the document link class, or Nothing when
    ''' settings are missing and cannot load. CreateLinkTree uses it to build the link tree.
    ''' </summary>
    Private Function GetLinkedDocuments(ByVal proj As SmApplic.ISmObject) As SmApplic.ISmObjects
        Dim session As SmApplic.SmSession = proj.ObjectStore.Session

        Dim oQuery As SmApplic.ISmQueryDefinition
        Dim LinkedDocuments As SmApplic.ISmObjects
        If MySettings Is Nothing Then
            MySettings = New Settings
            If Not MySettings.Load(session) Then
                Return Nothing
            End If
        End If
        Dim doclinkid As Short = MySettings.DocLinkClassId

        'based on linkage direction select 
        oQuery = session.ObjectStore.NewQueryDefinition
        ' Both "S" and "F" use the project class's superclass and "L" is the document link class,
        ' the same query CopyFilesToWorking uses.
        oQuery.Roles.Add(proj.SmClass.SuperClassId, "S") 'Composer project class
        oQuery.Roles.Add(proj.SmClass.SuperClassId, "F") 'sub class
        oQuery.Roles.Add(MySettings.DocLinkClassId, "L")
        '-------------------------------------

        'Retrieve assembly

        LinkedDocuments = proj.RetrieveRelations(oQuery)

        TheLicense.UnReleaseLUM()
        Return LinkedDocuments
    End Function

    ''' <summary>
    ''' Copies the Composer files of every document linked to the project into its working folder
    ''' and then removes View*.jpg files there. Each linked object is retrieved and its CAD
    ''' reference file name, the project ID and fixed flags are passed to
    ''' cFileManager.CopyFileToWorking.
    ''' </summary>
    Public Function CopyFilesToWorking(ByVal obj As SmApplic.ISmObject, Optional ByVal Geoms As Boolean = True, Optional ByVal VersionBased As Boolean = False) As Boolean
        Dim Ass As SmApplic.ISmObject, xmlfile As String, filename As String
        Dim filemanager As cFileManager
        Dim DocLinkClassId As Short
        Dim proj As SmApplic.ISmObject
        Dim anyres As Boolean
        Dim Session As SmApplic.SmSession = obj.ObjectStore.Session

        If MySettings Is Nothing Then
            MySettings = New Settings
            If Not MySettings.Load(Session) Then
                TheLicense.UnReleaseLUM()
                Return False
            End If
        End If
        DocLinkClassId = MySettings.DocLinkClassId

        Dim oQuery As SmApplic.ISmQueryDefinition
        oQuery = Session.ObjectStore.NewQueryDefinition
        oQuery.Roles.Add(obj.SmClass.SuperClassId, "S") 'Composer project class
        oQuery.Roles.Add(obj.SmClass.SuperClassId, "F") 'sub class
        oQuery.Roles.Add(MySettings.DocLinkClassId, "L")
        '-------------------------------------

        'Retrieve assembly
        Dim fpool As New FunctionPool
        Dim RelObjects As SmApplic.ISmObjects
        RelObjects = obj.RetrieveRelations(oQuery)

        filemanager = New cFileManager(MySettings)

        If RelObjects.Count > 0 Then
            Dim progress As ProgressBarForm
            Dim text As String = GetNLSText(Session.DefaultLanguage, "CopyCompFiles", "Copy Files")
            progress = New ProgressBarForm(text, RelObjects.Count - 1)
            progress.Show()
            For i = 0 To RelObjects.Count - 1
                Ass = RelObjects(i).Clone()
                Ass.Retrieve()
                filename = Ass.Data.ValueAsString(attrRefFileName)
                ' The flags passed are False, False, True in the file manager's parameter order.
                filemanager.CopyFileToWorking(filename, obj.Data.ValueAsString(MySettings.IDAttributeName), Ass, False, False, True)
                progress.PerformStep()
            Next


            ' View image removal errors are ignored, so a missing image set does not fail the
            ' copy.
            Try
                EraseViewFiles(obj)
            Catch
            End Try

            progress.Close()
        End If

        TheLicense.UnReleaseLUM()
        Return anyres

    End Function
    ''' <summary>
    ''' Copies one linked document's files into the project's folder, named by the project ID,
    ''' passing Geom and OnlyGeom to cFileManager; ReplaceSelectedVersion uses the result to decide
    ''' whether to relink.
    ''' </summary>
    Public Function CopyFileToWorking(ByVal Project As SmApplic.ISmObject, ByVal Ass As SmApplic.ISmObject, Optional ByVal Geom As Boolean = True, Optional ByVal OnlyGeom As Boolean = False, Optional ByVal VersionBased As Boolean = False) As Boolean
        Dim filemanager As New cFileManager(MySettings)
        Dim xmlfile As String
        xmlfile = Ass.Data.ValueAsString(attrRefFileName)
        Dim res As Boolean = filemanager.CopyFileToWorking(xmlfile, Project.Data.ValueAsString(MySettings.IDAttributeName), Ass, False, OnlyGeom, Geom)
        TheLicense.UnReleaseLUM()
        Return res
    End Function

    ''' <summary>
    ''' Deletes View*.jpg files in `&lt;workdir&gt;\&lt;ID&gt;`. Kill throws when nothing matches,
    ''' and that case is swallowed here.
    ''' </summary>
    Private Function EraseViewFiles(ByVal obj As SmApplic.ISmObject) As Boolean
        Dim Session As SmApplic.SmSession = obj.ObjectStore.Session
        Dim workpath As String
        Dim fpool As New FunctionPool
        workpath = fpool.GetWorkDir(Session)
        workpath = IO.Path.Combine(workpath, obj.Data.ValueAsString(MySettings.IDAttributeName))
        Try
            Kill(IO.Path.Combine(workpath, "View*.jpg"))
        Catch
        End Try
    End Function
    ''' <summary>
    ''' Brings a new or checked-out project up to the latest approved documents. All document links
    ''' are removed, then each file in the project XML is copied from the geometry folder and the
    ''' latest approved document with that file name is linked. The root entry also has its old
    ''' child links removed and is linked as a child. Projects that are checked in, released or
    ''' obsolete get a check-out message and nothing changes.
    ''' </summary>
    Public Function RefreshByLatest(ByVal obj As SmApplic.ISmObject) As Boolean
        '======================================================================================
        'Purpose:
        'This function is used to make sure that the latest version of the source data is used
        '   when a composer project is checked out. It collects the source documentation of the object -> CADOBJECTS
        '   for the new versions - then makes sure to keeps the newly created links. It removes the other links  
        'Special errors:
        '   No xml file: no link is deleted: ****Dialog should be provided
        Dim i As Integer
        Dim dev As Integer 'holds the devision
        Dim pathname As String
        Dim filename As String
        Dim docLinkId As Short
        Dim fpool As FunctionPool
        Dim tempo As Long
        Dim tText As String
        Dim progress As ProgressBarForm
        Dim cleanproj As Boolean
        Dim obloc As SmApplic.ISmObject
        Dim Session As SmApplic.SmSession
        Dim treev As TreeView
        Dim state As Integer

        WriteLog("Function RefreshBylatest invoked")
        state = obj.Value(attrState)
        WriteLog("State of current Object: " & state)

        ' States outside 0 to 4 match no case and are processed like new or checked-out projects.
        Select Case state
            Case CCHECKIN, CRELEASED, COBSOLETE
                ShowMessage("DoCheckOut", "Please check out the composer project")
                TheLicense.UnReleaseLUM()
                Exit Function
            Case CNEW, CCHECKOUT
                'Case ok
        End Select

        Session = obj.ObjectStore.Session

        WriteLog("Getting setting..")
        MySettings = New Settings
        If Not MySettings.Load(Session) Then

            TheLicense.UnReleaseLUM()
            Exit Function
        End If
        docLinkId = MySettings.DocLinkClassId
        '=======================================================================================
        'Step 1: Find xml file name from Composerproject definiert in xml file
        WriteLog("Link Classid :" & docLinkId)

        WriteLog("Reading xml data....")
        ' The project file is DIRECTORY\FILE_NAME; SetProjectStructure fills a TreeView that is
        ' only needed to build SmgData for the loop below.
        Dim xmlcontent As New cXmlDoc(IO.Path.Combine(obj.Data.ValueAsString(attrDirectory), obj.Data.ValueAsString(attrFileName)))
        treev = New TreeView
        xmlcontent.Load()

        WriteLog("Setting xml tree data....")
        xmlcontent.SetProjectStructure(treev, MySettings.ComposerGeomFilesLocation)
        fpool = New FunctionPool
        pathname = fpool.GetWorkDir(Session)
        pathname = pathname & "\" & obj.Value(MySettings.IDAttributeName)

        ' YesToAll confirmation and disabled scripts let the unlink run without prompts.
        Dim intlr = Session.ObjectStore.DefaultBehavior.Clone
        intlr.ConfirmOperations = SmApplic.ConfirmOperationEnum.SmConfirmOperationYesToAll
        intlr.InvokeScripts = False

        'Step 1: clean all links of type latest in current object 
        'NEW version
        WriteLog("Cleaning old links....")
        ' Every document link of the DocumentClId class is removed first, so only the latest
        ' versions found below remain linked.
        obj.UnlinkRelationsEx(MySettings.DocLinkClassId, intlr, MySettings.DocumentClId)
        WriteLog("Cleaned")

        WriteLog("Creating new links and copy files....")
        '=======================================================================================
        'Step 2: loop for every file in xml:
        'copy smg file and geom file to working directory
        'with the name originating in xml file
        '   and search latest version of object with same file name - attention: new version name
        '   xml and geom files ares stored only in latest md5sum modif version
        'Actual Catia Version: use object that contains newly created file - these are created with catiaVx
        'with Vx = version 

        Dim item As SmApplic.ISmObject
        Dim i2 As Integer
        Dim tsmg As cSmgXml, tfilename As String
        Dim filenm As String, Text As String
        tText = GetNLSText(Session.DefaultLanguage, "RefreshCompFiles", "Refreshing Composer files")
        progress = New ProgressBarForm(tText, xmlcontent.SmgData.Count)
        progress.Show()
        ' Files go into DIRECTORY\ID, for example "C:\Work\P100", the project folder next to the
        ' .smgProj.
        Text = IO.Path.Combine(obj.Value(attrDirectory), obj.Value(MySettings.IDAttributeName))


        '=======================================================================================
        'loop
        For Each tsmg In xmlcontent.SmgData
            tfilename = tsmg.Filename
            'Step 1: Copy to project directory
            Try
                WriteLog("Working on :" & tfilename)
                ' Copies overwrite existing files; if either copy fails, the error is ignored and
                ' the loop moves on to linking.
                System.IO.File.Copy(IO.Path.Combine(MySettings.ComposerGeomFilesLocation, tfilename), IO.Path.Combine(Text, tfilename), True)
                'CopyGeometry - defined definition file
                If tfilename <> "" Then
                    ' For example, "Pump_CATProduct.smgXml" gives "Pump_CATProduct.smgGeom", taken
                    ' from the same geometry folder.
                    filenm = System.IO.Path.ChangeExtension(tfilename, ".smgGeom")
                    ' The .smgGeom keeps the .smgXml base name, as the comment above shows.
                    System.IO.File.Copy(IO.Path.Combine(MySettings.ComposerGeomFilesLocation, filenm), IO.Path.Combine(Text, IO.Path.GetFileName(filenm)), True)
                End If
            Catch Ex As Exception
            End Try

            tfilename = tsmg.Filename
            '=======================================================================================
            'Step 2: find object for same file name and add link to item
            'In this procedure the initial link should not be deleted since it will be kept
            WriteLog("Getting latest Assembly (Version)..")

            ' The String overload turns the .smgXml name back into a CAD reference file name and
            ' returns its latest approved revision.
            item = GetLatestDocument(tfilename, Session)

            'Bug fixes on 18.4.08
            If tsmg.IsRoot Then
                'Step 3: The assembly file must be named such that it represents the composer project root
                'It is therefore possible to identify the assembly object.
                'All other documents represent children of the composer project

                Try

                    'step 3: delete old child link
                    WriteLog("Deleting old child links...")
                    ' Old child links with the same ID are removed before the new version is
                    ' linked; a failure here does not stop the link.
                    DeleteOldChildLinks(obj, item)

                Catch ex As Exception

                End Try
                WriteLog("Linking new Version...")
                LinkDocToProject(obj, item, tsmg.IsRoot)
            Else


                WriteLog("Linking new Version...")
                ' Non-root entries get only the document link, not a child link.
                LinkDocToProject(obj, item, tsmg.IsRoot)
            End If

            progress.PerformStep()
        Next

        WriteLog("Erase old View files...")
        EraseViewFiles(obj)
        progress.Close()
        WriteLog("ReleaseByLatestFinished and releasing license...")
        TheLicense.UnReleaseLUM()
    End Function

    ''' <summary>
    ''' Removes hierarchical child links from the project to any child whose ID attribute equals the
    ''' given document's ID, such as earlier revisions of the same document. Returns True whenever
    ''' it completes.
    ''' </summary>
    Private Function DeleteOldChildLinks(ByVal proj As SmApplic.ISmObject, ByVal ass As SmApplic.ISmObject) As Boolean
        Dim i As Integer
        Dim childobj As SmApplic.ISmObject
        Dim curobj As SmApplic.ISmObject
        Dim childprops As SmApplic.ISmObjects
        Dim funcpool As New FunctionPool
        Dim intlr As SmApplic.ISmBehavior
        Dim Session As SmApplic.SmSession = proj.ObjectStore.Session
        Dim RecordKey As String
        ' Children are retrieved with YesToAll confirmation through FunctionPool.
        childprops = funcpool.RetrieveChildren(proj, Nothing, 0, "", SmApplic.ConfirmOperationEnum.SmConfirmOperationYesToAll)

        intlr = funcpool.SetStandardBehavior(Session)
        RecordKey = MySettings.IDAttributeName
        For i = 0 To childprops.Count - 1
            childobj = childprops(i).Clone
            childobj.Retrieve()
            ass.Retrieve()

            ' Matching is by the configured ID attribute only, so every child sharing that value
            ' is unlinked.
            If childobj.Data.ValueAsString(RecordKey) = ass.Data.ValueAsString(RecordKey) Then
                proj.UnlinkChildEx(0, childobj, intlr)
            End If
        Next
        Return True

    End Function

    ''' <summary>
    ''' Adds a document link and, when LinkToParent is True, replaces the child link by unlinking
    ''' and relinking. Errors from either step are ignored, so an existing link does not stop the
    ''' call, which returns True.
    ''' </summary>
    Private Function LinkDocToProject(ByVal proj As SmApplic.ISmObject, ByVal ass As SmApplic.ISmObject, ByVal LinkToParent As Boolean) As Boolean
        Dim Session As SmApplic.SmSession
        Dim ConfirmBehavior As SmApplic.ISmBehavior
        Session = proj.ObjectStore.Session
        'Now we add the relationship here

        ConfirmBehavior = Session.ObjectStore.DefaultBehavior.Clone
        ConfirmBehavior.ConfirmOperations = 2
        'During the creation of a new project inside CADDS it is necessary to defer 
        '   activation of scripts until after project insertion
        'Otherwise access violation
        ConfirmBehavior.InvokeScripts = False
        'Link 3D model to project
        Try
            proj.LinkOneLevelEx(MySettings.DocLinkClassId, ass, Nothing, ConfirmBehavior)
        Catch

        End Try
        If LinkToParent Then
            Try
                proj.UnlinkChildEx(0, ass, ConfirmBehavior)
                proj.LinkToChildEx(0, ass, Nothing, ConfirmBehavior)
            Catch
            End Try

        End If


        Return True
    End Function
    ''' <summary>
    ''' Replaces the document link to a given version with a link to its latest approved revision. A
    ''' failed unlink is ignored, while a failed new link returns False.
    ''' </summary>
    Private Function LinkLatestToProject(ByVal proj As SmApplic.ISmObject, ByVal ass As SmApplic.ISmObject) As Boolean
        Dim Session As SmApplic.SmSession
        Dim ConfirmBehavior As SmApplic.ISmBehavior
        Session = proj.ObjectStore.Session

        'Now we add the relationship here

        ConfirmBehavior = Session.ObjectStore.DefaultBehavior.Clone
        ConfirmBehavior.ConfirmOperations = 2
        'During the creation of a new project inside CADDS it is necessary to defer 
        '   activation of scripts until after project insertion
        'Otherwise access violation
        ConfirmBehavior.InvokeScripts = False

        '******************************************
        'In this procedure the initial link without the file will be kept
        Dim Assobj As SmApplic.ISmObject
        ' The latest approved revision is cloned and retrieved so the link uses a fully loaded
        ' object.
        Assobj = ass.RetrieveLastRevisionObject(SmApplic.RevisionFilterEnum.smApprovedOnly)
        Assobj = Assobj.Clone()
        Assobj.Retrieve()
        Try
            proj.UnlinkRelationEx(MySettings.DocLinkClassId, ass, ConfirmBehavior)

        Catch
        End Try
        Try
            proj.LinkOneLevelEx(MySettings.DocLinkClassId, Assobj, Nothing, ConfirmBehavior)
        Catch
            Return False
        End Try
        Return True
    End Function

    Private Sub CopySmg(ByVal smg As cSmgXml)


    End Sub

    ''' <summary>
    ''' Maps a .smgXml name back to the CAD reference file name and returns the latest approved
    ''' revision of the matching document. "Pump_CATProduct.smgXml" becomes "Pump_CATProduct", whose
    ''' last "_" part "CATProduct" turns into the extension, giving "Pump.CATProduct". A name
    ''' without "_" is left unchanged.
    ''' </summary>
    Private Function GetLatestDocument(ByVal smg As cSmgXml, ByVal Session As SmApplic.SmSession) As SmApplic.ISmObject
        Dim Text As String
        Text = smg.Filename

        Text = System.IO.Path.ChangeExtension(Text, Nothing)
        Dim iniar() As String
        Dim fpool As FunctionPool
        iniar = Split(Text, "_")
        Dim arlast As String
        Dim Modified As SmApplic.ISmObject
        arlast = iniar(UBound(iniar))
        ' Replace acts on every occurrence of "_" plus the last part, not only the final one.
        Text = Replace(Text, "_" & arlast, "." & arlast)
        fpool = New FunctionPool
        ' The document is searched in the DocumentClId class by CAD_REF_FILE_NAME through
        ' FunctionPool.SelectObject.
        Modified = fpool.SelectObject(Session, Nothing, MySettings.DocumentClId, "", attrRefFileName, Text)
        Modified = Modified.RetrieveLastRevisionObject(SmApplic.RevisionFilterEnum.smApprovedOnly)
        Return Modified


    End Function

    ''' <summary>
    ''' Same mapping as the cSmgXml overload but takes the file name directly; RefreshByLatest calls
    ''' this one with each entry's name.
    ''' </summary>
    Private Function GetLatestDocument(ByVal Filename As String, ByVal Session As SmApplic.SmSession) As SmApplic.ISmObject
        Filename = System.IO.Path.ChangeExtension(Filename, Nothing)

        Dim iniar() As String
        Dim fpool As FunctionPool
        iniar = Split(Filename, "_")
        Dim arlast As String
        Dim Modified As SmApplic.ISmObject
        arlast = iniar(UBound(iniar))
        Filename = Replace(Filename, "_" & arlast, "." & arlast)
        fpool = New FunctionPool
        Modified = fpool.SelectObject(Session, Nothing, MySettings.DocumentClId, "", attrRefFileName, Filename)
        Modified = Modified.RetrieveLastRevisionObject(SmApplic.RevisionFilterEnum.smApprovedOnly)
        Return Modified
    End Function


    ''' <summary>
    ''' Loads settings, takes the view file lookup entry and hands the record to SaveCompFile; the
    ''' license call happens before the save, so SaveCompFile runs after it.
    ''' </summary>
    Public Function SaveViewFile(ByVal Session As SmApplic.SmSession, ByVal rec As SmRecList.SmRecordList) As Boolean
        MySettings = New Settings
        If Not MySettings.Load(Session) Then
            Return False
        End If
        Dim item As SmApplic.ISmLookUpObject
        item = MySettings.ComposerViewFile
        TheLicense.UnReleaseLUM()

        Return SaveCompFile(Session, rec, item)

    End Function

    ''' <summary>
    ''' Same as SaveViewFile but with the scene file lookup entry; SaveCompFile selects .smgSce from
    ''' the lookup name.
    ''' </summary>
    Public Function SaveSceneFile(ByVal Session As SmApplic.SmSession, ByVal rec As SmRecList.SmRecordList) As Boolean
        MySettings = New Settings
        If Not MySettings.Load(Session) Then
            Return False
        End If

        Dim item As SmApplic.ISmLookUpObject
        item = MySettings.ComposerSceneFile
        TheLicense.UnReleaseLUM()

        Return SaveCompFile(Session, rec, item)
    End Function
#End Region


#Region "Forniufici"

    ''' <summary>
    ''' Opens the structure form for a project with three trees: the XML project structure, the
    ''' documents linked in SmarTeam, and the files named in the XML. GSession is set to the
    ''' project's session and settings are reloaded. The form is shown without waiting, so this
    ''' returns True right after display.
    ''' </summary>
    Public Function ShowStructure(ByVal Proj As SmApplic.ISmObject, Optional ByVal Composer As DS3DVIAComposer.Application = Nothing) As Boolean
        Dim Session As SmApplic.SmSession
        Dim Funcpool As FunctionPool
        Dim treeV As TreeView, node As TreeNode, treelink As TreeView
        Dim progress As ProgressBarForm
        Dim filenm As String, filenames As List(Of String)
        Dim filename As String
        Dim ProjectPath As String
        Dim str As String
        Session = Proj.ObjectStore.Session
        GSession = Session
        MySettings = New Settings
        If Not MySettings.Load(Session) Then
            TheLicense.UnReleaseLUM()
            Return False
        End If
        ' The full record is needed for DIRECTORY, FILE_NAME and the ID used below.
        Proj.Retrieve()
        progress = New ProgressBarForm("Loading Structure", 3)
        progress.Show()
        '******************************************************
        'Prepare xml content and read in if necessary 
        Dim xmlcontent As New cXmlDoc(IO.Path.Combine(Proj.Data.ValueAsString(attrDirectory), Proj.Data.ValueAsString(attrFileName)))
        treeV = New TreeView
        xmlcontent.Load()

        Dim fstr As fStructure = New fStructure
        fstr.Composer = Composer

        fstr.Init(Proj, MySettings)
        ' The project tree is filled from the XML with an empty geometry location, unlike
        ' RefreshByLatest, which passes ComposerGeomFilesLocation.
        xmlcontent.SetProjectStructure(fstr.TreeProject, "")
        fstr.TreeProject.ExpandAll()
        progress.PerformStep()
        '******************************************************
        'Prepare geometry link content
        treelink = fstr.TreeLinks
        ' Link nodes hold the project and each linked document in their Tag.
        CreateLinkTree(Proj, treelink)
        treelink.ExpandAll()
        progress.PerformStep()
        '******************************************************
        'Prepare composer files content
        Funcpool = New FunctionPool
        ProjectPath = Funcpool.GetWorkDir(Session)
        ProjectPath = IO.Path.Combine(ProjectPath, Proj.Data.ValueAsString(MySettings.IDAttributeName))
        fstr.ProjectPath = ProjectPath
        ' The form gets this instance as Smart, so it can call back into the same settings and
        ' session.
        fstr.Smart = Me
        ' Each file node shows only the file name and keeps the full path in Tag.
        For Each filenm In xmlcontent.Files
            node = fstr.SmgXmlTree.Nodes.Add(System.IO.Path.GetFileName(filenm))
            node.Tag = filenm
        Next
        fstr.SmgXmlTree.ExpandAll()
        progress.PerformStep()
        fstr.Show()
        TheLicense.UnReleaseLUM()

        progress.Close()
        Return True
    End Function

    ''' <summary>
    ''' Adds one root node for the project, keyed and labelled by its description, with one child
    ''' per linked document labelled "description - REVISION" and holding the object in Tag. Without
    ''' links nothing is added.
    ''' </summary>
    Private Function CreateLinkTree(ByVal Proj As SmApplic.ISmObject, ByVal Links As TreeView) As Boolean
        Dim relObjects As SmApplic.ISmObjects
        Dim rel As SmApplic.ISmObject, tnode As TreeNode
        Dim treenode As TreeNode
        relObjects = GetLinkedDocuments(Proj)

        If relObjects.Count > 0 Then
            treenode = Links.Nodes.Add(Proj.Value(MySettings.DescriptionAttributeName), Proj.Value(MySettings.DescriptionAttributeName))
            treenode.Tag = Proj
            Dim i As Integer
            For i = 0 To relObjects.Count - 1
                rel = relObjects(i).Clone()
                rel.Retrieve()
                tnode = treenode.Nodes.Add(rel.Value(MySettings.DescriptionAttributeName) & " - " & rel.Value("REVISION"))
                tnode.Tag = rel
            Next


        End If
    End Function

    ''' <summary>
    ''' Stores a copy of the project's view or scene file as a new released SmarTeam file object. It
    ''' creates the object and takes a new ID from the sequences, then copies
    ''' `&lt;ID&gt;.&lt;ext&gt;` to `&lt;newID&gt;.&lt;ext&gt;` in the project folder and cleans it.
    ''' It then asks for location and profile data, inserts, releases and links the object. Returns
    ''' False on a wrong file type, a clean failure, or a cancelled dialog or profile card.
    ''' </summary>
    Private Function SaveCompFile(ByVal Session As SmApplic.SmSession, ByVal rec As SmRecList.SmRecordList, ByVal Filetype As SmApplic.ISmLookUpObject) As Boolean
        Dim Newobj As SmApplic.ISmObject, Funcpool As FunctionPool, Saveas As SmGUISrv.ISmSaveAsDialog
        ' The project comes from record 0, cloned and retrieved so its ID attribute is available.
        Newobj = Session.ObjectStore.ObjectFromData(rec.GetRecord(0), False).Clone()
        Newobj.Retrieve()
        '******************************************
        'Create identifier for file name
        Dim str As String
        Dim ext As String
        Dim seldir As String
        Dim workpath As String
        Dim xmlfile As cXmlDoc
        Dim IntegrationStore As SmIntegrationTools.SmIntegrationGUIStore
        str = Newobj.Value(MySettings.IDAttributeName)
        Funcpool = New FunctionPool
        Dim UploadObject As SmApplic.ISmObject

        '******************************************
        workpath = Funcpool.GetWorkDir(Session)

        ' The lookup name decides the extension: "Composer View File" gives .smgView and "Composer
        ' Scene File" gives .smgSce; any other name ends with an error.
        Select Case Filetype.Name
            Case "Composer View File"
                UploadObject = Session.ObjectStore.NewObject(MySettings.ComposerFileClass.ClassId)
                ext = ".smgView"
            Case "Composer Scene File"
                UploadObject = Session.ObjectStore.NewObject(MySettings.ComposerFileClass.ClassId)
                ext = ".smgSce"
            Case Else
                Errbox(Session.DefaultLanguage, "WrongFileType", "Wrong Filetype", , MsgBoxStyle.Critical, " ERR9")
                Return False
        End Select
        UploadObject.AddAllAttributes()
        UploadObject.FillDefaults()
        ' Incrementing sequences fills the new object's ID, which becomes the copied file's name.
        Funcpool.IncrementSequences(UploadObject, False)
        seldir = UploadObject.Value(MySettings.IDAttributeName)

        ' Both source and copy live in `<workdir>\<projectID>`: project "P100" and new ID "F7"
        ' copy "P100.smgView" to "F7.smgView".
        workpath = IO.Path.Combine(workpath, str)
        '******************************************
        'copy the file to workingdir to seldir
        '******************************************
        'copy files
        FileCopy(IO.Path.Combine(workpath, str & ext), IO.Path.Combine(workpath, seldir & ext))

        ' Directory, file name and lookup type point the new object at the copied file before it
        ' is inserted.
        UploadObject.Value(attrDirectory) = workpath
        UploadObject.Value(attrFileName) = seldir & ext
        UploadObject.Value(attrFileType) = Filetype.Id

        '******************************************
        'open the document and clean it from snapshots - change name of 
        '   digi identifier in file
        'view an save
        xmlfile = New cXmlDoc(IO.Path.Combine(workpath, seldir & ext))
        ' The copy is cleaned and saved over itself; if cleaning fails, the copy stays on disk and
        ' nothing is inserted.
        xmlfile.Load()
        If Not xmlfile.CleanViewFile() Then
            Errbox(Session.DefaultLanguage, "NoViewClean", "Viewfile could not be cleaned. Save terminated", , MsgBoxStyle.Critical, " ERR10")
            Return False
        End If
        xmlfile.Save(IO.Path.Combine(workpath, seldir & ext))
        Saveas = Funcpool.ChooseProjectandFolder(UploadObject)
        ' Only OK continues here; AddComposerProject also accepts Ignore from its dialog.
        If Saveas.ModalResult <> SmGUISrv.ModalResultEnum.smOK Then
            Return False
        End If
        '******************************************
        'call base window to add compiste object
        Dim isintfac As SmIntegrationTools.SmIntegrationStore
        isintfac = Session.GetService("SmIntegrationTool.SmIntegrationStore")
        IntegrationStore = isintfac.GetIntegrationGUIStore
        ' The first profile card is shown unconditionally, and the loop below repeats it only
        ' while the ID is empty.
        If Not IntegrationStore.OpenObjectForAdd(UploadObject, Nothing) Then
            Return False
        End If
        seldir = UploadObject.Data.ValueAsString(MySettings.IDAttributeName)
        '******************************************
        Do While seldir = ""
            If Not IntegrationStore.OpenObjectForAdd(UploadObject, Nothing) Then
                Return False
            End If
            seldir = UploadObject.Data.ValueAsString(MySettings.IDAttributeName)
        Loop
        '******************************************
        UploadObject.Insert()
        ' After insert the object is released through FunctionPool and reloaded, so the link step
        ' sees the stored state.
        Funcpool.LifeCycleOperation(UploadObject, "RELEASE", False, True)
        UploadObject.Retrieve()
        Funcpool.LinkwithDialog(UploadObject, Saveas)
        Return True
    End Function

    ''' <summary>
    ''' Removes all document links to objects of the project's superclass and the child link to the
    ''' given assembly, then returns CleanSubFiles' result. The Load result is not checked.
    ''' </summary>
    Private Function CleanDocumentation(ByVal obj As SmApplic.ISmObject, ByVal ass As SmApplic.ISmObject) As Boolean
        Dim Session As SmApplic.SmSession = obj.ObjectStore.Session
        Dim intlr As SmApplic.ISmBehavior
        intlr = Session.ObjectStore.DefaultBehavior.Clone
        intlr.ConfirmOperations = SmApplic.ConfirmOperationEnum.SmConfirmOperationYesToAll

        MySettings = New Settings
        MySettings.Load(Session)
        obj.UnlinkRelationsEx(MySettings.DocLinkClassId, intlr, obj.SmClass.SuperClassId)
        obj.UnlinkChildEx(0, ass, intlr)


        If CleanSubFiles(obj) = True Then
            Return True
        End If
        Return False

    End Function


    ''' <summary>
    ''' Builds the project's working folder path from the ID attribute and returns True without
    ''' touching files.
    ''' </summary>
    Private Function CleanSubFiles(ByVal obj As SmApplic.ISmObject) As Boolean
        Dim fpool As New FunctionPool, pathname As String
        Dim Session As SmApplic.SmSession = obj.ObjectStore.Session
        Dim workpath As String = fpool.GetWorkDir(Session)
        pathname = obj.Data.ValueAsString(MySettings.IDAttributeName)
        workpath = IO.Path.Combine(workpath, pathname)
        Return True
    End Function
    ''' <summary>
    ''' Returns the object's tree with ID and description columns after loading settings; the
    ''' license call happens before the tree is retrieved.
    ''' </summary>
    Public Function RetrieveChilds(ByVal obj As SmApplic.ISmObject) As SmApplic.ISmCompositeObjects
        Dim funcpool As New FunctionPool

        If MySettings Is Nothing Then
            MySettings = New Settings
        End If
        MySettings.Load(obj.ObjectStore.Session)
        TheLicense.UnReleaseLUM()

        Return funcpool.RetrieveTree(obj, MySettings.IDAttributeName, MySettings.DescriptionAttributeName, Nothing, Nothing, True)
    End Function

    ''' <summary>
    ''' Adds an assembly to an existing project from inside SmarTeam. It copies the geometry into
    ''' the project folder and links the assembly and its children without a parent link. It then
    ''' registers the assembly in the project's .smgXml. A project of the wrong class or an assembly
    ''' of the wrong class returns True without changes; a project that is not new or checked out
    ''' returns False.
    ''' </summary>
    Public Function AddAssemblyToProject(ByVal Doc As SmApplic.ISmObject, ByVal Ass As SmApplic.ISmObject) As Boolean
        'Purpose: Adds Assembly and sublevel geom and project link to existing composerproject

        If MySettings Is Nothing Then
            MySettings = New Settings
            If Not MySettings.Load(Doc.ObjectStore.Session) Then
                Return False
            End If
        End If

        '******************************************
        'Are we at composer project level??
        If Doc.ClassId <> MySettings.ComposerProjectClass.ClassId Then
            Errbox(Doc.ObjectStore.Session.DefaultLanguage, "CompFunction", "This Function is only valid on a Composer Project", , MsgBoxStyle.Information, " ERR11")
            TheLicense.UnReleaseLUM()
            Return True
        End If

        '******************************************
        If Ass.ClassId <> MySettings.AssemblyClass.ClassId Then
            TheLicense.UnReleaseLUM()
            Return True
        End If

        ' Only new (0) or checked-out (2) projects may change.
        If Doc.Data.ValueAsSmallInt(attrState) <> CNEW And Doc.Data.ValueAsSmallInt(attrState) <> CCHECKOUT Then
            Errbox(Doc.ObjectStore.Session.DefaultLanguage, "CompFunction", "This Function is only valid on a Composer Project", , MsgBoxStyle.Information, " ERR11")
            TheLicense.UnReleaseLUM()
            Return False
        End If


        Dim CompFilename As String, ConvAssName As String

        '******************************************
        'Get Ass filename and read composerxml file
        Dim workpath As String
        Dim ProjectName As String
        workpath = Doc.Data.ValueAsString(attrDirectory)
        ' ProjectName is FILE_NAME without its extension; "P100.smgProj" with DIRECTORY "C:\Work"
        ' gives "C:\Work\P100\P100.smgXml".
        ProjectName = System.IO.Path.ChangeExtension(Doc.Data.ValueAsString(attrFileName), Nothing)
        Dim cxmlfile As String = IO.Path.Combine(workpath, IO.Path.Combine(ProjectName, ProjectName & ".smgXml"))
        Dim xmlfile As New cXmlDoc(cxmlfile)

        xmlfile.Load()
        '******************************************

        ConvAssName = CreateFileName(Ass.Data.ValueAsString(attrRefFileName))


        Try

            ' The explicit dest keeps the copy inside the project's own folder, whatever the
            ' current working directory is.
            Dim treeobjs As SmApplic.ISmCompositeObjects = CopyGeomFilesfromVault(Ass, ProjectName, workpath & "\" & ProjectName)
            LinkAssemblyToProject(compProject:=Doc, assembly:=Ass, TreeObjs:=treeobjs, item:=Nothing, LinkToParent:=False)
            ' The XML is saved only when cXmlDoc.AddAssembly reports a change.
            If xmlfile.AddAssembly(ConvAssName) Then
                xmlfile.Save(cxmlfile)
            End If

        Catch Ex As Exception
            Errbox(Doc.ObjectStore.Session.DefaultLanguage, "NoInsAssembly", "Could not insert assembly into composer project ->", Ex, MsgBoxStyle.Critical, " ERR12")
            TheLicense.UnReleaseLUM()
            Return False
        End Try

        TheLicense.UnReleaseLUM()

        Return True
    End Function
    ''' <summary>
    ''' Composer-side variant: finds the project from the active document's file, lets the user pick
    ''' an assembly, copies and links it together with its item, and inserts its .smgXml into the
    ''' open Composer document. A cancelled selection returns False; an assembly of another class
    ''' returns True without changes.
    ''' </summary>
    Public Function AddAssemblyToProject(ByVal Composer As DS3DVIAComposer.Application) As Boolean
        'Purpose: Adds Assembly and sublevel geom and project link to existing composerproject

        Dim Session As SmApplic.SmSession = GSession
        If MySettings Is Nothing Then
            MySettings = New Settings
            If Not MySettings.Load(Session) Then
                Return False
            End If
        End If
        '******************************************
        'Get Project object via file name
        '******************************************
        Dim Funcpool As New FunctionPool
        ' The project is looked up by folder and file name of the open document under the Composer
        ' Project class.
        Dim compfile As String = Composer.ActiveDocument.FileName
        Dim CompProjectWithoutExt As String
        Dim CompProject As String
        CompProject = System.IO.Path.GetFileName(compfile)
        Dim dir As String
        Dim DirWithName As String 'will contain directory + file name without extension of ComposerPoject
        dir = System.IO.Path.GetDirectoryName(compfile)

        Dim Doc As SmApplic.ISmObject
        Doc = Funcpool.GetObjectFromFileName(Session, dir, CompProject, MySettings.ComposerProjectClass.ClassId)

        '******************************************
        'Get Ass file via dialog
        '******************************************
        Dim Ass As SmApplic.ISmObject
        Dim filename As String, ConvAssName As String

        Dim workpath As String
        Dim ProjectName As String
        ' For "C:\Work\P100.smgProj", DirWithName is "P100", the project subfolder that receives
        ' the files.
        DirWithName = System.IO.Path.GetFileNameWithoutExtension(CompProject)
        Ass = SelectAssemblyFromSmarTeam()
        '******************************************
        If Ass Is Nothing Then Return False
        Ass.Retrieve()
        If Ass.ClassId <> MySettings.AssemblyClass.ClassId Then


            TheLicense.UnReleaseLUM()
            Return True
        End If

        ' Changes are refused unless the project is new or checked out.
        If Doc.Data.ValueAsSmallInt(attrState) <> CNEW And Doc.Data.ValueAsSmallInt(attrState) <> CCHECKOUT Then
            Errbox(Doc.ObjectStore.Session.DefaultLanguage, "CompFunction", "This Function is only valid on a Composer Project", , MsgBoxStyle.Information, " ERR11")
            TheLicense.UnReleaseLUM()
            Return False
        End If

        '******************************************
        'Get Ass filename and read composerxml file
        workpath = Doc.Data.ValueAsString(attrDirectory)
        ProjectName = System.IO.Path.ChangeExtension(Doc.Data.ValueAsString(attrFileName), Nothing)
        Dim cxmlfile As String = IO.Path.Combine(workpath, IO.Path.Combine(ProjectName, ProjectName & ".smgXml"))

        '******************************************
        filename = Ass.Data.ValueAsString(attrRefFileName)
        ConvAssName = CreateFileName(filename)


        Try
            Dim treeObjs As SmApplic.ISmCompositeObjects = CopyGeomFilesfromVault(Ass, ProjectName, workpath & "\" & ProjectName)
            '******************************************
            Dim Item As SmApplic.ISmObject
            ' The related item is found through specification, document and item class ids and
            ' linked with the assembly.
            Item = Funcpool.GetItemFromCadObject(Ass, MySettings.SpecificationClId, MySettings.DocumentClId, MySettings.ItemClId)
            LinkAssemblyToProject(compProject:=Doc, assembly:=Ass, TreeObjs:=treeObjs, item:=Item, LinkToParent:=False)

            '***************************************************
            'Insert into Composer
            Dim compileasFile As String = Ass.Value(attrRefFileName)


            ' GetCompFilename always uses the `<name>_<ext>` form: "Pump.CATProduct" gives
            ' "Pump_CATProduct.smgXml", placed under "C:\Work\P100".
            compileasFile = GetCompFilename(compileasFile) & ".smgXml"
            compileasFile = IO.Path.Combine(dir & "\" & DirWithName, compileasFile)

            ' AddProductIn inserts the copied file into the active Composer document with "-1" as
            ' its second argument.
            Composer.ActiveDocument.AddProductIn(compileasFile, "-1")
        Catch Ex As Exception
            Errbox(Doc.ObjectStore.Session.DefaultLanguage, "NoInsAssembly", "Could not insert assembly into composer project ->", Ex, MsgBoxStyle.Critical, " ERR12")
            TheLicense.UnReleaseLUM()
            Return False
        End Try

        TheLicense.UnReleaseLUM()

        Return True
    End Function
    ''' <summary>
    ''' "Pump.CATProduct" gives "Pump_CATProduct"; a name without an extension comes back unchanged.
    ''' Unlike CreateFileName, it does not check the geometry folder.
    ''' </summary>
    Private Function GetCompFilename(ByVal Filename As String) As String
        Dim ext As String
        Dim projname1 As String
        Dim projname2 As String
        ext = IO.Path.GetExtension(Filename)
        ext = Replace(ext, ".", "_")
        projname1 = IO.Path.GetFileNameWithoutExtension(Filename)
        projname2 = projname1 & ext
        Return projname2
    End Function
    ''' <summary>
    ''' Shows the SmarTeam open dialog for the assembly class and its leaf classes and returns a
    ''' clone of the first selected object, or Nothing on cancel. GSession and MySettings must be
    ''' set before the call.
    ''' </summary>
    Private Function SelectAssemblyFromSmarTeam() As SmApplic.ISmObject
        Dim OpenAsm As SmGUISrv.ISmOpenDialog
        Dim cls As SmApplic.ISmClass
        Dim GUI As SmGUISrv.SmCommonGUI
        Dim i As Integer
        Dim ReturnObject As SmApplic.ISmObject

        Dim Session As SmApplic.SmSession = GSession
        GUI = Session.GetService("SmGUISrv.SmCommonGUI")
        OpenAsm = GUI.Dialogs.NewOpenDialog
        '******************************************
        'only allow assembly class and not leaf classes
        '******************************************
        OpenAsm.Classes = Session.MetaInfo.NewSmClasses
        ' The configured assembly class is allowed together with each of its leaf classes, so
        ' subclass instances can be picked.
        cls = MySettings.AssemblyClass
        OpenAsm.Classes.Add(MySettings.AssemblyClass.ClassId)
        For i = 0 To cls.LeafClasses.Count - 1
            OpenAsm.Classes.Add(cls.LeafClasses.Item(i).ClassId)
        Next

        '******************************************
        OpenAsm.Caption = GetNLSText(Session.DefaultLanguage, "AssemblySelection", "Choose Assembly")
        OpenAsm.ShowModal()

        If OpenAsm.ModalResult = SmGUISrv.ModalResultEnum.smOK Then
            ' Only the first selection is used when several objects are chosen.
            ReturnObject = OpenAsm.SelectedObjects.Item(0).Clone()


            Return ReturnObject
        End If
        Return Nothing
    End Function

    'generic save DIALOG
    Public Function SaveAsDialog(ByRef Newobject As SmApplic.ISmObject) As SmGUISrv.ISmSaveAsDialog
        ' Builds and shows the save-as dialog for a new object and returns it, so callers read
        ' ModalResult, the selected parent, the main-class object and the checkbox controls. After
        ' OK, the parent, main-class object and checkbox states are stored in My.Settings to
        ' preselect them next time.
        Dim dlg As SmGUISrv.ISmSaveAsDialog
        Dim beh As SmApplic.ISmBehavior
        Dim c As SmGUISrv.SmCommonGUI
        Dim Session As SmApplic.SmSession = Newobject.ObjectStore.Session
        beh = Session.ObjectStore.DefaultBehavior.Clone()

        beh.ConfirmOperations = SmApplic.ConfirmOperationEnum.SmConfirmOperationYesToAll

        c = Session.GetService("SmGUISrv.SmCommonGUI")
        dlg = c.Dialogs.NewSaveAsDialog()


        dlg.Classes.Add(Newobject.ClassId)

        ' The file name shown is DIRECTORY and FILE_NAME joined with "\".
        dlg.FileName = Newobject.Data.ValueAsString(attrDirectory) & "\" & Newobject.Data.ValueAsString(attrFileName)

        '******************************************
        If My.Settings.SaveAsSelectedParentClassId <> Nothing Then
            ' For a numeric setting, comparing with Nothing compares with 0, so a stored class id
            ' of 0 means no preselected parent.
            dlg.SelectedParent = Session.ObjectStore.RetrieveObject(My.Settings.SaveAsSelectedParentClassId, My.Settings.SaveAsSelectedParentObjectId)
        End If

        If My.Settings.SaveAsSelectedProjectClassId <> Nothing Then
            dlg.SelectedMainClassObject = Session.ObjectStore.RetrieveObject(My.Settings.SaveAsSelectedProjectClassId, My.Settings.SaveAsSelectedProjectObjectId)
        End If
        Dim i As Integer
        Dim prop As SmGUISrv.ISmGUIProperty
        For i = 0 To dlg.OptionsProperties.Count - 1
            prop = dlg.OptionsProperties(i)
            MsgBox(prop.Caption & "-" & prop.Name)
        Next

        ' ShowModal blocks until the user closes the dialog.
        dlg.ShowModal()

        If dlg.ModalResult = SmGUISrv.ModalResultEnum.smOK Then
            ' A missing selection is stored as 0 so the next call skips preselection.
            If dlg.SelectedParent IsNot Nothing Then
                My.Settings.SaveAsSelectedParentClassId = dlg.SelectedParent.ClassId
                My.Settings.SaveAsSelectedParentObjectId = dlg.SelectedParent.ObjectId
            Else
                My.Settings.SaveAsSelectedParentClassId = 0
                My.Settings.SaveAsSelectedParentObjectId = 0
            End If
            If dlg.SelectedMainClassObject IsNot Nothing Then
                My.Settings.SaveAsSelectedProjectClassId = dlg.SelectedMainClassObject.ClassId
                My.Settings.SaveAsSelectedProjectObjectId = dlg.SelectedMainClassObject.ObjectId
            Else
                My.Settings.SaveAsSelectedProjectClassId = 0
                My.Settings.SaveAsSelectedProjectObjectId = 0
            End If
            ' The control names "chkAddToDesktop", "chkLinkToMainClass" and "chkDontDisplayAgain"
            ' must exist in the dialog, and AddComposerProject reads "chkAddToDesktop" again from
            ' the returned dialog.
            My.Settings.SaveAsAddToDesktop = dlg.ControlsProperties.ItemByName("chkAddToDesktop").Checked

            My.Settings.SaveAsLinkToProject = dlg.ControlsProperties.ItemByName("chkLinkToMainClass").Checked
            My.Settings.SaveAsDontDisplayAgain = dlg.ControlsProperties.ItemByName("chkDontDisplayAgain").Checked
        End If
        Return dlg
    End Function

    ''' <summary>
    ''' Processes each record of a composite list: item 0 is the link object and item 1 carries
    ''' CLASS_ID1 and OBJECT_ID1 of the selected object. The selected object is passed as the
    ''' project and the link object as the document to the two-object overload, and True is returned
    ''' once all records are handled.
    ''' </summary>
    Public Function ReplaceSelectedVersion(ByVal Session As SmApplic.SmSession, ByVal recli As SmRecList.SmRecordList) As Boolean
        Dim CompRec As SmApplic.ISmCompositeObject
        Dim CompObject As SmApplic.ISmObject
        Dim LinkObject As SmApplic.ISmObject, BaseLink As SmApplic.ISmObject
        Dim Selected As SmApplic.ISmObject
        Dim i As Integer
        'RecList contains complete structure for changing the selected version
        'first is link instance object
        'second is object with attribute mapper as specified in definitions

        If MySettings Is Nothing Then
            MySettings = New Settings
            If Not MySettings.Load(Session) Then
                TheLicense.UnReleaseLUM()
                Return False
            End If
        End If

        '******************************************
        'For Each entity in RecordList
        For i = 0 To recli.RecordCount - 1
            CompRec = Session.ObjectStore.CompositeObjectFromData(recli, i, True)
            LinkObject = CompRec.ItemByIndex(0)
            CompObject = CompRec.ItemByIndex(1)
            Selected = Session.ObjectStore.RetrieveObject(CompObject.Value("CLASS_ID1"), CompObject.Value("OBJECT_ID1"))
            ReplaceSelectedVersion(Selected, LinkObject)
        Next
        '******************************************

        TheLicense.UnReleaseLUM()

        Return True
    End Function
    ''' <summary>
    ''' Switches a project's files to the latest approved revision of a document. If the given
    ''' document is not that revision, files are copied with geometry and, on success, the link is
    ''' moved to the latest; otherwise files are refreshed without geometry. A non-project returns
    ''' True unchanged, and a project that is not new or checked out returns False.
    ''' </summary>
    Public Function ReplaceSelectedVersion(ByVal Project As SmApplic.ISmObject, ByVal Ass As SmApplic.ISmObject) As Boolean
        '******************************************
        'Are we at composer project level??
        If Project.ClassId <> MySettings.ComposerProjectClass.ClassId Then
            Errbox(Project.ObjectStore.Session.DefaultLanguage, "CompFunction", "This Function is only valid on a Composer Project", , MsgBoxStyle.Information, " ERR11")
            TheLicense.UnReleaseLUM()
            Return True
        End If

        '******************************************
        If Project.Data.ValueAsSmallInt(attrState) <> CNEW And Project.Data.ValueAsSmallInt(attrState) <> CCHECKOUT Then
            ShowMessage("DoCheckOut", "Please check out the composer project")
            TheLicense.UnReleaseLUM()

            Return False
        End If
        '******************************************
        'check if latest
        '******************************************
        Dim latobj As SmApplic.ISmObject
        latobj = Ass.RetrieveLastRevisionObject(SmApplic.RevisionFilterEnum.smApprovedOnly)
        ' Object ids decide: given object 500 and latest approved 520, the files are replaced and
        ' the link moves to 520; if both are 500 only the XML files are refreshed.
        If Ass.ObjectId <> latobj.ObjectId Then
            If CopyFileToWorking(Project, Ass, True, False) Then
                LinkLatestToProject(Project, Ass)
            End If

            'link obj to document
        Else
            CopyFileToWorking(Project, Ass, False)
        End If

        TheLicense.UnReleaseLUM()

        Return True
    End Function

    ''' <summary>
    ''' Extracts a zip through LifeCycle and returns its result; show "X" first displays both paths,
    ''' and any exception gives False.
    ''' </summary>
    Public Function Unzip(ByVal Zipfile As String, ByVal Destination As String, Optional ByVal show As String = "") As Boolean
        Dim zip As New LifeCycle
        If show = "X" Then
            MsgBox("ZipFile:" & Zipfile & ", Destination:" & Destination)
        End If
        Try
            If zip.UnZip(Zipfile, Destination) Then
                TheLicense.UnReleaseLUM()

                Return True
            Else
                TheLicense.UnReleaseLUM()

                Return False
            End If
        Catch Ex As Exception
            TheLicense.UnReleaseLUM()

            Return False
        End Try


    End Function
    Public Function Zip(ByVal Zipfile As String, ByVal Destination As String) As Boolean
        Dim zipper As New LifeCycle

        Try

        Catch Ex As Exception
            TheLicense.UnReleaseLUM()

            Return False
        End Try
        TheLicense.UnReleaseLUM()

        Return True
    End Function

    ''' <summary>
    ''' Checks in the project whose file is Directory\Filename, found under the Composer Project
    ''' class. The active Composer document is closed before the CHECKIN lifecycle runs. Without an
    ''' active session or a matching project a message is shown and nothing is checked in.
    ''' </summary>
    Public Function CheckInFromComposer(ByRef Composer As DS3DVIAComposer.Application, ByVal Directory As String, ByVal Filename As String) As Boolean
        Dim projClass As Integer
        Dim proj As SmApplic.ISmObject
        Dim Funcpool As FunctionPool
        Dim Session As SmApplic.SmSession = GSession
        If Session Is Nothing Then
            ShowMessage("NoActiveSmarTeam", "Please activate SmarTeam")
            Return False
        End If
        Funcpool = New FunctionPool
        projClass = GSession.MetaInfo.SmClassByName(ftProject).ClassId

        proj = Funcpool.GetObjectFromFileName(GSession, Directory, Filename, projClass)
        If proj Is Nothing Then
            ShowMessage("NotFoundInSmarTeam", "Project not found in SmarTeam")

            Exit Function
        End If
        Composer.ActiveDocument.Close(True)

        Funcpool.LifeCycleOperation(proj, operCheckIn, True, True)
    End Function
    ''' <summary>
    ''' Same flow as CheckInFromComposer but runs the "RELEASE" lifecycle operation, not
    ''' operRelease.
    ''' </summary>
    Public Function ReleaseFromComposer(ByRef Composer As DS3DVIAComposer.Application, ByVal Directory As String, ByVal Filename As String) As Boolean
        Dim projClass As Integer
        Dim proj As SmApplic.ISmObject
        Dim Funcpool As FunctionPool
        Dim Session As SmApplic.SmSession = GSession
        If Session Is Nothing Then
            ShowMessage("NoActiveSmarTeam", "Please activate SmarTeam")
            Return False
        End If
        Funcpool = New FunctionPool
        projClass = GSession.MetaInfo.SmClassByName(ftProject).ClassId

        proj = Funcpool.GetObjectFromFileName(GSession, Directory, Filename, projClass)
        If proj Is Nothing Then
            ShowMessage("NotFoundInSmarTeam", "Project not found in SmarTeam")

            Exit Function
        End If
        Composer.ActiveDocument.Close(True)

        Funcpool.LifeCycleOperation(proj, "RELEASE", True, True)

    End Function
    ''' <summary>
    ''' Asks the CAD interface service of the global session to bring SmarTeam forward.
    ''' </summary>
    Public Sub SwitchToSmarTeam()
        Dim Presentation As SmCad.SmCADInterface
        Presentation = GSession.GetService("SmCad.SmCADInterface")
        Presentation.ShowSmarTeam()
    End Sub
    ''' <summary>
    ''' Inserts a product into the active Composer document. The user picks a file, with its owner
    ''' form being Server, and the product files it lists are copied into the document's project
    ''' folder and added. With FromCad the picked CAD file is mapped to its .smgXml in the geometry
    ''' folder. A missing .smgXml gives False, and a cancelled dialog leaves the collection empty so
    ''' nothing is inserted.
    ''' </summary>
    Public Function InsertProduct(ByRef Composer As DS3DVIAComposer.Application, ByVal Server As System.Windows.Forms.Form, Optional ByVal FromCad As Boolean = False) As Boolean
        Dim Session As SmApplic.SmSession = GSession
        If Session Is Nothing Then
            ShowMessage("NoActiveSmarTeam", "Please activate SmarTeam")
            Return False
        End If
        If MySettings Is Nothing Then
            MySettings = New Settings
            If Not MySettings.Load(Session) Then
                Return False
            End If
        End If
        Dim open As OpenFileDialog, doc As DS3DVIAComposer.Document
        Dim compfile As String, res As DialogResult, newcomp As String
        Dim filecol As Collection
        doc = Composer.ActiveDocument
        open = New OpenFileDialog
        res = open.ShowDialog(Server)
        filecol = New Collection
        If res = DialogResult.OK Then
            compfile = open.FileName
            If FromCad Then
                compfile = IO.Path.GetFileName(compfile)
                ' Every dot is replaced: "Pump.CATProduct" becomes "Pump_CATProduct.smgXml" and
                ' "a.b.CATProduct" becomes "a_b_CATProduct.smgXml".
                compfile = Replace(compfile, ".", "_")
                compfile = compfile & ".smgXml"
                compfile = IO.Path.Combine(MySettings.ComposerGeomFilesLocation, compfile)
            End If
            If Not IO.File.Exists(compfile) Then
                Errbox(Session.DefaultLanguage, "NoComposerSMG", "No corresponding Composer SmgXML file found", , MsgBoxStyle.Exclamation, compfile)
                TheLicense.UnReleaseLUM()
                Return False
            Else
                Dim xmlcontent As New cXmlDoc(compfile)
                ' The product's XML lists the files that belong to it; only those are copied.
                filecol = xmlcontent.GetProductFiles(compfile)
            End If

        End If
        '******************************************
        'Determine directory and open file name
        '******************************************

        If filecol.Count > 0 Then
            Dim dirofdoc As String, docfilename As String
            Dim filemanager As cFileManager
            dirofdoc = IO.Path.GetDirectoryName(doc.FileName)
            docfilename = IO.Path.GetFileNameWithoutExtension(doc.FileName)
            filemanager = New cFileManager(MySettings)
            ' The target folder is the document path without extension, "C:\Work\P100.smgProj"
            ' giving "C:\Work\P100", and the returned path is what Composer inserts.
            newcomp = filemanager.CopyFilesToWorking(filecol, IO.Path.Combine(dirofdoc, docfilename), False)
            doc.AddProductIn(newcomp, "-1")
        End If
    End Function

    ''' <summary>
    ''' Saves the active Composer document, writes an .smg copy next to it, and registers the
    ''' project in SmarTeam through SaveCurrentProject when no project object points at that file
    ''' yet.
    ''' </summary>
    Public Function SaveComposerProject(ByRef Composer As DS3DVIAComposer.Application) As Boolean
        Dim projClass As Integer
        Dim doc As DS3DVIAComposer.Document
        Dim proj As SmApplic.ISmObject
        Dim Funcpool As FunctionPool
        Dim Session As SmApplic.SmSession = GSession
        If Session Is Nothing Then
            ShowMessage("NoActiveSmarTeam", "Please activate SmarTeam")
            Return False
        End If


        doc = Composer.ActiveDocument
        If doc Is Nothing Then
            ShowMessage("NoActiveDocument", "No active document")
            Return False
        End If


        Dim compfile As String
        doc.Save()
        Funcpool = New FunctionPool
        compfile = doc.FileName
        Dim smgfile As String
        ' "C:\Work\P100.smgProj" gives "C:\Work\P100.smg".
        smgfile = IO.Path.Combine(IO.Path.GetDirectoryName(compfile), IO.Path.GetFileNameWithoutExtension(compfile) & ".smg")
        doc.SaveSMG(smgfile)
        'Check if exists
        projClass = Session.MetaInfo.SmClassByName(ftProject).ClassId

        ' An existing project object is left as it is; only a missing one triggers creation.
        proj = Funcpool.GetObjectFromFileName(GSession, IO.Path.GetDirectoryName(compfile), IO.Path.GetFileName(compfile), projClass)
        If proj Is Nothing Then
            SaveCurrentProject(doc, IO.Path.GetDirectoryName(compfile), IO.Path.GetFileName(compfile))
        End If

    End Function

    ''' <summary>
    ''' Recopies into the project folder every file listed in the open project's XML, then closes
    ''' and reopens the document so Composer loads the refreshed files. Returns False without a
    ''' session, settings, an open document or a matching SmarTeam project.
    ''' </summary>
    Public Function Update(ByRef Composer As DS3DVIAComposer.Application) As Boolean
        'This function will act in a similar way as the after retrieval function
        'It will retrieve all information from the composer file and reload it
        'This function can later be enhanced to report deleted of missing files


        'Step 1: Get active composer document  
        Dim doc As DS3DVIAComposer.Document, compfile As String, path As String
        Dim directory As String, Filename As String

        If GSession Is Nothing Then
            ShowMessage("NoActiveSmarTeam", "Please activate SmarTeam")
            Return False
        End If
        If MySettings Is Nothing Then
            MySettings = New Settings
            If Not MySettings.Load(GSession) Then
                TheLicense.UnReleaseLUM()
                Return False
            End If
        End If
        doc = Composer.ActiveDocument
        If doc Is Nothing Then
            ShowMessage("NoActiveDocument", "No active document")
            TheLicense.UnReleaseLUM()
            Return False
        End If
        'Read in filename and check if existing in SmarTeam
        Filename = doc.FileName
        ' directory receives the file name and path the folder, which is the (folder, file) order
        ' ExistsInSmarTeam expects.
        directory = System.IO.Path.GetFileName(Filename)
        path = System.IO.Path.GetDirectoryName(Filename)
        '-----------------------------------------------------
        'Step 2: Check if existing in SmarTeam - if not return
        If Not ExistsInSmarTeam(path, directory) Then
            ShowMessage("NotFoundInSmarTeam", "Project not found in SmarTeam")
            TheLicense.UnReleaseLUM()
            Return False
        End If
        Dim filename2 As String, filedirectory As String, customfilecol As Collection
        '-----------------------------------------------------
        'Step 3: Parse xml file
        'for every entry copy the file into working directory, make sure that 
        '   the version is written
        'For this we need:
        '+ read xml file on disk
        compfile = doc.FileName
        customfilecol = New Collection
        Dim cXml As New cXmlDoc(compfile)
        cXml.Load()
        ' The XML is read from the open project file and its listed files are copied into
        ' `<folder>\<name>`, for example "C:\Work\P100".
        customfilecol = cXml.GetProjectFiles(compfile)
        filename2 = IO.Path.GetDirectoryName(compfile)
        filedirectory = IO.Path.GetFileNameWithoutExtension(compfile)
        'project name in xml shall be same as project name on disk since new project must be uniquely named
        If customfilecol.Count > 0 Then
            Dim filemanager As New cFileManager(MySettings)

            filemanager.CopyFilesToWorking(customfilecol, _
                IO.Path.Combine(filename2, filedirectory), True)
        End If
        '-----------------------------------------------------
        'close the document and reopen it
        doc.Close(True)
        ' Reopening makes Composer read the files copied above.
        Composer.Open(compfile)
        Return True

    End Function
    ''' <summary>
    ''' Writes SmarTeam values into the open project's .smgXml and reopens the project so Composer
    ''' shows them. The same session, settings, document and existence checks as Update apply.
    ''' </summary>
    Public Function UpdateMeta(ByRef Composer As DS3DVIAComposer.Application) As Boolean
        'reads the inserted XML file and changes Metaproperties in composerfiles
        'if already inserted in smarteam


        'Step 1: Get active composer document  
        Dim doc As DS3DVIAComposer.Document, compfile As String, path As String
        Dim directory As String, Filename As String

        If GSession Is Nothing Then
            ShowMessage("NoActiveSmarTeam", "Please activate SmarTeam")
            Return False
        End If
        If MySettings Is Nothing Then
            MySettings = New Settings
            If Not MySettings.Load(GSession) Then
                TheLicense.UnReleaseLUM()
                Return False
            End If
        End If
        doc = Composer.ActiveDocument
        If doc Is Nothing Then
            ShowMessage("NoActiveDocument", "No active document")
            TheLicense.UnReleaseLUM()
            Return False
        End If
        'Read in filename and check if existing in SmarTeam
        Filename = doc.FileName
        directory = System.IO.Path.GetFileName(Filename)
        path = System.IO.Path.GetDirectoryName(Filename)
        '-----------------------------------------------------
        'Step 2: Check if existing in SmarTeam - if not return
        If Not ExistsInSmarTeam(path, directory) Then
            ShowMessage("NotFoundInSmarTeam", "Project not found in SmarTeam")
            TheLicense.UnReleaseLUM()
            Return False
        End If
        Dim filename2 As String
        '-----------------------------------------------------
        'Step 3: Update the meta properties in the xml file
        compfile = doc.FileName
        ' The metadata file is <folder>\<name>\<name>.smgXml, derived from the open project file.
        filename2 = IO.Path.Combine(path, IO.Path.GetFileNameWithoutExtension(directory) + "\" + IO.Path.GetFileNameWithoutExtension(directory) + ".smgXml")
        Dim Meta As MetaProperties
        Meta = New MetaProperties(GSession)
        ' The result of the update is not checked; the document is reopened either way.
        Meta.UpdateSmgXmlValuesFromSmarTeam(filename2)
        ' The document is closed with False here, where Update passes True.
        doc.Close(False)
        Composer.Open(compfile)
        Return True
    End Function
    ''' <summary>
    ''' Creates a SmarTeam project object for a Composer file that has none. The ID comes from the
    ''' file name without extension and the file attributes from the given folder and name. It then
    ''' shows save-as and profile card, inserts the object, links it to desktop or main object and
    ''' parent, and displays it.
    ''' </summary>
    Private Function SaveCurrentProject(ByVal doc As DS3DVIAComposer.Document, ByVal Directory As String, ByVal Filename As String) As Boolean
        If MySettings Is Nothing Then
            MySettings = New Settings
            If Not MySettings.Load(GSession) Then
                TheLicense.UnReleaseLUM()
                Return False
            End If
        End If
        Dim classid As Short
        Dim Funcpool As New FunctionPool
        classid = GSession.MetaInfo.SmClassByName(ftProject).ClassId
        Dim proj As SmApplic.ISmObject
        proj = Funcpool.NewObject(GSession, Nothing, classid, "", True)
        ' "P100.smgProj" gives the ID "P100", keeping file and object names aligned.
        proj.Value(MySettings.IDAttributeName) = System.IO.Path.GetFileNameWithoutExtension(Filename)
        proj.Value(attrFileName) = Filename
        proj.Value(attrDirectory) = Directory
        'Saveas called with new project
        Dim saveas As SmGUISrv.ISmSaveAsDialog
        ' Only OK or Ignore continue; any other result ends with the default False.
        saveas = SaveAsDialog(proj)
        If saveas.ModalResult <> SmGUISrv.ModalResultEnum.smOK And saveas.ModalResult <> SmGUISrv.ModalResultEnum.smIgnore Then
            TheLicense.UnReleaseLUM()
            Exit Function
        End If
        Dim Project As String = ""
        Dim isintfac As SmIntegrationTools.SmIntegrationStore
        isintfac = GSession.GetService("SmIntegrationTool.SmIntegrationStore")
        Dim IntegrationStore As SmIntegrationTools.SmIntegrationGUIStore = isintfac.GetIntegrationGUIStore
        'Created new Project Prototype
        '******************************************
        'call base window to add compiste object
        'Added to avoid access violation with Cadds
        If Not proj Is Nothing Then
            ' The profile card repeats until an ID exists; closing it returns False before
            ' anything is inserted.
            Do While Project = ""
                If Not IntegrationStore.OpenObjectForAdd(proj, Nothing) Then
                    TheLicense.UnReleaseLUM()
                    Return False
                End If
                Project = proj.Data.ValueAsString(MySettings.IDAttributeName)
            Loop
        End If
        ' Linking below needs the inserted object.
        proj.Insert()
        Dim ConfirmBehavior As SmApplic.ISmBehavior

        ConfirmBehavior = GSession.ObjectStore.DefaultBehavior.Clone
        ConfirmBehavior.ConfirmOperations = SmApplic.ConfirmOperationEnum.SmConfirmOperationYesToAll
        ' The same desktop-or-link rule as AddComposerProject applies, here with YesToAll
        ' confirmation.
        If saveas.ControlsProperties.ItemByName("chkAddToDesktop").Checked Then
            If proj.SmClass.EnabledTopLevelAssignment Then

                proj.AddToDesktopEx(saveas.SelectedMainClassObject, 0, ConfirmBehavior)
            Else
                proj.LinkOneLevelEx(0, saveas.SelectedMainClassObject, Nothing, ConfirmBehavior)
            End If

        End If

        If Not saveas.SelectedParent Is Nothing Then
            proj.LinkToParentEx(proj.SmClass.DefaultHierachicalClassId, saveas.SelectedParent, Nothing, ConfirmBehavior)
        End If
        Funcpool.DisplayObject(proj)
        TheLicense.UnReleaseLUM()

    End Function

    ''' <summary>
    ''' Opens a project in Composer. A given file name is opened directly without any SmarTeam
    ''' check. Otherwise the user picks a project of a Composer Project leaf class: a new or
    ''' checked-out one is opened from its file, and a checked-in one is checked out first and its
    ''' checked-out revision opened. Other states open nothing but still return True.
    ''' </summary>
    Public Function OpenComposerProject(ByRef Composer As DS3DVIAComposer.Application, Optional ByVal CompFilename As String = "") As Boolean
        'This function opens the composer project after selection using SmarTeam dialog
        'Handling for checked out and checked in project
        'Normal case is that it should only be possible to open the project if it is checked out for modif or if it is checked in
        'If the project is checked in the latest revision must be identified  
        'In either case check out is made and open executed except if it is already checked in

        'Step 1: Select Project
        Dim opendia As SmGUISrv.ISmOpenDialog
        Dim clProj As SmApplic.ISmClass
        Dim GUI As SmGUISrv.SmCommonGUI
        Dim i As Integer
        Dim Selected As SmApplic.ISmObject, Latest As SmApplic.ISmObject, prin As SmApplic.ISmObject
        Dim Session As SmApplic.SmSession = GSession

        If Session Is Nothing Then
            ShowMessage("NoActiveSmarTeam", "Please activate SmarTeam")
            Return False
        End If

        If CompFilename <> "" Then
            Composer.Open(CompFilename)
            Return True
        End If

        GUI = Session.GetService("SmGUISrv.SmCommonGUI")
        opendia = GUI.Dialogs.NewOpenDialog


        '******************************************
        'About class settings - possibilities
        'Restricted class setting -> here we also allow selection of instances of other classes which
        '   are able to handle active objects. For now we restrict to base class
        opendia.Classes = Session.MetaInfo.NewSmClasses
        ' Only the leaf classes of the Composer Project class are added to the dialog, not the
        ' class itself.
        clProj = Session.MetaInfo.SmClassByName(ftProject)
        'Everythime we start composer - we command it - this option can/should be removed again when we have perfected the tool
        'To allow automatic start of composer avoid implicit load of cadobject -> otherwise composer object reservation overtakes
        '   load of cadobject


        'Add subclasses
        For i = 0 To clProj.LeafClasses.Count - 1
            opendia.Classes.Add(clProj.LeafClasses(i).ClassId)
        Next

        '******************************************
        opendia.Caption = "Select Project to open"
        opendia.ShowModal()

        If opendia.ModalResult = SmGUISrv.ModalResultEnum.smOK Then

            Latest = opendia.SelectedObjects.Item(0).Clone()
            prin = opendia.SelectedMainClassObject
            '******************************************
            'Get the latest
            'Check state - in case of new or checked out - open latest - if checked in - check out latest
            'all other cases not allowed
            'First retrieve object
            Latest.Retrieve()
            Dim Filename As String
            Dim dir As String
            Filename = Latest.Value(attrFileName)
            Select Case CInt(Latest.Value(attrState))
                ' States 0 and 2 are new and checked out; the file opens only if it exists at
                ' DIRECTORY\FILE_NAME.
                Case 0, 2
                    'new or checked out
                    dir = Latest.Value(attrDirectory)

                    If IO.File.Exists(IO.Path.Combine(dir, Filename)) Then
                        Composer.Open(IO.Path.Combine(dir, Filename))
                    End If
                Case 1
                    'checkedin
                    Dim Funcpool As New FunctionPool
                    Dim res As SmGUISrv.ModalResultEnum
                    ' After a successful check-out the checked-out revision is fetched and
                    ' retrieved again, because its DIRECTORY and FILE_NAME point at the working
                    ' copy.
                    res = Funcpool.LifeCycleOperation(Latest, operCheckOut, True, True)
                    If res = SmGUISrv.ModalResultEnum.smOK Then
                        Latest = Latest.RetrieveLastRevisionObject(SmApplic.RevisionFilterEnum.smCheckedOutOnly)
                        Latest.Retrieve()
                        dir = Latest.Value(attrDirectory)
                        Filename = Latest.Value(attrFileName)
                        If IO.File.Exists(IO.Path.Combine(dir, Filename)) Then
                            Composer.Open(IO.Path.Combine(dir, Filename))
                        End If

                    End If
            End Select

            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Starts a SmarTeam session through FunctionPool with the given user and password, then copies
    ''' GSession into TheSession for GetNLSString. Returns StartSmarTeam's result.
    ''' </summary>
    Public Function Connect(Optional ByVal User As String = "", Optional ByVal Pwd As String = "") As Boolean
        Dim smartFunc As New FunctionPool

        Dim ok As Boolean

        ok = smartFunc.StartSmarTeam(User, Pwd, False)
        TheSession = GSession
        Return ok

    End Function

    ''' <summary>
    ''' Finds the project by folder and file under the Composer Project class and shows its
    ''' structure, or a not-found message.
    ''' </summary>
    Public Sub ShowStructure(ByVal Composer As DS3DVIAComposer.Application,
                             ByVal Directory As String, ByVal Filename As String)
        Dim Funcpool As FunctionPool
        Dim Proj As SmApplic.ISmObject, projClass As Integer
        Funcpool = New FunctionPool
        projClass = GSession.MetaInfo.SmClassByName(ftProject).ClassId

        Proj = Funcpool.GetObjectFromFileName(GSession, Directory, Filename, projClass)
        If Not Proj Is Nothing Then
            ShowStructure(Proj, Composer)
        Else
            ShowMessage("NotFoundInSmarTeam", "Project not found in SmarTeam")

        End If
        TheLicense.UnReleaseLUM()

    End Sub

    ''' <summary>
    ''' Finds the project by folder and file and shows it in the SmarTeam display, or a not-found
    ''' message.
    ''' </summary>
    Public Sub ShowData(ByVal Directory As String, ByVal Filename As String)
        Dim Funcpool As FunctionPool
        Dim Proj As SmApplic.ISmObject, ProjectClass As Integer
        Funcpool = New FunctionPool
        ProjectClass = GSession.MetaInfo.SmClassByName(ftProject).ClassId

        Proj = Funcpool.GetObjectFromFileName(GSession, Directory, Filename, ProjectClass)
        If Not Proj Is Nothing Then

            Funcpool.DisplayObject(Proj)
        Else
            ShowMessage("NotFoundInSmarTeam", "Project not found in SmarTeam")
        End If
    End Sub

    ''' <summary>
    ''' True when a Composer Project object points at the given folder and file name.
    ''' </summary>
    Private Function ExistsInSmarTeam(ByVal directory As String, ByVal filename As String) As Boolean
        Dim Proj As SmApplic.ISmObject, classid As Integer
        Dim Funcpool As New FunctionPool

        classid = GSession.MetaInfo.SmClassByName(ftProject).ClassId
        Proj = Funcpool.GetObjectFromFileName(GSession, directory, filename, classid)
        If Not Proj Is Nothing Then Return True
        Return False

    End Function
    ''' <summary>
    ''' Falls back to "EN" when no global session exists, so the message can still be localised
    ''' before connecting.
    ''' </summary>
    Public Sub ShowMessage(ByVal ID As String, ByVal deftxt As String)
        Dim txt As String
        txt = GetNLSText(If(GSession Is Nothing, "EN", GSession.DefaultLanguage), ID, deftxt)
        MsgBox(txt, MsgBoxStyle.Information, "3DSmartDocCreator Information")
    End Sub
    ''' <summary>
    ''' Reads the language from TheSession, which Connect fills, not from GSession.
    ''' </summary>
    Public Function GetNLSString(ByVal ID As String, ByVal deftxt As String) As String
        GetNLSString = GetNLSText(TheSession.DefaultLanguage, ID, deftxt)
    End Function

    ''' <summary>
    ''' Lists the objects in a document tree whose CheckAttribute flag is False, and with ShowFiles
    ''' displays them as missing converted files. The result is False on every path.
    ''' </summary>
    Public Function CheckFileExisting(ByVal Session As SmApplic.SmSession, ByVal FirstRec As SmRecList.SmRecordList, ByVal CheckAttribute As String, Optional ByVal ShowFiles As Boolean = False, Optional ByVal StopOnFirstMissingFile As Boolean = False) As Boolean
        'Detects if able to integrate assembly
        'Retrieve of Comp Obj and Assembly as subobject
        'Retrieve of output directory
        'Get list of all required files

        'REquired files are defined as filecollection in enterprise parameters
        'Step 1: validate if filecollection is present
        If MySettings Is Nothing Then
            MySettings = New Settings
            If Not MySettings.Load(Session) Then
                Return False
            End If
        End If
        'First: Get object and get file information

        Dim Doc As SmApplic.ISmObject = Session.ObjectStore.ObjectFromData(FirstRec.GetRecord(0), False).Clone()
        ' The document comes from record 0 and is cloned and retrieved before its tree is read.
        Doc.Retrieve()
        '******************************************
        'CheckattributeS est mis à 0 si le fichier geom n'est pas present


        Dim Funcpool As New FunctionPool
        Dim ColOfAttr As New Collection
        ColOfAttr.Add(CheckAttribute, Nothing, Nothing, Nothing)
        Dim TreeObjs As SmApplic.ISmCompositeObjects
        ' CheckAttribute is added as an extra tree column so each row carries the flag read below.
        TreeObjs = Funcpool.RetrieveTree(Doc, MySettings.IDAttributeName, "", ColOfAttr, Nothing, True)
        Dim iattr As Boolean
        Dim cmpObj As SmApplic.ISmCompositeObject
        Dim jj As Long
        Dim objs As SmApplic.ISmObjects
        Dim insobj As SmApplic.ISmObject, insret As Boolean
        If TreeObjs.Count > 0 Then
            objs = Session.ObjectStore.NewObjects
            For jj = 0 To TreeObjs.Count - 1
                cmpObj = TreeObjs.Item(jj)
                ' Rows are read with the "S." prefix; each row whose flag is False adds a
                ' retrieved clone of its S object to the list.
                iattr = cmpObj.Data.ValueAsBoolean("S." & CheckAttribute)
                If iattr = False Then
                    insobj = cmpObj.ItemByRole("S").Clone
                    insobj.Retrieve()
                    objs.Add(insobj)
                    insret = True
                End If

            Next
            ' The list is shown only when requested and when at least one object was found.
            If ShowFiles = True And insret = True Then
                Funcpool.DisplayObjects(Session.ObjectStore.CompositeObjectsFromData(objs.Data, False), SmGUISrv.ViewTypeEnum.smCompoundResult,
                   "Converted Files missing for these objects:", , True)
            End If
            'We deliberately do not stop in case of missing objects to test the SmartDocumentPrediction
            '******************************************
        End If
        '******************************************
        Return False
    End Function

    ''' <summary>
    ''' Passes fixed arguments and show to TheLicense.LicenseCheck.
    ''' </summary>
    Public Sub CheckLicense(Optional ByVal show As Boolean = False)
        TheLicense.LicenseCheck("TEST", 56576, "hggh", "blabla", show)
    End Sub
#End Region

End Class
