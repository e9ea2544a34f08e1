' The PERT chart that WebForm_Aspx.aspx shows through Images.aspx?Type=PERT for schedule 101 (Images
' builds this network the same way in its Page_Load, then draws it). PertClass's
' network is activity-on-arrow: a task is an arrow from the event where it starts to the event where it
' ends, and it starts where its finish-to-start predecessor ends; the other precedence kinds have no
' arrow in it. An end event that no task leaves leads to the end node by an arrow of no duration.
Public Class PertTests

    Private Shared Function NewNode(ByVal Name As String) As PertClass.PertNode
        Return New PertClass.PertNode With {.Name = Name, .Children = New ArrayList, .Parents = New ArrayList}
    End Function

    Private Shared Sub Arrow(ByVal Activity As PertClass.PertActivity)
        Activity.ParentNode.Children.Add(New PertClass.PertConnector(Activity.ChildNode, Activity))
        Activity.ChildNode.Parents.Add(New PertClass.PertConnector(Activity.ParentNode, Activity))
    End Sub

    <Fact>
    Public Sub PertLaysTheTasksOutByTheirFinishToStartPrecedence()
        FreshDatabase()
        Dim StartPertNode As PertClass.PertNode = NewNode("Start")
        Dim EndPertNode As PertClass.PertNode = NewNode("End")
        ' The schedule's leaf tasks and the predecessors they finish after.
        Dim Tasks As DataTable = Table("with recursive t (id) as (select son_object_id from pms_tree where par_object_id = @p0 " &
                                       "union all select p.son_object_id from pms_tree p join t on p.par_object_id = t.id) " &
                                       "select b.class_id, b.object_id, b.cn_pms_name, b.cn_wbs_code, b.cn_term, " &
                                       "(select r.cn_reltask_id from pms_prectask r where r.cn_task_id = b.object_id and r.cn_relation = 'FS') as pred " &
                                       "from t join tn_pms b on b.object_id = t.id " &
                                       "where not exists (select 1 from pms_tree c where c.par_object_id = t.id) order by b.cn_wbs_code", 101)
        Dim Activities As New Dictionary(Of Integer, PertClass.PertActivity)
        For Each Row As DataRow In Tasks.Rows
            Activities(CInt(Row("object_id"))) = New PertClass.PertActivity With {.ClassID = CInt(Row("class_id")), .ObjectID = CInt(Row("object_id")),
                .Name = CStr(Row("cn_pms_name")), .WBSCode = CStr(Row("cn_wbs_code")), .Duration = CShort(Row("cn_term")), .ChildNode = NewNode(CStr(Row("cn_wbs_code")))}
        Next
        For Each Row As DataRow In Tasks.Rows
            Dim Activity As PertClass.PertActivity = Activities(CInt(Row("object_id")))
            Activity.ParentNode = If(TypeOf Row("pred") Is DBNull, StartPertNode, Activities(CInt(Row("pred"))).ChildNode)
            Arrow(Activity)
        Next
        For Each Activity As PertClass.PertActivity In Activities.Values.Where(Function(A) A.ChildNode.Children.Count = 0).ToList()
            Arrow(New PertClass.PertActivity With {.ParentNode = Activity.ChildNode, .ChildNode = EndPertNode})
        Next

        StartPertNode.Forward()
        EndPertNode.Backward(0)
        StartPertNode.SetPosition(0, 0)

        ' Each task: the column and row of its start and end events, its earliest start and finish
        ' (working days) and latest finish, and its end event's level counted back from the end node.
        ' Requirements, concept and detail design are the critical path along the top row; the review
        ' (finish-to-finish and start-to-finish only) hangs below with 15 days of float.
        Assert.Equal({"0101 Requirements (0,0)-(1,0) 0-5/5 level 4",
                      "0102 Concept design (1,0)-(2,0) 5-10/10 level 3",
                      "0201 Detail design (2,0)-(3,0) 10-20/20 level 2",
                      "0202 Design review (0,0)-(1,1) 0-5/20 level 2"},
                     Activities.Values.Select(Function(A) String.Format("{0} {1} ({2},{3})-({4},{5}) {6}-{7}/{8} level {9}", A.WBSCode, A.Name,
                         A.ParentNode.PosX, A.ParentNode.PosY, A.ChildNode.PosX, A.ChildNode.PosY, A.ParentNode.ES, A.ChildNode.ES, A.ChildNode.LF, A.ChildNode.Depth)))
        Assert.Equal("(4,0) 20/20 level 1 from 0/0 level 5", String.Format("({0},{1}) {2}/{3} level {4} from {5}/{6} level {7}",
                     EndPertNode.PosX, EndPertNode.PosY, EndPertNode.ES, EndPertNode.LF, EndPertNode.Depth, StartPertNode.ES, StartPertNode.LF, StartPertNode.Depth))
    End Sub

End Class
