' Stand-in for more of the PDM system's object store (SmApplic): attributes by name, lookups by id and
' unique name, revisions, links as objects, related objects with their links (composite objects, each
' object in its role), lists of object lists, defaults and global sequence numbers.
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList

Namespace SmarTeam.Std.Interop.SmarTeam.SmApplic

    Public Class SmClass
        Inherits ISmClass

        Friend Sub New(ByVal Meta As ISmMetaInfo, ByVal Row As DataRow)
            MyBase.New(Meta, Row)
        End Sub
    End Class

    Partial Public Class ISmClasses
        Inherits List(Of ISmClass)
    End Class

    Public Class ISmMultiObjects
        Inherits List(Of ISmObjects)
    End Class

    ' Objects that go together, each in its role: a related object and its link ("L", "S"), or a row
    ' of composite data or of a tree (Composites.vb).
    Public Class ISmCompositeObject
        Inherits List(Of ISmObject)
        Private ReadOnly Roles() As String

        Friend Sub New(ByVal Roles() As String, ByVal Objects() As ISmObject)
            MyBase.New(Objects)
            Me.Roles = Roles
        End Sub

        ' The one of that class or of a sub class of it; Nothing where there is none.
        Public Function ItemByClassId(ByVal ClassId As Short) As ISmObject
            Return Find(Function(O) O.SmClass.IsA(ClassId))
        End Function

        Public Function ItemByIndex(ByVal Index As Integer) As ISmObject
            Return Me(Index)
        End Function

        ' Nothing when the composite has no such role.
        Public Function ItemByRole(ByVal Role As String) As ISmObject
            Dim i As Integer = Array.IndexOf(Roles, Role)
            If i < 0 Then Return Nothing
            Return Me(i)
        End Function

        ' The roles' data in one record, each name as "<role>.<name>".
        Public ReadOnly Property Data As SmRecord
            Get
                Dim Record As New SmRecord
                For i As Integer = 0 To Roles.Length - 1
                    For j As Integer = 0 To Me(i).Data.Names.Count - 1
                        Record.Value(If(Roles(i) = "", "", Roles(i) & ".") & Me(i).Data.Names(j)) = Me(i).Data.Values(j)
                    Next
                Next
                Return Record
            End Get
        End Property
    End Class

    Public Class ISmCompositeObjects
        Inherits List(Of ISmCompositeObject)
        Public ReadOnly ObjectStore As ISmObjectStore

        Friend Sub New(ByVal Store As ISmObjectStore)
            ObjectStore = Store
        End Sub

        ' The related objects alone.
        Friend Function Related() As ISmObjects
            Dim Result As New ISmObjects
            Result.AddRange(Me.Select(Function(C) C(1)))
            Return Result
        End Function

        ' The composites' data, one record each.
        Public ReadOnly Property Data As ISmRecordList
            Get
                Return Records.ListOf(Me.Select(Function(C) CType(C.Data, ISmRecord)))
            End Get
        End Property
    End Class

    Public Class SmCompositeObjects
        Inherits ISmCompositeObjects

        Friend Sub New(ByVal Store As ISmObjectStore)
            MyBase.New(Store)
        End Sub
    End Class

    Partial Public Class ISmClassAttributes
        ' The attribute of that name, Nothing where the class has none.
        Default Public Overloads ReadOnly Property Item(ByVal Name As String) As ISmAttribute
            Get
                Return Find(Function(A) String.Compare(A.Name, Name, True) = 0)
            End Get
        End Property

        Public Function ItemByName(ByVal Name As String) As ISmAttribute
            Return Item(Name)
        End Function
    End Class

    Partial Public Class ISmClass
        Public Function AttributeExists(ByVal Name As String) As Boolean
            Return Attributes.ItemByName(Name) IsNot Nothing
        End Function
    End Class

    Partial Public Class ISmUserMetaInfo
        Public Function GetUserObject(ByVal ClassId As Short, ByVal ObjectId As Integer) As ISmObject
            Return User.ObjectStore.RetrieveObject(ClassId, ObjectId)
        End Function
    End Class

    Partial Public Class ISmObjectStore
        ' A lookup value by its id: Name is its TDM_NAME.
        Public Function GetSmLookUp(ByVal ClassId As Short, ByVal Id As Integer) As ISmLookUpObject
            Return GetLookUpList(ClassId).Find(Function(L) L.Id = Id)
        End Function

        ' A lookup value by its unique name (TDM_NAME).
        Public Function GetSmLookUpByUniqueName(ByVal ClassId As Short, ByVal Name As String) As ISmLookUpObject
            Return GetLookUpList(ClassId).ItemByUniqueName(Name)
        End Function

        ' The link classes that can join the two objects' classes; a link class that is not
        ' hierarchical joins them in either order.
        Public Function NewObjects() As ISmObjects
            Return New ISmObjects
        End Function

        Public Function GetPossibleLinkClassesBetweenObjects(ByVal Parent As ISmObject, ByVal Child As ISmObject) As ISmClasses
            Dim Result As New ISmClasses
            Result.AddRange(Session.MetaInfo.LinkClasses().Where(Function(L) (Parent.SmClass.IsA(L.ClassId1) And Child.SmClass.IsA(L.ClassId2)) Or (Not L.IsHierarchical And Child.SmClass.IsA(L.ClassId1) And Parent.SmClass.IsA(L.ClassId2))))
            Return Result
        End Function
    End Class

    Partial Public Class ISmLookUpObjects
        Public Function ItemByUniqueName(ByVal Name As String) As ISmLookUpObject
            Return Find(Function(L) String.Compare(L.DisplayName, Name, True) = 0)
        End Function
    End Class

    Partial Public Class ISmLookUpObject
        Public ReadOnly Property Name As String
            Get
                Return DisplayName
            End Get
        End Property
    End Class

    Partial Public Class ISmObject
        ' A link object: the link class's row between these ends (class and id of side 1, then side 2).
        Friend Ends() As Integer

        ' The attributes of the object's class, by name or index.
        Public ReadOnly Property Attributes As ISmClassAttributes
            Get
                Return SmClass.Attributes
            End Get
        End Property

        Public Sub FillDefaults()
            SetDefaultValues()
        End Sub

        ' The last revision of this object: the objects of its class family with the same value of
        ' the primary identifier, the highest REVISION (or id) last.
        ' The object that a reference attribute names, of the attribute's referenced class.
        Public Function GetReferencedObject(ByVal AttrName As String) As ISmObject
            If Data.Value(AttrName) Is Nothing OrElse TypeOf Data.Value(AttrName) Is DBNull Then Return Nothing
            Return ObjectStore.RetrieveObject(SmClass.Attributes.ItemByName(AttrName).ReferencedClassId, CInt(Data.Value(AttrName)))
        End Function

        ' Every revision of the object (the rows of its key), the latest first.
        Public Function RetrieveAllRevisions(Optional ByVal Attributes As ISmClassAttributes = Nothing) As ISmObjects
            Dim Result As New ISmObjects
            Dim Key As ISmAttribute = SmClass.Attributes.Find(Function(A) A.InPrimaryIdentifier(A.Name))
            If Key Is Nothing Then
                Result.Add(Me)
                Return Result
            End If
            Dim Table As String = Key.SmClass.TableName
            Dim Order As String = If(Data.Headers.HeaderExists("REVISION"), "revision desc, object_id desc", "object_id desc")
            For Each Row As DataRow In PdmDb.Table("select object_id from " & Table & " where " & Key.Name & " = (select " & Key.Name & " from " & Table & " where object_id = @p0) order by " & Order, ObjectId).Rows
                Result.Add(ObjectStore.RetrieveObject(ClassId, CInt(Row(0))))
            Next
            Return Result
        End Function

        Public Function RetrieveLastRevisionObject(Optional ByVal Filter As RevisionFilterEnum = RevisionFilterEnum.SmRevisionFilterAccessibleForUser) As ISmObject
            Dim Key As ISmAttribute = SmClass.Attributes.Find(Function(A) A.InPrimaryIdentifier(A.Name))
            If Key Is Nothing Then Return Me
            Dim Table As String = Key.SmClass.TableName
            Dim Order As String = If(Data.Headers.HeaderExists("REVISION"), "revision desc, object_id desc", "object_id desc")
            Dim Last As Object = PdmDb.Scalar("select object_id from " & Table & " where " & Key.Name & " = (select " & Key.Name & " from " & Table & " where object_id = @p0) order by " & Order & " limit 1", ObjectId)
            Return ObjectStore.RetrieveObject(ClassId, CInt(Last))
        End Function

        ' Links Child under this object by the link class (0: the one that joins their classes) and
        ' returns the link, whose Data are the link's attributes. A link class that is not hierarchical
        ' keeps its classes on their sides: linked from the object of its side 2, the ends swap.
        Public Function LinkOneLevelEx(ByVal LinkClassId As Short, ByVal Child As ISmObject, Optional ByVal LinkData As SmRecord = Nothing, Optional ByVal Behavior As ISmBehavior = Nothing) As ISmObject
            If LinkClassId = 0 Then LinkClassId = LinkClassTo(Child)
            Dim L As ISmClass = ObjectStore.Session.MetaInfo.SmClass(LinkClassId)
            If Not L.IsHierarchical AndAlso Not SmClass.IsA(L.ClassId1) AndAlso Child.SmClass.IsA(L.ClassId1) Then Return Child.LinkOneLevelEx(LinkClassId, Me, LinkData, Behavior)
            Link(LinkClassId, Me, Child, LinkData)
            Dim LinkObj As New ISmObject(ObjectStore, LinkClassId, 0)
            LinkObj.Ends = New Integer() {ClassId, ObjectId, Child.ClassId, Child.ObjectId}
            LinkObj.Retrieve()
            Return LinkObj
        End Function

        ' The objects related to this one (as RetrieveRelations), each with its link read.
        Public Function RetrieveRelationsAndLinks(Optional ByVal QueryDefinition As ISmQueryDefinition = Nothing) As ISmCompositeObjects
            Dim Result As ISmCompositeObjects = Relations(QueryDefinition)
            Result.ForEach(Sub(C) C(0).Retrieve())
            Return Result
        End Function

        ' Links this object under Parent; a link class of 0 is the hierarchical one between them.
        Public Function LinkToParentEx(ByVal LinkClassId As Short, ByVal Parent As ISmObject, Optional ByVal LinkData As SmRecord = Nothing, Optional ByVal Behavior As ISmBehavior = Nothing) As ISmObject
            If LinkClassId = 0 Then LinkClassId = ObjectStore.Session.MetaInfo.HierarchicalLinkClassByClasses(Parent.ClassId, ClassId)
            Return LinkToParent(LinkClassId, Parent, LinkData)
        End Function

        Private Const LinkWhere As String = " where class_id1 = @p0 and object_id1 = @p1 and class_id2 = @p2 and object_id2 = @p3"
    End Class

    Partial Public Class ISmSequence
        ' The next value of the sequence, stored.
        Public Function IncrementGlobal() As String
            Return IncrementValue(GetCurrentValue(), True)
        End Function
    End Class

End Namespace
