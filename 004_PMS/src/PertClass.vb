' Models a PERT network of nodes linked by connectors, each pairing a neighbouring node with the
' activity on that edge. Forward recurses through children and pushes earliest start (ES)
' downstream. Backward recurses through parents, pulls latest finish (LF) upstream and sets Depth.
' SetPosition then lays the nodes out on a grid. Backward reads the LF that Forward gives end
' nodes, and SetPosition sorts by the Depth that Backward sets, so the passes run in that order.
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports System.Collections

Public Class PertClass
    ''' <summary>
    ''' Sorts connectors by node Depth, deepest first; the late-bound Object arguments must be
    ''' PertConnector instances.
    ''' </summary>
    Protected Class PertNodeCompare
        Implements IComparer
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            If x.Node.Depth = y.Node.Depth Then
                Return (0)
            ElseIf x.Node.Depth < y.Node.Depth Then
                Return (1)
            End If
            Return (-1)
        End Function
    End Class

    Public Class PertActivity
        Public ClassID As Integer
        Public ObjectID As Integer
        Public Name As String
        Public WBSCode As String

        Public Duration As Short

        Public flag As Boolean

        Public ChildNode As PertNode
        Public ParentNode As PertNode

    End Class

    Public Class PertNode
        Public Depth As Short
        Public Name As String

        Public ES As Integer
        Public LF As Integer

        'Screen Position X, Y
        Public PosX As Short
        Public PosY As Short


        Public Children As ArrayList
        Public Parents As ArrayList

        Public Function Forward() As Integer

            Dim Result As Integer
            Dim MaxEDT As Integer = Integer.MinValue
            Dim MinLST As Integer = Integer.MaxValue
            Dim i As Integer = 0

            Dim MyEDT As Integer = 0

            Dim MyResult As Integer

            ' ES is the latest parent finish: ES 1 plus duration 3 and ES 2 plus duration 4 give
            ' 6.
            For Each parent As PertConnector In Parents
                If MyEDT < parent.Node.ES + parent.Activity.Duration Then MyEDT = parent.Node.ES + parent.Activity.Duration
            Next

            ' When ES rises, LF is reset so that Backward can lower it again.
            If ES < MyEDT Then
                ES = MyEDT
                LF = Integer.MaxValue
            End If

            ' An end node's LF equals its ES.
            If Children.Count = 0 Then
                LF = ES
            Else
                For Each child As PertConnector In Children
                    i = 0
                    MyResult = child.Node.Forward()
                Next
            End If

            Return (Result)

        End Function

        Public Function Backward(ByVal PreviousDepth As Integer) As Integer

            Dim Result As Integer
            Dim MaxEDT As Integer = Integer.MinValue
            Dim MinLST As Integer = Integer.MaxValue
            Dim i As Integer = 0

            Dim MyResult As Integer

            ' LF drops to the earliest child LF minus that child's duration and never rises.
            For Each child As PertConnector In Children
                If MinLST > child.Node.LF - child.Activity.Duration Then MinLST = child.Node.LF - child.Activity.Duration
            Next

            If LF > MinLST Then LF = MinLST

            ' Depth keeps the largest PreviousDepth + 1 that any path brings.
            If Depth < PreviousDepth + 1 Then
                Depth = PreviousDepth + 1
            End If

            If Parents.Count <> 0 Then
                For Each parent As PertConnector In Parents
                    i = 0
                    MyResult = parent.Node.Backward(PreviousDepth + 1)
                Next
            End If
            Return (Result)

        End Function

        Public Function SetPosition(ByVal PreviousPosX As Integer, ByVal PreviousPosY As Integer) As Integer

            Dim MyCompare As New PertNodeCompare
            Dim PosY As Integer

            PosY = PreviousPosY

            Me.PosX = PreviousPosX
            Me.PosY = PreviousPosY

            ' Deepest children come first, so the longest chain continues along the current row.
            Me.Children.Sort(MyCompare)

            Dim i As Integer = 0
            For Each child As PertConnector In Me.Children
                ' Only children still at (0,0) are placed, so a node shared by several parents is
                ' positioned once. From (2,3), a first subtree that returns row 3 puts the second
                ' child at (3,4).
                If child.Node.PosX = 0 And child.Node.PosY = 0 Then
                    If i = 0 Then
                        PosY = child.Node.SetPosition(Me.PosX + 1, PosY)
                    Else
                        PosY = child.Node.SetPosition(Me.PosX + 1, PosY + 1)
                    End If
                End If
                i = i + 1
            Next

            ' Returns the lowest row used by this subtree, so the caller stacks the next sibling
            ' beneath it.
            Return (PosY)

        End Function
    End Class

    Public Class PertConnector
        Public Node As PertClass.PertNode
        Public Activity As PertClass.PertActivity

        Public Sub New(ByRef NewPertNode As PertClass.PertNode, ByRef NewPertActivity As PertClass.PertActivity)
            Node = NewPertNode
            Activity = NewPertActivity
        End Sub
    End Class


End Class
