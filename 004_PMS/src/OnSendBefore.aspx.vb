' Recomputes a weighted progress value for objects related to the items of a SmartFlow process,
' then hands the browser on to the next workflow page. After a license check, it reads a key from
' the query string and looks up a flow context object stored in the ASP.NET Session under that
' key. The context supplies the process IDs and the next URLs. For each object attached to the
' process, it walks related objects and their linked documents. It scores each document by the
' current working node of the flow attached to it, sums the weighted scores, and writes the total
' and result dates back. Any exception along the way is shown as an alert instead of the redirect.
Option Strict Off
Option Explicit On

Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmUtil
Imports SmarTeam.Std.Interop.SmarTeam.SmartFlow

Public Class OnSendBefore
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Taken from SessionUtility on every load, so each request works in the session already opened
    ''' for the user.
    ''' </summary>
    Protected SmSession As ISmSession
    Protected MyNlsUtility As NlsUtility


#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private firstValue As Int32
    Private secondValue As Int32
    Private thirdValue As Int32

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try

            MyNlsUtility = New NlsUtility()

            SmSession = SessionUtility.SmSession

            ' The license check must return exactly the expected marker string; anything else is
            ' appended to a translated message and thrown, so nothing below runs.
            Dim OneTypeOfLicense As String = LicenseModule.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If OneTypeOfLicense <> "iTiSoK" Then
                Throw New Exception(PMS.MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLLICENSE", "It is faild to get license.") & " : " & OneTypeOfLicense)
            End If

            Dim MyQueryStringNameValueCollection As System.Collections.Specialized.NameValueCollection = Request.QueryString
            Dim MyQueryStringKeys As String() = MyQueryStringNameValueCollection.AllKeys

            Dim MyQueryStringValues As String()
            Dim GollumE As Int32
            Dim Minorj As Int32
            Dim guiId As String
            ' Scans every value of every key; if GuiIdForWFEvent appears more than once, the last
            ' value wins. Keys and values are HTML-encoded before use.
            For GollumE = 0 To CInt(MyQueryStringKeys.GetUpperBound(0))

                MyQueryStringValues = MyQueryStringNameValueCollection.GetValues(GollumE)
                For Minorj = 0 To CInt(MyQueryStringValues.GetUpperBound(0))

                    If Server.HtmlEncode(MyQueryStringKeys(GollumE)) = "GuiIdForWFEvent" Then
                        guiId = Server.HtmlEncode(MyQueryStringValues(Minorj))
                    End If

                Next Minorj
            Next GollumE


            ' glblFlow is late-bound (Option Strict Off), so ProcessClassId, NodeObjectId, NextUrl
            ' and the other members are resolved at run time. When nothing is stored under the
            ' key, the page does nothing and writes no redirect.
            Dim glblFlow = Session(guiId)
            If glblFlow Is Nothing = False Then

                Dim SmartFlowStore As SmFlowStore = _
                    CType(SmSession.Services("SmartFlow.SmFlowStore"), SmFlowStore)
                Dim myFlow = CType(SmartFlowStore, ISmFlowStore).RetrieveFlowProcess(glblFlow.ProcessClassId, _
                                                                                     CInt(glblFlow.ProcessObjectId))
                Dim node As ISmNode = CType(SmartFlowStore, ISmFlowStore).OpenNode(glblFlow.NodeObjectId)
                Dim response As ISmResponse = CType(SmartFlowStore, ISmFlowStore).Responses.ItemByObjectID(glblFlow.ResponseObjectId)

                ' ObjectsData is a two-level collection: the outer index picks a group and the
                ' inner index picks an object within it.
                Dim mobjs As ISmMultiObjects = myFlow.ObjectsData
                Dim iRoot As Int32
                Dim iChild As Int32

                'Get The Progress percent and update the object peogress field       
                For iRoot = 0 To CInt(mobjs.Count - 1)
                    For iChild = 0 To CInt(mobjs(iRoot).Count - 1)
                        Dim rel_class = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PMS_DOC_REL"))
                        Dim dataobj_class = SmSession.MetaInfo.SmClassByName("PMS")
                        Dim myobj As ISmObject = mobjs(iRoot)(iChild)

                        ' The default behavior is cloned so that enabling authorization checks and
                        ' scripts affects only the UpdateEx calls below.
                        Dim MyNewBehavior As ISmBehavior = SmSession.ObjectStore.DefaultBehavior.Clone
                        MyNewBehavior.CheckAuthorization = True
                        MyNewBehavior.InvokeScripts = True

                        ' Finds the related objects of class PMS reached through the PMS_DOC_REL
                        ' link class.
                        Dim ThisQueryDefinition As ISmQueryDefinition = myobj.ObjectStore.NewQueryDefinition
                        Dim ThisQuerySelect As ISmQueryResultAttributes = ThisQueryDefinition.Select
                        Dim ThisQueryRoles As ISmQueryRoles = ThisQueryDefinition.Roles
                        ThisQueryRoles.Add(dataobj_class.ClassId, "S")
                        ThisQueryRoles.Add(rel_class.ClassId, "L")

                        Dim RelatedTasks As ISmObjects = myobj.RetrieveRelations(ThisQueryDefinition)

                        Dim RelatedTaskIndex As Int32
                        For RelatedTaskIndex = 0 To CInt(RelatedTasks.Count - 1)
                            Dim TaskClass As ISmClass = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "DOC_CLASS"))
                            Dim taskobj As ISmObject = RelatedTasks(RelatedTaskIndex)
                            ' The second query goes from each related object through the same link
                            ' class to DOC_CLASS objects. It selects CN_WEIGHT under the link
                            ' alias "L", which is why the weight is read from the link object.
                            Dim MyNewQueryDefinition As ISmQueryDefinition = taskobj.ObjectStore.NewQueryDefinition
                            Dim MyNewQuerySelect As ISmQueryResultAttributes = MyNewQueryDefinition.Select
                            Dim MyNewQueryRoles As ISmQueryRoles = MyNewQueryDefinition.Roles
                            MyNewQueryRoles.Add(TaskClass.ClassId, "S")
                            MyNewQueryRoles.Add(rel_class.ClassId, "L")

                            MyNewQuerySelect.Add("CN_PROGRESS", "S")
                            MyNewQuerySelect.Add("CN_RESULT_END", "S")
                            MyNewQuerySelect.Add("CN_WEIGHT", "L")

                            Dim RelatedWeight As ISmCompositeObjects = taskobj.RetrieveRelationsAndLinks(MyNewQueryDefinition)
                            ' Accumulates link weight times node factor across all linked
                            ' documents.
                            Dim peogressPercent As Double = 0
                            Dim Goll As Int32
                            For Goll = 0 To CInt(RelatedWeight.Count - 1)
                                Dim NodeName As String = ""
                                Dim nodeProgress As Double = 0
                                Dim related_obj As ISmObject = RelatedWeight(Goll).ItemByClassId(rel_class.ClassId)
                                Dim taskobj2 As ISmObject = RelatedWeight(Goll).ItemByClassId(TaskClass.ClassId)

                                Dim MyNewSimpleQuery As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
                                ' Finds the flow process tied to this document through
                                ' tdm_sf_procs_cont, matching the document on either side of the
                                ' container row. Only the first row is used.
                                NodeName = "SELECT DOC.OBJECT_ID, DOC.CLASS_ID"
                                NodeName = NodeName & " FROM tdm_sf_procs_cont  PC, TDM_SF_PROCESS DOC"
                                NodeName = NodeName & " WHERE "
                                NodeName = NodeName & " ((DOC.OBJECT_ID = PC.OBJECT_ID1 AND PC.OBJECT_ID2 = " & taskobj2.ObjectId & " AND PC.CLASS_ID1 = DOC.CLASS_ID ) OR "
                                NodeName = NodeName & " (DOC.OBJECT_ID = PC.OBJECT_ID2 AND PC.OBJECT_ID1 = " & taskobj2.ObjectId & " AND PC.CLASS_ID2 = DOC.CLASS_ID ))"
                                MyNewSimpleQuery.SelectStatement = NodeName
                                MyNewSimpleQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
                                MyNewSimpleQuery.Run()

                                If MyNewSimpleQuery.QueryResult.RecordCount > 0 Then
                                    Dim GlbFlow As Object
                                    GlbFlow = CType(SmartFlowStore, ISmFlowStore).RetrieveFlowProcess(MyNewSimpleQuery.QueryResult.ValueAsString("CLASS_ID", 0), MyNewSimpleQuery.QueryResult.ValueAsString("OBJECT_ID", 0))
                                    ' The document's progress comes from the name of the first
                                    ' working node of its flow. The four configured node names map
                                    ' to 0.25, 0.5, 0.75 and 1. A document with no flow or no
                                    ' working node keeps 0, and any other node name gives -1.
                                    If GlbFlow.GetWorkingNodes.Count > 0 Then
                                    Dim gotfromHere As ISmNode = GlbFlow.GetWorkingNodes(0)
                                    If PMSModule.GetRealName(SmSession, "NodeName25") = gotfromHere.Name Then
                                        nodeProgress = 0.25
                                    ElseIf PMSModule.GetRealName(SmSession, "NodeName50") = gotfromHere.Name Then
                                        nodeProgress = 0.5
                                    ElseIf PMSModule.GetRealName(SmSession, "NodeName75") = gotfromHere.Name Then
                                        nodeProgress = 0.75
                                    ElseIf PMSModule.GetRealName(SmSession, "NodeName100") = gotfromHere.Name Then
                                        nodeProgress = 1
                                    Else
                                        nodeProgress = -1
                                    End If
                                    End If
                                End If

                                ' Only positive factors count. For example, weights 40 and 60 at
                                ' the 50 and 100 nodes give 40*0.5 + 60*1 = 80.
                                If nodeProgress > 0 Then
                                    peogressPercent += related_obj.DATA.ValueAsDouble("CN_WEIGHT") * nodeProgress
                                End If
                            Next Goll
                            Dim BusObject As ISmObject
                            ' The object is fetched fresh from the store rather than modified
                            ' through the query result, and it is then saved with UpdateEx.
                            BusObject = SmSession.ObjectStore.RetrieveObject(taskobj.ClassId, CInt(taskobj.ObjectId))
                            ' Weights are not normalized, so a sum above 100 is capped at 100.
                            If peogressPercent > 100 Then
                                peogressPercent = 100
                            End If
                            BusObject.DATA.ValueAsDouble("CN_PROGRESS") = peogressPercent
                            ' Dates are OLE Automation doubles, with 0 meaning unset. The start
                            ' date is set to today if it is unset or lies in the future, so it
                            ' never stays later than today.
                            If BusObject.DATA.ValueAsDate("CN_RESULT_START") = 0 Or BusObject.DATA.ValueAsDate("CN_RESULT_START") > Today.ToOADate Then
                                BusObject.DATA.ValueAsDate("CN_RESULT_START") = Today.ToOADate()
                            End If
                            ' The end date is set to today if it is unset or earlier than today,
                            ' so every recalculation moves it forward to at least today.
                            If BusObject.DATA.ValueAsDate("CN_RESULT_END") = 0 Or BusObject.DATA.ValueAsDate("CN_RESULT_END") < Today.ToOADate Then
                                BusObject.DATA.ValueAsDate("CN_RESULT_END") = Today.ToOADate()
                            End If
                            BusObject.UpdateEx(MyNewBehavior)
                        Next RelatedTaskIndex


                    Next iChild
                Next iRoot

                ' Writes a self-submitting POST form so the browser continues to NextUrl in the
                ' TargetNextUrl frame. This form is only written after all updates have succeeded.
                Page.Response.Write("<html><body onLoad='document.redir.submit();'>" + _
                        "<form action='" + glblFlow.NextUrl + "' target='" + glblFlow.TargetNextUrl + "' name=redir method=post>" + _
                        "<input type=hidden name=name value=''></form></body></html>")


            End If
        Catch err As Exception
            ' The final False argument is passed through to SmShowAlert. Because the alert
            ' replaces the redirect, the user stays on this page when any step fails.
            MyPMSModule.SmShowAlert(Page, err, False)
        End Try
    End Sub

    Private Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Unload

    End Sub

End Class
