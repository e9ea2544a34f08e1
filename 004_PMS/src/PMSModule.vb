' Shared helper routines for a project-management add-in that runs against a SmarTeam session.
' They read class names and flags from the "Ds.Bpc.SmartProject.config" configuration set, check
' group membership with raw SQL, and compute durations and end dates through the database
' functions get_duration, get_end_date and GET_START_DATE. Propagation2 and PropagationWeb roll
' task dates, progress and cost up the task tree in a fixed order. They call pms_tree_imp, update
' each parent level from the lowest up, and may copy phase dates to the schedule. They then push
' values to objects linked by "PMS Dependent Of" and finally clear the session's temporary rows
' with Remove_Temp_Record. Most SQL is built twice, once for Microsoft SQL Server and once for
' Oracle, and the module-level MyNlsUtility is passed to every translated error message.
Option Strict Off
Imports System
Imports System.IO
Imports System.Xml
Imports System.collections
Imports Smarteam.std.Foundation
Imports Smarteam.Std.Foundation.Specialized
Imports SmarTeam.Std.SystemConfiguration.Service.Client
Imports SystemConfiguration = SmarTeam.Std.SystemConfiguration.Service.Client
Imports System.Text


Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmUtil
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList

Public Module PMSModule


    ' This is a global NLS utility object            
    Public MyNlsUtility = New NlsUtility()

    ''' <summary>
    ''' Never returns False. The five listed codes each throw an exception whose text is the
    ''' translated message followed by " : " and the code, so 1006 ends in " : 1006". Any other
    ''' code, including 0, falls through the Select and returns True. Callers therefore get True or
    ''' an exception, never a False result.
    ''' </summary>
    Public Function DisplayErrors(ByVal ErrorCode As Integer) As Boolean
        Select Case ErrorCode
            ' 1002 – It is failed to get license.                                              
            Case 1002
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLLICENSE1", "It is failed to get license.") & " : " & ErrorCode)
                ' 1003 – License Expired                                                         
            Case 1003
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLLICENSE2", "License Expired.") & " : " & ErrorCode)
                ' 1006 – License limit exceeded                                                    
            Case 1006
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLLICENSE3", "License limit exceeded.") & " : " & ErrorCode)
                ' 1008 – License not available                                                  
            Case 1008
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLLICENSE4", "License not available.") & " : " & ErrorCode)
                ' 2000 – License invalid arguments                                                    
            Case 2000
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLLICENSE5", "License invalid arguments.") & " : " & ErrorCode)
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Maps the three UserRole values to fixed display text. Any other value matches no Case and
    ''' reaches End Function, so the String result is Nothing; callers that concatenate or compare
    ''' the result must allow for that.
    ''' </summary>
    Public Function GetUserRole(ByVal Code As UserRole) As String
        Select Case Code
            Case UserRole.ProjectManager
                Return "Project Manager"
            Case UserRole.ProjectLeader
                Return "Project Leader"
            Case UserRole.PMSEngineer
                Return "PMS Engineer"
        End Select

    End Function

    ''' <summary>
    ''' Some classes have fixed names and others are read from the configuration set, so the leaf,
    ''' document and the three relation classes can be renamed per site without changing this code.
    ''' The session is used only for those configuration lookups. A code not listed returns Nothing,
    ''' and a configured key whose value is "." also comes back as Nothing through ReadConfig.
    ''' </summary>
    Public Function GetClassName(ByVal SmSession As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal ClassCode As Classes) As String
        Select Case ClassCode
            Case Classes.Project
                Return "Projects"
            Case Classes.ProjectGroup
                Return "Project Group"
            Case Classes.ProjectLeaf
                Return GetRealName(SmSession, "PRJ_LEAF_CLASS")
            Case Classes.Users
                Return "Users"
            Case Classes.Document
                Return GetRealName(SmSession, "DOC_CLASS")
            Case Classes.PMS
                Return "PMS"
            Case Classes.Schedule
                Return "Schedule"
            Case Classes.Task
                Return "Task"
            Case Classes.EBOM
                Return "EBOM"
            Case Classes.FlowProcess
                Return "Flow Process"
            Case Classes.PMSProjectRel
                Return "PMS Projects Relation"
            Case Classes.UsersProject
                Return GetRealName(SmSession, "USR_PRJ_REL")
            Case Classes.PMSDocument
                Return GetRealName(SmSession, "PMS_DOC_REL")
            Case Classes.DocumentProject
                Return GetRealName(SmSession, "DOC_PRJ_REL")
        End Select
    End Function

    Public Function GetRealXML(ByVal SmSession As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal Key As String) As System.Xml.XmlElement
        Dim oConfiguration As ConfigurationHelper
        oConfiguration = New ConfigurationHelper
        Dim userId As String = SmSession.USID
        Dim siteId As String = SmSession.Database.SiteId
        Dim applicationName As String = SmSession.ApplicationName
        Dim databaseUri As String = "smarteam://" + SmSession.Database.Identifier
        Return oConfiguration.Create(userId, siteId, applicationName, databaseUri, "")("Ds.Bpc.SmartProject.config", Key)
    End Function

    ''' <summary>
    ''' Shortcut to ReadConfig on the fixed configuration set. Every configurable class name,
    ''' relation name and the SCH_UPDATE flag in this module is read through it, so its Nothing
    ''' result for a "." entry reaches all of them.
    ''' </summary>
    Public Function GetRealName(ByVal SmSession As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal Key As String) As String
        Return ReadConfig(SmSession, "Ds.Bpc.SmartProject.config", Key)
    End Function

    Public Function ReadConfig(ByRef session As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal ConfigurationSetUri As String, ByVal Key As String) As String
        ' Create a new configuration helper
        Dim helper = New ConfigurationHelper
        Dim XMLElemValueString As String
        Dim userId As String = session.USID
        Dim siteId As String = session.Database.SiteId
        Dim applicationName As String = session.ApplicationName
        Dim databaseUri As String = "smarteam://" + session.Database.Identifier

        ' Create receives the session's user, site, application and database URI with an empty
        ' last argument. Its result is then indexed with the set URI and key, and the value is
        ' assigned to a String.
        XMLElemValueString = helper.Create(userId, siteId, applicationName, databaseUri, "")(ConfigurationSetUri, Key)

        ' A stored value of exactly "." is returned as Nothing. Callers such as Propagation2 test
        ' Is Nothing on the result, so a "." entry takes the same path as an absent value in their
        ' checks.
        If XMLElemValueString = "." Then
            Return Nothing
        Else
            Return XMLElemValueString
        End If
    End Function

    ''' <summary>
    ''' The parameter is the SmSession type rather than ISmSession as in the other helpers. The
    ''' function name is used as a local: it first holds the current value and is then overwritten
    ''' by whatever IncrementValue returns. Both values are stored in the String return type, so
    ''' numeric results are converted to text.
    ''' </summary>
    Public Function CreateSequence(ByVal SmSession As Smarteam.Std.Interop.SmarTeam.SmApplic.SmSession, ByVal SequenceName As String) As String

        Dim SmSeq As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmSequence
        SmSeq = Nothing
        ' Retrieve the sequence object
        SmSeq = SmSession.ObjectStore.Sequences.ItemByName(SequenceName)
        ' Get current value
        CreateSequence = SmSeq.GetCurrentValue()
        ' Increment sequence value
        CreateSequence = SmSeq.IncrementValue(CreateSequence, True)
        SmSeq = Nothing
        Return CreateSequence

    End Function

    ''' <summary>
    ''' Counts rows in the relation table named by PMS_PRJ_REL that join the given project leaf
    ''' object to any object of the Schedule class. It returns True when at least one such row
    ''' exists. The table and both class ids are resolved from metadata on every call.
    ''' </summary>
    Public Function IsLinkWithSchedule(ByRef smSession As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal ProjectObjectId As Long) As Boolean

        Dim Projecttable As String
        Dim Str As String = ""
        Dim LeafClassId As Integer
        Dim ScheduleClassId As Integer
        Dim sq As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery

        ' The relation class name comes from configuration and only its physical table name is
        ' used in the SQL. The Schedule class is looked up by its literal name, not through
        ' configuration.
        Projecttable = smSession.MetaInfo.SmClassByName(GetRealName(smSession, "PMS_PRJ_REL")).TableName
        sq = smSession.ObjectStore.NewSimpleQuery
        sq.RunQueryMode = Smarteam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.SmConnectionAndStruct
        LeafClassId = smSession.MetaInfo.SmClassByName(GetRealName(smSession, "PRJ_LEAF_CLASS")).ClassId
        ScheduleClassId = smSession.MetaInfo.SmClassByName("Schedule").ClassId

        Str = " select count(*) as LINKED_SCHEDULE from " & Projecttable
        ' A row matches in either orientation: the project on side 2 with a schedule on side 1, or
        ' the project on side 1 with a schedule on side 2. For example, class_id1 set to the
        ' Schedule class id and object_id2 set to ProjectObjectId matches the first group.
        Str = Str & " where (class_id2 = " & LeafClassId & " and object_id2 = " & ProjectObjectId & " and class_id1 = " & ScheduleClassId
        Str = Str & ") or (class_id1 = " & LeafClassId & " and object_id1 = " & ProjectObjectId & " and class_id2 = " & ScheduleClassId & ")"
        sq.SelectStatement = Str
        sq.Run()
        ' The count is read from row 0 of the single aggregate row, and any value above zero
        ' counts as linked.
        If sq.QueryResult.Value("LINKED_SCHEDULE", 0) > 0 Then
            ' Scdule linked with this project
            Return True
        Else
            Return False
        End If
    End Function

    ' IsLastRevision function
    ' 1. Retrieve last revision object of rPMSObject
    ' 2. If CN_OBJ_ID = current object ID, it is current revison, exit with result = 0
    ' 3. Else current revision not Last. see messages list and logic diagram to understand more.
    Public Function IsLastRevision(ByRef smSession As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal rPMSObject As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmObject, ByVal rFunctionName As String) As Integer
        ' Returns 1 when the last revision visible under SmRevisionFilterAccessibleForUser is a
        ' different object from rPMSObject. It returns 0 when it is the same object, and throws a
        ' translated "Can't retrieve object." when no such revision is returned. The comparison
        ' uses ObjectId only.
        Dim cObject As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmObject

        cObject = rPMSObject.RetrieveLastRevisionObject(Smarteam.Std.Interop.SmarTeam.SmApplic.RevisionFilterEnum.SmRevisionFilterAccessibleForUser)
        If cObject Is Nothing Then
            ' Can't retrieve last revision object
            Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "COMMON.MSG1", "Can't retrieve object."))
        Else
            ' A newer accessible revision gives a different ObjectId, so the passed object is not
            ' the latest one the user can reach.
            If cObject.ObjectId <> rPMSObject.ObjectId Then
                Return 1
            End If
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Joins user_group to auth_groups on the group object id and looks for the current user in the
    ''' group whose name is literally 'Project Creator'. The name must match exactly as stored, and
    ''' any returned row makes the result True. The query result is cleared before the function
    ''' returns.
    ''' </summary>
    Public Function IsLoginUserProjectCreator(ByRef SmSession As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmSession) As Boolean
        Dim s As String = ""
        Dim smSq As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
        smSq.RunQueryMode = Smarteam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.SmConnectionAndStruct
        s = "select 1 as Member from user_group a, auth_groups b"
        s = s & " Where a.grp_object_id = b.object_id"
        s = s & " and a.usr_object_id = " & SmSession.UserMetaInfo.UserId
        s = s & " and b.Group_name = 'Project Creator'"
        smSq.SelectStatement = s
        smSq.Run()

        If smSq.QueryResult.RecordCount = 0 Then
            IsLoginUserProjectCreator = False
        Else
            IsLoginUserProjectCreator = True
        End If
        smSq.QueryResult.Clear()
    End Function

    ''' <summary>
    ''' Unlike IsLoginUserProjectCreator, this check uses a group object id written into the SQL and
    ''' does not look at group names. Membership in the group whose object id is 1 makes the result
    ''' True.
    ''' </summary>
    Public Function IsLoginUserAdmin(ByRef SmSession As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmSession) As Boolean
        Dim s As String = ""
        Dim smSq As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
        smSq.RunQueryMode = Smarteam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.SmConnectionAndStruct
        s = "Select 1 as Admin from user_group"
        s = s & " where usr_object_id = " & SmSession.UserMetaInfo.UserId
        s = s & " and grp_object_id = 1"
        smSq.SelectStatement = s
        smSq.Run()

        If smSq.QueryResult.RecordCount > 0 Then
            IsLoginUserAdmin = True
        Else
            IsLoginUserAdmin = False
        End If
        smSq.QueryResult.Clear()
        s = ""
        smSq = Nothing
    End Function

    ''' <summary>
    ''' Walks every descendant of SingleObject depth-first through RetrieveChildren. It approves
    ''' each child for which the APPROVE operation is allowed, passing TaskRecord, and then recurses
    ''' into that child. It recurses whether or not the child was approved. The result is never
    ''' assigned, so the Integer return is always 0. Behavior is only passed down the recursion.
    ''' </summary>
    Public Function Setting_WF_LC(ByRef SmSession As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByRef SingleObject As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmObject, ByRef Behavior As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmBehavior, ByRef SessionUtil As Smarteam.Std.Interop.SmarTeam.SmUtil.ISmSessionUtil, ByRef TaskRecord As Smarteam.Std.Interop.SmarTeam.SmRecList.ISmRecord) As Integer
        Dim MyOperation As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmOperation
        Dim ChildrenOfTask As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmObjects
        Dim TaskObject As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmObject

        Dim i As Integer

        ChildrenOfTask = SingleObject.RetrieveChildren(Nothing)

        ' An object with no children ends that branch of the recursion through Exit Function.
        If ChildrenOfTask.Count > 0 Then
            For i = 0 To ChildrenOfTask.Count - 1
                TaskObject = ChildrenOfTask(i)
                If Not TaskObject Is Nothing Then
                    ' The APPROVE operation is looked up per child because operation sets belong
                    ' to the child's class. A tree that mixes classes gets each child's own
                    ' operation.
                    MyOperation = SmSession.MetaInfo.OperationsForClass(TaskObject.ClassId, False).ItemByName("APPROVE")
                    If SessionUtil.OperationAllowedOnObject(TaskObject, MyOperation, False) Then
                        SessionUtil.Approve(TaskObject, TaskRecord, False)
                    End If
                End If
                ' The recursive call comes after the approval attempt, so each object is handled
                ' before its own children, top-down through the tree.
                Setting_WF_LC(SmSession, TaskObject, Behavior, SessionUtil, TaskRecord)
            Next i
        Else
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Deletes this session's rows from pms_expand and tn_pms_imp. It is called at the end of both
    ''' propagation routines to clear the rows that the level query read. Each delete is committed
    ''' only when ExecSQL3 reports SmOperationSuccess, and a failed first delete does not stop the
    ''' second.
    ''' </summary>
    Public Sub Remove_Temp_Record(ByRef SmSession As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmSession)
        Dim s As String = ""
        Dim rtn As Smarteam.Std.Interop.SmarTeam.SmApplic.DatabaseOperationResultEnum

        ' Single quotes in the session name are doubled before it is embedded, so a session name
        ' ab'c becomes the literal 'ab''c'.
        s = "delete from pms_expand where session_name = '" & Replace(SmSession.SessionName, "'", "''") & "'"
        rtn = SmSession.DatabaseConnection.ExecSQL3(s)
        If rtn = DatabaseOperationResultEnum.SmOperationSuccess Then
            SmSession.DatabaseConnection.TransactionCommit()
        End If

        s = "delete from tn_pms_imp where session_name = '" & Replace(SmSession.SessionName, "'", "''") & "'"
        rtn = SmSession.DatabaseConnection.ExecSQL3(s)
        If rtn = DatabaseOperationResultEnum.SmOperationSuccess Then
            SmSession.DatabaseConnection.TransactionCommit()
        End If
    End Sub

    ''' <summary>
    ''' Recomputes a task's cost and saves it. For each user row in pms_taskuser the labor cost
    ''' grows by duration × CN_PROGRESS × CN_PRATE × CN_DAILY_RATE / 10000. CN_COST is then
    ''' CN_LABOR_COST plus CN_ADDITIONAL_COST, with the additional cost clamped at zero. With no
    ''' user rows, or a missing result date, the stored labor cost is kept and only CN_COST is
    ''' recalculated.
    ''' </summary>
    Public Sub Update_Cost(ByRef SmSession As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByRef SmObject As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmObject)
        Dim UpdateBeh As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmBehavior
        Dim MyField As Smarteam.Std.Interop.SmarTeam.SmRecList.SmRecord
        Dim s As String = ""
        Dim MyOD As Object
        Dim i As Integer

        Dim sq As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
        sq.RunQueryMode = Smarteam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.SmConnectionAndStruct

        ' The two branches differ only in string concatenation, + on SQL Server and || on Oracle.
        ' Any other database type throws before a query runs. Of the selected columns, only
        ' CN_PRATE and CN_DAILY_RATE are read below.
        If SmSession.Database.DatabaseType = Smarteam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeMSSQLServer Then
            s = "select a.cn_reluser_id, 'L' + b.login login ,b.first_name, b.last_name, b.user_title, b.user_division, b.cn_daily_rate, a.cn_prate, a.cn_delegate"
            s = s & " from pms_taskuser a, users b"
            s = s & " where cn_task_id = " & SmObject.ObjectId
            s = s & " and a.cn_reluser_id = b.object_id"
        ElseIf SmSession.Database.DatabaseType = Smarteam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeOracle Then
            s = "select a.cn_reluser_id, 'L' || b.login login ,b.first_name, b.last_name, b.user_title, b.user_division, b.cn_daily_rate, a.cn_prate, a.cn_delegate"
            s = s & " from pms_taskuser a, users b"
            s = s & " where cn_task_id = " & SmObject.ObjectId
            s = s & " and a.cn_reluser_id = b.object_id"
        Else
            Throw New Exception("SmartProject supports Oracle ans MS SQL Server only")
        End If

        sq.SelectStatement = s
        sq.Run()
        If sq.QueryResult.RecordCount > 0 Then
            ' The empty Then branch leaves CN_LABOR_COST untouched when either result date is
            ' missing. Or is used rather than OrElse, so both values are read.
            If SmObject.Data.ValueAsString("CN_RESULT_END") Is Nothing Or SmObject.Data.ValueAsString("CN_RESULT_START") Is Nothing Then
            Else
                ' The dates are held as OLE automation numbers and converted with Date.FromOADate.
                ' GetDuration then asks the database's get_duration function for the working
                ' duration of this task, and the result is stored once and reused for every user
                ' row.
                MyOD = GetDuration(SmSession, SmObject.ObjectId, Date.FromOADate(SmObject.Data.ValueAsDate("CN_RESULT_START")), Date.FromOADate(SmObject.Data.ValueAsDate("CN_RESULT_END")))
                ' Resetting to 0 before the loop keeps repeated calls from adding onto an earlier
                ' total.
                SmObject.Data.Value("CN_LABOR_COST") = 0
                For i = 0 To sq.QueryResult.RecordCount - 1
                    If Not IsDBNull(SmObject.Data.Value("CN_PROGRESS")) Then
                        MyField = SmObject.Data
                        ' Worked example: a duration of 10, progress 50, rate 100 and daily rate
                        ' 200 add 10 × 50 × 100 × 200 / 10000 = 1000. The rate values come back as
                        ' strings and are converted at run time under Option Strict Off, so a
                        ' non-numeric value throws. Progress belongs to the task, so a DBNull
                        ' progress skips every row.
                        MyField.Value("CN_LABOR_COST") += MyOD * SmObject.Data.Value("CN_PROGRESS") * sq.QueryResult.ValueAsString("CN_PRATE", i) * sq.QueryResult.ValueAsString("CN_DAILY_RATE", i) / 10000
                    End If
                Next i
            End If
        End If
        sq.QueryResult.Clear()
        sq = Nothing
        s = ""
        ' A negative additional cost is written back as 0 before it is summed.
        If SmObject.Data.Value("CN_ADDITIONAL_COST") < 0 Then
            SmObject.Data.Value("CN_ADDITIONAL_COST") = 0
        End If
        ' This sum runs even when the labor cost was not recomputed above. CN_COST therefore
        ' always reflects the stored labor cost plus the clamped additional cost.
        SmObject.Data.Value("CN_COST") = SmObject.Data.Value("CN_LABOR_COST") + SmObject.Data.Value("CN_ADDITIONAL_COST")

        ' The settings go on a Clone of the store's default behavior, not on DefaultBehavior
        ' itself. The save skips authorization checks and scripts and answers confirmations with
        ' YesToAll.
        UpdateBeh = SmSession.ObjectStore.DefaultBehavior.Clone
        UpdateBeh.CheckAuthorization = False
        UpdateBeh.ConfirmOperations = Smarteam.Std.Interop.SmarTeam.SmApplic.ConfirmOperationEnum.SmConfirmOperationYesToAll
        UpdateBeh.InvokeScripts = False

        SmObject.UpdateEx(UpdateBeh)

    End Sub

    ''' <summary>
    ''' Rolls values up from CurObject to the top of its tree. It calls pms_tree_imp, reads the
    ''' session's ancestor rows ordered by level, and overwrites each parent with aggregates of its
    ''' pms_tree children. It may then copy phase dates to tn_schedule and push values to "PMS
    ''' Dependent Of" objects before clearing temporary rows. It returns 1 when no rows were
    ''' produced and 0 after a full run.
    ''' </summary>
    Public Function Propagation2(ByRef SmSession As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal CurObject As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmObject, ByVal TaskClassId As Integer) As Integer
        Dim sql As String = True
        Dim rtn As Smarteam.Std.Interop.SmarTeam.SmApplic.DatabaseOperationResultEnum

        Dim sqlquery As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery()
        sqlquery.RunQueryMode = Smarteam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.SmConnectionAndStruct
        sqlquery.SelectMode = Smarteam.Std.Interop.SmarTeam.SmApplic.SelectModeEnum.SmSlctOnlyAtts

        Dim subsqlquery As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery()
        subsqlquery.RunQueryMode = Smarteam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.SmConnectionAndStruct
        subsqlquery.SelectMode = Smarteam.Std.Interop.SmarTeam.SmApplic.SelectModeEnum.SmSlctOnlyAtts

        Dim behavior As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmBehavior
        behavior = SmSession.ObjectStore.DefaultBehavior.Clone()
        behavior.ConfirmOperations = Smarteam.Std.Interop.SmarTeam.SmApplic.ConfirmOperationEnum.SmConfirmOperationYesToAll
        behavior.CheckAuthorization = False
        behavior.InvokeScripts = False

        Dim PMSClassName As String
        Dim PMSTable As String
        ' Parent updates target the table of the class configured under PMS_CLASS. The level query
        ' and the schedule phase step name tn_pms directly.
        PMSClassName = GetRealName(SmSession, "PMS_CLASS")
        PMSTable = SmSession.MetaInfo.SmClassByName(PMSClassName).TableName

        ' pms_tree_imp gets the task id, the current user id and the quoted session name. The next
        ' query reads tn_pms_imp rows filtered by that same session name and user id, so this call
        ' must run first.
        If SmSession.Database.DatabaseType = Smarteam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeMSSQLServer Then
            sql = "exec pms_tree_imp " & CurObject.ObjectId & "," & SmSession.UserMetaInfo.UserId & ",'" & Replace(SmSession.SessionName, "'", "''") & "'"
        ElseIf SmSession.Database.DatabaseType = Smarteam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeOracle Then
            sql = "call pms_tree_imp (" & CurObject.ObjectId & "," & SmSession.UserMetaInfo.UserId & ",'" & Replace(SmSession.SessionName, "'", "''") & "')"
        End If
        rtn = SmSession.DatabaseConnection.ExecSQL3(sql)
        ' The commit runs whatever ExecSQL3 returned, because rtn is not checked.
        SmSession.DatabaseConnection.TransactionCommit()

        ' Both branches build identical SQL. Rows come back ordered by ilevel, and the loop
        ' updates them in that order. The code treats the last row as the top of the chain, which
        ' is later checked for the Schedule class, and the next-to-last row as the task directly
        ' beneath it.
        If SmSession.Database.DatabaseType = Smarteam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeMSSQLServer Then
            sql = "select a.ilevel as lvl,b.class_id as class_id , "
            sql = sql & " a.par_object_id as par_object_id , b.cn_wbs_code as cn_wbs_code, "
            sql = sql & " b.cn_project_id as cn_project_id "
            sql = sql & " from tn_pms_imp a, tn_pms b "
            sql = sql & " where SESSION_NAME = '" & Replace(SmSession.SessionName, "'", "''") & "'"
            sql = sql & " and user_id = " & SmSession.UserMetaInfo.UserId
            sql = sql & " and a.par_object_id = b.object_id "
            sql = sql & " order by lvl"
        ElseIf SmSession.Database.DatabaseType = Smarteam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeOracle Then
            sql = "select a.ilevel as lvl,b.class_id as class_id , "
            sql = sql & " a.par_object_id as par_object_id , b.cn_wbs_code as cn_wbs_code, "
            sql = sql & " b.cn_project_id as cn_project_id "
            sql = sql & " from tn_pms_imp a, tn_pms b "
            sql = sql & " where SESSION_NAME = '" & Replace(SmSession.SessionName, "'", "''") & "'"
            sql = sql & " and user_id = " & SmSession.UserMetaInfo.UserId
            sql = sql & " and a.par_object_id = b.object_id "
            sql = sql & " order by lvl"
        End If

        sqlquery.SelectStatement = sql
        sqlquery.Run()

        ' With no rows the function returns 1 at once, without the schedule step and without
        ' calling Remove_Temp_Record.
        If sqlquery.QueryResult.RecordCount < 1 Then
            Return 1
        Else
            Dim i As Integer ' muc 0, 1 , 2 ...
            Dim oThisObject As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmObject

            Dim ObjectId As Long

            'For loop ascended order first start from level 0
            For i = 0 To sqlquery.QueryResult.RecordCount - 1
                If SmSession.Database.DatabaseType = Smarteam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeMSSQLServer Then
                    Dim DBOwner As String
                    ' SQL Server requires a scalar user function to be called with its owner
                    ' prefix, so the owner from GetDBOwner is put in front of get_duration. It is
                    ' queried again on every loop iteration through subsqlquery.
                    DBOwner = GetDBOwner(subsqlquery) & ".get_duration"
                    ' The parent gets the earliest start and latest end of its children for both
                    ' plan and result dates. It also gets a term from get_duration over the
                    ' planned span, a weighted progress, and summed cost and budget. Example:
                    ' children with weight 60 at progress 50 and weight 40 at progress 100 give
                    ' round(30 + 40) = 70.
                    sql = "Update " & PMSTable
                    sql = sql & " set " & PMSTable & ".cn_plan_start = x.cn_plan_start,"
                    sql = sql & " " & PMSTable & ".cn_plan_end = x.cn_plan_end,"
                    sql = sql & " " & PMSTable & ".cn_result_start = x.cn_result_start,"
                    sql = sql & " " & PMSTable & ".cn_result_end = x.cn_result_end,"
                    sql = sql & " " & PMSTable & ".cn_term = x.cn_term,"
                    sql = sql & " " & PMSTable & ".cn_progress = x.cn_progress,"
                    sql = sql & " " & PMSTable & ".CN_COST = x.CN_COST,"
                    sql = sql & " " & PMSTable & ".CN_BUDGET = x.CN_BUDGET"
                    sql = sql & " from (select min(cn_plan_start) cn_plan_start,"
                    sql = sql & " max(cn_plan_end) cn_plan_end,"
                    sql = sql & " min(cn_result_start) cn_result_start,"
                    sql = sql & " max(cn_result_end) cn_result_end,"
                    sql = sql & " " & DBOwner & " ( max(b.cn_project_id) , min(cn_plan_start), max(cn_plan_end) ) CN_TERM,"
                    sql = sql & " round(Sum(cn_weight * cn_progress / 100), 0) cn_progress,"
                    sql = sql & " Sum(CN_COST) CN_COST,"
                    sql = sql & " Sum(CN_BUDGET) as CN_BUDGET"
                    sql = sql & " from pms_tree a, " & PMSTable & " b"
                    sql = sql & " where a.son_object_id = b.object_id"
                    sql = sql & " and par_object_id = " & sqlquery.QueryResult.Value("PAR_OBJECT_ID", i) & ") x"
                    sql = sql & " Where " & PMSTable & ".object_id = " & sqlquery.QueryResult.Value("PAR_OBJECT_ID", i)
                ElseIf SmSession.Database.DatabaseType = Smarteam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeOracle Then

                    'Update value cost, budge, progress for parent task
                    sql = "Update " & PMSTable
                    ' Oracle sets the eight columns together from one correlated subquery,
                    ' producing the same values as the SQL Server UPDATE ... FROM form.
                    sql = sql & " set (cn_plan_start, cn_plan_end, cn_result_start, cn_result_end, cn_term, cn_progress, CN_COST, CN_BUDGET) ="
                    sql = sql & " (select min(cn_plan_start), max(cn_plan_end), min(cn_result_start), max(cn_result_end),"
                    sql = sql & " get_duration ( max(b.cn_project_id) , min(cn_plan_start), max(cn_plan_end) ),"
                    sql = sql & " round(Sum(cn_weight * cn_progress / 100), 0),"
                    sql = sql & " Sum(CN_COST), Sum(CN_BUDGET)"
                    sql = sql & " from pms_tree a, " & PMSTable & " b"
                    sql = sql & " where a.son_object_id = b.object_id"
                    sql = sql & " and par_object_id = " & sqlquery.QueryResult.Value("PAR_OBJECT_ID", i) & ")"
                    sql = sql & " where " & PMSTable & ".object_id = " & sqlquery.QueryResult.Value("PAR_OBJECT_ID", i)
                End If

                ' Each level is committed on its own before the next one. A higher parent's
                ' aggregate therefore reads the children values that the lower levels have just
                ' written.
                rtn = SmSession.DatabaseConnection.ExecSQL3(sql)
                SmSession.DatabaseConnection.TransactionCommit()

                'Get parent task object and return value of start date and end date parent object
                oThisObject = SmSession.ObjectStore.RetrieveObject(sqlquery.QueryResult.Value("CLASS_ID", i), sqlquery.QueryResult.Value("PAR_OBJECT_ID", i))
                If oThisObject Is Nothing Then
                    Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "COMMON.MSG1", "Can't retrieve object."))
                End If

                ' The next-to-last row's object is kept as the source of the phase dates copied to
                ' the schedule below.
                If i = sqlquery.QueryResult.RecordCount - 2 Then
                    ObjectId = oThisObject.ObjectId
                End If
            Next i

            Dim SCH_UPDATE As String
            SCH_UPDATE = GetRealName(SmSession, "SCH_UPDATE")

            ' The schedule phase update runs only when SCH_UPDATE is set and equals one of the
            ' three literal spellings "True", "TRUE" or "true". A value such as "tRue", or a "."
            ' entry read as Nothing, skips to the dependent-link step.
            If Not SCH_UPDATE Is Nothing Then ' for compatibility with the old version
                If SCH_UPDATE = "True" Or SCH_UPDATE = "TRUE" Or SCH_UPDATE = "true" Then
                    Dim phase As String
                    ' The WBS code of the next-to-last row picks the phase columns; a task right
                    ' under the schedule is its own phase. Code 1 gives "pl", so the update writes
                    ' cn_plan_pl_s, cn_plan_pl_e, cn_actual_pl_s and cn_actual_pl_e, and code 3
                    ' gives "pd". CInt throws when the code is not numeric.
                    If sqlquery.QueryResult.RecordCount = 1 Then ObjectId = CurObject.ObjectId
                    Select Case CInt(If(sqlquery.QueryResult.RecordCount > 1, sqlquery.QueryResult.Value("CN_WBS_CODE", sqlquery.QueryResult.RecordCount - 2), CurObject.Data.Value("CN_WBS_CODE"))) - 1
                        Case 0 '1st Phase
                            phase = "pl"
                        Case 1 '2nd Phase
                            phase = "cd"
                        Case 2 '3rd Phase
                            phase = "pd"
                        Case 3 '4th Phase
                            phase = "pa"
                        Case 4 '5th Phase
                            phase = "pe"
                        Case 5 '6th Phase
                            phase = "pp"
                        Case Else
                            ' Codes outside 1 to 6 skip the schedule phase update and continue
                            ' with the dependent-link update and Remove_Temp_Record.
                            GoTo skipphase
                    End Select

                    ' The tn_schedule row named by the last row's PAR_OBJECT_ID receives the four
                    ' plan and actual dates of the tn_pms row with ObjectId. For example, phase
                    ' "cd" writes cn_plan_cd_s, cn_plan_cd_e, cn_actual_cd_s and cn_actual_cd_e.
                    If SmSession.Database.DatabaseType = Smarteam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeMSSQLServer Then
                        sql = "update tn_schedule set"
                        sql = sql & " cn_plan_" & phase & "_s = x.cn_plan_start,"
                        sql = sql & " cn_plan_" & phase & "_e = x.cn_plan_end,"
                        sql = sql & " cn_actual_" & phase & "_s = x.cn_result_start,"
                        sql = sql & " cn_actual_" & phase & "_e = x.cn_result_end"
                        sql = sql & " from ( select cn_plan_start, cn_plan_end, cn_result_start, cn_result_end"
                        sql = sql & " from tn_pms where object_id = " & ObjectId & ") x"
                        sql = sql & " where object_id = " & sqlquery.QueryResult.Value("PAR_OBJECT_ID", sqlquery.QueryResult.RecordCount - 1)
                    ElseIf SmSession.Database.DatabaseType = Smarteam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeOracle Then
                        sql = "update tn_schedule set"
                        sql = sql & " (cn_plan_" & phase & "_s,"
                        sql = sql & " cn_plan_" & phase & "_e,"
                        sql = sql & " cn_actual_" & phase & "_s,"
                        sql = sql & " cn_actual_" & phase & "_e)"
                        sql = sql & " = ( select cn_plan_start, cn_plan_end, cn_result_start, cn_result_end"
                        sql = sql & " from tn_pms where object_id = " & ObjectId & ")"
                        sql = sql & " where object_id = " & sqlquery.QueryResult.Value("PAR_OBJECT_ID", sqlquery.QueryResult.RecordCount - 1)
                    End If
                    ' Like the level updates, this statement is committed without checking rtn.
                    rtn = SmSession.DatabaseConnection.ExecSQL3(sql)
                    SmSession.DatabaseConnection.TransactionCommit()
                End If
            End If

' Reached by falling through after the phase update, when SCH_UPDATE is off, or from Case Else for
' a WBS code outside 1 to 6.
skipphase:
            'Mark End of Project
            'Linking task 99 is called Schedule is end of project
            oThisObject = SmSession.ObjectStore.RetrieveObject(sqlquery.QueryResult.Value("CLASS_ID", sqlquery.QueryResult.RecordCount - 1), sqlquery.QueryResult.Value("PAR_OBJECT_ID", sqlquery.QueryResult.RecordCount - 1))
            If oThisObject Is Nothing Then
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "COMMON.MSG1", "Can't retrieve object."))
            End If

            ' The level query is released here, after its last use, and the variable is then
            ' reused for the link query.
            sqlquery.QueryResult.Clear()
            sqlquery = Nothing
            ' The dependent-link update applies only when the top object is of the Schedule class.
            ' If the "PMS Dependent Of" class is missing in that case, an untranslated exception
            ' is thrown.
            If oThisObject.ClassId = SmSession.MetaInfo.SmClassByName("Schedule").ClassId Then
                Dim LinkToSchedule As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmClass
                Dim LinkTable As String
                Dim LinkToScheduleObject As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmObject

                LinkToSchedule = SmSession.MetaInfo.SmClassByName("PMS Dependent Of")
                If Not LinkToSchedule Is Nothing Then
                    LinkTable = LinkToSchedule.TableName
                    sqlquery = SmSession.ObjectStore.NewSimpleQuery
                    sqlquery.RunQueryMode = Smarteam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.SmConnectionAndStruct
                    ' The query selects the links whose side 2 is the schedule object. The objects
                    ' on side 1 of those links are the ones updated below.
                    sql = "SELECT CLASS_ID1, OBJECT_ID1, CN_WEIGHT" & " FROM " & LinkTable
                    sql = sql & " WHERE CLASS_ID = " & SmSession.MetaInfo.SmClassByName("PMS Dependent Of").ClassId
                    sql = sql & " AND ((OBJECT_ID2 = " & oThisObject.ObjectId & " AND CLASS_ID2 = " & oThisObject.ClassId & "))"
                    sqlquery.QueryResult.Clear()
                    sqlquery.SelectStatement = sql
                    sqlquery.Run()

                    For i = 0 To sqlquery.QueryResult.RecordCount - 1
                        LinkToScheduleObject = SmSession.ObjectStore.RetrieveObject(CType(sqlquery.QueryResult.ValueAsInteger("CLASS_ID1", i), Short), sqlquery.QueryResult.ValueAsInteger("OBJECT_ID1", i))

                        If LinkToScheduleObject Is Nothing Then
                            Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "COMMON.MSG1", "Can't retrieve object."))
                        End If
                        ' The schedule's cost is split evenly across all links. A schedule cost of
                        ' 900 with three links gives each linked object 300. Progress, result
                        ' dates and term are copied unchanged.
                        LinkToScheduleObject.Data.Value("CN_COST") = oThisObject.Data.Value("CN_COST") / sqlquery.QueryResult.RecordCount
                        LinkToScheduleObject.Data.Value("CN_PROGRESS") = oThisObject.Data.Value("CN_PROGRESS")
                        LinkToScheduleObject.Data.Value("CN_RESULT_START") = oThisObject.Data.Value("CN_RESULT_START")
                        LinkToScheduleObject.Data.Value("CN_RESULT_END") = oThisObject.Data.Value("CN_RESULT_END")
                        LinkToScheduleObject.Data.Value("CN_TERM") = oThisObject.Data.Value("CN_TERM")

                        ' Unlike the SQL updates above, these saves run with scripts enabled. Once
                        ' the flag is set to True it stays True for the rest of the loop.
                        behavior.InvokeScripts = True

                        LinkToScheduleObject.UpdateEx(behavior)

                    Next
                Else
                    Throw New Exception("Your system has not 'PMS Dependent Of' Link. Ask to system adninistrator.")
                End If
            End If
            ' Temporary rows are removed only when execution reaches this point. If an exception
            ' is thrown earlier, the session's rows remain until a later Remove_Temp_Record call
            ' for the same session name.
            Propagation2 = 0

            sqlquery = Nothing

            sql = ""

            Remove_Temp_Record(SmSession)

        End If
linksch:
    End Function

    ''' <summary>
    ''' Runs the same level rollup as Propagation2 but always writes tn_pms and rolls up dates, term
    ''' and progress only, not cost or budget. For each updated parent with a non-empty WBS code it
    ''' appends one arrPrecInfo assignment to sb and increments UpdateCounter. Both are ByRef, so
    ''' the caller receives the text and the next free index.
    ''' </summary>
    Public Function PropagationWeb(ByRef SmSession As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal CurObject As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmObject, ByVal TaskClassId As Integer, ByRef sb As System.Text.StringBuilder, ByRef UpdateCounter As Integer) As Integer

        Dim sql As String = ""
        Dim rtn As Smarteam.Std.Interop.SmarTeam.SmApplic.DatabaseOperationResultEnum
        Dim sqlquery As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery()
        sqlquery.RunQueryMode = Smarteam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.SmConnectionAndStruct
        sqlquery.SelectMode = Smarteam.Std.Interop.SmarTeam.SmApplic.SelectModeEnum.SmSlctOnlyAtts

        Dim subsqlquery As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery()
        subsqlquery.RunQueryMode = Smarteam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.SmConnectionAndStruct
        subsqlquery.SelectMode = Smarteam.Std.Interop.SmarTeam.SmApplic.SelectModeEnum.SmSlctOnlyAtts
        Dim UpdateBeh As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmBehavior

        UpdateBeh = SmSession.ObjectStore.DefaultBehavior.Clone()
        UpdateBeh.ConfirmOperations = Smarteam.Std.Interop.SmarTeam.SmApplic.ConfirmOperationEnum.SmConfirmOperationYesToAll
        UpdateBeh.CheckAuthorization = False
        UpdateBeh.InvokeScripts = False

        If SmSession.Database.DatabaseType = Smarteam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeMSSQLServer Then
            sql = "exec pms_tree_imp " & CurObject.ObjectId & "," & SmSession.UserMetaInfo.UserId & ",'" & Replace(SmSession.SessionName, "'", "''") & "'"
        ElseIf SmSession.Database.DatabaseType = Smarteam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeOracle Then
            sql = "call pms_tree_imp (" & CurObject.ObjectId & "," & SmSession.UserMetaInfo.UserId & ",'" & Replace(SmSession.SessionName, "'", "''") & "')"
        End If
        rtn = SmSession.DatabaseConnection.ExecSQL3(sql)
        SmSession.DatabaseConnection.TransactionCommit()


        If SmSession.Database.DatabaseType = Smarteam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeMSSQLServer Then
            sql = "select a.ilevel as lvl,b.class_id as class_id , "
            sql = sql & " a.par_object_id as par_object_id , b.cn_wbs_code as cn_wbs_code, "
            sql = sql & " b.cn_project_id as cn_project_id "
            sql = sql & " from tn_pms_imp a, tn_pms b "
            sql = sql & " where SESSION_NAME = '" & Replace(SmSession.SessionName, "'", "''") & "'"
            sql = sql & " and user_id = " & SmSession.UserMetaInfo.UserId
            sql = sql & " and a.par_object_id = b.object_id "
            sql = sql & " order by lvl"
        ElseIf SmSession.Database.DatabaseType = Smarteam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeOracle Then
            sql = "select a.ilevel as lvl,b.class_id as class_id , "
            sql = sql & " a.par_object_id as par_object_id , b.cn_wbs_code as cn_wbs_code, "
            sql = sql & " b.cn_project_id as cn_project_id "
            sql = sql & " from tn_pms_imp a, tn_pms b "
            sql = sql & " where SESSION_NAME = '" & Replace(SmSession.SessionName, "'", "''") & "'"
            sql = sql & " and user_id = " & SmSession.UserMetaInfo.UserId
            sql = sql & " and a.par_object_id = b.object_id "
            sql = sql & " order by lvl"
        End If

        sqlquery.SelectStatement = sql
        sqlquery.Run()
        ' With no rows there is nothing to roll up, and 1 is returned, as in Propagation2.
        If sqlquery.QueryResult.RecordCount < 1 Then Return 1

        Dim i As Integer
        Dim ObjectId As Long
        'For loop ascended order first start from level 0
        For i = 0 To sqlquery.QueryResult.RecordCount - 1
            If SmSession.Database.DatabaseType = Smarteam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeMSSQLServer Then
                Dim DBOwner As String
                DBOwner = GetDBOwner(subsqlquery) & ".get_duration"

                ' Only the plan and result dates, the term and the progress are aggregated here.
                ' CN_COST and CN_BUDGET on the parent are left as they were.
                sql = "Update tn_pms"
                sql = sql & " set tn_pms.cn_plan_start = x.cn_plan_start,"
                sql = sql & " tn_pms.cn_plan_end = x.cn_plan_end,"
                sql = sql & " tn_pms.cn_result_start = x.cn_result_start,"
                sql = sql & " tn_pms.cn_result_end = x.cn_result_end,"
                sql = sql & " tn_pms.cn_term = x.cn_term,"
                sql = sql & " tn_pms.cn_progress = x.cn_progress"
                sql = sql & " from (select min(cn_plan_start) cn_plan_start,"
                sql = sql & " max(cn_plan_end) cn_plan_end,"
                sql = sql & " min(cn_result_start) cn_result_start,"
                sql = sql & " max(cn_result_end) cn_result_end,"

                sql = sql & " " & DBOwner & "( max(b.cn_project_id) , min(cn_plan_start), max(cn_plan_end) ) CN_TERM,"


                sql = sql & " round(Sum(cn_weight * cn_progress / 100), 0) As cn_progress"
                sql = sql & " from pms_tree a, tn_pms b"
                sql = sql & " where a.son_object_id = b.object_id"
                sql = sql & " and par_object_id = " & sqlquery.QueryResult.Value("PAR_OBJECT_ID", i) & ") x"
                sql = sql & " Where tn_pms.object_id = " & sqlquery.QueryResult.Value("PAR_OBJECT_ID", i)

            ElseIf SmSession.Database.DatabaseType = Smarteam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeOracle Then

                'Update value cost, budge, progress for parent task
                sql = "Update tn_pms"
                ' Oracle form of the same six-column aggregate, using a correlated subquery over
                ' the parent's pms_tree children.
                sql = sql & " set (cn_plan_start, cn_plan_end, cn_result_start, cn_result_end, cn_term, cn_progress) ="
                sql = sql & " (select min(cn_plan_start), max(cn_plan_end), min(cn_result_start), max(cn_result_end),"
                sql = sql & " get_duration ( max(b.cn_project_id) , min(cn_plan_start), max(cn_plan_end) ),"
                sql = sql & " round(Sum(cn_weight * cn_progress / 100), 0)"
                sql = sql & " from pms_tree a, tn_pms b"
                sql = sql & " where a.son_object_id = b.object_id"
                sql = sql & " and par_object_id = " & sqlquery.QueryResult.Value("PAR_OBJECT_ID", i) & ")"
                sql = sql & " where tn_pms.object_id = " & sqlquery.QueryResult.Value("PAR_OBJECT_ID", i)

            End If

            ' Each level is committed before the next parent is read, so higher levels aggregate
            ' values already updated below them.
            rtn = SmSession.DatabaseConnection.ExecSQL3(sql)
            SmSession.DatabaseConnection.TransactionCommit()

            'Get parent task object and return value of start date and end date parent object
            Dim oThisObject As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmObject
            ' Unlike Propagation2, the class id is converted to Short and the result is not
            ' checked for Nothing before its data is read.
            oThisObject = SmSession.ObjectStore.RetrieveObject(CType(sqlquery.QueryResult.Value("CLASS_ID", i), Short), sqlquery.QueryResult.Value("PAR_OBJECT_ID", i))


            ' The planned dates are read after the update, so they are the rolled-up values that
            ' go into the generated script.
            Dim BegDate, EndDate As Date
            BegDate = oThisObject.Data.Value("CN_PLAN_START")
            EndDate = oThisObject.Data.Value("CN_PLAN_END")

            'put begin date and end date parent object into gantt chart variables
            If Not oThisObject.Data.ValueAsString("CN_WBS_CODE") Is Nothing Then
                If oThisObject.Data.ValueAsString("CN_WBS_CODE").Length > 0 Then
                    sb = sb.Append("arrPrecInfo[" & CStr(UpdateCounter) & "] = new Array(" & CStr(oThisObject.ObjectId) & "," & oThisObject.Data.Value("CN_TERM") & ",'" & BegDate.Year & "-" & Right("0" & CStr(BegDate.Month), 2) & "-" & Right("0" & CStr(BegDate.Day), 2) & "','" & EndDate.Year & "-" & Right("0" & CStr(EndDate.Month), 2) & "-" & Right("0" & CStr(EndDate.Day), 2) & "');")
                    ' The counter is ByRef, so the caller can run several propagations into one
                    ' StringBuilder with indices that continue across calls.
                    UpdateCounter = UpdateCounter + 1
                End If
            End If

            ' As in Propagation2, the next-to-last row's object supplies the phase dates copied to
            ' the schedule.
            If i = sqlquery.QueryResult.RecordCount - 2 Then
                ObjectId = oThisObject.ObjectId
            End If
        Next i

        Dim SCH_UPDATE As String
        SCH_UPDATE = GetRealName(SmSession, "SCH_UPDATE")

        If Not SCH_UPDATE Is Nothing Then ' for compatibility with the old version
            If SCH_UPDATE = "True" Or SCH_UPDATE = "TRUE" Or SCH_UPDATE = "true" Then
                'update start/end date for schedule based on phase -wbs_code
                Dim phase As String
                ' Same phase mapping as in Propagation2: WBS codes 1 to 6 give pl, cd, pd, pa, pe
                ' and pp; a task right under the schedule is its own phase.
                If sqlquery.QueryResult.RecordCount = 1 Then ObjectId = CurObject.ObjectId
                Select Case CInt(If(sqlquery.QueryResult.RecordCount > 1, sqlquery.QueryResult.Value("CN_WBS_CODE", sqlquery.QueryResult.RecordCount - 2), CurObject.Data.Value("CN_WBS_CODE"))) - 1
                    Case 0 '1st Phase
                        phase = "pl"
                    Case 1 '2nd Phase
                        phase = "cd"
                    Case 2 '3rd Phase
                        phase = "pd"
                    Case 3 '4th Phase
                        phase = "pa"
                    Case 4 '5th Phase
                        phase = "pe"
                    Case 5 '6th Phase
                        phase = "pp"
                    Case Else
                        ' Codes outside 1 to 6 skip the schedule phase update and continue with
                        ' the dependent-link update and Remove_Temp_Record.
                        GoTo skipphase
                End Select

                ' Copies the four dates of the tn_pms row with ObjectId into the phase columns of
                ' the tn_schedule row named by the last row's PAR_OBJECT_ID.
                If SmSession.Database.DatabaseType = Smarteam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeMSSQLServer Then
                    sql = "update tn_schedule set"
                    sql = sql & " cn_plan_" & phase & "_s = x.cn_plan_start,"
                    sql = sql & " cn_plan_" & phase & "_e = x.cn_plan_end,"
                    sql = sql & " cn_actual_" & phase & "_s = x.cn_result_start,"
                    sql = sql & " cn_actual_" & phase & "_e = x.cn_result_end"
                    sql = sql & " from ( select cn_plan_start, cn_plan_end, cn_result_start, cn_result_end"
                    sql = sql & " from tn_pms where object_id = " & ObjectId & ") x"
                    sql = sql & " where object_id = " & sqlquery.QueryResult.Value("PAR_OBJECT_ID", sqlquery.QueryResult.RecordCount - 1)
                ElseIf SmSession.Database.DatabaseType = Smarteam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeOracle Then
                    sql = "update tn_schedule set"
                    sql = sql & " (cn_plan_" & phase & "_s,"
                    sql = sql & " cn_plan_" & phase & "_e,"
                    sql = sql & " cn_actual_" & phase & "_s,"
                    sql = sql & " cn_actual_" & phase & "_e)"
                    sql = sql & " = ( select cn_plan_start, cn_plan_end, cn_result_start, cn_result_end"
                    sql = sql & " from tn_pms where object_id = " & ObjectId & ")"
                    sql = sql & " where object_id = " & sqlquery.QueryResult.Value("PAR_OBJECT_ID", sqlquery.QueryResult.RecordCount - 1)
                End If

                rtn = SmSession.DatabaseConnection.ExecSQL3(sql)
                SmSession.DatabaseConnection.TransactionCommit()

            End If
        End If

' Reached by falling through after the phase update, when SCH_UPDATE is not enabled, or from Case
' Else.
skipphase:
        'Mark End of Project
        'Linking task 99 is called Schedule is end of project
        Dim oThisObject1 As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmObject
        ' The top object is fetched without a Nothing check, and the level query is released right
        ' after.
        oThisObject1 = SmSession.ObjectStore.RetrieveObject(CType(sqlquery.QueryResult.Value("CLASS_ID", sqlquery.QueryResult.RecordCount - 1), Short), sqlquery.QueryResult.Value("PAR_OBJECT_ID", sqlquery.QueryResult.RecordCount - 1))
        sqlquery.QueryResult.Clear()
        sqlquery = Nothing
        If oThisObject1.ClassId = SmSession.MetaInfo.SmClassByName("Schedule").ClassId Then
            Dim LinkToSchedule As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmClass
            Dim LinkTable As String
            Dim LinkToScheduleObject As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmObject

            LinkToSchedule = SmSession.MetaInfo.SmClassByName("PMS Dependent Of")
            If Not LinkToSchedule Is Nothing Then
                LinkTable = LinkToSchedule.TableName
                sqlquery = SmSession.ObjectStore.NewSimpleQuery
                sqlquery.RunQueryMode = Smarteam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.SmConnectionAndStruct
                sql = "SELECT CLASS_ID1, OBJECT_ID1, CN_WEIGHT" & " FROM " & LinkTable
                ' The class ids are cast to Integer before concatenation, so they are written as
                ' plain numbers in the SQL.
                sql = sql & " WHERE CLASS_ID = " & CType(SmSession.MetaInfo.SmClassByName("PMS Dependent Of").ClassId, Integer)
                sql = sql & " AND ((OBJECT_ID2 = " & oThisObject1.ObjectId & " AND CLASS_ID2 = " & CType(oThisObject1.ClassId, Integer) & "))"
                sqlquery.QueryResult.Clear()
                sqlquery.SelectStatement = sql
                sqlquery.Run()

                For i = 0 To sqlquery.QueryResult.RecordCount - 1
                    LinkToScheduleObject = SmSession.ObjectStore.RetrieveObject(CType(sqlquery.QueryResult.ValueAsInteger("CLASS_ID1", i), Short), sqlquery.QueryResult.ValueAsInteger("OBJECT_ID1", i))

                    ' Same even split as in Propagation2: the schedule's cost is divided by the
                    ' number of link rows. Progress, result dates and term are copied as they are.
                    LinkToScheduleObject.Data.Value("CN_COST") = oThisObject1.Data.Value("CN_COST") / sqlquery.QueryResult.RecordCount
                    LinkToScheduleObject.Data.Value("CN_PROGRESS") = oThisObject1.Data.Value("CN_PROGRESS")
                    LinkToScheduleObject.Data.Value("CN_RESULT_START") = oThisObject1.Data.Value("CN_RESULT_START")
                    LinkToScheduleObject.Data.Value("CN_RESULT_END") = oThisObject1.Data.Value("CN_RESULT_END")
                    LinkToScheduleObject.Data.Value("CN_TERM") = oThisObject1.Data.Value("CN_TERM")

                    ' Switches scripts on for the link saves. UpdateBeh had them off until this
                    ' point.
                    UpdateBeh.InvokeScripts = True

                    LinkToScheduleObject.UpdateEx(UpdateBeh)
                Next
            Else
                Throw New Exception("Your system has not 'PMS Dependent Of' Link. Ask to system adninistrator.")
            End If
        End If
        ' 0 marks a full run. The temporary rows are then cleared by Remove_Temp_Record, as in
        ' Propagation2.
        PropagationWeb = 0

        sqlquery = Nothing

        sql = ""

        Remove_Temp_Record(SmSession)

LINKSCH:
    End Function

    ''' <summary>
    ''' Returns the owner prefix for SQL Server function calls. "DBO" is returned when the login is
    ''' exactly "sa" or "SA", or when the query returns no row; otherwise the login name itself is
    ''' returned. A login such as "Sa" is not matched and comes back unchanged. On SQL Server the
    ''' query needs a table or view named DUAL in the database.
    ''' </summary>
    Public Function GetDBOwner(ByRef SmSession As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmSession) As String
        'Function return Database owner name e.g. DBO or LOGIN
        'SQL Server will get DBO as owner & ORACLE will get real user name

        Dim sq As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery()
        sq.RunQueryMode = Smarteam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.SmConnectionAndStruct
        sq.SelectMode = Smarteam.Std.Interop.SmarTeam.SmApplic.SelectModeEnum.SmSlctOnlyAtts

        sq.SelectStatement = "SELECT SYSTEM_USER AS OWNER FROM DUAL"
        sq.Run()
        If sq.QueryResult.RecordCount > 0 Then
            If sq.QueryResult.ValueAsString("OWNER", 0) = "sa" Or sq.QueryResult.ValueAsString("OWNER", 0) = "SA" Then
                Return "DBO"
            Else
                Return sq.QueryResult.ValueAsString("OWNER", 0)
            End If
        Else
            Return "DBO"
        End If
    End Function
    ''' <summary>
    ''' Same logic, but it reuses the caller's query object and overwrites its SelectStatement and
    ''' result. Callers here therefore call it before setting their own statement, as
    ''' GetEndDateAsDate and GetDuration do.
    ''' </summary>
    Public Function GetDBOwner(ByRef SimpleQuery As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery) As String
        'Function return Database owner name e.g. DBO or LOGIN
        'SQL Server will get DBO as owner & ORACLE will get real user name

        SimpleQuery.SelectStatement = "SELECT SYSTEM_USER AS OWNER FROM DUAL"
        SimpleQuery.Run()
        If SimpleQuery.QueryResult.RecordCount > 0 Then
            If SimpleQuery.QueryResult.ValueAsString("OWNER", 0) = "sa" Or SimpleQuery.QueryResult.ValueAsString("OWNER", 0) = "SA" Then
                Return "DBO"
            Else
                Return SimpleQuery.QueryResult.ValueAsString("OWNER", 0)
            End If
        Else
            Return "DBO"
        End If
    End Function

    ''' <summary>
    ''' Asks the database's get_end_date function for the end date of a span that starts at
    ''' StartDate and runs for Duration, for the given object. StartDate must already be yyyy-MM-dd
    ''' text, which fits both SQL Server style 120 and Oracle's to_date mask. A negative duration
    ''' skips the query and returns the default Date value.
    ''' </summary>
    Public Function GetEndDateAsDate(ByRef SmSession As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal ObjectId As Long, ByVal StartDate As String, ByVal Duration As String) As Date
        Dim sql As String = ""
        ' CInt rounds fractional text to the nearest even integer, so "2.5" passes as 2 and "-0.4"
        ' as 0. Non-numeric text throws before any query runs. The original Duration text, not the
        ' rounded value, goes into the SQL.
        If CInt(Duration) >= 0 Then
            Dim smSq As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
            smSq.RunQueryMode = Smarteam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.SmConnectionAndStruct

            If SmSession.Database.DatabaseType = Smarteam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeMSSQLServer Then
                Dim ownerName As String
                ' The owner must be resolved before SelectStatement is set, because GetDBOwner
                ' runs its own statement on this same query object.
                ownerName = GetDBOwner(smSq) & ".get_end_date"
                sql = "SELECT " & ownerName & "( " & ObjectId
                sql = sql & ", convert( datetime, '" & Replace(StartDate, "'", "''") & "', 120 )"
                sql = sql & ", " & Duration & ") enddate from dual"
            ElseIf SmSession.Database.DatabaseType = Smarteam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeOracle Then
                sql = "SELECT " & "get_end_date( " & ObjectId
                sql = sql & ", to_date('" & Replace(StartDate, "'", "''") & "','yyyy-MM-dd')"
                sql = sql & ", " & Duration & ") enddate from dual"
            End If
            smSq.SelectStatement = sql
            smSq.Run()
            ' Row 0 is read without checking RecordCount, and the OLE automation number from
            ' ValueAsDate is converted with Date.FromOADate.
            GetEndDateAsDate = Date.FromOADate(smSq.QueryResult.ValueAsDate("ENDDATE", 0))
        Else
        End If
    End Function

    ''' <summary>
    ''' Formats the result as year-month-day with the month and day padded to two digits. The year
    ''' is not padded, so the default Date returned for a negative duration becomes "1-01-01".
    ''' </summary>
    Public Function GetEndDate(ByRef SmSession As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal ObjectId As Long, ByVal StartDate As String, ByVal Duration As String) As String
        Dim outDate As Date
        outDate = GetEndDateAsDate(SmSession, ObjectId, StartDate, Duration)
        GetEndDate = outDate.Year & "-" & Right("0" & CStr(outDate.Month), 2) & "-" & Right("0" & CStr(outDate.Day), 2)
    End Function

    ''' <summary>
    ''' Builds the start text without padding, so a Date in month 3 on day 7 is passed as year-3-7.
    ''' Duration is turned into text with CStr before GetEndDateAsDate is called.
    ''' </summary>
    Public Function GetEndDate(ByRef SmSession As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal ObjectId As Long, ByVal StartDate As Date, ByVal Duration As Single) As String

        Dim outDate As Date
        outDate = GetEndDateAsDate(SmSession, ObjectId, StartDate.Year & "-" & CStr(StartDate.Month) & "-" & CStr(StartDate.Day), CStr(Duration))
        GetEndDate = outDate.Year & "-" & Right("0" & CStr(outDate.Month), 2) & "-" & Right("0" & CStr(outDate.Day), 2)
    End Function


    ''' <summary>
    ''' Same end-date lookup, returned as an OLE automation number. It runs only when Duration is
    ''' not negative and StartDate's OA value is above zero; otherwise the Double result stays 0.
    ''' When the query returns no row, the start date's own OA value is returned. And is used rather
    ''' than AndAlso, so both conditions are evaluated.
    ''' </summary>
    Public Function GetEndDateAsDouble(ByRef SmSession As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal ObjectId As Long, ByVal StartDate As Date, ByVal Duration As Single) As Double
        Dim sql As String = ""

        If Duration >= 0 And StartDate.ToOADate > 0 Then
            Dim smSq As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
            smSq.RunQueryMode = Smarteam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.SmConnectionAndStruct

            If SmSession.Database.DatabaseType = Smarteam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeMSSQLServer Then
                Dim ownerName As String
                ownerName = GetDBOwner(smSq) & ".get_end_date"
                sql = "SELECT " & ownerName & "( " & ObjectId
                sql = sql & ", convert( datetime, '" & StartDate.Year & "-" & CStr(StartDate.Month) & "-" & CStr(StartDate.Day) & "', 120 )"
                sql = sql & ", " & Duration & ") enddate from dual"
            ElseIf SmSession.Database.DatabaseType = Smarteam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeOracle Then
                sql = "SELECT " & "get_end_date( " & ObjectId
                sql = sql & ", to_date('" & StartDate.Year & "-" & CStr(StartDate.Month) & "-" & CStr(StartDate.Day) & "','yyyy-MM-dd')"
                sql = sql & ", " & Duration & ") enddate from dual"
            End If
            smSq.SelectStatement = sql
            smSq.Run()
            If smSq.QueryResult.RecordCount < 1 Then
                GetEndDateAsDouble = StartDate.ToOADate
            Else
                GetEndDateAsDouble = smSq.QueryResult.ValueAsDate("ENDDATE", 0)
            End If
            smSq.QueryResult.Clear()
            smSq = Nothing
            sql = "'"
        Else
        End If
    End Function

    ''' <summary>
    ''' Mirror of GetEndDateAsDouble that calls GET_START_DATE to work back from EndDate by
    ''' Duration. The result column is still aliased enddate, and row 0 is read without checking
    ''' RecordCount. It returns 0 when Duration is negative or EndDate's OA value is not above zero.
    ''' </summary>
    Public Function GetStartDateAsDouble(ByRef SmSession As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal ObjectId As Long, ByVal EndDate As Date, ByVal Duration As Single) As Double
        Dim sql As String = ""

        If Duration >= 0 And EndDate.ToOADate > 0 Then
            Dim smSq As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
            smSq.RunQueryMode = Smarteam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.SmConnectionAndStruct

            If SmSession.Database.DatabaseType = Smarteam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeMSSQLServer Then
                Dim ownerName As String
                ' The owner is fetched before the statement is built because GetDBOwner replaces
                ' smSq's SelectStatement.
                ownerName = GetDBOwner(smSq) & ".GET_START_DATE"
                sql = "SELECT " & ownerName & "( " & ObjectId
                sql = sql & ", convert( datetime, '" & EndDate.Year & "-" & CStr(EndDate.Month) & "-" & CStr(EndDate.Day) & "', 120 )"
                sql = sql & ", " & Duration & ") enddate from dual"
            ElseIf SmSession.Database.DatabaseType = Smarteam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeOracle Then
                sql = "SELECT " & "GET_START_DATE( " & ObjectId
                sql = sql & ", to_date('" & EndDate.Year & "-" & CStr(EndDate.Month) & "-" & CStr(EndDate.Day) & "','yyyy-MM-dd')"
                sql = sql & ", " & Duration & ") enddate from dual"
            End If
            smSq.SelectStatement = sql
            smSq.Run()
            GetStartDateAsDouble = smSq.QueryResult.ValueAsDate("ENDDATE", 0)
            smSq.QueryResult.Clear()
            smSq = Nothing
            sql = "'"
        Else
        End If
    End Function

    ''' <summary>
    ''' Returns get_duration for the object between two dates, which are written as year-month-day
    ''' text without padding. It returns 0 when the query yields no row. Update_Cost uses this
    ''' result as the duration factor in each labor-cost term.
    ''' </summary>
    Public Function GetDuration(ByRef SmSession As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal ObjectId As Long, ByVal StartDate As Date, ByVal EndDate As Date) As Single
        Dim sql As String = ""

        Dim smSq As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
        smSq.RunQueryMode = Smarteam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.SmConnectionAndStruct

        If SmSession.Database.DatabaseType = Smarteam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeMSSQLServer Then
            sql = "SELECT " & GetDBOwner(smSq) & ".get_duration( " & ObjectId
            sql = sql & ", convert( datetime, '" & StartDate.Year & "-" & CStr(StartDate.Month) & "-" & CStr(StartDate.Day) & "',120)"
            sql = sql & ", convert( datetime, '" & EndDate.Year & "-" & CStr(EndDate.Month) & "-" & CStr(EndDate.Day) & "',120) ) AS DURATION from dual"
        ElseIf SmSession.Database.DatabaseType = Smarteam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeOracle Then
            sql = "SELECT " & "get_duration( " & ObjectId
            sql = sql & ", to_date('" & StartDate.Year & "-" & CStr(StartDate.Month) & "-" & CStr(StartDate.Day) & "','yyyy-MM-dd')"
            sql = sql & ", to_date('" & EndDate.Year & "-" & CStr(EndDate.Month) & "-" & CStr(EndDate.Day) & "','yyyy-MM-dd')) AS DURATION from dual"
        End If
        smSq.SelectStatement = sql
        smSq.Run()
        If smSq.QueryResult.RecordCount > 0 Then
            GetDuration = smSq.QueryResult.Value("DURATION", 0)
        Else
            GetDuration = 0
        End If
        smSq.QueryResult.Clear()
        smSq = Nothing
    End Function

    ''' <summary>
    ''' String version of GetDuration. Quotes in the dates are doubled, and the text goes straight
    ''' to SQL Server style 120 or Oracle's yyyy-MM-dd mask, so both arguments must already be in
    ''' that form. It returns 0 when the query yields no row.
    ''' </summary>
    Public Function GetDurationAsSingle(ByRef SmSession As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal ObjectId As Long, ByVal StartDate As String, ByVal EndDate As String) As Single
        Dim sql As String = ""

        Dim smSq As Smarteam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
        smSq.RunQueryMode = Smarteam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.SmConnectionAndStruct

        If SmSession.Database.DatabaseType = Smarteam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeMSSQLServer Then
            sql = "SELECT " & GetDBOwner(smSq) & ".get_duration( " & ObjectId
            sql = sql & ", convert( datetime, '" & Replace(StartDate, "'", "''") & "',120)"
            sql = sql & ", convert( datetime, '" & Replace(EndDate, "'", "''") & "',120) ) AS DURATION from dual"
        ElseIf SmSession.Database.DatabaseType = Smarteam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeOracle Then
            sql = "SELECT " & "get_duration( " & ObjectId
            sql = sql & ", to_date('" & Replace(StartDate, "'", "''") & "','yyyy-MM-dd')"
            sql = sql & ", to_date('" & Replace(EndDate, "'", "''") & "','yyyy-MM-dd')) AS DURATION from dual"
        End If
        smSq.SelectStatement = sql
        smSq.Run()
        If smSq.QueryResult.RecordCount > 0 Then
            GetDurationAsSingle = smSq.QueryResult.Value("DURATION", 0)
        Else
            GetDurationAsSingle = 0
        End If
        smSq.QueryResult.Clear()
        smSq = Nothing
    End Function

End Module
