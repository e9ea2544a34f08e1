' Stand-in for more of the PDM system's objects (SmApplic): insert and delete with a result, parents,
' children and relations with or without their links, and unlinking, over the link tables of
' stubs/Pdm/db/01_pdm.sql (side 1 is the parent, side 2 the child).
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList

Namespace SmarTeam.Std.Interop.SmarTeam.SmApplic

    ' What a view hands back as its selection: an object that can be copied.
    Public Interface ISmComponentObject
        Function Clone() As Object
    End Interface

    Partial Public Class ISmObject
        Implements ISmComponentObject

        Private Function CloneComponent() As Object Implements ISmComponentObject.Clone
            Return Clone()
        End Function

        Public Sub Insert()
            InsertEx()
        End Sub

        Public Function InsertEx2(Optional ByVal Behavior As ISmBehavior = Nothing) As DatabaseOperationResultEnum
            InsertEx(Behavior)
            Return DatabaseOperationResultEnum.SmOperationSuccess
        End Function

        Public Function DeleteEx2(Optional ByVal Behavior As ISmBehavior = Nothing) As DatabaseOperationResultEnum
            DeleteEx(Behavior)
            Return DatabaseOperationResultEnum.SmOperationSuccess
        End Function

        Private ReadOnly Property Meta As ISmMetaInfo
            Get
                Return ObjectStore.Session.MetaInfo
            End Get
        End Property

        Private Function Hierarchical() As IEnumerable(Of ISmClass)
            Return Meta.LinkClasses().Where(Function(L) L.IsHierarchical)
        End Function

        Public Function RetrieveChildrenEx(ByVal QueryDefinition As ISmQueryDefinition, Optional ByVal Behavior As ISmBehavior = Nothing) As ISmObjects
            Return Linked(Hierarchical().Where(Function(L) SmClass.IsA(L.ClassId1)), QueryDefinition)
        End Function

        Public Function RetrieveParentsEx(ByVal QueryDefinition As ISmQueryDefinition, Optional ByVal Behavior As ISmBehavior = Nothing) As ISmObjects
            Return Linked(Hierarchical().Where(Function(L) SmClass.IsA(L.ClassId2)), QueryDefinition, True)
        End Function

        Public Function RetrieveRelationsEx(ByVal QueryDefinition As ISmQueryDefinition, Optional ByVal Behavior As ISmBehavior = Nothing) As ISmObjects
            Return RetrieveRelations(QueryDefinition)
        End Function

        ' The same objects as the calls above, each with its link: roles "L" (the link) and "S".
        Public Function RetrieveChildrenAndLinksEx(ByVal QueryDefinition As ISmQueryDefinition, Optional ByVal Behavior As ISmBehavior = Nothing) As ISmCompositeObjects
            Return WithLinks(Hierarchical().Where(Function(L) SmClass.IsA(L.ClassId1)), QueryDefinition, False)
        End Function

        Public Function RetrieveParentsAndLinksEx(ByVal QueryDefinition As ISmQueryDefinition, Optional ByVal Behavior As ISmBehavior = Nothing) As ISmCompositeObjects
            Return WithLinks(Hierarchical().Where(Function(L) SmClass.IsA(L.ClassId2)), QueryDefinition, True)
        End Function

        Public Function RetrieveRelationsAndLinksEx(ByVal QueryDefinition As ISmQueryDefinition, Optional ByVal Behavior As ISmBehavior = Nothing) As ISmCompositeObjects
            Return WithLinks(Meta.LinkClasses().Where(Function(L) SmClass.IsA(L.ClassId1)), QueryDefinition, False)
        End Function

        Private Function WithLinks(ByVal Links As IEnumerable(Of ISmClass), ByVal QueryDefinition As ISmQueryDefinition, ByVal OnSide2 As Boolean) As ISmCompositeObjects
            Dim Result As New ISmCompositeObjects(ObjectStore)
            Dim Other As String = If(OnSide2, "1", "2"), Own As String = If(OnSide2, "2", "1")
            For Each L As ISmClass In Links
                If QueryDefinition IsNot Nothing AndAlso Not QueryDefinition.Roles.Allows(L, "L") Then Continue For
                For Each Row As DataRow In PdmDb.Table("select class_id" & Other & ", object_id" & Other & " from " & L.TableName & " where object_id" & Own & " = @p0 and class_id" & Own & " = @p1 order by object_id" & Other, ObjectId, ClassId).Rows
                    Dim Found As ISmObject = ObjectStore.RetrieveObject(CShort(Row(0)), CInt(Row(1)))
                    If QueryDefinition IsNot Nothing AndAlso Not QueryDefinition.Roles.Allows(Found.SmClass, "S") Then Continue For
                    Dim LinkObj As New ISmObject(ObjectStore, L.ClassId, 0)
                    LinkObj.Ends = If(OnSide2, New Integer() {Found.ClassId, Found.ObjectId, ClassId, ObjectId}, New Integer() {ClassId, ObjectId, Found.ClassId, Found.ObjectId})
                    LinkObj.Retrieve()
                    Result.Add(New ISmCompositeObject(New String() {"L", "S"}, New ISmObject() {LinkObj, Found}))
                Next
            Next
            Return Result
        End Function

        ' Removes the link of that class (0: any hierarchical one) that has Child under this object.
        Public Sub UnlinkChildEx(ByVal LinkClassId As Short, ByVal Child As ISmObject, Optional ByVal Behavior As ISmBehavior = Nothing)
            For Each L As ISmClass In Hierarchical().Where(Function(H) LinkClassId = 0 OrElse H.ClassId = LinkClassId)
                PdmDb.Execute("delete from " & L.TableName & " where class_id1 = @p0 and object_id1 = @p1 and class_id2 = @p2 and object_id2 = @p3", ClassId, ObjectId, Child.ClassId, Child.ObjectId)
            Next
        End Sub

        ' Removes the links of that class between this object and Other, in either direction.
        Public Sub UnlinkRelationEx(ByVal LinkClassId As Short, ByVal Other As ISmObject, Optional ByVal Behavior As ISmBehavior = Nothing)
            PdmDb.Execute("delete from " & Meta.SmClass(LinkClassId).TableName & " where (class_id1 = @p0 and object_id1 = @p1 and class_id2 = @p2 and object_id2 = @p3) or (class_id1 = @p2 and object_id1 = @p3 and class_id2 = @p0 and object_id2 = @p1)", ClassId, ObjectId, Other.ClassId, Other.ObjectId)
        End Sub

        ' Removes the links of that class between this object and any object of OtherClassId (or of a
        ' class below it).
        Public Sub UnlinkRelationsEx(ByVal LinkClassId As Short, ByVal Behavior As ISmBehavior, ByVal OtherClassId As Short)
            Dim Classes As Short() = Meta.AllClasses().Where(Function(C) C.IsA(OtherClassId)).Select(Function(C) C.ClassId).ToArray()
            PdmDb.Execute("delete from " & Meta.SmClass(LinkClassId).TableName & " where (class_id1 = @p0 and object_id1 = @p1 and class_id2 = any(@p2)) or (class_id2 = @p0 and object_id2 = @p1 and class_id1 = any(@p2))", ClassId, ObjectId, Classes)
        End Sub
    End Class

    Partial Public Class ISmObjects
        Public Overloads Sub Remove(ByVal Index As Integer)
            RemoveAt(Index)
        End Sub

        ' The objects' data, one record each.
        Public ReadOnly Property Data As ISmRecordList
            Get
                Return Records.ListOf(Me.Select(Function(O) CType(O.Data, ISmRecord)))
            End Get
        End Property
    End Class

    ' The objects that a selection from several query results gives, one list for each result.
    Public Class ISmMultiObjects
        Inherits List(Of ISmObjects)
    End Class

End Namespace
