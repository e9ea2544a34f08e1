' Stand-in for the viewer's command helper (ProgID RunComposerCommand.Command), which scripts create
' late-bound: it starts the viewer program and saves a document as a viewer file.
Namespace Global.RunComposerCommand

    <Runtime.InteropServices.ProgId("RunComposerCommand.Command")>
    Public Class Command

        ' Starts the viewer program (ExePath is taken as given): its stand-in runs in the caller, and
        ' is the running instance that GetObject attaches to until it quits.
        Public Sub StartComposer(ByVal ExePath As String)
            DS3DVIAComposer.Application.Running = New DS3DVIAComposer.Application
            DS3DVIAComposer.Application.Running.ShowDocument()
        End Sub

        ' Saves Doc as the viewer file FileName; the level of detail (in percent) and the flag after
        ' it are taken as given.
        Public Sub SaveAs(ByVal Doc As DS3DVIAComposer.Document, ByVal Detail As String, ByVal FileName As String, ByVal Flag As Boolean)
            Doc.SaveSMG(FileName)
        End Sub

    End Class

End Namespace
