#Const DebugMode = False
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Foundation

Imports System.Data
Imports System.Text

Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

'CodeBehind="SubProject.aspx.vb" Inherits="PMS.SubProject"
Public Class SubProject
    Inherits System.Web.UI.Page

    Protected WithEvents lblPageSubject As System.Web.UI.WebControls.Label
    Protected WithEvents lblPageNav As System.Web.UI.WebControls.Label
    Protected WithEvents btnSave As System.Web.UI.WebControls.ImageButton
    Protected WithEvents lblLinkOutputs As System.Web.UI.WebControls.Label
    Protected WithEvents rptOutputs As System.Web.UI.WebControls.Repeater
    ''' <summary>
    ''' Hidden field with the items to unlink. btnSave_Click drops the first character of the posted
    ''' value, splits the rest on commas, and reads each entry as "objectId|classId".
    ''' </summary>
    Protected WithEvents DocDelList As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Hidden field with the items to link or re-weight. It uses the same layout as DocDelList, and
    ''' each entry pairs by index with an entry in WeightList.
    ''' </summary>
    Protected WithEvents DocCurList As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Weights that pair with DocCurList by index, with the first character dropped the same way.
    ''' For example, ",40,60" gives 40 for the first DocCurList entry and 60 for the second.
    ''' </summary>
    Protected WithEvents WeightList As System.Web.UI.HtmlControls.HtmlInputHidden

    ''' <summary>
    ''' Created anew in each Page_Load and passed to every translated-message lookup on the page.
    ''' </summary>
    Dim MyNlsUtility As NlsUtility

    Protected SmSession As SmSession
    Protected dtDocuments As DataTable
    ''' <summary>
    ''' Taken from the "oid" query string value. TaskClassId is taken from "cid".
    ''' </summary>
    Protected TaskObjectId As Long
    ''' <summary>
    ''' Set only inside ShowSubProjects's row loop, so afterwards it holds the last listed row's id.
    ''' It stays zero when no rows were found.
    ''' </summary>
    Protected ScheduleObjectId As Long
    Protected TaskClassId As Integer
    Protected ScheduleClassId As Integer
    ''' <summary>
    ''' Retrieved in Page_Load. btnSave_Click depends on it, which works because Load runs before
    ''' postback event handlers in the page lifecycle.
    ''' </summary>
    Private TaskObject As ISmObject

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    ''' <summary>
    ''' Runs on every request, postbacks included. It sets up the session, the ids and TaskObject,
    ''' which the save handler reuses. Any exception ends the method in the alert at the bottom, so
    ''' nothing after the failing step runs.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try

            MyNlsUtility = New NlsUtility
            SmSession = SessionUtility.SmSession

#If DebugMode = 0 Then
            ' Compiled in only when DebugMode is 0; DebugMode = False gives 0. The check passes
            ' only when the returned string equals the expected token exactly. Any other value is
            ' appended to the error text.
            Dim strCheckLicense As String = LicenseModule.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If strCheckLicense <> "iTiSoK" Then
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLLICENSE", "It is faild to get license.") + " : " + strCheckLicense)
            End If
#End If

            ' CLng and CInt throw when "oid" or "cid" is missing or not numeric, and the Catch
            ' then shows the alert.
            TaskObjectId = CLng(Request.QueryString("oid"))
            TaskClassId = CInt(Request.QueryString("cid"))
            Dim objNamespace = Request.QueryString("nb")
            TaskObject = SmSession.ObjectStore.RetrieveObject(TaskClassId, TaskObjectId)
            If TaskObject Is Nothing Then
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "COMMON.MSG1", "Can't retrieve object."))
            End If

            ' Must pass before any header, label or script is set up, so an unauthorized user gets
            ' only the alert.
            If MyPMSModule.CheckAuthorization(SmSession, TaskObject, 2) = False Then
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))
            End If

            ' Three no-cache headers so the browser fetches the current link list instead of
            ' showing a cached one.
            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "-1")
            Response.AddHeader("Pragma", "no-cache")

            lblPageSubject.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESUBPROJECT.PAGESUBJECT", "Retrieve Sub Projects")
            ' Uses the same message key as the subject label; only the fallback text differs.
            lblPageNav.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESUBPROJECT.PAGESUBJECT", "Retrieve Sub Project")
            If objNamespace <> "" Then
                ' The optional "nb" value comes from the query string, so it is HTML-encoded
                ' before it becomes the navigation prefix, for example "Proj A>Retrieve Sub
                ' Project".
                lblPageNav.Text = Server.HtmlEncode(CStr(objNamespace)) & ">" & lblPageNav.Text
            End If

            ' Builds a client script that fills the seven table header cells with translated
            ' captions. The script only acts when the element lblTblHead1 exists on the page.
            Dim strSB As New StringBuilder

            strSB = strSB.Append("<script language='javascript'>")
            strSB = strSB.Append(ControlChars.Cr)
            strSB = strSB.Append("if (getRef('lblTblHead1')) {")
            strSB = strSB.Append(ControlChars.Cr)
            strSB = strSB.Append("getRef('lblTblHead1').innerText='" + MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGERETRIEVEOUTPUT.LBLTABLEHEAD1", "Doc No.") + "';")
            strSB = strSB.Append(ControlChars.Cr)
            strSB = strSB.Append("getRef('lblTblHead2').innerText='" + MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKLINKOUTPUT.LBLDURATION", "Duration") + "';")
            strSB = strSB.Append(ControlChars.Cr)
            strSB = strSB.Append("getRef('lblTblHead3').innerText='" + MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKLINKOUTPUT.LBLCOST", "Cost") + "';")
            strSB = strSB.Append(ControlChars.Cr)
            strSB = strSB.Append("getRef('lblTblHead4').innerText='" + MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKLINKOUTPUT.LBLPROGRESS", "Progress") + "';")
            strSB = strSB.Append(ControlChars.Cr)
            strSB = strSB.Append("getRef('lblTblHead5').innerText='" + MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGERETRIEVEOUTPUT.LBLTABLEHEAD5", "Description") + "';")
            strSB = strSB.Append(ControlChars.Cr)
            strSB = strSB.Append("getRef('lblTblHead6').innerText='" + MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGERETRIEVEOUTPUT.LBLTABLEHEAD6", "Revision") + "';")
            strSB = strSB.Append(ControlChars.Cr)
            strSB = strSB.Append("getRef('lblTblHead7').innerText='" + MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGERETRIEVEOUTPUT.LBLTABLEHEAD7", "Project") + "';")
            strSB = strSB.Append("}")
            strSB = strSB.Append(ControlChars.Cr)
            strSB = strSB.Append("</script>")

            ' Registered under the key "SmScript"; a later registration with the same type and key
            ' on this page would be ignored.
            Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", strSB.ToString)

            ' The client onclick returns fnSave()'s result, and returning false from onclick
            ' cancels the postback.
            btnSave.Attributes.Add("onclick", "return fnSave()")

            ' Shows the task's name, read from the attribute that GetRealName resolves for
            ' "PMS_NAME".
            lblLinkOutputs.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGERETRIEVEOUTPUT.LBLNAME", "Task :") + " " + TaskObject.Data.ValueAsString(PMSModule.GetRealName(SmSession, "PMS_NAME"))

            ' Only on the first request. On a postback, btnSave_Click rebinds the list itself
            ' after saving.
            If IsPostBack = False Then

                ShowSubProjects()

                ' ShowSubProjects has just run, so zero here means it found no rows, and the frame
                ' is pointed at a blank page.
                If ScheduleObjectId = 0 Then
                    Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScriptFrame", "<script language='javascript'>ifrTemp.location.href='blank.htm';</script>")
                Else
                    ' Otherwise the frame shows the schedule of the last row listed, passed as
                    ' "classId,objectId".
                    Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScriptFrame", "<script language='javascript'>ifrTemp.location.href='ProjectSchedule.aspx?coid=" & ScheduleClassId & "," & ScheduleObjectId & "';</script>")
                End If

            End If

        Catch ex As Exception
            MyPMSModule.SmShowAlert(Me.Page, ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Lists every item joined to the task through the "PMS Dependent Of" link class, together with
    ''' link weight, term, cost, progress and project name. It binds the result to the repeater and
    ''' resets both hidden lists.
    ''' </summary>
    Private Sub ShowSubProjects()

        Dim strSQL As String = True
        ' Table of the link class, aliased dp in the query. scReleation is the table of the class
        ' named by "PMS_CLASS", aliased d.
        Dim scDependOf = SmSession.MetaInfo.SmClassByName("PMS Dependent Of").TableName
        Dim scReleation = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PMS_CLASS")).TableName

        Dim qrySearchdtCol As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery()
        Dim colCount As Integer
        ' The SQL Server and Oracle branches build the same SELECT and FROM text and differ only
        ' in spacing.
        If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
            strSQL = "SELECT d.OBJECT_ID, d.CLASS_ID, d." + PMSModule.GetRealName(SmSession, "PMS_ID") + ", d.revision, dp.CN_WEIGHT, d.CN_TERM, d.CN_COST, d." + PMSModule.GetRealName(SmSession, "PMS_NAME") + ", d.CN_PROGRESS, p." + PMSModule.GetRealName(SmSession, "PRJ_NAME") + " as PRJNAME"
            strSQL += " FROM " + scReleation + " d , " & scDependOf & " dp, " & SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PRJ_CLASS")).TableName & " p "
            strSQL += " WHERE "
        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then
            strSQL = "SELECT d.OBJECT_ID, d.CLASS_ID, d." + PMSModule.GetRealName(SmSession, "PMS_ID") + ", d.revision, dp.CN_WEIGHT, d.CN_TERM, d.CN_COST, d." + PMSModule.GetRealName(SmSession, "PMS_NAME") + ", d.CN_PROGRESS, p." + PMSModule.GetRealName(SmSession, "PRJ_NAME") + " as PRJNAME"
            strSQL += " FROM " + scReleation + " d, " & scDependOf & " dp, " & SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PRJ_CLASS")).TableName & " p "
            strSQL += " WHERE "
        End If
        ' A link can store the task on either side. For task 500 of class 30, a row with
        ' OBJECT_ID2 = 500 and CLASS_ID2 = 30 yields d.OBJECT_ID = OBJECT_ID1, and the reverse
        ' case yields OBJECT_ID2.
        strSQL += " (" + "(d.OBJECT_ID = dp.OBJECT_ID1 AND dp.OBJECT_ID2 = " + CStr(TaskObjectId) + " AND dp.CLASS_ID2 = " + CStr(TaskClassId) + ")"
        strSQL += " OR " + "(d.OBJECT_ID = dp.OBJECT_ID2 AND dp.OBJECT_ID1 = " + CStr(TaskObjectId) + " AND dp.CLASS_ID1 = " + CStr(TaskClassId) + ")" + ")"
        ' Inner join to the project table, so items whose cn_project_id matches no project row are
        ' not listed.
        strSQL += " AND p.object_id = d.cn_project_id "
        qrySearchdtCol.SelectStatement = strSQL
        qrySearchdtCol.RunQueryMode = 1
        qrySearchdtCol.Run()

        ' Rebuilt from scratch on each call. "No" is a 1-based running number, so the third record
        ' gets 3.
        dtDocuments = New DataTable("tblDocuments")
        dtDocuments.Columns.Add("No", GetType(Int32))
        dtDocuments.Columns.Add("ObjectId", GetType(Int32))
        dtDocuments.Columns.Add("ClassId", GetType(Int32))
        dtDocuments.Columns.Add("DocNo", GetType(String))
        dtDocuments.Columns.Add("Duration", GetType(String))
        dtDocuments.Columns.Add("Cost", GetType(String))
        dtDocuments.Columns.Add("Progress", GetType(String))
        dtDocuments.Columns.Add("Description", GetType(String))
        dtDocuments.Columns.Add("Revision", GetType(String))
        dtDocuments.Columns.Add("Project", GetType(String))

        ' With zero records the empty table is still bound, so the repeater renders no rows.
        colCount = qrySearchdtCol.QueryResult.RecordCount
        If colCount > 0 Then
            Dim rowItem As DataRow
            For i As Integer = 0 To colCount - 1
                rowItem = dtDocuments.NewRow
                rowItem("No") = i + 1
                ' Overwritten on every pass, which leaves ScheduleObjectId and ScheduleClassId
                ' holding the last record's ids for Page_Load's frame script.
                ScheduleObjectId = qrySearchdtCol.QueryResult.ValueAsInteger("OBJECT_ID", i)
                rowItem("ObjectId") = ScheduleObjectId
                ScheduleClassId = qrySearchdtCol.QueryResult.ValueAsInteger("CLASS_ID", i)
                rowItem("ClassId") = ScheduleClassId
                ' The field name is resolved again with GetRealName so that it matches the
                ' d.<PMS_ID> column in the SELECT.
                rowItem("DocNo") = qrySearchdtCol.QueryResult.ValueAsString(PMSModule.GetRealName(SmSession, "PMS_ID"), i)
                rowItem("Duration") = qrySearchdtCol.QueryResult.ValueAsString("CN_TERM", i)
                rowItem("Cost") = qrySearchdtCol.QueryResult.ValueAsString("CN_COST", i)
                rowItem("Progress") = qrySearchdtCol.QueryResult.ValueAsString("CN_PROGRESS", i)
                rowItem("Description") = qrySearchdtCol.QueryResult.ValueAsString(PMSModule.GetRealName(SmSession, "PMS_NAME"), i)
                rowItem("Revision") = qrySearchdtCol.QueryResult.ValueAsString("REVISION", i)
                rowItem("Project") = qrySearchdtCol.QueryResult.ValueAsString("PRJNAME", i)
                dtDocuments.Rows.Add(rowItem)
            Next
        End If

        rptOutputs.DataSource = dtDocuments
        rptOutputs.DataBind()
        ' Emptied after binding so the next save posts only the changes made against the freshly
        ' rendered rows.
        DocCurList.Value = ""
        DocDelList.Value = ""

    End Sub

    ''' <summary>
    ''' Applies the posted changes. It creates or re-weights links for DocCurList entries and
    ''' unlinks DocDelList entries, then reports counts, rebinds the list and closes the window.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnSave.Click

        Try

            Dim strSQL As String = ""
            Dim VarNull1 As Object = Nothing
            Dim MyBehavior As ISmBehavior
            ' Works on a clone, so turning off authorization checks and scripts affects only the
            ' link operations in this handler.
            MyBehavior = SmSession.ObjectStore.DefaultBehavior.Clone
            MyBehavior.ConfirmOperations = 2
            MyBehavior.CheckAuthorization = False
            MyBehavior.InvokeScripts = False
            ' intAddCount counts both links added and links removed. intRetAddCount counts only
            ' added links, and intDelAddCount counts only removed ones.
            Dim intAddCount As Integer = 0
            Dim intRetAddCount As Integer = 0
            Dim intDelAddCount As Integer = 0
            Dim intRetDelCount As Integer = 0
            Dim intSaveCount As Integer = 0
            Dim intUpdateCount As Integer

            Dim intRecord As Integer
            Dim MyDocCur2Any() As String
            Dim MyDocDel2Any() As String
            Dim MyDoc2Any() As String
            Dim DocCurWeight() As String
            Dim scDpdOfClassSQL As ISmSimpleQuery
            Dim intCurdocQty As Integer
            Dim intDocDelQty As Integer
            Dim strWeight As Short
            Dim intoutputClassId As Short
            Dim intoutputObjectId As Integer
            Dim dpdOfTN
            Dim dpdOfCID
            Dim intPmsClassId As Short

            Dim strAssociate As Short
            Dim MyLinkObject As ISmObject

            ' Mid(..., 2) drops the first character. For example, ",101|30,102|30" becomes two
            ' entries, "101|30" and "102|30".
            If Mid(Request.Form("DocCurList"), 2).Trim() = "" Then
                intCurdocQty = 0
            Else
                MyDocCur2Any = Mid(Request.Form("DocCurList"), 2).Trim().Split(","c)
                intCurdocQty = MyDocCur2Any.Length
            End If

            If Mid(Request.Form("DocDelList"), 2).Trim() = "" Then
                intDocDelQty = 0
            Else
                MyDocDel2Any = Mid(Request.Form("DocDelList"), 2).Trim().Split(","c)
                intDocDelQty = MyDocDel2Any.Length
            End If

            ' Split without an emptiness check. The weight at index i is used for DocCurList entry
            ' i, so both lists must be in the same order.
            DocCurWeight = Mid(Request.Form("WeightList"), 2).Trim().Split(","c)
            intAddCount = 0

            ' The link table name and class id are looked up once, before both loops.
            dpdOfTN = SmSession.MetaInfo.SmClassByName("PMS Dependent Of").TableName
            dpdOfCID = SmSession.MetaInfo.SmClassByName("PMS Dependent Of").ClassId
            intPmsClassId = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PMS_CLASS")).ClassId

            ' One query object is reused; its result is cleared before each run so old records
            ' don't mix in.
            scDpdOfClassSQL = SmSession.ObjectStore.NewSimpleQuery()
            scDpdOfClassSQL.RunQueryMode = 1

            If intCurdocQty > 0 Then

                For intRecord = 0 To intCurdocQty - 1
                    ' CInt and CShort throw on a malformed entry, which sends the handler to the
                    ' Catch. Links already committed for earlier entries stay in place.
                    MyDoc2Any = MyDocCur2Any(intRecord).Split("|"c)
                    intoutputObjectId = CInt(MyDoc2Any(0))
                    intoutputClassId = CShort(MyDoc2Any(1))
                    ' Looks for an existing link between this item and the task, in either
                    ' direction, as in ShowSubProjects.
                    strSQL = "SELECT CN_WEIGHT FROM " & dpdOfTN
                    strSQL = strSQL + " WHERE CLASS_ID = " & dpdOfCID
                    strSQL = strSQL + " AND ((OBJECT_ID1 = " & intoutputObjectId & " AND OBJECT_ID2 = " & TaskObjectId & " AND CLASS_ID2 = " & TaskClassId & ")"
                    strSQL = strSQL + " OR (OBJECT_ID2 = " & intoutputObjectId & " AND OBJECT_ID1 = " & TaskObjectId & " AND CLASS_ID1 = " & TaskClassId & "))"
                    scDpdOfClassSQL.QueryResult.Clear()
                    scDpdOfClassSQL.SelectStatement = strSQL
                    scDpdOfClassSQL.Run()

                    ' A non-numeric weight is stored as -32767. A numeric weight outside the Short
                    ' range makes CShort throw.
                    If IsNumeric(DocCurWeight(intRecord)) Then
                        strAssociate = CShort(DocCurWeight(intRecord))
                    Else
                        strAssociate = -32767
                    End If
                    ' No link yet: the link is created first, then its new row gets the weight
                    ' through a direct UPDATE that is committed right away.
                    If scDpdOfClassSQL.QueryResult.RecordCount = 0 Then
                        MyLinkObject = SmSession.ObjectStore.RetrieveObject(intoutputClassId, intoutputObjectId)
                        TaskObject.LinkOneLevelEx(0, MyLinkObject, VarNull1, MyBehavior)

                        intAddCount += 1
                        intRetAddCount += 1
                        strSQL = "UPDATE " & dpdOfTN & " SET CN_WEIGHT = " & strAssociate
                        strSQL = strSQL + " WHERE CLASS_ID = " & dpdOfCID
                        strSQL = strSQL + " AND ((OBJECT_ID1 = " & intoutputObjectId & " AND OBJECT_ID2 = " & TaskObjectId & " AND CLASS_ID2 = " & TaskClassId & ")"
                        strSQL = strSQL + " OR (OBJECT_ID2 = " & intoutputObjectId & " AND OBJECT_ID1 = " & TaskObjectId & " AND CLASS_ID1 = " & TaskClassId & "))"
                        SmSession.DatabaseConnection.ExecSQL3(strSQL)
                        SmSession.DatabaseConnection.TransactionCommit()
                        intUpdateCount += 1
                    Else
                        ' Existing link: the update runs only when the stored weight differs. For
                        ' example, stored 40 and posted 40 changes nothing, while posted 60 writes
                        ' 60 and counts one update.
                        strWeight = scDpdOfClassSQL.QueryResult.ValueAsInteger("CN_WEIGHT", 0)
                        If strWeight <> strAssociate Then

                            strSQL = "UPDATE " & dpdOfTN & " SET CN_WEIGHT = " & strAssociate
                            strSQL = strSQL + " WHERE CLASS_ID = " & dpdOfCID
                            strSQL = strSQL + " AND ((OBJECT_ID1 = " & intoutputObjectId & " AND OBJECT_ID2 = " & TaskObjectId & " AND CLASS_ID2 = " & TaskClassId & ")"
                            strSQL = strSQL + " OR (OBJECT_ID2 = " & intoutputObjectId & " AND OBJECT_ID1 = " & TaskObjectId & " AND CLASS_ID1 = " & TaskClassId & "))"
                            SmSession.DatabaseConnection.ExecSQL3(strSQL)
                            SmSession.DatabaseConnection.TransactionCommit()
                            intUpdateCount += 1
                        End If
                    End If
                Next
            End If

            ' Removal runs only when a link row is found, so entries with no link are skipped
            ' without a count.
            If intDocDelQty > 0 Then

                For intRecord = 0 To intDocDelQty - 1
                    MyDoc2Any = MyDocDel2Any(intRecord).Split("|"c)

                    intoutputObjectId = CInt(MyDoc2Any(0))
                    intoutputClassId = CShort(MyDoc2Any(1))
                    strSQL = "SELECT OBJECT_ID FROM " & dpdOfTN
                    strSQL = strSQL + " WHERE CLASS_ID = " & dpdOfCID
                    strSQL = strSQL + " AND ((OBJECT_ID1 = " & intoutputObjectId & " AND OBJECT_ID2 = " & TaskObjectId & " AND CLASS_ID2 = " & TaskClassId & ")"
                    strSQL = strSQL + " OR (OBJECT_ID2 = " & intoutputObjectId & " AND OBJECT_ID1 = " & TaskObjectId & " AND CLASS_ID1 = " & TaskClassId & "))"
                    scDpdOfClassSQL.QueryResult.Clear()
                    scDpdOfClassSQL.SelectStatement = strSQL
                    scDpdOfClassSQL.Run()
                    If scDpdOfClassSQL.QueryResult.RecordCount > 0 Then
                        MyLinkObject = SmSession.ObjectStore.RetrieveObject(intoutputClassId, intoutputObjectId)
                        TaskObject.UnlinkRelationEx(dpdOfCID, MyLinkObject, MyBehavior)
                        intAddCount += 1
                        intDelAddCount += 1
                    End If
                Next
            End If

            ' An alert appears when anything was linked or unlinked. For example, 2 adds and 1
            ' removal give "2 … added" and "1 … removed". When only weights changed there is no
            ' alert, and when nothing changed the "Not Changed" alert appears.
            If intAddCount > 0 Then
                Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript1", "<script language='javascript'>fnResize();alert('" & intRetAddCount & " " & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGERETRIEVEOUTPUT.ALERTMSG1", "documents have been added to the task.") & "\n" & intDelAddCount & " " & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGERETRIEVEOUTPUT.ALERTMSG2", "documents have been removed from the task.") & "')</script>")
            ElseIf intUpdateCount <= 0 Then
                Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript2", "<script language='javascript'>fnResize();alert('" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGERETRIEVEOUTPUT.ALERTMSG3", "Not Changed. Save Canceled.") & "')</script>")
            End If

            ' Rebinds the list so the page reflects the saved links; ShowSubProjects also resets
            ' the hidden lists.
            Call ShowSubProjects()

            'init the last variable
            DocCurList.Value = ""
            DocDelList.Value = ""

            ' Registered last, after any alert script. When an exception occurs first, this line
            ' is skipped and the window stays open with the error alert.
            Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript3", "<script language='javascript'>window.close();</script>")
        Catch ex As Exception
            MyPMSModule.SmShowAlert(Me.Page, ex, False)
        End Try

    End Sub
End Class
