' Stand-in for the PDM system's help-about box (ISPHA0HelpAbout): on a web page it writes the box into
' the response, naming the product asked for, the signed-in user and the database.
Imports System.Web
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic

Namespace ISPHA0HelpAbout

    Public Class HelpAbout
        Public Sub DisplayHelpAbout(ByVal Session As SmSession, ByVal Product As String)
            HttpContext.Current.Response.Write("<div id=""helpAbout""><h3>" & HttpUtility.HtmlEncode(Product) & "</h3><p>" & HttpUtility.HtmlEncode(Session.UserMetaInfo.UserLogin) & " @ " & HttpUtility.HtmlEncode(Session.Database.Identifier) & "</p></div>")
        End Sub
    End Class

End Namespace
