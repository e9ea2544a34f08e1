Option Strict Off
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Foundation
Imports System.Text
Imports SmarTeam.Std.Web.Specialized

Public Class WBSOrderChange
    Inherits System.Web.UI.Page

#Region "- Global members -"
    Private SmSession As ISmSession
    Private SmObject As ISmObject

    Private SingleObject As ISmObject
    Private ResultObjects As ISmObjects
    Private AllChildren As ISmObjects

    Private QueryDef As ISmQueryDefinition
    Private Roles As ISmQueryRoles
    Private QueryResultAttributes As ISmQueryResultAttributes
    Private SimpleQuery As ISmSimpleQuery

    Private EntryCount As Integer
    Private i As Integer

    Private MyNlsUtility As NlsUtility
#End Region

    Protected WithEvents btnSave As System.Web.UI.WebControls.ImageButton
    Protected sAlertMsg1 As String
    Protected WithEvents lblPageSubject As System.Web.UI.WebControls.Label
    Protected WithEvents lblPageNav As System.Web.UI.WebControls.Label
    Protected WithEvents rptSchedules As System.Web.UI.WebControls.Repeater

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

#Region "- Page Load -"
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' The three headers stop the browser from caching the page, so reopening it shows the
            ' current child order instead of a stale list.
            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "-1")
            Response.AddHeader("Pragma", "no-cache")

            MyNlsUtility = New NlsUtility
            SmSession = SessionUtility.SmSession

            'License Process.
            Dim sReturn As String
            ' Any return value other than this exact token is treated as a license failure, and
            ' its text is added to the thrown message.
            sReturn = LicenseModule.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If sReturn <> "iTiSoK" Then
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLLICENSE", "It is faild to get license.") & " : " & sReturn)
            End If

            'Get Parameters.
            Dim nCID As Short
            Dim nOID As Integer, sNB As String
            ' With Option Strict Off, the query-string text is converted implicitly to Short and
            ' Integer; non-numeric text throws and ends in the Catch below.
            nCID = Request.QueryString("cid")
            nOID = Request.QueryString("oid")
            sNB = Request.QueryString("nb")
            SmObject = SmSession.ObjectStore.RetrieveObject(nCID, nOID)
            If SmObject Is Nothing Then
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "COMMON.MSG1", "Can't retrieve object."))
            End If

            ' Authorization code 14 is checked against the parent object; btnSave_Click repeats
            ' the same check before writing anything.
            If Not MyPMSModule.CheckAuthorization(SmSession, SmObject, 14) Then
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))
            End If

            'Labels/Buttons.
            Me.lblPageSubject.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWBSORDERCHANGE.PAGESUBJECT", "Change WBS Code")
            ' The navigation label starts as the page subject and gets the caller-supplied
            ' breadcrumb prefixed below.
            Me.lblPageNav.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWBSORDERCHANGE.PAGESUBJECT", "Change WBS Code")
            If sNB <> "" Then
                ' The query-string breadcrumb is HTML-encoded because it goes straight into label
                ' markup.
                Me.lblPageNav.Text = Server.HtmlEncode(sNB) & ">" & Me.lblPageNav.Text
            End If

            ' The script sets the three grid header captions on the client by element id, but only
            ' when lblGridHead1 exists on the page.
            Dim strInit As StringBuilder
            strInit = New StringBuilder
            strInit = strInit.Append("<script language='javascript'>")
            strInit = strInit.Append(ControlChars.Cr)
            strInit = strInit.Append("if (getRef('lblGridHead1')) {")
            strInit = strInit.Append(ControlChars.Cr)
            strInit = strInit.Append("getRef('lblGridHead1').innerText='" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWBSORDERCHANGE.LBLGRIDHEAD1", "New Code") & "';")
            strInit = strInit.Append(ControlChars.Cr)
            strInit = strInit.Append("getRef('lblGridHead2').innerText='" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWBSORDERCHANGE.LBLGRIDHEAD2", "Old Code") & "';")
            strInit = strInit.Append(ControlChars.Cr)
            strInit = strInit.Append("getRef('lblGridHead3').innerText='" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWBSORDERCHANGE.LBLGRIDHEAD3", "Name") & "';")
            strInit = strInit.Append(ControlChars.Cr)
            strInit = strInit.Append("}")
            strInit = strInit.Append(ControlChars.Cr)
            strInit = strInit.Append("</script>")
            Me.Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", strInit.ToString)

            ' Returning the result of fnSave lets the client cancel the postback by returning
            ' false.
            Me.btnSave.Attributes.Add("onclick", "return fnSave()")
            ' Page_Load also runs on postback before btnSave_Click, so GetList refills
            ' ResultObjects within the same request that IsListedChild checks against.
            GetList()
        Catch ex As Exception
            MyPMSModule.SmShowAlert(Me.Page, ex, False)
        End Try
    End Sub
#End Region

#Region "- Get List -"
    ''' <summary>
    ''' Lists the direct children of SmObject in their current WBS order and binds them to the
    ''' repeater, with proposed sequential codes beside the current ones.
    ''' </summary>
    Private Sub GetList()
        SimpleQuery = SmSession.ObjectStore.NewSimpleQuery
        SimpleQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
        ' Children are found through PMS_TREE rows whose parent is SmObject and are sorted by
        ' current WBS code, so the row position becomes the proposed new sequence.
        SimpleQuery.SelectStatement = " SELECT A.OBJECT_ID, A.CLASS_ID FROM TN_PMS A, PMS_TREE B " & _
                                      " WHERE B.PAR_OBJECT_ID = " & SmObject.Data.ValueAsString("OBJECT_ID") & _
                                      " AND A.OBJECT_ID = B.SON_OBJECT_ID " & _
                                      " ORDER BY A.CN_WBS_CODE "
        SimpleQuery.Run()
        ' ResultObjects stays on the page instance; the save handler uses it as the list of
        ' children the client may submit.
        ResultObjects = SmSession.ObjectStore.ObjectsFromData(SimpleQuery.QueryResult, True)

        Dim DataTable As System.Data.DataTable
        DataTable = New System.Data.DataTable("tblSchedules")
        DataTable.Columns.Add("NewCode", GetType(System.String))
        DataTable.Columns.Add("OldCode", GetType(System.String))
        DataTable.Columns.Add("Name", GetType(System.String))
        DataTable.Columns.Add("ClassId", GetType(Short))
        DataTable.Columns.Add("ObjectId", GetType(Integer))

        EntryCount = ResultObjects.Count()

        If EntryCount > 0 Then
            Dim row As System.Data.DataRow

            For i = 0 To EntryCount - 1
                ' Each child is fully retrieved because the query result carries only ids, not the
                ' code and name attributes.
                SingleObject = SmSession.ObjectStore.RetrieveObject(ResultObjects(i).ClassId, ResultObjects(i).ObjectId)

                row = DataTable.NewRow
                ' New codes are two digits up to 9 and plain numbers after that: i = 0 gives "01",
                ' i = 8 gives "09", i = 9 gives "10".
                If i < 9 Then
                    row("NewCode") = Right("0" & CStr(i + 1), 2)
                Else
                    row("NewCode") = i + 1
                End If

                row("OldCode") = SingleObject.Data.ValueAsString("CN_WBS_CODE")
                ' The name column is resolved through PMSModule.GetRealName rather than read under
                ' a fixed attribute name.
                row("Name") = SingleObject.Data.ValueAsString(PMSModule.GetRealName(SmSession, "PMS_NAME"))
                row("ClassId") = SingleObject.Data.ValueAsInteger("CLASS_ID")
                row("ObjectId") = SingleObject.Data.ValueAsInteger("OBJECT_ID")
                DataTable.Rows.Add(row)

            Next

        Else
            ' With no children, only an alert is registered; the empty table is still bound below,
            ' so the repeater renders no rows.
            Me.Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "SmScript", "<script language='javascript'>alert('" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.ALERTMSG1", "There are no children linked to the selected object.\nPlease, select the parent of those the order of which you want to change.") & "');</script>")
        End If

        Me.rptSchedules.DataSource = DataTable
        Me.rptSchedules.DataBind()

        'Clear the query result list.
        SimpleQuery.QueryResult.Clear()
        ' The query result is cleared after binding, since the table already holds every value it
        ' needs.
        SimpleQuery = Nothing

    End Sub
#End Region

#Region "- Save -"

    ''' <summary>
    ''' Renumbers the children in the order the client posts them, then pushes each new code down to
    ''' that child's whole subtree.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnSave.Click
        Try
            ' The default behavior is cloned so that turning off confirmations and scripts affects
            ' only these updates.
            Dim objBehavior As ISmBehavior = SmSession.ObjectStore.DefaultBehavior.Clone
            objBehavior.ConfirmOperations = SmarTeam.Std.Interop.SmarTeam.SmApplic.ConfirmOperationEnum.coConfirmNone
            objBehavior.InvokeScripts = False

            ' ClassIds and ObjectIds are parallel comma-separated lists; entry i of each names the
            ' same object, so both must have the same length.
            Dim ClassIDsArray() As String = Request.Form("ClassIds").Split(","c)
            Dim ObjectIDsArray() As String = Request.Form("ObjectIds").Split(","c)
            Dim HiddenValues As Integer
            Dim NewWbsCode As String

            ' An empty or blank ObjectIds field means nothing to save, even though Split still
            ' returns one empty element.
            If Request.Form("ObjectIds").Trim = "" Then
                HiddenValues = 0
            Else
                HiddenValues = ObjectIDsArray.Length()
            End If

            If HiddenValues > 0 Then

                ' SmObject is Nothing here if Page_Load failed earlier in this request.
                If SmObject Is Nothing OrElse Not MyPMSModule.CheckAuthorization(SmSession, SmObject, 14) Then
                    Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))
                End If

                ' Every posted pair is validated before any update, so one unknown id stops the
                ' save before any object has been changed.
                For i = 0 To HiddenValues - 1
                    If Not IsListedChild(CShort(ClassIDsArray(i)), CInt(ObjectIDsArray(i))) Then
                        Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))
                    End If
                Next

                ' The position in the posted list decides the new sequence code, using the same
                ' numbering as GetList.
                For i = 0 To HiddenValues - 1

                    If i < 9 Then
                        NewWbsCode = Right("0" & CStr(i + 1), 2)
                    Else
                        NewWbsCode = CStr(i + 1)
                    End If

                    SingleObject = SmSession.ObjectStore.RetrieveObject(CShort(ClassIDsArray(i)), CInt(ObjectIDsArray(i)))

                    If SingleObject.Data.ValueAsString("CN_WBS_CODE") = "" Then
                        SingleObject.Data.ValueAsString("CN_WBS_CODE") = NewWbsCode
                    Else
                        ' Only the trailing part is replaced by the new code, keeping the prefix:
                        ' "1.2.05" with "03" gives Left(…, 4) = "1.2." and then "1.2.03"; a code
                        ' shorter than the new one, such as "5", is replaced outright by "03"
                        ' because Math.Max clamps the length to 0.
                        SingleObject.Data.ValueAsString("CN_WBS_CODE") = Left(SingleObject.Data.ValueAsString("CN_WBS_CODE"), Math.Max(0, Len(SingleObject.Data.ValueAsString("CN_WBS_CODE")) - NewWbsCode.Length)) & NewWbsCode
                    End If

                    SingleObject.UpdateEx(objBehavior)
                    ' The parent is saved first, so RegenerateWbsCode reads the new code as the
                    ' prefix for its descendants.
                    RegenerateWbsCode(SingleObject)
                Next
            End If

            Me.Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "SmScript", "<script language='javascript'>self.close();</script>")

        Catch ex As Exception
            MyPMSModule.SmShowAlert(Me.Page, ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Scans the children loaded by GetList and returns True only when both the class id and the
    ''' object id match the same entry; it returns False when no list was loaded.
    ''' </summary>
    Private Function IsListedChild(ByVal nClassId As Short, ByVal nObjectId As Integer) As Boolean
        If ResultObjects Is Nothing Then
            Return False
        End If
        Dim idx As Integer
        For idx = 0 To ResultObjects.Count() - 1
            If ResultObjects(idx).ObjectId = nObjectId AndAlso ResultObjects(idx).ClassId = nClassId Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Recursively rewrites the WBS code of every descendant so that it starts with the code of its
    ''' parent, depth first.
    ''' </summary>
    Private Sub RegenerateWbsCode(ByVal SmObj As ISmObject)
        Dim objBehavior As ISmBehavior = SmSession.ObjectStore.DefaultBehavior.Clone
        objBehavior.ConfirmOperations = SmarTeam.Std.Interop.SmarTeam.SmApplic.ConfirmOperationEnum.coConfirmNone
        objBehavior.InvokeScripts = False

        Dim Children As ISmObjects
        Dim ChildrenSize As Integer
        Dim ChildIndex As Integer
        Dim ChildQuery As ISmSimpleQuery
        Dim ChildObj As ISmObject
        Dim SonWbsCode As String
        Dim ParentWbsCode As String = SmObj.Data.ValueAsString("CN_WBS_CODE")
        ChildQuery = SmSession.ObjectStore.NewSimpleQuery
        ChildQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
        ChildQuery.SelectStatement = "SELECT A.OBJECT_ID, A.CLASS_ID FROM TN_PMS A, PMS_TREE B " & _
                                     " WHERE B.PAR_OBJECT_ID = " & SmObj.Data.ValueAsString("OBJECT_ID") & _
                                     " AND A.OBJECT_ID = B.SON_OBJECT_ID " & _
                                     " ORDER BY A.CN_WBS_CODE"
        ChildQuery.Run()

        Children = SmSession.ObjectStore.ObjectsFromData(ChildQuery.QueryResult, True)
        ChildrenSize = Children.Count

        If ChildrenSize > 0 Then
            Dim SingleWbsCode As String
            For ChildIndex = 0 To ChildrenSize - 1
                ChildObj = SmSession.ObjectStore.RetrieveObject(Children(ChildIndex).ClassId, Children(ChildIndex).ObjectId)
                SingleWbsCode = ChildObj.Data.ValueAsString("CN_WBS_CODE")
                SonWbsCode = ParentWbsCode & Mid(SingleWbsCode, Len(ParentWbsCode) + 1)
                ChildObj.Data.ValueAsString("CN_WBS_CODE") = SonWbsCode
                ChildObj.UpdateEx(objBehavior)
                ' Recursion runs after the child's update, so the grandchildren take the child's
                ' new code as their prefix.
                RegenerateWbsCode(ChildObj)
            Next

        End If

        'Clear the query result list.
        ChildQuery.QueryResult.Clear()
        ChildQuery = Nothing

    End Sub

#End Region

End Class
