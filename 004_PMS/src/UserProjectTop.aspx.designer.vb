Option Strict Off
Option Explicit On

Partial Public Class UserProjectTop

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
  '''lblProject control.
  '''</summary>
  '''<remarks>
  '''Auto-generated field.
  '''To modify move field declaration from designer file to code-behind file.
  '''</remarks>
  Protected WithEvents lblProject As Global.System.Web.UI.WebControls.Label
End Class
