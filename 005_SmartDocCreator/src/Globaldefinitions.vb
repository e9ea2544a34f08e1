''' <summary>
''' Holds process-wide session and flag fields, plus a logger that appends time-stamped lines to a
''' SmartDocCreator log file.
''' </summary>
Module Globaldefinitions
    Public GSession As Global.SmarTeam.Std.Interop.SmarTeam.SmApplic.SmSession
    Public GEngine
    Public MsgFlag As Boolean = False
    Public CN_FLAG As Boolean = False
    Sub WriteLog(ByVal msg As String)
        Dim msgToLog As String
        Try
            ' Every call points the log writer at a folder again: the T9LOGPATH folder, or the
            ' application folder if reading that variable throws.
            My.Application.Log.DefaultFileLogWriter.CustomLocation = My.Application.GetEnvironmentVariable("T9LOGPATH")
        Catch ex As Exception
            My.Application.Log.DefaultFileLogWriter.CustomLocation = My.Application.Info.DirectoryPath
        End Try
        My.Application.Log.DefaultFileLogWriter.BaseFileName = My.Application.Log.DefaultFileLogWriter.CustomLocation & "\" & "SmartDocCreator"
        My.Application.Log.DefaultFileLogWriter.AutoFlush = True
        msgToLog = Now() & " - " & msg
        My.Application.Log.DefaultFileLogWriter.WriteLine(msgToLog)
    End Sub
End Module
