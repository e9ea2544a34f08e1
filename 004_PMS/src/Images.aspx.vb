' Renders a PNG image for the schedule object named by cid and oid in the query string, in one of
' two layouts picked by Type. For RSRC it draws a month-by-user grid, then walks the task tree
' under the object through the recursive DrawResource. That walk adds planned and actual
' man-months into page-level arrays and paints each assignment's bars in its user's row, and
' Page_Load then prints the totals. For PERT it turns leaf tasks into activities, links them by
' finish-to-start rows into a network of events, and draws boxes, arrows and status-coloured
' labels. All drawing goes through the shared g over bitMap, so Page_Load must set the sizing
' fields before any helper runs.
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports System.Drawing

Partial Public Class Images
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    'NOTE: The following procedure is required by the Web Form Designer
    'It can be modified using the Web Form Designer. 
    'Do not modify it using the code editor.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Page_Load has no Handles clause, so this handler is the only thing that makes it run on
    ''' Load; without it the response would carry no image.
    ''' </summary>
    Public Sub New()
        AddHandler Me.Load, AddressOf Page_Load
    End Sub

    ''' <summary>
    ''' Draws the image that ResourceBar (Type=RSRC) or WebForm_Aspx (Type=PERT) asks for, for the
    ''' schedule cid/oid, Width x Height pixels, and streams it as a PNG.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Everything is drawn in one pass and streamed at the end, so a failure anywhere before
        ' the save ends the request without an image.
        Dim MyObject As ISmObject
        Dim StartDate As Date, EndDate As Date
        Dim MonthDiff As Integer, UserNo As Integer, i As Integer
        Dim PlanSum As Double, ResultSum As Double
        Dim f As Font

        ' Kept in the SmSession field because DrawResource, DrawGantt and AddPertActivities use it
        ' for object lookups and queries.
        SmSession = SmarTeam.Std.Foundation.SessionUtility.SmSession
        ' cid is cast to Short and oid to Integer, so a missing or non-numeric value throws an
        ' InvalidCastException before any drawing.
        MyObject = SmSession.ObjectStore.RetrieveObject(CShort(Request.QueryString("cid")), CInt(Request.QueryString("oid")))
        ' The image size comes straight from the Width and Height parameters; both must be
        ' positive whole numbers or the Bitmap constructor throws.
        bitMap = New Bitmap(CInt(Request.QueryString("Width")), CInt(Request.QueryString("Height")))
        ' Every helper draws through this one Graphics, so it must exist before either branch
        ' runs.
        g = Graphics.FromImage(bitMap)
        ' A new bitmap starts fully transparent; clearing to white gives the PNG an opaque
        ' background.
        g.Clear(Color.White)
        ' The bar helpers change this pen's Color in place; PERT boxes and arrows use it while it
        ' is still black.
        MyPen = New Pen(Color.Black)

        ' Type is compared exactly and case-sensitively; any other value skips both branches and
        ' streams a blank white image.
        If Request.QueryString("Type") = "RSRC" Then
            RowHeight = CInt(Request.QueryString("RowHeight"))
            ColumnWidth = CInt(Request.QueryString("ColumnWidth"))
            ' UserNo sets the number of user rows and the length of the per-person arrays; with 0
            ' there are no rows and the totals row sits at the top.
            UserNo = CInt(Request.QueryString("UserNo"))
            ' Two 10 px lines of figures to a 20 px row.
            f = New Font("Arial", 6)
            ' Row i is the user UserID<i>. The ids go into DrawResource's SQL, so they are taken as
            ' numbers.
            For i = 0 To UserNo - 1
                ' UserCollection is a 1-based Collection, so row i is item i + 1; a missing UserID
                ' parameter makes CInt throw.
                UserCollection.Add(CStr(CInt(Request.QueryString("UserID" & i))))
                ' The key "U" plus the id maps an assignment's user id back to its row index for
                ' DrawResource; listing the same user twice throws ArgumentException on the
                ' duplicate key.
                UserNames.Add(i, "U" & UserCollection.Item(i + 1))
            Next
            ' The months ResourceBar heads the image with: from the first of the month of the
            ' earlier start (an empty one yields to the other) to the first of the month after the
            ' later end, ColumnWidth pixels each.
            StartDate = Date.FromOADate(MyObject.Data.ValueAsDate("CN_PLAN_START"))
            ' ValueAsDate yields an OLE Automation number here, and 0 means the date is empty. A
            ' plan start of 0 takes the actual start, and so does an actual start that is earlier
            ' than the plan start.
            If MyObject.Data.ValueAsDate("CN_PLAN_START") = 0 Or (MyObject.Data.ValueAsDate("CN_RESULT_START") <> 0 And MyObject.Data.ValueAsDate("CN_RESULT_START") < MyObject.Data.ValueAsDate("CN_PLAN_START")) Then StartDate = Date.FromOADate(MyObject.Data.ValueAsDate("CN_RESULT_START"))
            ' The later of the planned and actual ends is chosen by comparing their OA numbers; an
            ' empty end counts as 0 and so never wins.
            EndDate = Date.FromOADate(Math.Max(MyObject.Data.ValueAsDate("CN_PLAN_END"), MyObject.Data.ValueAsDate("CN_RESULT_END")))
            ' DateDiff with "m" counts month boundaries crossed. For example, Jan 20 to Mar 5
            ' gives 2, which means three month columns (0 to 2).
            MonthDiff = DateDiff("m", StartDate, EndDate)
            ' Snaps back to the first of the month: Jan 20 moves back 19 days to Jan 1.
            StartDate = DateAdd("d", -StartDate.Day + 1, StartDate)
            ' Moves to the first of the month after EndDate: Mar 5 becomes Mar 1, then Apr 1, so
            ' the last month is counted in full.
            EndDate = DateAdd("m", 1, DateAdd("d", -EndDate.Day + 1, EndDate))
            ' The month arrays have 10 spare slots beyond the MonthDiff + 1 shown columns, because
            ' DrawResource indexes them by months counted from StartDate.
            PlanMMbyMonth = Array.CreateInstance(GetType(Double), MonthDiff + 10)
            ResultMMbyMonth = Array.CreateInstance(GetType(Double), MonthDiff + 10)
            ' The per-person arrays are indexed by the row index stored in UserNames.
            PlanMMbyPerson = Array.CreateInstance(GetType(Double), UserNo)
            PlanMMbyPersonUntilToday = Array.CreateInstance(GetType(Double), UserNo)
            ResultMMbyPerson = Array.CreateInstance(GetType(Double), UserNo)
            ' One light line on the right edge of each month column; the last one also divides the
            ' months from the Sum column.
            For i = 1 To MonthDiff + 1
                g.DrawLine(Pens.LightGray, ColumnWidth * i - 1, 0, ColumnWidth * i - 1, bitMap.Height)
            Next
            ' One light line under each user row; the totals row below gets none.
            For i = 1 To UserNo
                g.DrawLine(Pens.LightGray, 0, RowHeight * i - 1, bitMap.Width, RowHeight * i - 1)
            Next

            ' The Ratio is pixels per day, spread over the snapped span. For example, 3 columns of
            ' 60 px over Jan 1 to Apr 1 (90 days in a non-leap year) give 180 / 90 = 2. Months
            ' differ in length, so a day's position follows this average rather than the month
            ' lines exactly. The walk starts at the schedule object itself.
            DrawResource(MyObject, StartDate, MonthDiff, ColumnWidth * (MonthDiff + 1) / DateDiff("d", StartDate, EndDate))

            ' The Sum column right of the months holds each user's planned (upper) and actual
            ' (lower) man-months, and the row below the users the same by month, totals at the
            ' corner.
            For i = 0 To UserNo - 1
                ' Format "#0.#" keeps one integer digit and at most one decimal, so 0.333 prints
                ' as "0.3".
                g.DrawString(Format(PlanMMbyPerson.GetValue(i), "#0.#"), f, MySolidBrush, ColumnWidth * (MonthDiff + 1), RowHeight * i)
                ' RowHeight / 2 is a Double division, which puts the actual figure in the lower
                ' half of the row.
                g.DrawString(Format(ResultMMbyPerson.GetValue(i), "#0.#"), f, MySolidBrush, ColumnWidth * (MonthDiff + 1), RowHeight * i + RowHeight / 2)
            Next
            ' Only columns 0 to MonthDiff are printed and summed; anything DrawResource put in the
            ' spare slots never shows.
            For i = 0 To MonthDiff
                g.DrawString(Format(PlanMMbyMonth.GetValue(i), "#0.#"), f, MySolidBrush, ColumnWidth * i, RowHeight * UserNo)
                g.DrawString(Format(ResultMMbyMonth.GetValue(i), "#0.#"), f, MySolidBrush, ColumnWidth * i, RowHeight * UserNo + RowHeight / 2)
                ' The corner totals add the printed monthly figures, not the per-person ones.
                PlanSum = PlanSum + PlanMMbyMonth.GetValue(i)
                ResultSum = ResultSum + ResultMMbyMonth.GetValue(i)
            Next
            ' The corner cell sits where the Sum column meets the totals row.
            g.DrawString(Format(PlanSum, "#0.#"), f, MySolidBrush, ColumnWidth * (MonthDiff + 1), RowHeight * UserNo)
            g.DrawString(Format(ResultSum, "#0.#"), f, MySolidBrush, ColumnWidth * (MonthDiff + 1), RowHeight * UserNo + RowHeight / 2)

        ElseIf Request.QueryString("Type") = "PERT" Then
            ' Activity-on-arrow: each leaf task is an arrow from the event where its finish-to-start
            ' predecessor ends (or from Start) to its own end event; an event no task leaves (Start
            ' too, when there is no task) leads to End by an arrow of no duration.
            Dim Tasks As New Collection, Nodes As New ArrayList, Activity As PertClass.PertActivity, Task As ISmObject
            ' Loaded once and then scanned for every activity, so the cost is activities times
            ' precedence rows.
            Dim Prec As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
            ' At 8 pt a line fits the Font.Height-high box of the Ellipses label helpers also under
            ' libgdiplus, whose LineLimit drops a 7 pt line there.
            f = New Font("Arial", 8)
            ' Start and End are events with no task behind them. Start goes into Nodes first; End
            ' is added only after the no-duration links, so it never gets linked to itself.
            StartPertNode = NewPertNode("Start")
            EndPertNode = NewPertNode("End")
            Nodes.Add(StartPertNode)
            ' Fills Tasks depth-first with one activity per leaf task, keyed "T" plus the object
            ' id.
            AddPertActivities(MyObject, Tasks)
            ' The query reads every finish-to-start row in the table; rows whose related task is
            ' not in Tasks fail the Contains test below and are ignored.
            Prec.SelectStatement = "select CN_TASK_ID, CN_RELTASK_ID from PMS_PRECTASK where CN_RELATION = 'FS'"
            Prec.Run()
            ' A Collection enumerates in insertion order, so activities are handled in the
            ' depth-first order of AddPertActivities.
            For Each Activity In Tasks
                ' Start is the default source event. Each matching precedence row overwrites it,
                ' so with several predecessors the last matching row decides.
                Activity.ParentNode = StartPertNode
                For i = 0 To Prec.QueryResult.RecordCount - 1
                    ' A predecessor's ChildNode exists from the moment its activity is created, so
                    ' a predecessor that comes later in the order still links correctly.
                    If Prec.QueryResult.ValueAsInteger("CN_TASK_ID", i) = Activity.ObjectID And Tasks.Contains("T" & Prec.QueryResult.ValueAsInteger("CN_RELTASK_ID", i)) Then Activity.ParentNode = Tasks("T" & Prec.QueryResult.ValueAsInteger("CN_RELTASK_ID", i)).ChildNode
                Next
                ' Links the activity into both events' lists.
                PertArrow(Activity)
                ' Each activity's end event becomes a drawn node.
                Nodes.Add(Activity.ChildNode)
            Next
            For Each Node As PertClass.PertNode In Nodes
                ' The added activity has no Name, so it gets neither a label nor a task lookup
                ' when drawn.
                If Node.Children.Count = 0 Then PertArrow(New PertClass.PertActivity With {.ParentNode = Node, .ChildNode = EndPertNode})
            Next
            ' Added last so that the loop above never gave End an outgoing link.
            Nodes.Add(EndPertNode)
            ' Both calls run before layout because the ES and LF values read during drawing come
            ' from them.
            StartPertNode.Forward()
            EndPertNode.Backward(0)

            ' Column PosX and row PosY share out the image; a node shows its name and ES/LF, an
            ' arrow its task's name, in red where the arrow or event has no float.
            V_OFFSET = bitMap.Height \ (StartPertNode.SetPosition(0, 0) + 1)
            ' Start's Depth divides the width into columns; a width of 900 and a depth of 6 give
            ' 150 px.
            H_OFFSET = bitMap.Width \ StartPertNode.Depth
            ' The box takes a third of the column, and the remaining two thirds are the gap that
            ' arrows cross and labels fit into. For example, 150 px gives a 50 px box and a 100 px
            ' gap.
            NODE_WIDTH = H_OFFSET \ 3
            ' Two text lines plus 2 px, matching the name and ES/LF string drawn inside the box.
            NODE_HEIGHT = 2 * f.Height + 2
            For Each Node As PertClass.PertNode In Nodes
                ' IIf returns an Object, and late binding passes it on as a Pen; an event whose ES
                ' equals its LF is outlined in red.
                g.DrawRectangle(IIf(Node.ES = Node.LF, RedPen, MyPen), H_OFFSET * Node.PosX, V_OFFSET * Node.PosY, NODE_WIDTH - 1, NODE_HEIGHT)
                ' The name goes on the first line and "ES/LF" on the second, inset 1 px from the
                ' box corner.
                g.DrawString(Node.Name & vbCrLf & Node.ES & "/" & Node.LF, f, MySolidBrush, H_OFFSET * Node.PosX + 1, V_OFFSET * Node.PosY + 1)
                For Each Arrow As PertClass.PertConnector In Node.Children
                    ' Each arrow runs from the middle of the source box's right side to the middle
                    ' of the target box's left side.
                    Dim X1 As Integer = H_OFFSET * Node.PosX + NODE_WIDTH, X2 As Integer = H_OFFSET * Arrow.Node.PosX
                    Dim Y1 As Integer = V_OFFSET * Node.PosY + NODE_HEIGHT \ 2, Y2 As Integer = V_OFFSET * Arrow.Node.PosY + NODE_HEIGHT \ 2
                    ' An arrow is red when the target's LF minus the source's ES equals the
                    ' activity's duration.
                    g.DrawLine(IIf(Arrow.Node.LF - Node.ES = Arrow.Activity.Duration, RedPen, MyPen), X1, Y1, X2, Y2)
                    ' Two 4 px strokes meeting at the target point form the arrowhead.
                    g.DrawLine(MyPen, X2 - 4, Y2 - 3, X2, Y2)
                    g.DrawLine(MyPen, X2 - 4, Y2 + 3, X2, Y2)
                    ' Only task arrows have a Name; the added links to End are skipped here.
                    If Not Arrow.Activity.Name Is Nothing Then
                        ' The task is fetched again for each arrow because its progress and end
                        ' dates decide the label colour.
                        Task = SmSession.ObjectStore.RetrieveObject(Arrow.Activity.ClassID, Arrow.Activity.ObjectID)
                        ' Finished no later than planned: green; finished late, or unfinished past
                        ' its planned end: red.
                        If Task.Data.ValueAsInteger("CN_PROGRESS") = 100 And Task.Data.ValueAsDate("CN_RESULT_END") <= Task.Data.ValueAsDate("CN_PLAN_END") Then
                            ' The label is centred on the arrow's midpoint and raised one line
                            ' height so that it sits above the line.
                            EllipsesDrawStringForTaskCompletedOnTime(f, Arrow.Activity.Name, (X1 + X2) \ 2, (Y1 + Y2) \ 2 - f.Height)
                        ElseIf Task.Data.ValueAsInteger("CN_PROGRESS") = 100 Or Task.Data.ValueAsDate("CN_PLAN_END") < Date.Today.ToOADate Then
                            ' This branch is reached for a finished task that ended after its
                            ' planned end, or an unfinished one whose planned end is before
                            ' today's OA date.
                            EllipsesDrawStringForTaskDelayed(f, Arrow.Activity.Name, (X1 + X2) \ 2, (Y1 + Y2) \ 2 - f.Height)
                        Else
                            ' Any other task, such as one not yet due, gets a black label.
                            EllipsesDrawString(f, Arrow.Activity.Name, (X1 + X2) \ 2, (Y1 + Y2) \ 2 - f.Height)
                        End If
                    End If
                Next
            Next
        End If

        ' Sets the content type before the bytes are written so the browser treats the body as an
        ' image.
        Response.ContentType = "image/png"
        bitMap.Save(Response.OutputStream, Imaging.ImageFormat.Png)
        ' The disposal happens before Response.End, because Response.End stops the request by
        ' raising a ThreadAbortException and code after it would not run.
        g.Dispose()
        bitMap.Dispose()
        Response.End()
    End Sub

    ''' <summary>
    ''' The lists start empty but not null, so PertArrow and the Children.Count check can use them
    ''' right away.
    ''' </summary>
    Private Function NewPertNode(ByVal Name As String) As PertClass.PertNode
        Return New PertClass.PertNode With {.Name = Name, .Children = New ArrayList, .Parents = New ArrayList}
    End Function

    ''' <summary>
    ''' Joins the activity's two events, in both directions.
    ''' </summary>
    Private Sub PertArrow(ByVal Activity As PertClass.PertActivity)
        ' Children drives the drawing loop and the check for events with no outgoing link; Parents
        ' lets an event reach the activities that end at it.
        Activity.ParentNode.Children.Add(New PertClass.PertConnector(Activity.ChildNode, Activity))
        Activity.ChildNode.Parents.Add(New PertClass.PertConnector(Activity.ParentNode, Activity))
    End Sub

    ''' <summary>
    ''' Adds an activity, keyed "T" & object id, for every task under TaskNode that has no children,
    ''' depth first; each ends at its own event named by its WBS code.
    ''' </summary>
    Private Sub AddPertActivities(ByRef TaskNode As ISmObject, ByRef Activities As Collection)
        ' Passing Nothing retrieves the children without a filter; an empty result marks a leaf.
        Dim Children As ISmObjects = TaskNode.RetrieveChildren(Nothing)
        Dim i As Integer
        ' Only leaves of the task class become activities, so parent objects appear only through
        ' their leaves. An object reached twice throws on the duplicate "T" key.
        If Children.Count = 0 And TaskNode.ClassId = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "TASK_CLASS")).ClassId Then
            Activities.Add(New PertClass.PertActivity With {.ClassID = TaskNode.ClassId, .ObjectID = TaskNode.ObjectId, .Name = TaskNode.Data.ValueAsString(GetRealName(SmSession, "PMS_NAME")),
                .WBSCode = TaskNode.Data.ValueAsString("CN_WBS_CODE"), .Duration = TaskNode.Data.ValueAsInteger("CN_TERM"), .ChildNode = NewPertNode(TaskNode.Data.ValueAsString("CN_WBS_CODE"))}, "T" & TaskNode.ObjectId)
        End If
        ' The recursion goes into every child whatever its class, so tasks under other objects are
        ' still found.
        For i = 0 To Children.Count - 1
            AddPertActivities(Children.Item(i), Activities)
        Next
    End Sub

    ''' <summary>
    ''' The label box is as wide as the gap between boxes (H_OFFSET - NODE_WIDTH) and one line high,
    ''' centred on X. For example, a 100 px gap at X = 300 spans 250 to 350. This helper draws in
    ''' green; the two helpers below are the same apart from the brush.
    ''' </summary>
    Private Sub EllipsesDrawStringForTaskCompletedOnTime(ByRef f As Font, ByRef Name As String, ByVal X As Integer, ByVal Y As Integer)

        Dim iLengthInPixels As Integer
        iLengthInPixels = H_OFFSET - NODE_WIDTH
        Dim rectf As New RectangleF(0, 0, iLengthInPixels, f.Height)
        ' LineLimit draws only whole lines, and the box holds one, so a long name is cut with an
        ' ellipsis instead of wrapping.
        Dim strfmt As New StringFormat(StringFormatFlags.LineLimit)
        strfmt.Trimming = StringTrimming.EllipsisCharacter
        strfmt.Alignment = StringAlignment.Center
        ' iLengthInPixels / 2 is a Double and RectangleF.Offset takes Singles, so an odd width
        ' centres on a half pixel.
        rectf.Offset(X - (iLengthInPixels / 2), Y)
        g.DrawString(Name, f, Drawing.Brushes.Green, rectf, strfmt)
        rectf.Offset(0, 0)
        strfmt = Nothing
        rectf = Nothing

    End Sub

    ''' <summary>
    ''' The same as the green helper but with a red brush, used for late tasks.
    ''' </summary>
    Private Sub EllipsesDrawStringForTaskDelayed(ByRef f As Font, ByRef Name As String, ByVal X As Integer, ByVal Y As Integer)

        Dim iLengthInPixels As Integer
        iLengthInPixels = H_OFFSET - NODE_WIDTH
        Dim rectf As New RectangleF(0, 0, iLengthInPixels, f.Height)
        Dim strfmt As New StringFormat(StringFormatFlags.LineLimit)
        strfmt.Trimming = StringTrimming.EllipsisCharacter
        strfmt.Alignment = StringAlignment.Center
        rectf.Offset(X - (iLengthInPixels / 2), Y)
        g.DrawString(Name, f, Drawing.Brushes.Red, rectf, strfmt)
        rectf.Offset(0, 0)
        strfmt = Nothing
        rectf = Nothing

    End Sub


    ''' <summary>
    ''' The same as the green helper but with a black brush, used for tasks that are neither
    ''' finished on time nor late.
    ''' </summary>
    Private Sub EllipsesDrawString(ByRef f As Font, ByRef Name As String, ByVal X As Integer, ByVal Y As Integer)

        Dim iLengthInPixels As Integer
        iLengthInPixels = H_OFFSET - NODE_WIDTH
        Dim rectf As New RectangleF(0, 0, iLengthInPixels, f.Height)
        Dim strfmt As New StringFormat(StringFormatFlags.LineLimit)
        strfmt.Trimming = StringTrimming.EllipsisCharacter
        strfmt.Alignment = StringAlignment.Center
        rectf.Offset(X - (iLengthInPixels / 2), Y)
        g.DrawString(Name, f, Drawing.Brushes.Black, rectf, strfmt)
        rectf.Offset(0, 0)
        strfmt = Nothing
        rectf = Nothing

    End Sub

    Private Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Unload
    End Sub

    'Set default date
    Protected Sub DrawGantt(ByRef TaskNode As ISmObject, ByVal StartDate As Date, _
                    ByVal MonthDiff As Integer, ByVal Ratio As Double)

        ' Draws one task's planned and actual bars as pen-p outlines in row TaskIteration. It then
        ' recurses into the children in WBS order, and each child first advances TaskIteration by
        ' one. With 10 px per row the image must be at least 10 × (number of tasks) px tall to
        ' show them all.
        Dim pStartDate As Date
        Dim pEndDate As Date
        Dim rStartDate As Date
        Dim rEndDate As Date

        ' An empty date falls back to StartDate, which puts that bar edge at x = 0; a present
        ' value is converted from a string by implicit CDate under the current culture.
        If TaskNode.Data.ValueAsString("CN_PLAN_START") Is Nothing Then
            pStartDate = StartDate
        Else
            pStartDate = TaskNode.Data.ValueAsString("CN_PLAN_START")
        End If
        If TaskNode.Data.ValueAsString("CN_PLAN_END") Is Nothing Then
            pEndDate = StartDate
        Else
            pEndDate = TaskNode.Data.ValueAsString("CN_PLAN_END")
        End If
        If TaskNode.Data.ValueAsString("CN_RESULT_START") Is Nothing Then
            rStartDate = StartDate
        Else
            rStartDate = TaskNode.Data.ValueAsString("CN_RESULT_START")
        End If
        If TaskNode.Data.ValueAsString("CN_RESULT_END") Is Nothing Then
            rEndDate = StartDate
        Else
            rEndDate = TaskNode.Data.ValueAsString("CN_RESULT_END")
        End If

        'Planned Task Time
        If CInt(DateDiff("d", StartDate, pEndDate) * Ratio - DateDiff("d", StartDate, pStartDate) * Ratio) = 0 Then
            ' Each task gets a 10 px row: the planned bar fills the top 5 px and the actual bar
            ' the lower 5 px. A bar of no length is drawn as a 5 px mark at its start.
            g.DrawRectangle(p, CInt(DateDiff("d", StartDate, pStartDate) * Ratio), 10 * TaskIteration, 5, 5)
        Else
            ' The width is the end offset minus the start offset in pixels. For example, with a
            ' Ratio of 2, a start 5 days in and an end 12 days in give x = 10 and a width of 14.
            g.DrawRectangle(p, CInt(DateDiff("d", StartDate, pStartDate) * Ratio), 10 * TaskIteration, CInt(DateDiff("d", StartDate, pEndDate) * Ratio - DateDiff("d", StartDate, pStartDate) * Ratio), 5)
        End If
        'Task Result Time	    
        If CInt(DateDiff("d", StartDate, rEndDate) * Ratio - DateDiff("d", StartDate, rStartDate) * Ratio) = 0 Then
            ' The actual bar sits 5 px lower in the same row.
            g.DrawRectangle(p, CInt(DateDiff("d", StartDate, rStartDate) * Ratio), 10 * TaskIteration + 5, 5, 5)
        Else
            g.DrawRectangle(p, CInt(DateDiff("d", StartDate, rStartDate) * Ratio), 10 * TaskIteration + 5, CInt(DateDiff("d", StartDate, rEndDate) * Ratio - DateDiff("d", StartDate, rStartDate) * Ratio), 5)
        End If

        Dim objs As ISmObjects
        Dim i As Integer
        Dim sqlQuery1 As ISmSimpleQuery
        Dim Query As String
        ' Children come from the tree table by parent object id, sorted by WBS code, so sibling
        ' rows follow WBS order.
        sqlQuery1 = SmSession.ObjectStore.NewSimpleQuery
        Query = "select b.object_id OBJECT_ID, b.class_id CLASS_ID , CN_PLAN_START, b.CN_PLAN_END, b.CN_RESULT_START, b.CN_RESULT_END from pms_tree a, tn_pms b "
        Query = Query & " Where b.object_id = a.son_object_id And par_object_id = " & TaskNode.ObjectId
        Query = Query & " order by b.cn_wbs_code "
        sqlQuery1.SelectStatement = Query
        sqlQuery1.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.SmConnectionAndStruct
        sqlQuery1.Run()
        ' Builds session objects from the query rows so the recursive call can read the same date
        ' fields through Data.
        objs = SmSession.ObjectStore.ObjectsFromData(sqlQuery1.QueryResult, True)
        For i = 0 To objs.Count - 1
            ' The increment comes before the recursion, so a depth-first walk gives every task its
            ' own row in tree order.
            TaskIteration = TaskIteration + 1
            Me.DrawGantt(objs.Item(i), StartDate, MonthDiff, Ratio)
        Next

    End Sub

    Protected Sub DrawResource(ByRef TaskNode As ISmObject, ByVal StartDate As Date, _
                    ByVal MonthDiff As Integer, ByVal Ratio As Double)
        ' For a task-class node, this reads each assignment of a listed user. It adds planned
        ' man-months by month and by person, planned man-months up to today by person, and actual
        ' man-months scaled by progress. It then draws that user's planned and actual bars.
        ' Finally it recurses into the children in WBS order, so every task in the subtree adds to
        ' the same shared arrays.
        Dim k As Integer, j As Integer, tmp As Double, i As Integer
        Dim iUserId As Integer
        Dim pStartDate As Date
        Dim pEndDate As Date
        Dim rStartDate As Date
        Dim rEndDate As Date
        Dim MM1 As SmRecordList ' Record set for Plan MM
        Dim sStartD As Date
        Dim sEndD As Date


        ' Objects of other classes, such as the schedule root, add nothing but are still walked
        ' for their children.
        If (TaskNode.ClassId = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "TASK_CLASS")).ClassId) Then

            ' An empty date becomes StartDate, so a task with no dates counts one day in
            ' StartDate's month and its bars start at x = 0.
            If TaskNode.Data.ValueAsString("CN_PLAN_START") Is Nothing Then
                pStartDate = StartDate
            Else
                pStartDate = TaskNode.Data.ValueAsString("CN_PLAN_START")
            End If
            If TaskNode.Data.ValueAsString("CN_PLAN_END") Is Nothing Then
                pEndDate = StartDate
            Else
                pEndDate = TaskNode.Data.ValueAsString("CN_PLAN_END")
            End If
            If TaskNode.Data.ValueAsString("CN_RESULT_START") Is Nothing Then
                rStartDate = StartDate
            Else
                rStartDate = TaskNode.Data.ValueAsString("CN_RESULT_START")
            End If
            If TaskNode.Data.ValueAsString("CN_RESULT_END") Is Nothing Then
                rEndDate = StartDate
            Else
                rEndDate = TaskNode.Data.ValueAsString("CN_RESULT_END")
            End If
            'Draw Resource Allocation
            Dim sqlQueryPlan As ISmSimpleQuery
            sqlQueryPlan = SmSession.ObjectStore.NewSimpleQuery
            ' The task id and the user ids are concatenated into the SQL text; the user ids were
            ' made numeric in Page_Load.
            sqlQueryPlan.SelectStatement = "select * from PMS_TASKUSER where CN_TASK_ID = " & TaskNode.ObjectId & " AND CN_RELUSER_ID in ("

            ' Builds a comma-separated id list from the 1-based UserCollection, with a comma
            ' before every id except the first.
            For k = 0 To UserCollection.Count - 1
                If k <> 0 Then sqlQueryPlan.SelectStatement = sqlQueryPlan.SelectStatement & ","
                sqlQueryPlan.SelectStatement += UserCollection.Item(k + 1)
            Next
            sqlQueryPlan.SelectStatement = sqlQueryPlan.SelectStatement & ")"
            sqlQueryPlan.Run()

            ' One record per assignment of a listed user to this task; each one adds to its user's
            ' row.
            MM1 = sqlQueryPlan.QueryResult

            If MM1.RecordCount > 0 Then
                Dim MonthDiffPlan1 As Integer
                Dim MonthDiffPlan2 As Integer

                For k = 0 To MM1.RecordCount - 1
                    ' MonthDiffPlan1 is the month column of the actual start and MonthDiffPlan2
                    ' that of the planned start, both counted from the snapped StartDate.
                    MonthDiffPlan1 = DateDiff("m", StartDate, rStartDate)
                    MonthDiffPlan2 = DateDiff("m", StartDate, pStartDate)
                    ' Finds the assigned user's row index through the "U" key set up in Page_Load.
                    iUserId = UserNames("U" & MM1.ValueAsString("CN_RELUSER_ID", k))
                  
                    ' One pass per calendar month from the planned start month to the planned end
                    ' month, inclusive; Jan 20 to Mar 10 gives j = 0, 1, 2.
                    For j = 0 To pEndDate.Year * 12 + pEndDate.Month - pStartDate.Year * 12 - pStartDate.Month
                        If j = 0 Then
                            ' A plan inside a single month counts its inclusive days times rate /
                            ' 100 over that month's length. For example, Jan 10 to Jan 19 at rate
                            ' 50 gives 10 × 50 / (100 × 31) ≈ 0.161.
                            If pEndDate.Year * 12 + pEndDate.Month = pStartDate.Year * 12 + pStartDate.Month Then
                                tmp = (1 + DateDiff(DateInterval.Day, pStartDate, pEndDate)) * MM1.Value("CN_PRATE", k) / (100 * Date.DaysInMonth(pStartDate.Year, pStartDate.Month))
                                PlanMMbyPerson.SetValue(PlanMMbyPerson.GetValue(iUserId) + tmp, iUserId)
                                PlanMMbyMonth.SetValue(PlanMMbyMonth.GetValue(MonthDiffPlan2 + j) + tmp, MonthDiffPlan2 + j)
                            Else
                                If pStartDate.Month < 12 Then
                                    ' First month of a multi-month plan: counts from pStartDate to
                                    ' the end of its month. For example, the 21st of a 30-day
                                    ' month at rate 100 gives 10*100/(100*30) ≈ 0.333.
                                    tmp = DateDiff(DateInterval.Day, pStartDate, New Date(pStartDate.Year, pStartDate.Month + 1, 1)) * MM1.Value("CN_PRATE", k) / (100 * Date.DaysInMonth(DateAdd(DateInterval.Month, j, pStartDate).Year, DateAdd(DateInterval.Month, j, pStartDate).Month))
                                Else
                                    ' A December start uses Jan 1 of the next year, because New
                                    ' Date(year, 13, 1) would throw.
                                    tmp = DateDiff(DateInterval.Day, pStartDate, New Date(pStartDate.Year + 1, 1, 1)) * MM1.Value("CN_PRATE", k) / (100 * Date.DaysInMonth(DateAdd(DateInterval.Month, j, pStartDate).Year, DateAdd(DateInterval.Month, j, pStartDate).Month))
                                End If
                                PlanMMbyPerson.SetValue(PlanMMbyPerson.GetValue(iUserId) + tmp, iUserId)
                                PlanMMbyMonth.SetValue(PlanMMbyMonth.GetValue(MonthDiffPlan2 + j) + tmp, MonthDiffPlan2 + j)
                            End If
                        Else
                            If j = pEndDate.Year * 12 + pEndDate.Month - pStartDate.Year * 12 - pStartDate.Month Then
                                ' The last month counts the days from its first to pEndDate
                                ' inclusive. For example, an end on Mar 10 at rate 100 gives 10 /
                                ' 31 ≈ 0.323.
                                tmp = (1 + DateDiff(DateInterval.Day, New Date(pEndDate.Year, pEndDate.Month, 1), pEndDate)) * MM1.Value("CN_PRATE", k) / (100 * Date.DaysInMonth(pEndDate.Year, pEndDate.Month))
                                PlanMMbyPerson.SetValue(PlanMMbyPerson.GetValue(iUserId) + tmp, iUserId)
                                PlanMMbyMonth.SetValue(PlanMMbyMonth.GetValue(MonthDiffPlan2 + j) + tmp, MonthDiffPlan2 + j)
                            Else
                                ' Each whole month in between adds rate / 100, for example 0.5 at
                                ' rate 50.
                                tmp = MM1.Value("CN_PRATE", k) / 100
                                PlanMMbyPerson.SetValue(PlanMMbyPerson.GetValue(iUserId) + tmp, iUserId)
                                PlanMMbyMonth.SetValue(PlanMMbyMonth.GetValue(MonthDiffPlan2 + j) + tmp, MonthDiffPlan2 + j)
                            End If
                        End If
                    Next

                    '8331     calculate the planed mm only for the days until today                   
                    sStartD = Date.Today
                    sEndD = Date.Today
                    ' Both dates are held to today or earlier: sStartD is the earlier of today and
                    ' the plan start, and sEndD the earlier of today and the plan end. The monthly
                    ' split below repeats the plan calculation over that range.
                    If Date.Compare(sStartD, pStartDate) > 0 Then
                        sStartD = pStartDate
                    End If
                    If Date.Compare(sEndD, pEndDate) > 0 Then
                        sEndD = pEndDate
                    End If
                    For j = 0 To sEndD.Year * 12 + sEndD.Month - sStartD.Year * 12 - sStartD.Month
                        If j = 0 Then
                            If sEndD.Year * 12 + sEndD.Month = sStartD.Year * 12 + sStartD.Month Then
                                tmp = (1 + DateDiff(DateInterval.Day, sStartD, sEndD)) * MM1.Value("CN_PRATE", k) / (100 * Date.DaysInMonth(sStartD.Year, sStartD.Month))
                                PlanMMbyPersonUntilToday.SetValue(PlanMMbyPersonUntilToday.GetValue(iUserId) + tmp, iUserId)
                            Else
                                If pStartDate.Month < 12 Then
                                    tmp = DateDiff(DateInterval.Day, sStartD, New Date(sStartD.Year, sStartD.Month + 1, 1)) * MM1.Value("CN_PRATE", k) / (100 * Date.DaysInMonth(DateAdd(DateInterval.Month, j, sStartD).Year, DateAdd(DateInterval.Month, j, sStartD).Month))
                                Else
                                    tmp = DateDiff(DateInterval.Day, sStartD, New Date(sStartD.Year + 1, 1, 1)) * MM1.Value("CN_PRATE", k) / (100 * Date.DaysInMonth(DateAdd(DateInterval.Month, j, sStartD).Year, DateAdd(DateInterval.Month, j, sStartD).Month))
                                End If
                                PlanMMbyPersonUntilToday.SetValue(PlanMMbyPersonUntilToday.GetValue(iUserId) + tmp, iUserId)
                            End If
                        Else
                            If j = sEndD.Year * 12 + sEndD.Month - sStartD.Year * 12 - sStartD.Month Then
                                tmp = (1 + DateDiff(DateInterval.Day, New Date(sEndD.Year, sEndD.Month, 1), sEndD)) * MM1.Value("CN_PRATE", k) / (100 * Date.DaysInMonth(sEndD.Year, sEndD.Month))
                                PlanMMbyPersonUntilToday.SetValue(PlanMMbyPersonUntilToday.GetValue(iUserId) + tmp, iUserId)
                            Else
                                tmp = MM1.Value("CN_PRATE", k) / 100
                                PlanMMbyPersonUntilToday.SetValue(PlanMMbyPersonUntilToday.GetValue(iUserId) + tmp, iUserId)
                            End If
                        End If
                    Next

                    ' The actual range is split into months the same way. Each amount is also
                    ' scaled by CN_PROGRESS / 100, which is why the divisor is 10000: a whole
                    ' month at rate 100 and progress 50 gives 100 × 50 / 10000 = 0.5.
                    For i = 0 To rEndDate.Year * 12 + rEndDate.Month - rStartDate.Year * 12 - rStartDate.Month
                        If i = 0 Then
                            If rEndDate.Year * 12 + rEndDate.Month = rStartDate.Year * 12 + rStartDate.Month Then
                                ' CN_PROGRESS is read as a string and converted to a number
                                ' implicitly in the arithmetic.
                                tmp = (1 + DateDiff(DateInterval.Day, rStartDate, rEndDate)) * MM1.Value("CN_PRATE", k) * TaskNode.Data.ValueAsString("CN_PROGRESS") / (10000 * Date.DaysInMonth(rStartDate.Year, rStartDate.Month))
                                ResultMMbyPerson.SetValue(ResultMMbyPerson.GetValue(iUserId) + tmp, iUserId)
                                ' Actual amounts go into the month columns counted from the actual
                                ' start, not the planned one.
                                ResultMMbyMonth.SetValue(ResultMMbyMonth.GetValue(MonthDiffPlan1 + i) + tmp, MonthDiffPlan1 + i)
                            Else
                                If rStartDate.Month < 12 Then
                                    tmp = DateDiff(DateInterval.Day, rStartDate, New Date(rStartDate.Year, rStartDate.Month + 1, 1)) * MM1.Value("CN_PRATE", k) * TaskNode.Data.ValueAsString("CN_PROGRESS") / (10000 * Date.DaysInMonth(DateAdd(DateInterval.Month, i, rStartDate).Year, DateAdd(DateInterval.Month, i, rStartDate).Month))
                                Else
                                    tmp = DateDiff(DateInterval.Day, rStartDate, New Date(rStartDate.Year + 1, 1, 1)) * MM1.Value("CN_PRATE", k) * TaskNode.Data.ValueAsString("CN_PROGRESS") / (10000 * Date.DaysInMonth(DateAdd(DateInterval.Month, i, rStartDate).Year, DateAdd(DateInterval.Month, i, rStartDate).Month))
                                End If
                                ResultMMbyPerson.SetValue(ResultMMbyPerson.GetValue(iUserId) + tmp, iUserId)
                                ResultMMbyMonth.SetValue(ResultMMbyMonth.GetValue(MonthDiffPlan1 + i) + tmp, MonthDiffPlan1 + i)
                            End If
                        Else
                            If i = rEndDate.Year * 12 + rEndDate.Month - rStartDate.Year * 12 - rStartDate.Month Then
                                tmp = (1 + DateDiff(DateInterval.Day, New Date(rEndDate.Year, rEndDate.Month, 1), rEndDate)) * MM1.Value("CN_PRATE", k) * TaskNode.Data.ValueAsString("CN_PROGRESS") / (10000 * Date.DaysInMonth(rEndDate.Year, rEndDate.Month))
                                ResultMMbyPerson.SetValue(ResultMMbyPerson.GetValue(iUserId) + tmp, iUserId)
                                ResultMMbyMonth.SetValue(ResultMMbyMonth.GetValue(MonthDiffPlan1 + i) + tmp, MonthDiffPlan1 + i)
                            Else
                                tmp = MM1.Value("CN_PRATE", k) * TaskNode.Data.ValueAsString("CN_PROGRESS") / 10000
                                ResultMMbyPerson.SetValue(ResultMMbyPerson.GetValue(iUserId) + tmp, iUserId)
                                ResultMMbyMonth.SetValue(ResultMMbyMonth.GetValue(MonthDiffPlan1 + i) + tmp, MonthDiffPlan1 + i)
                            End If
                        End If
                    Next

                    '********************  New Short Term Code start here *********************
                    DrawPlaned(DateDiff("d", StartDate, pStartDate) * Ratio, RowHeight * iUserId + 3, DateDiff("d", StartDate, pEndDate) * Ratio)
                    ' The planned bar is drawn at row top + 3 and the actual bar at + 11. Each bar
                    ' fills y + 1 to y + 7, so a 20 px row holds both. A finished task is drawn as
                    ' delayed, on time or early by comparing its actual end with its planned end.
                    If TaskNode.Data.ValueAsString("CN_PROGRESS") = 100 Then
                        If Date.Compare(rEndDate, pEndDate) > 0 Then
                            DrawDelayed(DateDiff("d", StartDate, rStartDate) * Ratio, RowHeight * iUserId + 11, DateDiff("d", StartDate, rEndDate) * Ratio)
                        Else
                            If Date.Compare(rEndDate, pEndDate) = 0 Then
                                DrawFinishedontime(DateDiff("d", StartDate, rStartDate) * Ratio, RowHeight * iUserId + 11, DateDiff("d", StartDate, rEndDate) * Ratio)
                            Else
                                DrawEarlyfinished(DateDiff("d", StartDate, rStartDate) * Ratio, RowHeight * iUserId + 11, DateDiff("d", StartDate, rEndDate) * Ratio)
                            End If
                        End If
                    Else
                        ' An unfinished task counts as behind if its actual end is before today or
                        ' after its planned end.
                        If Date.Compare(rEndDate, Date.Today) < 0 Or Date.Compare(rEndDate, pEndDate) > 0 Then
                            Dim iProgress As Integer
                            ' Negative progress is treated as 0 so that the split point does not
                            ' move left of the bar's start.
                            If CInt(TaskNode.Data.ValueAsInteger("CN_PROGRESS")) < 0 Then
                                iProgress = 0
                            Else
                                iProgress = TaskNode.Data.ValueAsInteger("CN_PROGRESS")
                            End If
                            Dim iPxForDelayed As Integer
                            ' The width of the actual bar in pixels. For example, with x from 20
                            ' to 120 and progress 40, the split falls at 20 + 40 = 60: the darker
                            ' bar runs from 20 to 60 and the lighter one from 60 to 120.
                            iPxForDelayed = DateDiff("d", StartDate, rEndDate) * Ratio - DateDiff("d", StartDate, rStartDate) * Ratio
                            DrawDelayed(DateDiff("d", StartDate, rStartDate) * Ratio, RowHeight * iUserId + 11, CInt(DateDiff("d", StartDate, rStartDate) * Ratio) + CInt(iPxForDelayed * iProgress / 100))
                            DrawDelayed2(CInt(DateDiff("d", StartDate, rStartDate) * Ratio) + CInt(iPxForDelayed * iProgress / 100), RowHeight * iUserId + 11, DateDiff("d", StartDate, rEndDate) * Ratio)
                        Else
                            ' Tasks not behind schedule get the in-progress bar over their whole
                            ' actual range.
                            DrawInprogress(DateDiff("d", StartDate, rStartDate) * Ratio, RowHeight * iUserId + 11, DateDiff("d", StartDate, rEndDate) * Ratio)
                        End If
                    End If
                    '********************   New Short Term Code end here   ********************
                Next k
            End If


        End If


        'Draw the next task

        Dim objs As ISmObjects
        Dim i1 As Integer
        Dim sqlQuery1 As ISmSimpleQuery
        Dim Query As String
        ' The same child query as in DrawGantt, which also reads CN_PROGRESS.
        Query = "select b.object_id OBJECT_ID, b.class_id CLASS_ID , CN_PLAN_START, b.CN_PLAN_END, b.CN_RESULT_START, b.CN_RESULT_END, b.CN_PROGRESS from pms_tree a, tn_pms b "
        Query = Query & " Where b.object_id = a.son_object_id And par_object_id = " & TaskNode.ObjectId
        Query = Query & " order by b.cn_wbs_code "
        sqlQuery1 = SmSession.ObjectStore.NewSimpleQuery
        sqlQuery1.SelectStatement = Query
        sqlQuery1.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.SmConnectionAndStruct
        sqlQuery1.Run()
        objs = SmSession.ObjectStore.ObjectsFromData(sqlQuery1.QueryResult, True)
        For i1 = 0 To objs.Count - 1
            TaskIteration = TaskIteration + 1
            ' The recursion is depth-first. Bars go into the user's row, not a task row, so
            ' overlapping tasks of one user are drawn over each other.
            Me.DrawResource(objs.Item(i1), StartDate, MonthDiff, Ratio)
        Next

    End Sub 'DrawResource





    '********************  New Short Term Code start here *********************
    Protected Sub DrawDelayed(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer)
        ' Paints a bar from x1 to x2 as seven 1 px horizontal lines from y1 + 1 to y1 + 7, each in
        ' its own shade, by changing MyPen's colour in place. When x1 = x2 it draws a 2 px stub so
        ' that a zero-length bar stays visible. MyPen keeps the last shade afterwards. The other
        ' bar helpers follow the same pattern with their own shades.
        If x1 = x2 Then
            MyPen.Color = Drawing.Color.FromArgb(203, 70, 79)
            g.DrawLine(MyPen, x1, y1 + 1, x1 + 1, y1 + 1)
            MyPen.Color = Drawing.Color.FromArgb(208, 76, 84)
            g.DrawLine(MyPen, x1, y1 + 2, x1 + 1, y1 + 2)
            MyPen.Color = Drawing.Color.FromArgb(216, 83, 92)
            g.DrawLine(MyPen, x1, y1 + 3, x1 + 1, y1 + 3)
            MyPen.Color = Drawing.Color.FromArgb(224, 94, 103)
            g.DrawLine(MyPen, x1, y1 + 4, x1 + 1, y1 + 4)
            MyPen.Color = Drawing.Color.FromArgb(235, 102, 109)
            g.DrawLine(MyPen, x1, y1 + 5, x1 + 1, y1 + 5)
            MyPen.Color = Drawing.Color.FromArgb(243, 113, 122)
            g.DrawLine(MyPen, x1, y1 + 6, x1 + 1, y1 + 6)
            MyPen.Color = Drawing.Color.FromArgb(250, 120, 129)
            g.DrawLine(MyPen, x1, y1 + 7, x1 + 1, y1 + 7)
        Else
            MyPen.Color = Drawing.Color.FromArgb(203, 70, 79)
            g.DrawLine(MyPen, x1, y1 + 1, x2, y1 + 1)
            MyPen.Color = Drawing.Color.FromArgb(208, 76, 84)
            g.DrawLine(MyPen, x1, y1 + 2, x2, y1 + 2)
            MyPen.Color = Drawing.Color.FromArgb(216, 83, 92)
            g.DrawLine(MyPen, x1, y1 + 3, x2, y1 + 3)
            MyPen.Color = Drawing.Color.FromArgb(224, 94, 103)
            g.DrawLine(MyPen, x1, y1 + 4, x2, y1 + 4)
            MyPen.Color = Drawing.Color.FromArgb(235, 102, 109)
            g.DrawLine(MyPen, x1, y1 + 5, x2, y1 + 5)
            MyPen.Color = Drawing.Color.FromArgb(243, 113, 122)
            g.DrawLine(MyPen, x1, y1 + 6, x2, y1 + 6)
            MyPen.Color = Drawing.Color.FromArgb(250, 120, 129)
            g.DrawLine(MyPen, x1, y1 + 7, x2, y1 + 7)
        End If
    End Sub
    ''' <summary>
    ''' Draws the part of a behind-schedule bar beyond the progress point, next to the DrawDelayed
    ''' part.
    ''' </summary>
    Protected Sub DrawDelayed2(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer)
        If x1 = x2 Then
            MyPen.Color = Drawing.Color.FromArgb(229, 162, 167)
            g.DrawLine(MyPen, x1, y1 + 1, x1 + 1, y1 + 1)
            MyPen.Color = Drawing.Color.FromArgb(231, 165, 169)
            g.DrawLine(MyPen, x1, y1 + 2, x1 + 1, y1 + 2)
            MyPen.Color = Drawing.Color.FromArgb(235, 169, 173)
            g.DrawLine(MyPen, x1, y1 + 3, x1 + 1, y1 + 3)
            MyPen.Color = Drawing.Color.FromArgb(239, 174, 179)
            g.DrawLine(MyPen, x1, y1 + 4, x1 + 1, y1 + 4)
            MyPen.Color = Drawing.Color.FromArgb(245, 178, 182)
            g.DrawLine(MyPen, x1, y1 + 5, x1 + 1, y1 + 5)
            MyPen.Color = Drawing.Color.FromArgb(249, 184, 188)
            g.DrawLine(MyPen, x1, y1 + 6, x1 + 1, y1 + 6)
            MyPen.Color = Drawing.Color.FromArgb(252, 187, 192)
            g.DrawLine(MyPen, x1, y1 + 7, x1 + 1, y1 + 7)
        Else
            MyPen.Color = Drawing.Color.FromArgb(229, 162, 167)
            g.DrawLine(MyPen, x1, y1 + 1, x2, y1 + 1)
            MyPen.Color = Drawing.Color.FromArgb(231, 165, 169)
            g.DrawLine(MyPen, x1, y1 + 2, x2, y1 + 2)
            MyPen.Color = Drawing.Color.FromArgb(235, 169, 173)
            g.DrawLine(MyPen, x1, y1 + 3, x2, y1 + 3)
            MyPen.Color = Drawing.Color.FromArgb(239, 174, 179)
            g.DrawLine(MyPen, x1, y1 + 4, x2, y1 + 4)
            MyPen.Color = Drawing.Color.FromArgb(245, 178, 182)
            g.DrawLine(MyPen, x1, y1 + 5, x2, y1 + 5)
            MyPen.Color = Drawing.Color.FromArgb(249, 184, 188)
            g.DrawLine(MyPen, x1, y1 + 6, x2, y1 + 6)
            MyPen.Color = Drawing.Color.FromArgb(252, 187, 192)
            g.DrawLine(MyPen, x1, y1 + 7, x2, y1 + 7)
        End If
    End Sub
    ''' <summary>
    ''' Draws a task's planned bar in the upper half of its user's row.
    ''' </summary>
    Protected Sub DrawPlaned(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer)
        If x1 = x2 Then
            MyPen.Color = Drawing.Color.FromArgb(255, 255, 255)
            g.DrawLine(MyPen, x1, y1 + 1, x1 + 1, y1 + 1)
            MyPen.Color = Drawing.Color.FromArgb(136, 136, 136)
            g.DrawLine(MyPen, x1, y1 + 2, x1 + 1, y1 + 2)
            MyPen.Color = Drawing.Color.FromArgb(142, 142, 142)
            g.DrawLine(MyPen, x1, y1 + 3, x1 + 1, y1 + 3)
            MyPen.Color = Drawing.Color.FromArgb(149, 149, 149)
            g.DrawLine(MyPen, x1, y1 + 4, x1 + 1, y1 + 4)
            MyPen.Color = Drawing.Color.FromArgb(168, 168, 168)
            g.DrawLine(MyPen, x1, y1 + 5, x1 + 1, y1 + 5)
            MyPen.Color = Drawing.Color.FromArgb(178, 178, 178)
            g.DrawLine(MyPen, x1, y1 + 6, x1 + 1, y1 + 6)
            MyPen.Color = Drawing.Color.FromArgb(185, 185, 185)
            g.DrawLine(MyPen, x1, y1 + 7, x1 + 1, y1 + 7)
        Else
            MyPen.Color = Drawing.Color.FromArgb(255, 255, 255)
            g.DrawLine(MyPen, x1, y1 + 1, x2, y1 + 1)
            MyPen.Color = Drawing.Color.FromArgb(136, 136, 136)
            g.DrawLine(MyPen, x1, y1 + 2, x2, y1 + 2)
            MyPen.Color = Drawing.Color.FromArgb(142, 142, 142)
            g.DrawLine(MyPen, x1, y1 + 3, x2, y1 + 3)
            MyPen.Color = Drawing.Color.FromArgb(149, 149, 149)
            g.DrawLine(MyPen, x1, y1 + 4, x2, y1 + 4)
            MyPen.Color = Drawing.Color.FromArgb(168, 168, 168)
            g.DrawLine(MyPen, x1, y1 + 5, x2, y1 + 5)
            MyPen.Color = Drawing.Color.FromArgb(178, 178, 178)
            g.DrawLine(MyPen, x1, y1 + 6, x2, y1 + 6)
            MyPen.Color = Drawing.Color.FromArgb(185, 185, 185)
            g.DrawLine(MyPen, x1, y1 + 7, x2, y1 + 7)
        End If
    End Sub
    ''' <summary>
    ''' Used for unfinished tasks that are not behind schedule.
    ''' </summary>
    Protected Sub DrawInprogress(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer)
        If x1 = x2 Then
            MyPen.Color = Drawing.Color.FromArgb(86, 86, 86)
            g.DrawLine(MyPen, x1, y1 + 1, x1 + 1, y1 + 1)
            MyPen.Color = Drawing.Color.FromArgb(90, 90, 90)
            g.DrawLine(MyPen, x1, y1 + 2, x1 + 1, y1 + 2)
            MyPen.Color = Drawing.Color.FromArgb(94, 94, 94)
            g.DrawLine(MyPen, x1, y1 + 3, x1 + 1, y1 + 3)
            MyPen.Color = Drawing.Color.FromArgb(100, 100, 100)
            g.DrawLine(MyPen, x1, y1 + 4, x1 + 1, y1 + 4)
            MyPen.Color = Drawing.Color.FromArgb(106, 106, 106)
            g.DrawLine(MyPen, x1, y1 + 5, x1 + 1, y1 + 5)
            MyPen.Color = Drawing.Color.FromArgb(112, 112, 112)
            g.DrawLine(MyPen, x1, y1 + 6, x1 + 1, y1 + 6)
            MyPen.Color = Drawing.Color.FromArgb(117, 117, 117)
            g.DrawLine(MyPen, x1, y1 + 7, x1 + 1, y1 + 7)
        Else
            MyPen.Color = Drawing.Color.FromArgb(86, 86, 86)
            g.DrawLine(MyPen, x1, y1 + 1, x2, y1 + 1)
            MyPen.Color = Drawing.Color.FromArgb(90, 90, 90)
            g.DrawLine(MyPen, x1, y1 + 2, x2, y1 + 2)
            MyPen.Color = Drawing.Color.FromArgb(94, 94, 94)
            g.DrawLine(MyPen, x1, y1 + 3, x2, y1 + 3)
            MyPen.Color = Drawing.Color.FromArgb(100, 100, 100)
            g.DrawLine(MyPen, x1, y1 + 4, x2, y1 + 4)
            MyPen.Color = Drawing.Color.FromArgb(106, 106, 106)
            g.DrawLine(MyPen, x1, y1 + 5, x2, y1 + 5)
            MyPen.Color = Drawing.Color.FromArgb(112, 112, 112)
            g.DrawLine(MyPen, x1, y1 + 6, x2, y1 + 6)
            MyPen.Color = Drawing.Color.FromArgb(117, 117, 117)
            g.DrawLine(MyPen, x1, y1 + 7, x2, y1 + 7)
        End If
    End Sub
    ''' <summary>
    ''' Used for finished tasks whose actual end is before the planned end.
    ''' </summary>
    Protected Sub DrawEarlyfinished(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer)
        If x1 = x2 Then
            MyPen.Color = Drawing.Color.FromArgb(107, 167, 107)
            g.DrawLine(MyPen, x1, y1 + 1, x1 + 1, y1 + 1)
            MyPen.Color = Drawing.Color.FromArgb(113, 172, 113)
            g.DrawLine(MyPen, x1, y1 + 2, x1 + 1, y1 + 2)
            MyPen.Color = Drawing.Color.FromArgb(120, 180, 120)
            g.DrawLine(MyPen, x1, y1 + 3, x1 + 1, y1 + 3)
            MyPen.Color = Drawing.Color.FromArgb(130, 188, 130)
            g.DrawLine(MyPen, x1, y1 + 4, x1 + 1, y1 + 4)
            MyPen.Color = Drawing.Color.FromArgb(139, 199, 140)
            g.DrawLine(MyPen, x1, y1 + 5, x1 + 1, y1 + 5)
            MyPen.Color = Drawing.Color.FromArgb(149, 207, 149)
            g.DrawLine(MyPen, x1, y1 + 6, x1 + 1, y1 + 6)
            MyPen.Color = Drawing.Color.FromArgb(156, 214, 156)
            g.DrawLine(MyPen, x1, y1 + 7, x1 + 1, y1 + 7)
        Else
            MyPen.Color = Drawing.Color.FromArgb(107, 167, 107)
            g.DrawLine(MyPen, x1, y1 + 1, x2, y1 + 1)
            MyPen.Color = Drawing.Color.FromArgb(113, 172, 113)
            g.DrawLine(MyPen, x1, y1 + 2, x2, y1 + 2)
            MyPen.Color = Drawing.Color.FromArgb(120, 180, 120)
            g.DrawLine(MyPen, x1, y1 + 3, x2, y1 + 3)
            MyPen.Color = Drawing.Color.FromArgb(130, 188, 130)
            g.DrawLine(MyPen, x1, y1 + 4, x2, y1 + 4)
            MyPen.Color = Drawing.Color.FromArgb(139, 199, 140)
            g.DrawLine(MyPen, x1, y1 + 5, x2, y1 + 5)
            MyPen.Color = Drawing.Color.FromArgb(149, 207, 149)
            g.DrawLine(MyPen, x1, y1 + 6, x2, y1 + 6)
            MyPen.Color = Drawing.Color.FromArgb(156, 214, 156)
            g.DrawLine(MyPen, x1, y1 + 7, x2, y1 + 7)
        End If
    End Sub
    ''' <summary>
    ''' Used for finished tasks whose actual end equals the planned end.
    ''' </summary>
    Protected Sub DrawFinishedontime(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer)
        If x1 = x2 Then
            MyPen.Color = Drawing.Color.FromArgb(98, 128, 176)
            g.DrawLine(MyPen, x1, y1 + 1, x1 + 1, y1 + 1)
            MyPen.Color = Drawing.Color.FromArgb(104, 133, 181)
            g.DrawLine(MyPen, x1, y1 + 2, x1 + 1, y1 + 2)
            MyPen.Color = Drawing.Color.FromArgb(111, 141, 189)
            g.DrawLine(MyPen, x1, y1 + 3, x1 + 1, y1 + 3)
            MyPen.Color = Drawing.Color.FromArgb(121, 150, 197)
            g.DrawLine(MyPen, x1, y1 + 4, x1 + 1, y1 + 4)
            MyPen.Color = Drawing.Color.FromArgb(130, 159, 208)
            g.DrawLine(MyPen, x1, y1 + 5, x1 + 1, y1 + 5)
            MyPen.Color = Drawing.Color.FromArgb(140, 169, 216)
            g.DrawLine(MyPen, x1, y1 + 6, x1 + 1, y1 + 6)
            MyPen.Color = Drawing.Color.FromArgb(147, 176, 223)
            g.DrawLine(MyPen, x1, y1 + 7, x1 + 1, y1 + 7)
        Else
            MyPen.Color = Drawing.Color.FromArgb(98, 128, 176)
            g.DrawLine(MyPen, x1, y1 + 1, x2, y1 + 1)
            MyPen.Color = Drawing.Color.FromArgb(104, 133, 181)
            g.DrawLine(MyPen, x1, y1 + 2, x2, y1 + 2)
            MyPen.Color = Drawing.Color.FromArgb(111, 141, 189)
            g.DrawLine(MyPen, x1, y1 + 3, x2, y1 + 3)
            MyPen.Color = Drawing.Color.FromArgb(121, 150, 197)
            g.DrawLine(MyPen, x1, y1 + 4, x2, y1 + 4)
            MyPen.Color = Drawing.Color.FromArgb(130, 159, 208)
            g.DrawLine(MyPen, x1, y1 + 5, x2, y1 + 5)
            MyPen.Color = Drawing.Color.FromArgb(140, 169, 216)
            g.DrawLine(MyPen, x1, y1 + 6, x2, y1 + 6)
            MyPen.Color = Drawing.Color.FromArgb(147, 176, 223)
            g.DrawLine(MyPen, x1, y1 + 7, x2, y1 + 7)
        End If
    End Sub

    ''' <summary>
    ''' Declared without a type, so it is an Object used through late binding; only DrawGantt
    ''' outlines with it.
    ''' </summary>
    Private p = New Pen(Color.Black, 3)
    ''' <summary>
    ''' Created for each request in Page_Load; the bar helpers overwrite its Color.
    ''' </summary>
    Dim MyPen As Pen
    ''' <summary>
    ''' Outlines events whose ES equals their LF, and draws arrows whose duration fills the gap
    ''' between their events.
    ''' </summary>
    Dim RedPen = New Pen(Color.Red)
    ''' <summary>
    ''' The brush for all text figures, node names and ES/LF values.
    ''' </summary>
    Dim MySolidBrush As SolidBrush = New SolidBrush(Color.Black)
    Dim PlannedBrush As Drawing2D.LinearGradientBrush = New Drawing2D.LinearGradientBrush(New RectangleF(0, 0, 1, 8), Color.DarkGray, Color.LightGray, Drawing2D.LinearGradientMode.Vertical)
    Dim delayedBrush As Drawing2D.LinearGradientBrush
    Dim delayed2Brush As Drawing2D.LinearGradientBrush
    Dim inprogressBrush As Drawing2D.LinearGradientBrush
    Dim finishedontimeBrush As Drawing2D.LinearGradientBrush
    Dim earlyfinishedBrush As Drawing2D.LinearGradientBrush
    ''' <summary>
    ''' Starts at 0 for each page instance; DrawGantt uses it to pick the next 10 px row.
    ''' </summary>
    Dim TaskIteration As Integer
    ''' <summary>
    ''' Created in Page_Load from the requested size and disposed after the PNG is saved.
    ''' </summary>
    Dim bitMap As Bitmap
    Dim g As Graphics
    '********************   New Short Term Code end here   ********************

    'New Short-Term Plan 
    Protected SmSession As ISmSession


    Dim MyNlsUtility As SmarTeam.Std.Foundation.NlsUtility

    ''' <summary>
    ''' Set only in the RSRC branch; DrawResource uses RowHeight to place each user's bars.
    ''' </summary>
    Dim RowHeight As Integer
    Dim ColumnWidth As Integer


    'Method for sorted collection
    Private UserNames As Collection = New Collection
    ''' <summary>
    ''' Holds the user ids as strings, without keys, in row order, for building DrawResource's id
    ''' list.
    ''' </summary>
    Private UserCollection As Collection = New Collection
    ''' <summary>
    ''' Sized in Page_Load for each request. The month arrays are indexed by months since the
    ''' snapped StartDate and the person arrays by row index.
    ''' </summary>
    Private PlanMMbyMonth As System.Array
    Private ResultMMbyMonth As System.Array
    Private PlanMMbyPerson As System.Array
    Private PlanMMbyPersonUntilToday As System.Array ' Planed M/M until today
    Private ResultMMbyPerson As System.Array
    ''' <summary>
    ''' The network's fixed first and last events, shared between the build and drawing steps in
    ''' Page_Load.
    ''' </summary>
    Dim StartPertNode As PertClass.PertNode
    Dim EndPertNode As PertClass.PertNode

    ''' <summary>
    ''' Int16 fields: an image size whose division gives more than 32767 throws OverflowException on
    ''' assignment.
    ''' </summary>
    Dim V_OFFSET As Int16
    Dim H_OFFSET As Int16
    Dim NODE_WIDTH As Int16
    Dim NODE_HEIGHT As Int16

End Class
