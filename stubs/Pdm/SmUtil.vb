' Stand-in for the PDM system's session utilities (SmUtil): life-cycle operations on objects.
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList

Namespace SmarTeam.Std.Interop.SmarTeam.SmUtil

    Public Class ISmSessionUtil
        Protected ReadOnly Session As ISmSession

        Friend Sub New(ByVal Session As ISmSession)
            Me.Session = Session
        End Sub
    End Class

    Public Class SmSessionUtil
        Inherits ISmSessionUtil

        Friend Sub New(ByVal Session As ISmSession)
            MyBase.New(Session)
        End Sub
    End Class

End Namespace
