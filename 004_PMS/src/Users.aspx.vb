Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports System.Web.UI.Page
Imports System.Collections.Specialized

Partial Public Class Users
    Inherits System.Web.UI.Page


#Region "Web Form Designer Generated Code"

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' These three headers tell browsers and proxies not to cache the page, so each request
            ' reads the user record again instead of showing a stored copy.
            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "-1")
            Response.AddHeader("Pragma", "no-cache")

            Dim objNVC As NameValueCollection
            Dim lngObjId As Integer
            Dim strNB As String
            objNVC = Request.QueryString
            ' The query value is a string that is converted implicitly to Integer here; a
            ' non-numeric value throws and ends up in the Catch below.
            lngObjId = objNVC.Get("UserObjectId")
            strNB = objNVC.Get("nb")


            Dim obj As New SmarTeam.Std.Foundation.NlsUtility

            ' The translated-message helper is given a resource key and an English fallback text;
            ' both the subject and the navigation label start from the same key.
            lblPageSubject.Text = SmartProjectGetTranslatedMessage(obj, "PAGEUSERS.PAGESUBJECT", "User Infomation")
            lblPageNav.Text = SmartProjectGetTranslatedMessage(obj, "PAGEUSERS.PAGESUBJECT", "User Infomation")
            ' A non-empty nb value is HTML-encoded and put in front of the navigation text with
            ' ">", so nb "Projects" gives "Projects>" followed by the subject text.
            If strNB <> "" Then
                lblPageNav.Text = Server.HtmlEncode(strNB) & ">" & lblPageNav.Text
            End If
            lblLogonID.Text = SmartProjectGetTranslatedMessage(obj, "PAGEUSERS.LBLLOGONID", "Logon ID")
            lblName.Text = SmartProjectGetTranslatedMessage(obj, "PAGEUSERS.LBLNAME", "Name")
            lblTitle.Text = SmartProjectGetTranslatedMessage(obj, "PAGEUSERS.LBLTITLE", "Title")
            lblDivision.Text = SmartProjectGetTranslatedMessage(obj, "PAGEUSERS.LBLDIVISION", "Division")
            lblSkillGroup.Text = SmartProjectGetTranslatedMessage(obj, "PAGEUSERS.LBLSKILLGROUP", "SkillGroup")
            lblSkill.Text = SmartProjectGetTranslatedMessage(obj, "PAGEUSERS.LBLSKILL", "Skill")
            lblSubSkillGroup.Text = SmartProjectGetTranslatedMessage(obj, "PAGEUSERS.LBLSUBSKILLGROUP", "Sub SkillGroup")
            lblSubSkill.Text = SmartProjectGetTranslatedMessage(obj, "PAGEUSERS.LBLSUBSKILL", "Sub Skill")
            lblAdditionalSkill.Text = SmartProjectGetTranslatedMessage(obj, "PAGEUSERS.LBLADDITIONALSKILL", "Additional Skill")

            Dim objSmSession As ISmSession
            Dim objUserObj As ISmObject
            Dim intUserClassId As Integer
            ' The user object is found in two steps: the class id of the "Users" class comes from
            ' the session metadata, and that id plus the object id from the query string select
            ' the record.
            objSmSession = SmarTeam.Std.Foundation.SessionUtility.SmSession
            intUserClassId = objSmSession.MetaInfo.SmClassByName("Users").ClassId
            objUserObj = objSmSession.UserMetaInfo.GetUserObject(intUserClassId, lngObjId)

            ' LOGIN is the only field assigned without a DBNull check.
            lblLoginValue.Text = objUserObj.Data("LOGIN")
            ' The name is shown only when both parts are present; otherwise the label is cleared,
            ' so last name "A" and first name "B" give "A,B", but a missing first name gives "".
            If IsDBNull(objUserObj.Data("LAST_NAME")) OrElse IsDBNull(objUserObj.Data("FIRST_NAME")) Then
                lblNameValue.Text = ""
            Else
                lblNameValue.Text = objUserObj.Data("LAST_NAME") + "," + objUserObj.Data("FIRST_NAME")
            End If

            If IsDBNull(objUserObj.Data("USER_TITLE")) Then
                lblTitleValue.Text = ""
            Else
                lblTitleValue.Text = objUserObj.Data("USER_TITLE")
            End If

            If IsDBNull(objUserObj.Data("USER_DIVISION")) Then
                lblDivisionValue.Text = ""
            Else
                lblDivisionValue.Text = objUserObj.Data("USER_DIVISION")
            End If

            ' Each DBNull check below clears its label, so a value left over in the control never
            ' shows.
            If IsDBNull(objUserObj.Data("CN_SKILL_CATEGORY1")) Then
                lblLevel1Skill.Text = ""
            Else
                lblLevel1Skill.Text = objUserObj.Data("CN_SKILL_CATEGORY1")
            End If

            If IsDBNull(objUserObj.Data("CN_SKILL_CATEGORY2")) Then
                lblLevel2Skill.Text = ""
            Else
                lblLevel2Skill.Text = objUserObj.Data("CN_SKILL_CATEGORY2")
            End If

            If IsDBNull(objUserObj.Data("CN_ADDITIONAL_SKILL")) Then
                lblLevel3Skill.Text = ""
            Else
                lblLevel3Skill.Text = objUserObj.Data("CN_ADDITIONAL_SKILL")
            End If

            ' The two subcategory fields are read only when the user data has those headers; when
            ' a header is absent, its label is not assigned at all and keeps the text from the
            ' markup.
            If objUserObj.Data.Headers.HeaderExists("CN_SKILL_SUBCATEGORY1") = True Then
                If IsDBNull(objUserObj.Data("CN_SKILL_SUBCATEGORY1")) Then
                    lblSubLevel1Skill.Text = ""
                Else
                    lblSubLevel1Skill.Text = objUserObj.Data("CN_SKILL_SUBCATEGORY1")
                End If
            End If

            If objUserObj.Data.Headers.HeaderExists("CN_SKILL_SUBCATEGORY2") = True Then
                If IsDBNull(objUserObj.Data("CN_SKILL_SUBCATEGORY2")) Then
                    lblSubLevel2Skill.Text = ""
                Else
                    lblSubLevel2Skill.Text = objUserObj.Data("CN_SKILL_SUBCATEGORY2")
                End If
            End If
        Catch ex As Exception
            ' Any failure in the whole load, from the query value to the data reads, is shown as
            ' an alert; labels filled before the failure keep their values.
            SmShowAlert(Me.Page, ex, False)
        End Try
    End Sub

End Class
