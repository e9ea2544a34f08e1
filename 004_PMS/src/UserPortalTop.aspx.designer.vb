Option Strict Off
Option Explicit On

Partial Public Class UserPortalTop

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
  '''lblDate control.
  '''</summary>
  '''<remarks>
  '''Auto-generated field.
  '''To modify move field declaration from designer file to code-behind file.
  '''</remarks>
  Protected WithEvents lblDate As Global.System.Web.UI.WebControls.Label
End Class
