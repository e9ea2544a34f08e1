' Stand-in for more of the PDM system's objects (SmApplic): insert and delete with a result, parents,
' children and relations with or without their links, the links between two objects, and unlinking,
' over the link tables of stubs/Pdm/db/01_pdm.sql (side 1 is the parent, side 2 the child).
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
            Return RetrieveChildren(QueryDefinition)
        End Function

        Public Function RetrieveParentsEx(ByVal QueryDefinition As ISmQueryDefinition, Optional ByVal Behavior As ISmBehavior = Nothing) As ISmObjects
            Return Linked(Hierarchical().Where(Function(L) SmClass.IsA(L.ClassId2)), QueryDefinition, True).Related()
        End Function

        ' The objects this one is linked under by hierarchical links.
        Public Function RetrieveParents(Optional ByVal QueryDefinition As ISmQueryDefinition = Nothing) As ISmObjects
            Return RetrieveParentsEx(QueryDefinition)
        End Function

        Public Function RetrieveRelationsEx(ByVal QueryDefinition As ISmQueryDefinition, Optional ByVal Behavior As ISmBehavior = Nothing) As ISmObjects
            Return RetrieveRelations(QueryDefinition)
        End Function

        ' The same objects as the calls above, each with its link read: roles "L" (the link) and "S".
        Public Function RetrieveChildrenAndLinksEx(ByVal QueryDefinition As ISmQueryDefinition, Optional ByVal Behavior As ISmBehavior = Nothing) As ISmCompositeObjects
            Return LinksRead(Linked(Hierarchical().Where(Function(L) SmClass.IsA(L.ClassId1)), QueryDefinition))
        End Function

        Public Function RetrieveParentsAndLinksEx(ByVal QueryDefinition As ISmQueryDefinition, Optional ByVal Behavior As ISmBehavior = Nothing) As ISmCompositeObjects
            Return LinksRead(Linked(Hierarchical().Where(Function(L) SmClass.IsA(L.ClassId2)), QueryDefinition, True))
        End Function

        Public Function RetrieveRelationsAndLinksEx(ByVal QueryDefinition As ISmQueryDefinition, Optional ByVal Behavior As ISmBehavior = Nothing) As ISmCompositeObjects
            Return RetrieveRelationsAndLinks(QueryDefinition)
        End Function

        Private Shared Function LinksRead(ByVal Result As ISmCompositeObjects) As ISmCompositeObjects
            Result.ForEach(Sub(C) C(0).Retrieve())
            Return Result
        End Function

        ' The link class that joins this object's class to Other's (as parent and child, or either way
        ' round for a link that is not hierarchical) and names their classes most closely: the fewest
        ' steps up from the two classes to the classes of its sides. 0 when none joins them.
        Private Function LinkClassTo(ByVal Other As ISmObject) As Short
            Dim Best As Short = 0, Fewest As Integer = Integer.MaxValue
            For Each L As ISmClass In Meta.LinkClasses()
                Dim Steps As Integer = StepsTo(L.ClassId1, L.ClassId2, SmClass, Other.SmClass)
                If Not L.IsHierarchical Then Steps = Math.Min(Steps, StepsTo(L.ClassId1, L.ClassId2, Other.SmClass, SmClass))
                If Steps < Fewest Then
                    Best = L.ClassId
                    Fewest = Steps
                End If
            Next
            Return Best
        End Function

        ' The steps up from Parent's class to Side1 plus those from Child's to Side2; Integer.MaxValue
        ' when either is not below its side.
        Private Shared Function StepsTo(ByVal Side1 As Short, ByVal Side2 As Short, ByVal Parent As ISmClass, ByVal Child As ISmClass) As Integer
            Dim Up1 As Integer = Parent.Chain().FindIndex(Function(C) C.ClassId = Side1)
            Dim Up2 As Integer = Child.Chain().FindIndex(Function(C) C.ClassId = Side2)
            If Up1 < 0 OrElse Up2 < 0 Then Return Integer.MaxValue
            Return Up1 + Up2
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

    Partial Public Class ISmObjectStore
        ' The links of that class between the two objects, in either order, each a link object read;
        ' an empty list when there is none.
        Public Function RetrieveGeneralLinks(ByVal LinkClassId As Short, ByVal ClassId1 As Short, ByVal ObjectId1 As Integer, ByVal ClassId2 As Short, ByVal ObjectId2 As Integer) As ISmObjects
            Dim Result As New ISmObjects
            For Each Row As DataRow In PdmDb.Table("select class_id1, object_id1, class_id2, object_id2 from " & Session.MetaInfo.SmClass(LinkClassId).TableName & " where (class_id1 = @p0 and object_id1 = @p1 and class_id2 = @p2 and object_id2 = @p3) or (class_id1 = @p2 and object_id1 = @p3 and class_id2 = @p0 and object_id2 = @p1)", ClassId1, ObjectId1, ClassId2, ObjectId2).Rows
                Dim LinkObj As New ISmObject(Me, LinkClassId, 0)
                LinkObj.Ends = Row.ItemArray.Select(Function(V) CInt(V)).ToArray()
                LinkObj.Retrieve()
                Result.Add(LinkObj)
            Next
            Return Result
        End Function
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

End Namespace
