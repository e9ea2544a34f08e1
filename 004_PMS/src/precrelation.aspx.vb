Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList

''' <summary>
''' Checks whether linking a preceding task to a next task would create an endless precedence loop,
''' then fills the page heading, breadcrumb and the four FS/FF/SS/SF legend labels with translated
''' text. Page_Load must assign SmSession before calling ChkLooping, which reads it. An exception,
''' including the loop rejection, ends in one alert and leaves any later labels unset.
''' </summary>
Public Class PrecRelation
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents lblPageSubject As System.Web.UI.WebControls.Label
    Protected WithEvents lblPageNav As System.Web.UI.WebControls.Label
    Protected WithEvents lblPrec1 As System.Web.UI.WebControls.Label
    Protected WithEvents lblPrec2 As System.Web.UI.WebControls.Label
    Protected WithEvents lblPrec3 As System.Web.UI.WebControls.Label
    Protected WithEvents lblPrec4 As System.Web.UI.WebControls.Label

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Shared by Page_Load and ChkLooping; it is Nothing until Page_Load assigns it, so ChkLooping
    ''' cannot run earlier.
    ''' </summary>
    Protected SmSession As ISmSession
#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try

            SmSession = SmarTeam.Std.Foundation.SessionUtility.SmSession
            Dim nlsObject As New SmarTeam.Std.Foundation.NlsUtility
            Dim objTaskParamID As Long, objNextTaskParamID As Long, objCats As String
            ' Converting to Long turns a missing parameter into 0, which skips the loop check;
            ' non-numeric text throws and ends in the Catch.
            objTaskParamID = Request.QueryString("PrevOID")
            objNextTaskParamID = Request.QueryString("NextOID")
            objCats = Request.QueryString("nb")
            If objTaskParamID > 0 And objNextTaskParamID > 0 Then
                ' ChkLooping returns True when no cycle is found, so False means the new link
                ' would loop.
                If (Not (ChkLooping(objTaskParamID, objNextTaskParamID))) Then
                    Throw New Exception(SmartProjectGetTranslatedMessage(nlsObject, "PRECRELATION.ALERTMSG1", "Task makes Endless Loop in Precedence. Cannot add to Preceding Task."))
                End If
            End If
            lblPageSubject.Text = SmartProjectGetTranslatedMessage(nlsObject, "PRECRELATION.PAGESUBJECT", "Precedence Relation")
            lblPageNav.Text = SmartProjectGetTranslatedMessage(nlsObject, "PRECRELATION.PAGENAV", "All Precedence Task")
            ' The category text is HTML-encoded and joined with ">", e.g. "Design" gives
            ' "Design>All Precedence Task" with the default text.
            If Not (objCats = "") Then
                lblPageNav.Text = Server.HtmlEncode(objCats) & ">" & lblPageNav.Text
            End If
            lblPrec1.Text = SmartProjectGetTranslatedMessage(nlsObject, "PRECRELATION.LBLPREC1", "FS : After Preceding Task finishes, Subsequent Task can start  (Finish to Start)")
            lblPrec2.Text = SmartProjectGetTranslatedMessage(nlsObject, "PRECRELATION.LBLPREC2", "FF : After Preceding Task finishes, Subsequent Task can finishes  (Finish to Finish)")
            lblPrec3.Text = SmartProjectGetTranslatedMessage(nlsObject, "PRECRELATION.LBLPREC3", "SS : After Preceding Task starts, Subsequent Task can start  (Start to Start)")
            lblPrec4.Text = SmartProjectGetTranslatedMessage(nlsObject, "PRECRELATION.LBLPREC4", "SF : After Preceding Task starts, Subsequent Task can finish  (Start to Finish)")
        Catch ex As Exception
            MyPMSModule.SmShowAlert(Page, ex, False)
        End Try
    End Sub


    ''' <summary>
    ''' Returns False when orgTaskID is reachable from RelTaskID through PMS_PRECTASK links, and
    ''' True otherwise. For a database type other than Oracle or SQL Server, neither branch assigns
    ''' a result, so it returns False.
    ''' </summary>
    Private Function ChkLooping(ByVal RelTaskID As Long, ByVal orgTaskID As Long) As Boolean
        Dim objSimpleQuery As ISmSimpleQuery, QueryResult As SmRecordList = New SmRecordList
        If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then  'Oracle
            Dim mQuery As String
            ' CONNECT BY follows each row's CN_RELTASK_ID to rows with that CN_TASK_ID. With rows
            ' 5→7 and 7→9, RelTaskID 5 and orgTaskID 9, row 7→9 matches, task 7 is returned and
            ' the result is False.
            mQuery = "SELECT DISTINCT(CN_TASK_ID) FROM (SELECT LEVEL AS I_LEV, CN_TASK_ID, CN_RELTASK_ID " & _
                    " FROM PMS_PRECTASK START WITH CN_TASK_ID = " & RelTaskID & _
                    " CONNECT BY PRIOR CN_RELTASK_ID = CN_TASK_ID) WHERE CN_RELTASK_ID = " & orgTaskID

            objSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
            objSimpleQuery.SelectMode = SelectModeEnum.SmSlctOnlyAtts
            objSimpleQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
            objSimpleQuery.SelectStatement = mQuery
            objSimpleQuery.Run()
            ' An empty result, or a returned ID of 0 or less, counts as no loop.
            If objSimpleQuery.QueryResult.RecordCount > 0 Then
                If objSimpleQuery.QueryResult.Value("CN_TASK_ID", 0) > 0 Then
                    ChkLooping = False
                Else
                    ChkLooping = True
                End If
            Else
                ChkLooping = True
            End If
        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then  'SQL
            Dim ds As Long
            QueryResult.AddHeader("CNT", -1, SmDataTypesEnum.smDataTypeNumber)
            ' Only the CNT column of the procedure's first record is copied into the one-column
            ' QueryResult, and a CNT above 0 counts as a loop.
            SmSession.DatabaseConnection.OpenQuery("EXEC GET_EXPAND_PRC " & RelTaskID & ", " & orgTaskID, Nothing, SelectModeEnum.SmSlctOnlyAtts, ds)
            SmSession.DatabaseConnection.GoFirstQueryRecord(ds)
            SmSession.DatabaseConnection.AppendRecordFromDBCursor(ds, QueryResult)
            SmSession.DatabaseConnection.CloseQuery(ds)
            If QueryResult.Value("CNT", 0) > 0 Then
                ChkLooping = False
            Else
                ChkLooping = True
            End If
        End If
    End Function

End Class
