' Hosts an inbox-style SmartBox control behind a license check. OnInit attaches Page_Load before
' base initialization. On load, a license result other than the expected success string aborts the
' page with a translated error; otherwise the control is configured and bound.
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Foundation.Specialized
Imports System.Web.UI.WebControls

Public Class SmartBox
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    Private Sub InitializeComponent()
        AddHandler Me.Load, AddressOf Page_Load
    End Sub

    Protected smartBox1 As SmarTeam.Std.Web.UI.WebControls.SmartBox.SmartBox

    Private Sub LoadSmartBox(ByVal smartBox As SmarTeam.Std.Web.UI.WebControls.SmartBox.SmartBox)
        ' A new GUID is generated on each call, so every request builds a distinct vd.VID value in
        ' the navigation URL.
        smartBox.NavigateUrl = "/WebEditor/Views/Object/?vd.VID=scn_" + System.Guid.NewGuid.ToString + "&CockpitId=SmarteamWebEditor&CID=(ClassId)&OID=(ObjectId)&CurrentNodeObjectId=(NodeObjectId)&BoxType=Inbox&MODE=so&NNC=TRUE"
        smartBox.Target = "Content"
        smartBox.BoxType = SmarTeam.Std.Web.UI.WebControls.SmartBox.BoxType.Inbox
        smartBox.MessageTarget = "Content"
        smartBox.MessageNavigateUrl = "/WebEditor/Views/SmartBox/Message.aspx"
    End Sub

#End Region

    Protected WithEvents Body1 As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Content As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents SmarTeamBoxRow As System.Web.UI.HtmlControls.HtmlTableRow

    Protected Overrides Sub OnInit(ByVal e As System.EventArgs)
        InitializeComponent()
        MyBase.OnInit(e)

    End Sub

    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        MyBase.OnPreRender(e)

    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs)
        'if the license was O.K
        Dim LicenseMessage As String = LicenseModule.IsItOK(SmarTeam.Std.Foundation.SessionUtility.SmSession, SmarTeam.Std.Foundation.SessionUtility.SmSession.UserMetaInfo.UserLogin)
        If LicenseMessage <> "iTiSoK" Then
            ' The thrown message joins the translated label with the raw license result.
            Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(PMSModule.MyNlsUtility, "LBLLICENSE", "It is faild to get license.") & " : " & LicenseMessage)

        End If
        smartBox1 = FindControl("smartBox1")
        ' Configuration runs on every request, including postbacks, so the settings are reapplied
        ' each time.
        LoadSmartBox(smartBox1)
        If Not IsPostBack Then
            ' Binding happens only on the first load, not on postbacks.
            smartBox1.DataBind()
        End If
    End Sub

End Class
