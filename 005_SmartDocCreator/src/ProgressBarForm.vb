''' <summary>
''' Shows a text and the progress of a job of Steps steps; each PerformStep is one step done.
''' </summary>
Public Class ProgressBarForm
    Public Sub New(ByVal Text As String, ByVal Steps As Integer)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Message.Text = Text
        Bar.Maximum = Math.Max(Steps, 0)
    End Sub

    Public Sub PerformStep()
        Bar.PerformStep()
        Update()
    End Sub
End Class
