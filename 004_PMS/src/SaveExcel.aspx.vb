' Sends an output table, built and stored in session by an earlier page, to the browser as an
' Excel download. On load, the page first fills the public header-label fields with translated
' text. It then checks the current user's license and throws if the check fails. Last, it binds
' the repeater to the session table under "dtOutput" and sets response headers so the browser
' saves the rendered page as an .xls file.
Imports System.IO
Imports SmarTeam.Std.Foundation

Public Class SaveExcel
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents rptOutput As System.Web.UI.WebControls.Repeater

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#Region "Define Var for Summary"

    ''' <summary>
    ''' Each label comes from the translation lookup below, with its English text passed as the
    ''' third argument.
    ''' </summary>
    Public strNo As String
    Public strTaskName As String
    Public strProgress As String
    Public strOwner As String
    Public strOutputID As String
    Public strOutputName As String
    Public strRevision As String
    Public strState As String

#End Region

#End Region
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim szExcelFileName As String = ""

        strNo = MyPMSModule.SmartProjectGetTranslatedMessage(PMSModule.MyNlsUtility, "PAGEOUTPUTREPORT.LBLTABLEHEAD1", "No.")
        strTaskName = MyPMSModule.SmartProjectGetTranslatedMessage(PMSModule.MyNlsUtility, "PAGEOUTPUTREPORT.LBLTABLEHEAD2", "Task Name")
        strProgress = MyPMSModule.SmartProjectGetTranslatedMessage(PMSModule.MyNlsUtility, "PAGEOUTPUTREPORT.LBLTABLEHEAD9", "Progress")
        strOwner = MyPMSModule.SmartProjectGetTranslatedMessage(PMSModule.MyNlsUtility, "PAGEOUTPUTREPORT.LBLTABLEHEAD10", "Owner")
        strOutputID = MyPMSModule.SmartProjectGetTranslatedMessage(PMSModule.MyNlsUtility, "PAGEOUTPUTREPORT.LBLTABLEHEAD3", "Output ID")
        strOutputName = MyPMSModule.SmartProjectGetTranslatedMessage(PMSModule.MyNlsUtility, "PAGEOUTPUTREPORT.LBLTABLEHEAD5", "Output Name")
        strRevision = MyPMSModule.SmartProjectGetTranslatedMessage(PMSModule.MyNlsUtility, "PAGEOUTPUTREPORT.LBLTABLEHEAD7", "Output Revision")
        strState = MyPMSModule.SmartProjectGetTranslatedMessage(PMSModule.MyNlsUtility, "PAGEOUTPUTREPORT.LBLTABLEHEAD8", "Output W/F State")

        Dim szLicense As String
        szLicense = LicenseModule.IsItOK(SessionUtility.SmSession, _
                        SessionUtility.SmSession.UserMetaInfo.UserLogin)
        ' Any result other than the exact expected string throws, so nothing is bound or sent, and
        ' the error text includes the returned value.
        If (szLicense = "iTiSoK") = False Then
            Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(PMSModule.MyNlsUtility, "LBLLICENSE", "It is faild to get license.") + " : " + szLicense)
        End If


        ' The table must already be in session under "dtOutput". This page only reads it.
        rptOutput.DataSource = Session("dtOutput")
        rptOutput.DataBind()

        ' The variable is still empty at this point, so the file name is always Output.xls.
        If szExcelFileName = "" Then szExcelFileName = "Output.xls"

        'Tell the browser that what is comming is an excel file.
        Response.ContentType = "application/vnd.ms-excel"
        Response.CacheControl = "public"
        Response.AddHeader("Content-Disposition", "attachment;filename=" & szExcelFileName)
        ' Flushing during load sends the headers first, and the repeater's rendered HTML follows
        ' later as the file body.
        Response.Flush()

    End Sub

End Class
