Partial Public Class FMEAChart

    '''<summary>
    '''lblGraph control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblGraph As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblGrid control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblGrid As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblGridTitle1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblGridTitle1 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblGridTitle2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblGridTitle2 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblGridTitle3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblGridTitle3 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblGridTitle4 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblGridTitle4 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblGridTitle5 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblGridTitle5 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblGridTitle6 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblGridTitle6 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblGridTitle7 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblGridTitle7 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''rptFMEAElements control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rptFMEAElements As Global.System.Web.UI.WebControls.Repeater
End Class
