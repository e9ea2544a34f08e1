Partial Public Class CostSummary

    '''<summary>
    '''rptOutput control.
    '''</summary>
    Protected WithEvents rptOutput As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''lblPageSubject control.
    '''</summary>
    Protected WithEvents lblPageSubject As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblPageNav control.
    '''</summary>
    Protected WithEvents lblPageNav As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblOutput control.
    '''</summary>
    Protected WithEvents lblOutput As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''rptParticipants control.
    '''</summary>
    Protected WithEvents rptParticipants As Global.System.Web.UI.WebControls.Repeater
End Class
