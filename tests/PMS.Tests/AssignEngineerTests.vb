Imports SmarTeam.Std.Foundation

' The engineers page behind its licence check: a postback of btnSave after its Page_Load has read the
' task and its engineers.
Public Class AssignEngineerTests

    ' Design review (107) has pms_pl at 100 %: saved with pms_pl at 60 % and pms_eng1 at 40 % in charge,
    ' the row is updated, one is added, pms_eng2's is removed, and the task's cost and the tree are
    ' worked out again.
    <Fact>
    Public Sub SavingTheEngineersUpdatesAddsAndRemovesTheirRows()
        Dim Form As New Collections.Specialized.NameValueCollection From {{"hidObjectID", "12,13"}, {"hidRatio", "60,40"}, {"hidCheckbox", "13"}}
        Dim Page As PMS.AssignEngineer = NewPage(Of PMS.AssignEngineer)("oid=107&cid=412", Form)
        Using Kept("pms_taskuser", "tn_pms", "tn_task", "tn_schedule")
            Sql("insert into pms_taskuser (cn_task_id, cn_reluser_id, cn_prate, cn_delegate) values (107, 14, 10, 'N')")
            SetField(Page, "SmSession", SessionUtility.SmSession)
            SetField(Page, "SmObject", Task(107))
            [Call](Page, "ShowOperators")
            Dim Saved As String = "select cn_reluser_id || ' ' || cn_prate || ' ' || cn_delegate from pms_taskuser where cn_task_id = 107 order by 1"
            ' With flag at 0, as Page_Load leaves it when its loading fails, Save changes nothing.
            [Call](Page, "btnSave_Click", Nothing, New Web.UI.ImageClickEventArgs(0, 0))
            Assert.Equal({"12 100.00 Y", "14 10.00 N"}, Table(Saved).Rows.Cast(Of DataRow).Select(Function(R) CStr(R(0))))
            SetField(Page, "flag", 1)
            [Call](Page, "btnSave_Click", Nothing, New Web.UI.ImageClickEventArgs(0, 0))
            Dim Rows As String() = Table(Saved).Rows.Cast(Of DataRow).Select(Function(R) CStr(R(0))).ToArray()
            Assert.Equal({"12 60.00 N", "13 40.00 Y"}, Rows)
            ' No alert: the cost and the roll-up that follow the save ran too.
            Assert.Equal("", Output(Page))
        End Using
    End Sub

End Class
