Imports System.Web.UI.WebControls
Imports SmarTeam.Std.Interop.SmarTeam

''' <summary>
''' Lets a user confirm a workflow approval by email. On the first request it reads the workflow
''' process for the current event and approves the objects attached to it, then fills in a draft
''' message. The button handler sends that draft and sends the parent frame back to the inbox view.
''' </summary>
Public Class Approve
    Inherits System.Web.UI.Page

    Protected WithEvents btnSend As System.Web.UI.WebControls.ImageButton
    Protected WithEvents btnCancel As System.Web.UI.WebControls.ImageButton
    Protected WithEvents Select1 As System.Web.UI.HtmlControls.HtmlSelect
    ''' <summary>
    ''' TEXTAREA1 holds the message body. Page_Load fills it and ImageButton1_Click sends whatever
    ''' the user left in it.
    ''' </summary>
    Protected WithEvents TEXTAREA1 As System.Web.UI.HtmlControls.HtmlTextArea
    ''' <summary>
    ''' Text2 holds the subject line that Page_Load builds from the schedule name.
    ''' </summary>
    Protected WithEvents Text2 As System.Web.UI.HtmlControls.HtmlInputText
    ''' <summary>
    ''' Text1 holds the recipients as one semicolon-separated string, built from the e-mail
    ''' addresses of the working node's users.
    ''' </summary>
    Protected WithEvents Text1 As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents TEXTAREA2 As System.Web.UI.HtmlControls.HtmlTextArea


    Protected WithEvents hlSend As System.Web.UI.WebControls.HyperLink
    Protected WithEvents ImageButton1 As System.Web.UI.WebControls.ImageButton
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents Label3 As System.Web.UI.WebControls.Label
    Protected WithEvents Label4 As System.Web.UI.WebControls.Label

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' This field is set on every request, before the postback check. That lets ImageButton1_Click
    ''' use it on a postback, when the first-load block does not run.
    ''' </summary>
    Protected SmSession As SmApplic.ISmSession
    Protected MyNlsUtility As SmarTeam.Std.Foundation.NlsUtility
    Private spareValue1 As Integer
    Private spareValue2 As Integer
    Private spareValue3 As Integer

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Labels are translated on every request. The approval and the drafting of the message happen
    ''' only on the first, non-postback request, so typed edits to the posted fields survive the
    ''' send postback.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            MyNlsUtility = New SmarTeam.Std.Foundation.NlsUtility
            SmSession = SmarTeam.Std.Foundation.SessionUtility.SmSession
            ' The server name is used only at the end, to build the link to the process that is
            ' appended to the body.
            Dim ServerName As String = GetRealName(SmSession, "SmarTeamServer")

            SmSession = SmarTeam.Std.Foundation.SessionUtility.SmSession

            ' Each translation call passes a default text, so a missing message key still yields
            ' readable English.
            Label1.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "MAIL.LBLTITLE", "Sending E-Mail")

            Label2.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "MAIL.LBLTITLE", "Sending E-Mail")
            Label3.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "MAIL.LBLSUBJECT", "Subject")
            Label4.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "MAIL.LBLIMPORTANCE", "Importance")


            ' On a postback this block is skipped. The fields keep the values the browser posts
            ' back, including any edits the user made.
            If Not Page.IsPostBack Then
                Dim names As Specialized.NameValueCollection = Request.QueryString
                Dim keys As [String]()

                Dim i, j As Integer
                Dim values As [String]()
                Dim sessionid As String
                keys = names.AllKeys

                ' This scans every query-string value for the key GuiIdForWFEvent. If the key
                ' repeats, the last value wins. If it is absent, sessionid stays Nothing and the
                ' Session lookup below finds nothing, so the form stays empty.
                For i = 0 To keys.GetUpperBound(0)
                    values = names.GetValues(i)
                    For j = 0 To values.GetUpperBound(0)
                        If Server.HtmlEncode(keys(i)) = "GuiIdForWFEvent" Then
                            sessionid = Server.HtmlEncode(values(j))
                        End If
                    Next
                Next
                ' The session entry is used late-bound. It must expose ProcessClassId,
                ' ProcessObjectId and NodeObjectId, which identify the process and node being
                ' handled.
                Dim objSessionVar
                objSessionVar = Session(sessionid)
                If Not objSessionVar Is Nothing Then
                    Dim obj As SmartFlow.SmFlowStore
                    obj = SmSession.Services("SmartFlow.SmFlowStore")
                    Dim fProc As Object
                    fProc = obj.RetrieveFlowProcess(objSessionVar.ProcessClassId, objSessionVar.ProcessObjectId)
                    Dim fNode As SmartFlow.ISmNode = obj.OpenNode(objSessionVar.NodeObjectId)
                    Dim wNode As SmartFlow.ISmNode
                    Dim response As SmartFlow.ISmResponse
                    ' Only the first working node and its first non-reject response are used. The
                    ' Item(0) calls raise an error, shown by the Catch below, when either list is
                    ' empty.
                    wNode = fProc.GetWorkingNodes(0)
                    response = wNode.GetNotRejectResponses().Item(0)
                    Dim nodes As SmartFlow.ISmNodes
                    nodes = wNode.GetOutgoingNodes(response)
                    Dim users As SmartFlow.ISmExecutors
                    users = wNode.Users
                    Dim strusers As SmApplic.ISmObjects
                    strusers = users.GetUsers()
                    Dim strMails As String
                    Dim i2 As Integer
                    ' Each user is cloned and retrieved to load its full data before its e-mail is
                    ' read. For three users with addresses a, b and c, the result is "a;b;c",
                    ' because a separator goes before every entry except the first.
                    For i2 = 0 To strusers.Count - 1
                        Dim muser As SmApplic.ISmObject
                        muser = strusers.Item(i2).Clone
                        muser.Retrieve()
                        If i2 > 0 Then strMails = strMails & ";"
                        strMails = strMails & muser.Data.ValueAsString("USER_EMAIL")
                    Next
                    Text1.Value = strMails

                    Dim query As SmApplic.ISmQueryDefinition
                    query = SmSession.ObjectStore.NewQueryDefinition
                    query = Nothing
                    ' The default behavior is cloned so these settings (ConfirmOperations = 2, no
                    ' scripts) affect only the calls in this method. The clone is passed to
                    ' Setting_WF_LC for each attached object.
                    Dim behavior As SmApplic.ISmBehavior = SmSession.ObjectStore.DefaultBehavior.Clone
                    behavior.ConfirmOperations = 2
                    behavior.InvokeScripts = False

                    TEXTAREA1.Value = SmartProjectGetTranslatedMessage(MyNlsUtility, "WFAPPROK.TEXTAREA1", "Informed these projects' schedule is approved" & vbCrLf & "It's ready to input actual results." & vbCrLf)

                    Dim strclass As String
                    strclass = fProc.SmObject.Value("TDM_NAME")
                    Dim objs As SmApplic.ISmMultiObjects
                    objs = fProc.ObjectsData
                    ' The first object of the first group attached to the process is taken as the
                    ' WBS revision. The project and the subject are derived from it.
                    If Not objs Is Nothing Then
                        Dim objs2 As SmApplic.ISmObjects
                        objs2 = objs.Item(0)
                        If Not objs2 Is Nothing Then
                            Dim obj2 As SmApplic.ISmObject
                            obj2 = objs2.Item(0)
                            If Not obj2 Is Nothing Then

                                Dim req_new_user As SmApplic.ISmObjects
                                req_new_user = SmSession.ObjectStore.NewObjects


                                query = SmSession.ObjectStore.NewQueryDefinition
                                query = Nothing

                                Dim prj_wbs_rev As SmApplic.ISmObject
                                Dim prj_code As SmApplic.ISmObject
                                prj_wbs_rev = SmSession.ObjectStore.RetrieveObject(obj2.ClassId, obj2.ObjectId)
                                ' The project is looked up in the class named by the
                                ' PRJ_LEAF_CLASS setting. The revision's CN_PROJECT_ID serves as
                                ' its object id.
                                prj_code = SmSession.ObjectStore.RetrieveObject(SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PRJ_LEAF_CLASS")).ClassId, prj_wbs_rev.Data.Value("CN_PROJECT_ID"))


                                Dim str_pms_id As String = prj_wbs_rev.Data.ValueAsString(GetRealName(SmSession, "PMS_ID"))
                                ' The schedule name becomes the {0} argument of the subject line
                                ' built below.
                                Dim str_pms_name As String = prj_wbs_rev.Data.ValueAsString(GetRealName(SmSession, "PMS_NAME"))

                                '設定 LC
                                Dim SmSessionUtil As SmUtil.SmSessionUtil = SmSession.Services("SmUtil.SmSessionUtil")
                                ' This record carries CHECKININ_MODE = 1 as a small integer. The
                                ' same instance is reused for every Approve and Setting_WF_LC call
                                ' in the loop.
                                Dim recCheckIn As SmRecList.SmRecord = New SmRecList.SmRecord
                                recCheckIn.AddHeader("CHECKININ_MODE", 2, SmRecList.SmDataTypesEnum.SM_DT_SMALLINT)
                                recCheckIn.ValueAsSmallInt("CHECKININ_MODE") = 1

                                Dim x As Integer
                                ' The loop walks every group and every object in it. An object is
                                ' approved only when its class defines an APPROVE operation that
                                ' the session utility allows on it. Setting_WF_LC runs for each
                                ' position regardless of that outcome.
                                For x = 0 To objs.Count - 1
                                    Dim oneLayerObjs As Object = objs.Item(x)
                                    If Not oneLayerObjs Is Nothing Then
                                        Dim i3 As Integer
                                        For i3 = 0 To oneLayerObjs.count - 1
                                            Dim oneLayerObj As SmApplic.ISmObject = oneLayerObjs.Item(i3)
                                            If Not oneLayerObj Is Nothing Then
                                                Dim wfApproveOperation As SmApplic.ISmOperation = SmSession.MetaInfo.OperationsForClass(oneLayerObj.ClassId).ItemByName("APPROVE")
                                                If SmSessionUtil.OperationAllowedOnObject(oneLayerObj, wfApproveOperation) Then
                                                    SmSessionUtil.Approve(oneLayerObj, recCheckIn)
                                                End If

                                            End If

                                            Setting_WF_LC(SmSession, oneLayerObj, behavior, SmSessionUtil, recCheckIn)

                                        Next

                                    End If


                                Next


                                ' With the default text and a schedule named Alpha, this produces
                                ' "The schedule of Alpha is approved."
                                Dim strSubject As String = String.Format(SmartProjectGetTranslatedMessage(MyNlsUtility, "WFAPPROK.SUBJECT", "The schedule of {0} is approved."), str_pms_name)

                                ' Each detail line is a translated caption, " : " and the field
                                ' value. The project code, name and comment come from the project.
                                ' The revision and duration come from the WBS revision.
                                TEXTAREA1.Value = TEXTAREA1.Value & _
                                vbCrLf & "Project Code : " & prj_code.Data.ValueAsString(GetRealName(SmSession, "PRJ_CODE")) & vbCrLf & _
                                SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERPORTALINFO.LBLTABLEINFOITEM2.Caption", "Project Name") & " : " & prj_code.Data.ValueAsString(GetRealName(SmSession, "PRJ_NAME")) & vbCrLf & _
                                SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLCOMMENTS", "Comments") & " : " & prj_code.Data.ValueAsString("CN_PROJECT_COMNT") & vbCrLf & _
                                SmartProjectGetTranslatedMessage(MyNlsUtility, "WFAPPROK.LBLWBSREVISION", "WBS Revision") & " : " & prj_wbs_rev.Data.ValueAsString("REVISION") & vbCrLf & _
                                SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESCHEDULING.LBLTABLEHEAD3.Caption", "Duration") & " : " & prj_wbs_rev.Data.ValueAsString("CN_TERM") & vbCrLf & vbCrLf
                                ' The link opens the process's profile card. It is built from the
                                ' process class and object ids plus the database replica
                                ' identifier.
                                TEXTAREA1.Value += "http://" & ServerName & "/WebEditor/Views/ProfileCard/ProfileCard.aspx?CID=" & fProc.ClassID & "&OID=" & fProc.ObjectID & "&BoxType=Inbox&MODE=so&NNC=TRUE&view=object" & "&RID=" & SmSession.Database.ReplicaIdentifier

                                Text2.Value = strSubject

                            End If


                        End If
                    End If
                End If
            End If
        Catch se As Exception
            ' If any step fails, the alert is shown and the fields keep whatever had been filled
            ' before the failure.
            SmShowAlert(Me.Page, se)
        End Try
    End Sub

    ''' <summary>
    ''' The mail goes from the current user's stored e-mail to the semicolon list in Text1 as plain
    ''' text. It is sent only when the SMTP setting is non-empty. Otherwise nothing is sent, but the
    ''' redirect below still runs.
    ''' </summary>
    Private Sub ImageButton1_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ImageButton1.Click
        Try
            Dim m As System.Web.Mail.MailMessage
            m = New System.Web.Mail.MailMessage
            m.From = SmSession.UserMetaInfo.User.Data.ValueAsString("USER_EMAIL")
            m.To = Text1.Value
            m.Subject = Text2.Value
            m.BodyFormat = System.Web.Mail.MailFormat.Text
            m.Body = TEXTAREA1.Value
            Dim SMTPServer As String = GetRealName(SmSession, "SMTP")
            If SMTPServer.Length > 0 Then
                ' SmtpServer is a shared setting of the mail class, so it is assigned just before
                ' each send.
                System.Web.Mail.SmtpMail.SmtpServer = SMTPServer
                System.Web.Mail.SmtpMail.Send(m)
            End If
            m = Nothing

            ' The startup script points the parent frame at the inbox view. The page therefore
            ' leaves the form whether or not a mail went out.
            Me.Page.ClientScript.RegisterStartupScript(Me.GetType, "SmScript", "<script language='javascript'>parent.location.href = ""/WebEditor/Views/SmartBox/""; </script>")
        Catch se As Exception
            SmShowAlert(Me.Page, se)
        End Try
    End Sub

    Private Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Unload
    End Sub
End Class
