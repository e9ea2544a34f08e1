' Copies the documents linked to one project into another project within a SmarTeam session. The
' constructor resolves the configured sequence, the folder class and the list of extra fields to
' copy. BUILD_DOC_DEFAULT_STRUCTURE creates a new object for each document related to the source
' project and attaches it to the target project. It then copies each document's children, and
' Relate_Doc_Sub_Child recurses for deeper levels. Each copy gets a fresh DOC_ID, may get a vault
' file copied into a per-session work folder, and is checked in where the class allows it.
Imports SmarTeam.Std.Interop.SmarTeam
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Interop.SmarTeam.SmUtil
Imports System.IO
Imports System.Xml

Public Class DOCClass

    ''' <summary>
    ''' Set once in the constructor and shared by every method; all object-store, metadata and
    ''' service calls go through this session.
    ''' </summary>
    Private SmSession As ISmSession
    Private TargetProject As ISmObject
    Private SourceProject As ISmObject
    Private RefPmsId As Integer
    Private MaxNum As Integer
    Private CurIdx As Integer
    Private Sequence As ISmSequence
    ''' <summary>
    ''' Class id of the configured folder class; copies of this class are never checked in (see the
    ''' FolderClassID comparisons before each check-in).
    ''' </summary>
    Private FolderClassID As Short
    ''' <summary>
    ''' Created with the instance and never reset, so repeated BUILD_DOC_DEFAULT_STRUCTURE calls on
    ''' one instance keep adding to it. Keys are source object ids as strings, and each value is
    ''' built from the copy's class id, the copy's object id and the source object id.
    ''' </summary>
    Public ObjectCollection As New Collection
    ''' <summary>
    ''' Holds the extra attribute names copied verbatim from source to copy, 1-based as a VB
    ''' Collection. It stays Nothing when no CopyFields entry matches the document class, and the
    ''' copy loops check for that.
    ''' </summary>
    Public DocumentCollection As Collection
    ''' <summary>
    ''' Accumulates one entry per failed vault copy at any level and per failed check-in in
    ''' Relate_Doc_Sub_Child; nothing clears it between calls.
    ''' </summary>
    Public ErrString As String

    Public Sub New(ByRef _SmSession As ISmSession, ByRef _SourceProject As ISmObject, ByRef _TargetProject As ISmObject)
        SmSession = _SmSession
        SourceProject = _SourceProject
        TargetProject = _TargetProject

        ' Logical keys such as DOC_SEQUENCE are turned into the site's real names through
        ' PMSModule.GetRealName before any metadata lookup.
        Dim StrSeq As Object = PMSModule.GetRealName(SmSession, "DOC_SEQUENCE")
        Dim tmpFolder As SmClass
        tmpFolder = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "DOC_FOLDER_CLASS"))
        FolderClassID = tmpFolder.ClassId
        Sequence = SmSession.ObjectStore.Sequences.ItemByName(CStr(StrSeq))

        ' Expects an element whose children each carry a ClassName and a fields list. Only the
        ' child whose ClassName equals the real document class name fills DocumentCollection. If
        ' several children match, each creates a new Collection, so the last match wins.
        Dim node As XmlElement = PMSModule.GetRealXML(SmSession, "CopyFields")
        Dim i, j As Integer
        For i = 0 To node.ChildNodes.Count - 1
            If node.ChildNodes(i).Item("ClassName").InnerText = PMSModule.GetRealName(SmSession, "DOC_CLASS") Then
                DocumentCollection = New Collection
                For j = 0 To node.ChildNodes(i).Item("fields").ChildNodes.Count - 1
                    DocumentCollection.Add(node.ChildNodes(i).Item("fields").ChildNodes.Item(j).InnerText)
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns a message key or text only on the early exits. When the copy completes, execution
    ''' reaches End Function and the String result is Nothing.
    ''' </summary>
    Public Function BUILD_DOC_DEFAULT_STRUCTURE() As String
        Dim SmRecord1 As New SmRecList.SmRecord
        Dim UtilityService As SmUtil.ISmSessionUtil
        UtilityService = SmSession.Services("SmUtil.SmSessionUtil")
        Dim execute As Boolean = False
        Dim ChildrenOfProductDoc As ISmObjects
        Dim ConfirmOperationsLevel As ConfirmOperationEnum

        SmRecord1 = New SmRecList.SmRecord
        ' The same check-in record (CHECKININ_MODE = 1 as a small integer) is passed to every
        ' CheckIn call in this method.
        SmRecord1.AddHeader("CHECKININ_MODE", 2, SmRecList.SmDataTypesEnum.SM_DT_SMALLINT)
        SmRecord1.ValueAsSmallInt("CHECKININ_MODE") = 1

        Dim ObjectBehavior As ISmBehavior
        ' Works on a clone of the store's default behavior so that turning scripts off affects
        ' only the inserts, links and desktop adds made here.
        ObjectBehavior = SmSession.ObjectStore.DefaultBehavior.Clone
        ObjectBehavior.ConfirmOperations = ConfirmOperationEnum.SM_CFG_DEFAULT
        ObjectBehavior.InvokeScripts = False

        Dim CreateSimpleQuery As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
        Dim ChileClassID As Integer = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "DOC_CLASS")).ClassId
        Dim SourceProductDoc As Object = SourceProject
        ' A missing source project ends the run before any query, folder or object is created.
        If SourceProductDoc Is Nothing Then
            Return "PAGEBUILDDOCDEFAULTSTRUCTURE.ALERTMSG2"
        Else
            Dim DefaultValue As SmRecList.SmRecord
            DefaultValue = New SmRecList.SmRecord
            execute = True
            Dim SourceProductDocQuery As SmApplic.ISmQuery = SmSession.ObjectStore.NewQuery
            Dim SourceProductDocQueryDef As SmApplic.ISmQueryDefinition = SourceProductDocQuery.QueryDefinition
            Dim SourceProductDocQueryDefResultAtt As SmApplic.ISmQueryResultAttributes = SourceProductDocQueryDef.Select
            Dim SourceProductDocQueryDefRoles As SmApplic.ISmQueryRoles = SourceProductDocQueryDef.Roles
            ' The query uses role S for the document class and role L for the project relation
            ' class. It returns only OBJECT_ID and CLASS_ID of the related documents, so each hit
            ' is re-read in full at the top of the loop.
            Dim RelationClassID As Integer = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "DOC_PRJ_REL")).ClassId
            SourceProductDocQueryDefRoles.Add(ChileClassID, "S")
            SourceProductDocQueryDefRoles.Add(RelationClassID, "L")
            SourceProductDocQueryDefResultAtt.Add("OBJECT_ID", "S", False)
            SourceProductDocQueryDefResultAtt.Add("CLASS_ID", "S", False)
            Dim ProductDocObjects As ISmObjects
            ProductDocObjects = SourceProductDoc.RetrieveRelatedDesktopObjects(SourceProductDocQueryDef)
            ' A Nothing result is treated as a failure and thrown. An empty result returns a
            ' message, and no work folder is created in that case.
            If ProductDocObjects Is Nothing Then
                Throw New Exception("Can't retrieve object.")
            ElseIf ProductDocObjects.Count = 0 Then
                Return "No related desktop objects found"
            End If
            ' The folder is <home>\Work\<session name>. It is shared with every recursive level
            ' through the ByRef arguments of Relate_Doc_Sub_Child and removed at the end of a
            ' completed run.
            Dim TempDir1 As String = SmSession.Config.HomeDirectory & "\Work\" & SmSession.SessionName
            Dim dir1 As DirectoryInfo = New DirectoryInfo(TempDir1)
            If Not dir1.Exists Then dir1.Create()
            Dim i, j As Integer
            Dim DocumentObject, DocObject, SupersedeObject, ReplacedObject, ChildObject As ISmObject
            For i = 0 To ProductDocObjects.Count - 1
                DocumentObject = ProductDocObjects.Item(i)
                ' The query result carries only the two selected attributes, so the full document
                ' is fetched to read its name, state, file and configured fields.
                DocObject = SmSession.ObjectStore.RetrieveObject(DocumentObject.ClassId, DocumentObject.ObjectId)
                Dim ConveyorChild As ISmObject = SmSession.ObjectStore.NewObject(DocObject.ClassId)
                ConveyorChild.AddAllAttributes()
                ConveyorChild.FillDefaults()
                ' Project code and name come from the target project, not the source document.
                ' Child levels copy these two values from their new parent, so the whole tree
                ' carries the target project's values.
                ConveyorChild.Data.Value("CN_DOC_PRJCODE") = TargetProject.Data.Value(PMSModule.GetRealName(SmSession, "PRJ_CODE"))
                ConveyorChild.Data.Value("CN_DOC_PRJNAME") = TargetProject.Data.Value(PMSModule.GetRealName(SmSession, "PRJ_NAME"))
                ConveyorChild.Data.Value(PMSModule.GetRealName(SmSession, "DOC_NAME")) = DocObject.Data.Value(PMSModule.GetRealName(SmSession, "DOC_NAME"))
                If Not DocumentCollection Is Nothing Then
                    For j = 1 To DocumentCollection.Count
                        ConveyorChild.Data.Value(DocumentCollection.Item(j).ToString) = DocObject.Data.Value(DocumentCollection.Item(j).ToString)
                    Next
                End If
                ' Each copy draws the next global sequence value, so a source document and its
                ' copy never share a DOC_ID. A document met twice in one run also gets two
                ' different ids.
                ConveyorChild.Data.ValueAsString(PMSModule.GetRealName(SmSession, "DOC_ID")) = Sequence.IncrementGlobal
                If DocObject.Data.Headers.HeaderExists("FILE_NAME") Then
                    If DocObject.Data.Value("FILE_NAME") <> "" Then
                        Dim oFileTypeObject As ISmObject = SmSession.ObjectStore.RetrieveObject(SmSession.MetaInfo.SmClassByName("File Type").ClassId, DocObject.RetrieveFileType())
                        Dim oFileTypeObjectDescreption As String = oFileTypeObject.Data.ValueAsString("DESCRIPTION")
                        ' InStr returns 0 when the text is absent, so the file is handled only if
                        ' the file-type description contains none of the seven CAD names. For
                        ' example, a description of "SolidWorks Part" gives InStr 1 for
                        ' "SolidWorks". The block is then skipped and the copy keeps only its
                        ' defaulted file attributes.
                        If InStr(oFileTypeObjectDescreption, "CATIA") = 0 And InStr(oFileTypeObjectDescreption, "Cimatron") = 0 And InStr(oFileTypeObjectDescreption, "Inventor") = 0 And InStr(oFileTypeObjectDescreption, "MicroStation") = 0 And InStr(oFileTypeObjectDescreption, "ProE") = 0 And InStr(oFileTypeObjectDescreption, "SolidWorks") = 0 And InStr(oFileTypeObjectDescreption, "Solid Edge") = 0 Then
                            If Not dir1.Exists Then dir1.Create()
                            ' Only sources whose STATE lookup name is exactly "Checked In" or
                            ' "Released" have their file copied. Documents in any other state get
                            ' a copy without a file reference.
                            If (SmSession.ObjectStore.GetSmLookUp(CType(DocObject.Attributes("STATE").ReferencedClassId, Short), CType(DocObject.Data.Value("STATE"), Integer)).Name = "Checked In" Or SmSession.ObjectStore.GetSmLookUp(CType(DocObject.Attributes("STATE").ReferencedClassId, Short), CType(DocObject.Data.Value("STATE"), Integer)).Name = "Released") Then
                                Try
                                    ' A failed vault copy is logged and the run continues. The
                                    ' next lines still point the copy at the work folder, and the
                                    ' file-exists test before check-in then skips the check-in for
                                    ' it.
                                    DocObject.CopyFileFromVault(DocObject.Data.Value("CAD_REF_FILE_NAME"), TempDir1)
                                Catch ex As Exception
                                    ErrString += "Copy Error : " & TempDir1 & "\" & DocObject.Data.Value("CAD_REF_FILE_NAME") & "\n" & ex.Message.ToString & vbCr
                                End Try
                                ConveyorChild.Data.Value("FILE_NAME") = DocObject.Data.Value("CAD_REF_FILE_NAME")
                                ConveyorChild.Data.Value("DIRECTORY") = dir1.FullName
                                ConveyorChild.Data.Value("FILE_TYPE") = DocObject.Data.Value("FILE_TYPE")
                            End If
                        End If
                    End If
                End If
                ' The copy must be inserted before it gets an object id. That id is needed for
                ' ObjectCollection and for attaching the copy to the target project.
                ConveyorChild.InsertEx(ObjectBehavior)
                ' The key is the source object id: a source document reached twice keeps its
                ' first copy's entry.
                If Not ObjectCollection.Contains(CStr(DocObject.ObjectId)) Then ObjectCollection.Add(New STObject(ConveyorChild.ClassId, ConveyorChild.ObjectId, DocObject.ObjectId), CStr(DocObject.ObjectId))
                ' Only top-level copies are attached to the target project, using the same
                ' relation class that found the source documents. Deeper copies hang under their
                ' new parents through LinkToParentEx.
                ConveyorChild.AddToDesktopEx(TargetProject, RelationClassID, ObjectBehavior, SupersedeObject, ReplacedObject)
                Dim Objects As ISmOperation
                Dim QueryDef As ISmQueryDefinition = Nothing
                Dim NewObject As ISmObject = Nothing
                NewObject = ConveyorChild.Clone
                ' Check-in is attempted only for non-folder classes that define a CHECKIN
                ' operation and that the utility service allows on this object.
                If Not NewObject Is Nothing And FolderClassID <> NewObject.ClassId Then
                    Objects = SmSession.MetaInfo.OperationsForClass(NewObject.ClassId).ItemByName("CHECKIN")
                    If Not Objects Is Nothing Then
                        If UtilityService.OperationAllowedOnObject(NewObject, Objects) Then
                            ' When DIRECTORY is set, check-in runs only if <DIRECTORY>\<FILE_NAME>
                            ' exists in the work folder. Otherwise the object is checked in
                            ' without that test. Exceptions from CheckIn here are not caught and
                            ' end the whole run.
                            If Not NewObject.Data.Value("DIRECTORY") Is Nothing Then
                                Dim file As New FileInfo(NewObject.Data.Value("DIRECTORY") & "\" & NewObject.Data.Value("FILE_NAME"))
                                If file.Exists Then
                                    UtilityService.CheckIn(NewObject, SmRecord1)
                                End If
                            Else
                                UtilityService.CheckIn(NewObject, SmRecord1)  'SmUtil service
                            End If
                        End If
                    End If
                End If
                ' Reads the children of the source document, not of the new copy. The children
                ' loop reuses j, which the field-copy loop above has already finished with.
                ChildrenOfProductDoc = DocObject.RetrieveChildren(QueryDef)
                If ChildrenOfProductDoc.Count > 0 Then
                    For j = 0 To ChildrenOfProductDoc.Count - 1
                        ChildObject = ChildrenOfProductDoc.Item(j)
                        Dim DocObject2 As ISmObject = SmSession.ObjectStore.RetrieveObject(ChildObject.ClassId, ChildObject.ObjectId)
                        Dim SmRecord2 As SmRecList.SmRecord = Nothing
                        Dim ConveyorChild2 As ISmObject = SmSession.ObjectStore.NewObject(DocObject2.ClassId)
                        ConveyorChild2.AddAllAttributes()
                        ConveyorChild2.FillDefaults()
                        ' Second-level copies take project code and name from their new parent
                        ' copy, which already holds the target project's values.
                        ConveyorChild2.Data.Value("CN_DOC_PRJCODE") = ConveyorChild.Data.Value("CN_DOC_PRJCODE")
                        ConveyorChild2.Data.Value("CN_DOC_PRJNAME") = ConveyorChild.Data.Value("CN_DOC_PRJNAME")
                        ConveyorChild2.Data.Value(PMSModule.GetRealName(SmSession, "DOC_NAME")) = DocObject2.Data.Value(PMSModule.GetRealName(SmSession, "DOC_NAME"))
                        If Not DocumentCollection Is Nothing Then
                            For j2 As Integer = 1 To DocumentCollection.Count
                                ConveyorChild2.Data.Value(DocumentCollection.Item(j2).ToString) = DocObject2.Data.Value(DocumentCollection.Item(j2).ToString)
                            Next
                        End If
                        ConveyorChild2.Data.Value(PMSModule.GetRealName(SmSession, "DOC_ID")) = Sequence.IncrementGlobal
                        If DocObject2.Data.Headers.HeaderExists("FILE_NAME") Then
                            If DocObject2.Data.Value("FILE_NAME") <> "" Then
                                Dim oFileTypeObject As ISmObject = SmSession.ObjectStore.RetrieveObject(SmSession.MetaInfo.SmClassByName("File Type").ClassId, DocObject2.RetrieveFileType())
                                Dim oFileTypeObjectDescreption As String = oFileTypeObject.Data.ValueAsString("DESCRIPTION")
                                If InStr(oFileTypeObjectDescreption, "CATIA") = 0 And InStr(oFileTypeObjectDescreption, "Cimatron") = 0 And InStr(oFileTypeObjectDescreption, "Inventor") = 0 And InStr(oFileTypeObjectDescreption, "MicroStation") = 0 And InStr(oFileTypeObjectDescreption, "ProE") = 0 And InStr(oFileTypeObjectDescreption, "SolidWorks") = 0 And InStr(oFileTypeObjectDescreption, "Solid Edge") = 0 Then
                                    If Not dir1.Exists Then dir1.Create()
                                    If (SmSession.ObjectStore.GetSmLookUp(CType(DocObject2.Attributes("STATE").ReferencedClassId, Short), CType(DocObject2.Data.Value("STATE"), Integer)).Name = "Checked In" Or SmSession.ObjectStore.GetSmLookUp(CType(DocObject2.Attributes("STATE").ReferencedClassId, Short), CType(DocObject2.Data.Value("STATE"), Integer)).Name = "Released") Then
                                        Try
                                            DocObject2.CopyFileFromVault(DocObject2.Data.Value("CAD_REF_FILE_NAME"), TempDir1)
                                        Catch ex As Exception
                                            ErrString += "Copy Error : " & TempDir1 & "\" & DocObject2.Data.Value("CAD_REF_FILE_NAME") & "\n" & ex.Message.ToString & vbCr
                                        End Try
                                        ConveyorChild2.Data.Value("FILE_NAME") = DocObject2.Data.Value("CAD_REF_FILE_NAME")
                                        ConveyorChild2.Data.Value("DIRECTORY") = dir1.FullName
                                        ConveyorChild2.Data.Value("FILE_TYPE") = DocObject2.Data.Value("FILE_TYPE")
                                    End If
                                End If
                            End If
                        End If
                        ConveyorChild2.InsertEx(ObjectBehavior)
                        If Not ObjectCollection.Contains(CStr(DocObject2.ObjectId)) Then ObjectCollection.Add(New STObject(ConveyorChild2.ClassId, ConveyorChild2.ObjectId, DocObject2.ObjectId), CStr(DocObject2.ObjectId))
                        ' Places the new child under its parent's copy. Parent and child must both
                        ' be inserted before this link is made.
                        ConveyorChild2.LinkToParentEx(0, ConveyorChild, SmRecord2, ObjectBehavior)
                        Dim Retval2 As Long
                        ' Recursion starts from ChildObject, the source child, while
                        ' ConveyorChild2 becomes the parent for the next level. Deeper copies are
                        ' therefore inserted, linked and checked in before this child's own
                        ' check-in below.
                        Retval2 = Relate_Doc_Sub_Child(ConveyorChild2, ChildObject, TempDir1, dir1)
                        Dim NewObject2 As ISmObject = Nothing
                        NewObject2 = ConveyorChild2.Clone
                        If Not NewObject2 Is Nothing And FolderClassID <> NewObject2.ClassId Then
                            Objects = SmSession.MetaInfo.OperationsForClass(NewObject2.ClassId).ItemByName("CHECKIN")
                            If Not Objects Is Nothing Then
                                If UtilityService.OperationAllowedOnObject(NewObject2, Objects) Then
                                    If Not NewObject2.Data.Value("DIRECTORY") Is Nothing Then
                                        Dim file As New FileInfo(NewObject2.Data.Value("DIRECTORY") & "\" & NewObject2.Data.Value("FILE_NAME"))
                                        If file.Exists Then
                                            UtilityService.CheckIn(NewObject2, SmRecord1)
                                        End If
                                    Else
                                        UtilityService.CheckIn(NewObject2, SmRecord1)  'SmUtil service
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Next

            ' Deletes the work folder and every copied file recursively. This happens only after
            ' all levels have finished their check-ins, which read the files from this folder.
            If Directory.Exists(TempDir1) Then dir1.Delete(True)
        End If
    End Function

    ''' <summary>
    ''' DocumentObject is the already inserted copy that will parent the new objects, and
    ''' TempDocObject is the source whose children are copied. TempDir and dir must name the same
    ''' work folder. Recursion stops at a source with no children.
    ''' </summary>
    Public Function Relate_Doc_Sub_Child(ByVal DocumentObject As ISmObject, ByVal TempDocObject As ISmObject, ByRef TempDir As String, ByRef dir As DirectoryInfo) As Integer

        Dim SmRecord1 As New SmRecList.SmRecord
        Dim UtilityService As SmUtil.ISmSessionUtil
        UtilityService = SmSession.Services("SmUtil.SmSessionUtil")
        Dim execute As Boolean = False
        Dim ChildrenOfProductDoc As ISmObjects
        Dim ConfirmOperationsLevel As ConfirmOperationEnum

        SmRecord1 = New SmRecList.SmRecord
        SmRecord1.AddHeader("CHECKININ_MODE", 2, SmRecList.SmDataTypesEnum.SM_DT_SMALLINT)
        SmRecord1.ValueAsSmallInt("CHECKININ_MODE") = 1

        Dim ObjectBehavior As ISmBehavior
        ObjectBehavior = SmSession.ObjectStore.DefaultBehavior.Clone
        ObjectBehavior.ConfirmOperations = ConfirmOperationEnum.SM_CFG_DEFAULT
        ObjectBehavior.InvokeScripts = False

        Dim CreateSimpleQuery As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery

        Dim Objects As ISmOperation

        Dim SourceProductDoc As Object = New SmRecList.SmRecord
        execute = True
        Dim ChileClassID As Integer = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "DOC_FOLDER_CLASS")).ClassId
        Dim SourceProductDocQuery As SmApplic.ISmQueryDefinition = Nothing
        ' Children are read from the source object. A source with no children skips the loop,
        ' which ends this branch of the recursion.
        ChildrenOfProductDoc = TempDocObject.RetrieveChildren(SourceProductDocQuery)
        Dim DocumentObject2, DocObject As ISmObject
        Dim i, j As Integer
        If ChildrenOfProductDoc.Count > 0 Then
            For i = 0 To ChildrenOfProductDoc.Count - 1
                DocumentObject2 = ChildrenOfProductDoc.Item(i)
                DocObject = SmSession.ObjectStore.RetrieveObject(DocumentObject2.ClassId, DocumentObject2.ObjectId)
                Dim SmRecord2 As SmRecList.SmRecord = Nothing
                Dim ConveyorChild As ISmObject = SmSession.ObjectStore.NewObject(DocObject.ClassId)
                ConveyorChild.AddAllAttributes()
                ConveyorChild.FillDefaults()
                ' Project code and name are inherited from the parent copy rather than looked up
                ' again, so every depth ends up with the target project's values.
                ConveyorChild.Data.Value("CN_DOC_PRJCODE") = DocumentObject.Data.Value("CN_DOC_PRJCODE")
                ConveyorChild.Data.Value("CN_DOC_PRJNAME") = DocumentObject.Data.Value("CN_DOC_PRJNAME")
                ConveyorChild.Data.Value(PMSModule.GetRealName(SmSession, "DOC_NAME")) = DocObject.Data.Value(PMSModule.GetRealName(SmSession, "DOC_NAME"))
                If Not DocumentCollection Is Nothing Then
                    For j = 1 To DocumentCollection.Count
                        ConveyorChild.Data.Value(DocumentCollection.Item(j).ToString) = DocObject.Data.Value(DocumentCollection.Item(j).ToString)
                    Next
                End If
                ConveyorChild.Data.Value(PMSModule.GetRealName(SmSession, "DOC_ID")) = Sequence.IncrementGlobal
                If DocObject.Data.Headers.HeaderExists("FILE_NAME") Then
                    If DocObject.Data.Value("FILE_NAME") <> "" Then
                        Dim oFileTypeObject As ISmObject = SmSession.ObjectStore.RetrieveObject(SmSession.MetaInfo.SmClassByName("File Type").ClassId, DocObject.RetrieveFileType())
                        Dim oFileTypeObjectDescreption As String = oFileTypeObject.Data.ValueAsString("DESCRIPTION")
                        If InStr(oFileTypeObjectDescreption, "CATIA") = 0 And InStr(oFileTypeObjectDescreption, "Cimatron") = 0 And InStr(oFileTypeObjectDescreption, "Inventor") = 0 And InStr(oFileTypeObjectDescreption, "MicroStation") = 0 And InStr(oFileTypeObjectDescreption, "ProE") = 0 And InStr(oFileTypeObjectDescreption, "SolidWorks") = 0 And InStr(oFileTypeObjectDescreption, "Solid Edge") = 0 Then
                            ' Recreates the shared work folder if it is missing, because copies
                            ' may run at any depth before the top-level method deletes it.
                            If Not dir.Exists Then dir.Create()
                            If (SmSession.ObjectStore.GetSmLookUp(CType(DocObject.Attributes("STATE").ReferencedClassId, Short), CType(DocObject.Data.Value("STATE"), Integer)).Name = "Checked In" Or SmSession.ObjectStore.GetSmLookUp(CType(DocObject.Attributes("STATE").ReferencedClassId, Short), CType(DocObject.Data.Value("STATE"), Integer)).Name = "Released") Then
                                Try
                                    DocObject.CopyFileFromVault(DocObject.Data.Value("CAD_REF_FILE_NAME"), TempDir)
                                Catch ex As Exception
                                    ErrString += "Copy Error : " & TempDir & "\" & DocObject.Data.Value("CAD_REF_FILE_NAME") & "\n" & ex.Message.ToString & vbCr
                                End Try
                                ConveyorChild.Data.Value("FILE_NAME") = DocObject.Data.Value("CAD_REF_FILE_NAME")
                                ConveyorChild.Data.Value("DIRECTORY") = dir.FullName
                                ConveyorChild.Data.Value("FILE_TYPE") = DocObject.Data.Value("FILE_TYPE")
                            End If
                        End If
                    End If
                End If
                ConveyorChild.InsertEx(ObjectBehavior)
                If Not ObjectCollection.Contains(CStr(DocObject.ObjectId)) Then ObjectCollection.Add(New STObject(ConveyorChild.ClassId, ConveyorChild.ObjectId, DocObject.ObjectId), CStr(DocObject.ObjectId))
                ' Links the new copy under DocumentObject, the parent copy passed in by the
                ' caller, so the copied tree mirrors the source tree level by level.
                ConveyorChild.LinkToParentEx(0, DocumentObject, SmRecord2, ObjectBehavior)
                Dim NewObject1 As ISmObject = Nothing
                NewObject1 = ConveyorChild.Clone
                If Not NewObject1 Is Nothing And FolderClassID <> NewObject1.ClassId Then
                    Objects = SmSession.MetaInfo.OperationsForClass(NewObject1.ClassId).ItemByName("CHECKIN")
                    If Not Objects Is Nothing Then
                        If UtilityService.OperationAllowedOnObject(NewObject1, Objects) Then
                            If Not NewObject1.Data.Value("DIRECTORY") Is Nothing Then
                                Dim file As New FileInfo(NewObject1.Data.Value("DIRECTORY") & "\" & NewObject1.Data.Value("FILE_NAME"))
                                If file.Exists Then
                                    Try
                                        ' Unlike the top-level method, check-in failures at this
                                        ' depth are caught and logged with the source id and file
                                        ' name. The remaining children are still processed.
                                        UtilityService.CheckIn(NewObject1, SmRecord1)  'SmUtil service
                                    Catch ex As Exception
                                        ErrString += "CheckIn Error : " + DocObject.ObjectId.ToString() + "," & DocObject.Data.Value("CAD_REF_FILE_NAME") & "\n" & ex.Message.ToString & vbCr
                                    End Try
                                End If
                            Else
                                Try
                                    UtilityService.CheckIn(NewObject1, SmRecord1)  'SmUtil service
                                Catch ex As Exception
                                    ErrString += "CheckIn Error : " + DocObject.ObjectId.ToString() + "," & DocObject.Data.Value("CAD_REF_FILE_NAME") & "\n" & ex.Message.ToString & vbCr
                                End Try
                            End If
                        End If
                    End If
                End If
                Dim Retval As Integer
                ' Recurses with the new copy as parent and the source child DocumentObject2 as the
                ' tree to read. This happens after this child's check-in, so each object here is
                ' checked in before its descendants.
                Retval = Relate_Doc_Sub_Child(ConveyorChild, DocumentObject2, TempDir, dir)
            Next
        End If
    End Function
End Class
