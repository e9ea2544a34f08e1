Imports Shell32

Public Class WaitForZip
    Dim Folder As Shell32.Folder
    Dim LastCount As Integer = -1
    Public Sub New(ByRef Fo As Shell32.Folder)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Folder = Fo
        ZipTimer.Start()
    End Sub
    Private Sub ZipTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ZipTimer.Tick
        ' On failure the timer keeps running and retries next second.
        Try
            Dim Count As Integer = Folder.Items.Count
            ZipCount.Text = Count
            ' Keep waiting while the count is still changing between ticks.
            If Count = 0 OrElse Count <> LastCount Then
                LastCount = Count
                Exit Sub
            End If
            ' Stop before the modal box, or later ticks would open more boxes.
            ZipTimer.Stop()
            MsgBox(Folder.Items.Count & " Files zipped to Project", MsgBoxStyle.Information, "3DSmartDocCreator")
            Me.Hide()
        Catch ex As Exception
        End Try

    End Sub
End Class
