' Copies a project's schedule tree from a source project to a target project in SmarTeam, and
' optionally shifts the planned dates by the working-day gap between the two project start dates.
' The constructor loads the extra field lists to copy. AddAsCopySchedule drives the run: it links
' the source project's users to the target, copies each top-level schedule, and calls
' Sub_Schedule_Create to copy every child task recursively. It then rebuilds task precedence rows
' using WBS codes and the pms_expand work table. Difference, ShiftingSchedule and RefPmsId are set
' during AddAsCopySchedule and then read by the recursive copy, so that call order is required.
Imports System.Xml
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList

Public Class WBSClass
    ''' <summary>
    ''' Session used for every object, metadata and SQL call. It is fixed at construction.
    ''' </summary>
    Dim SmSession As ISmSession
    Private TargetProject As ISmObject
    Private SourceProject As ISmObject
    ''' <summary>
    ''' Object id of the most recently inserted top-level schedule copy. Sub_Schedule_Create writes
    ''' it into CN_REF_PMS_ID of every task it creates, so it must be set before that method runs.
    ''' </summary>
    Private RefPmsId As Integer
    ''' <summary>
    ''' One more than the number of pms_expand rows for the current user and session. A value of 1
    ''' means the expansion produced no rows.
    ''' </summary>
    Dim MaxNum As Integer
    ''' <summary>
    ''' Reset to 0 for each top-level schedule and incremented once for each child task that
    ''' Sub_Schedule_Create copies.
    ''' </summary>
    Dim CurIdx As Integer

    ''' <summary>
    ''' Holds an STObject for every copy made, keyed by the source object's id. Adding the same
    ''' source object twice makes Collection.Add throw on the duplicate key.
    ''' </summary>
    Public ObjectCollection As Collection
    ''' <summary>
    ''' Extra field names copied onto every schedule and task copy. It stays Nothing when the
    ''' CopyFields configuration has no entry for the PMS class.
    ''' </summary>
    Dim PMSCollection As Collection
    ''' <summary>
    ''' Extra field names copied only onto task-class objects. It stays Nothing when no
    ''' configuration entry names the task class.
    ''' </summary>
    Dim TaskCollection As Collection

    ''' <summary>
    ''' Signed working-day offset from the source start to the target start, filled by
    ''' GetDifference.
    ''' </summary>
    Dim Difference As Single
    ''' <summary>
    ''' True when GetDifference found a non-zero offset. This makes both the top-level and the
    ''' recursive copy shift their dates instead of copying them.
    ''' </summary>
    Dim ShiftingSchedule As Boolean

    ''' <summary>
    ''' Stores the session and both projects, then builds PMSCollection and TaskCollection from the
    ''' CopyFields configuration element.
    ''' </summary>
    Sub New(ByRef _SmSession As ISmSession, ByRef _SourceProject As ISmObject, ByRef _TargetProject As ISmObject)
        ObjectCollection = New Collection
        SmSession = _SmSession
        SourceProject = _SourceProject
        TargetProject = _TargetProject

        ' Each child of this element is expected to have a ClassName element and a fields element
        ' whose children's texts are field names.
        Dim CopyFields As XmlElement = GetRealXML(SmSession, "CopyFields")

        For i As Integer = 0 To CopyFields.ChildNodes.Count - 1
            ' Entries are matched against the resolved class names. A later entry for the same
            ' class replaces the earlier list, because a new Collection is created each time.
            If CopyFields.ChildNodes.Item(i).Item("ClassName").InnerText = GetRealName(SmSession, "PMS_CLASS") Then
                PMSCollection = New Collection
                For j As Integer = 0 To CopyFields.ChildNodes.Item(i).Item("fields").ChildNodes.Count - 1
                    PMSCollection.Add(CopyFields.ChildNodes.Item(i).Item("fields").ChildNodes.Item(j).InnerText)
                Next
            End If
            If CopyFields.ChildNodes.Item(i).Item("ClassName").InnerText = GetRealName(SmSession, "TASK_CLASS") Then
                TaskCollection = New Collection
                For j As Integer = 0 To CopyFields.ChildNodes.Item(i).Item("fields").ChildNodes.Count - 1
                    TaskCollection.Add(CopyFields.ChildNodes.Item(i).Item("fields").ChildNodes.Item(j).InnerText)
                Next
            End If
        Next

    End Sub

    ''' <summary>
    ''' Computes the calendar-day gap between the two project start dates and removes the off_day
    ''' rows that fall in that span, giving a working-day offset. It returns True only when that
    ''' offset is non-zero. Example: a target starting 10 calendar days after the source, with 3 off
    ''' days between them, gives 10 - 3 = 7.
    ''' </summary>
    Function GetDifference(ByVal SourceProjectObject As Object, ByVal TargetProjectObject As Object, ByRef difference As Single) As Boolean

        ' ValueAsDate yields an OLE date number, so 0 means the start date is unset. If either
        ' project lacks a start date, the method returns False and leaves difference untouched.
        If TargetProjectObject.Data.ValueAsDate(GetRealName(SmSession, "PRJ_START")) > 0 And SourceProjectObject.Data.ValueAsDate(GetRealName(SmSession, "PRJ_START")) > 0 Then
            Dim end_date As Date = TargetProjectObject.Data.Value(GetRealName(SmSession, "PRJ_START"))
            Dim startdate As Date = SourceProjectObject.Data.Value(GetRealName(SmSession, "PRJ_START"))
            Dim dtSpan As TimeSpan = end_date.Subtract(startdate)
            ' TimeSpan.Days truncates toward zero, so any time-of-day part is dropped. The result
            ' is negative when the target starts before the source.
            difference = dtSpan.Days
            Dim wherestr As String = ""

            Dim query As ISmSimpleQuery
            query = SmSession.ObjectStore.NewSimpleQuery
            query.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct

            ' The date literal is built in the syntax of the database in use. Both bounds are
            ' inclusive, so off days on either start date are counted too.
            If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
                wherestr = " select count(DESCRIPTION) as COUNT from off_day where "
                ' When the target starts earlier, the bounds are swapped so the range still runs
                ' from the lower date to the higher one.
                If startdate > end_date Then
                    wherestr &= "off_day < = convert(datetime, '" & CStr(startdate.Year) & "-" & CStr(startdate.Month) & "-" & CStr(startdate.Day)
                    wherestr &= "', 120) and "
                    wherestr &= "off_day > = convert(datetime, '" & CStr(end_date.Year) & "-" & CStr(end_date.Month) & "-" & CStr(end_date.Day)
                    wherestr &= "', 120)"
                Else
                    wherestr &= "off_day > = convert(datetime, '" & CStr(startdate.Year) & "-" & CStr(startdate.Month) & "-" & CStr(startdate.Day)
                    wherestr &= "', 120) and "
                    wherestr &= "off_day < = convert(datetime, '" & CStr(end_date.Year) & "-" & CStr(end_date.Month) & "-" & CStr(end_date.Day)
                    wherestr &= "', 120)"
                End If


            ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then
                wherestr = " select count(DESCRIPTION) as COUNT from off_day where "
                If startdate > end_date Then
                    wherestr &= "off_day < = to_date('" & CStr(startdate.Year) & "-" & CStr(startdate.Month) & "-" & CStr(startdate.Day)
                    wherestr &= "', 'yyyy-MM-dd') and "
                    wherestr &= "off_day > = to_date('" & CStr(end_date.Year) & "-" & CStr(end_date.Month) & "-" & CStr(end_date.Day)
                    wherestr &= "', 'yyyy-MM-dd')"
                Else
                    wherestr &= "off_day > = to_date('" & CStr(startdate.Year) & "-" & CStr(startdate.Month) & "-" & CStr(startdate.Day)
                    wherestr &= "', 'yyyy-MM-dd') and "
                    wherestr &= "off_day < = to_date('" & CStr(end_date.Year) & "-" & CStr(end_date.Month) & "-" & CStr(end_date.Day)
                    wherestr &= "', 'yyyy-MM-dd')"
                End If

            End If
            query.SelectStatement = wherestr
            query.Run()
            ' The off-day count always moves the offset toward zero. For example, -10 calendar
            ' days with 2 off days becomes -8. COUNT(DESCRIPTION) skips rows whose DESCRIPTION is
            ' NULL.
            If query.QueryResult.RecordCount > 0 Then
                If difference > 0 Then
                    difference = difference - query.QueryResult.Value("COUNT", 0)
                ElseIf difference < 0 Then
                    difference = difference + query.QueryResult.Value("COUNT", 0)
                End If
            End If

            ' A gap made up only of off days cancels to 0 and is treated as no shift.
            If difference = 0 Then
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' Reads the Difference field, so GetDifference must have run first. A positive value moves the
    ''' start forward, and a negative one moves it back by the same number of working days. The date
    ''' routines count the day they start from as the first working day, hence Difference + 1.
    ''' </summary>
    Function ShiftSchedule(ByRef SrcObject As ISmObject, ByRef TgtObject As ISmObject) As Boolean

        If Difference > 0 Then
            ' With Difference = 7, GetEndDateAsDouble is asked for 8 working days counted from the
            ' source start.
            TgtObject.Data.ValueAsDate("CN_PLAN_START") = GetEndDateAsDouble(SmSession, 0, DateTime.FromOADate(SrcObject.Data.ValueAsDate("CN_PLAN_START")), Difference + 1)
            ' The end date is derived from the start just written, so this line must follow the
            ' start assignment. It uses the source CN_TERM, so the task keeps its length in
            ' working days.
            TgtObject.Data.ValueAsDate("CN_PLAN_END") = GetEndDateAsDouble(SmSession, 0, DateTime.FromOADate(TgtObject.Data.ValueAsDate("CN_PLAN_START")), SrcObject.Data.ValueAsDouble("CN_TERM"))

        Else
            ' This branch is reached with a negative Difference. For -4, the start is found 5
            ' working days back with GetStartDateAsDouble.
            TgtObject.Data.ValueAsDate("CN_PLAN_START") = GetStartDateAsDouble(SmSession, 0, DateTime.FromOADate(SrcObject.Data.ValueAsDate("CN_PLAN_START")), -1 * Difference + 1)
            TgtObject.Data.ValueAsDate("CN_PLAN_END") = GetEndDateAsDouble(SmSession, 0, DateTime.FromOADate(TgtObject.Data.ValueAsDate("CN_PLAN_START")), SrcObject.Data.ValueAsDouble("CN_TERM"))
        End If
    End Function
    ''' <summary>
    ''' Copies users, every top-level schedule of the source project and their task trees into the
    ''' target project, then recreates task precedence links. It returns 1 when a precedence pair
    ''' cannot be resolved to exactly two new tasks, and 0 otherwise.
    ''' </summary>
    Function AddAsCopySchedule() As Integer
        Dim strSql As String = ""
        Dim mybehavior As ISmBehavior

        Dim i As Integer
        Dim r As Integer
        Dim j As Integer = 0
        Dim LinkObject As ISmObject
        Dim DesktopObject As ISmObject

        mybehavior = SmSession.ObjectStore.DefaultBehavior.Clone
        ' Operations given this behavior answer yes to every confirmation, skip authorization
        ' checks and run no scripts. Every insert, update and link below uses it.
        mybehavior.ConfirmOperations = ConfirmOperationEnum.SmConfirmOperationYesToAll
        mybehavior.CheckLinksOnDelete = CheckLinksOnDeleteEnum.coDelFromAllMasters
        mybehavior.CheckAuthorization = False
        mybehavior.InvokeScripts = False

        Dim sq1 As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
        sq1.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct

        Dim sq2 As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
        sq2.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
        sq2.SelectMode = SelectModeEnum.SmSlctOnlyAtts

        Dim PRECTask As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
        PRECTask.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
        PRECTask.SelectMode = SelectModeEnum.SmSlctOnlyAtts

        'DEAL WITH USERS
        Dim ClassId As Object = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "USR_PRJ_REL")).ClassId
        Dim UsersClassId As Object = SmSession.MetaInfo.SmClassByName("Users").ClassId
        Dim mySmQueryDefinition As ISmQueryDefinition
        Dim myResultAttrs As ISmQueryResultAttributes
        Dim myQRoles As ISmQueryRoles
        ' The query retrieves the source project's users related through the USR_PRJ_REL link
        ' class, with the link's CN_LINK_TYPE attribute.
        mySmQueryDefinition = SourceProject.ObjectStore.NewQueryDefinition

        myResultAttrs = mySmQueryDefinition.Select
        myQRoles = mySmQueryDefinition.Roles
        myQRoles.Add(SmSession.MetaInfo.SmClassByName("Users").ClassId, "S")
        myQRoles.Add(ClassId, "L")
        myResultAttrs.Add("CN_LINK_TYPE", "S", False)

        Dim ParentLinks As ISmObjects
        ParentLinks = SourceProject.RetrieveRelations(mySmQueryDefinition)
        Dim targ As ISmObject
        For i = 0 To ParentLinks.Count - 1
            Try
                ' Each user is linked to the target project, and the new link's type is then set
                ' to the PMS engineer role, whatever role the user had on the source. An exception
                ' for one user is caught, and the loop moves on to the next user.
                targ = TargetProject.LinkOneLevelEx(ClassId, ParentLinks(i), Nothing, mybehavior)
                If Not targ Is Nothing Then
                    Dim lu As ISmLookUpObject = SmSession.ObjectStore.GetSmLookUpByUniqueName(targ.Attributes("CN_LINK_TYPE").ReferencedClassId, GetUserRole(UserRole.PMSEngineer))
                    targ.Data.Value("CN_LINK_TYPE") = lu.ID
                    targ.UpdateEx(mybehavior)
                End If

            Catch ex As Exception

            End Try
        Next


        Dim ParentClassId As Integer = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PRJ_LEAF_CLASS")).ClassId
        Dim ScheduleClassId As Integer = SmSession.MetaInfo.SmClassByName("Schedule").ClassId
        Dim TableName As String = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_PRJ_REL")).TableName
        ' Finds the PMS rows tied to the source project through the PMS_PRJ_REL link table,
        ' whichever side of the link holds the project. The newest revision comes first.
        strSql = "SELECT B.CLASS_ID, B.OBJECT_ID, B." & GetRealName(SmSession, "PMS_NAME") & ", b.revision"
        strSql &= " from " & TableName & " a, tn_pms b"
        strSql &= " where (a.class_id1 = b.class_id and a.object_id1 = b.object_id and a.object_id2 = " & SourceProject.ObjectId
        strSql &= ") or (a.class_id2 = b.class_id and a.object_id2 = b.object_id and a.object_id1 = " & SourceProject.ObjectId & ")"
        strSql &= " order by b.revision desc"
        sq2.SelectStatement = strSql
        sq2.Run()
        ' A source project with no linked schedule stops the whole copy before anything else is
        ' created.
        If sq2.QueryResult.RecordCount = 0 Then
            Throw New Exception("Can't get source schedule object.")
        End If

        Dim Curr_TgtScheduleObject As ISmObject

        For r = 0 To sq2.QueryResult.RecordCount - 1

            ' Despite its name, this variable holds the source schedule being copied.
            Curr_TgtScheduleObject = SmSession.ObjectStore.RetrieveObject(sq2.QueryResult.Value("CLASS_ID", r), sq2.QueryResult.Value("OBJECT_ID", r))
            If Curr_TgtScheduleObject Is Nothing Then
                Throw New Exception("Failed to create schedule info!")
            End If

            If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
                ' The get_expand_pms procedure is run for this schedule. The queries that follow
                ' read its result from pms_expand, keyed by the user id and session name.
                strSql = "exec get_expand_pms " & Curr_TgtScheduleObject.ObjectId & ","
                strSql &= SmSession.UserMetaInfo.UserId & ","
                strSql &= "'" & SmSession.SessionName & "'"
            ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then
                strSql = "call get_expand_pms (" & Curr_TgtScheduleObject.ObjectId & ","
                strSql &= SmSession.UserMetaInfo.UserId & ","
                strSql &= "'" & SmSession.SessionName & "')"
            End If

            Dim dd As Integer = CInt(SmSession.DatabaseConnection.ExecSQL3(strSql))
            SmSession.DatabaseConnection.TransactionCommit()

            strSql = "select count(*) from pms_expand"
            strSql &= " where current_id = " & SmSession.UserMetaInfo.UserId
            strSql &= " and session_name = '" & SmSession.SessionName & "'"
            sq1.QueryResult.Clear()
            sq1.SelectStatement = strSql
            sq1.Run()
            ' ValueByIndex(0, 0) is the single count value. For example, 5 expanded rows give
            ' MaxNum = 6.
            MaxNum = sq1.QueryResult.ValueByIndex(0, 0) + 1
            sq1.QueryResult.Clear()
            CurIdx = 0

            '---------------------------------------
            'Start creating new Tasks from scratch
            ' Create new object

            Dim SerialNumber As ISmSequence

            i = 0
            SerialNumber = SmSession.ObjectStore.Sequences.ItemByName(GetRealName(SmSession, "PMS_SEQUENCE"))

            ' The copy is created with the same class as the source schedule. Name, term and plan
            ' dates are copied, and the project id points at the target.
            Dim vWorkObj As ISmObject = SmSession.ObjectStore.NewObject(Curr_TgtScheduleObject.ClassId)
            vWorkObj.AddAllAttributes()
            vWorkObj.FillDefaults()

            'must have
            vWorkObj.Data.Value(GetRealName(SmSession, "PMS_NAME")) = Curr_TgtScheduleObject.Data.Value(GetRealName(SmSession, "PMS_NAME"))
            vWorkObj.Data.Value("CN_PROJECT_ID") = TargetProject.ObjectId
            ' The PMS_ID is drawn fresh from the global sequence rather than copied, so every copy
            ' gets its own number.
            vWorkObj.Data.ValueAsString(GetRealName(SmSession, "PMS_ID")) = SerialNumber.IncrementGlobal()
            vWorkObj.Data.Value("CN_TERM") = Curr_TgtScheduleObject.Data.Value("CN_TERM")
            vWorkObj.Data.Value("CN_PLAN_START") = Curr_TgtScheduleObject.Data.Value("CN_PLAN_START")
            vWorkObj.Data.Value("CN_PLAN_END") = Curr_TgtScheduleObject.Data.Value("CN_PLAN_END")


            If Not PMSCollection Is Nothing Then
                For a As Integer = 1 To PMSCollection.Count
                    vWorkObj.Data.Value(PMSCollection(a).ToString()) = Curr_TgtScheduleObject.Data.Value(PMSCollection(a).ToString())
                Next
            End If

            ' This sets Difference and ShiftingSchedule, which Sub_Schedule_Create later reads, so
            ' it must run before the recursive copy.
            ShiftingSchedule = GetDifference(SourceProject, TargetProject, Difference)

            If ShiftingSchedule = True Then

                ShiftSchedule(Curr_TgtScheduleObject, vWorkObj)

            End If
            '---------------------CreateNewObject 
            vWorkObj.InsertEx(mybehavior)

            ' The ObjectId is only available after InsertEx, so the map entry and the
            ' self-reference below have to come after the insert.
            ObjectCollection.Add(New STObject(vWorkObj.ClassId, vWorkObj.ObjectId, Curr_TgtScheduleObject.ObjectId), Curr_TgtScheduleObject.ObjectId)

            vWorkObj.Retrieve()
            ' A top-level schedule refers to itself in CN_REF_PMS_ID. RefPmsId then passes the
            ' same id down to every task copied beneath it.
            vWorkObj.Data.Value("CN_REF_PMS_ID") = vWorkObj.ObjectId
            vWorkObj.UpdateEx(mybehavior)

            RefPmsId = vWorkObj.ObjectId

            'Link the below object under the parent object.
            vWorkObj.AddToDesktopEx(TargetProject, j, mybehavior, LinkObject, DesktopObject)

            ' This Return leaves the whole method, not just the current schedule.
            If MaxNum = 1 Then
                Return 0
            End If
            dd = Sub_Schedule_Create(Curr_TgtScheduleObject, vWorkObj, Nothing, 0)

            ' Gathers the precedence rows whose task appears in the source expansion. The rows
            ' carry WBS codes rather than ids, so they can be matched to the copies, which keep
            ' the same codes.
            strSql = "select c.cn_wbs_code as task_wbs_code, "
            strSql += " d.cn_wbs_code as reltask_wbs_code, b.cn_relation"
            strSql += " from pms_expand a, pms_prectask b, tn_pms c, tn_pms d"
            strSql &= " where session_name = '" & SmSession.SessionName & "'"
            strSql += " and a.son_object_id = b.cn_task_id"
            strSql += " and b.cn_task_id = c.object_id"
            strSql += " and b.cn_reltask_id = d.object_id"
            sq1.SelectStatement = strSql
            sq1.Run()
            If sq1.QueryResult.RecordCount > 0 Then

                ' The new schedule tree is expanded so that its tasks can be found by WBS code in
                ' pms_expand.
                If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
                    strSql = "exec get_expand_pms " & vWorkObj.ObjectId & ","
                    strSql &= SmSession.UserMetaInfo.UserId & ","
                    strSql &= "'" & SmSession.SessionName & "'"
                ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then
                    strSql = "call get_expand_pms (" & vWorkObj.ObjectId & ","
                    strSql &= SmSession.UserMetaInfo.UserId & ","
                    strSql &= "'" & SmSession.SessionName & "')"
                End If
                dd = CInt(SmSession.DatabaseConnection.ExecSQL3(strSql))
                SmSession.DatabaseConnection.TransactionCommit()

                ' For each pair, the first half of the UNION ALL finds the task and the second
                ' half finds the related task. The insert takes row 0 as the task and row 1 as the
                ' related task.
                For i = 0 To sq1.QueryResult.RecordCount - 1
                    strSql = "select object_id from pms_expand a, tn_pms b"
                    strSql &= " where session_name = '" & SmSession.SessionName & "'"
                    strSql += " and a.son_object_id = b.object_id"
                    strSql += " and b.cn_wbs_code = '" & Convert.ToString(sq1.QueryResult.Value("TASK_WBS_CODE", i)).Replace("'", "''") & "'"
                    strSql += " union all"
                    strSql += " select object_id from pms_expand c, tn_pms d"
                    strSql &= " where session_name = '" & SmSession.SessionName & "'"
                    strSql += " and c.son_object_id = d.object_id"
                    strSql += " and d.cn_wbs_code = '" & Convert.ToString(sq1.QueryResult.Value("RELTASK_WBS_CODE", i)).Replace("'", "''") & "'"
                    PRECTask.SelectStatement = strSql
                    PRECTask.Run()
                    ' Any count other than two, such as a WBS code that is missing or duplicated,
                    ' ends the method with 1.
                    If PRECTask.QueryResult.RecordCount <> 2 Then
                        Return 1
                    End If
                    ' The relation text is copied from the source row, with single quotes doubled
                    ' for the SQL literal. Each insert is committed on its own.
                    strSql = "insert into pms_prectask ( CN_TASK_ID, CN_RELTASK_ID, CN_RELATION) values ( "
                    strSql &= " " & PRECTask.QueryResult.Value("object_id", 0) & ","
                    strSql &= " " & PRECTask.QueryResult.Value("OBJECT_ID", 1) & ","
                    strSql &= " '" & Convert.ToString(sq1.QueryResult.Value("CN_RELATION", i)).Replace("'", "''") & "')"
                    dd = CInt(SmSession.DatabaseConnection.ExecSQL3(strSql))
                    SmSession.DatabaseConnection.TransactionCommit()
                    PRECTask.QueryResult.Clear()
                Next
            End If
            ' Clears this user's and session's expansion rows before the next schedule is
            ' processed.
            strSql = "delete from pms_expand"
            strSql &= " where current_id = " & SmSession.UserMetaInfo.UserId
            strSql &= " and session_name = '" & SmSession.SessionName & "'"
            dd = CInt(SmSession.DatabaseConnection.ExecSQL3(strSql))
            SmSession.DatabaseConnection.TransactionCommit()
        Next
        Return 0

    End Function
    ''' <summary>
    ''' Recursively copies every task-class child of srcObject under desObject, depth first. It
    ''' copies fields, shifted or original plan dates, the extra configured fields and task users.
    ''' It relies on ShiftingSchedule, Difference and RefPmsId already being set by
    ''' AddAsCopySchedule.
    ''' </summary>
    Function Sub_Schedule_Create(ByVal srcObject As Object, ByVal desObject As Object, ByVal equ_no As String, ByVal dpLinkId As Integer) As Integer
        Dim i As Integer
        Dim mybehavior As ISmBehavior
        Dim vNewWorkObj As ISmObject
        Dim Curr_TgtScheduleObject As ISmObject
        Dim ChildResult As Integer

        Dim mySmQueryDefinition As ISmQueryDefinition
        Dim myResultAttrs As ISmQueryResultAttributes
        Dim myQRoles As ISmQueryRoles

        ' Despite its name, ScheduleClassId holds the task class id. It serves both as the
        ' child-class filter and as the test for the task-only fields below.
        Dim ScheduleClassId As Integer = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "TASK_CLASS")).ClassId
        Dim j As Integer = 0
        Dim SerialNumber As ISmSequence

        mybehavior = SmSession.ObjectStore.DefaultBehavior.Clone
        mybehavior.ConfirmOperations = ConfirmOperationEnum.SmConfirmOperationYesToAll
        mybehavior.CheckLinksOnDelete = CheckLinksOnDeleteEnum.coDelFromAllMasters
        mybehavior.CheckAuthorization = False
        mybehavior.InvokeScripts = False

        mySmQueryDefinition = SmSession.ObjectStore.NewQueryDefinition
        myResultAttrs = mySmQueryDefinition.Select
        myQRoles = mySmQueryDefinition.Roles

        Dim DefaultRoleType As Integer = 0
        myQRoles.Add(ScheduleClassId, "S")
        ' Link class id 0 is passed as the link role, with the child class as the "S" role.
        myQRoles.Add(DefaultRoleType, "L")
        myResultAttrs.Add("OBJECT_ID", "S", False)
        myResultAttrs.Add("CLASS_ID", "S", False)

        Dim Objects As ISmObjects = srcObject.RetrieveChildren(mySmQueryDefinition)
        If Objects.Count > 0 Then

            desObject.Data.Value("CN_IS_LEAF") = False
            desObject.UpdateEx(mybehavior)

            For i = 0 To Objects.Count - 1

                CurIdx += 1
                Curr_TgtScheduleObject = SmSession.ObjectStore.RetrieveObject(Objects(i).ClassId, Objects(i).ObjectId)

                vNewWorkObj = SmSession.ObjectStore.NewObject(Curr_TgtScheduleObject.ClassId)
                vNewWorkObj.AddAllAttributes()
                vNewWorkObj.FillDefaults()

                SerialNumber = SmSession.ObjectStore.Sequences.ItemByName(GetRealName(SmSession, "PMS_SEQUENCE"))

                'must have
                vNewWorkObj.Data.Value(GetRealName(SmSession, "PMS_NAME")) = Curr_TgtScheduleObject.Data.Value(GetRealName(SmSession, "PMS_NAME"))
                vNewWorkObj.Data.Value("CN_WBS_CODE") = Curr_TgtScheduleObject.Data.Value("CN_WBS_CODE")
                vNewWorkObj.Data.Value("CN_WEIGHT") = Curr_TgtScheduleObject.Data.Value("CN_WEIGHT")
                vNewWorkObj.Data.Value("CN_TERM") = Curr_TgtScheduleObject.Data.Value("CN_TERM")


                ' The shift uses the source task's own start date and term, so every task moves by
                ' the same working-day offset.
                If ShiftingSchedule = True Then
                    ShiftSchedule(Curr_TgtScheduleObject, vNewWorkObj)
                Else
                    vNewWorkObj.Data.Value("CN_PLAN_START") = Curr_TgtScheduleObject.Data.Value("CN_PLAN_START")
                    vNewWorkObj.Data.Value("CN_PLAN_END") = Curr_TgtScheduleObject.Data.Value("CN_PLAN_END")
                End If

                vNewWorkObj.Data.Value("CN_COST") = Curr_TgtScheduleObject.Data.Value("CN_COST")
                vNewWorkObj.Data.Value("CN_BUDGET") = Curr_TgtScheduleObject.Data.Value("CN_BUDGET")
                vNewWorkObj.Data.Value("CN_LABOR_COST") = Curr_TgtScheduleObject.Data.Value("CN_LABOR_COST")
                ' Additional cost and cost type are copied only onto task-class objects.
                If vNewWorkObj.ClassId = ScheduleClassId Then
                    vNewWorkObj.Data.Value("CN_ADDITIONAL_COST") = Curr_TgtScheduleObject.Data.Value("CN_ADDITIONAL_COST")
                    vNewWorkObj.Data.Value("CN_COST_TYPE") = Curr_TgtScheduleObject.Data.Value("CN_COST_TYPE")
                End If

                vNewWorkObj.Data.Value("CN_PROJECT_ID") = TargetProject.ObjectId
                vNewWorkObj.Data.Value("CN_REF_PMS_ID") = RefPmsId
                vNewWorkObj.Data.Value("CN_IS_LEAF") = True

                If Not PMSCollection Is Nothing Then
                    For k As Integer = 1 To PMSCollection.Count
                        vNewWorkObj.Data.Value(PMSCollection(k).ToString()) = Curr_TgtScheduleObject.Data.Value(PMSCollection(k).ToString())
                    Next
                End If
                If Curr_TgtScheduleObject.ClassId = ScheduleClassId Then
                    If Not TaskCollection Is Nothing Then
                        Dim ss As Boolean
                        For m As Integer = 1 To TaskCollection.Count
                            ' A configured field is copied only when the source object has that
                            ' attribute, so a configuration naming an absent field is skipped.
                            ss = Not Curr_TgtScheduleObject.Attributes(TaskCollection(m).ToString()) Is Nothing
                            If ss = True Then
                                vNewWorkObj.Data.Value(TaskCollection(m).ToString()) = Curr_TgtScheduleObject.Data.Value(TaskCollection(m).ToString())
                            End If
                        Next
                    End If
                End If

                ' The new PMS_ID comes from the global sequence just before insert. The source's
                ' PMS_ID is never reused.
                vNewWorkObj.Data.ValueAsString(GetRealName(SmSession, "PMS_ID")) = SerialNumber.IncrementGlobal()
                vNewWorkObj.InsertEx(mybehavior)
                ' The source id is the key here too, so a task reachable twice in the tree makes
                ' Add throw.
                ObjectCollection.Add(New STObject(vNewWorkObj.ClassId, vNewWorkObj.ObjectId, Curr_TgtScheduleObject.ObjectId), Curr_TgtScheduleObject.ObjectId)

                ' The copy is linked under desObject, which is the parent copy, so the tree shape
                ' of the source is rebuilt.
                vNewWorkObj.LinkToParentEx(j, desObject, Nothing, mybehavior)

                'delivery
                Dim sq As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
                sq.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
                ' The source task's user assignments are copied with one INSERT ... SELECT. The
                ' new task id replaces CN_TASK_ID, and the other columns are copied as they are.
                ' Tasks with no assignments skip the insert.
                sq.SelectStatement = "SELECT CN_RELUSER_ID FROM PMS_TASKUSER A WHERE A.CN_TASK_ID = " & Curr_TgtScheduleObject.ObjectId
                sq.Run()
                If sq.QueryResult.RecordCount > 0 Then
                    SmSession.DatabaseConnection.ExecSQL("INSERT INTO PMS_TASKUSER SELECT " & vNewWorkObj.ObjectId.ToString() & " as CN_TASK_ID, CN_RELUSER_ID, CN_PRATE, CN_DELEGATE FROM PMS_TASKUSER WHERE CN_TASK_ID = " & Curr_TgtScheduleObject.ObjectId)
                End If

                '---------------------------------------

                ChildResult = Sub_Schedule_Create(Curr_TgtScheduleObject, vNewWorkObj, equ_no, dpLinkId)

            Next
        End If
    End Function

End Class
