Partial Public Class GanttBar4

    '''<summary>
    '''lblPageSubject control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPageSubject As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblPageNav control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPageNav As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''LiteralHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LiteralHeader As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''LiteralBar control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LiteralBar As Global.System.Web.UI.WebControls.Literal
End Class
