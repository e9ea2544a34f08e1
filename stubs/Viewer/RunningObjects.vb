' Stand-in for Visual Basic's GetObject with no path, which attaches to the running instance of a
' ProgID: Mono's run-time library keeps no table of running objects and always raises error 429 there.
' The viewer's stand-in runs in its caller, so the viewer that the command helper started
' (RunComposerCommand.Command.StartComposer) is the running instance of 3DVIAComposer.Application.
' In the global namespace, this module is found before the imported Microsoft.VisualBasic.Interaction.
Namespace Global

    Public Module RunningObjects

        ' The running viewer, while one runs; a path, any other class and no running viewer are
        ' handed on to the run-time library (with no path: error 429).
        Public Function GetObject(Optional ByVal PathName As String = Nothing, Optional ByVal [Class] As String = Nothing) As Object
            If String.IsNullOrEmpty(PathName) AndAlso String.Equals([Class], "3DVIAComposer.Application", StringComparison.OrdinalIgnoreCase) AndAlso DS3DVIAComposer.Application.Running IsNot Nothing Then
                Return DS3DVIAComposer.Application.Running
            End If
            Return Interaction.GetObject(PathName, [Class])
        End Function

    End Module

End Namespace
