Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic.Utils
Imports SmarTeam.Std.Foundation
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml
''' <summary>
''' Web page that shows a Gage R &amp; R report for one gage header object. It reads the header and
''' its children (one per operator, each holding trial-by-part measurements) and fills the header
''' labels. It then builds two HTML tables as label text: the raw data with averages and ranges, and
''' the summary statistics.
''' </summary>
Public Class GageReport
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Session taken from SessionUtility on each load; every object and metadata lookup in the page
    ''' goes through it.
    ''' </summary>
    Dim SmSession As SmSession
    ''' <summary>
    ''' Loaded in Page_Load on every request, postbacks included; AddHeader and CalculateElement
    ''' read it, so they can only run after that retrieval.
    ''' </summary>
    Dim GageHeadObj As ISmObject

    Dim MyNlsUtility As NlsUtility
    Dim Behavior As ISmBehavior
    Dim QueryDef As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmQueryDefinition
    Dim SimpleQuery As ISmSimpleQuery
    Dim sqlStr As String
    Dim recCnt As Integer

    Dim GageClass As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmClass
    Dim GageHeadClass As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmClass
    Dim GageElementClass As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmClass
    Dim partDescClass As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmClass

    ''' <summary>
    ''' Multiplier applied to each range-over-constant term in the EV, AV and PV formulas in
    ''' CalculateSummary.
    ''' </summary>
    Private Const Z As Double = 5.15
    ''' <summary>
    ''' Number of operators, set in CalculateElement to the header's child count; every loop over
    ''' ArrElements and the choice of summary layout depend on it.
    ''' </summary>
    Protected OperLoop As Short
    ''' <summary>
    ''' Fixed number of part columns: measurements for parts 1 to 10 sit at indices 1 to 10, and
    ''' index 11 of each row holds that row's summary value.
    ''' </summary>
    Private Const PartLoop As Short = 10
    Private Const TrialLoop As Short = 3
    ''' <summary>
    ''' Indexed as (operator)(row)(part): rows 1 to 3 are trials, row 4 the per-part average across
    ''' trials, row 5 the per-part range; index 0 is unused at every level and -1 marks a missing
    ''' value.
    ''' </summary>
    Private ArrElements()()() As Double
    ''' <summary>
    ''' Average per part across operators at indices 1 to 10, with the range of those averages (Rp)
    ''' at index 11; -1 means no data.
    ''' </summary>
    Private ArrPartAverage(11) As Double
    ''' <summary>
    ''' Mean of the operators' average ranges, set to 0 when no operator has one.
    ''' </summary>
    Private RTwoBar As Double
    Private Rp As Double
    ''' <summary>
    ''' Range between the highest and lowest operator overall averages, or -1 when no operator has
    ''' one.
    ''' </summary>
    Private Ro As Double

    ''' <summary>
    ''' Results written by CalculateSummary; they keep their current values when the study data is
    ''' too thin to compute them, and AddSummary prints them rounded to 4 places.
    ''' </summary>
    Private EV As Double
    Private AV As Double
    Private PV As Double
    Private TV As Double
    Private RnR As Double


    Private P_Sulbi As Double
    Private P_Oper As Double
    Private P_Part As Double
    Private P_RnR As Double

    Private Tolerance As String
    ''' <summary>
    ''' Base URL built from the request's host and port, prefixed to every image path in the summary
    ''' table.
    ''' </summary>
    Protected HostAddr As String

    ''' <summary>
    ''' Text shown in place of the summary table when there are fewer than two operators.
    ''' </summary>
    Protected AlertMsg As String

    ''' <summary>
    ''' Taken from the cid and oid query values; both must be non-zero for the page to proceed.
    ''' </summary>
    Protected GageHeadClassId As Short
    Protected GageHeadObjectId As Integer

    Private designerPlaceholderDeclaration As System.Object
    ''' <summary>
    ''' Set to 1 only when the K1 lookup in CalculateSummary fails; AddSummary and
    ''' lbnExportExcel_Click then return without output.
    ''' </summary>
    Private flag As Integer = 0

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

  
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Headers ask browsers and proxies not to cache, so reopening the report shows current
        ' measurements.
        Response.AppendHeader("Cache-Control", "no-cache")
        Response.AppendHeader("Expires", "-1")
        Response.AppendHeader("Pragma", "no-cache")

        SmSession = SessionUtility.smSession

        ' Class handles are resolved by name through the keys passed to APQP.GetRealName;
        ' partDescClass is what AddHeader uses to fetch the linked part.
        GageClass = SmSession.MetaInfo.smClassByName(APQP.GetRealName(SmSession, "GAGE_CLASS"))
        GageHeadClass = SmSession.MetaInfo.smClassByName(APQP.GetRealName(SmSession, "GAGE_HEADER_CLASS"))
        GageElementClass = SmSession.MetaInfo.smClassByName(APQP.GetRealName(SmSession, "GAGE_ELEMENT_CLASS"))
        partDescClass = SmSession.MetaInfo.smClassByName(APQP.GetRealName(SmSession, "PARTS_CLASS"))

        HostAddr = "http://" + Request.ServerVariables("HTTP_HOST") + ":" + Request.ServerVariables("SERVER_PORT") + "/WebEditor/APQP/"

        ' The query strings convert implicitly to Short and Integer; a zero value ends the
        ' response with status 400, and Response.End stops the page so nothing below runs.
        GageHeadClassId = Request.QueryString.Item("cid")
        GageHeadObjectId = Request.QueryString.Item("oid")

        Dim NickName As String = Request.QueryString.Item("nb")

        If GageHeadClassId = 0 Or GageHeadObjectId = 0 Then
            Response.StatusCode = 400
            Response.End()
        End If
        ' Each label gets the text for its key from APQPGetTranslatedMessage, with the English
        ' text given as the default.
        lblTitle.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGEGAGEREPORT.LBLTITLE", "Gage R &amp; R Report")
        lblHead1.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGEGAGEREPORT.LBLHEAD1", "Part")
        lblHead2.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGEGAGEREPORT.LBLHEAD2", "Gage")
        lblHead3.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGEGAGEREPORT.LBLHEAD3", "No:")
        lblHead4.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGEGAGEREPORT.LBLHEAD4", "No:")
        lblHead5.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGEGAGEREPORT.LBLHEAD5", "Trial")
        lblHead6.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGEGAGEREPORT.LBLHEAD6", "Name:")
        lblHead7.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGEGAGEREPORT.LBLHEAD7", "Name:")
        lblHead8.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGEGAGEREPORT.LBLHEAD8", "A:")
        lblHead9.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGEGAGEREPORT.LBLHEAD9", "Spec:")
        lblHead10.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGEGAGEREPORT.LBLHEAD10", "Tolerance:")
        lblHead11.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGEGAGEREPORT.LBLHEAD11", "B:")
        lblHead12.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGEGAGEREPORT.LBLHEAD12", "Charactor:")
        lblHead13.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGEGAGEREPORT.LBLHEAD13", "Etc:")
        lblHead14.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGEGAGEREPORT.LBLHEAD14", "C:")
        lblGridHead1.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGEGAGEREPORT.LBLGRIDHEAD1", "Operator(m)")
        lblGridHead2.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGEGAGEREPORT.LBLGRIDHEAD2", "Trial(r)")
        lblGridHead3.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGEGAGEREPORT.LBLGRIDHEAD3", "Parts No(n)")
        lblGridHead4.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGEGAGEREPORT.LBLGRIDHEAD4", "Average")

        AlertMsg = APQPGetTranslatedMessage(MyNlsUtility, "PAGEGAGEREPORT.ALERTMSG", "Gage Header has to include 2 more Gage Element.")
        SmSession = SessionUtility.smSession
        ' The report is built only when IsItOK2 returns the expected marker string; any other
        ' return value is shown in a script alert and the window closes.
        Dim license As String = IsItOK2(SmSession, SmSession.UserMetaInfo.UserLogin)
        If license <> "iTiSoK" Then
            Response.Write("<script language='javascript'>alert('" & APQPGetTranslatedMessage(MyNlsUtility, "LBLLICENSE", "It is failed to get license.") & " : " & license & "'); self.close();</script>")
        Else

            ' Retrieved on every request so that postback handlers such as lbnExportExcel_Click
            ' also have the header object.
            GageHeadObj = SmSession.ObjectStore.RetrieveObject(GageHeadClassId, GageHeadObjectId)

            ' Order matters: AddElements fills ArrElements and OperLoop, which AddSummary then
            ' reads.
            If Not IsPostBack Then
                AddHeader()
                AddElements()
                AddSummary()
            End If
        End If
    End Sub

    Private Sub AddHeader()
        Dim PartId As Integer
        ' PartId stays 0 when CN_PART is null; only a negative id clears the part labels, while
        ' any other id is looked up, and the labels stay unset if no object comes back.
        If GageHeadObj.Data.Value("CN_PART") IsNot System.DBNull.Value Then PartId = CType(GageHeadObj.Data.Value("CN_PART"), Integer)
        If PartId < 0 Then
            lblPartName.Text = ""
            lblPartNumber.Text = ""
        Else

            Dim PartDescObj As ISmObject = SmSession.ObjectStore.RetrieveObject(partDescClass.ClassId, PartId)
            If Not PartDescObj Is Nothing Then
                lblPartName.Text = Server.HtmlEncode(PartDescObj.Data.ValueAsString("TDM_DESCRIPTION"))
                lblPartNumber.Text = Server.HtmlEncode(PartDescObj.Data.ValueAsString("CN_PART_NUMBER"))
            End If
        End If

        ' Each text field is HTML-encoded before it goes into a label; a database null leaves that
        ' label unchanged.
        If GageHeadObj.Data.Value("CN_SPEC") IsNot System.DBNull.Value Then lblSpec.Text = Server.HtmlEncode(CStr(GageHeadObj.Data.Value("CN_SPEC")))
        If GageHeadObj.Data.Value("CN_CHARACTER") IsNot System.DBNull.Value Then lblCharacter.Text = Server.HtmlEncode(CStr(GageHeadObj.Data.Value("CN_CHARACTER")))
        If GageHeadObj.Data.Value("CN_ID") IsNot System.DBNull.Value Then lblGageNo.Text = Server.HtmlEncode(CStr(GageHeadObj.Data.Value("CN_ID")))
        If GageHeadObj.Data.Value("TDM_DESCRIPTION") IsNot System.DBNull.Value Then lblGageName.Text = Server.HtmlEncode(CStr(GageHeadObj.Data.Value("TDM_DESCRIPTION")))
        ' The tolerance value is kept in a field, but its label is always set empty.
        If GageHeadObj.Data.Value("CN_TOLERANCE") IsNot System.DBNull.Value Then Tolerance = GageHeadObj.Data.Value("CN_TOLERANCE")
        lblTolerance.Text = ""

        lblEtc.Text = ""


    End Sub

    ''' <summary>
    ''' For each child of the header (one per operator), loads three trial rows of ten part
    ''' measurements. It then derives the per-part average row 4 and range row 5, each with a
    ''' summary in column 11.
    ''' </summary>
    Private Sub CalculateElement()
        Dim UserClass As ISmClass = SmSession.MetaInfo.SmClassByName("Users")

        Dim GageHeadChildren As ISmObjects
        ' The order of the children fixes the operator order: the first child becomes operator A
        ' in the tables.
        GageHeadChildren = GageHeadObj.RetrieveChildren(Nothing)
        Dim i, a, b, j, k As Integer
        i = GageHeadChildren.Count
        OperLoop = i

        ' Outer array runs from 0 to OperLoop with slot 0 unused, so operator a sits at index a.
        ReDim ArrElements(OperLoop)
        For a = 1 To OperLoop
            ' Six row slots per operator: 0 unused, 1 to 3 for trials, 4 for averages, 5 for
            ' ranges.
            ReDim ArrElements(a)(5)
            If a <= i Then
                ' The child is cloned and retrieved so its full attribute data is loaded before
                ' the measurement attributes are read.
                Dim ElementObj As ISmObject = GageHeadChildren.Item(a - 1).Clone
                ElementObj.Retrieve()

                Dim OrgUserID As Integer = CType(ElementObj.Data.Value("TDM_ORG_USER_ID"), Integer)
                Dim UserObject As ISmObject
                If Not UserClass Is Nothing Then

                    UserObject = SmSession.ObjectStore.RetrieveObject(UserClass.ClassId, OrgUserID)
                    If Not UserObject Is Nothing Then
                        ' Only the first three operators get a name label, formatted as last name,
                        ' comma, first name.
                        If a = 1 Then
                            lblOper1.Text = Server.HtmlEncode(UserObject.Data.ValueAsString("LAST_NAME") & ", " & UserObject.Data.ValueAsString("FIRST_NAME"))
                        ElseIf a = 2 Then
                            lblOper2.Text = Server.HtmlEncode(UserObject.Data.ValueAsString("LAST_NAME") & ", " & UserObject.Data.ValueAsString("FIRST_NAME"))
                        ElseIf a = 3 Then
                            lblOper3.Text = Server.HtmlEncode(UserObject.Data.ValueAsString("LAST_NAME") & ", " & UserObject.Data.ValueAsString("FIRST_NAME"))
                        End If
                    End If
                End If

                For b = 1 To TrialLoop
                    ReDim ArrElements(a)(b)(11)
                    Dim Total As Double = 0
                    Dim ElementCount As Integer = 0
                    For PartIdx As Integer = 1 To PartLoop Step 1
                        ' The attribute name joins the trial number with a two-digit part number:
                        ' trial 2, part 7 reads CN_207, and trial 3, part 10 reads CN_310.
                        Dim TempPartValue As Double = CType(ElementObj.Data.ValueAsDouble("CN_" & CType(b, String) & Right("0" & CType(PartIdx, String), 2)), Double)
                        ' A negative value means no measurement: it is stored as -1 and left out
                        ' of the trial row's mean.
                        If TempPartValue >= 0 Then
                            ArrElements(a)(b)(PartIdx) = TempPartValue
                            Total += TempPartValue
                            ElementCount += 1
                        Else
                            ArrElements(a)(b)(PartIdx) = -1
                        End If
                    Next PartIdx
                    ' The trial row mean is not rounded; a row with no values gives 0/0 = NaN,
                    ' which fails every >= 0 test later and so renders as a blank cell.
                    ArrElements(a)(b)(11) = Total / ElementCount
                Next b

                'Trial Average
                ReDim ArrElements(a)(b)(11)
                ' The ReDim just above uses b, which equals TrialLoop + 1 = 4 after the loop, to
                ' allocate the average row; Total2 and ElementCount2 collect unrounded part
                ' averages for column 11.
                Dim Total2 As Double = 0
                Dim ElementCount2 As Integer = 0
                ' Per-part average over the trials present, rounded to 3 places: trials 1.2 and
                ' 1.4 with a missing third give 1.3, and a part with no trials gets -1.
                For PartIdx As Integer = 1 To PartLoop Step 1
                    Dim Total3 As Double = 0
                    Dim ElementCount3 As Integer = 0
                    For j = 1 To TrialLoop
                        If ArrElements(a)(j)(PartIdx) >= 0 Then
                            Total3 += CType(ArrElements(a)(j)(PartIdx), Double)
                            ElementCount3 += 1
                        End If
                    Next j
                    If ElementCount3 > 0 Then
                        ArrElements(a)(4)(PartIdx) = System.Math.Round(Total3 / ElementCount3, 3)
                        Total2 += Total3 / ElementCount3
                        ElementCount2 += 1
                    Else
                        ArrElements(a)(4)(PartIdx) = -1
                    End If
                Next PartIdx
                ' The operator's overall average covers only parts that have data; it is rounded
                ' to 3 places, or -1 when no part has data.
                If ElementCount2 > 0 Then
                    ArrElements(a)(4)(11) = System.Math.Round(Total2 / ElementCount2, 3)
                Else
                    ArrElements(a)(4)(11) = -1
                End If

                'DiffMaxnMin
                ReDim ArrElements(a)(5)(11)
                ' Row 5 holds per-part ranges from GetDiffMaxnMin, which reads only rows 1 to 3,
                ' so it must follow the trial loading; column 11 is this operator's mean range.
                Dim Total4 As Double = 0
                Dim ElementCount4 As Integer = 0
                For PartIndex As Integer = 1 To 10 Step 1
                    Dim TempValue As Double = GetDiffMaxnMin(a, PartIndex)
                    If TempValue >= 0 Then
                        ArrElements(a)(5)(PartIndex) = TempValue
                        Total4 += TempValue
                        ElementCount4 += 1
                    Else
                        ArrElements(a)(5)(PartIndex) = -1
                    End If
                Next PartIndex
                If ElementCount4 > 0 Then
                    ArrElements(a)(5)(11) = System.Math.Round(Total4 / ElementCount4, 3)
                Else
                    ArrElements(a)(5)(11) = -1
                End If
            Else
                For b = 1 To 5
                    ReDim ArrElements(a)(b)(11)
                    Dim ElementCount As Integer = 0
                    Dim Total As Double = 0
                    For PartIdx As Integer = 1 To PartLoop Step 1
                        ArrElements(a)(b)(PartIdx) = -1
                    Next PartIdx
                Next b
            End If
        Next a
    End Sub

    ''' <summary>
    ''' Spread between the largest and smallest non-negative trial values for one operator and part,
    ''' rounded to 3 places: 1.2, 1.5 and 1.3 give 0.3, a single present trial gives 0, and no
    ''' trials give -1.
    ''' </summary>
    Private Function GetDiffMaxnMin(ByVal OperIndex As Integer, ByVal PartIndex As Integer) As Double
        Dim i As Integer
        Dim CountTrial As Integer
        Dim Max As Double
        Dim Min As Double
        CountTrial = 0
        ' Starting Max at 0 is enough because only non-negative values are compared.
        Max = 0
        For i = 1 To 3
            If ArrElements(OperIndex)(i)(PartIndex) >= 0 Then
                If ArrElements(OperIndex)(i)(PartIndex) >= Max Then
                    Max = ArrElements(OperIndex)(i)(PartIndex)
                End If
                CountTrial += 1
            End If
        Next i

        ' Starting Min at the found maximum and scanning the same present values gives the
        ' smallest one.
        Min = Max
        For i = 1 To 3
            If ArrElements(OperIndex)(i)(PartIndex) >= 0 Then
                If ArrElements(OperIndex)(i)(PartIndex) < Min Then
                    Min = ArrElements(OperIndex)(i)(PartIndex)
                End If
            End If
        Next i
        If CountTrial > 0 Then
            GetDiffMaxnMin = System.Math.Round(Max - Min, 3)
        Else
            GetDiffMaxnMin = -1
        End If
    End Function

    ''' <summary>
    ''' Runs CalculateElement, then writes five table rows per operator into lblList as raw HTML.
    ''' Each row has ten part cells and a summary cell: three trial rows, then the average row, then
    ''' the max-difference row.
    ''' </summary>
    Private Sub AddElements()
        CalculateElement()

        Dim strWrite As New Text.StringBuilder
        Dim i, j, k As Integer
        For i = 1 To OperLoop

            For j = 1 To 5
                strWrite.Append("<tr align='center'>" & vbCrLf)
                If j = 1 Then
                    ' The first row of each operator block opens a cell spanning all five rows,
                    ' lettered with Chr(i + 64): operator 1 is A, operator 2 is B.
                    strWrite.Append("<td width='7%' rowspan='" & CType(5, String) & "'>" & Chr(i + 64) & "</td>" & vbCrLf)
                End If
                If j <= 3 Then
                    strWrite.Append("<td width='7%'>" & CType(j, String) & "</td>" & vbCrLf)
                ElseIf j = 4 Then
                    strWrite.Append("<td width='7%'>Average</td>" & vbCrLf)
                ElseIf j = 5 Then
                    strWrite.Append("<td width='7%'>Max diff</td>" & vbCrLf)
                End If
                For k = 1 To PartLoop
                    ' Missing values (-1, or NaN from an empty trial row) fail this test and
                    ' render as a non-breaking space.
                    If ArrElements(i)(j)(k) >= 0 Then
                        strWrite.Append("<td width='7%'>" & CType(ArrElements(i)(j)(k), String) & "</td>" & vbCrLf)
                    Else
                        strWrite.Append("<td width='7%'>&nbsp;</td>" & vbCrLf)
                    End If
                Next k
                If j <= 3 Then
                    strWrite.Append("<td width='4%' style='border-right:0;'>&nbsp;</td>" & vbCrLf)
                ElseIf j = 4 Then
                    ' Chr(i + 96) gives the lowercase letter, so operator 1's average and range
                    ' are labelled Xa and Ra.
                    strWrite.Append("<td width='4%' align='right' style='border-right:0;'>X" & Chr(i + 96) & " :</td>" & vbCrLf)
                ElseIf j = 5 Then
                    strWrite.Append("<td width='4%' align='right' style='border-right:0;'>R" & Chr(i + 96) & " :</td>" & vbCrLf)
                End If
                If ArrElements(i)(j)(11) >= 0 Then
                    strWrite.Append("<td width='12%' style='border-left:0;'>" & CType(ArrElements(i)(j)(11), String) & "</td>" & vbCrLf)
                Else
                    strWrite.Append("<td width='12%' style='border-left:0;'>&nbsp;</td>" & vbCrLf)
                End If
                strWrite.Append("</tr>" & vbCrLf)
            Next j
        Next i

        lblList.Text = strWrite.ToString
    End Sub

    ''' <summary>
    ''' Combines the operator rows into part averages, Rp, RTwoBar and Ro. It then reads constants
    ''' from GageData.xml to compute EV, AV and PV, and from those RnR and TV.
    ''' </summary>
    Private Sub CalculateSummary()
        Dim i, j, k As Integer

        ' Part average over the operators' row 4 values that exist: operators averaging 1.30 and
        ' 1.40 on part 3 give 1.35.
        For i = 1 To PartLoop
            Dim Total As Double = 0
            Dim Count As Integer = 0
            For j = 1 To OperLoop
                If ArrElements(j)(4)(i) >= 0 Then
                    Total += ArrElements(j)(4)(i)
                    Count += 1
                End If
            Next j
            If Count > 0 Then
                ArrPartAverage(i) = System.Math.Round(Total / Count, 3)
            Else
                ArrPartAverage(i) = -1
            End If
        Next i

        Dim Max As Double
        Dim Min As Double
        Dim Count2 As Integer
        Count2 = 0
        Max = 0
        ' Same max-then-min scan as GetDiffMaxnMin; the spread of the part averages is stored at
        ' index 11, rounded to 4 places, and later used as Rp.
        For i = 1 To PartLoop
            If ArrPartAverage(i) >= 0 Then
                If ArrPartAverage(i) >= Max Then
                    Max = ArrPartAverage(i)
                End If
                Count2 += 1
            End If
        Next i

        Min = Max
        For i = 1 To PartLoop
            If ArrPartAverage(i) >= 0 Then
                If ArrPartAverage(i) < Min Then
                    Min = ArrPartAverage(i)
                End If
            End If
        Next i
        If Count2 > 0 Then
            ArrPartAverage(11) = System.Math.Round(Max - Min, 4)
        Else
            ArrPartAverage(11) = -1
        End If

        Dim ArrPartAverageSum2 As Double
        Dim ArrPartAverageCount2 As Integer

        ArrPartAverageSum2 = 0
        ArrPartAverageCount2 = 0

        ' Mean of each operator's average range, ignoring -1: 0.2 and 0.4 give 0.3; it is not
        ' rounded here, only when AddSummary displays it.
        For i = 1 To OperLoop
            If ArrElements(i)(5)(11) >= 0 Then
                ArrPartAverageSum2 += ArrElements(i)(5)(11)
                ArrPartAverageCount2 += 1
            End If
        Next i
        If ArrPartAverageCount2 > 0 Then
            RTwoBar = ArrPartAverageSum2 / ArrPartAverageCount2
        Else
            RTwoBar = 0
        End If

        ArrPartAverageCount2 = 0
        Max = 0
        ' Ro is the spread between the operators' overall averages: 1.32 and 1.38 give 0.06.
        For i = 1 To OperLoop
            If ArrElements(i)(4)(11) >= 0 Then
                If ArrElements(i)(4)(11) >= Max Then
                    Max = ArrElements(i)(4)(11)
                End If
                ArrPartAverageCount2 += 1
            End If
        Next i

        Min = Max
        For i = 1 To OperLoop
            If ArrElements(i)(4)(11) >= 0 Then
                If ArrElements(i)(4)(11) < Min Then
                    Min = ArrElements(i)(4)(11)
                End If
            End If
        Next i
        If ArrPartAverageCount2 > 0 Then
            Ro = System.Math.Round(Max - Min, 4)
        Else
            Ro = -1
        End If

        Dim XMLDoc As New XmlDocument
        Dim Count3, Count4, Count5 As Integer

        Count3 = 0
        Count4 = 0
        Count5 = 0

        ' The study size is counted from the data. Count3 is the number of operators with a value
        ' at trial 1, part 1. Count4 is the number of trials operator 1 has for part 1, and Count5
        ' the number of parts operator 1 has in trial 1; gaps elsewhere do not change these
        ' counts.
        For j = 1 To OperLoop
            If ArrElements(j)(1)(1) >= 0 Then
                Count3 += 1
            End If
        Next j

        If OperLoop > 0 Then
            For k = 1 To TrialLoop
                If ArrElements(1)(k)(1) >= 0 Then
                    Count4 += 1
                End If
            Next k

            For i = 1 To PartLoop
                If ArrElements(1)(1)(i) >= 0 Then
                    Count5 += 1
                End If
            Next i
        End If

        ' Operand is operators times parts and picks which child node of the XML root supplies K1.
        Dim Operand As Integer = Count3 * Count5

        Dim K1 As Double
        Dim K2 As Double

        ' Clearing XmlResolver stops the load from resolving external DTDs or entities; the file
        ' is read from the page's own folder via MapPath.
        XMLDoc.XmlResolver = Nothing
        XMLDoc.Load(Server.MapPath("GageData.xml"))

        ' Results are computed only when at least two operators have data at trial 1, part 1;
        ' otherwise EV, AV, PV, RnR and TV keep their current values.
        If Operand > 0 And Count3 >= 2 Then
            ' K1 comes from root child Operand - 1, capped at index 15, column Count4 - 2. For 3
            ' operators × 10 parts = 30 with 3 trials, that is node 15, column 1; for 2 × 5 = 10
            ' with 2 trials, node 9, column 0. An index out of range lands in the Catch.
            If Operand >= 16 Then
                Try
                    K1 = Val(XMLDoc.DocumentElement.ChildNodes(15).ChildNodes(Count4 - 2).InnerText)
                Catch ex As Exception
                    Dim Generaldata As New ALertMsg
                    Generaldata.Show("Enter values for second trial in Gage element.")
                    flag = 1
                    Exit Sub
                End Try
            Else
                Try
                    K1 = Val(XMLDoc.DocumentElement.ChildNodes(Operand - 1).ChildNodes(Count4 - 2).InnerText)
                Catch ex As Exception
                    Dim Generaldata As New ALertMsg
                    Generaldata.Show("Enter values for second trial in Gage element.")
                    flag = 1
                    Exit Sub
                End Try
            End If
            ' EV scales the mean range by Z and divides it by K1.
            EV = Z * RTwoBar / K1

            ' The K2 used for AV comes from the root's first child, column Count3 - 2 (2 operators
            ' give column 0). A non-positive value exits without setting flag, so AddSummary still
            ' renders with the remaining results at their current values.
            If Val(XMLDoc.DocumentElement.ChildNodes(0).ChildNodes(Count3 - 2).InnerText) <= 0 Then
                Dim Generaldata As New ALertMsg
                Generaldata.Show("Enter values for second trial in Gage element.")
                Exit Sub
            End If
            K2 = Val(XMLDoc.DocumentElement.ChildNodes(0).ChildNodes(Count3 - 2).InnerText)
            ' AV takes the operator term (Z·Ro/K2)² minus EV²/(parts × trials); a difference that
            ' is not positive sets AV to 0, so no square root of a negative is taken.
            If ((Z * Ro / K2) ^ 2) > (((EV ^ 2) / (Count5 * Count4))) Then
                AV = System.Math.Sqrt(((Z * Ro / K2) ^ 2) - ((EV ^ 2) / (Count5 * Count4)))
            Else
                AV = 0
            End If

            ' PV reads the same first child but at column Count5 - 2 (10 parts give column 8),
            ' uses Rp, and subtracts EV²/(operators × trials).
            If Val(XMLDoc.DocumentElement.ChildNodes(0).ChildNodes(Count5 - 2).InnerText) <= 0 Then
                Dim Generaldata As New ALertMsg
                Generaldata.Show("Enter values for second trial in Gage element.")
                Exit Sub
            End If
            K2 = Val(XMLDoc.DocumentElement.ChildNodes(0).ChildNodes(Count5 - 2).InnerText)
            Rp = ArrPartAverage(11)
            If ((Z * Rp / K2) ^ 2) > (((EV ^ 2) / (Count3 * Count4))) Then
                PV = System.Math.Sqrt(((Z * Rp / K2) ^ 2) - ((EV ^ 2) / (Count3 * Count4)))
            Else
                PV = 0
            End If

            ' RnR and TV combine in quadrature: EV 0.3 and AV 0.4 give RnR 0.5, and with PV 1.2,
            ' TV is 1.3.
            RnR = System.Math.Sqrt((EV ^ 2) + (AV ^ 2))
            TV = System.Math.Sqrt((RnR ^ 2) + (PV ^ 2))
        End If
    End Sub

    Private Sub AddSummary()
        CalculateSummary()

        ' flag is set only when the K1 lookup fails; in that case lblList2 is left unchanged.
        If flag = 1 Then
            Exit Sub
        End If
        Dim strWrite As New Text.StringBuilder
        Dim i, j As Integer

        ' The layout choice uses OperLoop, the child count, not Count3, the number of operators
        ' with data that CalculateSummary relies on.
        If OperLoop >= 2 Then

            strWrite.Append("<tr align='center'>" & vbCrLf)
            ' First summary row: the part averages (blank where -1), followed by Rp.
            strWrite.Append("<td colspan='2'>Part Avg " & "<img src='" & HostAddr & "images/gage_exp_Xbarp.gif' width='26' height='19' border='0'>" & "</td>" & vbCrLf)
            For j = 1 To PartLoop
                If ArrPartAverage(j) >= 0 Then
                    strWrite.Append("<td>" & CType(ArrPartAverage(j), String) & "</td>" & vbCrLf)
                Else
                    strWrite.Append("<td>&nbsp;</td>" & vbCrLf)
                End If
            Next j
            strWrite.Append("<td align='right' style='border-right:0;'>Rp :</td>" & vbCrLf)
            strWrite.Append("<td style='border-left:0;'>" & CType(ArrPartAverage(11), String) & "</td>" & vbCrLf)
            strWrite.Append("</tr>" & vbCrLf)

            strWrite.Append("<tr align='center'>" & vbCrLf)
            ' Formula images prefixed with HostAddr sit beside the RTwoBar and Ro values; RTwoBar
            ' is rounded to 4 places only here.
            strWrite.Append("<td colspan='12' align='left'><img src='" & HostAddr & "images/gage_exp_RTwoBar_formula.gif' width='160' height='13' border='0'></td>" & vbCrLf)
            strWrite.Append("<td align='right' valign='middle' style='border-right:0;'><img src='" & HostAddr & "images/gage_exp_RTwoBar.gif' width='10' height='13' border='0'> :</td>" & vbCrLf)
            strWrite.Append("<td style='border-left:0;'>" & CType(System.Math.Round(RTwoBar, 4), String) & "</td>" & vbCrLf)
            strWrite.Append("</tr>" & vbCrLf)

            strWrite.Append("<tr align='center'>" & vbCrLf)
            strWrite.Append("<td colspan='12' align='left'><img src='" & HostAddr & "images/gage_exp_Rzero_formula.gif' vspace='2' width='172' height='15' border='0'></td>" & vbCrLf)
            strWrite.Append("<td align='right' style='border-right:0;'>Ro :</td>" & vbCrLf)
            strWrite.Append("<td style='border-left:0;'>" & CType(Ro, String) & "</td>" & vbCrLf)
            strWrite.Append("</tr>" & vbCrLf)

            strWrite.Append("<tr align='center'>" & vbCrLf)
            ' One formula image spans the five result rows, EV through R&R, each value rounded to
            ' 4 places.
            strWrite.Append("<td colspan='11' rowspan='5' align='left'><img src='" & HostAddr & "images/gage_formula1.gif' width='395' height='97' border='0'></td>" & vbCrLf)
            strWrite.Append("<td align='right' style='border-right:0;'><i>EV=</i></td>" & vbCrLf)
            strWrite.Append("<td colspan='2' style='border-left:0;'>" & CType(System.Math.Round(EV, 4), String) & "</td>" & vbCrLf)
            strWrite.Append("</tr>" & vbCrLf)

            strWrite.Append("<tr align='center'>" & vbCrLf)
            strWrite.Append("<td align='right' style='border-right:0;'><i>AV=</i></td>" & vbCrLf)
            strWrite.Append("<td colspan='2' style='border-left:0;'>" & CType(System.Math.Round(AV, 4), String) & "</td>" & vbCrLf)
            strWrite.Append("</tr>" & vbCrLf)

            strWrite.Append("<tr align='center'>" & vbCrLf)
            strWrite.Append("<td align='right' style='border-right:0;'><i>PV=</i></td>" & vbCrLf)
            strWrite.Append("<td colspan='2' style='border-left:0;'>" & CType(System.Math.Round(PV, 4), String) & "</td>" & vbCrLf)
            strWrite.Append("</tr>" & vbCrLf)

            strWrite.Append("<tr align='center'>" & vbCrLf)
            strWrite.Append("<td align='right' style='border-right:0;'><i>TV=</i></td>" & vbCrLf)
            strWrite.Append("<td colspan='2' style='border-left:0;'>" & CType(System.Math.Round(TV, 4), String) & "</td>" & vbCrLf)
            strWrite.Append("</tr>" & vbCrLf)

            strWrite.Append("<tr align='center'>" & vbCrLf)
            strWrite.Append("<td align='right' style='border-right:0;'><i>R&R=</i></td>" & vbCrLf)
            strWrite.Append("<td colspan='2' style='border-left:0;'>" & CType(System.Math.Round(RnR, 4), String) & "</td>" & vbCrLf)
            strWrite.Append("</tr>" & vbCrLf)
        Else
            strWrite.Append("<tr align='center'>" & vbCrLf)
            ' AlertMsg is inserted as-is; it comes from the translated message text set in
            ' Page_Load.
            strWrite.Append("<td colspan='14' height='100' style='color:red;font-weight:bold;'>" & AlertMsg & "</td>" & vbCrLf)
            strWrite.Append("</tr>" & vbCrLf)
        End If
        lblList2.Text = strWrite.ToString
    End Sub

    ''' <summary>
    ''' Builds an XML chart definition with one category per part and one dataset per operator,
    ''' taken from the range row (missing values written as 0). It stores the result in session
    ''' under GageChart1_Data; ArrElements must already be filled.
    ''' </summary>
    Private Sub GenChart1_Data()
        Dim strWrite As New Text.StringBuilder
        Dim i, j As Integer

        strWrite.Append("<graph xaxisname='' yaxisname='' hovercapbg='DEDEBE' hovercapborder='889E6D' rotateNames='0' animation='1' yAxisMaxValue='0.05' numdivlines='9' divLineColor='CCCCCC' divLineAlpha='80' decimalPrecision='0' showAlternateVGridColor='1' AlternateVGridAlpha='30' AlternateVGridColor='CCCCCC' caption='' subcaption=''>" & vbCrLf)

        strWrite.Append("<categories font='Arial' fontSize='11' fontColor='000000'>" & vbCrLf)
        For i = 1 To PartLoop
            strWrite.Append("<category name='" & CType(i, String) & "'/>" & vbCrLf)
        Next i
        strWrite.Append("</categories>" & vbCrLf)

        For j = 1 To OperLoop
            strWrite.Append("<dataset seriesname='' color='#FDC12E' alpha='70'>" & vbCrLf)
            For i = 1 To PartLoop
                If ArrElements(j)(5)(i) >= 0 Then
                    strWrite.Append(" <set value='" & CType(ArrElements(j)(5)(i), String) & "' />" & vbCrLf)
                Else
                    strWrite.Append(" <set value='0' />" & vbCrLf)
                End If
            Next i
            strWrite.Append("</dataset>" & vbCrLf)
        Next j

        strWrite.Append("</graph>")
        Session("GageChart1_Data") = strWrite.ToString
    End Sub

   

    ''' <summary>
    ''' Saves the posted content field to session under Gage_Excel and registers a script that
    ''' points the ifrTemp frame at GageViewExcel.aspx. It runs after Page_Load on a postback, when
    ''' the report builders are skipped, and CalculateElement at the end reloads ArrElements and the
    ''' operator name labels for this request.
    ''' </summary>
    Private Sub lbnExportExcel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbnExportExcel.Click
        If flag = 1 Then
            Exit Sub
        End If
        Dim Content As String = Request.Form("content")
        Session("Gage_Excel") = Content
        Page.ClientScript.RegisterStartupScript(Page.GetType, "SmScript", "<script language='javascript'>ifrTemp.location.href='GageViewExcel.aspx';</script>")

        CalculateElement()

    End Sub
     
End Class
