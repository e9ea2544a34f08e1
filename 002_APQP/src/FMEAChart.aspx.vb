' Builds a page that lists the rating rows of one design or process FMEA object and prepares chart
' data for them. Page_Load checks the license, resolves class ids, reads the object from the
' "cid"/"oid" query values and picks the matching element class. FindFmeaElement walks the
' object's children and, for each element child, has insertAttr (or ActionFMEAElemant, when a
' revised RPN is set) fill the shared row field. putDataChart then turns the finished table into a
' graph XML string kept in session state, and the same table is bound to the repeater. Because row
' and dtFMEAElements are shared fields, the columns must exist before FindFmeaElement runs, and
' rows must be complete before putDataChart.
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic

Public Class FMEAChart
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Class id from the "cid" query value. It chooses design versus process handling, and
    ''' FindFmeaElement uses it as a stop marker.
    ''' </summary>
    Protected FmeaClassId As Int16
    Protected FmeaObjectId As Integer
    ''' <summary>
    ''' Holds one string row per element child. FindFmeaElement fills it; putDataChart and the
    ''' repeater read it.
    ''' </summary>
    Private dtFMEAElements As DataTable
    ''' <summary>
    ''' Row currently being filled. FindFmeaElement sets it before calling insertAttr, so insertAttr
    ''' and ActionFMEAElemant write into it without receiving it as a parameter.
    ''' </summary>
    Private row As DataRow
    Private SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.SmSession
    Private FmeaElementClass, PartClass As ISmClass
    ''' <summary>
    ''' Resolved in Page_Load from logical names through CommonModule1.GetRealName.
    ''' </summary>
    Private DFmeaClassId, PFmeaClassId, DFmeaElementClassId, PFmeaElementClassId, FmeaSodClassId As Int16
    Private FmeaObj As ISmObject
    Private MyNlsUtility As SmarTeam.Std.Foundation.NlsUtility

#Region " Web Form Designer Generated Code "

    '''<summary>
    '''Required method for Designer support - do not modify
    '''the contents of this method with the code editor.
    '''</summary>
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Stops browser and proxy caching, so each visit shows the current ratings.
        Response.AppendHeader("Cache-Control", "no-cache")
        Response.AppendHeader("Expires", "-1")
        Response.AppendHeader("Pragma", "no-cache")

        SmSession = SmarTeam.Std.Foundation.SessionUtility.SmSession
        SmSession = SmarTeam.Std.Foundation.SessionUtility.SmSession

        ' Any result other than the expected token shows an alert with that result and closes the
        ' window. Nothing else on the page runs.
        Dim sCheck As String = IsItOK2(SmSession, SmSession.UserMetaInfo.UserLogin)
        Select Case sCheck
            Case "iTiSoK"
            Case Else
                ClientScript.RegisterClientScriptBlock(Me.GetType(), "SmScript", "<script language='javascript'>alert('" + _
                    CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "LBLLICENSE", "It is failed to get license.") + _
                    " : " + sCheck + "'); self.close();</script>")
                Exit Sub
        End Select

        ' These lookups run before the query values are checked, so the classes must resolve even
        ' when no object is requested.
        DFmeaClassId = SmSession.MetaInfo.SmClassByName(CommonModule1.GetRealName(SmSession, "DFMEA_CLASS")).ClassId
        PFmeaClassId = SmSession.MetaInfo.SmClassByName(CommonModule1.GetRealName(SmSession, "PFMEA_CLASS")).ClassId
        PartClass = SmSession.MetaInfo.SmClassByName(CommonModule1.GetRealName(SmSession, "PARTS_CLASS"))
        FmeaSodClassId = SmSession.MetaInfo.SmClassByName(CommonModule1.GetRealName(SmSession, "FMEASOD_LOOKUP")).ClassId

        FmeaClassId = CShort(Request.QueryString("cid"))
        FmeaObjectId = CInt(Request.QueryString("oid"))

        Dim Nb As String = Request.QueryString("nb")

        ' An id of zero in either value ends the load with an alert. Unlike the license failure,
        ' the window stays open and the table stays empty.
        If FmeaClassId = 0 Or FmeaObjectId = 0 Then
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "SmScript", "<script language='javascript'>alert('" + _
                CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGEFMEACHART.NOOBJECT", "No analysis object was specified.") + _
                "');</script>")
            Exit Sub
        End If

        ' Any class id other than the design FMEA id takes the process branch. The object is then
        ' retrieved with PFmeaClassId, whatever "cid" held.
        If FmeaClassId = DFmeaClassId Then
            FmeaObj = SmSession.ObjectStore.RetrieveObject(DFmeaClassId, FmeaObjectId)
            FmeaElementClass = SmSession.MetaInfo.SmClassByName(CommonModule1.GetRealName(SmSession, "DFMEA_ELEMENT_CLASS"))
        Else
            FmeaObj = SmSession.ObjectStore.RetrieveObject(PFmeaClassId, FmeaObjectId)
            FmeaElementClass = SmSession.MetaInfo.SmClassByName(CommonModule1.GetRealName(SmSession, "PFMEA_ELEMENT_CLASS"))

        End If

        lblGridTitle1.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGEFMEACHART.TABLETITLE1", "Chart Character")
        lblGridTitle2.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGEFMEACHART.TABLETITLE2", "Part Name")
        lblGridTitle3.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGEFMEACHART.TABLETITLE3", "Sev")
        lblGridTitle4.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGEFMEACHART.TABLETITLE4", "Occur")
        lblGridTitle5.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGEFMEACHART.TABLETITLE5", "Detection")
        lblGridTitle6.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGEFMEACHART.TABLETITLE6", "R.P.N")
        lblGridTitle7.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGEFMEACHART.TABLETITLE7", "Description")

        ' Column order matters: putDataChart reads Sev, Occur, Detec and RPN by positions 2 to 5.
        ' Inserting or reordering columns here would shift the plotted values.
        dtFMEAElements = New DataTable("tblFMEAElements")
        dtFMEAElements.Columns.Add("Label", GetType(String))
        dtFMEAElements.Columns.Add("PartName", GetType(String))
        dtFMEAElements.Columns.Add("Sev", GetType(String))
        dtFMEAElements.Columns.Add("Occur", GetType(String))
        dtFMEAElements.Columns.Add("Detec", GetType(String))
        dtFMEAElements.Columns.Add("RPN", GetType(String))
        dtFMEAElements.Columns.Add("Description", GetType(String))

        ' The rows must be filled before putDataChart reads them, and putDataChart stores the
        ' chart data before the page is bound and rendered.
        FindFmeaElement(FmeaObj)
        putDataChart()

        rptFMEAElements.DataSource = dtFMEAElements
        rptFMEAElements.DataBind()

    End Sub

    ''' <summary>
    ''' Retrieves every child (no filter) and loads each one. A child of the FMEA object's own class
    ''' ends the scan at once, so later elements are skipped; children of other classes are ignored.
    ''' The label index is the position in the full child list, not the count of rows added. For
    ''' example, children [part, element, element] produce labels B and C.
    ''' </summary>
    Sub FindFmeaElement(ByVal ObjFromRec As ISmObject)
        Dim i As Integer
        Dim TempObj As ISmObject
        Dim ListOfChildren As ISmObjects
        ListOfChildren = ObjFromRec.RetrieveChildren(Nothing)

        For i = 0 To ListOfChildren.Count - 1
            TempObj = ListOfChildren(i).Clone
            TempObj.Retrieve()
            Select Case TempObj.ClassId
                Case FmeaClassId
                    Exit Sub
                Case FmeaElementClass.ClassId
                    row = dtFMEAElements.NewRow
                    insertAttr(TempObj, i + 1)
                    dtFMEAElements.Rows.Add(row)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Walks every attribute of the element's class by index, filling the shared row. When
    ''' CN_REV_RPN is above zero, each attribute goes to ActionFMEAElemant, which reads the revised
    ''' ratings. Otherwise the original CN_ ratings are used. Cells for attributes that never match
    ''' stay DBNull.
    ''' </summary>
    Private Sub insertAttr(ByVal itemObject As ISmObject, ByVal rowInsert As Integer)
        Dim [long] As Int64
        Dim str As String
        Dim myEnum As ISmLookUpObjects
        Dim i, AttrCount, attrId As Integer
        Dim column As String
        Dim po As ISmObject
        Dim pnr, sev, Occur, Detec As Long
        [long] = 0
        'INSERT OBJECT to table.
        itemObject.RetrieveAttributes()
        AttrCount = itemObject.Data.Count
        For attrId = 0 To AttrCount - 1
            column = itemObject.SmClass.Attributes(attrId).Name
            str = ""
            ' The test reads the same value for every attribute, so one element uses either only
            ' revised or only original ratings. For example, CN_REV_RPN 0 gives the original set
            ' and 48 gives the revised set.
            If itemObject.Data.ValueAsInteger("CN_REV_RPN") > 0 Then
                ActionFMEAElemant(itemObject, rowInsert, column)
            Else
                Select Case column
                    Case "CN_PART"
                        pnr = itemObject.Data.Value("CN_PART")
                        ' A negative part reference means no part. The cell gets a single space
                        ' rather than staying empty.
                        If pnr < 0 Then
                            row.Item("PartName") = " "
                        Else
                            po = SmSession.ObjectStore.RetrieveObject(PartClass.ClassId, pnr)
                            po.Retrieve()
                            row.Item("PartName") = po.Data.Value("TDM_DESCRIPTION")
                        End If
                        ' Turns the position into a letter: 1 gives "A" and 2 gives "B". Position
                        ' 27 gives Chr(91), "[", which follows "Z".
                        row.Item("Label") = Chr(rowInsert + 64)

                    Case "CN_SEV"
                        ' The rating is stored as a lookup id and shown as that entry's display
                        ' name, found by a linear scan of the FMEASOD lookup list. If no entry
                        ' matches, the cell stays DBNull, and CellToInt later plots it as 0.
                        sev = itemObject.Value(column)
                        If sev < 0 Then
                            row.Item("Sev") = " "
                        Else
                            ' i first carries the lookup class id into GetLookUpList and is then
                            ' reused as the loop index.
                            i = FmeaSodClassId
                            myEnum = SmSession.ObjectStore.GetLookUpList(CShort(i))
                            With myEnum
                                For i = 0 To .Count - 1
                                    If sev = .Item(i).Id Then
                                        row.Item("Sev") = .Item(i).DisplayName
                                        Exit For
                                    End If
                                Next
                            End With
                        End If
                    Case "CN_OCC"
                        Occur = itemObject.Value(column)
                        If Occur < 0 Then
                            row.Item("Occur") = " "
                        Else
                            i = FmeaSodClassId
                            myEnum = SmSession.ObjectStore.GetLookUpList(CShort(i))
                            With myEnum
                                For i = 0 To .Count - 1
                                    If Occur = .Item(i).Id Then
                                        row.Item("Occur") = .Item(i).DisplayName
                                        Exit For
                                    End If
                                Next
                            End With
                        End If
                    Case "CN_DET"
                        Detec = itemObject.Value(column)
                        If Detec < 0 Then
                            row.Item("Detec") = " "
                        Else
                            i = FmeaSodClassId
                            myEnum = SmSession.ObjectStore.GetLookUpList(CShort(i))
                            With myEnum
                                For i = 0 To .Count - 1
                                    If Detec = .Item(i).Id Then
                                        row.Item("Detec") = .Item(i).DisplayName
                                        Exit For
                                    End If
                                Next
                            End With
                        End If
                    Case "CN_RPN"
                        ' RPN is copied as stored, without any lookup.
                        str = itemObject.Value(column)
                        row.Item("RPN") = str
                    Case "TDM_DESCRIPTION"
                        str = itemObject.Value(column)
                        ' An empty description becomes a single space, so this column is never an
                        ' empty string.
                        If str = "" Then str = " "
                        row.Item("Description") = str
                End Select
            End If
        Next
    End Sub


    ''' <summary>
    ''' Mirrors the original-rating branch of insertAttr but reads CN_REV_SEV, CN_REV_OCC,
    ''' CN_REV_DET and CN_REV_RPN into the same Sev, Occur, Detec and RPN columns. Part and
    ''' description come from the same attributes in both paths, so only the ratings differ.
    ''' </summary>
    Private Sub ActionFMEAElemant(ByVal itemObject As ISmObject, ByVal rowInsert As Integer, ByVal columnName As String)
        Dim pnr As Long
        Dim myEnum As ISmLookUpObjects
        Dim i As Integer
        Dim po As ISmObject
        Dim ValueColum As Int64
        Dim str As String
        Select Case columnName
            Case "CN_PART"
                pnr = CLng(itemObject.Data.Value("CN_PART"))
                If pnr < 0 Then
                    row.Item("PartName") = " "
                Else
                    po = SmSession.ObjectStore.RetrieveObject(PartClass.ClassId, pnr)
                    po.Retrieve()
                    row.Item("PartName") = po.Data.Value("TDM_DESCRIPTION")
                End If
                row.Item("Label") = Chr(rowInsert + 64)
            Case "CN_REV_SEV"
                ' Converted to Int64 and compared with each lookup entry's Id, the same matching
                ' rule as insertAttr.
                ValueColum = CLng(itemObject.Value(columnName))
                If ValueColum < 0 Then
                    row.Item("Sev") = " "
                Else
                    i = FmeaSodClassId
                    myEnum = SmSession.ObjectStore.GetLookUpList(CShort(i))
                    With myEnum
                        For i = 0 To .Count - 1
                            If ValueColum = .Item(i).Id Then
                                row.Item("Sev") = .Item(i).DisplayName
                                Exit For
                            End If
                        Next
                    End With
                End If
            Case "CN_REV_OCC"
                ValueColum = itemObject.Value(columnName)
                If ValueColum < 0 Then
                    row.Item("Occur") = " "
                Else
                    i = FmeaSodClassId
                    myEnum = SmSession.ObjectStore.GetLookUpList(CShort(i))
                    With myEnum
                        For i = 0 To .Count - 1
                            If ValueColum = .Item(i).Id Then
                                row.Item("Occur") = .Item(i).DisplayName
                                Exit For
                            End If
                        Next
                    End With
                End If
            Case "CN_REV_DET"
                ValueColum = itemObject.Value(columnName)
                If ValueColum < 0 Then
                    row.Item("Detec") = " "
                Else
                    i = FmeaSodClassId
                    myEnum = SmSession.ObjectStore.GetLookUpList(CShort(i))
                    With myEnum
                        For i = 0 To .Count - 1
                            If ValueColum = .Item(i).Id Then
                                row.Item("Detec") = .Item(i).DisplayName
                                Exit For
                            End If
                        Next
                    End With
                End If
            Case "CN_REV_RPN"
                str = itemObject.Value(columnName)
                row.Item("RPN") = str
            Case "TDM_DESCRIPTION"
                str = itemObject.Value(columnName)
                If str = "" Then str = " "
                row.Item("Description") = str
        End Select
    End Sub

    ''' <summary>
    ''' Builds one graph XML string with a category per table row and three datasets: Sev times
    ''' Occur, Sev times Detec, and RPN. The string is kept in session under "FMEAChartXmlData" for
    ''' a later request to read.
    ''' </summary>
    Private Sub putDataChart()
        Dim n, rr As Integer
        Dim sev, Occur, Detec As Integer
        ' The title goes inside a single-quoted attribute, so SecurityElement.Escape turns quotes
        ' and angle brackets into entities.
        Dim HeaderChart As String = System.Security.SecurityElement.Escape((FmeaObj.Data.ValueAsString("TDM_DESCRIPTION")) & " " & CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGEFMEACHART.CHARTTITLE", "Analysis Chart"))
        Dim dataSevOccur As String = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGEFMEACHART.Legend1", "Sev X Occur")
        Dim dataSevDetec As String = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGEFMEACHART.Legend2", "Sev X Detec")
        Dim dataRPN As String = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGEFMEACHART.Legend3", "R.P.N")
        Dim xmlData As New System.Text.StringBuilder
        ' The y-axis is fixed at 100, and its 9 division lines split the height into 10 bands.
        xmlData.Append("<graph bgcolor='E6EDF0' xaxisname='' yaxisname='' hovercapbg='DEDEBE' hovercapborder='889E6D' rotateNames='0' animation='1' yAxisMaxValue='100' numdivlines='9' divLineColor='CCCCCC' divLineAlpha='80' decimalPrecision='0' showAlternateVGridColor='1' AlternateVGridAlpha='30' AlternateVGridColor='CCCCCC' caption='" & HeaderChart & "' subcaption=''>" & vbCrLf)

        Dim dataHead As String = "<categories font='Arial' fontSize='11' fontColor='000000'>" & vbCrLf
        Dim dataSevOccured As String = "<dataset seriesname=' " & dataSevOccur & " " & "' color='FDC12E' alpha='70'>"
        Dim dataSevRDetec As String = "<dataset seriesname=' " & dataSevDetec & " " & "' color='56B9F9' alpha='70' showValues='1'>"
        Dim dataRPNd As String = "<dataset seriesname=' " & dataRPN & " " & "' color='C9198D' alpha='70' showValues='1'>"

        For n = 0 To dtFMEAElements.Rows.Count - 1
            dataHead += (vbTab & "<category name=' " & dtFMEAElements.Rows(n).Item("Label") & " ' />" & vbCrLf)
            ' Columns are read by position: 2 Sev, 3 Occur, 4 Detec, 5 RPN. The lookup display
            ' names serve as the numeric ratings, and a cell without a number is plotted as 0.
            For rr = 2 To 5
                Select Case rr
                    Case 2
                        sev = CellToInt(dtFMEAElements.Rows(n).Item(rr))
                    Case 3
                        Occur = CellToInt(dtFMEAElements.Rows(n).Item(rr))
                    Case 4
                        Detec = CellToInt(dtFMEAElements.Rows(n).Item(rr))
                    Case 5
                        dataRPNd += " <set value='" & CellToInt(dtFMEAElements.Rows(n).Item(rr)) & "' />" & vbCrLf
                End Select
            Next
            ' The products come from the lookup display names. For example, Sev "8" and Occur "3"
            ' give 24. A blank Sev makes both products 0. All three ratings are reassigned on
            ' every row, because positions 2 to 4 are read each time.
            dataSevOccured += " <set value='" & sev * Occur & "' />" & vbCrLf
            dataSevRDetec += " <set value='" & sev * Detec & "' />" & vbCrLf
        Next

        dataHead += "</categories>" & vbCrLf
        dataSevOccured += "</dataset>" & vbCrLf
        dataSevRDetec += "</dataset>" & vbCrLf
        dataRPNd += "</dataset>" & vbCrLf

        xmlData.Append(dataHead)
        xmlData.Append(dataSevOccured)
        xmlData.Append(dataSevRDetec)
        xmlData.Append(dataRPNd)
        xmlData.Append("</graph>")
        ' Each page load replaces the previous chart data for this session.
        Session("FMEAChartXmlData") = xmlData.ToString

    End Sub

    ''' <summary>
    ''' Returns 0 for DBNull, a single space or any other non-numeric text. Numeric text is
    ''' converted with CInt, which rounds halves to even: "7" gives 7, "7.5" gives 8 and "6.5" gives
    ''' 6.
    ''' </summary>
    Private Function CellToInt(ByVal cell As Object) As Integer
        If IsNumeric(cell) Then Return CInt(cell)
        Return 0
    End Function

    Private Sub GenGraphContainer()


    End Sub

End Class
