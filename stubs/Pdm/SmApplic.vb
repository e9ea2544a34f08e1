' Stand-in for the PDM system's application layer (SmApplic): sessions, metadata, the object store,
' objects, links, lookups, sequences and queries, over the PostgreSQL tables of stubs/Pdm/db and of
' each part's db/ (see the header of stubs/Pdm/db/01_pdm.sql for the layout).
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList

Namespace SmarTeam.Std.Interop.SmarTeam.SmApplic

    ' One member a meaning: the parts spell them in many ways, and their callers are pointed here.
    Public Enum RunQueryModeEnum
        SmConnectionAndStruct
    End Enum

    ' How RetrieveDisplayValue shows a value: LText is its display text.
    Public Module DisplayValueKinds
        Public Const LText As Integer = 0
    End Module

    Public Enum ConfirmOperationEnum
        coConfirmNone
        SmConfirmOperationYesToAll
        SM_CFG_DEFAULT
        SmConfirmOperationNo
        SM_CONFIRM_ENABLE_CANCEL
        smConfirmChangeState
        smConfirmDetachElement
    End Enum

    Public Enum SelectModeEnum
        SmSlctOnlyAtts
    End Enum

    Public Enum DatabaseOperationResultEnum
        SmOperationSuccess = 0
        DatabaseDuplicateRecordError
        DatabaseRecordNotFoundError
        DatabaseInvalidReferenceError
        DatabaseOperationCanceled
    End Enum

    Public Enum CheckLinksOnDeleteEnum
        coDelFromAllMasters
    End Enum

    Public Enum RevisionFilterEnum
        rfeNone = 0
        smApprovedOnly = 1
        SmRevisionFilterAccessibleForUser = 2
        smCheckedOutOnly = 4
    End Enum

    ' The operation that an authorization check asks about.
    Public Enum SmAuthorizationValue
        smAuthorizationWrite = 2
        smAuthorizationRead = 14
    End Enum

    Public Enum ViewObjectAuthorizationEnum
        voaAccepted
    End Enum

    ' The engine keeps the sessions that are logged in.
    Partial Public Class SmEngine
        Public Shared ReadOnly Sessions As New SmSessions

        Public Function CreateSession(ByVal Name As String) As ISmSession
            Return New SmSession(Me, Name)
        End Function

        Public Function FindSession(ByVal Name As String) As ISmSession
            SyncLock Sessions
                If Sessions.ContainsKey(Name) Then Return Sessions(Name)
            End SyncLock
            Return Nothing
        End Function
    End Class

    Partial Public Class ISmSession
        Public ReadOnly Engine As SmEngine
        Public ReadOnly SessionName As String
        Public ReadOnly USID As String
        Public ReadOnly MetaInfo As ISmMetaInfo
        Public ReadOnly ObjectStore As ISmObjectStore
        Public ReadOnly UserMetaInfo As New ISmUserMetaInfo
        Public ReadOnly GlobalData As New SmGlobalData

        Friend Sub New(ByVal Engine As SmEngine, ByVal Name As String)
            Me.Engine = Engine
            SessionName = Name
            USID = Guid.NewGuid().ToString()
            MetaInfo = New ISmMetaInfo()
            ObjectStore = New ISmObjectStore(Me)
        End Sub

        ' Logs in by user name against USERS; False when there is no such user.
        Public Function UserLogin(ByVal UserName As String, Optional ByVal Password As String = "") As Boolean
            Dim Rows As DataTable = PdmDb.Table("select object_id from users where user_name = @p0", UserName)
            If Rows.Rows.Count = 0 Then Return False
            UserMetaInfo.UserLogin = UserName
            UserMetaInfo.User = ObjectStore.RetrieveObject(MetaInfo.SmClassByName("Users").ClassId, CInt(Rows.Rows(0)(0)))
            SyncLock SmEngine.Sessions
                SmEngine.Sessions(SessionName) = Me
            End SyncLock
            Return True
        End Function
    End Class

    Public Class SmSession
        Inherits ISmSession

        Friend Sub New(ByVal Engine As SmEngine, ByVal Name As String)
            MyBase.New(Engine, Name)
        End Sub
    End Class

    Partial Public Class ISmUserMetaInfo
        Public UserLogin As String
        Public User As ISmObject
    End Class

    Public Class SmGlobalData
        Private ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Property Value(ByVal Key As String) As Object
            Get
                If Values.ContainsKey(Key) Then Return Values(Key)
                Return Nothing
            End Get
            Set(ByVal v As Object)
                Values(Key) = v
            End Set
        End Property
    End Class

    ' Metadata: classes and attributes from sm_class and sm_attribute.
    Partial Public Class ISmMetaInfo
        Private ReadOnly Classes As New Dictionary(Of Short, ISmClass)

        Friend Sub New()
            For Each Row As DataRow In PdmDb.Table("select * from sm_class").Rows
                Dim C As ISmClass = New SmClass(Me, Row)
                Classes(C.ClassId) = C
            Next
            For Each Row As DataRow In PdmDb.Table("select * from sm_attribute order by attr_order").Rows
                Dim C As ISmClass = Nothing
                If Classes.TryGetValue(CShort(Row("class_id")), C) Then C.Declared.Add(New ISmAttribute(C, Row))
            Next
        End Sub

        Public Function SmClass(ByVal ClassId As Short) As ISmClass
            Dim C As ISmClass = Nothing
            Classes.TryGetValue(ClassId, C)
            Return C
        End Function

        Public Function SmClassByName(ByVal Name As String) As ISmClass
            For Each C As ISmClass In Classes.Values
                If String.Compare(C.Name, Name, True) = 0 Then Return C
            Next
            Return Nothing
        End Function

        ' The hierarchical link class that joins Parent to Child (or their super classes); 0 when none.
        Public Function HierarchicalLinkClassByClasses(ByVal ParentClassId As Short, ByVal ChildClassId As Short) As Short
            For Each C As ISmClass In Classes.Values
                If C.ClassType = 3 AndAlso C.IsHierarchical AndAlso SmClass(ParentClassId).IsA(C.ClassId1) AndAlso SmClass(ChildClassId).IsA(C.ClassId2) Then Return C.ClassId
            Next
            Return 0
        End Function

        Friend Function LinkClasses() As List(Of ISmClass)
            Return Classes.Values.Where(Function(C) C.ClassType = 3).ToList()
        End Function
    End Class

    Partial Public Class ISmClass
        Private ReadOnly Meta As ISmMetaInfo
        Public ReadOnly ClassId As Short
        Public ReadOnly Name As String
        Public ReadOnly TableName As String
        Public ReadOnly SuperClassId As Short
        Public ReadOnly ClassType As Short
        Friend ReadOnly ClassId1, ClassId2 As Short
        Friend ReadOnly IsHierarchical As Boolean
        Friend ReadOnly Declared As New List(Of ISmAttribute)

        Friend Sub New(ByVal Meta As ISmMetaInfo, ByVal Row As DataRow)
            Me.Meta = Meta
            ClassId = CShort(Row("class_id"))
            Name = CStr(Row("class_name"))
            TableName = If(TypeOf Row("table_name") Is DBNull, "", CStr(Row("table_name")))
            If Not TypeOf Row("super_class_id") Is DBNull Then SuperClassId = CShort(Row("super_class_id"))
            ClassType = CShort(Row("class_type"))
            If Not TypeOf Row("class_id1") Is DBNull Then ClassId1 = CShort(Row("class_id1"))
            If Not TypeOf Row("class_id2") Is DBNull Then ClassId2 = CShort(Row("class_id2"))
            IsHierarchical = CBool(Row("is_hierarchical"))
        End Sub

        Public ReadOnly Property SuperClass As ISmClass
            Get
                If SuperClassId = 0 Or SuperClassId = ClassId Then Return Nothing
                Return Meta.SmClass(SuperClassId)
            End Get
        End Property

        ' This class and its super classes, the class itself first.
        Friend Function Chain() As List(Of ISmClass)
            Dim Result As New List(Of ISmClass)
            Dim C As ISmClass = Me
            Do While C IsNot Nothing
                Result.Add(C)
                C = C.SuperClass
            Loop
            Return Result
        End Function

        Friend Function IsA(ByVal Other As Short) As Boolean
            Return Chain().Any(Function(C) C.ClassId = Other)
        End Function

        ' The attributes of the class and of its super classes, the super classes' first.
        Public ReadOnly Property Attributes As ISmClassAttributes
            Get
                Dim Result As New ISmClassAttributes
                For Each C As ISmClass In Enumerable.Reverse(Chain())
                    Result.AddRange(C.Declared)
                Next
                Return Result
            End Get
        End Property

        ' The tables an object of this class has a row in.
        Friend Function Tables() As List(Of String)
            Return Chain().Select(Function(C) C.TableName).Where(Function(T) T <> "").Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        End Function

        Friend Function Attribute(ByVal AttrName As String) As ISmAttribute
            Return Attributes.FirstOrDefault(Function(A) String.Compare(A.Name, AttrName, True) = 0)
        End Function
    End Class

    Partial Public Class ISmClassAttributes
        Inherits List(Of ISmAttribute)
    End Class

    Partial Public Class ISmAttribute
        Public ReadOnly SmClass As ISmClass
        Public ReadOnly Name As String
        Public ReadOnly AttributeType As String
        Public ReadOnly ReferencedClassId As Short
        Private ReadOnly PrimaryIdentifier As Boolean

        Friend Sub New(ByVal C As ISmClass, ByVal Row As DataRow)
            SmClass = C
            Name = CStr(Row("attr_name")).ToUpper()
            AttributeType = CStr(Row("attr_type"))
            If Not TypeOf Row("ref_class_id") Is DBNull Then ReferencedClassId = CShort(Row("ref_class_id"))
            PrimaryIdentifier = CBool(Row("in_primary_identifier"))
        End Sub

        Public Function InPrimaryIdentifier(ByVal AttrName As String) As Boolean
            Return PrimaryIdentifier
        End Function
    End Class

    Partial Public Class ISmBehavior
        Public ConfirmOperations As Object
        Public ConfirmAttachedFileDeletion As Object
        Public InvokeScripts As Boolean = True

        Public Function Clone() As ISmBehavior
            Return CType(MemberwiseClone(), ISmBehavior)
        End Function
    End Class

    ' The object store: objects by class and id, lookups, sequences and queries.
    Partial Public Class ISmObjectStore
        Public ReadOnly Session As ISmSession
        Public ReadOnly DefaultBehavior As New ISmBehavior
        Public ReadOnly Sequences As ISmSequences

        Friend Sub New(ByVal Session As ISmSession)
            Me.Session = Session
            Sequences = New ISmSequences()
        End Sub

        Public Function NewObject(ByVal ClassId As Short) As ISmObject
            Return New ISmObject(Me, ClassId, 0)
        End Function

        ' The object with its attributes; a class id of 0 is looked up from the object id. Asked for
        ' by a super class, the object is of its own class, the CLASS_ID of its row.
        Public Function RetrieveObject(ByVal ClassId As Short, ByVal ObjectId As Integer) As ISmObject
            If ClassId = 0 Then ClassId = FindClassId(ObjectId)
            Dim Obj As New ISmObject(Me, ClassId, ObjectId)
            Obj.Retrieve()
            Dim Own As Object = Obj.Data.Value("CLASS_ID")
            If Not TypeOf Own Is DBNull AndAlso CShort(Own) <> ClassId Then
                Obj.ClassId = CShort(Own)
                Obj.Retrieve()
            End If
            Return Obj
        End Function

        Private Function FindClassId(ByVal ObjectId As Integer) As Short
            For Each T As String In PdmDb.Table("select distinct table_name from sm_class where class_type in (1, 2) and table_name is not null").Rows.Cast(Of DataRow).Select(Function(R) CStr(R(0)))
                Dim Found As Object = PdmDb.Scalar("select class_id from " & T & " where object_id = @p0", ObjectId)
                If Found IsNot Nothing Then Return CShort(Found)
            Next
            Return 0
        End Function

        ' A lookup's values: Id is OBJECT_ID, DisplayName is TDM_NAME, in VALUE_ORDER.
        Public Function GetLookUpList(ByVal ClassId As Short) As ISmLookUpObjects
            Dim Result As New ISmLookUpObjects
            For Each Row As DataRow In PdmDb.Table("select object_id, tdm_name from " & Session.MetaInfo.SmClass(ClassId).TableName & " where class_id = @p0 order by value_order, object_id", ClassId).Rows
                Result.Add(New ISmLookUpObject With {.Id = CInt(Row(0)), .TdmName = CStr(Row(1))})
            Next
            Return Result
        End Function

        Public Function NewSimpleQuery() As ISmSimpleQuery
            Return New ISmSimpleQuery()
        End Function

        Public Function NewQueryDefinition() As ISmQueryDefinition
            Return New ISmQueryDefinition()
        End Function
    End Class

    Partial Public Class ISmLookUpObject
        Public Id As Integer
        Friend TdmName As String

        ' The display text, its TDM_NAME; a function, as the parts call it with an empty argument list.
        Public Function DisplayName() As String
            Return TdmName
        End Function
    End Class

    Partial Public Class ISmLookUpObjects
        Inherits List(Of ISmLookUpObject)
    End Class

    ' A business object: a row in the table of its class and of each super class.
    Partial Public Class ISmObject
        Public ReadOnly ObjectStore As ISmObjectStore
        Public Property ClassId As Short
        Public ObjectId As Integer
        Public Data As New SmRecord

        Friend Sub New(ByVal Store As ISmObjectStore, ByVal ClassId As Short, ByVal ObjectId As Integer)
            ObjectStore = Store
            Me.ClassId = ClassId
            Me.ObjectId = ObjectId
        End Sub

        Public ReadOnly Property SmClass As ISmClass
            Get
                Return ObjectStore.Session.MetaInfo.SmClass(ClassId)
            End Get
        End Property

        Public Property Value(ByVal AttrName As String) As Object
            Get
                Return Data.Value(AttrName)
            End Get
            Set(ByVal v As Object)
                Data.Value(AttrName) = v
            End Set
        End Property

        Public Sub Retrieve()
            If Ends IsNot Nothing Then
                Load(PdmDb.Table("select * from " & SmClass.TableName & LinkWhere, Ends.Cast(Of Object).ToArray()))
                Return
            End If
            For Each T As String In SmClass.Tables()
                Load(PdmDb.Table("select * from " & T & " where object_id = @p0", ObjectId))
            Next
        End Sub

        Private Sub Load(ByVal Rows As DataTable)
            If Rows.Rows.Count = 0 Then Return
            For Each Col As DataColumn In Rows.Columns
                Data.Value(Col.ColumnName.ToUpper()) = Rows.Rows(0)(Col)
            Next
        End Sub

        ' Data then holds the class's attributes alone, in the order of SmClass.Attributes.
        Public Sub RetrieveAttributes()
            Retrieve()
            Dim Record As New SmRecord
            For Each A As ISmAttribute In SmClass.Attributes
                Record.Value(A.Name) = Data.Value(A.Name)
            Next
            Data = Record
        End Sub

        Public Function Clone() As ISmObject
            Dim Copy As New ISmObject(ObjectStore, ClassId, ObjectId)
            Copy.Data = Data.Clone()
            Copy.Ends = Ends
            Return Copy
        End Function

        ' Gives every attribute of the class a place in Data, empty (Nothing) until it is set; what is
        ' read from the database holds DBNull for NULL.
        Public Sub AddAllAttributes()
            For Each A As ISmAttribute In SmClass.Attributes
                If Not Data.Headers.HeaderExists(A.Name) Then Data.Value(A.Name) = Nothing
            Next
        End Sub

        ' A lookup or reference attribute with no value holds the "no value" number -2147483647, as the
        ' parts' data models keep it; the state is the life cycle's, not a default value.
        Public Sub SetDefaultValues()
            AddAllAttributes()
            For Each A As ISmAttribute In SmClass.Attributes
                If (A.AttributeType = "lookup" Or A.AttributeType = "reference") AndAlso A.Name <> "STATE" AndAlso (Data.Value(A.Name) Is Nothing OrElse TypeOf Data.Value(A.Name) Is DBNull) Then Data.Value(A.Name) = -2147483647
            Next
        End Sub

        ' Writes a new object: a new id and a row in each of its tables.
        Public Function InsertEx(Optional ByVal Behavior As ISmBehavior = Nothing) As ISmObject
            ObjectId = CInt(PdmDb.Scalar("select nextval('sm_object_id')"))
            Data.Value("OBJECT_ID") = ObjectId
            Data.Value("CLASS_ID") = ClassId
            For Each T As String In SmClass.Tables()
                Dim Cols As List(Of String) = Columns(T)
                Dim Names As String = String.Join(", ", Cols)
                Dim Params As String = String.Join(", ", Cols.Select(Function(C, i) "@p" & i))
                PdmDb.Execute("insert into " & T & " (" & Names & ") values (" & Params & ")", Cols.Select(Function(C) Stored(C)).ToArray())
            Next
            Return Me
        End Function

        Public Function UpdateEx(Optional ByVal Behavior As ISmBehavior = Nothing) As DatabaseOperationResultEnum
            If Ends IsNot Nothing Then
                Dim LinkCols As List(Of String) = Columns(SmClass.TableName).Where(Function(C) Not {"CLASS_ID", "CLASS_ID1", "OBJECT_ID1", "CLASS_ID2", "OBJECT_ID2"}.Contains(C)).ToList()
                Dim LinkArgs As New List(Of Object)(Ends.Cast(Of Object))
                LinkArgs.AddRange(LinkCols.Select(Function(C) Stored(C)))
                If LinkCols.Count > 0 Then PdmDb.Execute("update " & SmClass.TableName & " set " & String.Join(", ", LinkCols.Select(Function(C, i) C & " = @p" & (i + 4))) & LinkWhere, LinkArgs.ToArray())
                Return DatabaseOperationResultEnum.SmOperationSuccess
            End If
            For Each T As String In SmClass.Tables()
                Dim Cols As List(Of String) = Columns(T).Where(Function(C) C <> "OBJECT_ID" And C <> "CLASS_ID").ToList()
                If Cols.Count = 0 Then Continue For
                Dim Sets As String = String.Join(", ", Cols.Select(Function(C, i) C & " = @p" & (i + 1)))
                Dim Args As New List(Of Object) From {ObjectId}
                Args.AddRange(Cols.Select(Function(C) Stored(C)))
                PdmDb.Execute("update " & T & " set " & Sets & " where object_id = @p0", Args.ToArray())
            Next
            Return DatabaseOperationResultEnum.SmOperationSuccess
        End Function

        ' Deletes the object's rows and the links that hold it; a link object, its row.
        Public Function DeleteEx(Optional ByVal Behavior As ISmBehavior = Nothing) As Boolean
            If Ends IsNot Nothing Then
                PdmDb.Execute("delete from " & SmClass.TableName & LinkWhere, Ends.Cast(Of Object).ToArray())
                Return True
            End If
            For Each L As ISmClass In ObjectStore.Session.MetaInfo.LinkClasses()
                PdmDb.Execute("delete from " & L.TableName & " where (object_id1 = @p0 and class_id1 = @p1) or (object_id2 = @p0 and class_id2 = @p1)", ObjectId, ClassId)
            Next
            For Each T As String In SmClass.Tables()
                PdmDb.Execute("delete from " & T & " where object_id = @p0", ObjectId)
            Next
            Return True
        End Function

        Public Sub FailOperation()
        End Sub

        ' The columns of table T that Data holds a value for.
        Private Function Columns(ByVal T As String) As List(Of String)
            Dim Existing As New HashSet(Of String)(PdmDb.Table("select upper(column_name) from information_schema.columns where table_name = lower(@p0)", T).Rows.Cast(Of DataRow).Select(Function(R) CStr(R(0))))
            Return Data.Names.Where(Function(N) Existing.Contains(N)).ToList()
        End Function

        ' A value as the database stores it: a text given to a number or date attribute is converted
        ' to the attribute's type (an empty text is no value); a number given to a date attribute is
        ' an OLE date, as ValueAsDate takes it (0 is no date).
        Private Function Stored(ByVal Col As String) As Object
            Dim V As Object = Data.Value(Col)
            If V Is Nothing Then Return DBNull.Value
            Dim A As ISmAttribute = SmClass.Attribute(Col)
            If A IsNot Nothing AndAlso A.AttributeType = "date" AndAlso TypeOf V Is Double Then Return If(CDbl(V) = 0, DBNull.Value, CObj(Date.FromOADate(CDbl(V))))
            If A Is Nothing OrElse Not TypeOf V Is String OrElse A.AttributeType = "string" Then Return V
            If CStr(V).Trim() = "" Then Return DBNull.Value
            Select Case A.AttributeType
                Case "integer", "lookup", "reference" : Return CInt(V)
                Case "float" : Return CDbl(V)
                Case "date" : Return CDate(V)
                Case "boolean" : Return CBool(V)
            End Select
            Return V
        End Function

        ' The display value of a lookup attribute (the lookup's TDM_NAME), else the value as text.
        Public Function RetrieveDisplayValue(ByVal AttrName As String, Optional ByVal Kind As Integer = 0) As String
            Dim V As Object = Data.Value(AttrName)
            Dim A As ISmAttribute = SmClass.Attribute(AttrName)
            If V Is Nothing OrElse TypeOf V Is DBNull Then Return ""
            If A IsNot Nothing AndAlso A.ReferencedClassId <> 0 Then
                Dim Lookup As ISmClass = ObjectStore.Session.MetaInfo.SmClass(A.ReferencedClassId)
                Return CStr(PdmDb.Scalar("select tdm_name from " & Lookup.TableName & " where object_id = @p0", CInt(V)))
            End If
            Return CStr(V)
        End Function

        ' The objects linked under this one by hierarchical links.
        Public Function RetrieveChildren(Optional ByVal QueryDefinition As ISmQueryDefinition = Nothing) As ISmObjects
            Return Linked(ObjectStore.Session.MetaInfo.LinkClasses().Where(Function(L) L.IsHierarchical And SmClass.IsA(L.ClassId1)), QueryDefinition).Related()
        End Function

        ' The objects related to this one: linked under it by any link class, or above it by a link
        ' class that is not hierarchical (such a link joins its objects in either order); a query
        ' definition's roles narrow it to the link classes ("L") and the classes of the related
        ' objects ("S") it names.
        Public Function RetrieveRelations(Optional ByVal QueryDefinition As ISmQueryDefinition = Nothing) As ISmObjects
            Return Relations(QueryDefinition).Related()
        End Function

        ' The related objects of RetrieveRelations, each with its link (not yet read).
        Private Function Relations(ByVal QueryDefinition As ISmQueryDefinition) As ISmCompositeObjects
            Dim Result As ISmCompositeObjects = Linked(ObjectStore.Session.MetaInfo.LinkClasses().Where(Function(L) SmClass.IsA(L.ClassId1)), QueryDefinition)
            Result.AddRange(Linked(ObjectStore.Session.MetaInfo.LinkClasses().Where(Function(L) Not L.IsHierarchical And SmClass.IsA(L.ClassId2)), QueryDefinition, True))
            Return Result
        End Function

        ' The objects on this project's desktop: those AddToDesktopEx linked to it (it on side 2) by a
        ' link class that is not hierarchical; the query definition's roles narrow it likewise.
        Public Function RetrieveRelatedDesktopObjects(Optional ByVal QueryDefinition As ISmQueryDefinition = Nothing) As ISmObjects
            Return Linked(ObjectStore.Session.MetaInfo.LinkClasses().Where(Function(L) Not L.IsHierarchical And SmClass.IsA(L.ClassId2)), QueryDefinition, True).Related()
        End Function

        ' The objects linked to this one (it on side 1, or on side 2 where OnSide2) by the link classes
        ' and the query definition's roles, each with its link object (not yet read): roles "L" and "S".
        Private Function Linked(ByVal Links As IEnumerable(Of ISmClass), ByVal QueryDefinition As ISmQueryDefinition, Optional ByVal OnSide2 As Boolean = False) As ISmCompositeObjects
            Dim Result As New ISmCompositeObjects(ObjectStore)
            Dim Other As String = If(OnSide2, "1", "2"), Own As String = If(OnSide2, "2", "1")
            For Each L As ISmClass In Links
                If QueryDefinition IsNot Nothing AndAlso Not QueryDefinition.Roles.Allows(L, "L") Then Continue For
                For Each Row As DataRow In PdmDb.Table("select class_id1, object_id1, class_id2, object_id2 from " & L.TableName & " where object_id" & Own & " = @p0 and class_id" & Own & " = @p1 order by object_id" & Other, ObjectId, ClassId).Rows
                    Dim Cid As Short = CShort(Row("class_id" & Other))
                    If QueryDefinition IsNot Nothing AndAlso Not QueryDefinition.Roles.Allows(ObjectStore.Session.MetaInfo.SmClass(Cid), "S") Then Continue For
                    Dim LinkObj As New ISmObject(ObjectStore, L.ClassId, 0)
                    LinkObj.Ends = Row.ItemArray.Select(Function(V) CInt(V)).ToArray()
                    Result.Add(New ISmCompositeObject(New String() {"L", "S"}, New ISmObject() {LinkObj, ObjectStore.RetrieveObject(Cid, CInt(Row("object_id" & Other)))}))
                Next
            Next
            Return Result
        End Function

        ' Links this object under Parent by the link class; returns the parent.
        Public Function LinkToParent(ByVal LinkClassId As Short, ByVal Parent As ISmObject, Optional ByRef LinkData As SmRecord = Nothing) As ISmObject
            Link(LinkClassId, Parent, Me, LinkData)
            Return Parent
        End Function

        ' Links Child under this object by the link class (0: the hierarchical one between them);
        ' returns the child.
        Public Function LinkToChildEx(ByVal LinkClassId As Short, ByVal Child As ISmObject, Optional ByRef LinkData As Object = Nothing, Optional ByVal Behavior As ISmBehavior = Nothing) As ISmObject
            If LinkClassId = 0 Then LinkClassId = ObjectStore.Session.MetaInfo.HierarchicalLinkClassByClasses(ClassId, Child.ClassId)
            Link(LinkClassId, Me, Child, TryCast(LinkData, SmRecord))
            Return Child
        End Function

        ' Puts this object on a project's desktop: a link row with the object on side 1 and the project
        ' on side 2; a link class of 0 is the first link class that joins their classes.
        Public Function AddToDesktopEx(ByVal Project As ISmObject, ByVal LinkClassId As Short, Optional ByVal Behavior As ISmBehavior = Nothing, Optional ByRef ProjectObj As Object = Nothing, Optional ByRef LinkedObj As Object = Nothing) As Boolean
            If LinkClassId = 0 Then LinkClassId = ObjectStore.GetPossibleLinkClassesBetweenObjects(Me, Project)(0).ClassId
            Link(LinkClassId, Me, Project, Nothing)
            ProjectObj = Project
            LinkedObj = Me
            Return True
        End Function

        Private Sub Link(ByVal LinkClassId As Short, ByVal Parent As ISmObject, ByVal Child As ISmObject, ByVal LinkData As SmRecord)
            Dim Names As New List(Of String) From {"CLASS_ID", "CLASS_ID1", "OBJECT_ID1", "CLASS_ID2", "OBJECT_ID2"}
            Dim Args As New List(Of Object) From {LinkClassId, Parent.ClassId, Parent.ObjectId, Child.ClassId, Child.ObjectId}
            If LinkData IsNot Nothing Then
                For Each N As String In LinkData.Names.Where(Function(H) Not Names.Contains(H))
                    Names.Add(N)
                    Args.Add(LinkData.Value(N))
                Next
            End If
            PdmDb.Execute("insert into " & ObjectStore.Session.MetaInfo.SmClass(LinkClassId).TableName & " (" & String.Join(", ", Names) & ") values (" & String.Join(", ", Names.Select(Function(N, i) "@p" & i)) & ")", Args.ToArray())
        End Sub
    End Class

    Partial Public Class ISmObjects
        Inherits List(Of ISmObject)
    End Class

    ' Query definitions: only the roles (class id and "S", "L" or "F") are read.
    Partial Public Class ISmQueryDefinition
        Public ReadOnly Roles As New ISmQueryRoles
    End Class

    Partial Public Class ISmQueryRoles
        Private ReadOnly Items As New List(Of KeyValuePair(Of Integer, String))

        Public Sub Add(ByVal ClassId As Integer, ByVal Role As String)
            Items.Add(New KeyValuePair(Of Integer, String)(ClassId, Role))
        End Sub

        ' True when no role of that kind is named, or one names the class, a super class of it or 0 (any).
        Friend Function Allows(ByVal C As ISmClass, ByVal Role As String) As Boolean
            Dim Named = Items.Where(Function(R) R.Value = Role)
            Return Not Named.Any() OrElse Named.Any(Function(R) R.Key = 0 OrElse C.IsA(CShort(R.Key)))
        End Function
    End Class

    ' A plain SQL query; its result is a record list with column names matched without regard to case
    ' (empty until the query runs).
    Partial Public Class ISmSimpleQuery
        Public RunQueryMode As RunQueryModeEnum
        Public SelectStatement As String
        Public QueryResult As New SmRecordList(New DataTable)

        Public Sub Run()
            QueryResult = New SmRecordList(PdmDb.Table(PdmDb.Rewrite(SelectStatement)))
        End Sub
    End Class

    Partial Public Class ISmSequences
        Public Function ItemByName(ByVal Name As String) As ISmSequence
            Return New ISmSequence(Name)
        End Function

        Public Function ItemByAttribute(ByVal Attribute As ISmAttribute) As ISmSequence
            Dim Name As Object = PdmDb.Scalar("select seq_name from sm_sequence where class_id = any(@p0) and upper(attr_name) = @p1", Attribute.SmClass.Chain().Select(Function(C) C.ClassId).ToArray(), Attribute.Name)
            If Name Is Nothing Then Return Nothing
            Return New ISmSequence(CStr(Name))
        End Function
    End Class

    Partial Public Class ISmSequence
        Public ReadOnly Name As String

        Friend Sub New(ByVal Name As String)
            Me.Name = Name
        End Sub

        Public Function GetCurrentValue() As String
            Return CStr(PdmDb.Scalar("select current_value from sm_sequence where seq_name = @p0", Name))
        End Function

        ' The value after Current: its trailing number plus one, the width kept; stored when Save is set.
        Public Function IncrementValue(ByVal Current As String, Optional ByVal Save As Boolean = True) As String
            Dim M As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(Current, "^(.*?)(\d*)$")
            Dim Digits As String = M.Groups(2).Value
            Dim NextValue As String = M.Groups(1).Value & (If(Digits = "", 0L, CLng(Digits)) + 1).ToString().PadLeft(Digits.Length, "0"c)
            If Save Then PdmDb.Execute("update sm_sequence set current_value = @p1 where seq_name = @p0", Name, NextValue)
            Return NextValue
        End Function
    End Class

End Namespace

Namespace SmarTeam.Std.Interop.SmarTeam.SmApp
    ' Only imported by the pages; nothing is called on it.
    Public Class IApplication
    End Class
End Namespace
