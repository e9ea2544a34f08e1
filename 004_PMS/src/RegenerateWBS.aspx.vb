' Web page that renumbers the WBS codes below a schedule object so that each child's code becomes
' its parent's code plus a two-digit position. On every request, Page_Load checks the license and
' the user's rights, then loads the object named by the oid and cid query values into
' ScheduleObject. If that object has no children, it alerts and closes the window. Clicking the
' button posts back, so Page_Load runs again and refills ScheduleObject before btnOk_Click calls
' btnYes_Click. That method has the database expand the tree into pms_expand for this user and
' session, renumbers it level by level through RegenerateChildWBS, and finally removes the
' expansion.
Imports SmarTeam.Std.Interop.SmarTeam
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Foundation

Public Class RegenerateWBS
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Set in every Page_Load from the shared session utility. The regeneration methods use it to
    ''' run queries and to tag their pms_expand rows by user id and session name.
    ''' </summary>
    Protected SmSession As SmApplic.ISmSession
    Protected WithEvents btnOk As System.Web.UI.WebControls.ImageButton
    ''' <summary>
    ''' Left as Nothing when any check in Page_Load fails, which makes btnOk_Click do nothing.
    ''' </summary>
    Protected ScheduleObject As SmApplic.ISmObject
    ''' <summary>
    ''' Result code that btnYes_Click compares against after each RegenerateChildWBS call to stop
    ''' early.
    ''' </summary>
    Protected Const ERR_GEN = 1
    Protected WithEvents lblMsg As System.Web.UI.WebControls.Label
    Protected Const ERR_NONE = 0
    Dim MyNlsUtility As NlsUtility

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            MyNlsUtility = New NlsUtility
            lblMsg.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility _
                                , "PAGEREGENERATEWBS.LBLMSG" _
                                , "Regenerate WBS Code?")
            btnOk.Attributes.Add("onclick", "fnRegenerateWBS()")

            Dim SmSql As String = ""
            SmSession = SmarTeam.Std.Foundation.SessionUtility.SmSession

            ' Any result other than the expected success token becomes an exception, with the
            ' returned text appended to the translated message.
            Dim ERR_MSG As String = PMS.LicenseModule.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If ERR_MSG <> "iTiSoK" Then
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility _
                                    , "LBLLICENSE" _
                                    , "It is faild to get license.") & " : " & ERR_MSG)
            End If

            Dim Oid As Long
            Dim ClassId As Integer
            ' A missing or non-numeric oid or cid throws here and ends up in the Catch below.
            Oid = CType(Request.QueryString("oid"), Long)
            ClassId = CInt(Request.QueryString("cid"))
            ScheduleObject = SmSession.ObjectStore.RetrieveObject(ClassId, Oid)

            If ScheduleObject Is Nothing Then
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility _
                                    , "COMMON.MSG1" _
                                    , "Can't retrieve object."))
            End If

            ' Or does not short-circuit, so both checks always run, and failing either one denies
            ' access.
            If Not MyPMSModule.CheckAuthorization(SmSession, ScheduleObject, 2) Or Not MyPMSModule.CheckDevisionAuthorization(SmSession, ScheduleObject) Then
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility _
                                    , "AUTHORIZATION.ALERTMSG" _
                                    , "You don't have permission. Contact system administrator."))
            End If

            Dim simpleQuery As SmApplic.ISmSimpleQuery
            simpleQuery = SmSession.ObjectStore.NewSimpleQuery
            simpleQuery.RunQueryMode = SmApplic.RunQueryModeEnum.SmConnectionAndStruct

            ' Only direct children recorded in pms_tree are counted.
            SmSql = "select son_object_id " &
                    "from pms_tree " &
                    "where par_object_id =" & ScheduleObject.Data.Value("OBJECT_ID")
            simpleQuery.SelectStatement = SmSql
            simpleQuery.Run()

            If simpleQuery.QueryResult.RecordCount < 1 Then
                ' The object's PMS_ID is encoded as a JavaScript string literal before it goes
                ' into the alert. The window then closes and the handler stops.
                Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", "<script language='javascript'>alert('" & _
                        MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility _
                            , "PAGEREGENERATEWBS.ALERTMSG1" _
                            , "There is no child of") & " " & System.Web.HttpUtility.JavaScriptStringEncode(Convert.ToString(ScheduleObject.Data.Value(PMS.PMSModule.GetRealName(SmSession, "PMS_ID")))) & ".');window.close();</script>")
                Exit Sub
            End If

            simpleQuery.QueryResult.Clear()
        Catch ex As Exception
            ' Clearing ScheduleObject is what keeps btnOk_Click from running the regeneration
            ' after a failed load.
            ScheduleObject = Nothing
            SmShowAlert(Page, ex, False)
        End Try

    End Sub

    Private Function btnYes_Click() As Integer
        Dim msg As String = ""
        Dim ret As Integer
        Dim curObj As SmApplic.ISmObject

        curObj = ScheduleObject

        Dim simpleQuery As SmApplic.ISmSimpleQuery
        simpleQuery = SmSession.ObjectStore.NewSimpleQuery
        simpleQuery.RunQueryMode = SmApplic.RunQueryModeEnum.SmConnectionAndStruct

        Dim UpdateObjects As SmApplic.ISmObjects

        ' Builds the get_expand_pms call that fills pms_expand below the object, keyed by user id
        ' and session name. Single quotes in the session name are doubled so it stays a valid SQL
        ' literal.
        If SmSession.Database.DatabaseType = SmApplic.DatabaseTypeEnum.SmDbTypeMSSQLServer Then
            msg = "exec get_expand_pms " & curObj.Data.Value("OBJECT_ID") & ","
            msg = msg & SmSession.UserMetaInfo.UserId & ","
            msg = msg & "'" & Replace(SmSession.SessionName, "'", "''") & "'"
        ElseIf SmSession.Database.DatabaseType = SmApplic.DatabaseTypeEnum.SmDbTypeOracle Then
            msg = "call get_expand_pms (" & curObj.Data.Value("OBJECT_ID") & ","
            msg = msg & SmSession.UserMetaInfo.UserId & ","
            msg = msg & "'" & Replace(SmSession.SessionName, "'", "''") & "')"
        End If

        Try
        Dim ExecRes As DatabaseOperationResultEnum = SmSession.DatabaseConnection.ExecSQL3(msg)
        ' Commits the expansion before its rows are read back by the queries below.
        SmSession.DatabaseConnection.TransactionCommit()

        UpdateObjects = SmSession.ObjectStore.NewObjects()

        ' Renumbers the root's direct children first, so the next level starts from correct codes.
        ret = RegenerateChildWBS(curObj, UpdateObjects)
        If ret = ERR_GEN Then
            simpleQuery = Nothing
            msg = ""
            Exit Function
        End If

        ' Both branches build the same query. Ordering by level means each shallower parent has
        ' its new code written before its own children are renumbered from it. Rows at the highest
        ' ilevel are left out.
        If SmSession.Database.DatabaseType = SmApplic.DatabaseTypeEnum.SmDbTypeMSSQLServer Then
            msg = ""
            msg = "select ilevel lvl, son_class_id, son_object_id, cn_wbs_code"
            msg = msg & " from pms_expand a, tn_pms b"
            msg = msg & " where a.Session_name = '" & Replace(SmSession.SessionName, "'", "''") & "'"
            msg = msg & " and current_id = " & SmSession.UserMetaInfo.UserId
            msg = msg & " and a.son_object_id = b.object_id"
            msg = msg & " and a.ilevel < (select max(ilevel) from pms_expand"
            msg = msg & " where session_name = '" & Replace(SmSession.SessionName, "'", "''") & "'"
            msg = msg & " and current_id = " & SmSession.UserMetaInfo.UserId & " ) "
            msg = msg & " order by lvl, cn_wbs_code"
        ElseIf SmSession.Database.DatabaseType = SmApplic.DatabaseTypeEnum.SmDbTypeOracle Then
            msg = ""
            msg = "select ilevel lvl, son_class_id, son_object_id, cn_wbs_code"
            msg = msg & " from pms_expand a, tn_pms b"
            msg = msg & " where a.Session_name = '" & Replace(SmSession.SessionName, "'", "''") & "'"
            msg = msg & " and current_id = " & SmSession.UserMetaInfo.UserId
            msg = msg & " and a.son_object_id = b.object_id"
            msg = msg & " and a.ilevel < (select max(ilevel) from pms_expand"
            msg = msg & " where session_name = '" & Replace(SmSession.SessionName, "'", "''") & "'"
            msg = msg & " and current_id = " & SmSession.UserMetaInfo.UserId & " ) "
            msg = msg & " order by lvl, cn_wbs_code"
        End If
        simpleQuery.SelectStatement = msg
        simpleQuery.Run()
        If simpleQuery.QueryResult.RecordCount < 1 Then
            simpleQuery.QueryResult.Clear()
            simpleQuery = Nothing
            Exit Function
        End If
        Dim SonObj As ISmObject
        Dim i As Integer
        ' Each row is a node whose children are renumbered against the code it now holds in
        ' tn_pms.
        For i = 0 To simpleQuery.QueryResult.RecordCount - 1
            SonObj = SmSession.ObjectStore.RetrieveObject(simpleQuery.QueryResult.Value("SON_CLASS_ID", i), simpleQuery.QueryResult.Value("SON_OBJECT_ID", i))
            ret = RegenerateChildWBS(SonObj, UpdateObjects)
            If ret = ERR_GEN Then
                simpleQuery.QueryResult.Clear()
                simpleQuery = Nothing
                Exit Function
            End If
        Next
        UpdateObjects.Clear()
        UpdateObjects = Nothing
        simpleQuery.QueryResult.Clear()
        simpleQuery = Nothing
        Finally
            ' Runs even after an Exit Function or an exception, so this session's temporary rows
            ' are removed in every case.
            PMS.PMSModule.Remove_Temp_Record(SmSession)
        End Try
    End Function

    ''' <summary>
    ''' Gives each child of CurObject listed in pms_expand the code formed by its parent's code plus
    ''' a two-digit position. The position is the child's rank when the children are sorted by their
    ''' current codes. Children whose codes already match are left untouched.
    ''' </summary>
    Private Function RegenerateChildWBS(ByVal CurObject As SmApplic.ISmObject, ByVal UpdateObjects As SmApplic.ISmObjects) As Integer
        Dim msg As String = ""
        Dim simpleQuery As SmApplic.ISmSimpleQuery
        simpleQuery = SmSession.ObjectStore.NewSimpleQuery
        simpleQuery.RunQueryMode = SmApplic.RunQueryModeEnum.SmConnectionAndStruct

        Dim SonObject As SmApplic.ISmObject
        Dim updBehavior As SmApplic.ISmBehavior
        ' Works on a clone, so these updates skip authorization, confirmations and scripts without
        ' changing the session's default behavior.
        updBehavior = SmSession.ObjectStore.DefaultBehavior.Clone()
        updBehavior.CheckAuthorization = False
        updBehavior.ConfirmOperations = SmApplic.ConfirmOperationEnum.coConfirmNone
        updBehavior.InvokeScripts = False
        Dim index As String
        msg = ""
        msg = "select c.cn_wbs_code as par_wbs_code, b.cn_wbs_code as son_wbs_code,"
        msg = msg & " b.object_id as son_object_id, b.class_id as son_class_id "
        msg = msg & " from pms_expand a, tn_pms b, tn_pms c"
        msg = msg & " where a.session_name = '" & Replace(SmSession.SessionName, "'", "''") & "'"
        msg = msg & " and current_id = " & SmSession.UserMetaInfo.UserId
        msg = msg & " and a.par_object_id = " & CurObject.ObjectId
        msg = msg & " and a.par_object_id = c.object_id"
        msg = msg & " and a.son_object_id = b.object_id"
        ' Sorting by the current code keeps the children's existing order while renumbering closes
        ' gaps. Example: under "01", children "0105", "0102" and "0109" sort to 0102, 0105, 0109
        ' and become "0101", "0102" and "0103".
        msg = msg & " order by b.cn_wbs_code"
        simpleQuery.SelectStatement = msg
        simpleQuery.Run()

        ' No children means there is nothing to renumber.
        If simpleQuery.QueryResult.RecordCount = 0 Then
            simpleQuery.QueryResult.Clear()
            simpleQuery = Nothing
            msg = ""
            Exit Function
        End If

        Dim i As Integer
        For i = 0 To simpleQuery.QueryResult.RecordCount - 1
            If simpleQuery.QueryResult.Value("SON_WBS_CODE", i) Is Nothing Then
                ' Pads to two digits: i=0 gives "01", i=8 gives "09", i=9 gives "10". From i=99
                ' on, the suffix has three digits.
                If CType(i, Integer) < 9 Then
                    index = "0" & CStr(i + 1)
                Else
                    index = CStr(i + 1)
                End If
                SonObject = SmSession.ObjectStore.RetrieveObject(simpleQuery.QueryResult.Value("SON_CLASS_ID", i), simpleQuery.QueryResult.Value("SON_OBJECT_ID", i))
                SonObject.Data.Value("CN_WBS_CODE") = simpleQuery.QueryResult.Value("PAR_WBS_CODE", i) + index
                SonObject.UpdateEx(updBehavior)
            ElseIf Right(simpleQuery.QueryResult.Value("SON_WBS_CODE", i), 2) = "" Then
                If CType(i, Integer) < 9 Then
                    index = "0" & CStr(i + 1)
                Else
                    index = CStr(i + 1)
                End If
                SonObject = SmSession.ObjectStore.RetrieveObject(simpleQuery.QueryResult.Value("SON_CLASS_ID", i), simpleQuery.QueryResult.Value("SON_OBJECT_ID", i))
                SonObject.Data.Value("CN_WBS_CODE") = simpleQuery.QueryResult.Value("PAR_WBS_CODE", i) + index
                SonObject.UpdateEx(updBehavior)
            ElseIf CType(Right(simpleQuery.QueryResult.Value("SON_WBS_CODE", i), 2), Integer) <> (i + 1) Or _
                    simpleQuery.QueryResult.Value("PAR_WBS_CODE", i) <> Left(simpleQuery.QueryResult.Value("SON_WBS_CODE", i), Len(simpleQuery.QueryResult.Value("PAR_WBS_CODE", i))) Or _
                    Len(simpleQuery.QueryResult.Value("PAR_WBS_CODE", i)) + 2 <> Len(simpleQuery.QueryResult.Value("SON_WBS_CODE", i)) Then

                ' Reached when the code exists but its last two characters differ from the
                ' position, the parent code is not its prefix, or it is not exactly two characters
                ' longer than the parent code. Example: parent "0103" with third child (i=2) coded
                ' "010307" gives 7 ≠ 3, so the child becomes "010303". Because Or evaluates all
                ' three tests, a non-numeric ending makes the conversion throw; that ends the run
                ' through btnOk_Click's Catch after the Finally cleanup.
                If CType(i, Integer) < 9 Then
                    index = "0" & CStr(i + 1)
                Else
                    index = CStr(i + 1)
                End If
                SonObject = SmSession.ObjectStore.RetrieveObject(simpleQuery.QueryResult.Value("SON_CLASS_ID", i), simpleQuery.QueryResult.Value("SON_OBJECT_ID", i))
                ' Concatenates the parent code and the suffix, then writes the result with the
                ' relaxed behavior.
                SonObject.Data.Value("CN_WBS_CODE") = simpleQuery.QueryResult.Value("PAR_WBS_CODE", i) + index
                SonObject.UpdateEx(updBehavior)
            End If
        Next

        simpleQuery.QueryResult.Clear()
        simpleQuery = Nothing
        msg = ""
    End Function

    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnOk.Click
        Try
            ' Nothing here means Page_Load failed on this postback and has already shown an alert.
            If ScheduleObject Is Nothing Then Exit Sub
            btnYes_Click()
            ' Hides the button and progress elements, reports completion and closes the window.
            Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", "<script language='javascript'>getRef('button').style.display='none';getRef('progress').style.display='none';alert('" _
                                                & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility _
                                                    , "PAGEREGENERATEWBS.ALERTMSG2" _
                                                    , "It is completed.") & "');window.close();</script>")
        Catch ex As Exception
            ' Errors from btnYes_Click, such as a failed stored procedure or WBS conversion, are
            ' shown as an alert, and the window stays open.
            SmShowAlert(Page, ex, False)
        End Try
    End Sub

End Class
