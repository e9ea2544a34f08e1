Option Strict On
Option Explicit On

Partial Public Class GetDuration

    '''<summary>
    '''lbnSave control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbnSave As Global.System.Web.UI.WebControls.LinkButton

    '''<remarks>
    '''Required method for Designer support - do not modify
    '''the contents of this method with the code editor.
    '''</remarks>
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()

    End Sub

    '''<summary>
    '''lbnGetDuration control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbnGetDuration As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lbnGetEndDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbnGetEndDate As Global.System.Web.UI.WebControls.LinkButton
End Class
