' Lists the deliverable documents linked to one task object and lets the user add, remove or
' reweight those links for one deliverable group at a time. Page_Load checks the license and write
' permission, loads the groups from the deliverables XML into LinkClassCollection and the
' dropdown, then calls ShowDocumentsPMS, which queries the link table into dtDocuments and binds
' it to the repeater. On a postback, Page_Load runs before the event handlers, so dtDocuments and
' NumOfDocuments already hold the stored links when btnSave_Click compares them with the ids,
' class ids and weights posted in hidden fields. All page fields are rebuilt on every request.
Option Explicit On 

Imports System
Imports System.Data
Imports System.Web
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports SmarTeam.Std.Interop.SmarTeam
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports System.Xml
Imports Microsoft.VisualBasic

Public Class RetrieveOutputs
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' One entry of the deliverables XML: the document class, the link class joining it to the
    ''' task, and the column names used as document number (ID) and description (Name), which
    ''' ShowDocumentsPMS places directly into its SELECT and uses as result keys.
    ''' </summary>
    Public Class SelectedDeliverable
        Public ClassName As String
        Public LinkClassName As String
        Public LinkProjectClassName As String
        Public TreeClassName As String
        Public ID As String
        Public Name As String
    End Class

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents lblPageSubject As System.Web.UI.WebControls.Label
    Protected WithEvents lblPageNav As System.Web.UI.WebControls.Label
    Protected WithEvents btnSave As System.Web.UI.WebControls.ImageButton
    Protected WithEvents hidUserId As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidProjectObjectId As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lblTask As System.Web.UI.WebControls.Label
    Protected WithEvents lblLeftPanelTitle As System.Web.UI.WebControls.Label
    Protected WithEvents lblRightPanelTitle As System.Web.UI.WebControls.Label

    Protected WithEvents hidObjectId As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidTaskClassId As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents rptOutputs As System.Web.UI.WebControls.Repeater
    Protected WithEvents DocDelList As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents DocCurList As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents WeightList As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidFolderClassId As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidObjectIds As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidClassIds As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidWeights As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidDelivarableClassName As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidDelivarableLinkClassName As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidDelivarableID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidDelivarableName As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents cboDeliverableGroup As System.Web.UI.WebControls.DropDownList

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    Private MyNlsUtility As SmarTeam.Std.Foundation.NlsUtility

    ''' <summary>
    ''' Group currently shown: the first XML entry on first load, otherwise the entry whose key
    ''' matches the dropdown text.
    ''' </summary>
    Protected Selected As SelectedDeliverable

    ''' <summary>
    ''' Keyed by targetClassName; Collection.Add throws on a duplicate key, so two XML entries with
    ''' the same target class make Page_Load fail into the alert.
    ''' </summary>
    Dim LinkClassCollection As Collection

    Protected SmSession As SmApplic.SmSession
    ''' <summary>
    ''' Snapshot of the stored links for the selected group; btnSave_Click diffs the posted lists
    ''' against it, so it must be filled during the same request before the click handler runs.
    ''' </summary>
    Protected dtDocuments As DataTable
    Protected TaskObjectId As Long
    Protected TaskClassId As Integer
    Dim TaskObject As SmApplic.ISmObject
    ''' <summary>
    ''' Row count of the last ShowDocumentsPMS query and the loop bound for every pass over
    ''' dtDocuments.
    ''' </summary>
    Dim NumOfDocuments As Integer

    ''' <summary>
    ''' Translated weight-sum and duplicate warnings, protected so the .aspx markup can read them.
    ''' </summary>
    Protected sAlertMsg4 As String
    Protected sAlertMsg5 As String
    Protected sAlertMsg6 As String

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' No-cache headers make each opening of the page show the current links rather than a
        ' cached list.
        Response.AddHeader("Cache-Control", "no-cache")
        Response.AddHeader("Expires", "-1")
        Response.AddHeader("Pragma", "no-cache")

        Try
            Selected = New RetrieveOutputs.SelectedDeliverable
            Me.SmSession = SmarTeam.Std.Foundation.SessionUtility.SmSession()
            MyNlsUtility = New SmarTeam.Std.Foundation.NlsUtility()

            ' Optional label placed in front of the breadcrumb; it is HTML-encoded before use.
            Dim NameNumber As String = Request.QueryString("nb")
            Dim RetCode As String = LicenseModule.IsItOK(SmarTeam.Std.Foundation.SessionUtility.SmSession, SmarTeam.Std.Foundation.SessionUtility.SmSession.UserMetaInfo.UserLogin)

            ' Any return other than this exact code aborts the page, with the returned code
            ' appended to the message.
            If RetCode <> "iTiSoK" Then
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLLICENSE", "It is faild to get license.") & " : " & RetCode)
            End If

            Me.lblPageSubject.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGERETRIEVEOUTPUTS.PAGESUBJECT", "Deliverables")
            Me.lblPageNav.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGERETRIEVEOUTPUTS.PAGESUBJECT", "Deliverables")
            If NameNumber <> "" Then
                Me.lblPageNav.Text = HttpUtility.HtmlEncode(NameNumber) & ">" & Me.lblPageNav.Text
            End If

            ' CLng and CInt throw on a missing or non-numeric oid or cid, which lands in the catch
            ' and leaves the repeater unbound.
            Me.TaskObjectId = CLng(Request.QueryString("oid"))

            Me.TaskClassId = CInt(Request.QueryString("cid"))

            Me.TaskObject = Me.SmSession.ObjectStore.RetrieveObject(TaskClassId, TaskObjectId)

            ' Write permission is required because saving links and unlinks documents on this
            ' task.
            If MyPMSModule.CheckAuthorization(SmSession, TaskObject, SmApplic.SmAuthorizationValue.smAuthorizationWrite) = False Then
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))
            End If

            sAlertMsg4 = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGERETRIEVEOUTPUTS.ALERTMSG4", "Sum of weight is over 100%. Check input value.")
            sAlertMsg5 = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGERETRIEVEOUTPUTS.ALERTMSG5", "Sum of weight is less than 100%. Check input value.")
            sAlertMsg6 = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESETPRECEDENCE.ALERTMSG3", "Aleady included.")

            ' Startup script sets the five table header captions on the client; only lblTblHead1
            ' is tested, so the other four are expected to exist alongside it.
            Dim strSB As New StringBuilder
            strSB = strSB.Append("<script language='javascript'>")
            strSB = strSB.Append(Chr(13))
            strSB = strSB.Append("if (getRef('lblTblHead1')) {")
            strSB = strSB.Append(Chr(13))
            strSB = strSB.Append("getRef('lblTblHead1').innerText='" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGERETRIEVEOUTPUTS.LBLTABLEHEAD1", "Doc No.") & "';")
            strSB = strSB.Append(Chr(13))
            strSB = strSB.Append("getRef('lblTblHead2').innerText='" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGERETRIEVEOUTPUTS.LBLTABLEHEAD2", "Weight") & "';")
            strSB = strSB.Append(Chr(13))
            strSB = strSB.Append("getRef('lblTblHead3').innerText='" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGERETRIEVEOUTPUTS.LBLTABLEHEAD3", "Revision") & "';")
            strSB = strSB.Append(Chr(13))
            strSB = strSB.Append("getRef('lblTblHead4').innerText='" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGERETRIEVEOUTPUTS.LBLTABLEHEAD4", "State") & "';")
            strSB = strSB.Append(Chr(13))
            strSB = strSB.Append("getRef('lblTblHead5').innerText='" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGERETRIEVEOUTPUTS.LBLTABLEHEAD5", "Description") & "';")
            strSB = strSB.Append("}")
            strSB = strSB.Append(Chr(13))
            strSB = strSB.Append("</script>")
            Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", strSB.ToString)

            ' The click posts back only if the client function fnSave returns a true value;
            ' returning false cancels the postback.
            btnSave.Attributes.Add("onclick", "return fnSave()")

            lblTask.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGERETRIEVEOUTPUTS.LBLNAME", "Task :") & " " & TaskObject.Data.ValueAsString(PMSModule.GetRealName(Me.SmSession, "PMS_NAME"))
            ' Document folder class id is sent to the client through a hidden field.
            hidFolderClassId.Value = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(Me.SmSession, "DOC_FOLDER_CLASS")).ClassId

            '------------------------------
            ' Call Getxml and display the DropDownlist of Linked Class generated by getxml
            '------------------------------
            Dim xmlDocument As System.Xml.XmlElement
            ' Each child node must contain all six elements read below; a missing one makes Item
            ' return Nothing and InnerText throw.
            xmlDocument = PMSModule.GetRealXML(Me.SmSession, "deliverables")

            ' Rebuilt on every request, postbacks included, because plain page fields do not
            ' survive between requests.
            LinkClassCollection = New Collection
            Dim i As Integer
            Dim LinkClassItem As RetrieveOutputs.SelectedDeliverable
            For i = 0 To xmlDocument.ChildNodes.Count - 1
                LinkClassItem = New RetrieveOutputs.SelectedDeliverable
                LinkClassItem.ClassName = xmlDocument.ChildNodes(i).Item("targetClassName").InnerText
                LinkClassItem.LinkClassName = xmlDocument.ChildNodes(i).Item("linkClassName").InnerText
                LinkClassItem.LinkProjectClassName = xmlDocument.ChildNodes(i).Item("linkProjectClassName").InnerText
                LinkClassItem.TreeClassName = xmlDocument.ChildNodes(i).Item("TreeClassName").InnerText
                LinkClassItem.ID = xmlDocument.ChildNodes(i).Item("ID").InnerText
                LinkClassItem.Name = xmlDocument.ChildNodes(i).Item("Name").InnerText

                LinkClassCollection.Add(LinkClassItem, xmlDocument.ChildNodes(i).Item("targetClassName").InnerText)


                ' The dropdown is filled only on first load; on postback its items are restored
                ' with the page state, so adding them again would duplicate them.
                If Not IsPostBack Then

                    cboDeliverableGroup.Items.Add(xmlDocument.ChildNodes(i).Item("targetClassName").InnerText)

                    ' The first entry becomes the default, matching the dropdown's first item,
                    ' which is selected by default.
                    If i = 0 Then
                        Selected.ClassName = xmlDocument.ChildNodes(i).Item("targetClassName").InnerText
                        Selected.LinkClassName = xmlDocument.ChildNodes(i).Item("linkClassName").InnerText
                        Selected.LinkProjectClassName = xmlDocument.ChildNodes(i).Item("linkProjectClassName").InnerText
                        Selected.TreeClassName = xmlDocument.ChildNodes(i).Item("TreeClassName").InnerText
                        Selected.ID = xmlDocument.ChildNodes(i).Item("ID").InnerText
                        Selected.Name = xmlDocument.ChildNodes(i).Item("Name").InnerText
                    End If
                End If
            Next

            ' Items were added by text only, so SelectedValue equals the text key used in the
            ' collection; this postback bind is what fills dtDocuments before btnSave_Click runs.
            If Not IsPostBack Then
                ShowDocumentsPMS(Selected)
            Else
                ShowDocumentsPMS(LinkClassCollection.Item(cboDeliverableGroup.SelectedValue))
            End If
        Catch ex As Exception
            ' Errors are shown as a client alert and not rethrown, so the rest of the page still
            ' renders.
            MyPMSModule.SmShowAlert(Page, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a query joining the document table d, the State table s and the link table dp, and
    ''' accepts links in either direction. Example: with task oid 500 and cid 20, a link row with
    ''' OBJECT_ID1=500, CLASS_ID1=20 and OBJECT_ID2=77 returns document 77. Rows are copied into
    ''' dtDocuments, bound to the repeater, and the hidden edit lists are cleared.
    ''' </summary>
    Private Sub ShowDocumentsPMS(ByVal Selected As RetrieveOutputs.SelectedDeliverable)
        Dim sSelectStatement As String = "SELECT d.OBJECT_ID, d.CLASS_ID, d." & Selected.ID & ", dp.CN_WEIGHT, d.REVISION, d." & Selected.Name & ", s.TDM_NAME AS STATE"
        Dim recLinkClass As Object = SmSession.MetaInfo.SmClassByName(Selected.LinkClassName).TableName
        Dim recClass As Object = SmSession.MetaInfo.SmClassByName(Selected.ClassName).TableName
        Dim sStateTable As String = SmSession.MetaInfo.SmClassByName("State").TableName

        ' *** Query Object ***
        Dim DocDelivQuery As SmApplic.ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
        ' SQL Server form: the State table is outer-joined so documents without a state still
        ' appear, and the link table is joined through the WHERE clause; the IS NOT NULL test only
        ' opens a WHERE that the shared conditions below extend with AND.
        If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
            sSelectStatement = "SELECT d.OBJECT_ID, d.CLASS_ID, d." & Selected.ID & ", dp.CN_WEIGHT, d.REVISION, d." & Selected.Name & ", s.TDM_NAME AS STATE"
            sSelectStatement += " FROM " & recClass & " d LEFT OUTER JOIN " & sStateTable & " s ON d.STATE = s.OBJECT_ID, "
            sSelectStatement += recLinkClass & " dp"
            sSelectStatement &= " WHERE d.OBJECT_ID IS NOT NULL"
        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then
            sSelectStatement = "SELECT d.OBJECT_ID, d.CLASS_ID, d." & Selected.ID & ", dp.CN_WEIGHT, d.REVISION, d." & Selected.Name & ", s.TDM_NAME AS STATE"
            sSelectStatement += " FROM " & recClass & " d, " & sStateTable & " s, " & recLinkClass & " dp"
            sSelectStatement &= " WHERE d.STATE = s.OBJECT_ID(+)"
        End If
        ' Either end of the link may be the task, so both column orders are matched, each also
        ' checking the task's class id.
        sSelectStatement &= " AND ((d.OBJECT_ID = dp.OBJECT_ID1 AND dp.OBJECT_ID2 = " & TaskObjectId & " AND dp.CLASS_ID2 = " & TaskClassId & ")"
        sSelectStatement &= " OR (d.OBJECT_ID = dp.OBJECT_ID2 AND dp.OBJECT_ID1 = " & TaskObjectId & " AND dp.CLASS_ID1 = " & TaskClassId & "))"
        DocDelivQuery.SelectStatement = sSelectStatement
        DocDelivQuery.RunQueryMode = SmApplic.RunQueryModeEnum.SmConnectionAndStruct
        DocDelivQuery.Run()

        ' RecordCount drives the copy loop and is kept for btnSave_Click.
        NumOfDocuments = DocDelivQuery.QueryResult.RecordCount

        '------------------------------------------------------------
        'create table, assign column, and assign rows to datatable 
        'for use in repeater control
        '------------------------------------------------------------
        dtDocuments = New DataTable("tblDocuments")
        ' No is a 1-based display number; ObjectId and ClassId are integers for matching, while
        ' Weight is kept as text, so the save compares it as a string with the posted weight.
        dtDocuments.Columns.Add("No", GetType(Int32))
        dtDocuments.Columns.Add("ObjectId", GetType(Int32))
        dtDocuments.Columns.Add("ClassId", GetType(Int32))
        dtDocuments.Columns.Add("DocNo", GetType(String))
        dtDocuments.Columns.Add("Weight", GetType(String))
        dtDocuments.Columns.Add("Revision", GetType(String))
        dtDocuments.Columns.Add("State", GetType(String))
        dtDocuments.Columns.Add("Description", GetType(String))
        dtDocuments.Columns.Add("Icon", GetType(String))

        Dim dr As DataRow

        If NumOfDocuments > 0 Then

            For k As Integer = 0 To NumOfDocuments - 1

                dr = dtDocuments.NewRow()
                dr("No") = k + 1
                dr("ObjectId") = DocDelivQuery.QueryResult.ValueAsInteger("OBJECT_ID", k)
                dr("ClassId") = DocDelivQuery.QueryResult.ValueAsInteger("CLASS_ID", k)
                dr("DocNo") = DocDelivQuery.QueryResult.ValueAsString(Selected.ID, k)
                dr("Weight") = DocDelivQuery.QueryResult.ValueAsString("CN_WEIGHT", k)
                dr("Revision") = DocDelivQuery.QueryResult.ValueAsString("REVISION", k)
                dr("State") = DocDelivQuery.QueryResult.ValueAsString("STATE", k)
                dr("Description") = DocDelivQuery.QueryResult.ValueAsString(Selected.Name, k)
                ' Every row gets the same fixed icon.
                dr("Icon") = "images/treeimages/ctxmsc_cls.gif"

                dtDocuments.Rows.Add(dr)

            Next

        End If

        '----------------------------------------------
        'assign the beindind control
        '----------------------------------------------

        rptOutputs.DataSource = dtDocuments
        rptOutputs.DataBind()

        '----------------------------------------------
        'create hidden field for saving updatable data
        '----------------------------------------------
        Me.DocCurList.Value = ""
        Me.DocDelList.Value = ""

    End Sub

    ''' <summary>
    ''' Reads hidObjectIds, hidClassIds and hidWeights as parallel comma lists, where position i in
    ''' each describes the same document. Posted documents not in dtDocuments are linked and given
    ''' their weight, linked ones whose weight text differs are reweighted, and rows in dtDocuments
    ''' that were not posted are unlinked. A summary alert is then shown, the list rebound, and the
    ''' window closed.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnSave.Click


        Dim AllDeliverableObjectIds() As String
        Dim AllClassIds() As String
        Dim AllWeights() As String
        Dim sSQL As String = ""
        Dim Value As Integer
        Dim i, j As Integer
        Dim iAllCount As Integer = 0
        Dim iCount1 As Integer = 0
        Dim iCount As Integer = 0
        Dim iCount2 As Integer = 0

        Try
            Dim smBehavior As SmApplic.ISmBehavior

            ' A clone is changed so the session's default behavior is untouched; confirmations are
            ' answered yes and authorization and scripts are skipped for the link and unlink calls
            ' below.
            smBehavior = SmSession.ObjectStore.DefaultBehavior.Clone
            smBehavior.ConfirmOperations = SmApplic.ConfirmOperationEnum.SmConfirmOperationYesToAll
            smBehavior.CheckAuthorization = False
            smBehavior.InvokeScripts = False

            ' Get Ids for Selected Documents (checkbox checked)
            If Request.Form("hidObjectIds").Trim = "" Then
                Value = 0
            Else
                AllDeliverableObjectIds = Request.Form("hidObjectIds").Trim.Split(",")
                Value = AllDeliverableObjectIds.Length
            End If

            ' Split runs even when the lists are empty; an empty string yields one empty element,
            ' which is read only when Value is above zero.
            AllClassIds = Request.Form("hidClassIds").Trim.Split(",")
            AllWeights = Request.Form("hidWeights").Trim.Split(",")

            iAllCount = 0

            ' Uses SelectedItem.Text where Page_Load used SelectedValue; both give the same key
            ' because items were added by text.
            Selected = LinkClassCollection.Item(cboDeliverableGroup.SelectedItem.Text)
            Dim RecLinkClass As Object
            RecLinkClass = SmSession.MetaInfo.SmClassByName(Selected.LinkClassName).TableName
            Dim pDelivClass As Object
            ' Link class id filters the link table rows by CLASS_ID and is the relation passed to
            ' UnlinkRelationEx.
            pDelivClass = SmSession.MetaInfo.SmClassByName(Selected.LinkClassName).ClassId

            Dim AddDocDelivQuery As SmApplic.ISmSimpleQuery
            AddDocDelivQuery = SmSession.ObjectStore.NewSimpleQuery
            AddDocDelivQuery.RunQueryMode = SmApplic.RunQueryModeEnum.SmConnectionAndStruct

            ' ADD CONNECTIONS
            If Value > 0 Then
                For i = 0 To Value - 1
                    Dim objectId As Integer = CInt(AllDeliverableObjectIds(i))
                    Dim classId As Short = AllClassIds(i)
                    Dim weight As Short
                    ' 1 means a new link, 0 an existing link with the same weight text, 2 an
                    ' existing link whose weight text differs. Example: stored "30" and posted
                    ' "030" gives 2, but the numeric check further on finds 30 equals 30 and
                    ' writes nothing.
                    Dim DocAddStateFlag As Integer = 1
                    If NumOfDocuments > 0 Then
                        For j = 0 To NumOfDocuments - 1
                            If dtDocuments.Rows(j).Item("ObjectId") = objectId And dtDocuments.Rows(j).Item("ClassId") = classId Then
                                DocAddStateFlag = 0
                                If dtDocuments.Rows(j).Item("Weight") <> AllWeights(i) Then
                                    DocAddStateFlag = 2
                                End If
                                Exit For
                            End If
                        Next
                    End If

                    ' A non-numeric weight, such as a blank field, is stored as -32767; a numeric
                    ' value outside the Short range makes CShort throw, ending the save in the
                    ' catch with earlier documents already committed.
                    If IsNumeric(AllWeights(i)) Then
                        weight = CShort(AllWeights(i))
                    Else
                        weight = -32767
                    End If

                    If DocAddStateFlag = 1 Then ' Add connection with Association INCLUDE/PMS DELIVERING
                        Dim Deliverable As SmApplic.ISmObject
                        Deliverable = SmSession.ObjectStore.RetrieveObject(classId, objectId)
                        ' The link call carries no weight, so the UPDATE that follows writes
                        ' CN_WEIGHT onto the new link row, matched in either direction as in
                        ' ShowDocumentsPMS.
                        TaskObject.LinkOneLevelEx(0, Deliverable, Nothing, smBehavior)
                        iAllCount = iAllCount + 1

                        iCount1 = iCount1 + 1
                        sSQL = "UPDATE " & RecLinkClass & " SET CN_WEIGHT = " & weight
                        sSQL += " WHERE CLASS_ID = " & pDelivClass
                        sSQL += " AND ((OBJECT_ID1 = " & objectId & " AND OBJECT_ID2 = " & TaskObjectId & " AND CLASS_ID2 = " & TaskClassId & ")"
                        sSQL += " OR (OBJECT_ID2 = " & objectId & " AND OBJECT_ID1 = " & TaskObjectId & " AND CLASS_ID1 = " & TaskClassId & "))"

                        SmSession.DatabaseConnection.ExecSQL3(sSQL)

                        ' Each document is committed on its own, so a failure part way through
                        ' keeps the changes already made.
                        SmSession.DatabaseConnection.TransactionCommit()

                        ' iCount2 counts every weight write, including those for new links, and
                        ' only decides which alert is shown.
                        iCount2 = iCount2 + 1
                    ElseIf DocAddStateFlag = 2 Then ' Update connection weight with Association INCLUDE/PMS DELIVERING
                        ' Re-reads the stored weight and updates only when it differs numerically,
                        ' not just as text.
                        sSQL = "SELECT CN_WEIGHT FROM " & RecLinkClass
                        sSQL += " WHERE CLASS_ID = " & pDelivClass
                        sSQL += " AND ((OBJECT_ID1 = " & objectId & " AND OBJECT_ID2 = " & TaskObjectId & " AND CLASS_ID2 = " & TaskClassId & ")"
                        sSQL += " OR (OBJECT_ID2 = " & objectId & " AND OBJECT_ID1 = " & TaskObjectId & " AND CLASS_ID1 = " & TaskClassId & "))"

                        ' The shared query object is cleared before each reuse so results from the
                        ' previous document do not remain.
                        AddDocDelivQuery.QueryResult.Clear()
                        AddDocDelivQuery.SelectStatement = sSQL
                        AddDocDelivQuery.Run()

                        If AddDocDelivQuery.QueryResult.RecordCount > 0 Then
                            Dim OriginalWeight As Short = AddDocDelivQuery.QueryResult.ValueAsInteger("CN_WEIGHT", 0)
                            If OriginalWeight <> weight Then
                                sSQL = "UPDATE " & RecLinkClass & " SET CN_WEIGHT = " & weight
                                sSQL += " WHERE CLASS_ID = " & pDelivClass
                                sSQL += " AND ((OBJECT_ID1 = " & objectId & " AND OBJECT_ID2 = " & TaskObjectId & " AND CLASS_ID2 = " & TaskClassId & ")"
                                sSQL += " OR (OBJECT_ID2 = " & objectId & " AND OBJECT_ID1 = " & TaskObjectId & " AND CLASS_ID1 = " & TaskClassId & "))"

                                SmSession.DatabaseConnection.ExecSQL3(sSQL)

                                SmSession.DatabaseConnection.TransactionCommit()

                                iCount2 = iCount2 + 1
                            End If
                        End If
                    End If
                Next
            End If

            ' DELETE CONNECTIONS
            If NumOfDocuments > 0 Then

                ' Each stored row not matched by an (object id, class id) pair in the posted lists
                ' is unlinked.
                For i = 0 To NumOfDocuments - 1
                    Dim ExistFlag As Boolean = False
                    If Value > 0 Then
                        For j = 0 To Value - 1
                            If CLng(AllDeliverableObjectIds(j)) = dtDocuments.Rows(i).Item("ObjectId") And CInt(AllClassIds(j)) = dtDocuments.Rows(i).Item("ClassId") Then
                                ExistFlag = True
                                Exit For
                            End If
                        Next
                    End If

                    If Not ExistFlag Then
                        Dim objectId As Integer = dtDocuments.Rows(i).Item("ObjectId")
                        Dim classId As Short = dtDocuments.Rows(i).Item("ClassId")
                        Dim Deliverable As SmApplic.ISmObject
                        sSQL = "SELECT OBJECT_ID FROM " & RecLinkClass
                        sSQL += " WHERE CLASS_ID = " & pDelivClass
                        sSQL += " AND ((OBJECT_ID1 = " & objectId & " AND OBJECT_ID2 = " & TaskObjectId & " AND CLASS_ID2 = " & TaskClassId & ")"
                        sSQL += " OR (OBJECT_ID2 = " & objectId & " AND OBJECT_ID1 = " & TaskObjectId & " AND CLASS_ID1 = " & TaskClassId & "))"

                        AddDocDelivQuery.QueryResult.Clear()
                        AddDocDelivQuery.SelectStatement = sSQL
                        AddDocDelivQuery.Run()

                        ' Unlinks only if the link row is still present in the link table, so a
                        ' link already removed elsewhere is skipped and not counted.
                        If AddDocDelivQuery.QueryResult.RecordCount > 0 Then
                            Deliverable = SmSession.ObjectStore.RetrieveObject(classId, objectId)
                            TaskObject.UnlinkRelationEx(pDelivClass, Deliverable, smBehavior)
                            iAllCount = iAllCount + 1

                            iCount = iCount + 1
                        End If
                    End If
                Next
            End If

            ' Adds or removals produce a count alert; weight-only changes produce no alert; no
            ' change at all produces the not-changed alert.
            If iAllCount > 0 Then
                Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript1", "<script language='javascript'>alert('" & iCount1 & " " & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGERETRIEVEOUTPUTS.ALERTMSG1", "documents have been added to the task.") & "\n" & iCount & " " & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGERETRIEVEOUTPUTS.ALERTMSG2", "documents have been removed from the task.") & "')</script>")
            ElseIf iCount2 > 0 Then
            Else
                Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript2", "<script language='javascript'>alert('" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGERETRIEVEOUTPUTS.ALERTMSG3", "Not Changed. Save Canceled.") & "')</script>")
            End If

            ' Rebinds with the new links and clears the posted lists so a repeated postback does
            ' not apply them again.
            ShowDocumentsPMS(Selected)

            hidObjectIds.Value = ""
            hidClassIds.Value = ""
            hidWeights.Value = ""

            ' Registered after every save that reaches this point, whichever alert was shown.
            Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript3", "<script language='javascript'>window.close();</script>")

        Catch ex As Exception
            MyPMSModule.SmShowAlert(Page, ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Page_Load has already bound the new selection through SelectedValue, so this binds the same
    ''' group a second time.
    ''' </summary>
    Protected Sub cboDeliverableGroup_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboDeliverableGroup.SelectedIndexChanged
        Selected = LinkClassCollection.Item(cboDeliverableGroup.SelectedItem.Text)
        ShowDocumentsPMS(Selected)
    End Sub
End Class
