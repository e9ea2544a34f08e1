' Stand-in for the PDM system's workflow (SmartFlow): the flow store, its processes (Flow Process
' objects) with the objects they carry, their nodes, the responses that lead from a node to the next
' and each node's users, over the tables of stubs/Pdm/db/02_flow.sql. A new process is a new object of
' a flow class; the stand-in has no flowchart definitions, so its default flowchart holds the nodes
' the tables give the process (none for a new one), and initiating it only keeps the response and the
' comment.
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic

Namespace SmarTeam.Std.Interop.SmarTeam.SmartFlow

    ' The event that the workflow puts in the web session, under the key it hands the page it opens
    ' (GuiIdForWFEvent): the process, the node and the response of the step, and where to go next.
    Public Class SmFlowEvent
        Public ProcessClassId As Short
        Public ProcessObjectId As Integer
        Public NodeObjectId As Integer
        Public ResponseObjectId As Integer
        Public NextUrl As String
        Public TargetNextUrl As String
    End Class

    Public Class SmFlowStore
        Inherits ISmFlowStore

        Friend Sub New(ByVal Session As ISmSession)
            MyBase.New(Session)
        End Sub
    End Class

    ' Only handed back to the store by the callers.
    Public Class SmFlowSession
    End Class

    Public Class ISmFlowStore
        Friend ReadOnly Session As ISmSession
        Public ReadOnly FlowSession As New SmFlowSession

        Friend Sub New(ByVal Session As ISmSession)
            Me.Session = Session
        End Sub

        ' The process of that class and id.
        Public Function RetrieveFlowProcess(ByVal ClassId As Short, ByVal ObjectId As Integer) As SmFlowProcess
            Return New SmFlowProcess(Me, Session.ObjectStore.RetrieveObject(ClassId, ObjectId))
        End Function

        ' A new process: a new object of that flow class, not yet inserted.
        Public Function NewFlowProcess(ByVal ClassId As Short) As SmFlowProcess
            Return New SmFlowProcess(Me, Session.ObjectStore.NewObject(ClassId))
        End Function

        ' The node of that id; Nothing where there is none.
        Public Function OpenNode(ByVal NodeId As Integer) As ISmNode
            Return New ISmNodes(Me, "select object_id, tdm_name from tdm_sf_node where object_id = @p0", NodeId).FirstOrDefault()
        End Function

        ' The responses of every node.
        Public ReadOnly Property Responses As ISmResponses
            Get
                Return New ISmResponses("select object_id from tdm_sf_response order by object_id")
            End Get
        End Property
    End Class

    Public Class SmFlowProcess
        Private ReadOnly Store As ISmFlowStore
        Public ReadOnly SmObject As ISmObject
        Public Flowchart As SmFlowchart
        Friend Response As ISmResponse
        Friend Comment As String

        Friend Sub New(ByVal Store As ISmFlowStore, ByVal SmObject As ISmObject)
            Me.Store = Store
            Me.SmObject = SmObject
        End Sub

        Public ReadOnly Property ClassId As Short
            Get
                Return SmObject.ClassId
            End Get
        End Property

        Public ReadOnly Property ObjectId As Integer
            Get
                Return SmObject.ObjectId
            End Get
        End Property

        ' The nodes now waiting for their users' response, by id.
        Public Function GetWorkingNodes() As ISmNodes
            Return New ISmNodes(Store, "select object_id, tdm_name from tdm_sf_node where process_id = @p0 and working order by object_id", ObjectId)
        End Function

        Public Sub FillDefaults()
            SmObject.SetDefaultValues()
        End Sub

        ' The flowchart of the process's nodes, by id.
        Public Sub AttachDefaultFlowchart()
            Flowchart = New SmFlowchart(New ISmNodes(Store, "select object_id, tdm_name from tdm_sf_node where process_id = @p0 order by object_id", ObjectId))
        End Sub

        ' The process carries Obj: a TDM_SF_PROCS_CONT link from the process to it.
        Public Sub LinkObjectAsPrimary(ByVal Obj As ISmObject)
            PdmDb.Execute("insert into tdm_sf_procs_cont (class_id1, object_id1, class_id2, object_id2) values (@p0, @p1, @p2, @p3) on conflict do nothing", ClassId, ObjectId, Obj.ClassId, Obj.ObjectId)
        End Sub

        Public Sub InitiateProcess(ByVal FlowSession As SmFlowSession, ByVal Response As ISmResponse, ByVal Comment As String)
            Me.Response = Response
            Me.Comment = Comment
        End Sub

        ' The objects the process carries (its TDM_SF_PROCS_CONT links): one list a class, by class id,
        ' each by object id.
        Public ReadOnly Property ObjectsData As ISmMultiObjects
            Get
                Dim Result As New ISmMultiObjects
                Dim LastClass As Object = Nothing
                For Each Row As DataRow In PdmDb.Table("select class_id2, object_id2 from tdm_sf_procs_cont where class_id1 = @p0 and object_id1 = @p1 order by class_id2, object_id2", ClassId, ObjectId).Rows
                    If Not Row(0).Equals(LastClass) Then Result.Add(New ISmObjects)
                    LastClass = Row(0)
                    Result(Result.Count - 1).Add(Store.Session.ObjectStore.RetrieveObject(CShort(Row(0)), CInt(Row(1))))
                Next
                Return Result
            End Get
        End Property
    End Class

    Public Class SmFlowchart
        Public ReadOnly Nodes As ISmNodes

        Friend Sub New(ByVal Nodes As ISmNodes)
            Me.Nodes = Nodes
        End Sub
    End Class

    Public Class ISmNode
        Private ReadOnly Store As ISmFlowStore
        Private ReadOnly ObjectId As Integer
        Public ReadOnly Name As String

        Friend Sub New(ByVal Store As ISmFlowStore, ByVal ObjectId As Integer, ByVal Name As String)
            Me.Store = Store
            Me.ObjectId = ObjectId
            Me.Name = Name
        End Sub

        ' The users who respond at this node.
        Public ReadOnly Property Users As ISmExecutors
            Get
                Return New ISmExecutors(Store.Session, ObjectId)
            End Get
        End Property

        ' The node's responses that don't reject, by id.
        Public Function GetNotRejectResponses() As ISmResponses
            Return New ISmResponses("select object_id from tdm_sf_response where node_id = @p0 and not reject order by object_id", ObjectId)
        End Function

        ' The nodes that the node's Response leads to.
        Public Function GetOutgoingNodes(ByVal Response As ISmResponse) As ISmNodes
            Return New ISmNodes(Store, "select n.object_id, n.tdm_name from tdm_sf_response r join tdm_sf_node n on n.object_id = r.next_node_id where r.object_id = @p0 and r.node_id = @p1", Response.ObjectId, ObjectId)
        End Function
    End Class

    Public Class ISmNodes
        Inherits List(Of ISmNode)

        ' The nodes whose id and name Sql selects.
        Friend Sub New(ByVal Store As ISmFlowStore, ByVal Sql As String, ByVal ParamArray Args() As Object)
            For Each Row As DataRow In PdmDb.Table(Sql, Args).Rows
                Add(New ISmNode(Store, CInt(Row(0)), CStr(Row(1))))
            Next
        End Sub

        ' The node of that name; Nothing where there is none.
        Public Function ItemByName(ByVal Name As String) As ISmNode
            Return Find(Function(N) N.Name = Name)
        End Function
    End Class

    Public Class ISmResponse
        Friend ReadOnly ObjectId As Integer

        Friend Sub New(ByVal ObjectId As Integer)
            Me.ObjectId = ObjectId
        End Sub
    End Class

    Public Class ISmResponses
        Inherits List(Of ISmResponse)

        ' The responses whose ids Sql selects.
        Friend Sub New(ByVal Sql As String, ByVal ParamArray Args() As Object)
            For Each Row As DataRow In PdmDb.Table(Sql, Args).Rows
                Add(New ISmResponse(CInt(Row(0))))
            Next
        End Sub

        ' The response of that id; Nothing where there is none.
        Public Function ItemByObjectID(ByVal ObjectId As Integer) As ISmResponse
            Return Find(Function(R) R.ObjectId = ObjectId)
        End Function

        ' The response of that name; Nothing where there is none.
        Public Function ItemByName(ByVal Name As String) As ISmResponse
            Return Find(Function(R) CStr(PdmDb.Scalar("select tdm_name from tdm_sf_response where object_id = @p0", R.ObjectId)) = Name)
        End Function
    End Class

    ' The users of a node.
    Public Class ISmExecutors
        Private ReadOnly Session As ISmSession
        Private ReadOnly NodeId As Integer

        Friend Sub New(ByVal Session As ISmSession, ByVal NodeId As Integer)
            Me.Session = Session
            Me.NodeId = NodeId
        End Sub

        ' The users, Users objects by id.
        Public Function GetUsers() As ISmObjects
            Dim Result As New ISmObjects
            For Each Row As DataRow In PdmDb.Table("select user_id from tdm_sf_node_user where node_id = @p0 order by user_id", NodeId).Rows
                Result.Add(Session.ObjectStore.RetrieveObject(Session.MetaInfo.SmClassByName("Users").ClassId, CInt(Row(0))))
            Next
            Return Result
        End Function

        ' Makes the user one who responds at the node.
        Public Sub Add(ByVal User As ISmObject)
            PdmDb.Execute("insert into tdm_sf_node_user (node_id, user_id) values (@p0, @p1) on conflict do nothing", NodeId, User.ObjectId)
        End Sub
    End Class

End Namespace
