' Shows the help-about display for the "SP9" product code. It uses the current SmarTeam session.
Option Strict On
Option Explicit On 


Public Class HelpAboutSP9
    Inherits System.Web.UI.Page

#Region "Public SmSession"

    Public SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.SmSession

#End Region

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim oHelpAbout As New ISPHA0HelpAbout.HelpAbout

        ' Casts the shared session to the concrete SmSession type that DisplayHelpAbout takes.
        SmSession = CType(SmarTeam.Std.Foundation.SessionUtility.SmSession, SmarTeam.Std.Interop.SmarTeam.SmApplic.SmSession)
        oHelpAbout.DisplayHelpAbout(CType(SmSession, SmarTeam.Std.Interop.SmarTeam.SmApplic.SmSession), "SP9")

    End Sub

End Class
