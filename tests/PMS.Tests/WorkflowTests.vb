Imports System.Net
Imports System.Net.Sockets
Imports System.Web.UI.HtmlControls
Imports SmarTeam.Std.Interop.SmarTeam.SmartFlow

' Approve as the workflow opens it: with the key of the step's event in the session. The sample flow
' process (71, 004_PMS/db/05_pms_flow.sql) carries schedule 101 and document 62; its working node
' "75% Review" has the project manager and the project leader as users.
Public Class WorkflowTests

    Private Shared Function Approve() As PMS.Approve
        Dim Page As PMS.Approve = NewPage(Of PMS.Approve)("GuiIdForWFEvent=wf1")
        Page.Session("wf1") = New SmFlowEvent With {.ProcessClassId = 4, .ProcessObjectId = 71, .NodeObjectId = 73, .ResponseObjectId = 75}
        [Call](Page, "Page_Load", Nothing, EventArgs.Empty)
        Return Page
    End Function

    <Fact>
    Public Sub ApproveReleasesTheFlowsObjectsWithTheScheduleTreeAndAddressesTheNodesUsers()
        Dim Page As PMS.Approve = Approve()
        Assert.Equal(8L, Sql("select count(*) from (select state from tn_pms where object_id between 101 and 107 union all select state from tn_document where object_id = 62) s join state t on t.object_id = s.state where t.tdm_name = 'Released'"))
        Assert.Equal("pms_pm@example.com;pms_pl@example.com", CType(Ctl(Page, "Text1"), HtmlInputText).Value)
        Assert.Equal("The schedule of Front Bumper Development is approved.", CType(Ctl(Page, "Text2"), HtmlInputText).Value)
    End Sub

    ' The configuration's SMTP names this machine: a listener on port 25 takes the mail.
    <Fact>
    Public Sub ApprovesMailGoesToTheConfiguredServer()
        Dim Listener As New TcpListener(IPAddress.Loopback, 25)
        Listener.Start()
        Dim Received = Threading.Tasks.Task.Run(Function() Smtp(Listener.AcceptTcpClient()))
        Dim Page As PMS.Approve = Approve()
        [Call](Page, "ImageButton1_Click", Nothing, New Web.UI.ImageClickEventArgs(0, 0))
        Dim Mail As String = Received.Result
        Listener.Stop()
        Assert.Contains("MAIL FROM: <admin@example.com>", Mail)
        Assert.Contains("RCPT TO: <pms_pl@example.com>", Mail)
        Assert.Contains("Subject: The schedule of Front Bumper Development is approved.", Mail)
    End Sub

    ' Answers a client as an SMTP server does and gives back what it sent.
    Private Shared Function Smtp(ByVal Connection As TcpClient) As String
        Dim Log As New Text.StringBuilder
        Using Reader As New StreamReader(Connection.GetStream()), Writer As New StreamWriter(Connection.GetStream())
            Writer.AutoFlush = True
            Writer.Write("220 localhost" & vbCrLf)
            Dim InData As Boolean
            Do
                Dim Line As String = Reader.ReadLine()
                If Line Is Nothing Then Exit Do
                Log.AppendLine(Line)
                If InData Then
                    If Line = "." Then InData = False : Writer.Write("250 OK" & vbCrLf)
                ElseIf Line.ToUpper().StartsWith("DATA") Then
                    InData = True : Writer.Write("354 go on" & vbCrLf)
                ElseIf Line.ToUpper().StartsWith("QUIT") Then
                    Writer.Write("221 bye" & vbCrLf) : Exit Do
                Else
                    Writer.Write("250 OK" & vbCrLf)
                End If
            Loop
        End Using
        Connection.Close()
        Return Log.ToString()
    End Function

End Class
