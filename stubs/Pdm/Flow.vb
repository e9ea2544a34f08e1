' Stand-in for the PDM system's workflow store (SmartFlow): a process is a new object of a flow class
' linked to its primary object. The stand-in has no flowcharts: a process's flowchart has no nodes,
' and initiating it only keeps the response and the comment.
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic

Namespace SmarTeam.Std.Interop.SmarTeam.SmartFlow

    Public Class SmFlowStore
        Private ReadOnly Session As ISmSession
        Public ReadOnly FlowSession As New SmFlowSession
        Public ReadOnly Responses As New SmResponses

        Friend Sub New(ByVal Session As ISmSession)
            Me.Session = Session
        End Sub

        Public Function NewFlowProcess(ByVal ClassId As Short) As SmFlowProcess
            Return New SmFlowProcess(Session.ObjectStore.NewObject(ClassId))
        End Function
    End Class

    Public Class SmFlowSession
    End Class

    Public Class SmFlowProcess
        Public ReadOnly SmObject As ISmObject
        Public Flowchart As SmFlowchart
        Friend Response As SmResponse
        Friend Comment As String

        Friend Sub New(ByVal SmObject As ISmObject)
            Me.SmObject = SmObject
        End Sub

        Public Sub FillDefaults()
            SmObject.SetDefaultValues()
        End Sub

        Public Sub AttachDefaultFlowchart()
            Flowchart = New SmFlowchart
        End Sub

        ' Links Obj to the process by the first link class between their classes.
        Public Sub LinkObjectAsPrimary(ByVal Obj As ISmObject)
            SmObject.LinkOneLevelEx(SmObject.SmClass.GeneralLinks.GetLinkClasses(Obj.ClassId)(0).ClassId, Obj)
        End Sub

        Public Sub InitiateProcess(ByVal FlowSession As SmFlowSession, ByVal Response As SmResponse, ByVal Comment As String)
            Me.Response = Response
            Me.Comment = Comment
        End Sub
    End Class

    Public Class SmFlowchart
        Public ReadOnly Nodes As New SmNodes
    End Class

    Public Class SmNodes
        Inherits List(Of SmNode)

        Public Function ItemByName(ByVal Name As String) As SmNode
            Return Find(Function(N) N.Name = Name)
        End Function
    End Class

    Public Class SmNode
        Friend Name As String
        Public ReadOnly Users As New SmUsers
    End Class

    Public Class SmUsers
        Inherits List(Of ISmObject)
    End Class

    Public Class SmResponses
        Public Function ItemByName(ByVal Name As String) As SmResponse
            Return New SmResponse With {.Name = Name}
        End Function
    End Class

    Public Class SmResponse
        Friend Name As String
    End Class

End Namespace
