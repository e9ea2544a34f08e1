Imports System.Web.UI.WebControls
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Foundation.Specialized
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList

Public Class ProjectSearchTop
    Inherits System.Web.UI.Page

    Protected WithEvents lblPageSubject As System.Web.UI.WebControls.Label
    Protected WithEvents lblPageNav As System.Web.UI.WebControls.Label
    Protected WithEvents btnFind As System.Web.UI.WebControls.ImageButton
    Protected WithEvents btnOk As System.Web.UI.WebControls.ImageButton
    Protected WithEvents lblSearch As System.Web.UI.WebControls.Label
    Protected WithEvents txtProjectNo As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblProjectName As System.Web.UI.WebControls.Label
    Protected WithEvents txtProjectName As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblPM As System.Web.UI.WebControls.Label
    Protected WithEvents txtPM As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblPL As System.Web.UI.WebControls.Label
    Protected WithEvents txtPL As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblSearchResult As System.Web.UI.WebControls.Label
    Protected WithEvents Image1 As System.Web.UI.HtmlControls.HtmlInputImage
    Protected WithEvents ddlStatus As System.Web.UI.WebControls.DropDownList

    Protected SmSession As ISmSession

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

            Dim nls As New NlsUtility
            SmSession = SessionUtility.SmSession
            Dim IsItOk As String
            IsItOk = LicenseModule.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If IsItOk <> "iTiSoK" Then
                Throw New Exception(SmartProjectGetTranslatedMessage(nls, "LBLLICENSE", "It is faild to get license.") + " : " + IsItOk)
            End If

            ddlStatus.Visible = False

            lblPageSubject.Text = SmartProjectGetTranslatedMessage(nls, "PAGEPROJECTSEARCH.PAGESUBJECT", "Project Search")
            lblPageNav.Text = "Smart Project>" + SmartProjectGetTranslatedMessage(nls, "PAGEPROJECTSEARCH.PAGESUBJECT", "Project Search")

            lblProjectName.Text = SmartProjectGetTranslatedMessage(nls, "PAGEPROJECTSEARCH.LBLPROJECTNAME", "Project Name") + " :"
            lblPM.Text = SmartProjectGetTranslatedMessage(nls, "PAGEPROJECTSEARCH.LBLPROJECTPM", "Project PM") + " :"
            lblPL.Text = SmartProjectGetTranslatedMessage(nls, "PAGEPROJECTSEARCH.LBLPROJECTPL", "Project PL") + " :"
            lblSearch.Text = SmartProjectGetTranslatedMessage(nls, "PAGEPROJECTSEARCH.LBLSEARCH", "Project Search") + " :"
            lblSearchResult.Text = SmartProjectGetTranslatedMessage(nls, "PAGEPROJECTSEARCH.LBLSEARCHRESULT", "Project Search Result")

            Dim ClsSmProjects As ISmClass
            Dim LkpList As ISmLookUpObjects
            ClsSmProjects = SmSession.MetaInfo.SmClassByName("Projects")
            If ClsSmProjects.AttributeExists("CN_STATUS") Then
                LkpList = SmSession.ObjectStore.GetLookUpList(ClsSmProjects.Attributes("CN_STATUS").ReferencedClassId)

            End If


            If Not IsPostBack Then

            End If


        Catch ex As Exception
            SmShowAlert(Me.Page, ex, False)
        End Try
    End Sub

End Class
