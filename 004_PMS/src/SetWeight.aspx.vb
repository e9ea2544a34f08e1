' Shows the direct children of one schedule node with their weights, and saves the weights entered
' for them. Page_Load runs on every request, including the save postback. It checks the license
' and authorization, loads the children from PMS_TREE and tn_pms into the schedules table, and
' binds that table to the repeater; a single child is given weight 100 at once. btnSave_Click
' relies on that load having just rebuilt schedules and NumOfChild. It reads each child's posted
' weight into sWeight in row order, requires the rounded sum to equal 100, writes only changed
' weights, then rolls progress up through PMSModule.Propagation2.
Imports System.Text
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList

Public Class SetWeight
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    ''' <summary>
    ''' Session taken from SessionUtility; every query, SQL update and commit on this page goes
    ''' through its ObjectStore and DatabaseConnection.
    ''' </summary>
    Protected SmSession As ISmSession
    ''' <summary>
    ''' Late-bound schedule node retrieved from the cid and oid query-string values; its object id
    ''' is the parent in both PMS_TREE queries.
    ''' </summary>
    Protected ScheduleObject
    Protected ProjectObject

    Protected Const ERR_NONE As Integer = 0
    Protected Const ERR_GEN As Integer = 1

    Protected WithEvents lblParentSchedule As System.Web.UI.WebControls.Label
    Protected WithEvents lblTotal As System.Web.UI.WebControls.Label
    Protected WithEvents Repeater1 As System.Web.UI.WebControls.Repeater
    Protected WithEvents lblMsg As System.Web.UI.WebControls.Label
    Protected WithEvents Table1 As System.Web.UI.WebControls.Table
    Protected WithEvents ltlMsg As System.Web.UI.WebControls.Literal = New System.Web.UI.WebControls.Literal

    ''' <summary>
    ''' One row per child in WBS-code order; a row's index is also its index in sWeight, and its
    ''' ObjectId forms the posted field name for that child.
    ''' </summary>
    Protected schedules As Data.DataTable
    ''' <summary>
    ''' Child count from the current load; it sizes sWeight and bounds every loop, so Page_Load must
    ''' set it before the save handler runs.
    ''' </summary>
    Protected NumOfChild As Integer
    Protected WithEvents Literal1 As System.Web.UI.WebControls.Literal
    ''' <summary>
    ''' Class id found by the real name of TASK_CLASS; the save handler retrieves the first child
    ''' under this class to start propagation.
    ''' </summary>
    Private TaskClassId As Short
    Protected WithEvents btnSave As System.Web.UI.WebControls.ImageButton
    Protected WithEvents lblPageSubject As System.Web.UI.WebControls.Label
    Protected WithEvents lblPageNav As System.Web.UI.WebControls.Label
    Protected WithEvents lblAvailabeRate As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Posted weights parsed in btnSave_Click, in schedules row order; WeightSum totals them.
    ''' </summary>
    Private sWeight() As Double
    Protected sAlertMsg As String

    Private MyNlsUtility As SmarTeam.Std.Foundation.NlsUtility

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Turns off browser caching so that reopening the page always reloads the stored
            ' weights.
            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "-1")
            Response.AddHeader("Pragma", "no-cache")

            MyNlsUtility = New SmarTeam.Std.Foundation.NlsUtility

            SmSession = SmarTeam.Std.Foundation.SessionUtility.SmSession

            ' Any license status other than the expected literal aborts the load, with the status
            ' appended to the translated message.
            Dim LicenseStatus As String = LicenseModule.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If LicenseStatus <> "iTiSoK" Then
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLLICENSE", "It is faild to get license.") & " : " & LicenseStatus)
            End If

            Dim ScheduleOid As Long
            Dim ScheduleCid As Integer
            Dim Nb As String

            ' CLng and CInt throw when oid or cid is missing or not numeric; the outer Catch then
            ' shows the error as an alert.
            ScheduleOid = CLng(Request.QueryString("oid"))
            ScheduleCid = CInt(Request.QueryString("cid"))
            Nb = Request.QueryString("nb")

            ScheduleObject = SmSession.ObjectStore.RetrieveObject(ScheduleCid, ScheduleOid)

            If ScheduleObject Is Nothing Then
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "COMMON.MSG1", "Can't retrieve object."))
            End If

            ' On failure the rest of the load is skipped, so the repeater is never bound and no
            ' children are shown.
            If MyPMSModule.CheckAuthorization(SmSession, ScheduleObject, 2) = False Then
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))
            End If

            lblPageSubject.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESETWEIGHT.PAGESUBJECT", "Set Weight")
            lblPageNav.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESETWEIGHT.PAGESUBJECT", "Set Weight")
            ' A non-empty nb value is HTML-encoded and placed before the page title as a
            ' breadcrumb, e.g. "Plan>Set Weight".
            If Nb <> "" Then
                lblPageNav.Text = Server.HtmlEncode(Nb) & ">" & lblPageNav.Text
            End If
            lblAvailabeRate.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESETWEIGHT.LBLAVAILABLERATE", "Available Rate :")
            sAlertMsg = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESETWEIGHT.ALERTMSG", "Assignable weight is not available.")


            Dim myScriptBuilder As StringBuilder
            myScriptBuilder = New StringBuilder

            ' Startup script that fills the four table header labels with translated text on the
            ' client; the check on lblTblHead1 keeps it from failing when the header is absent.
            myScriptBuilder = myScriptBuilder.Append("<script language='javascript'>")
            myScriptBuilder = myScriptBuilder.Append(ControlChars.Cr)
            myScriptBuilder = myScriptBuilder.Append("if (getRef('lblTblHead1')) {")
            myScriptBuilder = myScriptBuilder.Append(ControlChars.Cr)
            myScriptBuilder = myScriptBuilder.Append("getRef('lblTblHead1').innerText='" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESETWEIGHT.LBLTABLEHEAD1", "SN") & "';")
            myScriptBuilder = myScriptBuilder.Append(ControlChars.Cr)
            myScriptBuilder = myScriptBuilder.Append("getRef('lblTblHead2').innerText='" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESETWEIGHT.LBLTABLEHEAD2", "WBS Code : Name") & "';")
            myScriptBuilder = myScriptBuilder.Append(ControlChars.Cr)
            myScriptBuilder = myScriptBuilder.Append("getRef('lblTblHead3').innerText='" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESETWEIGHT.LBLTABLEHEAD3", "Duration") & "';")
            myScriptBuilder = myScriptBuilder.Append(ControlChars.Cr)
            myScriptBuilder = myScriptBuilder.Append("getRef('lblTblHead4').innerText='" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESETWEIGHT.LBLTABLEHEAD4", "Weight(%)") & "';")
            myScriptBuilder = myScriptBuilder.Append("}")
            myScriptBuilder = myScriptBuilder.Append(ControlChars.Cr)
            myScriptBuilder = myScriptBuilder.Append("</script>")

            Page.ClientScript.RegisterStartupScript(Me.GetType, "SmScript", myScriptBuilder.ToString)

            Dim DynamicSql As String
            Dim MySimpleQuery As ISmSimpleQuery
            Dim MyUser

            DynamicSql = ""

            SmSession = SmarTeam.Std.Foundation.SessionUtility.SmSession

            MySimpleQuery = SmSession.ObjectStore.NewSimpleQuery
            ProjectObject = ScheduleObject.GetReferencedObject("CN_PROJECT_ID")
            ProjectObject.Retrieve()
            MyUser = SmSession.UserMetaInfo.User
            ' First pass only counts the children, to pick between the zero-child, one-child and
            ' normal paths.
            MySimpleQuery.SelectStatement = "SELECT SON_OBJECT_ID FROM PMS_TREE WHERE PAR_OBJECT_ID = " & ScheduleObject.Data.ValueAsString("OBJECT_ID")
            MySimpleQuery.Run()

            ' No children is an error. Exactly one child needs no form: its weight is forced to
            ' 100 and the window closes after an alert.
            If (CInt(MySimpleQuery.QueryResult.RecordCount)) = 0 Then
                MySimpleQuery.QueryResult.Clear()
                MySimpleQuery = Nothing
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESETWEIGHT.ALERTMSG1", "There are no children of the selected one."))
            ElseIf (CInt(MySimpleQuery.QueryResult.RecordCount)) = 1 Then
                Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "SmScript", "<script language='javascript'>alert('" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESETWEIGHT.ALERTMSG2", "There is a child. Its weight shall be set as 100.") & "');window.close();</script>")

                DynamicSql = "update tn_pms set cn_weight = 100"

                DynamicSql &= " where object_id = " & MySimpleQuery.QueryResult.ValueAsString("SON_OBJECT_ID", 0)
                ' The update is committed only when ExecSQL3 reports success; any other result is
                ' left uncommitted with no message.
                If SmSession.DatabaseConnection.ExecSQL3(DynamicSql) = DatabaseOperationResultEnum.SmOperationSuccess Then
                    SmSession.DatabaseConnection.TransactionCommit()
                End If

                MySimpleQuery.QueryResult.Clear()
                MySimpleQuery = Nothing
                Exit Sub
            End If

            Dim ScheduleClassId As Short

            ScheduleClassId = SmSession.MetaInfo.SmClassByName("Schedule").ClassId
            ' The name is resolved through PMSModule.GetRealName, so the actual class name can
            ' differ from TASK_CLASS.
            TaskClassId = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "TASK_CLASS")).ClassId

            MySimpleQuery = SmSession.ObjectStore.NewSimpleQuery
            MySimpleQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
            MySimpleQuery.SelectMode = SelectModeEnum.SmSlctOnlyAtts

            ' Second pass reads the display fields for each child. The name column is also
            ' resolved through GetRealName, and the same resolved name is used to read it back
            ' below.
            DynamicSql = "select a.son_object_id, b.class_id, b.cn_wbs_code, b.cn_term, b.cn_weight, b." & PMSModule.GetRealName(SmSession, "PMS_NAME") & ""
            DynamicSql &= " from pms_tree a, tn_pms b"
            DynamicSql &= " where a.son_object_id = b.object_id and a.par_object_id = " & CStr(ScheduleObject.ObjectId)
            ' Sorting by WBS code fixes the row order, which also fixes the SN numbers and the
            ' sWeight indexes.
            DynamicSql &= " order by b.cn_wbs_code"

            MySimpleQuery.SelectStatement = DynamicSql
            MySimpleQuery.Run()

            ' The record count becomes NumOfChild, which the save handler uses after the postback
            ' reload.
            NumOfChild = MySimpleQuery.QueryResult.RecordCount

            lblParentSchedule.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESETWEIGHT.LBLPARENT", "Parent :") & " " & ScheduleObject.Data.ValueAsString(PMSModule.GetRealName(SmSession, "PMS_NAME"))
            lblTotal.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESETWEIGHT.LBLTOTAL", "Number of Children :") & " " & NumOfChild

            ' Weight is what the repeater shows. PreWeight keeps the loaded value so that the save
            ' handler can tell which rows changed.
            schedules = New Data.DataTable("schedules")
            schedules.Columns.Add(New Data.DataColumn("ObjectId", GetType(Double)))
            schedules.Columns.Add(New Data.DataColumn("Number", GetType(Integer)))
            schedules.Columns.Add(New Data.DataColumn("ScheduleName", GetType(String)))
            schedules.Columns.Add(New Data.DataColumn("Duration", GetType(Double)))
            schedules.Columns.Add(New Data.DataColumn("Weight", GetType(String)))
            schedules.Columns.Add(New Data.DataColumn("PreWeight", GetType(String)))

            Dim MyDataSet As DataSet
            Dim row As Data.DataRow
            Dim i As Integer

            MyDataSet = New DataSet
            MyDataSet.Tables.Add(schedules)

            For i = 0 To NumOfChild - 1
                row = schedules.NewRow

                ' Column 1 is a 1-based serial number and column 2 joins code and name, e.g. "1.2
                ' : Design". Duration comes from CN_TERM.
                row.Item(0) = MySimpleQuery.QueryResult.Value("SON_OBJECT_ID", i)
                row.Item(1) = i + 1
                row.Item(2) = MySimpleQuery.QueryResult.ValueAsString("CN_WBS_CODE", i) & " : " & MySimpleQuery.QueryResult.ValueAsString(PMSModule.GetRealName(SmSession, "PMS_NAME"), i)
                row.Item(3) = MySimpleQuery.QueryResult.ValueAsDouble("CN_TERM", i)
                row.Item(4) = MySimpleQuery.QueryResult.ValueAsString("CN_WEIGHT", i)
                Dim WeightStr As String = MySimpleQuery.QueryResult.ValueAsString("CN_WEIGHT", i)

                ' PreWeight starts as the same string as Weight.
                row.Item(5) = row.Item(4)

                schedules.Rows.Add(row)
            Next

            ' The repeater binds to the schedules table by name through the DataSet.
            Repeater1.DataSource = MyDataSet
            Repeater1.DataMember = MyDataSet.Tables(0).TableName
            Repeater1.DataBind()

            MySimpleQuery.QueryResult.Clear()
            MySimpleQuery = Nothing
        Catch ex As Exception
            ' Every failure in the load, including the license, authorization and no-children
            ' errors, ends here and is shown to the user as an alert.
            MyPMSModule.SmShowAlert(Page, ex, False)
        End Try
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnSave.Click
        Dim Save As String = ""
        Dim SaveResult As Boolean
        Dim WeightSumInt As Integer
        Dim NewWeightItems As Integer

        Try
            ' Sized from NumOfChild, which was just set again by Page_Load on this postback.
            ReDim sWeight(NumOfChild - 1)

            Dim NumberFormat As Globalization.NumberFormatInfo
            NumberFormat = New Globalization.NumberFormatInfo
            ' A fixed "." separator makes parsing independent of the server culture, so "12.5"
            ' always means twelve and a half.
            NumberFormat.NumberDecimalSeparator = "."

            For i As Integer = 0 To NumOfChild - 1
                Try
                    ' A missing field makes ToString fail and bad text makes Parse fail. Either
                    ' way one translated "numbers only" error replaces the original exception.
                    sWeight(i) = Double.Parse(Request.Form.Get("txtWeight_" & schedules.Rows(i).Item("ObjectId")).ToString, NumberFormat)
                Catch ex As Exception
                    Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESETWEIGHT.ALERTMSG3", "Error occurred while saving. Failure : Weight only number input is possible."))

                End Try
            Next

            ' CInt rounds to the nearest integer, with ties going to even, before the comparison.
            ' Three weights of 33.3 give 99.9, round to 100, pass, and are saved as entered.
            ' Weights of 40 and 60.6 give 100.6, round to 101, and are rejected.
            WeightSumInt = CInt(WeightSum())
            If WeightSumInt < 100 Then
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESETWEIGHT.ALERTMSG4", "The sum of weights are less than 100. Please, make the sum be 100."))
            ElseIf WeightSumInt > 100 Then
                Dim strMsg As String

                strMsg = "The sum of weights is more than 100. Click OK to make the sum 100."
                strMsg = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESETWEIGHT.ALERTMSG12", strMsg)
                Page.Response.Write("<script language='javascript'>alert('" & strMsg & "');history.back();</script>")
                Exit Sub
            End If

            ' Counts the rows actually written; the count later chooses between the saved message
            ' and the nothing-changed message.
            NewWeightItems = 0
            For i As Integer = 0 To NumOfChild - 1
                ' Only rows whose posted weight differs from PreWeight, or that had no weight, are
                ' written. PreWeight is the weight as loaded, so an unchanged form makes no update.
                If IsDBNull(schedules.Rows(i).Item("PreWeight")) OrElse sWeight(i) <> Double.Parse(CStr(schedules.Rows(i).Item("PreWeight")), NumberFormat) Then
                    NewWeightItems = NewWeightItems + 1
                    ' The weight is formatted with the same "." separator it was parsed with, so
                    ' the SQL number is not affected by the server culture.
                    Save = "update tn_pms set cn_weight = " & sWeight(i).ToString(NumberFormat)
                    Save = Save & " where object_id = " & CStr(schedules.Rows(i).Item("ObjectId"))
                    ' Each row is committed as soon as it succeeds. If a later row fails, earlier
                    ' rows stay saved and the remaining rows are not attempted. A result not
                    ' listed here skips the commit and moves on to the next row.
                    Select Case SmSession.DatabaseConnection.ExecSQL3(Save)
                        Case DatabaseOperationResultEnum.SmOperationSuccess
                            SaveResult = True
                            SmSession.DatabaseConnection.TransactionCommit()
                            ' Keeps the in-memory row in step with the database so that the rebind
                            ' below shows the new values.
                            schedules.Rows(i).Item("Weight") = sWeight(i)
                            schedules.Rows(i).Item("PreWeight") = sWeight(i)

                        Case DatabaseOperationResultEnum.DatabaseDuplicateRecordError
                            Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESETWEIGHT.ALERTMSG5", "Error occurred while saving. Failure : Duplicate Record"))
                        Case DatabaseOperationResultEnum.DatabaseRecordNotFoundError
                            Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESETWEIGHT.ALERTMSG6", "Error occurred while saving. Failure : Record Not Found"))
                        Case DatabaseOperationResultEnum.DatabaseInvalidReferenceError
                            Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESETWEIGHT.ALERTMSG7", "Error occurred while saving. Failure : Invalid Reference"))
                        ' A cancel both registers its own alert and throws, so SmShowAlert also
                        ' reports it.
                        Case DatabaseOperationResultEnum.DatabaseOperationCanceled
                            Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "SmScript", "<script language='javascript'>alert('" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESETWEIGHT.ALERTMSG8", "Error occurred while saving. Failure : Canceled") & "')</script>")
                            Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESETWEIGHT.ALERTMSG8", "Error occurred while saving. Failure : Canceled"))
                    End Select
                End If
            Next

            Dim SaveBehavior As ISmBehavior
            Dim SmQuery As ISmSimpleQuery
            Dim Sobjects2Propagate As ISmObjects

            SaveBehavior = SmSession.ObjectStore.DefaultBehavior.Clone
            SaveBehavior.ConfirmOperations = ConfirmOperationEnum.SM_CONFIRM_ENABLE_CANCEL
            SaveBehavior.CheckAuthorization = False
            SaveBehavior.InvokeScripts = False

            SmQuery = SmSession.ObjectStore.NewSimpleQuery
            SmQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
            SmQuery.SelectMode = SelectModeEnum.SmSlctOnlyAtts


            ' The roll-up starts from the first child, so that the parent's own dates and progress
            ' follow its children's new weights, and those above it follow. When Propagation2
            ' returns 1 and the parent is not of the Schedule class, the handler ends here. Updates
            ' already committed remain, but no saved or unchanged message is registered.
            If PMSModule.Propagation2(SmSession, SmSession.ObjectStore.RetrieveObject(TaskClassId, CInt(schedules.Rows(0).Item("ObjectId"))), TaskClassId) = 1 Then
                If ScheduleObject.ClassId <> SmSession.MetaInfo.SmClassByName("Schedule").ClassId Then
                    Exit Sub
                End If
            End If

            Sobjects2Propagate = SmSession.ObjectStore.NewObjects
            Sobjects2Propagate.Add(ScheduleObject)

            SmQuery.QueryResult.Clear()
            SmQuery = Nothing
            ' Rebinds the repeater to the updated schedules rows before the closing alert is
            ' registered.
            Repeater1.DataBind()

            ' Both messages close the window after the alert; only the text depends on whether any
            ' row was written.
            If NewWeightItems > 0 Then
                NewWeightItems = 0
                Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "SmScript", "<script language='javascript'>alert('" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESETWEIGHT.ALERTMSG9", "Successfully Saved.") & "');window.close();</script>")
            Else
                Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "SmScript", "<script language='javascript'>alert('" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESETWEIGHT.ALERTMSG10", "Nothing has been modified since last save. Save has been canceled.") & "');window.close();</script>")
            End If

        Catch ex As Exception
            MyPMSModule.SmShowAlert(Page, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Adds up the first NumOfChild entries of sWeight, so it is only meaningful after
    ''' btnSave_Click has filled them. For weights 50, 30 and 20 it returns 100.
    ''' </summary>
    Function WeightSum() As Double
        Dim ret As Double
        ret = 0

        For i As Integer = 0 To NumOfChild - 1
            ret = ret + sWeight(i)
        Next

        WeightSum = ret
    End Function

End Class
