' Sets the text of the six labels on the Gantt legend page when it loads. Each label gets the
' result of a translated-message call, which is given the page's NLS utility, a GANTTLEGEND
' message key and an English text for that status.
Option Strict On
Option Explicit On 

Public Class GanttLegend
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Each call casts MyNlsUtility to the SmarTeam NlsUtility type, since the translation
        ' helper takes that type.
        lblPlanned.Text = MyPMSModule.SmartProjectGetTranslatedMessage(CType(MyNlsUtility, SmarTeam.Std.Foundation.NlsUtility), "GANTTLEGEND.PLANNED", "Planned")
        lblInProgress.Text = MyPMSModule.SmartProjectGetTranslatedMessage(CType(MyNlsUtility, SmarTeam.Std.Foundation.NlsUtility), "GANTTLEGEND.INPROGRESS", "In Progress")
        lblEarlyFinished.Text = MyPMSModule.SmartProjectGetTranslatedMessage(CType(MyNlsUtility, SmarTeam.Std.Foundation.NlsUtility), "GANTTLEGEND.EARLYFINISHED", "Early Finished")
        lblFinishedOnTime.Text = MyPMSModule.SmartProjectGetTranslatedMessage(CType(MyNlsUtility, SmarTeam.Std.Foundation.NlsUtility), "GANTTLEGEND.FINISHEDONTIME", "Finished on Time")
        lblDelayed.Text = MyPMSModule.SmartProjectGetTranslatedMessage(CType(MyNlsUtility, SmarTeam.Std.Foundation.NlsUtility), "GANTTLEGEND.DELAYED", "Delayed")
        lblNotStarted.Text = MyPMSModule.SmartProjectGetTranslatedMessage(CType(MyNlsUtility, SmarTeam.Std.Foundation.NlsUtility), "GANTTLEGEND.NOTSTARTED", "Not Started")
    End Sub

End Class
