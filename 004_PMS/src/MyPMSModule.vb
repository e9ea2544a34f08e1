' Pushes a task's changed planned dates forward onto its dependent tasks, checks a task's proposed
' dates against its predecessors, and provides page alert, translation and authorization helpers
' for SmarTeam objects. PropergationTreeAdd finds links where the changed task is the related
' task, moves each dependent's dates by the link's relation type (FS, FF, SS or SF) and saves it.
' It then appends a JavaScript array entry to a shared StringBuilder, calls
' PMS.PMSModule.PropagationWeb, and recurses on that dependent so the change ripples down the
' chain. The StringBuilder and UpdateCounter are passed ByRef through every level, so entries are
' indexed in sequence across the whole recursion. CheckPrecValidation reads the same link table in
' the other direction and only returns messages, changing no data.
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList

Imports System.Text
Imports System.Web.UI

Public Module MyPMSModule
    Public Const NLSLoc As String = "Ds.Bpc.NLS.Controls.SmartProject"
    'Error Codes
    Public Const ERR_NONE As Integer = 0
    Public Const ERR_GEN As Integer = 1

#Region "Start End Date Prop"

    ''' <summary>
    ''' The function's own return value is never assigned, so it returns 0. Results come back
    ''' through sb, UpdateCounter and the saved objects. Dates are only ever moved later, never
    ''' earlier.
    ''' </summary>
    Public Function PropergationTreeAdd(ByRef SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal SimpleQuery As ISmSimpleQuery, ByVal ProjectID As Integer, ByVal ChangedObject As ISmObject, ByRef Behavior As ISmBehavior, ByRef sb As StringBuilder, ByRef UpdateCounter As Integer) As Integer
        Dim i As Integer
        Dim sSelect As Object
        Dim SmObject As ISmObject
        Dim CurrDate, ToDate, HoldDate As Date
        Dim iPredType As String
        Dim FromDateValue, ToDateValue As Double

        ' Both dates are read as OLE Automation doubles. FS and FF compare against the changed
        ' task's end, while SS and SF compare against its start.
        FromDateValue = ChangedObject.Data.ValueAsDate("CN_PLAN_START")
        ToDateValue = ChangedObject.Data.ValueAsDate("CN_PLAN_END")

        SimpleQuery = SmSession.ObjectStore.NewSimpleQuery()
        SimpleQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
        sSelect = "select P.CLASS_ID, P.OBJECT_ID, P.CN_PLAN_START, P.CN_PLAN_END, PT.CN_RELATION "
        sSelect = sSelect & " from PMS_PRECTASK PT, TN_PMS P "
        ' Rows whose CN_RELTASK_ID is the changed object are the tasks that depend on it. The join
        ' with TN_PMS supplies their class, id, current dates and relation type.
        sSelect = sSelect & " WHERE P.OBJECT_ID = PT.CN_TASK_ID AND CN_RELTASK_ID = '" & ChangedObject.ObjectId & "'"
        SimpleQuery.SelectStatement = sSelect
        Call SimpleQuery.Run()
        sSelect = ""
        ' Zero rows ends this level. Recursion only happens inside a branch that changed a date,
        ' so a dependent that already meets its constraint stops the ripple along that path.
        For i = 0 To SimpleQuery.QueryResult.RecordCount - 1
            SmObject = SmSession.ObjectStore.RetrieveObject(SimpleQuery.QueryResult.ValueAsInteger("CLASS_ID", i), SimpleQuery.QueryResult.ValueAsInteger("OBJECT_ID", i))
            ' Throwing here abandons the remaining rows, but dependents already saved by UpdateEx
            ' stay saved.
            If SmObject Is Nothing Then Throw New Exception("Can't retrieve object.")
            iPredType = SimpleQuery.QueryResult.ValueAsString("CN_RELATION", i)
            Select Case iPredType
                ' Finish to Start means the dependent must start at least one day after this task
                ' ends. Example: this task ends on day 10 and the dependent starts on day 10. Day
                ' 11 > day 10, so the start becomes day 11. A dependent starting on day 12 is left
                ' alone.
                Case "FS" ''Finish to Start
                    If (DateAdd(DateInterval.Day, 1, Date.FromOADate(ToDateValue)) > Date.FromOADate(SmObject.Data.ValueAsDate("CN_PLAN_START"))) Then
                        SmObject.Data.ValueAsDate("CN_PLAN_START") = DateAdd(DateInterval.Day, 1, Date.FromOADate(ToDateValue)).ToOADate
                        ' The start must be written first, because it is read back here to compute
                        ' the end from CN_TERM through GetEndDateAsDouble.
                        SmObject.Data.ValueAsDate("CN_PLAN_END") = GetEndDateAsDouble(SmSession, ProjectID, Date.FromOADate(SmObject.Data.ValueAsDate("CN_PLAN_START")), SmObject.Data.Value("CN_TERM"))
                        ' The end was already computed with the original term, so a term of 0 is
                        ' stored as 1 only after that calculation.
                        If SmObject.Data.Value("CN_TERM") = 0 Then SmObject.Data.Value("CN_TERM") = 1
                        ' The object is saved before its values are read back for the script
                        ' output, so the output reflects what was stored.
                        SmObject.UpdateEx(Behavior)

                        HoldDate = Date.FromOADate(SmObject.Data.ValueAsDate("CN_PLAN_START"))
                        ' Only the year, month and day of each date reach the output, so any time
                        ' of day is dropped.
                        CurrDate = New Date(HoldDate.Year, HoldDate.Month, HoldDate.Day)

                        ToDate = Date.FromOADate(SmObject.Data.ValueAsDate("CN_PLAN_END"))

                        ' Adds the statement arrPrecInfo[n] = new Array(objectId, term,
                        ' 'yyyy-mm-dd', 'yyyy-mm-dd'). Right("0" & x, 2) pads to two digits: month
                        ' 3 gives "03", and 12 gives "012", which becomes "12".
                        sb = sb.Append("arrPrecInfo[" & UpdateCounter & "] = new Array(" & SmObject.ObjectId & "," & SmObject.Data.Value("CN_TERM") & ",'" & CurrDate.Year & "-" & Right("0" & CurrDate.Month, 2) & "-" & Right("0" & CurrDate.Day, 2) & "','" & ToDate.Year & "-" & Right("0" & ToDate.Month, 2) & "-" & Right("0" & ToDate.Day, 2) & "');")
                        ' The shared counter advances so the next entry, at whatever depth it is
                        ' written, gets the next index.
                        UpdateCounter = UpdateCounter + 1
                        ' PropagationWeb receives the same sb and counter. Because it runs before
                        ' the recursion, its entries come before those of deeper dependents.
                        PMS.PMSModule.PropagationWeb(SmSession, SmObject, SmObject.ClassId, sb, UpdateCounter)
                        ' The updated dependent becomes the changed object, so its new dates drive
                        ' its own dependents.
                        PMS.MyPMSModule.PropergationTreeAdd(SmSession, SimpleQuery, ProjectID, SmObject, Behavior, sb, UpdateCounter)
                    End If

                ' Finish to Finish sets the dependent's end equal to this task's end, with no
                ' one-day gap. The start is then worked back from the end and CN_TERM through
                ' GetStartDateAsDouble.
                Case "FF" ''Finish to Finish
                    If (Date.FromOADate(ToDateValue) > Date.FromOADate(SmObject.Data.ValueAsDate("CN_PLAN_END"))) Then
                        SmObject.Data.ValueAsDate("CN_PLAN_END") = Date.FromOADate(ToDateValue).ToOADate
                        SmObject.Data.ValueAsDate("CN_PLAN_START") = GetStartDateAsDouble(SmSession, ProjectID, Date.FromOADate(SmObject.Data.ValueAsDate("CN_PLAN_END")), SmObject.Data.Value("CN_TERM"))
                        If SmObject.Data.Value("CN_TERM") = 0 Then SmObject.Data.Value("CN_TERM") = 1
                        SmObject.UpdateEx(Behavior)

                        HoldDate = Date.FromOADate(SmObject.Data.ValueAsDate("CN_PLAN_START"))
                        CurrDate = New Date(HoldDate.Year, HoldDate.Month, HoldDate.Day)

                        ToDate = Date.FromOADate(SmObject.Data.ValueAsDate("CN_PLAN_END"))

                        sb = sb.Append("arrPrecInfo[" & UpdateCounter & "] = new Array(" & SmObject.ObjectId & "," & SmObject.Data.Value("CN_TERM") & ",'" & CurrDate.Year & "-" & Right("0" & CurrDate.Month, 2) & "-" & Right("0" & CurrDate.Day, 2) & "','" & ToDate.Year & "-" & Right("0" & ToDate.Month, 2) & "-" & Right("0" & ToDate.Day, 2) & "');")
                        UpdateCounter = UpdateCounter + 1
                        PMS.PMSModule.PropagationWeb(SmSession, SmObject, SmObject.ClassId, sb, UpdateCounter)
                        PMS.MyPMSModule.PropergationTreeAdd(SmSession, SimpleQuery, ProjectID, SmObject, Behavior, sb, UpdateCounter)
                    End If

                ' Start to Start raises the dependent's start to this task's start, then
                ' recomputes its end forward.
                Case "SS" ''Start to Start
                    If (Date.FromOADate(FromDateValue) > Date.FromOADate(SmObject.Data.ValueAsDate("CN_PLAN_START"))) Then
                        SmObject.Data.ValueAsDate("CN_PLAN_START") = Date.FromOADate(FromDateValue).ToOADate
                        SmObject.Data.ValueAsDate("CN_PLAN_END") = GetEndDateAsDouble(SmSession, ProjectID, Date.FromOADate(SmObject.Data.ValueAsDate("CN_PLAN_START")), SmObject.Data.Value("CN_TERM"))
                        If SmObject.Data.Value("CN_TERM") = 0 Then SmObject.Data.Value("CN_TERM") = 1
                        SmObject.UpdateEx(Behavior)

                        HoldDate = Date.FromOADate(SmObject.Data.ValueAsDate("CN_PLAN_START"))
                        CurrDate = New Date(HoldDate.Year, HoldDate.Month, HoldDate.Day)

                        ToDate = Date.FromOADate(SmObject.Data.ValueAsDate("CN_PLAN_END"))

                        sb = sb.Append("arrPrecInfo[" & UpdateCounter & "] = new Array(" & SmObject.ObjectId & "," & SmObject.Data.Value("CN_TERM") & ",'" & CurrDate.Year & "-" & Right("0" & CurrDate.Month, 2) & "-" & Right("0" & CurrDate.Day, 2) & "','" & ToDate.Year & "-" & Right("0" & ToDate.Month, 2) & "-" & Right("0" & ToDate.Day, 2) & "');")
                        UpdateCounter = UpdateCounter + 1
                        PMS.PMSModule.PropagationWeb(SmSession, SmObject, SmObject.ClassId, sb, UpdateCounter)
                        PMS.MyPMSModule.PropergationTreeAdd(SmSession, SimpleQuery, ProjectID, SmObject, Behavior, sb, UpdateCounter)
                    End If

                ' Start to Finish raises the dependent's end to this task's start, then recomputes
                ' its start backward.
                Case "SF" ''Start to Finish
                    If (Date.FromOADate(FromDateValue) > Date.FromOADate(SmObject.Data.ValueAsDate("CN_PLAN_END"))) Then
                        SmObject.Data.ValueAsDate("CN_PLAN_END") = Date.FromOADate(FromDateValue).ToOADate
                        SmObject.Data.ValueAsDate("CN_PLAN_START") = GetStartDateAsDouble(SmSession, ProjectID, Date.FromOADate(SmObject.Data.ValueAsDate("CN_PLAN_END")), SmObject.Data.Value("CN_TERM"))
                        If SmObject.Data.Value("CN_TERM") = 0 Then SmObject.Data.Value("CN_TERM") = 1
                        SmObject.UpdateEx(Behavior)

                        HoldDate = Date.FromOADate(SmObject.Data.ValueAsDate("CN_PLAN_START"))
                        CurrDate = New Date(HoldDate.Year, HoldDate.Month, HoldDate.Day)

                        ToDate = Date.FromOADate(SmObject.Data.ValueAsDate("CN_PLAN_END"))

                        sb = sb.Append("arrPrecInfo[" & UpdateCounter & "] = new Array(" & SmObject.ObjectId & "," & SmObject.Data.Value("CN_TERM") & ",'" & CurrDate.Year & "-" & Right("0" & CurrDate.Month, 2) & "-" & Right("0" & CurrDate.Day, 2) & "','" & ToDate.Year & "-" & Right("0" & ToDate.Month, 2) & "-" & Right("0" & ToDate.Day, 2) & "');")
                        UpdateCounter = UpdateCounter + 1
                        PMS.PMSModule.PropagationWeb(SmSession, SmObject, SmObject.ClassId, sb, UpdateCounter)
                        PMS.MyPMSModule.PropergationTreeAdd(SmSession, SimpleQuery, ProjectID, SmObject, Behavior, sb, UpdateCounter)
                    End If
            End Select
        Next
    End Function

    ''' <summary>
    ''' Here the query selects predecessors: links whose CN_TASK_ID is this task, joined on
    ''' CN_RELTASK_ID. An empty string means no link is violated. Otherwise one sentence is added
    ''' per violated link, with no separator between sentences.
    ''' </summary>
    Function CheckPrecValidation(ByRef SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal SmObject As ISmObject, ByVal ChengedStartDate As Date, ByVal ChengedEndDate As Date) As String

        '' gets the Precedencces of the specific task and check if changing of date will rise up a problem
        Dim SimpleQuery As ISmSimpleQuery
        Dim sSelect As Object
        Dim iRowCounter As Integer
        Dim iPredType As String
        Dim CurrEnd, CurrStart As Date

        SimpleQuery = SmSession.ObjectStore.NewSimpleQuery()
        SimpleQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
        sSelect = "select P.CN_WBS_CODE, P.CN_PLAN_START, P.CN_PLAN_END, PT.CN_RELATION "
        sSelect = sSelect & "from PMS_PRECTASK PT, TN_PMS P WHERE P.OBJECT_ID = PT.CN_RELTASK_ID"
        sSelect = sSelect & " AND CN_TASK_ID = '" & SmObject.ObjectId & "'"
        SimpleQuery.SelectStatement = sSelect
        Call SimpleQuery.Run()
        CheckPrecValidation = ""
        If SimpleQuery.QueryResult.RecordCount > 0 Then
            For iRowCounter = 0 To SimpleQuery.QueryResult.RecordCount - 1
                CurrStart = Date.FromOADate(SimpleQuery.QueryResult.ValueAsDate("CN_PLAN_START", iRowCounter))
                ' The predecessor dates are truncated to whole days, but the proposed dates are
                ' compared as passed. Example: predecessor ends on day 10 and the proposed start
                ' is day 11 at midnight. Day 11 > day 11 is false, so FS passes.
                CurrStart = New Date(CurrStart.Year, CurrStart.Month, CurrStart.Day)
                CurrEnd = Date.FromOADate(SimpleQuery.QueryResult.ValueAsDate("CN_PLAN_END", iRowCounter))
                CurrEnd = New Date(CurrEnd.Year, CurrEnd.Month, CurrEnd.Day)
                iPredType = SimpleQuery.QueryResult.ValueAsString("CN_RELATION", iRowCounter)
                Select Case iPredType
                    Case "FS" ''Finish to Start
                        ' This mirrors the FS propagation rule: the start must be at least the day
                        ' after the predecessor's end.
                        If DateAdd(DateInterval.Day, 1, CurrEnd) > ChengedStartDate Then
                            CheckPrecValidation = CheckPrecValidation & "Start Date cannot be earlier than End Date(" & CurrEnd & ") of Releated Task (" & SimpleQuery.QueryResult.ValueAsString("CN_WBS_CODE", iRowCounter) & ")."
                        End If
                    Case "FF" ''Finish to Finish
                        ' For FF the proposed end may equal the predecessor's end, but it may not
                        ' be earlier.
                        If CurrEnd > ChengedEndDate Then
                            CheckPrecValidation = CheckPrecValidation & "End Date of Task cannot be earlier than End Date(" & CurrEnd & ") of Related Task (" & SimpleQuery.QueryResult.ValueAsString("CN_WBS_CODE", iRowCounter) & ")."
                        End If
                    Case "SS" ''Start to Start
                        If CurrStart > ChengedStartDate Then
                            CheckPrecValidation = CheckPrecValidation & "Start Date of Task cannot be earlier than Start Date (" & CurrStart & ") of Releated Task (" & SimpleQuery.QueryResult.ValueAsString("CN_WBS_CODE", iRowCounter) & ")."
                        End If
                    Case "SF" ''Start to Finish
                        ' For SF the proposed end may not be earlier than the predecessor's start.
                        If CurrStart > ChengedEndDate Then
                            CheckPrecValidation = CheckPrecValidation & "End Date of Task cannot be earlier than Start Date (" & CurrStart & ") of Related Task (" & SimpleQuery.QueryResult.ValueAsString("CN_WBS_CODE", iRowCounter) & ")."
                        End If
                End Select
            Next
        End If
    End Function

#End Region

    Public Function SmartProjectGetTranslatedMessage(ByVal nls As SmarTeam.Std.Foundation.NlsUtility, ByVal key As String, ByVal defaultStr As String) As String
        ' The key is looked up under the module's NLSLoc location, with defaultStr passed along.
        Return SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage(NLSLoc, key, defaultStr)
    End Function

    ''' <summary>
    ''' Writes a script block that shows the exception message in an alert. When bIsNewWindow is
    ''' set, it closes the window. Otherwise it closes a dialog-opened window
    ''' (window.dialogArguments) or goes back in history. The message is then written to the Windows
    ''' Application event log.
    ''' </summary>
    Public Sub SmShowAlert(ByVal cPage As Page, ByVal ex As Exception, Optional ByVal bIsNewWindow As Boolean = False)
        Dim Rstr As String
        Dim EL As EventLog
        ' Line breaks become the \n escape and single quotes are removed, so the message stays
        ' inside the single-quoted JavaScript literal that wraps it.
        Rstr = Replace(ex.Message, vbCrLf, "\n")
        Rstr = Replace(Rstr, "'", "")
        If bIsNewWindow = True Then
            cPage.Response.Write("<script language='javascript'>alert('" & Rstr & "');window.close();</script>")
        Else
            cPage.Response.Write("<script language='javascript'>alert('" & Rstr & "');if(window.dialogArguments) {window.close();}else{history.back();}</script>")
        End If

        ' The log uses source "Application" on the local machine ("."). The Finally releases the
        ' log even if WriteEntry throws.
        EL = New EventLog("Application", ".", "Application")
        Try
            EL.WriteEntry(ex.Message.ToString())
        Finally
            EL.Dispose()
        End Try
    End Sub

    Public Function CheckAuthorization(ByRef SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal SmObject As ISmObject, ByVal OperationID As Integer) As Boolean

        '--------------------------------------------------------------------------------------- 
        '	Function Name:      CheckAuthorization			
        '	Descirption:        Check if current user authorized for the given operation 
        '	Input Parameters:   Operation ID (based on ISmUserMetaInfo object) 
        '	Returned value:     True if authorized; False otherwise			
        ' ****************************************************************************
        Return SmSession.UserMetaInfo.OperationAllowedForObject(SmObject, OperationID, False)

    End Function

    ''' <summary>
    ''' Returns False only when the object has the configured division attribute, its value is above
    ''' 0, and the lookup's name differs from the user's USER_DIVISION. Every other case returns
    ''' True, including no configured name, a missing attribute or a value of 0.
    ''' </summary>
    Public Function CheckDevisionAuthorization(ByRef SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal SmObject As ISmObject) As Boolean

        Dim DivisionName As String
        Dim CurrentUser As ISmObject
        ' If GetRealName returns Nothing, every check is skipped and access is granted.
        DivisionName = GetRealName(SmSession, "DivisionName")
        If Not DivisionName Is Nothing Then
            If Not SmObject.Attributes.Item(DivisionName) Is Nothing Then
                CurrentUser = SmSession.UserMetaInfo.User
                ' A value of 0 or below counts as no division assigned, so no comparison is made.
                If (SmObject.Data.Value(DivisionName) > 0) Then
                    ' The division id is resolved through the attribute's referenced lookup class,
                    ' and that entry's Name is compared with the user's USER_DIVISION text.
                    If Not (SmSession.ObjectStore.GetSmLookUp(SmObject.Attributes.Item(DivisionName).ReferencedClassId, SmObject.Data.Value(DivisionName)).Name = CurrentUser.Data.Value("USER_DIVISION")) Then
                        Return False
                    End If
                End If
            End If
        End If
        Return True

    End Function
End Module
