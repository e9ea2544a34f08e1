' Shows a project progress page. Each load first checks the license for the logged-in user, then
' fills the labels with translated texts. Only the first load fills the OEM, status and
' finished-state drop-downs from lookup data. Find builds one SQL select that joins projects to
' their schedule items through a link table, adds filters from the page controls, the user's
' division and, in mode U, a user–project link, and writes the rows into LiteralResult as an HTML
' table with a progress bar per schedule item. In mode U, Page_Load calls Find itself; otherwise
' the Find button calls it, and the flag field set by Find makes that click do nothing when
' Page_Load's own Find already found no rows.
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class ProjectStat
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Assigned in Page_Load and read by Find, so Find must run only after Page_Load has set it.
    ''' </summary>
    Protected SmSession As ISmSession
    ''' <summary>
    ''' True only when the target query value is "U"; Find then builds links that change the
    ''' location of the parent's parent instead of opening in the current frame.
    ''' </summary>
    Protected TargetUpper As Boolean
    ''' <summary>
    ''' Set to 1 by Find when the query returns no rows; btnFind_Click checks it so a search already
    ''' run from Page_Load in mode U is not run a second time in the same request.
    ''' </summary>
    Dim flag As Integer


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
    ''' Any exception raised here, including one from Find when mode is U, is caught at the end and
    ''' shown with SmShowAlert instead of failing the page.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Dim objNLS As New SmarTeam.Std.Foundation.NlsUtility
            SmSession = SmarTeam.Std.Foundation.SessionUtility.SmSession
            Dim strLicmount As String
            ' The license call returns text, and only the exact token compared below lets the page
            ' go on. Any other text is added to the translated error message and thrown.
            strLicmount = LicenseModule.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If strLicmount <> "iTiSoK" Then
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(objNLS, "LBLLICENSE", "It is faild to get license.") & " : " & strLicmount)
            End If

            Dim strSearch As String = ""
            If Request.QueryString("mode") <> Nothing Then
            End If

            If Request.QueryString("target") = "U" Then
                TargetUpper = True
            Else
                TargetUpper = False
            End If
            ' The OEM drop-down starts hidden on every load and is shown only in the first-load
            ' block, and only when the Projects class has the CN_OEM_NAME attribute.
            ddlType.Visible = False
            lblType.Visible = False
            Me.lblPageSubject.Text = MyPMSModule.SmartProjectGetTranslatedMessage(objNLS, "PAGEPROJECTSEARCH.PAGESUBJECT", "Project Search")
            Me.lblPageNav.Text = "Smart Project>" & MyPMSModule.SmartProjectGetTranslatedMessage(objNLS, "PAGEPROJECTSEARCH.PAGESUBJECT", "Project Search")

            Me.lblProjectNo.Text = MyPMSModule.SmartProjectGetTranslatedMessage(objNLS, "PAGEPROJECTSEARCH.LBLPROJECTNO", "Project No") & " :"
            Me.lblProjectName.Text = MyPMSModule.SmartProjectGetTranslatedMessage(objNLS, "PAGEPROJECTSEARCH.LBLPROJECTNAME", "Project Name") & " :"
            Me.lblSearch.Text = MyPMSModule.SmartProjectGetTranslatedMessage(objNLS, "PAGEPROJECTSEARCH.LBLSEARCH", "Project Search") & " :"
            ' With target U, the result caption uses a different message resource and key than the
            ' normal search result caption, and it gets no trailing colon.
            If Request.QueryString("target") = "U" Then
                Me.lblSearchResult.Text = SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERPORTALTOP.PAGESUBJECT", "User Project")
            Else
                Me.lblSearchResult.Text = MyPMSModule.SmartProjectGetTranslatedMessage(objNLS, "PAGEPROJECTSEARCH.LBLSEARCHRESULT", "Project Search Result") & " :"
            End If

            Me.lblType.Text = MyPMSModule.SmartProjectGetTranslatedMessage(objNLS, "PAGEPROJECTBASICINFO.LBLOEM", "OEM") & " :"
            Me.lblStatus.Text = MyPMSModule.SmartProjectGetTranslatedMessage(objNLS, "PAGEPROJECTBASICINFO.LBLSTATUS", "Project Status") & " :"
            FinishedOrNot.Text = MyPMSModule.SmartProjectGetTranslatedMessage(objNLS, "PAGEPROJECTBASICINFO.LBLSTATE", "Progress State")

            SmSession = SmarTeam.Std.Foundation.SessionUtility.SmSession
            Dim sqlQuery As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
            Dim strSQL As String = ""
            Dim ImeiIndex1 As Integer, ImeiIndex2 As Integer
            Dim cntLst As ISmLookUpObjects

            ' List items are added only on the first load, so a postback does not add them a
            ' second time; on postbacks the controls keep their items and the user's selection.
            If Not IsPostBack Then
                ' Each item shows its translated text; its value, which Find compares, is
                ' "All", "In Progress" or "Finished".
                Me.Finish.Items.Add(New ListItem(MyPMSModule.SmartProjectGetTranslatedMessage(objNLS, "PAGEPROJECTBASICINFO.LBLALL", "All"), "All"))
                Me.Finish.Items.Add(New ListItem(MyPMSModule.SmartProjectGetTranslatedMessage(objNLS, "PAGEPROJECTBASICINFO.LBLINPROGRESS", "In Progress"), "In Progress"))
                Me.Finish.Items.Add(New ListItem(MyPMSModule.SmartProjectGetTranslatedMessage(objNLS, "PAGEPROJECTBASICINFO.LBLFINISHED", "Finished"), "Finished"))

                Dim SmClass As ISmClass
                ' The class is looked up here by the literal name "Projects", while Find resolves
                ' the project class through GetRealName with "PRJ_CLASS".
                SmClass = SmSession.MetaInfo.SmClassByName("Projects")
                'Get type
                If SmClass.AttributeExists("CN_OEM_NAME") Then
                    ddlType.Visible = True
                    lblType.Visible = True

                    ' Reads every OEM description. Each one becomes both the text and the value of
                    ' an item, because Find compares SelectedValue with OEM_NAME.DESCRIPTION.
                    strSQL = "SELECT p.DESCRIPTION FROM TN_OEM_NAME p"
                    sqlQuery.SelectStatement = strSQL
                    sqlQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
                    sqlQuery.Run()

                    ' "All" comes first so it is the default selection, and Find adds no OEM join
                    ' or filter for it.
                    ddlType.Items.Add(New ListItem(MyPMSModule.SmartProjectGetTranslatedMessage(objNLS, "PAGEPROJECTBASICINFO.LBLALL", "All"), "All"))
                    For ImeiIndex1 = 0 To sqlQuery.QueryResult.RecordCount - 1
                        Me.ddlType.Items.Add(New ListItem(CStr(sqlQuery.QueryResult.Value("DESCRIPTION", ImeiIndex1))))
                    Next
                End If
                'Getstatus
                If SmClass.AttributeExists("CN_STATUS") Then
                    ' Gets the lookup list of the class that CN_STATUS refers to; its entries fill
                    ' the status drop-down by name.
                    cntLst = SmSession.ObjectStore.GetLookUpList(SmClass.Attributes("CN_STATUS").ReferencedClassId)

                    If SmClass.AttributeExists("CN_STATUS") Then
                        If Not (cntLst Is Nothing) Then
                            ' The leading empty item stands for no status filter. Find adds a
                            ' status condition only when the selected text resolves to an item in
                            ' the same lookup list.
                            Me.ddlStatus.Items.Add("")
                            For ImeiIndex2 = 0 To cntLst.Count - 1
                                Me.ddlStatus.Items.Add(cntLst(ImeiIndex2).Name)
                            Next
                        End If
                    End If
                Else
                    ' Without a CN_STATUS attribute, the status controls are hidden and Find skips
                    ' the status filter as well.
                    Me.ddlStatus.Visible = False
                    Me.lblStatus.Visible = False
                End If
            End If
            ' Mode U registers an fnOnload startup script and runs the search at once. Any other
            ' non-empty mode registers CheckWindow and waits for the Find button. Without a mode,
            ' neither script is registered.
            If Request.QueryString("mode") <> Nothing Then
                If Request.QueryString("mode") = "U" Then
                    Page.ClientScript.RegisterStartupScript(Me.GetType, "SmScript", "<script language='javascript'>window.onload = fnOnload</script>")
                    Find()
                Else
                    Page.ClientScript.RegisterStartupScript(Me.GetType, "SmScript", "<script language='javascript'>window.onload = CheckWindow</script>")
                End If
            End If
        Catch ex As Exception
            SmShowAlert(Me.Page, ex, False)
        End Try
    End Sub

    Private Sub btnFind_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnFind.Click
        If flag = 1 Then
            Exit Sub
        End If
        Find()
    End Sub

    ''' <summary>
    ''' Builds the whole SQL text in strSQL, runs it, and renders the result. The table lists one
    ''' row for each project–schedule pair that passes every filter.
    ''' </summary>
    Sub Find()
        Dim sqlQuerySearchProject As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
        Dim strSQL As String = ""
        Dim AryDivision As ISmLookUpObjects
        Dim Index As Integer
        Dim ModeFlag As String = ""
        Dim UsrClass As Short = SmSession.MetaInfo.SmClassByName("Users").ClassId
        Dim user_id As Integer
        ' An uid query value selects whose projects mode U lists; without it, the current user's
        ' id is used. CInt throws when uid is not numeric.
        If Request.QueryString("uid") = "" Then
            user_id = SmSession.UserMetaInfo.UserId
        Else
            user_id = CInt(Request.QueryString("uid"))
        End If
        If Request.QueryString("mode") <> Nothing Then
            ModeFlag = CStr(Request.QueryString("mode"))
        End If
        ' Table and column names are not fixed here. GetRealName maps each logical key, such as
        ' PRJ_CLASS or PMS_PRJ_REL, to the configured class, and its TableName goes into the SQL.
        Dim ProjectClass As ISmClass = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PRJ_CLASS"))
        Dim Projecttable As Object = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PRJ_CLASS")).TableName
        Dim SchedTable As Object = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PRJ_LEAF_CLASS")).TableName
        Dim PMSLink As Object = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PMS_CLASS")).TableName
        Dim PrjPMSLink As Object = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PMS_PRJ_REL")).TableName
        Dim UsrPrjLink As Object = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "USR_PRJ_REL")).TableName


        Dim LookupStatus As ISmLookUpObjects
        Dim ddlICCID As ISmLookUpObject
        Dim Division As Integer = 0
        ' LookupStatus is assigned only under this condition, and the status filter further down
        ' reads it only under the same condition.
        If ProjectClass.AttributeExists("CN_STATUS") Then
            LookupStatus = SmSession.ObjectStore.GetLookUpList(ProjectClass.Attributes("CN_STATUS").ReferencedClassId)
        End If
        ' Finds the division id of the current user. The user's USER_DIVISION value is looked up
        ' in the Schedule class's division lookup list; when nothing matches, Division stays 0 and
        ' no division filter is added.
        If Not PMSModule.GetRealName(SmSession, "DivisionName") Is Nothing Then
            AryDivision = SmSession.ObjectStore.GetLookUpList(SmSession.MetaInfo.SmClassByName("Schedule").Attributes.ItemByName(PMSModule.GetRealName(SmSession, "DivisionName")).ReferencedClassId)
            If Not AryDivision Is Nothing Then
                ddlICCID = AryDivision.ItemByUniqueName(SmSession.UserMetaInfo.User.Value("USER_DIVISION"))
                If ddlICCID Is Nothing Then
                    Division = 0
                Else
                    Division = ddlICCID.Id
                End If
            End If
        End If
        ' Schedule columns are aliased SOBJECT_ID and SCLASS_ID so that they do not clash with the
        ' project's OBJECT_ID and CLASS_ID; both pairs are needed for the two profile links.
        strSQL = "SELECT p.OBJECT_ID, p.CLASS_ID, B.OBJECT_ID AS SOBJECT_ID, B.CLASS_ID AS SCLASS_ID, "

        If ProjectClass.AttributeExists("CN_OEM_NAME") Then
            strSQL = strSQL & "p.CN_OEM_NAME,"
        End If
        strSQL = strSQL & " p." & PMSModule.GetRealName(SmSession, "PRJ_NAME") & ",B.CN_PLAN_END, B.CN_RESULT_END ," & "B." & PMSModule.GetRealName(SmSession, "PMS_NAME") & ", B.CN_PROGRESS, B.CN_WBS_CODE"
        ' Comma joins: p is the project table, a is the project–schedule link table and B is the
        ' schedule table. The WHERE clause below supplies the join conditions.
        strSQL += " FROM " & Projecttable & " p," & PrjPMSLink & " a, " & PMSLink & " B"
        If Division > 0 Then
            strSQL += ", TN_SCHEDULE S "
        End If
        ' The OEM table is joined only when a specific OEM is chosen; with "All" it is not needed.
        If ProjectClass.AttributeExists("CN_OEM_NAME") AndAlso ddlType.SelectedValue <> "All" Then
            strSQL += " , TN_OEM_NAME OEM_NAME"
        End If
        If ModeFlag = "U" Then
            strSQL += ", " & UsrPrjLink & " PMUser "
        End If

        ' A link may store the project on either side, so both directions are matched: project as
        ' object 2 and schedule as object 1, or the reverse.
        strSQL += " WHERE  ((a.object_id2 = p.OBJECT_ID and a.class_id1 = B.CLASS_ID and a.object_id1 = B.OBJECT_ID)"
        strSQL += " or (a.object_id1 = p.OBJECT_ID and a.class_id2 = B.CLASS_ID and a.object_id2 = b.object_id))"

        ' An empty box or a single "*" means no filter. Otherwise the value is matched anywhere in
        ' the code with LIKE '%...%', with single quotes doubled: O'Neil becomes LIKE '%O''Neil%'.
        ' The text box briefly holds the quoted value and then gets back the text the user typed.
        If (txtProjectNo.Value <> "") And (txtProjectNo.Value <> "*") Then
            Dim myStoreNewValue As String = ""
            Dim myStoreOldValue As String
            myStoreNewValue = Me.txtProjectNo.Value
            myStoreOldValue = Me.txtProjectNo.Value
            myStoreOldValue = myStoreOldValue.Replace("'", "''")
            txtProjectNo.Value = myStoreOldValue
            strSQL += " AND p." & PMSModule.GetRealName(SmSession, "PRJ_CODE") & " LIKE '%" & txtProjectNo.Value & "%'"
            txtProjectNo.Value = myStoreNewValue
        End If
        If (txtProjectName.Value <> "") And (txtProjectName.Value <> "*") Then
            Dim myStoreNewValue As String = ""
            Dim myStoreOldValue As String
            myStoreNewValue = Me.txtProjectName.Value
            myStoreOldValue = Me.txtProjectName.Value
            myStoreOldValue = myStoreOldValue.Replace("'", "''")
            txtProjectName.Value = myStoreOldValue
            strSQL += " AND p." & PMSModule.GetRealName(SmSession, "PRJ_NAME") & " LIKE '%" & txtProjectName.Value & "%'"
            txtProjectName.Value = myStoreNewValue
        End If
        If ModeFlag = "U" Then
            ' In mode U only projects linked to the uid user (else the current user) are kept. The
            ' user link is also matched in both directions.
            strSQL += " AND ((p.OBJECT_ID = PMUser.OBJECT_ID1 AND PMUser.CLASS_ID1 = p.CLASS_ID AND PMUser.OBJECT_ID2 = " & user_id & ")"
            strSQL += " OR (p.OBJECT_ID = PMUser.OBJECT_ID2 AND PMUser.CLASS_ID2 = p.CLASS_ID AND PMUser.OBJECT_ID1 = " & user_id & "))"
        End If
        If ProjectClass.AttributeExists("CN_OEM_NAME") Then
            If ddlType.SelectedValue <> "All" Then
                ' Keeps projects whose CN_OEM_NAME points at the OEM row whose description equals
                ' the selected item, with quotes doubled.
                strSQL += " AND OEM_NAME.OBJECT_ID=p.CN_OEM_NAME AND OEM_NAME.DESCRIPTION = '" & ddlType.SelectedValue.Replace("'", "''") & "'"
            End If
        End If
        If ProjectClass.AttributeExists("CN_STATUS") Then
            If LookupStatus.ItemByUniqueName(ddlStatus.SelectedValue) IsNot Nothing Then
                ' The status is compared by the id of the matching lookup item, not by its text.
                strSQL += " AND p." & "CN_STATUS = " & LookupStatus.ItemByUniqueName(ddlStatus.SelectedValue).Id
            End If
        End If

        If Division > 0 Then
            ' Keeps schedule items whose division equals the user's division or is negative. For
            ' example, with Division 7, items with division 7 or -1 pass, and items with division
            ' 3 do not.
            strSQL += " and (S." & PMSModule.GetRealName(SmSession, "DivisionName") & " = " & Division.ToString & " OR S." & PMSModule.GetRealName(SmSession, "DivisionName") & " < 0 ) AND S.OBJECT_ID = b.OBJECT_ID"
        End If
        ' Rows are sorted by OEM when that column exists, then by project name, so the rows of one
        ' project stay together.
        strSQL += " ORDER BY "
        If ProjectClass.AttributeExists("CN_OEM_NAME") Then
            strSQL += "P.CN_OEM_NAME,"
        End If

        strSQL += "P." & PMSModule.GetRealName(SmSession, "PRJ_NAME")

        sqlQuerySearchProject.SelectStatement = strSQL
        sqlQuerySearchProject.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
        sqlQuerySearchProject.Run()

        Dim RecCount As Integer = sqlQuerySearchProject.QueryResult.RecordCount
        ' When nothing matches, flag is set, and a script is written straight into the response
        ' that shows the alert and reloads projectstat.aspx. The table below is still built, with
        ' only its header.
        If RecCount = 0 Then
            flag = 1
            Dim msg As String = MyPMSModule.SmartProjectGetTranslatedMessage(PMSModule.MyNlsUtility, "PAGEPROJECTSEARCH.ALERTMSG1.Caption", "No Projects Found To Display")
            Page.Response.Write("<script language='javascript'>alert('" & msg & "'); window.location.replace('projectstat.aspx');</script>")
        End If
        ' The header row gets an OEM column only when the attribute exists, the same condition
        ' that decides whether each data row writes its OEM cell.
        Dim sbResultHTML As New System.Text.StringBuilder(1000)

        sbResultHTML.Append("<Table cellSpacing='0' cellPadding='0' border='1' style='font-size:8pt;font-family:Arial;border-collapse:collapse;border:none;mso-border-alt:solid' width='100%'>")
        sbResultHTML.Append("<tr class='tblList' bgcolor='#D5E0E6' >")

        If ProjectClass.AttributeExists("CN_OEM_NAME") Then
            sbResultHTML.Append("<td width='10%' >OEM</td>")
        End If
        sbResultHTML.Append("<td width='10%' >" & MyPMSModule.SmartProjectGetTranslatedMessage(PMSModule.MyNlsUtility, "PAGEPROJECTSEARCH.LBLTABLEHEAD3", "Project Name") & "</td>")
        sbResultHTML.Append("<td width='10%' >" & MyPMSModule.SmartProjectGetTranslatedMessage(PMSModule.MyNlsUtility, "PAGEPROJECTSCHEDULEINFO.LBLSCHEDULENAME", "Schedule Name") & "</td><td width='60%' nowrap >" & MyPMSModule.SmartProjectGetTranslatedMessage(PMSModule.MyNlsUtility, "PAGEPROJECTSCHEDULEINFO.LBLPROGRESS", "Progress") & "</td><td width='10%' nowrap >%</td>")

        sbResultHTML.Append("</tr>")
        For Index = 0 To RecCount - 1
            ' Rows whose project name contains "TEMPLATE", in any letter case, are never shown.
            If InStr(1, CStr(sqlQuerySearchProject.QueryResult.Value(PMSModule.GetRealName(SmSession, "PRJ_NAME"), Index)), "TEMPLATE", CompareMethod.Text) = 0 Then
                ' Finished filter: "In Progress" keeps rows below 100, "Finished" keeps rows equal
                ' to 100. The values compared are the item values added on first load.
                If Finish.SelectedValue = "All" Or (Finish.SelectedValue = "In Progress" And sqlQuerySearchProject.QueryResult.Value("CN_PROGRESS", Index) < 100) Or (Finish.SelectedValue = "Finished" And sqlQuerySearchProject.QueryResult.Value("CN_PROGRESS", Index) = 100) Then
                    Dim SmObj As ISmObject
                    Dim cn_result_end, cn_plan_end As Double
                    ' Loads the project object for each row; the row is shown only when
                    ' IsLastRevision returns 0 for it.
                    SmObj = CType(SmSession.ObjectStore.RetrieveObject(CShort(sqlQuerySearchProject.QueryResult.Value("CLASS_ID", Index)), CInt(sqlQuerySearchProject.QueryResult.Value("OBJECT_ID", Index))), ISmObject)
                    If PMSModule.IsLastRevision(SmSession, SmObj, "") = 0 Then
                        ' Both end dates are held as Double. They are compared with each other and
                        ' with Today.ToOADate when the progress image is chosen.
                        cn_result_end = sqlQuerySearchProject.QueryResult.ValueAsDate("CN_RESULT_END", Index)
                        cn_plan_end = sqlQuerySearchProject.QueryResult.ValueAsDate("CN_PLAN_END", Index)
                        sbResultHTML.Append("<tr>")
                        If ProjectClass.AttributeExists("CN_OEM_NAME") Then
                            sbResultHTML.Append("<td width='10%' nowrap align='absmiddle' style='BORDER-TOP:medium none;'>")
                            sbResultHTML.Append(Server.HtmlEncode(sqlQuerySearchProject.QueryResult.ValueAsString("CN_OEM_NAME", Index)))
                            sbResultHTML.Append("</td>")
                        End If
                        ' With TargetUpper, the link sets parent.parent.location.href; otherwise
                        ' it is a plain link in the current frame. The coid value is
                        ' "classId,objectId".
                        If TargetUpper Then
                            sbResultHTML.Append("<td width='10%' nowrap align='absmiddle' style='BORDER-TOP:medium none;'><A href=javascript:parent.parent.location.href='/WebEditor/PMS/ProjectProfile.aspx?coid=" & sqlQuerySearchProject.QueryResult.ValueAsString("CLASS_ID", Index) & "," & sqlQuerySearchProject.QueryResult.ValueAsString("OBJECT_ID", Index) & "'>" & Server.HtmlEncode(sqlQuerySearchProject.QueryResult.ValueAsString(PMSModule.GetRealName(SmSession, "PRJ_NAME"), Index)) & "</A></td>")
                        Else
                            sbResultHTML.Append("<td width='10%' nowrap align='absmiddle' style='BORDER-TOP:medium none;'><A href='/WebEditor/PMS/ProjectProfile.aspx?coid=" & sqlQuerySearchProject.QueryResult.ValueAsString("CLASS_ID", Index) & "," & sqlQuerySearchProject.QueryResult.ValueAsString("OBJECT_ID", Index) & "'>" & Server.HtmlEncode(sqlQuerySearchProject.QueryResult.ValueAsString(PMSModule.GetRealName(SmSession, "PRJ_NAME"), Index)) & "</A></td>")
                        End If
                        sbResultHTML.Append("<td width='10%' nowrap style='BORDER-TOP:medium none;'>")
                        If TargetUpper Then
                            ' The link text is the WBS code, a space, and the schedule name, both
                            ' HTML-encoded; the anchor is closed after this If.
                            sbResultHTML.Append("<IMG height='1' src='./images/spacer_white.gif' width='10' border='0'><A href=javascript:parent.parent.location.href='/WebEditor/PMS/ScheduleProfile.aspx?coid=" & sqlQuerySearchProject.QueryResult.ValueAsString("SCLASS_ID", Index) & "," & sqlQuerySearchProject.QueryResult.ValueAsString("SOBJECT_ID", Index) & "'>" & Server.HtmlEncode(sqlQuerySearchProject.QueryResult.ValueAsString("CN_WBS_CODE", Index)) & " " & Server.HtmlEncode(sqlQuerySearchProject.QueryResult.ValueAsString(PMSModule.GetRealName(SmSession, "PMS_NAME"), Index)))
                        Else
                            sbResultHTML.Append("<IMG height='1' src='./images/spacer_white.gif' width='10' border='0'><A href='/WebEditor/PMS/ScheduleProfile.aspx?coid=" & sqlQuerySearchProject.QueryResult.ValueAsString("SCLASS_ID", Index) & "," & sqlQuerySearchProject.QueryResult.ValueAsString("SOBJECT_ID", Index) & "'>" & Server.HtmlEncode(sqlQuerySearchProject.QueryResult.ValueAsString("CN_WBS_CODE", Index)) & " " & Server.HtmlEncode(sqlQuerySearchProject.QueryResult.ValueAsString(PMSModule.GetRealName(SmSession, "PMS_NAME"), Index)))
                        End If
                        sbResultHTML.Append("</A></td>")

                        sbResultHTML.Append("<td width='60%' nowrap vAlign='center'  style='BORDER-TOP:medium none;'>")
                        sbResultHTML.Append("<IMG height='10' src='./images/")
                        ' At 100 percent, the image is delayed when the result end is after the
                        ' plan end, finishedontime when they are equal, and earlyfinished
                        ' otherwise. Below 100, it is delayed when the result end is before today
                        ' or after the plan end, and inprogress otherwise. For example, progress
                        ' 60 with a result end between today and the plan end gives inprogress.
                        If CDbl(sqlQuerySearchProject.QueryResult.ValueAsString("CN_PROGRESS", Index)) = 100 Then
                            If cn_result_end > cn_plan_end Then
                                sbResultHTML.Append("delayed")
                            ElseIf cn_result_end = cn_plan_end Then
                                sbResultHTML.Append("finishedontime")
                            Else
                                sbResultHTML.Append("earlyfinished")
                            End If
                        Else
                            If cn_result_end < Today.ToOADate Or cn_result_end > cn_plan_end Then
                                sbResultHTML.Append("delayed")
                            Else
                                sbResultHTML.Append("inprogress")
                            End If
                        End If
                        ' The image width is the progress value as a percentage of its cell, so
                        ' progress 45 writes width='45%'.
                        sbResultHTML.Append(".gif' width='" & sqlQuerySearchProject.QueryResult.ValueAsString("CN_PROGRESS", Index) & "%' border='0'>")
                        sbResultHTML.Append("</td>")
                        sbResultHTML.Append("<td width='10%' nowrap align='absmiddle' style='BORDER-TOP:medium none;'>")
                        sbResultHTML.Append(" " & sqlQuerySearchProject.QueryResult.ValueAsString("CN_PROGRESS", Index) & " %")
                        sbResultHTML.Append("</td>")
                        sbResultHTML.Append("</tr>")
                    End If
                End If
            End If
        Next Index

        sbResultHTML.Append("</Table>")
        ' The whole table is written at once into the literal control, and it replaces any earlier
        ' result.
        Me.LiteralResult.Text = sbResultHTML.ToString
        ' Clears the query result once the table has been built, since no later code reads it.
        sqlQuerySearchProject.QueryResult.Clear()
        sqlQuerySearchProject = Nothing

    End Sub
End Class
