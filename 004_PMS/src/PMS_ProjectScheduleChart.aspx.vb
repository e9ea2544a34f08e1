' Renders two scrolling combination charts for one schedule object named by the "coid" query
' string: planned against actual work, and budget against cost, across the object's children.
' Page_Load parses the query string and loads the object into shared fields. GetTimeChartHtml and
' GetCostChartHtml then check access and pass XML built by TimeData or CostData to
' FusionCharts.RenderChart. Each child becomes one category, with its own values on the primary
' axis and running totals on the secondary axis. Page_Load must run before either chart function,
' because both read the fields it sets.
Imports System.Data.SqlTypes
Imports System.Web
Imports System.Object
Imports SmarTeam.Std.Foundation


Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList

Public Class ProjectScheduleChart
    Inherits System.Web.UI.Page

    Protected SmSession As ISmSession
    ''' <summary>
    ''' coid holds the trimmed query value in "classId,objectId" form, and cid and oid are its two
    ''' parts. When coid is empty, cid and oid stay at zero.
    ''' </summary>
    Protected cid As Short, oid As Integer, coid As String
    Protected ScheduleObject As ISmObject

#Region " Web Form Designer Generated Code "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '不要删除或移动下面这行代码。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Concatenating with "" turns a missing query parameter into an empty string, so Trim
        ' never runs on Nothing.
        coid = ("" & Request.QueryString("coid")).Trim
        ' With no coid, ScheduleObject stays Nothing, so both chart functions return "".
        If coid = "" Then
            Exit Sub
        Else
            ' A value with no comma makes index 1 out of range, and a non-numeric part makes
            ' CShort or CInt throw. Text after a second comma is ignored.
            cid = CShort(coid.Split(","c)(0))
            oid = CInt(coid.Split(","c)(1))

            SmSession = SessionUtility.SmSession

            ScheduleObject = SmSession.ObjectStore.RetrieveObject(cid, oid)
        End If
    End Sub

    ''' <summary>
    ''' Returns chart markup for work weight and progress. It returns "" when the id is "0,0", when
    ''' the object wasn't loaded, or when either authorization check fails.
    ''' </summary>
    Public Function GetTimeChartHtml() As String

        'Project Level Access
        If coid = "0,0" Then Return ""

        If ScheduleObject Is Nothing Then
            Return ""
        End If

        ' Or does not short-circuit, so both authorization checks run even when the first one
        ' already fails.
        If Not CheckAuthorization(SmSession, ScheduleObject, 14) Or Not CheckDevisionAuthorization(SmSession, ScheduleObject) Then
            Return ""
        End If

        ' TimeData is evaluated only here, after access is granted, so the children are read only
        ' for authorized requests.
        Return FusionCharts.RenderChart("/WebEditor/PMS/Charts/ScrollCombiDY2D.swf", "", TimeData, "TimeSum", "600", "250", False, False)

    End Function

    ''' <summary>
    ''' Guarded the same way as GetTimeChartHtml, but the chart is filled from CostData.
    ''' </summary>
    Public Function GetCostChartHtml() As String

        'Project Level Access
        If coid = "0,0" Then Return ""

        If ScheduleObject Is Nothing Then
            Return ""
        End If

        If Not CheckAuthorization(SmSession, ScheduleObject, 14) Or Not CheckDevisionAuthorization(SmSession, ScheduleObject) Then
            Return ""
        End If

        Return FusionCharts.RenderChart("/WebEditor/PMS/Charts/ScrollCombiDY2D.swf", "", CostData, "CostSum", "600", "250", False, False)

    End Function

    ''' <summary>
    ''' Maps a series index to a color code. Indexes outside 0 to 19 match no case and return
    ''' Nothing; this class only uses 1 to 4.
    ''' </summary>
    Private Function strColor(ByVal index As Integer) As String
        Select Case index
            Case 0 : Return "0099FF"
            Case 1 : Return "66CC66"
            Case 2 : Return "CD6AC0"
            Case 3 : Return "FF5904"
            Case 4 : Return "996600"
            Case 5 : Return "CCCC00"
            Case 6 : Return "999999"
            Case 7 : Return "0099CC"
            Case 8 : Return "FF0000"
            Case 9 : Return "006F00"
            Case 10 : Return "0099FF"
            Case 11 : Return "FF66CC"
            Case 12 : Return "669966"

            Case 13 : Return "7C7CB4"
            Case 14 : Return "FF9933"
            Case 15 : Return "9900FF"
            Case 16 : Return "99FFCC"

            Case 17 : Return "CCCCFF"
            Case 18 : Return "669900"
            Case 19 : Return "1941A5"
        End Select
    End Function

    Private Function TimeData() As String

        ' The object is fetched again by cid and oid instead of reusing ScheduleObject.
        Dim obj As ISmObject = SmSession.ObjectStore.RetrieveObject(cid, oid)
        Dim strPlanWork, strActualWork, strPlanWorkSum, strActualWorkSum As String
        Dim strCategory As String = ""
        Dim dbSumP As Double = 0, dbSumA As Double = 0

        strActualWork = ""
        strPlanWork = ""
        strPlanWorkSum = ""
        strActualWorkSum = ""

        Dim strRetXML As String

        'ShowWorkschedules
        Dim objQryDef As ISmQueryDefinition
        Dim objChildrenSet As ISmObjects

        objQryDef = Nothing

        ' A Nothing query definition is passed. This call sits outside the Try, so a failure here
        ' goes to the caller rather than to the Catch below.
        objChildrenSet = obj.RetrieveChildren(objQryDef)
        Try

            Dim objChildrenSetXML As ISmObject
            Dim nfi As System.Globalization.NumberFormatInfo
            nfi = New System.Globalization.NumberFormatInfo
            ' A "." decimal separator makes computed doubles print with a period regardless of the
            ' server culture.
            nfi.NumberDecimalSeparator = "."

            strRetXML = "<graph bgAlpha ='100' canvasBgAlpha='0' PYAxisName='Amount' SYAxisName='Quantity' shownames='1' showvalues='0' showLegend='1' formatNumberScale='1' decimalPrecision='2' limitsDecimalPrecision='0' divLineDecimalPrecision='1' formatNumber='1' chartTopMargin='15'>"
            strCategory &= "<categories>"

            For i As Integer = 0 To objChildrenSet.Count - 1

                ' Each child in the set is fetched in full by class and object id before its
                ' fields are read.
                objChildrenSetXML = SmSession.ObjectStore.RetrieveObject(objChildrenSet(i).ClassId, objChildrenSet(i).ObjectId)
                ' The label is the first seven characters of the name column, escaped for XML,
                ' with "..." appended even when the name is shorter. The column's real name comes
                ' from GetRealName.
                strCategory &= "<category name='" & System.Security.SecurityElement.Escape(Left(objChildrenSetXML.Data.ValueAsString(GetRealName(SmSession, "PMS_NAME")), 7)) & "...' />"
                ' The plan value is the weight column's string as returned, not formatted through
                ' nfi.
                strPlanWork &= "<set value='" & objChildrenSetXML.Data.ValueAsString("CN_WEIGHT") & "' alpha='90' />"




                ' Actual work is weight times progress percent, and "/" gives a floating result.
                ' Weight 10 with progress 40 gives 4.
                Dim dbActWork As Double = objChildrenSetXML.Data.ValueAsDouble("CN_WEIGHT") * objChildrenSetXML.Data.ValueAsInteger("CN_PROGRESS") / 100
                strActualWork &= "<set value='" & dbActWork.ToString(nfi) & "' alpha='90' />"


                ' Running totals: for children with weight 10 (progress 40) and weight 20
                ' (progress 50), the accumulated plan is 10, then 30, and the accumulated actual
                ' is 4, then 14.
                dbSumP += objChildrenSetXML.Data.ValueAsDouble("CN_WEIGHT")
                strPlanWorkSum &= "<set value='" & dbSumP.ToString(nfi) & "' alpha='90' />"

                dbSumA += objChildrenSetXML.Data.ValueAsDouble("CN_WEIGHT") * objChildrenSetXML.Data.ValueAsInteger("CN_PROGRESS") / 100
                strActualWorkSum &= "<set value='" & dbSumA.ToString(nfi) & "' alpha='90' />"

            Next
            ' Every dataset has one set per child in loop order, so the nth set lines up with the
            ' nth category.
            strRetXML &= strCategory & "</categories>"
            strRetXML &= "<dataset  seriesName='Plan' color='" & strColor(1) & "' anchorBorderColor='" & strColor(1) & "' parentYAxis='P'>"
            strRetXML &= strPlanWork & "</dataset>"
            strRetXML &= "<dataset  seriesName='Actual' color='" & strColor(2) & "' anchorBorderColor='" & strColor(2) & "' parentYAxis='P'>"
            strRetXML &= strActualWork & "</dataset>"

            strRetXML &= "<dataset  seriesName='Accumulate Plan' color='" & strColor(3) & "' anchorBorderColor='" & strColor(3) & "' parentYAxis='S'>"
            strRetXML &= strPlanWorkSum & "</dataset>"
            strRetXML &= "<dataset  seriesName='Accumulate Actual' color='" & strColor(4) & "' anchorBorderColor='" & strColor(4) & "' parentYAxis='S'>"
            strRetXML &= strActualWorkSum & "</dataset>"

            strRetXML &= "</graph>"

            Return strRetXML

        Catch ex As Exception
            ' On error the message is written straight into the page, and the function returns
            ' Nothing, which is then passed to RenderChart.
            Response.Write(ex.Message.ToString)
        Finally


        End Try

    End Function

    ''' <summary>
    ''' Follows the same pattern as TimeData, but uses the budget and cost columns directly with no
    ''' progress weighting. For example, budgets of 100 and 50 accumulate to 100, then 150.
    ''' </summary>
    Private Function CostData() As String

        Dim obj As ISmObject = SmSession.ObjectStore.RetrieveObject(cid, oid)
        Dim strCost, strBudget, strCostSum, strBudgetSum As String
        Dim strCategory As String = ""
        Dim dbSumC As Double = 0, dbSumB As Double = 0

        strCost = ""
        strBudget = ""
        strCostSum = ""
        strBudgetSum = ""

        Dim strRetXML As String

        'ShowWorkschedules
        Dim objQryDef As ISmQueryDefinition
        Dim objChildrenSet As ISmObjects

        objQryDef = Nothing

        objChildrenSet = obj.RetrieveChildren(objQryDef)
        Try

            Dim objChildrenSetXML As ISmObject

            Dim nfi As System.Globalization.NumberFormatInfo
            nfi = New System.Globalization.NumberFormatInfo
            nfi.NumberDecimalSeparator = "."

            ' Unlike the work chart, this header sets no canvasBgAlpha.
            strRetXML = "<graph bgAlpha ='100' PYAxisName='Amount' SYAxisName='Quantity' shownames='1' showvalues='0' showLegend='1' formatNumberScale='1' decimalPrecision='2' limitsDecimalPrecision='0' divLineDecimalPrecision='1' formatNumber='1' chartTopMargin='15'>"
            strCategory &= "<categories>"

            For i As Integer = 0 To objChildrenSet.Count - 1

                objChildrenSetXML = SmSession.ObjectStore.RetrieveObject(objChildrenSet(i).ClassId, objChildrenSet(i).ObjectId)
                strCategory &= "<category name='" & System.Security.SecurityElement.Escape(Left(objChildrenSetXML.Data.ValueAsString(GetRealName(SmSession, "PMS_NAME")), 7)) & "...' />"
                ' Budget and cost per child are written as the raw column strings, while the
                ' totals below are formatted through nfi.
                strBudget &= "<set value='" & objChildrenSetXML.Data.ValueAsString("CN_BUDGET") & "' alpha='90' />"
                strCost &= "<set value='" & objChildrenSetXML.Data.ValueAsString("CN_COST") & "' alpha='90' />"

                dbSumB += objChildrenSetXML.Data.ValueAsDouble("CN_BUDGET")
                strBudgetSum &= "<set value='" & dbSumB.ToString(nfi) & "' alpha='90' />"

                dbSumC += objChildrenSetXML.Data.ValueAsDouble("CN_COST")
                strCostSum &= "<set value='" & dbSumC.ToString(nfi) & "' alpha='90' />"

            Next
            strRetXML &= strCategory & "</categories>"
            strRetXML &= "<dataset  seriesName='Budget' color='" & strColor(1) & "' anchorBorderColor='" & strColor(1) & "' parentYAxis='P'>"
            strRetXML &= strBudget & "</dataset>"
            strRetXML &= "<dataset  seriesName='Cost' color='" & strColor(2) & "' anchorBorderColor='" & strColor(2) & "' parentYAxis='P'>"
            strRetXML &= strCost & "</dataset>"

            strRetXML &= "<dataset  seriesName='Accumulate Budget' color='" & strColor(3) & "' anchorBorderColor='" & strColor(3) & "' parentYAxis='S'>"
            strRetXML &= strBudgetSum & "</dataset>"
            strRetXML &= "<dataset  seriesName='Accumulate Cost' color='" & strColor(4) & "' anchorBorderColor='" & strColor(4) & "' parentYAxis='S'>"
            strRetXML &= strCostSum & "</dataset>"

            strRetXML &= "</graph>"

            Return strRetXML

        Catch ex As Exception
            ' As in TimeData, a failure writes the message to the response and returns Nothing.
            Response.Write(ex.Message.ToString)
        Finally

        End Try

    End Function

End Class
