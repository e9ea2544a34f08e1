Imports System.Threading
Imports ISPLI0BPALUMLib

Module LicenseModule

    Public Log As Collection           ' Like "List"

    Private TempLumLic As BPA_License_LUM
    Private LicenseStatus, GrantStatus, ReleaseStatus As Integer

    Private KeepAliveDelegate As TimerCallback
    ''' <summary>
    ''' Kept in a module field so the timer stays referenced and is not garbage collected while it
    ''' is running.
    ''' </summary>
    Private KeepAliveTimer As Timer

    Private LicenseSmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession

    '**************************************************************************************
    ' Purpose:  Service to Increment License
    ' Caller:   PMS Event That Checks License In
    '**************************************************************************************
    Function IsItOK(ByRef SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal ID As String) As String

        Try
            ' The timer reads this session to look up the logged-in sessions, so each call
            ' replaces it with the caller's session.
            LicenseSmSession = SmSession   ' Every Call To Service Updates Copy Of Current Session In License' Session Variable

            ' If first call in this session, initialize log and start timer
            If Log Is Nothing Then
                Log = New Collection
                KeepAliveDelegate = New TimerCallback(AddressOf KeepAliveTimerHandler)
                ' First tick after 60 seconds, then every 60 seconds, on a thread-pool thread that
                ' can run alongside IsItOK.
                KeepAliveTimer = New Timer(KeepAliveDelegate, Nothing, 60000, 60000)
            End If

            Dim i As Integer
            Dim LogA As LogInfo

            ' If ID exists, update last request time (for extension request)
            i = 0
            Dim ExistingLicStatus As Boolean
            ExistingLicStatus = False

            For i = 0 To Log.Count - 1
                ' Collection is 1-based, so the 0-based loop index is shifted by one.
                LogA = Log(i + 1)
                If LogA.LogInID = SmSession.SessionName Then
                    ExistingLicStatus = True
                    LogA.LogInTime = Now
                End If
            Next

            ' Otherwise add new user ID to log
            If ExistingLicStatus = False Then
                TempLumLic = New ISPLI0BPALUMLib.BPA_License_LUM()
                If Not TempLumLic Is Nothing Then
                    TempLumLic.GrantLicense("SP9", GrantStatus)
                    If Not GrantStatus = 0 Then
                        ' An entry is added only if DisplayErrors returns False; a True result
                        ' returns "Error" without logging the session.
                        If DisplayErrors(GrantStatus) Then Return "Error"
                    End If
                End If

                Dim LogLicInfo As New LogInfo
                LogLicInfo.LogInID = SmSession.SessionName
                LogLicInfo.LogInTime = Now
                LogLicInfo.LumLic = TempLumLic
                Log.Add(LogLicInfo)
            End If

            ' Callers compare against this exact text.
            Return "iTiSoK"

        Catch ex As Exception
            ' Only the message is kept; the caught exception is not attached as InnerException.
            Throw New Exception("License Error : " & ex.Message)
        End Try
    End Function

    '*******************************************************************************************
    ' Purpose:  Check last request time for each user
    ' Caller:   Timer on n-minute interval (started on IsItOK call)
    '*******************************************************************************************
    Private Sub KeepAliveTimerHandler(ByVal State As Object)
        ' Exceptions are swallowed so the timer keeps firing, and entries not reached are checked
        ' again on the next tick.
        Try
            ' Check elapsed time of every log record
            Dim CheckCollection As Collection
            CheckCollection = New Collection
            Dim i As Integer
            Dim LogA As LogInfo

            For i = 1 To Log.Count
                LogA = CType(Log(i), LogInfo)
                ' Example: last request at 10:00 is released on the first tick after 10:20.
                If Now() > LogA.LogInTime.AddMinutes(20) Then
                    ' Add record to delete list
                    Call CheckCollection.Add(i)
                End If
            Next

            ' Release user license
            For i = CheckCollection.Count To 1 Step -1
                LogA = CType(Log(CheckCollection(i)), LogInfo)
                LogA.LumLic.ReleaseLicense("SP9", ReleaseStatus)
                LogA.LumLic = Nothing
                Log.Remove(CheckCollection(i))
            Next

            ' Don't remove item from the Collection while still processing it (use separate collection)
            ' Item removed if user is not logged in (left the computer - no logout)
            ' Item removed if license manager is not working

            ' Reserve delete list and remove entries
            CheckCollection.Clear()
            For i = 0 To Log.Count - 1
                LogA = Log(i + 1)
                If Not LicenseSmSession Is Nothing Then
                    If Not LicenseSmSession.Engine Is Nothing Then
                        If LicenseSmSession.Engine.FindSession(LogA.LogInID) Is Nothing Then
                            ' This pass stores 0-based indexes, so the removal loop adds one.
                            CheckCollection.Add(i)
                        End If
                    Else
                        CheckCollection.Add(i)
                        ' Clearing the session skips this pass on later ticks until IsItOK stores
                        ' a session again.
                        LicenseSmSession = Nothing
                    End If
                End If
            Next
            For i = CheckCollection.Count To 1 Step -1
                LogA = CType(Log(CheckCollection(i) + 1), LogInfo)
                LogA.LumLic.ReleaseLicense("SP9", ReleaseStatus)
                LogA.LumLic = Nothing
                Log.Remove(CheckCollection(i) + 1)
            Next
        Catch ex As Exception
            ' Don't handle anything
        End Try
    End Sub

End Module


'/////////////////////////////////   Licence Class  //////////////////////////


Public Class LogInfo
    ''' <summary>
    ''' One entry per session name, holding the last request time and the licence to release.
    ''' </summary>
    Public LogInTime As DateTime
    Public LogInID As String
    Public LumLic As ISPLI0BPALUMLib.BPA_License_LUM
End Class
