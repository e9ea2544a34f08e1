' Stand-in for more of the PDM system's object store (SmApplic): objects made from records,
' composite objects made from records (one object for each role "F", "L", "S" of a row, whose columns
' are named "<role>.<attribute>"; the classes are in Objects.vb), tree files that walk an object's
' children, and running an object's program.
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList

Namespace SmarTeam.Std.Interop.SmarTeam.SmApplic

    Partial Public Class ISmObjectStore
        ' The object whose CLASS_ID and OBJECT_ID the record holds, with the record as its data (a
        ' link's record also names its ends); with Retrieve set, its stored values are read too.
        Public Function ObjectFromData(ByVal Record As ISmRecord, Optional ByVal Retrieve As Boolean = False) As ISmObject
            Dim Obj As New ISmObject(Me, CShort(Record.ValueAsInteger("CLASS_ID")), Record.ValueAsInteger("OBJECT_ID"))
            Obj.Data = Record.Clone()
            If Record.Headers.HeaderExists("OBJECT_ID2") Then Obj.Ends = New Integer() {Record.ValueAsInteger("CLASS_ID1"), Record.ValueAsInteger("OBJECT_ID1"), Record.ValueAsInteger("CLASS_ID2"), Record.ValueAsInteger("OBJECT_ID2")}
            If Retrieve Then Obj.Retrieve()
            Return Obj
        End Function

        ' The object of the list's first record.
        Public Function ObjectFromData(ByVal Records As ISmRecordList, Optional ByVal Retrieve As Boolean = False) As ISmObject
            Return ObjectFromData(Records.GetRecord(0), Retrieve)
        End Function

        ' Row Index as a composite object: its columns "<role>.<name>" split by role, in the order the
        ' roles first come; columns without a role make a role "" of their own.
        Public Function CompositeObjectFromData(ByVal Records As ISmRecordList, ByVal Index As Integer, Optional ByVal Retrieve As Boolean = False) As ISmCompositeObject
            Dim Record As SmRecord = Records.GetRecord(Index)
            Dim Roles As New List(Of String), Parts As New List(Of SmRecord)
            For i As Integer = 0 To Record.Names.Count - 1
                Dim Dot As Integer = Record.Names(i).IndexOf(".")
                Dim Role As String = If(Dot < 0, "", Record.Names(i).Substring(0, Dot))
                If Not Roles.Contains(Role) Then
                    Roles.Add(Role)
                    Parts.Add(New SmRecord)
                End If
                Parts(Roles.IndexOf(Role)).Value(Record.Names(i).Substring(Dot + 1)) = Record.Values(i)
            Next
            Return New ISmCompositeObject(Roles.ToArray(), Parts.Select(Function(P) ObjectFromData(P, Retrieve)).ToArray())
        End Function

        Public Function CompositeObjectsFromData(ByVal Records As ISmRecordList, Optional ByVal Retrieve As Boolean = False) As ISmCompositeObjects
            Dim Result As New ISmCompositeObjects(Me)
            For i As Integer = 0 To Records.RecordCount - 1
                Result.Add(CompositeObjectFromData(Records, i, Retrieve))
            Next
            Return Result
        End Function

        Public Function NewTreeFile(ByVal FileName As String) As ISmTreeFile
            Return New ISmTreeFile(Me, FileName)
        End Function

        ' Runs the operation's program for the object: the program registered for the object's file
        ' type, given the object's file.
        Public Sub RunApplicationForObject(ByVal Obj As ISmObject, ByVal Operation As ISmOperation)
            Dim Tool As ISmApplicationTool = Session.MetaInfo.DefaultApplicationTools.ItemByFileType(ApplicationToolTypeEnum.attAppModule, Obj.Data.ValueAsInteger("FILE_TYPE"))
            If Tool Is Nothing Then Throw New InvalidOperationException("No program for " & Operation.Name & " of file type " & Obj.Data.ValueAsString("FILE_TYPE"))
            Process.Start(Tool.CommandLine, """" & Path.Combine(Obj.Data.ValueAsString("DIRECTORY"), Obj.Data.ValueAsString("FILE_NAME")) & """")
        End Sub
    End Class

    ' A tree below root objects: Build walks the links of the "L" role's class from each root to the
    ' objects of the "S" role's class (or a class below it), depth first. The result's first row of
    ' each root has the root as "F" and as "S"; every further row has the parent as "F", the link as
    ' "L" and the child as "S". The result fields are only kept: each role carries all its values.
    Public Class ISmTreeFile
        Private ReadOnly Store As ISmObjectStore
        Friend ReadOnly FileName As String
        Public ReadOnly RootObjects As New ISmObjects
        Public ReadOnly Roles As New ISmQueryRoles
        Public ReadOnly ResultFields As New ISmQueryResultAttributes
        Public QueryResult As ISmCompositeObjects

        Friend Sub New(ByVal Store As ISmObjectStore, ByVal FileName As String)
            Me.Store = Store
            Me.FileName = FileName
        End Sub

        Public Sub Build()
            QueryResult = New ISmCompositeObjects(Store)
            Dim Link As ISmClass = Store.Session.MetaInfo.SmClass(CShort(Roles.ClassOf("L")))
            For Each Root As ISmObject In RootObjects
                QueryResult.Add(New ISmCompositeObject(New String() {"F", "S"}, New ISmObject() {Root, Root}))
                If Link IsNot Nothing Then Walk(Root, Link, New HashSet(Of Integer) From {Root.ObjectId})
            Next
        End Sub

        Private Sub Walk(ByVal Parent As ISmObject, ByVal Link As ISmClass, ByVal Seen As HashSet(Of Integer))
            For Each Row As DataRow In PdmDb.Table("select class_id2, object_id2 from " & Link.TableName & " where class_id1 = @p0 and object_id1 = @p1 order by object_id2", Parent.ClassId, Parent.ObjectId).Rows
                Dim Child As ISmObject = Store.RetrieveObject(CShort(Row(0)), CInt(Row(1)))
                If Not Roles.Allows(Child.SmClass, "S") OrElse Not Seen.Add(Child.ObjectId) Then Continue For
                Dim LinkObj As New ISmObject(Store, Link.ClassId, 0)
                LinkObj.Ends = New Integer() {Parent.ClassId, Parent.ObjectId, Child.ClassId, Child.ObjectId}
                LinkObj.Retrieve()
                QueryResult.Add(New ISmCompositeObject(New String() {"F", "L", "S"}, New ISmObject() {Parent, LinkObj, Child}))
                Walk(Child, Link, Seen)
            Next
        End Sub
    End Class

End Namespace
