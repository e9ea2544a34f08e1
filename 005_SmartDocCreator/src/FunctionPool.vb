' Wraps the SmarTeam COM API in one helper class: connecting and logging in, creating, inserting
' and linking objects, running queries, showing views and dialogs, lifecycle operations, starting
' workflows and formatting attribute values for display or integration. Retrieval methods take a
' class as an ISmClass, an id or a name, tried in that order, and clone the store's default
' behavior before changing confirmation or authorization settings. Many methods read or overwrite
' the shared Session field, and several use the Silent field, so both must be assigned before such
' methods run.
Imports SmarTeam.Std.Interop.SmarTeam
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Interop.SmarTeam.SmGUISrv
Imports SmarTeam.Std.Interop.SmarTeam.SmartFlow
Imports SmarTeam.Std.Interop.SmarTeam.SmIntegrationTools
Imports SmarTeam.Std.Interop.SmarTeam.SmUtil


''' <summary>
''' Holds no connection of its own beyond the Session and Silent fields. Callers pass sessions or
''' objects in, and many methods derive the session from obj.ObjectStore.Session. Some write that
''' session back into the Session field as a side effect: DisplayObjects, RetrieveTree,
''' GetItemFromCadObject, GetCadObjectFromItem, GetCadObjectsFromCompDoc,
''' GetPropValueListFromIntegration, GetPropValueListFromMapper and LinkwithDialog.
''' </summary>
Class FunctionPool
    ''' <summary>
    ''' Behavior passed to RetrieveRelationsEx in RetrieveMainObject and to RunEx in SelectObjects
    ''' and SelectProjects. It is used as is, so it must be assigned first. SelectObjects and
    ''' SelectProjects set its CheckAuthorization to False, and that setting stays in place for
    ''' every later use.
    ''' </summary>
    Public Silent As ISmBehavior
    ''' <summary>
    ''' Shared session for methods that take no session parameter. Several methods overwrite it from
    ''' the object they receive, so its value depends on the last such call.
    ''' </summary>
    Public Session As SmSession

    'Constants
    Private Const NO_VALUE_ASSIGNED = -32767
    ''' <summary>
    ''' Marker for an unset reference attribute. AttributeValue returns an empty string for it, and
    ''' MandatoryAttributeHasValue counts it as missing.
    ''' </summary>
    Private Const NO_REFERENCE_ASSIGNED = -2147483647
    ''' <summary>
    ''' Lifecycle state codes. GetStatus maps the same numbers, 0 to 4, to their display text.
    ''' </summary>
    Private Const CNEW As Integer = 0
    Private Const CCHECKIN As Integer = 1 ' Check a file of an object into a CAD file vault
    Private Const CRELEASED As Integer = 3 ' Approve a file of an object
    Private Const COBSOLETE As Integer = 4 ' Make released revisions of an object obsolete
    Private Const CCHECKOUT As Integer = 2 ' CheckOut a file of an object
    Private Const IdField As String = "TDM_ID"
    Public LastDone As String = ""
    ''' <summary>
    ''' When True, ShowDebugMessage pops up a message box for each progress step of StartSmarTeam.
    ''' The default False keeps the connection steps silent.
    ''' </summary>
    Public ShowDebug As Boolean = False


    ' // API
    Declare Sub Sleep Lib "kernel32" Alias "Sleep" (ByVal dwMilliseconds As  _
      Long)

    ''' <summary>
    ''' Shows progress text only when ShowDebug is True, so StartSmarTeam stays silent by default.
    ''' </summary>
    Private Sub ShowDebugMessage(ByVal Te As String)
        If ShowDebug Then
            MsgBox(Te)
        End If
    End Sub
    ''' <summary>
    ''' Connects to SmarTeam and returns True when a usable session is in Engine and Session, both
    ''' passed ByRef so the caller receives them. It first tries to attach to a running SmarTeam
    ''' application through COM. If none is registered, GetObject throws and a new engine is
    ''' initialized from SmTeam32.ini instead. When the engine already has a session, that first
    ''' session is reused without any login.
    ''' </summary>
    Function StartSmarTeam(ByRef Engine As SmEngine, ByRef Session As SmSession, Optional ByVal user As String = "", Optional ByVal Password As String = "", Optional ByVal AutoLogin As Boolean = False) As Boolean
        StartSmarTeam = False
        Dim ObjSmartTeam

        Dim LoginStatus As Boolean
        Dim Guiserv As SmGUISrv.SmGUIServices
        ShowDebugMessage("Connecting to SmarTeam")
        ' If SmarTeam already exists (either as stand-alone process or as an OLE automation server within Excel...)
        Try
            ' // interface with an existing SmarTeam.
            ShowDebugMessage("Connecting to existing SmarTeam Process")
            ' GetObject with an empty path returns the running instance registered under this
            ' ProgID, or raises an error that sends control to the Catch branch.
            ObjSmartTeam = GetObject(, "SmarTeam.SmApplication")
            Engine = ObjSmartTeam.Engine
            ShowDebugMessage("No SmarTeam Found")

        Catch ex As Exception
            ShowDebugMessage("Creating new Engine")
            Engine = New SmApplic.SmEngine
            ' Init must run on the new engine before any session is created on it.
            Engine.Init("SmTeam32.ini")
            Engine.UseMultiLanguage = True
            ShowDebugMessage("Engine initialized")
        End Try
        ' Zero sessions means nobody is logged in yet, so a session is created, connected and
        ' logged in. Otherwise the existing first session is taken as already logged in.
        If Engine.SessionsCount = 0 Then
            ShowDebugMessage("Creating Session")
            Session = Engine.CreateSession("", Engine.ConfigurationName)
            ShowDebugMessage("Session created")


            ' Opens the connection to the first database the engine lists, using its stored alias
            ' and password. With several databases configured, index 0 is the one used here.
            Session.OpenDatabaseConnection(Engine.Databases(0).Alias, Engine.Databases(0).Password, True)


            ' The login mode is chosen in priority order: explicit user or password, then
            ' AutoLogin with the first session's stored credentials, then the interactive login
            ' dialog. Either value being non-empty is enough; for example, user "" with password
            ' "x" still takes the explicit branch.
            If user <> "" Or Password <> "" Then
                ShowDebugMessage("Login with given Data")

                LoginStatus = Session.UserLogin(user, Password)

                ShowDebugMessage("Login")
            Else
                If AutoLogin Then
                    LoginStatus = Session.UserLogin(Engine.Sessions(0).UserMetaInfo.UserLogin, Engine.Sessions(0).UserMetaInfo.UserPassword)
                Else
                    ShowDebugMessage("Login with Dialog")
                    Guiserv = Session.GetService("SmGUISrv.SmGUIServices")
                    LoginStatus = Guiserv.GUIStore.Login()

                    ShowDebugMessage("Done with Dialog")
                End If

            End If

            ' A failed login closes the new session, terminates the engine if no session is left,
            ' and returns the False set at the start.
            If LoginStatus = False Then StopSmarTeam(Engine, Session) : Exit Function

            StartSmarTeam = LoginStatus

        Else
            Session = Engine.Sessions(0)
            StartSmarTeam = True
        End If

    End Function
    ''' <summary>
    ''' Same connection sequence as the overload above, but stores the engine and session in GEngine
    ''' and GSession instead of ByRef parameters, so later code reads them from there.
    ''' </summary>
    Function StartSmarTeam(Optional ByVal user As String = "", Optional ByVal Password As String = "", Optional ByVal AutoLogin As Boolean = False) As Boolean
        StartSmarTeam = False
        Dim ObjSmartTeam As Object
        Dim LoginStatus As Boolean
        Dim Guiserv As SmGUISrv.SmGUIServices
        ShowDebugMessage("Connecting to SmarTeam")
        ' If SmarTeam already exists (either as stand-alone process or as an OLE automation server within Excel...)
        Try
            ' // interface with an existing SmarTeam.
            ShowDebugMessage("Connecting to existing SmarTeam Process")
            ObjSmartTeam = GetObject(, "SmarTeam.SmApplication")
            GEngine = ObjSmartTeam.Engine
            ShowDebugMessage("No SmarTeam Found")

        Catch ex As Exception
            ShowDebugMessage("Creating new Engine")
            GEngine = New SmApplic.SmEngine
            GEngine.Init("SmTeam32.ini")
            GEngine.UseMultiLanguage = True
            ShowDebugMessage("Engine initialized")
        End Try
        If GEngine.SessionsCount = 0 Then
            ShowDebugMessage("Creating Session")
            GSession = GEngine.CreateSession("", GEngine.ConfigurationName)
            ShowDebugMessage("Session created")


            GSession.OpenDatabaseConnection(GEngine.Databases(0).Alias, GEngine.Databases(0).Password, True)


            If user <> "" Or Password <> "" Then
                ShowDebugMessage("Login with given Data")

                LoginStatus = GSession.UserLogin(user, Password)

                ShowDebugMessage("Login")
            Else
                If AutoLogin Then
                    LoginStatus = GSession.UserLogin(GEngine.Sessions(0).UserMetaInfo.UserLogin, GEngine.Sessions(0).UserMetaInfo.UserPassword)
                Else
                    ShowDebugMessage("Login with Dialog")
                    Guiserv = GSession.GetService("SmGUISrv.SmGUIServices")
                    LoginStatus = Guiserv.GUIStore.Login()

                    ShowDebugMessage("Done with Dialog")
                End If

            End If

            ' On failure the half-opened GSession is closed before returning False, so GSession
            ' and GEngine must not be used afterwards without reconnecting.
            If LoginStatus = False Then StopSmarTeam(GEngine, GSession) : Exit Function

            StartSmarTeam = LoginStatus

        Else
            ' An already running session is reused as is; no credentials are checked on this path.
            GSession = GEngine.Sessions(0)
            StartSmarTeam = True
        End If

    End Function

    ''' <summary>
    ''' Closes the given session if present, and terminates the engine only when it has no remaining
    ''' sessions. An engine still serving other open sessions stays alive.
    ''' </summary>
    Sub StopSmarTeam(ByRef Engine As SmEngine, ByRef Session As SmSession)
        Dim Silent As ISmBehavior

        If Not Session Is Nothing Then
            Session.Close()
        End If
        If Engine.SessionsCount = 0 Then Engine.Terminate()

    End Sub


    ''' <summary>
    ''' Fills every attribute that has a sequence with the next sequence value, skipping REVISION.
    ''' Headers are walked by index, and each header name is looked up as an attribute. The store's
    ''' Sequences collection returns the sequence bound to that attribute, or Nothing.
    ''' SaveSequenceValue is forwarded to IncrementValue: NewObject passes False by default, while
    ''' InitiateWorkflow passes True.
    ''' </summary>
    Public Sub IncrementSequences(ByRef obj As ISmObject, Optional ByVal SaveSequenceValue As Boolean = False)
        Dim i As Integer
        Dim AttribName As String
        Dim TheAttribute As ISmAttribute            ' one attribute, from the object's attributes collection
        Dim TheSeq As ISmSequence                         ' to hold the Sequence object of particular attribute
        For i = 0 To obj.Data.Headers.Count - 1
            AttribName = obj.Data.Headers.ItemByIndex(i).Name
            If AttribName <> "REVISION" Then
                TheAttribute = obj.Attributes.ItemByName(AttribName)
                TheSeq = obj.ObjectStore.Sequences.ItemByAttribute(TheAttribute)
                If Not TheSeq Is Nothing Then
                    ' The computed next value overwrites whatever the attribute held, including
                    ' defaults set just before in NewObject.
                    obj.Data.ValueAsString(AttribName) = TheSeq.IncrementValue(TheSeq.GetCurrentValue, SaveSequenceValue)
                End If

            End If
        Next i

    End Sub

    ''' <summary>
    ''' Creates an unsaved object of the chosen class, ready for editing or insertion. The class is
    ''' taken from cls, else from classid when it is greater than zero, else by looking up
    ''' ClassName. When none of them is given, the result is Nothing.
    ''' </summary>
    Public Function NewObject(ByRef Session As SmSession, Optional ByRef cls As ISmClass = Nothing, Optional ByVal classid As Short = 0, Optional ByVal ClassName As String = "", Optional ByVal SaveSequenceValue As Boolean = False) As ISmObject
        Dim ObjClassId As Short
        If Not cls Is Nothing Then
            ObjClassId = cls.ClassId
        ElseIf classid > 0 Then
            ObjClassId = classid
        ElseIf ClassName <> "" Then
            ObjClassId = Session.MetaInfo.SmClassByName(ClassName).ClassId
        Else
            Return Nothing
        End If
        NewObject = Session.ObjectStore.NewObject(ObjClassId)
        ' Attributes are added before defaults are set and sequences are incremented, because both
        ' later steps write into the object's data headers. IncrementSequences iterates those
        ' headers, so without AddAllAttributes it would find none to fill.
        NewObject.AddAllAttributes()
        NewObject.SetDefaultValues()
        Call IncrementSequences(NewObject, SaveSequenceValue)

    End Function

    ''' <summary>
    ''' Creates a new object, pre-fills its file fields, and lets the user edit it in the profile
    ''' card until every mandatory attribute has a value, then inserts it. Returns the inserted
    ''' object, or Nothing if the user cancels the card or the insert does not report success.
    ''' </summary>
    Function InsertObjectUsingProfileCard(ByRef Session As SmSession, Optional ByRef cls As ISmClass = Nothing, Optional ByVal classid As Short = 0, Optional ByVal ClassName As String = "", Optional ByVal FileType As String = "", Optional ByVal filename As String = "", Optional ByVal Directory As String = "", Optional ByVal ConfirmOperation As ConfirmOperationEnum = ConfirmOperationEnum.coConfirmNone) As ISmObject
        Dim ErrorString As String = ""
        Dim SmartInstance As SmIntegrationTools.SmIntegrationStore
        Dim MetaView As SmIntegrationTools.ISmIntegrationGUIStore
        Dim Done As Boolean

        ' ConfirmOperations is set on a clone rather than on the store's DefaultBehavior object
        ' itself.
        Dim DefaultBehavior As ISmBehavior = Session.ObjectStore.DefaultBehavior.Clone
        DefaultBehavior.ConfirmOperations = ConfirmOperation

        InsertObjectUsingProfileCard = Nothing
        Dim myObject As ISmObject = NewObject(Session, cls, classid, ClassName)

        If FileType <> "" Then
            ' FileType is matched against the DESCRIPTION of entries in the File Type lookup
            ' class, and the matching entry's Id is stored as the integer FILE_TYPE value.
            myObject.Data.ValueAsInteger("FILE_TYPE") = LookupObject(Session, , , "File Type", , , FileType).Id
        End If
        If Directory <> "" Then
            myObject.Data.ValueAsString("DIRECTORY") = Directory
        End If
        If filename <> "" Then
            ' A path containing a backslash is split at the last one. For example, D:\Proj\a.doc
            ' gives DIRECTORY D:\Proj\ (keeping the trailing backslash) and FILE_NAME a.doc. This
            ' overrides any Directory argument set just above.
            If InStrRev(filename, "\") > 0 Then
                myObject.Data.ValueAsString("DIRECTORY") = Left(filename, InStrRev(filename, "\"))
                myObject.Data.ValueAsString("FILE_NAME") = Mid(filename, InStrRev(filename, "\") + 1)
            Else
                myObject.Data.ValueAsString("FILE_NAME") = filename

            End If
        End If

        If myObject Is Nothing Then Exit Function
        SmartInstance = Session.GetService("SmIntegrationTool.SmIntegrationStore")
        ' The profile card is reopened after every failed mandatory check, with the missing
        ' attribute names shown in a system message. This repeats until all mandatory values are
        ' present, or until OpenObjectForAdd returns False.
        Do
            MetaView = SmartInstance.GetIntegrationGUIStore

            ' OpenObjectForAdd returning False ends the function with the Nothing set earlier, so
            ' nothing is inserted.
            If MetaView.OpenObjectForAdd(myObject, Nothing, Nothing) = False Then
                Exit Function
            End If
            Done = MandatoryAttributesHaveValues(myObject, ErrorString)
            If Done = False Then
                ' Passes the class external name and the comma-separated list of missing attribute
                ' names as the message parameters.
                DisplaySystemMessage(Session, 42, MessageDegree.mdError, myObject.SmClass.ExternalName, ErrorString)
            End If
        Loop While Done = False
        ' Only SmOperationSuccess counts. Any other result of InsertEx2 returns Nothing, even
        ' though the profile card was confirmed.
        If myObject.InsertEx2(DefaultBehavior) = DatabaseOperationResultEnum.SmOperationSuccess Then
            InsertObjectUsingProfileCard = myObject
        Else
            InsertObjectUsingProfileCard = Nothing
        End If


    End Function

    ''' <summary>
    ''' Assigns obj to the desktop under MainObject and returns the parent object left by
    ''' AddToDesktopEx. Returns Nothing when the class does not allow top-level assignment.
    ''' RefreshAllWindows takes precedence over RefreshActiveWindow; with both False, no window is
    ''' refreshed.
    ''' </summary>
    Public Function LinkObjectToDesktop(ByRef obj As ISmObject, ByRef MainObject As ISmObject, Optional ByVal ConfirmOperation As ConfirmOperationEnum = ConfirmOperationEnum.coConfirmNone, Optional ByVal RefreshActiveWindow As Boolean = False, Optional ByVal RefreshAllWindows As Boolean = False) As ISmObject
        LinkObjectToDesktop = Nothing
        Dim AddedObject As ISmObject = Nothing
        Dim Behavior As ISmBehavior = obj.ObjectStore.DefaultBehavior.Clone
        Dim ParentObject As ISmObject = Nothing
        Behavior.ConfirmOperations = ConfirmOperation


        ' Do Not Assign into Desktop Main Branch objects that prohibit assignments of this kind...
        If obj.SmClass.EnabledTopLevelAssignment Then
            ' ParentObject is passed in as Nothing, and whatever AddToDesktopEx leaves in it
            ' becomes the return value.
            obj.AddToDesktopEx(MainObject, 0, Behavior, AddedObject, ParentObject)
        End If

        If RefreshAllWindows Then
            ' The parent is refreshed as an insert because it gained an entry, while obj itself is
            ' refreshed as an update.
            If ParentObject IsNot Nothing Then RefreshAllSmarteamWindows(ParentObject, RefreshActionEnum.raeInsert) ' Refresh all open Smarteam windows
            RefreshAllSmarteamWindows(obj, RefreshActionEnum.raeUpdate)
        ElseIf RefreshActiveWindow Then
            If ParentObject IsNot Nothing Then RefreshActiveSmarteamWindow(ParentObject, RefreshActionEnum.raeInsert) ' Refresh active Smarteam window
            RefreshActiveSmarteamWindow(obj, RefreshActionEnum.raeUpdate)            ' Refresh the current active window
        End If

        LinkObjectToDesktop = ParentObject

    End Function

    ''' <summary>
    ''' Links Object1 to Object2 using the first link class the metadata allows between their
    ''' classes, and returns the result of LinkOneLevelEx. Any error, including an empty link class
    ''' list, jumps to L0, and the function returns Nothing.
    ''' </summary>
    Public Function LinkObjectToObject(ByRef Object1 As ISmObject, ByRef Object2 As ISmObject, Optional ByVal ConfirmOperation As ConfirmOperationEnum = ConfirmOperationEnum.coConfirmNone) As ISmObject
        On Error GoTo L0

        Dim Behavior As ISmBehavior = Object1.ObjectStore.DefaultBehavior.Clone
        Behavior.ConfirmOperations = ConfirmOperation

        Dim linkClasses As ISmClasses = Object1.SmClass.GeneralLinks.GetLinkClasses(Object2.ClassId)
        ' Index 0 picks the first link class returned. When several link classes connect the two
        ' classes, the others are not used here.
        LinkObjectToObject = Object1.LinkOneLevelEx(linkClasses(0).ClassId, Object2, Nothing, Behavior)
L0:
    End Function


    ''' <summary>
    ''' Links obj under Parent using the default hierarchical link class of the parent's class.
    ''' Errors jump to L0, which leaves the result Nothing and skips any window refresh.
    ''' </summary>
    Public Function LinkObjectToParent(ByRef obj As ISmObject, ByRef Parent As ISmObject, Optional ByVal ConfirmOperation As ConfirmOperationEnum = ConfirmOperationEnum.coConfirmNone, Optional ByVal RefreshActiveWindow As Boolean = False, Optional ByVal RefreshAllWindows As Boolean = False) As ISmObject
        On Error GoTo L0

        Dim result As ISmObject
        Dim Behavior As ISmBehavior = obj.ObjectStore.DefaultBehavior.Clone
        Behavior.ConfirmOperations = ConfirmOperation

        ' Link the object to the parent in the object hierarchy (SmTeam structure tree, DYNASHAPE models hierarchy tree...)
        result = obj.LinkToParentEx(Parent.SmClass.DefaultHierachicalClassId, Parent, Nothing, Behavior)

        ' Only the returned link result is refreshed, as an insert, either in all windows or only
        ' in the active one.
        If RefreshAllWindows Then
            RefreshAllSmarteamWindows(result, RefreshActionEnum.raeInsert)          ' Refresh all open Smarteam windows
        ElseIf RefreshActiveWindow Then
            RefreshActiveSmarteamWindow(result, RefreshActionEnum.raeInsert)        ' Refresh the current Smarteam window
        End If

        LinkObjectToParent = result

L0:


    End Function


    ''' <summary>
    ''' Finds the main object that obj is linked to. A relation query uses obj's class as F, the
    ''' main class as S, and the first link class between them as L; the first related object found
    ''' wins. If none is found and ConsiderParents is True, the same query is repeated for each
    ''' parent of obj in the returned order, stopping at the first hit. Otherwise the result is
    ''' Nothing.
    ''' </summary>
    Public Function RetrieveMainObject(ByRef obj As ISmObject, Optional ByVal ConsiderParents As Boolean = False) As ISmObject
        RetrieveMainObject = Nothing
        Dim i As Integer
        Dim ClassTypeOfForwardLinks As ISmClass
        Dim MainObjects As ISmObjects
        Dim QueryDefinition As ISmQueryDefinition
        Dim Result As ISmObjects
        Dim session As SmSession = obj.ObjectStore.Session

        ClassTypeOfForwardLinks = obj.SmClass.GeneralLinks.GetLinkClasses(session.MetaInfo.MainClassId)(0)
        QueryDefinition = session.ObjectStore.NewQueryDefinition
        QueryDefinition.Roles.Add(obj.ClassId, "F")
        QueryDefinition.Roles.Add(session.MetaInfo.MainClassId, "S")
        QueryDefinition.Roles.Add(ClassTypeOfForwardLinks.ClassId, "L")
        ' Me.Silent is the behavior for this call, so it must already be assigned.
        Result = obj.RetrieveRelationsEx(QueryDefinition, Me.Silent)
        If Result.Count > 0 Then
            RetrieveMainObject = Result(0)
            Exit Function
        Else
            ' Retrieve the object's parents
            If ConsiderParents Then
                MainObjects = obj.RetrieveParentsEx(Nothing, Me.Silent)
                If MainObjects IsNot Nothing Then
                    For i = 0 To MainObjects.Count - 1
                        ' Each parent may belong to a different class, so its link class to the
                        ' main class is looked up again rather than reusing the one found for obj.
                        ClassTypeOfForwardLinks = MainObjects(i).SmClass.GeneralLinks.GetLinkClasses(session.MetaInfo.MainClassId)(0)
                        QueryDefinition = session.ObjectStore.NewQueryDefinition
                        QueryDefinition.Roles.Add(MainObjects(i).ClassId, "F")
                        QueryDefinition.Roles.Add(session.MetaInfo.MainClassId, "S")
                        QueryDefinition.Roles.Add(ClassTypeOfForwardLinks.ClassId, "L")

                        ' Retrieve the MAINOBJECT for the objects parent
                        Result = MainObjects(i).RetrieveRelationsEx(QueryDefinition, Me.Silent)
                        If Result.Count > 0 Then
                            RetrieveMainObject = Result(0)
                            Exit Function
                        End If
                    Next i
                End If
            End If

        End If
        RetrieveMainObject = Nothing
    End Function

    ''' <summary>
    ''' Retrieves obj's children, optionally limited to one class given as cls, classid or
    ''' ClassName, in that priority. The S role carries that class with all its attributes selected.
    ''' With no class given, Nothing is passed as the query definition. An empty result is returned
    ''' as Nothing rather than as an empty collection, so callers must test for Nothing before
    ''' reading Count.
    ''' </summary>
    Function RetrieveChildren(ByRef obj As ISmObject, Optional ByRef cls As ISmClass = Nothing, Optional ByVal classid As Short = 0, Optional ByVal ClassName As String = "", Optional ByVal ConfirmOperation As ConfirmOperationEnum = ConfirmOperationEnum.coConfirmNone) As ISmObjects
        Dim ObjClassId As Short
        Dim QueryDefinition As ISmQueryDefinition
        Dim Behavior As ISmBehavior

        If Not cls Is Nothing Then
            ObjClassId = cls.ClassId
            QueryDefinition = obj.ObjectStore.NewQueryDefinition
            QueryDefinition.Roles.Add(ObjClassId, "S")
            QueryDefinition.Select.Add("*", "S")
        ElseIf classid > 0 Then
            ObjClassId = classid
            QueryDefinition = obj.ObjectStore.NewQueryDefinition
            QueryDefinition.Roles.Add(ObjClassId, "S")
            QueryDefinition.Select.Add("*", "S")
        ElseIf ClassName <> "" Then
            ObjClassId = obj.ObjectStore.Session.MetaInfo.SmClassByName(ClassName).ClassId
            QueryDefinition = obj.ObjectStore.NewQueryDefinition
            QueryDefinition.Roles.Add(ObjClassId, "S")
            QueryDefinition.Select.Add("*", "S")
        Else
            QueryDefinition = Nothing
        End If

        Behavior = obj.ObjectStore.DefaultBehavior.Clone
        Behavior.ConfirmOperations = ConfirmOperation
        ' Authorization checking is switched off and view authorization is set to voaAccepted.
        ' These settings are made on the clone, not on DefaultBehavior itself.
        Behavior.CheckAuthorization = False
        Behavior.ViewObjectAuthorization = ViewObjectAuthorizationEnum.voaAccepted

        RetrieveChildren = obj.RetrieveChildrenEx(QueryDefinition, Behavior)
        If RetrieveChildren.Count = 0 Then
            RetrieveChildren = Nothing
        End If
    End Function

    ''' <summary>
    ''' Same as RetrieveChildren, but adds a CLASS_ID condition on the S role. The Folder class is
    ''' looked up through the shared Session field, which must be set first. Unlike
    ''' RetrieveChildren, an empty result is returned as is.
    ''' </summary>
    Function RetrieveFolderChildren(ByRef obj As ISmObject, Optional ByRef cls As ISmClass = Nothing, Optional ByVal classid As Short = 0, Optional ByVal ClassName As String = "", Optional ByVal ConfirmOperation As ConfirmOperationEnum = ConfirmOperationEnum.coConfirmNone) As ISmObjects
        Dim ObjClassId As Short
        Dim FolderClass As ISmClass = Session.MetaInfo.SmClassByName("Folder")
        Dim QueryDefinition As ISmQueryDefinition
        Dim Behavior As ISmBehavior

        If Not cls Is Nothing Then
            ObjClassId = cls.ClassId
            QueryDefinition = obj.ObjectStore.NewQueryDefinition
            QueryDefinition.Roles.Add(ObjClassId, "S")
            QueryDefinition.Select.Add("*", "S")
        ElseIf classid > 0 Then
            ObjClassId = classid
            QueryDefinition = obj.ObjectStore.NewQueryDefinition
            QueryDefinition.Roles.Add(ObjClassId, "S")
            QueryDefinition.Select.Add("*", "S")
        ElseIf ClassName <> "" Then
            ObjClassId = obj.ObjectStore.Session.MetaInfo.SmClassByName(ClassName).ClassId
            QueryDefinition = obj.ObjectStore.NewQueryDefinition
            QueryDefinition.Roles.Add(ObjClassId, "S")
            QueryDefinition.Select.Add("*", "S")

        Else
            QueryDefinition = Nothing
        End If

        ' Restricts the S role to objects whose CLASS_ID equals the Folder class id.
        QueryDefinition.Where.Add("", "CLASS_ID", "=", FolderClass.ClassId, , "S")

        Behavior = obj.ObjectStore.DefaultBehavior.Clone
        Behavior.ConfirmOperations = ConfirmOperation
        Behavior.CheckAuthorization = False
        Behavior.ViewObjectAuthorization = ViewObjectAuthorizationEnum.voaAccepted
        RetrieveFolderChildren = obj.RetrieveChildrenEx(QueryDefinition, Behavior)

    End Function

    ''' <summary>
    ''' Variant of RetrieveChildren that returns composite objects including the link records,
    ''' through RetrieveChildrenAndLinksEx. An empty result is returned unchanged rather than as
    ''' Nothing.
    ''' </summary>
    Function RetrieveChildrenAndLinks(ByRef obj As ISmObject, Optional ByRef cls As ISmClass = Nothing, Optional ByVal classid As Short = 0, Optional ByVal ClassName As String = "", Optional ByVal ConfirmOperation As ConfirmOperationEnum = ConfirmOperationEnum.coConfirmNone) As ISmCompositeObjects
        Dim ObjClassId As Short
        Dim QueryDefinition As ISmQueryDefinition
        Dim Behavior As ISmBehavior

        If Not cls Is Nothing Then
            ObjClassId = cls.ClassId
            QueryDefinition = obj.ObjectStore.NewQueryDefinition
            QueryDefinition.Roles.Add(ObjClassId, "S")
            QueryDefinition.Select.Add("*", "S")
        ElseIf classid > 0 Then
            ObjClassId = classid
            QueryDefinition = obj.ObjectStore.NewQueryDefinition
            QueryDefinition.Roles.Add(ObjClassId, "S")
            QueryDefinition.Select.Add("*", "S")
        ElseIf ClassName <> "" Then
            ObjClassId = obj.ObjectStore.Session.MetaInfo.SmClassByName(ClassName).ClassId
            QueryDefinition = obj.ObjectStore.NewQueryDefinition
            QueryDefinition.Roles.Add(ObjClassId, "S")
            QueryDefinition.Select.Add("*", "S")
        Else
            QueryDefinition = Nothing
        End If

        Behavior = obj.ObjectStore.DefaultBehavior.Clone
        Behavior.ConfirmOperations = ConfirmOperation
        Behavior.CheckAuthorization = False
        Behavior.ViewObjectAuthorization = ViewObjectAuthorizationEnum.voaAccepted
        RetrieveChildrenAndLinks = obj.RetrieveChildrenAndLinksEx(QueryDefinition, Behavior)
    End Function
    ''' <summary>
    ''' Retrieves obj's parents with the same optional class filter and the same authorization
    ''' settings as RetrieveChildren. The result is returned as RetrieveParentsEx delivers it.
    ''' </summary>
    Function RetrieveParents(ByRef obj As ISmObject, Optional ByRef cls As ISmClass = Nothing, Optional ByVal classid As Short = 0, Optional ByVal ClassName As String = "", Optional ByVal ConfirmOperation As ConfirmOperationEnum = ConfirmOperationEnum.coConfirmNone) As ISmObjects
        Dim ObjClassId As Short
        Dim QueryDefinition As ISmQueryDefinition
        Dim Behavior As ISmBehavior

        If Not cls Is Nothing Then
            ObjClassId = cls.ClassId
            QueryDefinition = obj.ObjectStore.NewQueryDefinition
            QueryDefinition.Roles.Add(ObjClassId, "S")
            QueryDefinition.Select.Add("*", "S")
        ElseIf classid > 0 Then
            ObjClassId = classid
            QueryDefinition = obj.ObjectStore.NewQueryDefinition
            QueryDefinition.Roles.Add(ObjClassId, "S")
            QueryDefinition.Select.Add("*", "S")
        ElseIf ClassName <> "" Then
            ObjClassId = obj.ObjectStore.Session.MetaInfo.SmClassByName(ClassName).ClassId
            QueryDefinition = obj.ObjectStore.NewQueryDefinition
            QueryDefinition.Roles.Add(ObjClassId, "S")
            QueryDefinition.Select.Add("*", "S")
        Else
            QueryDefinition = Nothing
        End If


        Behavior = obj.ObjectStore.DefaultBehavior.Clone
        Behavior.ConfirmOperations = ConfirmOperation
        Behavior.CheckAuthorization = False
        Behavior.ViewObjectAuthorization = ViewObjectAuthorizationEnum.voaAccepted
        RetrieveParents = obj.RetrieveParentsEx(QueryDefinition, Behavior)
    End Function

    ''' <summary>
    ''' Like RetrieveParents, but returns composite objects that also carry the link data.
    ''' </summary>
    Function RetrieveParentsAndLinks(ByRef obj As ISmObject, Optional ByRef cls As ISmClass = Nothing, Optional ByVal classid As Short = 0, Optional ByVal ClassName As String = "", Optional ByVal ConfirmOperation As ConfirmOperationEnum = ConfirmOperationEnum.coConfirmNone) As ISmCompositeObjects
        Dim ObjClassId As Short
        Dim QueryDefinition As ISmQueryDefinition
        Dim Behavior As ISmBehavior

        If Not cls Is Nothing Then
            ObjClassId = cls.ClassId
            QueryDefinition = obj.ObjectStore.NewQueryDefinition
            QueryDefinition.Roles.Add(ObjClassId, "S")
            QueryDefinition.Select.Add("*", "S")
        ElseIf classid > 0 Then
            ObjClassId = classid
            QueryDefinition = obj.ObjectStore.NewQueryDefinition
            QueryDefinition.Roles.Add(ObjClassId, "S")
            QueryDefinition.Select.Add("*", "S")
        ElseIf ClassName <> "" Then
            ObjClassId = obj.ObjectStore.Session.MetaInfo.SmClassByName(ClassName).ClassId
            QueryDefinition = obj.ObjectStore.NewQueryDefinition
            QueryDefinition.Roles.Add(ObjClassId, "S")
            QueryDefinition.Select.Add("*", "S")
        Else
            QueryDefinition = Nothing
        End If


        Behavior = obj.ObjectStore.DefaultBehavior.Clone
        Behavior.ConfirmOperations = ConfirmOperation
        Behavior.CheckAuthorization = False
        Behavior.ViewObjectAuthorization = ViewObjectAuthorizationEnum.voaAccepted
        RetrieveParentsAndLinks = obj.RetrieveParentsAndLinksEx(QueryDefinition, Behavior)
    End Function

    ''' <summary>
    ''' Retrieves objects related to obj through RetrieveRelationsEx, with the same class filter
    ''' rules and authorization settings as the child and parent retrievals.
    ''' </summary>
    Function RetrieveRelations(ByRef obj As ISmObject, Optional ByRef cls As ISmClass = Nothing, Optional ByVal classid As Short = 0, Optional ByVal ClassName As String = "", Optional ByVal ConfirmOperation As ConfirmOperationEnum = ConfirmOperationEnum.coConfirmNone) As ISmObjects
        Dim ObjClassId As Short
        Dim QueryDefinition As ISmQueryDefinition
        Dim Behavior As ISmBehavior

        If Not cls Is Nothing Then
            ObjClassId = cls.ClassId
            QueryDefinition = obj.ObjectStore.NewQueryDefinition
            QueryDefinition.Roles.Add(ObjClassId, "S")
            QueryDefinition.Select.Add("*", "S")
        ElseIf classid > 0 Then
            ObjClassId = classid
            QueryDefinition = obj.ObjectStore.NewQueryDefinition
            QueryDefinition.Roles.Add(ObjClassId, "S")
            QueryDefinition.Select.Add("*", "S")
        ElseIf ClassName <> "" Then
            ObjClassId = obj.ObjectStore.Session.MetaInfo.SmClassByName(ClassName).ClassId
            QueryDefinition = obj.ObjectStore.NewQueryDefinition
            QueryDefinition.Roles.Add(ObjClassId, "S")
            QueryDefinition.Select.Add("*", "S")
        Else
            QueryDefinition = Nothing
        End If

        Behavior = obj.ObjectStore.DefaultBehavior.Clone
        Behavior.ConfirmOperations = ConfirmOperation
        Behavior.CheckAuthorization = False
        Behavior.ViewObjectAuthorization = ViewObjectAuthorizationEnum.voaAccepted
        RetrieveRelations = obj.RetrieveRelationsEx(QueryDefinition, Behavior)

    End Function
    ''' <summary>
    ''' Like RetrieveRelations, but adds the Documents Projects Relation class as the L role, so
    ''' only relations through that link class are returned. The link class is looked up through the
    ''' shared Session field.
    ''' </summary>
    Function RetrieveDocRelations(ByRef obj As ISmObject, Optional ByRef cls As ISmClass = Nothing, Optional ByVal classid As Short = 0, Optional ByVal ClassName As String = "", Optional ByVal ConfirmOperation As ConfirmOperationEnum = ConfirmOperationEnum.coConfirmNone) As ISmObjects
        Dim ObjClassId As Short
        Dim QueryDefinition As ISmQueryDefinition
        Dim Behavior As ISmBehavior
        Dim linkclass As ISmClass = Session.MetaInfo.SmClassByName("Documents Projects Relation")
        If Not cls Is Nothing Then
            ObjClassId = cls.ClassId
            QueryDefinition = obj.ObjectStore.NewQueryDefinition
            QueryDefinition.Roles.Add(ObjClassId, "S")
            QueryDefinition.Select.Add("*", "S")
        ElseIf classid > 0 Then
            ObjClassId = classid
            QueryDefinition = obj.ObjectStore.NewQueryDefinition
            QueryDefinition.Roles.Add(ObjClassId, "S")
            QueryDefinition.Select.Add("*", "S")
        ElseIf ClassName <> "" Then
            ObjClassId = obj.ObjectStore.Session.MetaInfo.SmClassByName(ClassName).ClassId
            QueryDefinition = obj.ObjectStore.NewQueryDefinition
            QueryDefinition.Roles.Add(ObjClassId, "S")
            QueryDefinition.Select.Add("*", "S")
        Else
            QueryDefinition = Nothing
        End If

        QueryDefinition.Roles.Add((linkclass.ClassId), "L")
        Behavior = obj.ObjectStore.DefaultBehavior.Clone
        Behavior.ConfirmOperations = ConfirmOperation
        Behavior.CheckAuthorization = False
        Behavior.ViewObjectAuthorization = ViewObjectAuthorizationEnum.voaAccepted
        RetrieveDocRelations = obj.RetrieveRelationsEx(QueryDefinition, Behavior)

    End Function

    ''' <summary>
    ''' Composite-object variant of RetrieveRelations, returning related objects together with their
    ''' link data.
    ''' </summary>
    Function RetrieveRelationsAndLinks(ByRef obj As ISmObject, Optional ByRef cls As ISmClass = Nothing, Optional ByVal classid As Short = 0, Optional ByVal ClassName As String = "", Optional ByVal ConfirmOperation As ConfirmOperationEnum = ConfirmOperationEnum.coConfirmNone) As ISmCompositeObjects
        Dim ObjClassId As Short
        Dim QueryDefinition As ISmQueryDefinition
        Dim Behavior As ISmBehavior

        If Not cls Is Nothing Then
            ObjClassId = cls.ClassId
            QueryDefinition = obj.ObjectStore.NewQueryDefinition
            QueryDefinition.Roles.Add(ObjClassId, "S")
            QueryDefinition.Select.Add("*", "S")
        ElseIf classid > 0 Then
            ObjClassId = classid
            QueryDefinition = obj.ObjectStore.NewQueryDefinition
            QueryDefinition.Roles.Add(ObjClassId, "S")
            QueryDefinition.Select.Add("*", "S")
        ElseIf ClassName <> "" Then
            ObjClassId = obj.ObjectStore.Session.MetaInfo.SmClassByName(ClassName).ClassId
            QueryDefinition = obj.ObjectStore.NewQueryDefinition
            QueryDefinition.Roles.Add(ObjClassId, "S")
            QueryDefinition.Select.Add("*", "S")
        Else
            QueryDefinition = Nothing
        End If

        Behavior = obj.ObjectStore.DefaultBehavior.Clone
        Behavior.ConfirmOperations = ConfirmOperation
        Behavior.CheckAuthorization = False
        Behavior.ViewObjectAuthorization = ViewObjectAuthorizationEnum.voaAccepted
        RetrieveRelationsAndLinks = obj.RetrieveRelationsAndLinksEx(QueryDefinition, Behavior)
    End Function


    ''' <summary>
    ''' Opens the common query-and-select dialog. Returns the first object of the first selected
    ''' group when the dialog returns 1, else Nothing.
    ''' </summary>
    Public Function SelectSingleObjectFromQuery(ByRef Session As SmSession) As ISmObject
        Dim cgui As SmGUISrv.SmCommonGUI
        Dim MObjs As ISmMultiObjects = Nothing
        ' Show a dialog window for query and select a user
        cgui = Session.GetService("SmGUISrv.SmCommonGUI")
        If cgui.Dialogs.ExecuteSelectFromQueryResult(MObjs) = 1 Then
            ' MObjs holds one object list per selection group; only item 0 of group 0 is returned.
            Dim Objs As ISmObjects = MObjs(0)
            SelectSingleObjectFromQuery = Objs(0)
        Else
            SelectSingleObjectFromQuery = Nothing
        End If

    End Function

    ''' <summary>
    ''' Returns one entry of a lookup class. All rows of the class table are read, ordered by
    ''' value_order. An entry is then chosen by the first selector given: IndexOrder as a zero-based
    ''' row position in that order, else ValueOrder matched against VALUE_ORDER, else description
    ''' matched exactly against DESCRIPTION. For example, IndexOrder 0 picks the row with the lowest
    ''' value_order. Returns Nothing when no class is given, the table is empty, no selector is
    ''' given, or nothing matches.
    ''' </summary>
    Public Function LookupObject(ByRef Session As SmSession, Optional ByRef Class_Renamed As ISmClass = Nothing, Optional ByVal classid As Short = 0, Optional ByVal ClassName As String = "", Optional ByVal IndexOrder As Short = -1, Optional ByVal ValueOrder As Short = -1, Optional ByVal description As String = "") As ISmLookUpObject
        Dim Look As ISmLookUpObject = Nothing
        Dim LookClass As ISmClass
        Dim Query As ISmSimpleQuery
        Dim i As Integer
        If Not Class_Renamed Is Nothing Then
            LookClass = Class_Renamed
        ElseIf classid > 0 Then
            LookClass = Session.MetaInfo.SmClass(classid)
        ElseIf ClassName <> "" Then
            LookClass = Session.MetaInfo.SmClassByName(ClassName)
        Else
            Return Nothing
        End If

        Query = Session.ObjectStore.NewSimpleQuery
        ' The class's table name is concatenated into the SQL text, and that table must have a
        ' value_order column for the ORDER BY.
        Query.SelectStatement = "select * from " & LookClass.TableName & " order by value_order"
        Query.Run()
        If Query.QueryResult.RecordCount > 0 Then
            If IndexOrder >= 0 Then
                ' IndexOrder is used directly as a record position, so it must lie between 0 and
                ' RecordCount - 1.
                Look = Session.ObjectStore.GetSmLookUp(LookClass.ClassId, Query.QueryResult.GetRecord(IndexOrder).ValueAsInteger("OBJECT_ID"))
            ElseIf ValueOrder >= 0 Then
                For i = 0 To Query.QueryResult.RecordCount - 1
                    If Query.QueryResult.GetRecord(i).ValueAsInteger("VALUE_ORDER") = ValueOrder Then
                        Look = Session.ObjectStore.GetSmLookUp(LookClass.ClassId, Query.QueryResult.GetRecord(i).ValueAsInteger("OBJECT_ID"))
                        Exit For
                    End If
                Next
            ElseIf description <> "" Then
                For i = 0 To Query.QueryResult.RecordCount - 1
                    If Query.QueryResult.GetRecord(i).ValueAsString("DESCRIPTION") = description Then
                        Look = Session.ObjectStore.GetSmLookUp(LookClass.ClassId, Query.QueryResult.GetRecord(i).ValueAsInteger("OBJECT_ID"))
                        Exit For
                    End If
                Next
            End If
        End If

        LookupObject = Look

    End Function

    ''' <summary>
    ''' Returns the first object of a class whose Attrib equals Value, optionally filtered by
    ''' revision, or Nothing. CLASS_ID and OBJECT_ID are selected along with Attrib, and
    ''' ObjectFromData builds the object from that record. With Attrib empty, no condition is added
    ''' and the first object of the class is returned.
    ''' </summary>
    Public Function SelectObject(ByRef Session As SmSession, Optional ByRef Class_Renamed As ISmClass = Nothing, Optional ByVal classid As Short = 0, Optional ByVal ClassName As String = "", Optional ByVal Attrib As String = "", Optional ByVal Value As String = "", Optional ByVal RevisionRole As RevisionFilterEnum = RevisionFilterEnum.rfeNone) As ISmObject
        Dim LookClass As ISmClass
        Dim qquery As ISmQuery
        Dim Behavior As ISmBehavior
        Behavior = Session.ObjectStore.DefaultBehavior.Clone
        SelectObject = Nothing
        If Not Class_Renamed Is Nothing Then
            LookClass = Class_Renamed
        ElseIf classid > 0 Then
            LookClass = Session.MetaInfo.SmClass(classid)
        ElseIf ClassName <> "" Then
            LookClass = Session.MetaInfo.SmClassByName(ClassName)
        Else
            Return Nothing
        End If
        qquery = Session.ObjectStore.NewQuery
        qquery.QueryDefinition.Roles.Add(LookClass.ClassId, "F")
        qquery.QueryDefinition.Select.Add(Attrib, "F")
        qquery.QueryDefinition.Select.Add("CLASS_ID", "F")
        qquery.QueryDefinition.Select.Add("OBJECT_ID", "F")
        If RevisionRole <> RevisionFilterEnum.rfeNone Then
            ' A revision filter is added only when RevisionRole is something other than rfeNone.
            ' The two date arguments are passed as Date.MinValue.
            qquery.QueryDefinition.FilterRoles.Add(False, Date.MinValue, Date.MinValue, False, (RevisionRole), "F")
        End If
        If Attrib <> "" Then
            qquery.QueryDefinition.Where.Add("", Attrib, "=", Value, , "F")
        End If
        ' These authorization settings apply to this method's own clone of the default behavior,
        ' not to the shared Silent field.
        Behavior.CheckAuthorization = False
        Behavior.ViewObjectAuthorization = ViewObjectAuthorizationEnum.voaAccepted
        qquery.RunEx(Behavior)
        If qquery.QueryResult.RecordCount > 0 Then
            ' Only record 0 is used. When several objects match, which one comes first depends on
            ' the query's order, and no order is set here.
            SelectObject = Session.ObjectStore.ObjectFromData(qquery.QueryResult.GetRecord(0), True)
        End If

    End Function


    ''' <summary>
    ''' Returns all objects of a class whose Attrib equals Value, or every object of the class when
    ''' Attrib is empty. Returns Nothing when there are no records.
    ''' </summary>
    Function SelectObjects(ByRef Session As SmSession, Optional ByRef Class_Renamed As ISmClass = Nothing, Optional ByVal classid As Short = 0, Optional ByVal ClassName As String = "", Optional ByVal Attrib As String = "", Optional ByVal Value As String = "") As ISmObjects
        Dim LookClass As ISmClass
        Dim qquery As ISmQuery

        SelectObjects = Nothing
        If Not Class_Renamed Is Nothing Then
            LookClass = Class_Renamed
        ElseIf classid > 0 Then
            LookClass = Session.MetaInfo.SmClass(classid)
        ElseIf ClassName <> "" Then
            LookClass = Session.MetaInfo.SmClassByName(ClassName)
        Else
            Return Nothing
        End If
        qquery = Session.ObjectStore.NewQuery
        qquery.QueryDefinition.Roles.Add(LookClass.ClassId, "F")
        qquery.QueryDefinition.Select.Add(Attrib, "F")
        qquery.QueryDefinition.Select.Add("OBJECT_ID", "F")
        qquery.QueryDefinition.Select.Add("CLASS_ID", "F")


        If Attrib <> "" Then
            qquery.QueryDefinition.Where.Add("", Attrib, "=", Value, , "F")
        End If
        ' Writes CheckAuthorization = False into the shared Silent behavior. The change therefore
        ' also affects RetrieveMainObject and every later call that uses Silent.
        Silent.CheckAuthorization = False
        qquery.RunEx(Silent)
        If qquery.QueryResult.RecordCount > 0 Then
            SelectObjects = Session.ObjectStore.ObjectsFromData(qquery.QueryResult, False)
        End If

    End Function

    ''' <summary>
    ''' Same query as SelectObjects, plus TDM_DESCRIPTION, with the results ordered by that
    ''' description.
    ''' </summary>
    Function SelectProjects(ByRef Session As SmSession, Optional ByRef Class_Renamed As ISmClass = Nothing, Optional ByVal classid As Short = 0, Optional ByVal ClassName As String = "", Optional ByVal Attrib As String = "", Optional ByVal Value As String = "") As ISmObjects
        Dim LookClass As ISmClass
        Dim qquery As ISmQuery

        SelectProjects = Nothing
        If Not Class_Renamed Is Nothing Then
            LookClass = Class_Renamed
        ElseIf classid > 0 Then
            LookClass = Session.MetaInfo.SmClass(classid)
        ElseIf ClassName <> "" Then
            LookClass = Session.MetaInfo.SmClassByName(ClassName)
        Else
            Return Nothing
        End If
        qquery = Session.ObjectStore.NewQuery
        qquery.QueryDefinition.Roles.Add(LookClass.ClassId, "F")
        qquery.QueryDefinition.Select.Add(Attrib, "F")
        qquery.QueryDefinition.Select.Add("OBJECT_ID", "F")
        qquery.QueryDefinition.Select.Add("CLASS_ID", "F")
        qquery.QueryDefinition.Select.Add("TDM_DESCRIPTION", "F")
        qquery.QueryDefinition.OrderBy.Add("TDM_DESCRIPTION", 1, , "F")

        If Attrib <> "" Then
            qquery.QueryDefinition.Where.Add("", Attrib, "=", Value, , "F")
        End If
        Silent.CheckAuthorization = False
        qquery.RunEx(Silent)
        If qquery.QueryResult.RecordCount > 0 Then
            SelectProjects = Session.ObjectStore.ObjectsFromData(qquery.QueryResult, False)
        End If

    End Function

    ''' <summary>
    ''' Runs sqlstring unchanged through a simple query and converts every returned row to an object
    ''' through ObjectsFromData. No rows gives Nothing. sqlstring is declared ByRef but is only read
    ''' here.
    ''' </summary>
    Public Function SelectObjectsSQL(ByRef Session As SmSession, ByRef sqlstring As String) As ISmObjects
        Dim Query As ISmSimpleQuery

        SelectObjectsSQL = Nothing

        Query = Session.ObjectStore.NewSimpleQuery
        Query.SelectStatement = sqlstring
        Query.Run()
        If Query.QueryResult.RecordCount > 0 Then
            SelectObjectsSQL = Session.ObjectStore.ObjectsFromData(Query.QueryResult, True)
        End If

    End Function


    ''' <summary>
    ''' Shows obj in a new SmarTeam view window of the requested type. In modal mode, a clone of the
    ''' user's selection is returned when the window closes with OK, otherwise Nothing. In non-modal
    ''' mode, the window is shown and Nothing is returned at once.
    ''' </summary>
    Public Function DisplayObject(ByRef obj As ISmObject, Optional ByVal ViewType As ViewTypeEnum = ViewTypeEnum.vteView, Optional ByVal ViewTitle As String = "", Optional ByVal WindowStyle As WindowStyleEnum = WindowStyleEnum.wseOverLap, Optional ByVal Modal As Boolean = True) As ISmObject
        Dim SmGUIServices As SmGUIServices
        Dim SmView As ISmView
        Dim SmViewWindow As ISmViewWindow
        Dim ResultObject As ISmComponentObject
        Dim TreeComponent As ISmTreeComponent

        SmGUIServices = obj.ObjectStore.Session.GetService("SmGUISrv.SmGUIServices")
        Select Case ViewType
            Case ViewTypeEnum.vteFolder
                SmView = SmGUIServices.NewView(ViewTypeEnum.vteFolder)
                CType(SmView.Controller, ISmTreeComponent).DataSource.LeadingObject = obj

            Case ViewTypeEnum.vteLegacy
                SmView = SmGUIServices.NewView(ViewTypeEnum.vteLegacy)
                TreeComponent = CType(SmView.Controller, ISmTreeComponent)
                ' The legacy view's DisplayObjects is addressed late bound through Object to set
                ' LeadingObject.
                CType(SmView.DisplayObjects, Object).LeadingObject = obj

            Case ViewTypeEnum.vteSingleObject
                SmView = SmGUIServices.NewView(ViewTypeEnum.vteSingleObject)
                SmView.DisplayObjects.SingleObject = obj

            Case ViewTypeEnum.vteView
                SmView = SmGUIServices.NewView(ViewTypeEnum.vteView)
                SmView.DisplayObjects.SingleObject = obj

            Case Else
                SmView = SmGUIServices.NewView(ViewTypeEnum.vteView)
                SmView.DisplayObjects.SingleObject = obj
        End Select
        SmView.ViewTitle = ViewTitle
        SmViewWindow = SmGUIServices.NewViewWindow
        SmViewWindow.SmView = SmView

        ' WindowStyle is applied only when a SmarTeam main window exists, indicated by a positive
        ' handle. Otherwise the window keeps the style NewViewWindow gave it.
        If SmGUIServices.MainWindowHandle > 0 Then SmViewWindow.Style = WindowStyle

        If Modal Then
            SmViewWindow.ShowModal()
            If SmViewWindow.ModalResult = ModalResultEnum.smOK Then
                ResultObject = SmView.Selected.SingleObject
                ' The selected component object is cloned before it is returned.
                DisplayObject = ResultObject.Clone
            Else
                DisplayObject = Nothing
            End If
        Else
            SmViewWindow.Show()
            DisplayObject = Nothing
        End If
    End Function

    ''' <summary>
    ''' Displays a set of composite objects in a new view window. When modal and confirmed with OK,
    ''' returns a clone of the selected object. It also sets the shared Session field from the
    ''' objects' store. UseActiveStyle copies the style of the currently active view window, or
    ''' overlap when none is active, and overrides WindowStyle.
    ''' </summary>
    Public Function DisplayObjects(ByRef Objects As ISmCompositeObjects, Optional ByVal ViewType As ViewTypeEnum = ViewTypeEnum.vteView, Optional ByVal ViewTitle As String = "", Optional ByVal WindowStyle As WindowStyleEnum = WindowStyleEnum.wseOverLap, Optional ByVal Modal As Boolean = True, Optional ByRef UseActiveStyle As Boolean = False) As ISmObject
        Dim Result As ISmObject
        Dim SmGUIServices As SmGUIServices
        Dim SmView As ISmView
        Dim SmViewWindow As ISmViewWindow
        Dim ResultObject As ISmComponentObject
        Dim CompoObjects As SmCompositeObjects
        Dim ActiveStyle As WindowStyleEnum = WindowStyleEnum.wseOverLap
        Session = Objects.ObjectStore.Session
        SmGUIServices = Session.GetService("SmGUISrv.SmGUIServices")
        ' The active window's style is read here, before the new view window exists.
        If Not SmGUIServices.ActiveViewWindow Is Nothing Then
            ActiveStyle = SmGUIServices.ActiveViewWindow.Style
        End If
        Select Case ViewType
            Case ViewTypeEnum.vteSingleObject
                SmView = SmGUIServices.NewView(ViewTypeEnum.vteSingleObject)
                SmView.DisplayObjects.CompositeObjects = Objects
            Case ViewTypeEnum.vteLegacy
                SmView = SmGUIServices.NewView(ViewTypeEnum.vteLegacy)
                SmView.DisplayObjects.CompositeObjects = Objects
            Case ViewTypeEnum.vteView
                SmView = SmGUIServices.NewView(ViewTypeEnum.vteView)
                SmView.DisplayObjects.CompositeObjects = Objects
            Case Else
                SmView = SmGUIServices.NewView(ViewTypeEnum.vteView)
                SmView.DisplayObjects.CompositeObjects = Objects

        End Select
        SmView.ViewTitle = ViewTitle
        SmViewWindow = SmGUIServices.NewViewWindow
        SmViewWindow.SmView = SmView
        If SmGUIServices.MainWindowHandle > 0 Then
            SmViewWindow.Style = WindowStyle
        End If
        ' Applied after WindowStyle, so UseActiveStyle wins even when a main window exists.
        If UseActiveStyle Then SmViewWindow.Style = ActiveStyle
        If Modal Then
            SmViewWindow.ShowModal()
            If SmViewWindow.ModalResult = ModalResultEnum.smOK Then
                ResultObject = SmView.Selected.SingleObject
                DisplayObjects = ResultObject.Clone
            Else
                DisplayObjects = Nothing
            End If
        Else
            SmViewWindow.Show()
            DisplayObjects = Nothing
        End If

    End Function
    ''' <summary>
    ''' Severity codes that DisplaySystemMessage passes as the degree argument of
    ''' GUIStore.DisplayMessage.
    ''' </summary>
    Public Enum MessageDegree
        mdInfo = 0
        mdWarning = 1
        mdError = 2
        mdQuestion = 3
        mdNotification = 4
    End Enum
    Public Enum ErrorMessageSource
        emsSystem = 1
        emsCustomer = 8
    End Enum
    ''' <summary>
    ''' Shows a numbered system message through the GUI services, with up to four text parameters.
    ''' Only non-empty parameters are added, in order, so an empty one shifts the following ones
    ''' forward. For example, P1 "A", P2 "" and P3 "C" yield the list A, C, where C becomes the
    ''' second string.
    ''' </summary>
    Public Sub DisplaySystemMessage(ByRef Session As SmSession, ByVal MessageNumber As Integer, ByVal MessageDegree As MessageDegree, Optional ByVal P1 As String = "", Optional ByVal P2 As String = "", Optional ByVal P3 As String = "", Optional ByVal P4 As String = "")
        Dim guiservices As SmGUISrv.SmGUIServices
        Dim Variants As ISmVariantList
        guiservices = Session.ObjectStore.Session.GetService("SmGUISrv.SmGUIServices")
        Variants = Session.NewVariantList
        Dim Strings As SmStrings = Session.NewSmStrings
        Variants.Value(0) = 2
        If P1 <> "" Then Strings.Add(P1)
        If P2 <> "" Then Strings.Add(P2)
        If P3 <> "" Then Strings.Add(P3)
        If P4 <> "" Then Strings.Add(P4)

        guiservices.GUIStore.DisplayMessage(1, MessageNumber, MessageDegree, -1, Variants, Strings)

    End Sub

    ''' <summary>
    ''' Returns an attribute value formatted for display, following dotted paths through reference
    ''' attributes. For "PROJECT.OWNER", PROJECT must be a reference; its target object is retrieved
    ''' and AttributeValue recurses on it with OWNER. A missing header gives DBNull.Value, and an
    ''' unset reference gives an empty string.
    ''' </summary>
    Function AttributeValue(ByRef obj As ISmObject, ByVal AttribName As String) As Object
        Dim currentAttribName As String
        Dim remainingAttribName As String
        Dim NewObject As ISmObject
        Dim objClassId As Short
        Dim result As Object
        If InStr(AttribName, ".") > 0 Then
            ' Split with a limit of 2 keeps the rest of the path intact: "A.B.C" becomes "A" and
            ' "B.C", so deeper levels are handled by the recursive call.
            Dim Parts As String() = Split(AttribName, ".", 2)
            currentAttribName = Parts(0)
            remainingAttribName = Parts(1)
        Else
            currentAttribName = AttribName
            remainingAttribName = ""
        End If

        ' Check if the attribute exists
        If Not obj.Data.Headers.HeaderExists(currentAttribName) Then
            ' DBNull rather than an empty string lets callers tell a missing attribute apart from
            ' an empty one.
            result = DBNull.Value
            AttributeValue = result
            Exit Function
        End If

        result = obj.Value(currentAttribName)
        Select Case obj.Attributes.ItemByName(currentAttribName).AttributeType
            Case SmDataTypesEnum.smDate, SmDataTypesEnum.smTime, SmDataTypesEnum.smDateTime, SmDataTypesEnum.smBoolean, SmDataTypesEnum.smGuid
                ' A date, time, boolean or GUID attribute whose text trims to "00:00:00" is shown
                ' as empty.
                If Trim(result) = "00:00:00" Then result = ""
            Case SmDataTypesEnum.smReference
                ' This check runs before the referenced object is retrieved, so an unset reference
                ' returns an empty string even when a sub-attribute path follows.
                If result = NO_REFERENCE_ASSIGNED Then
                    result = ""
                    AttributeValue = result
                    Exit Function
                End If
                objClassId = obj.Attributes.ItemByName(currentAttribName).ReferencedClassId
                ' Retrieve the referenced object
                NewObject = obj.ObjectStore.RetrieveObject(objClassId, result)
                If Not NewObject Is Nothing Then
                    ' If the value for a subattribute was requested
                    If remainingAttribName <> "" Then
                        ' The recursive call returns the sub-attribute's formatted value,
                        ' including DBNull when the referenced object lacks that header.
                        result = AttributeValue(NewObject, remainingAttribName)
                    Else
                        ' No subattribute is given so return the human readable value
                        Select Case NewObject.SmClass.ClassType
                            ' Without a sub-attribute, a lookup reference resolves to its
                            ' DESCRIPTION and a USERS reference to its LOGIN. Any other referenced
                            ' class leaves result as the raw referenced id.
                            Case ClassTypeEnum.octLookUpClass
                                ' The descriptive name of a lookup is its value
                                result = NewObject.Value("DESCRIPTION")
                            Case ClassTypeEnum.octObjectClass
                                If NewObject.SmClass.InternalName = "USERS" Then
                                    result = NewObject.Value("LOGIN")
                                End If
                            Case Else
                        End Select
                    End If
                End If
            Case Else

                ' Other types are compared as text with the unassigned marker, so a field holding
                ' exactly that number is shown as empty.
                If Convert.ToString(result) = CStr(NO_VALUE_ASSIGNED) Then result = ""

        End Select
        AttributeValue = result
    End Function

    ''' <summary>
    ''' Decides whether one attribute satisfies the mandatory rule. FILE_TYPE is handled first,
    ''' regardless of its Mandatory flag: it passes when FILE_NAME is empty or FILE_TYPE is not the
    ''' unassigned marker, so a file name without a file type fails. Any other non-mandatory
    ''' attribute passes. Mandatory ones pass when they hold a value by their type's notion of
    ''' empty.
    ''' </summary>
    Function MandatoryAttributeHasValue(ByRef obj As ISmObject, ByRef Attrib As ISmAttribute) As Boolean
        If Attrib.Name = "FILE_TYPE" Then
            Return obj.Data.ValueAsString("FILE_NAME") = "" Or obj.Value("FILE_TYPE") <> NO_VALUE_ASSIGNED
        End If
        Select Case Attrib.AttributeType
            Case SmDataTypesEnum.smDate, SmDataTypesEnum.smTime, SmDataTypesEnum.smDateTime, SmDataTypesEnum.smBoolean, SmDataTypesEnum.smGuid
                ' Dates and similar types count as empty when their text is empty or exactly
                ' "00:00:00".
                Return Not Attrib.Mandatory Or (obj.Data.ValueAsString(Attrib.Name) <> "" And obj.Data.ValueAsString(Attrib.Name) <> "00:00:00")

            Case SmDataTypesEnum.smReference
                ' A reference counts as set whenever it differs from the unassigned-reference
                ' marker, whatever object it points to.
                Return Not Attrib.Mandatory Or obj.Value(Attrib.Name) <> NO_REFERENCE_ASSIGNED
            Case Else
                Return Not Attrib.Mandatory Or obj.Data.ValueAsString(Attrib.Name) <> ""
        End Select
    End Function

    ''' <summary>
    ''' Checks every attribute of obj and returns True only if all pass MandatoryAttributeHasValue.
    ''' The loop does not stop at the first failure, so AttributesWithoutValue collects every
    ''' failing external name joined by Separator, for example "Name, Number" with the default. It
    ''' is reset first, so it ends empty when all attributes pass.
    ''' </summary>
    Function MandatoryAttributesHaveValues(ByRef obj As ISmObject, ByRef AttributesWithoutValue As String, Optional ByVal Separator As String = ", ") As Boolean

        AttributesWithoutValue = ""
        Dim ClassAttr As ISmAttribute
        Dim i As Integer
        Dim result As Boolean
        Dim bm As Boolean
        result = True
        For i = 0 To obj.Attributes.Count - 1
            ClassAttr = obj.Attributes.Item(i)
            bm = MandatoryAttributeHasValue(obj, ClassAttr)
            If Not bm Then
                If AttributesWithoutValue = "" Then
                    AttributesWithoutValue = ClassAttr.ExternalName
                Else
                    AttributesWithoutValue = AttributesWithoutValue + Separator + ClassAttr.ExternalName
                End If
            End If
            result = result And bm
        Next
        MandatoryAttributesHaveValues = result

    End Function

    ''' <summary>
    ''' Record-list overload: builds an object from the record with ObjectFromData and hands it to
    ''' the object overload.
    ''' </summary>
    Public Sub RefreshActiveSmarteamWindow(ByVal Session As SmSession, ByVal rec As ISmRecordList, ByVal Action As RefreshActionEnum)
        Dim obj As ISmObject
        obj = Session.ObjectStore.ObjectFromData(rec, True)
        RefreshActiveSmarteamWindow(obj, Action)
    End Sub

    ''' <summary>
    ''' Reloads obj with Retrieve, wraps it in a one-element collection, and asks the active view
    ''' window to refresh it with the given action. Nothing happens when no view window is active.
    ''' </summary>
    Public Sub RefreshActiveSmarteamWindow(ByRef obj As ISmObject, ByVal Action As RefreshActionEnum)
        Dim guiSvr As SmGUISrv.SmGUIServices
        Dim objs As ISmObjects
        obj.Retrieve()
        objs = obj.ObjectStore.NewObjects
        objs.Add(obj)


        guiSvr = CType(obj.ObjectStore.Session.GetService("SmGUISrv.SmGUIServices"), SmGUISrv.SmGUIServices)

        If Not guiSvr.ActiveViewWindow Is Nothing Then
            guiSvr.ActiveViewWindow.SmView.Refresh(Action, objs)
        End If
    End Sub

    ''' <summary>
    ''' Like RefreshActiveSmarteamWindow, but refreshes the view windows of every session of obj's
    ''' engine, through each session's own GUI services.
    ''' </summary>
    Public Sub RefreshAllSmarteamWindows(ByRef obj As ISmObject, ByVal Action As RefreshActionEnum)
        Dim Index As Integer
        Dim engine As SmApplic.SmEngine
        Dim SmGUIService As SmGUIServices
        Dim Objs As ISmObjects
        obj.Retrieve()
        Objs = obj.ObjectStore.NewObjects
        Objs.Add(obj)


        engine = obj.ObjectStore.Session.Engine
        For Index = 0 To engine.SessionsCount - 1
            SmGUIService = engine.Sessions(Index).GetService("SmGUISrv.SmGUIServices")
            ' Each session has its own GUI services, so windows belonging to sessions other than
            ' obj's are refreshed too.
            SmGUIService.SmViewWindows.Refresh(Action, Objs)
        Next
    End Sub

    ''' <summary>
    ''' Performs a lifecycle operation on a revision-managed object; for any other class it returns
    ''' 0 at once. Operation is matched case-insensitively against CHECKIN, RELEASE (mapped to
    ''' APPROVE), COPYFILE and CHECKOUT. With UseLifeCycleWindow, the lifecycle dialog opens
    ''' preselected with that operation and its modal result is returned. Otherwise the session
    ''' utility runs the operation directly, forwarding InvokeScripts, and the function returns the
    ''' Integer default 0.
    ''' </summary>
    Public Function LifeCycleOperation(ByRef obj As ISmObject, ByVal Operation As String, Optional ByVal UseLifeCycleWindow As Boolean = False, Optional ByVal InvokeScripts As Boolean = True) As Integer
        If Not obj.SmClass.RevisionManaged Then
            Return 0
        End If
        ' =====================================================================================================================
        ' USE LIFE CYCLE WINDOW
        ' =====================================================================================================================
        Dim guiServices As SmGUISrv.SmCommonGUI
        Dim Objs As ISmObjects
        Dim lifeCycleView As SmGUISrv.ISmLifeCycleView
        Dim result As Integer
        Dim smOperations As ISmOperations
        Dim smUtility As SmSessionUtil
        If UseLifeCycleWindow Then


            Objs = obj.ObjectStore.NewObjects
            Objs.Add(obj)
            ' Operations come from the class's own operation list, so ItemByName is given the
            ' SmarTeam operation name, which may differ from the caller's word.
            smOperations = obj.ObjectStore.Session.MetaInfo.OperationsForClass(obj.SmClass.ClassId)
            guiServices = obj.ObjectStore.Session.GetService("SmGUISrv.SmCommonGUI")
            lifeCycleView = guiServices.Views.NewLifeCycleView
            ' Set the view data source
            lifeCycleView.Objects = Objs
            'Set the default selected operation
            Select Case UCase(Operation)
                Case "CHECKIN"
                    lifeCycleView.Operation = smOperations.ItemByName("CHECKIN")
                Case "RELEASE"
                    lifeCycleView.Operation = smOperations.ItemByName("APPROVE")
                Case "COPYFILE"
                    lifeCycleView.Operation = smOperations.ItemByName("COPYFILE")
                Case "CHECKOUT"
                    lifeCycleView.Operation = smOperations.ItemByName("CHECKOUT")
            End Select
            lifeCycleView.Style = WindowStyleEnum.wseOverLap
            ' Display the window
            lifeCycleView.ShowModal()
            ' The dialog's ModalResult is passed back unchanged as the return value.
            Return lifeCycleView.ModalResult


        Else
            ' =====================================================================================================================
            ' DO NOT USE LIFE CYCLE WINDOW
            ' Perform LifeCycleOperation directly via the Smarteam session utility
            ' =====================================================================================================================

            smUtility = obj.ObjectStore.Session.GetService("SmUtil.SmSessionUtil")
            ' Only CHECKIN, RELEASE and CHECKOUT are carried out on this path. Any other word,
            ' COPYFILE included, does nothing here.
            Select Case UCase(Operation)
                Case "CHECKIN"
                    smUtility.CheckIn(obj, Nothing, InvokeScripts)
                Case "RELEASE"
                    smUtility.Approve(obj, Nothing, InvokeScripts)
                Case "CHECKOUT"
                    smUtility.CheckOut(obj, Nothing, InvokeScripts)
            End Select
        End If
    End Function

    ''' <summary>
    ''' Copies obj's view file into the user's work directory from GetWorkDir. When that setting
    ''' cannot be read, an empty destination string is passed.
    ''' </summary>
    Public Sub CopyFile(ByRef obj As ISmObject)
        Dim smUtility As SmSessionUtil
        smUtility = obj.ObjectStore.Session.GetService("SmUtil.SmSessionUtil")
        smUtility.CopyViewFile(obj.ClassId, obj.ObjectId, GetWorkDir(obj.ObjectStore.Session))
    End Sub

    ''' <summary>
    ''' Copies a file of obj out of the vault into Dest with public read-write file mode. Without
    ''' Filename, the object's CAD_REF_FILE_NAME attribute names the file to copy.
    ''' </summary>
    Public Sub CopyFile(ByRef obj As ISmObject, ByVal Dest As String, Optional ByVal Filename As String = "")
        Dim smUtility As SmSessionUtil
        smUtility = obj.ObjectStore.Session.GetService("SmUtil.SmSessionUtil")
        If Filename = "" Then
            smUtility.CopyObjectFileFromVaultPermission(obj, obj.Value("CAD_REF_FILE_NAME"), Dest, FileModeEnum.fmePublicRW)
        Else
            smUtility.CopyObjectFileFromVaultPermission(obj, Filename, Dest, FileModeEnum.fmePublicRW)
        End If


    End Sub

    ''' <summary>
    ''' Reads the local USER_DIR setting. Any exception while reading is swallowed and an empty
    ''' string is returned, whereas GetViewDir and GetIconsDir let errors propagate.
    ''' </summary>
    Function GetWorkDir(ByRef Session As SmSession) As String
        GetWorkDir = ""
        Try
            GetWorkDir = Session.Config.Value("$Local\Directory Structure\USER_DIR")
        Catch ex As Exception
        End Try
    End Function

    Function GetViewDir(ByRef Session As SmSession) As String
        ' Returns the local ReadOnlyDir configuration value, the same key SetViewDir writes.
        GetViewDir = Session.Config.Value("$Local\Directory Structure\ReadOnlyDir")

    End Function

    Function GetIconsDir(ByRef Session As SmSession) As String

        ' Returns the local ICONS_DIR configuration value.
        GetIconsDir = Session.Config.Value("$Local\Directory Structure\ICONS_DIR")
    End Function

    Sub SetWorkDir(ByRef Session As SmSession, ByRef NewWorkDir As String)

        ' Writes the same $Local USER_DIR key that GetWorkDir reads, so CopyFile's default
        ' destination follows it. RetrieveTree reads the $User key instead.
        Session.Config.Value("$Local\Directory Structure\USER_DIR") = NewWorkDir

    End Sub

    Sub SetViewDir(ByRef Session As SmSession, ByRef NewViewDir As String)
        ' Writes the ReadOnlyDir key read by GetViewDir.
        Session.Config.Value("$Local\Directory Structure\ReadOnlyDir") = NewViewDir
    End Sub

    ''' <summary>
    ''' Starts a workflow process of the chosen flow class with obj as its primary object and
    ''' returns the process, or Nothing when no flow class is given. The steps run in this order:
    ''' create the process, add attributes, fill defaults, assign and save sequence values, insert,
    ''' attach the default flowchart, link obj, optionally add executing users to a node, then
    ''' initiate it with the named response and comment.
    ''' </summary>
    Public Function InitiateWorkflow(ByRef Session As SmSession, ByRef obj As ISmObject, Optional ByRef FlowClass As ISmClass = Nothing, Optional ByVal FlowClassId As Short = 0, Optional ByVal FlowClassName As String = "", Optional ByVal ResponseName As String = "", Optional ByVal NextNodeName As String = "", Optional ByVal ExecutersNames As String = "", Optional ByVal Comment As String = "") As SmartFlow.SmFlowProcess
        Dim Process As SmFlowProcess
        Dim flowClass2 As ISmClass

        If Not FlowClass Is Nothing Then
            flowClass2 = FlowClass
        ElseIf FlowClassId > 0 Then
            flowClass2 = Session.MetaInfo.SmClass(FlowClassId)
        ElseIf FlowClassName <> "" Then
            flowClass2 = Session.MetaInfo.SmClassByName(FlowClassName)
        Else
            Return Nothing
        End If

        Dim flowStore As SmFlowStore
        Dim flowSession As SmFlowSession
        Dim FlowChart As SmFlowchart
        Dim SourceNode As ISmNode = Nothing
        Dim SourceResponse As ISmResponse = Nothing
        Dim Approver As ISmObject = Nothing
        Dim smclass3 As ISmClass = Nothing
        Dim counter As Integer = Nothing
        Dim ApproverName As String() = Nothing

        'start workflowprocess
        flowStore = Session.GetService("SmartFlow.SmFlowStore")

        flowSession = flowStore.FlowSession
        ' NewFlowProcess takes the class id, and the process exposes its database record as
        ' SmObject, which the next steps fill.
        Process = flowStore.NewFlowProcess(flowClass2.ClassId)
        Process.SmObject.AddAllAttributes()
        Process.FillDefaults()
        ' True is passed so the incremented sequence values are saved, unlike NewObject's default.
        IncrementSequences(Process.SmObject, True)
        Process.SmObject.Insert()
        Process.AttachDefaultFlowchart()

        Process.LinkObjectAsPrimary(obj)

        ' ExecutersNames is a semicolon-separated list of logins. When it is empty, no users are
        ' assigned and NextNodeName is not looked up.
        If ExecutersNames <> "" Then
            SourceNode = Process.Flowchart.Nodes.ItemByName(NextNodeName)

            smclass3 = Session.MetaInfo.SmClassByTableName("USERS")
            ' get approver
            ApproverName = Split(ExecutersNames, ";")
            ' "user1; user2" splits into "user1" and " user2", and Trim removes the space before
            ' each login is matched against USERS.LOGIN through SelectObject. Logins with no
            ' matching user are skipped silently.
            For counter = 0 To UBound(ApproverName)
                Approver = SelectObject(Session, smclass3, , , "LOGIN", Trim(ApproverName(counter)))
                If Not Approver Is Nothing Then
                    ' Users are added to the node named NextNodeName, which must exist in the
                    ' attached flowchart.
                    SourceNode.Users.Add(Approver)
                End If
            Next
        End If


        ' The response is looked up by name in the flow store's response list and passed to
        ' InitiateProcess together with Comment.
        SourceResponse = flowStore.Responses.ItemByName(ResponseName)
        Process.InitiateProcess(flowSession, SourceResponse, Comment)
        Return Process
    End Function
    ''' <summary>
    ''' Collects objects linked to mainobj through the link table TDM_LINKS_00005 that belong to
    ''' Searchclass. When first is True, mainobj is matched as the 1 side of each link row and the 2
    ''' side is collected; when False, the roles swap. Returns a collection in every non-throwing
    ''' case, empty when nothing matches. Uses the shared Session field.
    ''' </summary>
    Public Function GetCatiaLinkedObjects(ByRef mainobj As ISmObject, ByRef Searchclass As ISmClass, ByRef first As Boolean) As ISmObjects
        Dim i As Integer
        Dim obj As ISmObject
        Dim locObjId As Integer
        Dim locClassId As Short
        Dim col As ISmObjects
        Dim Query As ISmSimpleQuery
        Dim Selstr As String

        If first = True Then
            ' Object and class ids taken from mainobj are concatenated into the SQL text as
            ' numbers.
            Selstr = "Select * from TDM_LINKS_00005 where object_id1 =" & mainobj.ObjectId & _
  " and class_id1 =" & mainobj.ClassId
        Else
            Selstr = "Select * from TDM_LINKS_00005 where object_id2 =" & mainobj.ObjectId & _
  " and class_id2 =" & mainobj.ClassId
        End If
        Query = Session.ObjectStore.NewSimpleQuery
        Query.SelectStatement = Selstr
        Query.Run()
        col = Session.ObjectStore.NewObjects
        If Query.QueryResult.RecordCount > 0 Then
            For i = 0 To Query.QueryResult.RecordCount - 1
                If first = True Then
                    locObjId = Query.QueryResult.GetRecord(i).ValueAsInteger("OBJECT_ID2")
                    locClassId = Query.QueryResult.GetRecord(i).ValueAsSmallInt("CLASS_ID2")
                Else
                    locObjId = Query.QueryResult.GetRecord(i).ValueAsInteger("OBJECT_ID1")
                    locClassId = Query.QueryResult.GetRecord(i).ValueAsSmallInt("CLASS_ID1")
                End If

                ' Rows whose other side belongs to a different class are skipped, and each match
                ' is loaded with RetrieveObject.
                If locClassId = Searchclass.ClassId Then
                    obj = Session.ObjectStore.RetrieveObject(locClassId, locObjId)
                    col.Add(obj)

                End If
            Next i
        End If
        GetCatiaLinkedObjects = col
    End Function
    Function WriteLogFile(ByVal te As String) As Boolean


    End Function

    ''' <summary>
    ''' Finds the stored object of class classid matching the file in the first record of source:
    ''' same file name, TDM_COMPONENT_NAME and DIRECTORY. The directory is tried first with a
    ''' trailing separator and then without it. An object is returned, cloned, only when a try finds
    ''' exactly one record; otherwise Nothing. Uses the shared Session field.
    ''' </summary>
    Function GetDrawingObject(ByRef source As SmRecordList, ByRef classid As Short) As ISmObject
        Dim qdef As ISmQueryDefinition
        GetDrawingObject = Nothing
        WriteLogFile("Source Zuweisung ->")
        With source
            Dim qquery As ISmQuery = Session.ObjectStore.NewQuery
            Dim rec As SmRecord = .GetRecord(0)
            Dim directory As String
            Dim fname As String
            WriteLogFile("Querydefinition erstellen")

            qdef = qquery.QueryDefinition
            qdef.Roles.Add(classid, "F")
            WriteLogFile("Filename wird ermittelt")
            ' For a record FILE_NAME of D:\cad\x.drw, fname is x.drw, and the first directory
            ' tried is D:\cad\ with the separator appended.
            fname = System.IO.Path.GetFileName(rec.ValueAsString("FILE_NAME"))
            WriteLogFile(fname)
            qdef.Where.Add("", "FILE_NAME", "=", fname, , "F")
            WriteLogFile(rec.ValueAsString("TDM_COMPONENT_NAME"))
            qdef.Where.Add("AND", "TDM_COMPONENT_NAME", "=", rec.ValueAsString("TDM_COMPONENT_NAME"), , "F")
            directory = System.IO.Path.GetDirectoryName(rec.ValueAsString("FILE_NAME")) + System.IO.Path.DirectorySeparatorChar
            WriteLogFile(directory)
            qdef.Where.Add("AND", "DIRECTORY", "=", directory, , "F")
            qquery.Run()

            ' RecordCount must be exactly 1. Several equal matches are treated like none and lead
            ' to the retry.
            If qquery.RecordCount = 1 Then
                GetDrawingObject = Session.ObjectStore.ObjectFromData(qquery.QueryResult.GetRecord(0), False).Clone
            Else
                ' The retry clears all conditions and rebuilds them with the directory lacking its
                ' trailing separator (D:\cad in the example), so a match is found whichever of the
                ' two forms DIRECTORY was stored in.
                qdef.Where.Clear()
                qdef.Where.Add("", "FILE_NAME", "=", fname, , "F")
                directory = System.IO.Path.GetDirectoryName(rec.ValueAsString("FILE_NAME"))
                qdef.Where.Add("AND", "TDM_COMPONENT_NAME", "=", rec.ValueAsString("TDM_COMPONENT_NAME"), , "F")
                qdef.Where.Add("AND", "DIRECTORY", "=", directory, , "F")
                qquery.Run()

                If qquery.RecordCount = 1 Then
                    GetDrawingObject = Session.ObjectStore.ObjectFromData(qquery.QueryResult.GetRecord(0), False).Clone
                End If
            End If

        End With
    End Function


    ''' <summary>
    ''' Returns the last day of the current month as text followed by 23:59:59. Adding one month and
    ''' then subtracting that date's day number lands on the last day of this month: on the 20th,
    ''' the 20th of next month minus 20 days. DateAdd clamps month overflow, so on the 31st before a
    ''' 30-day month, the 30th minus 30 days still gives this month's last day.
    ''' </summary>
    Public Function GetlastdayOfTheMonth() As String

        Dim HeuteTag As Date
        ' Setting HeuteTag = Today in to date format
        HeuteTag = Date.Today

        HeuteTag = DateAdd(DateInterval.Month, 1, HeuteTag)

        HeuteTag = DateAdd(DateInterval.Day, -DateAndTime.Day(HeuteTag), HeuteTag)

        ' CStr formats the date with the current culture, so the text layout depends on the
        ' machine's regional settings.
        GetlastdayOfTheMonth = CStr(HeuteTag) & " 23:59:59"

    End Function
    Public Function GetFirstdayOfTheMonth() As String

        Dim HeuteTag As Date
        ' Setting HeuteTag = Today in to date format
        HeuteTag = Date.Today


        ' Subtracting day-minus-one days goes back to the 1st: on the 20th, 1 - 20 = -19 days.
        HeuteTag = DateAdd(DateInterval.Day, 1 - DateAndTime.Day(HeuteTag), HeuteTag)


        ' The date text follows the current culture, and 00:00:00 marks the start of that day.
        GetFirstdayOfTheMonth = CStr(HeuteTag) & " 00:00:00"

    End Function
    ''' <summary>
    ''' Returns yesterday's date as culture-formatted text without a time part. AddDays handles the
    ''' rollover across a month or year start.
    ''' </summary>
    Public Function GetYesterday() As String

        Dim Yest As Date
        Yest = Date.Today

        Yest = Yest.AddDays(-1)

        GetYesterday = CStr(Yest)


    End Function
    ''' <summary>
    ''' Today's date in culture format with 23:59:59 appended; together with GetTodayStart it bounds
    ''' one full day as text.
    ''' </summary>
    Public Function GetTodayEnd() As String

        Dim day As Date
        Dim daystring As String
        Dim finalstring As String
        'get Date of the day
        day = Today
        ' convert to string
        daystring = CStr(day)
        ' add time to String
        finalstring = daystring & " 23:59:59"
        Return finalstring
    End Function
    ''' <summary>
    ''' Today's date with 00:00:00 appended, the lower bound matching GetTodayEnd.
    ''' </summary>
    Public Function GetTodayStart() As String

        Dim day As Date
        Dim daystring As String
        Dim finalstring As String
        'get Date of the day
        day = Today
        ' convert to string
        daystring = CStr(day)
        ' add time to String
        finalstring = daystring & " 00:00:00"
        Return finalstring
    End Function


    ''' <summary>
    ''' Maps a lifecycle state code to display text, using the same numbers as the CNEW to COBSOLETE
    ''' constants. Any other code gives an empty string.
    ''' </summary>
    Public Function GetStatus(ByRef ID As Short) As String
        Dim Statusstring As String = ""
        Select Case ID
            Case 0
                Statusstring = "New"
            Case &H1
                Statusstring = "Checked In"
            Case &H2
                Statusstring = "Checked Out"
            Case &H3
                Statusstring = "Released"
            Case &H4
                Statusstring = "Obsolete"
        End Select
        Return Statusstring
    End Function
    Public Sub Printtofile(ByRef recli As SmRecordList, ByRef file As String)

    End Sub


    ''' <summary>
    ''' Builds a tree file from SourceObject down its default hierarchical link class and returns
    ''' the resulting composite objects. The S role uses the same class as the F role. Result fields
    ''' include IdField on both sides, FILE_TYPE for file-managed classes, FieldCol on both sides,
    ''' LinkFields on the link, optional CAD file fields, and Desc or TDM_DESCRIPTION on S. Sets the
    ''' shared Session field.
    ''' </summary>
    Public Function RetrieveTree(ByRef SourceObject As ISmObject, Optional ByVal IdField As String = "TDM_ID", Optional ByVal Desc As String = "", Optional ByVal FieldCol As Collection = Nothing, Optional ByVal LinkFields As Collection = Nothing, Optional ByVal CadFields As Boolean = True) As ISmCompositeObjects
        Session = SourceObject.ObjectStore.Session
        Dim NewFile As String
        Dim TreeFil As ISmTreeFile
        Dim tempDir As String
        Dim fieldstr As String
        Dim Fieldnamelink As String
        RetrieveTree = Nothing
        ' Create a new treefile for temporary search
        tempDir = Session.Config.ReadExistingValueAsString("$User\Directory Structure\USER_DIR")
        ' The temporary tree file is written as TmpTreeFile.inf in the $User USER_DIR directory, a
        ' different configuration key from the $Local one that GetWorkDir reads.
        TreeFil = Session.ObjectStore.NewTreeFile(tempDir & "\TmpTreeFile.inf")

        ' Add the SourceObject as rootobject AND define HOW the tree will 'grow'
        TreeFil.RootObjects.Add(SourceObject)
        TreeFil.Roles.Add(SourceObject.ClassId, "F")                             ' Define Main class
        TreeFil.Roles.Add(SourceObject.ClassId, "S")                             ' Define Assignment class
        TreeFil.Roles.Add(SourceObject.SmClass.DefaultHierachicalClassId, "L")   ' Define Link class

        ' Add result Fields
        TreeFil.ResultFields.Add(IdField, "F")   ' For Smarteam use
        If SourceObject.SmClass.FileManaged Then
            TreeFil.ResultFields.Add("FILE_TYPE", "F")
            TreeFil.ResultFields.Add("FILE_TYPE", "S")
        End If

        If Not FieldCol Is Nothing Then
            For Each fieldstr In FieldCol
                TreeFil.ResultFields.Add(fieldstr, "F")
                TreeFil.ResultFields.Add(fieldstr, "S")
            Next
        End If
        If Not LinkFields Is Nothing Then
            For Each Fieldnamelink In LinkFields
                TreeFil.ResultFields.Add(Fieldnamelink, "L")
            Next
        End If
        TreeFil.ResultFields.Add(IdField, "S")
        If CadFields Then
            TreeFil.ResultFields.Add("CAD_REF_FILE_NAME", "S")
            TreeFil.ResultFields.Add("CAD_REF_FILE_NAME", "F")
            TreeFil.ResultFields.Add("FILE_NAME", "S")
        End If
        ' Desc replaces the default TDM_DESCRIPTION column on the S side; an empty Desc keeps the
        ' default.
        If Desc <> "" Then TreeFil.ResultFields.Add(Desc, "S") Else TreeFil.ResultFields.Add("TDM_DESCRIPTION", "S")


        ' Build the tree file and return the root object
        TreeFil.Build()
        If TreeFil Is Nothing Then
            Exit Function
        Else
            RetrieveTree = TreeFil.QueryResult
        End If


    End Function

    ''' <summary>
    ''' Returns a clone of the object of class id 5 whose TDM_COMPONENT_NAME and TDM_FILE_ID equal
    ''' those of rec, but only when exactly one record matches; otherwise Nothing. Uses the shared
    ''' Session field.
    ''' </summary>
    Public Function GetObjectFromFileRec(ByRef rec As SmRecord) As ISmObject
        GetObjectFromFileRec = Nothing
        Dim QueryDef As ISmQueryDefinition
        Dim qquery As ISmQuery = Session.ObjectStore.NewQuery
        QueryDef = qquery.QueryDefinition
        QueryDef.Roles.Add(5, "F")

        QueryDef.Where.Add("", "TDM_COMPONENT_NAME", "=", rec.ValueAsString("TDM_COMPONENT_NAME"), , "F")
        QueryDef.Where.Add("", "TDM_FILE_ID", "=", rec.ValueAsString("TDM_FILE_ID"), , "F")
        qquery.Run()
        If qquery.QueryResult.RecordCount = 1 Then
            GetObjectFromFileRec = Session.ObjectStore.ObjectFromData(qquery.QueryResult.GetRecord(0), False).Clone
        End If
    End Function

    ''' <summary>
    ''' Returns a clone of the single object of ClassId whose FILE_NAME equals Filename and whose
    ''' DIRECTORY is compared with Directory followed by "*". Zero or several matches give Nothing.
    ''' </summary>
    Public Function GetObjectFromFileName(ByVal Session As SmSession, ByVal Directory As String, ByVal Filename As String, ByVal ClassId As Integer) As ISmObject

        Dim qquery As ISmQuery = Session.ObjectStore.NewQuery
        Dim QueryDef As ISmQueryDefinition

        QueryDef = qquery.QueryDefinition
        QueryDef.Roles.Add(ClassId, "F")
        QueryDef.Select.Add("FILE_NAME", "F")
        QueryDef.Select.Add("DIRECTORY", "F")
        QueryDef.Select.Add("OBJECT_ID", "F")
        QueryDef.Select.Add("CLASS_ID", "F")
        QueryDef.Where.Add("", "DIRECTORY", "=", Directory & "*", , "F")
        QueryDef.Where.Add("", "FILE_NAME", "=", Filename, , "F")
        qquery.Run()
        If qquery.QueryResult.RecordCount = 1 Then
            Return Session.ObjectStore.ObjectFromData(qquery.QueryResult.GetRecord(0), False).Clone
        End If
        Return Nothing

    End Function
    ''' <summary>
    ''' Returns the network name from the first vault node row, with every backslash turned into a
    ''' space and leading blanks trimmed. For example, \\srv becomes srv, and an inner backslash
    ''' becomes a space. An empty table or empty name returns an empty string.
    ''' </summary>
    Public Function GetVaultServer(ByRef Session As SmSession) As String
        Dim NewVault As String
        Dim Query As ISmSimpleQuery
        Dim strSQL As String
        Dim result As String = ""

        Query = Session.ObjectStore.NewSimpleQuery()
        strSQL = "SELECT SRV_NETWORK_NAME FROM TDM_VAULT_NODES"
        Query.SelectStatement = strSQL
        Query.Run()


        If Query.QueryResult.RecordCount > 0 Then
            result = Query.QueryResult.GetRecord(0).ValueAsString("SRV_NETWORK_NAME")
        End If

        If result = "" Then
            Return ""
        End If
        result = Replace(result, "\", " ")
        result = LTrim(result)
        Return result

    End Function

    ''' <summary>
    ''' Shows a modal save-as dialog limited to Newobject's class, prefilled with its DIRECTORY and
    ''' FILE_NAME joined by a backslash. Returns the dialog after it closes, so the caller can read
    ''' the chosen main object, parent and options, as LinkwithDialog does.
    ''' </summary>
    Function ChooseProjectandFolder(ByRef Newobject As ISmObject) As SmGUISrv.ISmSaveAsDialog
        Dim Behavior As ISmBehavior
        Dim ObjectStore As ISmObjectStore

        Dim guiDlgs As SmGUISrv.SmCommonGUI
        ObjectStore = Newobject.ObjectStore
        Dim session As SmSession = ObjectStore.Session
        Behavior = session.ObjectStore.DefaultBehavior.Clone
        Behavior.ConfirmOperations = ConfirmOperationEnum.coConfirmNone

        guiDlgs = session.GetService("SmGUISrv.SmCommonGUI")
        ChooseProjectandFolder = guiDlgs.Dialogs.NewSaveAsDialog
        ChooseProjectandFolder.Classes.Add(Newobject.ClassId)
        ChooseProjectandFolder.FileName = Newobject.Data.ValueAsString("DIRECTORY") & "\" & Newobject.Data.ValueAsString("FILE_NAME")
        ChooseProjectandFolder.ShowModal()

    End Function

    ''' <summary>
    ''' Finds the first object related to cad through link class linkclid, with docClid as the F
    ''' role and itemClid as the S role. Returns a clone of it, or Nothing. Sets the shared Session
    ''' field from cad.
    ''' </summary>
    Function GetItemFromCadObject(ByVal cad As ISmObject, ByVal linkclid As Integer, ByVal docClid As Integer, ByVal itemClid As Integer) As ISmObject
        Dim Query As ISmQueryDefinition
        WriteLog("-> GetItemFromCadObject")
        Session = cad.ObjectStore.Session
        Query = Session.ObjectStore.NewQueryDefinition
        Query.Roles.Add(docClid, "F")
        Query.Roles.Add(itemClid, "S")

        Query.Roles.Add(linkclid, "L")
        Dim qquery As ISmObjects
        qquery = cad.RetrieveRelations(Query)

        If qquery.Count > 0 Then
            Return qquery(0).Clone
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Counterpart of GetItemFromCadObject: starting from an item, finds the first related object
    ''' in the S role, whose class is the super class of AssClid. Returns a clone, or Nothing. Sets
    ''' the shared Session field.
    ''' </summary>
    Function GetCadObjectFromItem(ByVal Item As ISmObject, ByVal linkclid As Integer, ByVal docClid As Integer, ByVal AssClid As Integer) As ISmObject
        Dim Query As ISmQueryDefinition
        Session = Item.ObjectStore.Session
        Query = Session.ObjectStore.NewQueryDefinition
        Query.Roles.Add(docClid, "F")
        Query.Roles.Add(Session.MetaInfo.SmClass(AssClid).SuperClassId, "S")
        Query.Roles.Add(linkclid, "L")

        Dim qquery As ISmObjects
        qquery = Item.RetrieveRelations(Query)

        If qquery.Count > 0 Then
            Return qquery(0).Clone
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns all objects related to doc through linkclid with the given F and S classes, as
    ''' RetrieveRelations delivers them, without cloning and without converting an empty result to
    ''' Nothing.
    ''' </summary>
    Function GetCadObjectsFromCompDoc(ByVal doc As ISmObject, ByVal linkclid As Integer, ByVal docClid As Integer, ByVal itemClid As Integer) As ISmObjects
        Dim Query As ISmQueryDefinition
        Dim returnObj As ISmObjects
        Session = doc.ObjectStore.Session
        Query = Session.ObjectStore.NewQueryDefinition
        Query.Roles.Add(docClid, "F")
        Query.Roles.Add(itemClid, "S")
        Query.Roles.Add(linkclid, "L")
        Dim qquery As ISmObjects
        returnObj = doc.RetrieveRelations(Query)

        Return returnObj
    End Function

    ''' <summary>
    ''' Builds a flat collection of property name, value and description triples for the named
    ''' property group of an integration application. Each updatable property contributes one triple
    ''' per attribute mapping; the value is resolved if it is a reference, cut to the mapping's
    ''' MaxLength, and replaced by "-" when empty. An error in one mapping skips only that mapping.
    ''' A missing group shows a message box and returns an empty collection.
    ''' </summary>
    Function GetPropValueListFromIntegration(ByVal obj As ISmObject, ByVal App As String, ByVal Groupname As String, ByVal Grouptypename As String) As Collection
        Dim mapp As SmUtil.SmMiscUtil = New SmUtil.SmMiscUtil
        Dim FieldValue As String
        Dim PropName As String
        Dim PropValues As Collection
        Dim MaxLength As Short
        Dim Attribname As String
        Dim GroupType As SmIntegrationTools.ISmPropertyGroup
        Dim GroupTypes As SmIntegrationTools.ISmPropertyGroupTypes
        Dim SmartInstance As SmIntegrationTools.SmIntegrationStore
        Dim SmProperties As SmIntegrationTools.ISmGroupProperties
        Dim smMappings As SmIntegrationTools.ISmClassesMappings
        Dim ReferClid As Integer
        Dim ReferObj As ISmObject
        Dim Descript As String
        Dim Thevalue As String
        PropValues = New Collection
        Dim specificStore As SmIntegrationTools.ISmSpecificIntegrationStore

        WriteLog("-> GetPropValueListFromIntegration")
        Session = obj.ObjectStore.Session

        SmartInstance = Session.GetService("SmIntegrationTool.SmIntegrationStore")

        specificStore = SmartInstance.SpecificIntegrationStore(App)
        GroupTypes = specificStore.PropertyGroupTypes
        Try
            ' The group type is looked up by Groupname and the group inside it by Grouptypename.
            ' Any failure in either lookup is treated as not found.
            GroupType = GroupTypes.ItemByName(Groupname).Groups.ItemByName((Grouptypename))
        Catch
            GroupType = Nothing
        End Try

        If GroupType Is Nothing Then
            MsgBox(App & "-Grouptype " & Grouptypename & " not found")
            Return PropValues
        End If
        SmProperties = GroupType.Properties
        For i = 0 To SmProperties.Count - 1
            PropName = SmProperties.Item(i).Name
            Descript = SmProperties.Item(i).Description
            smMappings = SmProperties.Item(i).Mappings
            ' Mappings of one property are processed independently, so a property mapped to two
            ' attributes yields two triples with the same name.
            For j = 0 To smMappings.Count - 1
                Try
                    Attribname = smMappings.Item(j).Attribute.Name
                    If SmProperties.Item(i).Updatable = True Then

                        FieldValue = obj.Data.ValueAsString(Attribname)
                        If smMappings.Item(j).Attribute.AttributeType = SmDataTypesEnum.smReference Then
                            ' der Wert wird aufgelöst, um das richtige Ziel zu pflegen
                            If CInt(FieldValue) >= 0 Then
                                ' A reference value of zero or more is resolved: lookup targets
                                ' give their DESCRIPTION, and other targets their projection text
                                ' from GetProjectionValue. A negative value becomes "-".
                                ReferClid = smMappings.Item(j).Attribute.ReferencedClassId
                                ReferObj = obj.ObjectStore.RetrieveObject(ReferClid, FieldValue)

                                Select Case ReferObj.SmClass.ClassType
                                    Case ClassTypeEnum.octLookUpClass
                                        FieldValue = ReferObj.Data.ValueAsString("DESCRIPTION")
                                    Case Else
                                        FieldValue = GetProjectionValue(obj.ClassId, Attribname, CInt(FieldValue))
                                End Select

                            Else
                                FieldValue = "-"
                            End If

                        End If

                        ' An empty resolved value, for example from a projection that found
                        ' nothing, falls back to the raw attribute text.
                        If FieldValue = "" Then FieldValue = obj.Data.ValueAsString(Attribname)

                        MaxLength = smMappings.Item(j).MaxLength
                        ' Example: MaxLength 5 and value "ABCDEFG" gives "ABCDE"; shorter values
                        ' are kept.
                        If MaxLength < Len(FieldValue) Then
                            FieldValue = Left(FieldValue, (MaxLength))
                        End If

                        If (FieldValue = "") Then
                            FieldValue = "-"
                        End If

                        ' FIll the values in the collection
                        PropValues.Add(PropName)
                        ' Each entry adds three consecutive items, so readers take items in groups
                        ' of three, starting at index 1, to recover name, value and description.
                        PropValues.Add(FieldValue)
                        PropValues.Add(Descript)
                    End If
                Catch
                End Try
            Next
        Next
        Return PropValues
    End Function


    ''' <summary>
    ''' Like GetPropValueListFromIntegration, but driven by Properties, a 1-based collection of
    ''' strings in the form "Attribute:SearchField:Description:MaxLength". For
    ''' "TDM_ID:PartNo:Number:20", it adds "PartNo", the TDM_ID value cut to 20 characters, and
    ''' "Number". When obj is Nothing, every value is "-". An entry that fails inside the Try is
    ''' skipped without adding anything.
    ''' </summary>
    Function GetPropValueListFromMapper(ByVal obj As ISmObject, ByVal Properties As Collection) As Collection
        Dim MAPP As SmUtil.SmMiscUtil = New SmUtil.SmMiscUtil
        Dim FieldValue As String
        Dim PropName As String
        Dim result As Boolean
        Dim SearchField As String
        Dim PropDescription As String
        Dim PropValues As Collection
        Dim MaxLength As Int16
        Dim Values() As String
        Dim Attribname As String
        Dim ClassAttr2 As ISmAttribute
        Dim ReferClid As Integer
        Dim ReferObj As ISmObject
        PropValues = New Collection

        result = False
        If Not obj Is Nothing Then
            result = True
        End If
        If result Then
            Session = obj.ObjectStore.Session
        End If

        For i = 1 To Properties.Count
            ' Values(0) to Values(3) are read by position, so every entry needs at least four
            ' colon-separated parts.
            Values = Split(Properties.Item(i), ":")
            PropName = Values(0)
            SearchField = Values(1)
            PropDescription = Values(2)
            MaxLength = Values(3)
            Try
                Attribname = PropName
                If result Then
                    ' obj is reloaded before each property is read, so the values come from the
                    ' stored object.
                    obj.Retrieve
                    FieldValue = obj.Data.ValueAsString(Attribname)
                    ClassAttr2 = obj.SmClass.Attributes.ItemByName(Attribname)
                    If ClassAttr2.AttributeType = SmDataTypesEnum.smReference Then
                        ' der Wert wird aufgelöst, um das richtige Ziel zu pflegen
                        If CLng(FieldValue) >= 0 Then
                            ' Same resolution rule as in GetPropValueListFromIntegration: lookup
                            ' targets give DESCRIPTION, other classes their projection text, and
                            ' negative ids "-".
                            ReferClid = ClassAttr2.ReferencedClassId
                            ReferObj = obj.ObjectStore.RetrieveObject(ReferClid, CLng(FieldValue))

                            Select Case ReferObj.SmClass.ClassType
                                Case ClassTypeEnum.octLookUpClass
                                    FieldValue = ReferObj.Data.ValueAsString("DESCRIPTION")
                                Case Else
                                    FieldValue = GetProjectionValue(obj.ClassId, Attribname, CInt(FieldValue))
                            End Select
                        Else
                            FieldValue = "-"
                        End If
                    End If

                    If FieldValue = "" Then FieldValue = obj.Data.ValueAsString(Attribname)

                    ' Truncates to the MaxLength given in the property string, for example 20
                    ' characters for a trailing ":20".
                    If MaxLength < Len(FieldValue) Then
                        FieldValue = Left(FieldValue, (MaxLength))
                    End If

                    If (FieldValue = "") Then
                        FieldValue = "-"
                    End If

                Else
                    FieldValue = "-"
                End If
                ' FIll the values in the collection
                PropValues.Add(SearchField)
                ' Triples here start with SearchField rather than the attribute name, so the
                ' output carries the caller's external property names.
                PropValues.Add(FieldValue)
                PropValues.Add(PropDescription)
            Catch ex As Exception
            End Try
        Next
        Return PropValues
    End Function

    ''' <summary>
    ''' Turns a reference id into the display text of the projection configured for that attribute
    ''' on the class's Attribute Profile Card. TDM_TITLES gives the projection id, TDM_PROJECTION
    ''' gives its target class and separator, and TDM_PROJECTION_DESCR gives the columns in
    ''' COL_ORDER. The target object's values for those columns are joined with the separator. Any
    ''' missing step returns an empty string. Uses the shared Session field.
    ''' </summary>
    Function GetProjectionValue(ByRef FClassId As Short, ByRef Fieldname As String, ByRef id As Integer) As String
        Dim ProjectId As Short
        Dim sepa As String
        Dim Classid As Short
        Dim obj As ISmObject
        GetProjectionValue = ""
        sepa = ""
        Dim SqlString As String
        ' Single quotes in Fieldname are doubled before it is placed inside the LIKE literal.
        SqlString = "SELECT PROJECTION_ID From TDM_TITLES WHERE CLASS_ID = " & Str(FClassId) & _
                    " AND SCREEN_NAME LIKE 'Attribute Profile Card' AND " & _
                    " COL_NAME LIKE '" & Replace(Fieldname, "'", "''") & "'"
        Dim Query As ISmSimpleQuery
        Query = Session.ObjectStore.NewSimpleQuery
        Query.SelectStatement = SqlString
        Query.Run()
        If Query.QueryResult.RecordCount >= 1 Then
            ProjectId = Query.QueryResult.GetRecord(0).ValueAsSmallInt("PROJECTION_ID")
        End If
        If ProjectId > 0 Then
            'Retrieving Separator and Id from projection
            SqlString = "SELECT CLASS_ID, SEPARATOR FROM TDM_PROJECTION WHERE PROJECTION_ID = " _
                            & Str(ProjectId)
            Query = Session.ObjectStore.NewSimpleQuery
            Query.SelectStatement = SqlString
            Query.Run()
            ' Exactly one projection row is expected. Otherwise a resource message is shown and
            ' Classid stays 0, which leads to the empty result below.
            If Query.QueryResult.RecordCount = 1 Then
                sepa = Query.QueryResult.GetRecord(0).ValueAsString("SEPARATOR")
                If sepa Is DBNull.Value Then
                    sepa = ""
                End If
                Classid = Query.QueryResult.GetRecord(0).ValueAsSmallInt("CLASS_ID")
            Else
                MsgBox(My.Resources.ProjectError)
                GetProjectionValue = ""
            End If
        Else
            GetProjectionValue = ""
            Exit Function
        End If
        If Classid > 0 Then
            'Retrieving object
            obj = Session.ObjectStore.RetrieveObject(Classid, id)
            obj.Retrieve()
            Dim strSQL As String
            Dim i As Integer
            strSQL = "SELECT COL_NAME FROM TDM_PROJECTION_DESCR WHERE PROJECTION_ID = " _
                             & CStr(ProjectId) & " ORDER BY COL_ORDER"
            Query = Session.ObjectStore.NewSimpleQuery
            Query.SelectStatement = strSQL
            Query.Run()
            Dim strValue As String = ""
            If Query.QueryResult.RecordCount > 0 Then
                For i = 0 To Query.QueryResult.RecordCount - 1
                    ' The separator is written only between columns, never before the first:
                    ' values a, b and c with "/" give a/b/c.
                    If (i > 0) And (sepa <> "") Then
                        strValue = strValue & sepa
                    End If
                    strValue = strValue & obj.Data.ValueAsString(Query.QueryResult.GetRecord(i).ValueAsString("COL_NAME"))
                Next
            End If
            Return strValue

        Else
            GetProjectionValue = ""
            Exit Function
        End If

    End Function
    ''' <summary>
    ''' Places Obj according to a closed save-as dialog. When the add-to-desktop box is checked, Obj
    ''' goes to the desktop under the selected main object if its class permits top-level
    ''' assignment; otherwise it is linked one level to that object with link class id 0. A selected
    ''' parent also links Obj under it through Obj's default hierarchical class. Returns True
    ''' whenever no error is thrown.
    ''' </summary>
    Function LinkwithDialog(ByVal Obj As ISmObject, Dialog As SmGUISrv.ISmSaveAsDialog) As Boolean

        Dim behavior As ISmBehavior
        Session = Obj.ObjectStore.Session
        behavior = Session.ObjectStore.DefaultBehavior.Clone
        behavior.ConfirmOperations = ConfirmOperationEnum.coConfirmNone

        If Dialog.ControlsProperties.ItemByName("chkAddToDesktop").Checked Then
            If Obj.SmClass.EnabledTopLevelAssignment Then
                Obj.AddToDesktopEx(Dialog.SelectedMainClassObject, 0, behavior, Nothing, Nothing)
            Else
                '' Link the object to the selected parent in THE ACTIVE class of the Main Class object,
                ' using the  BOM class(temporary business rule, should be taken from the businessclasses)
                Obj.LinkOneLevelEx(0, Dialog.SelectedMainClassObject, Nothing, behavior)
            End If
        End If
        ' Link the object to the parent in the object hierarchy (SmTeam structure tree, DYNASHAPE models hierarchy tree...)
        If Not Dialog.SelectedParent Is Nothing Then
            Obj.LinkToParentEx(Obj.SmClass.DefaultHierachicalClassId, Dialog.SelectedParent, Nothing, behavior)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns a clone of the default behavior with confirmations off and scripts not invoked.
    ''' </summary>
    Function SetStandardBehavior(ByVal Session As SmSession) As ISmBehavior
        Dim behavior As ISmBehavior

        behavior = Session.ObjectStore.DefaultBehavior.Clone
        behavior.ConfirmOperations = ConfirmOperationEnum.coConfirmNone
        behavior.InvokeScripts = False
        Return behavior


    End Function


    ''' <summary>
    ''' Finds the application-module tool registered for a file type entry, which is looked up by a
    ''' fixed unique name in the lookup class FiletypeClassId. The entry's Id is held in a Short
    ''' before being passed to ItemByFileType.
    ''' </summary>
    Function GetApplicationTool(ByVal Session As SmSession, ByVal FiletypeClassId As Short, ByVal Filetype As String) As ISmApplicationTool
        Dim ObjectId As Short

        ObjectId = Session.ObjectStore.GetSmLookUpByUniqueName(FiletypeClassId, "Composer Project").Id

        Return Session.MetaInfo.DefaultApplicationTools.ItemByFileType(ApplicationToolTypeEnum.attAppModule, ObjectId)
    End Function

End Class
