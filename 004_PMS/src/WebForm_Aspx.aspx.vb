' Shows a project's PERT chart as an image. Page_Load checks the license and the caller's rights
' on the object named by the cid and oid query values. It then writes an img tag whose URL asks
' Images.aspx to draw the chart at a size taken from the Width and Height query values. Any
' failure is shown as an alert instead of the chart.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic


Public Class WebForm1
    Inherits System.Web.UI.Page
    Protected SmSession As ISmSession
    Dim MyNlsUtility As SmarTeam.Std.Foundation.NlsUtility
    Dim NLSString As String

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try

            ' These headers stop the browser from caching the page, so each visit reloads it from
            ' the server.
            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "-1")
            Response.AddHeader("Pragma", "no-cache")


            Dim ret As String
            Dim MyWidth, MyHeight As Integer
            Dim cid As Int16
            Dim oid As Integer
            Dim nb As String


            Dim rnd As Random

            Dim cnt As Integer

            MyWidth = 0
            MyHeight = 0
            cid = 0
            cnt = 0


            MyNlsUtility = New SmarTeam.Std.Foundation.NlsUtility

            SmSession = SmarTeam.Std.Foundation.SessionUtility.SmSession

            ret = LicenseModule.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)

            ' Any reply other than the expected token stops the page, and the reply is appended to
            ' the message.
            If ret <> "iTiSoK" Then
                Throw New Exception(SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLLICENSE", "It is faild to get license.") + " : " + ret)
            End If


            ' A missing Width or Height converts to 0 and falls to the default below. A
            ' non-numeric value, or a cid outside the Int16 range, throws into the Catch.
            cid = CType(Request.QueryString("cid"), Int16)
            oid = CInt(Request.QueryString("oid"))
            MyWidth = CInt(Request.QueryString("Width"))
            MyHeight = CInt(Request.QueryString("Height"))

            nb = Request.QueryString("nb")

            Dim MyObject As Object = SmSession.ObjectStore.RetrieveObject(CInt(cid), CInt(oid))

            If MyObject Is Nothing Then
                Throw New Exception(SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "COMMON.MSG1", "Can't retrieve object."))
            End If

            ' Both the permission check and the division check must pass.
            If Not MyPMSModule.CheckAuthorization(SmSession, MyObject, 14) Or Not MyPMSModule.CheckDevisionAuthorization(SmSession, MyObject) Then
                Throw New Exception(SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))
            End If

            ' A zero in either dimension resets both to 800 by 600.
            If MyWidth = 0 Or MyHeight = 0 Then
                MyWidth = 800
                MyHeight = 600
            End If

            lblPageSubject.Text = SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLPERTCHART", "Project PERT Report")
            ' The nb path is HTML-encoded before it is joined to the page title after a "&gt;"
            ' separator.
            lblPageNav.Text = Server.HtmlEncode(nb) + "&gt;" + lblPageSubject.Text

            rnd = New Random
            ' The image is 6 pixels narrower and 127 shorter than the requested size, so 800 by
            ' 600 asks for 794 by 473. The random du value makes each URL differ, so the browser
            ' fetches a fresh chart.
            LiteralPert.Text = "<img src='/WebEditor/PMS/Images.aspx?Type=PERT&cid=" & cid & "&oid=" + oid.ToString + "&Width=" & MyWidth - 6 & "&Height=" & MyHeight - 106 - 21 & "&du=" + rnd.Next(10000).ToString + "'></image>"

        Catch ex As Exception
            ' Every error is reported through an alert on this page, including the license and
            ' permission failures thrown above.
            MyPMSModule.SmShowAlert(Page, ex, False)
        End Try


    End Sub

    Protected Sub Print_Click(sender As Object, e As EventArgs) Handles Print.Click

    End Sub
End Class
