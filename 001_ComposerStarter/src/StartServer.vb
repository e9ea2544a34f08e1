' Runs as a hidden form that starts a Composer session through ApplicationManager when it loads,
' opening the file named by the first command-line argument if there is one. After start-up it
' polls the public DoCommand string on a timer and hands each recognised command to the manager.
' If more than one ComposerStarter process is running, this instance ends after connecting. On any
' start-up error it shows the last step reached, kills Composer processes and ends.
Imports System.Windows.Forms
Imports System.Threading
Imports DS3DVIAComposer
Imports System.Diagnostics

Public Class StartServer
    Public Composer As DS3DVIAComposer.Application
    Public MyDoc As DS3DVIAComposer.Document
    Dim ComposerStart As New ApplicationManager
    Dim Session As Object
    Dim FileParam As String
    ''' <summary>
    ''' Read and cleared by CommandTimer_Tick, which upper-cases it, so "insert" and "INSERT" both
    ''' run InsertProduct.
    ''' </summary>
    Public DoCommand As String

    Private Sub runForm_Load(ByVal sender As System.Object, _
       ByVal e As System.EventArgs) Handles MyBase.Load
        If My.Application.CommandLineArgs.Count > 0 Then
            FileParam = My.Application.CommandLineArgs(0)
        Else
            FileParam = ""
        End If
        Me.Visible = False

        StarttheComposer(FileParam)
        ' Polling starts only after StarttheComposer returns, so no command is dispatched while
        ' the connection is still being made.
        CommandTimer.Enabled = True

    End Sub

    ''' <summary>
    ''' End stops the whole process at once. With KillComposer set, each ProcessExists call uses a
    ''' count of 0, so it kills the first listed process of that name when at least one exists.
    ''' </summary>
    Public Sub EndApplication(Optional ByVal KillComposer As Boolean = False)
        If KillComposer Then
            ProcessExists("3DVIAComposer", 0, True)
            ProcessExists("3DVIAC~1", 0, True)
        End If
        End
    End Sub
    Private Sub StarttheComposer(ByVal FileParam As String)
        ' Holds the last step reached, so the error message can say how far start-up got.
        Dim Function_Name As String = "FunctionStart"
        Try
            Function_Name = "Starting Connection"
            ComposerStart.Connect()
            Function_Name = "Connected"
            Composer = ComposerStart.CreateApplication(True, Me)
            Function_Name = "Application Created"
            If FileParam <> "" Then
                ComposerStart.Open(FileParam)
                Function_Name = "File opened"

            End If
            ' With the default count of 1, this is true only when more than one ComposerStarter
            ' process exists. That instance then exits without building menus, after having
            ' connected and possibly opened the file.
            If ProcessExists("ComposerStarter") Then
                EndApplication()
            Else
                ComposerStart.InitMenus()
                Function_Name = "Menus created"
                ComposerStart.StartForm = Me
            End If

        Catch ex As Exception
            MsgBox(ex.Message & " - Composer could not be started and the last step was: " & Function_Name, MsgBoxStyle.Critical, "ComposerStarter")
            EndApplication(True)
        End Try
    End Sub
    Private Function ProcessExists(ByVal procname As String, Optional ByVal InstanceCount As Integer = 1, Optional doKill As Boolean = False) As Boolean
        Dim ProcessList As Process() = Diagnostics.Process.GetProcessesByName(procname)
        ' The comparison is strict, so a count of 0 means "any running" and 1 means "more than
        ' one".
        If ProcessList.GetLength(0) > InstanceCount Then
            If doKill Then
                ' Only the first matching process is killed, however many are found.
                Dim proclist1 As Process = ProcessList(0)
                proclist1.Kill()
            End If
            Return True

        Else
            Return False
        End If
    End Function

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ComposerStart.Connect()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Composer = ComposerStart.CreateApplication(True, Me)
        ComposerStart.InitMenus()
    End Sub

    Public Sub NewProject()
        ComposerStart.NewProject()
    End Sub
    Public Sub Connect()
        ComposerStart.Connect()
    End Sub

    Public Sub Open()
        ComposerStart.Open("")
    End Sub


    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Open()
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        ComposerStart.ShowStructure()
    End Sub
    Public Sub InsertProduct_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        InsertProduct()
    End Sub
    Public Sub InsertProduct(Optional ByVal FromCad As Boolean = False)
        ComposerStart.InsertProduct(FromCad)
    End Sub
    Public Sub InsertProductSmarTeam()
        ComposerStart.InsertProductSmarTeam()
    End Sub
    Private Sub CommandTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CommandTimer.Tick
        CommandTimer.Enabled = False
        Debug.Print("Timer - " & DoCommand)
        Select Case UCase(DoCommand)
            ' An empty command means nothing is queued, so polling resumes without clearing
            ' anything.
            Case ""
                CommandTimer.Enabled = True
                Exit Sub
            Case "NEW"
                NewProject()
            Case "INSERT"
                InsertProduct()
            Case "INSERTCAD"
                InsertProduct(True)
            Case "INSERTSMARTEAM"
                InsertProductSmarTeam()
            Case "ANALYZE"
                ComposerStart.ShowStructure()
            Case "CHECKIN"
                ComposerStart.CheckIn()
            Case "RELEASE"
                ComposerStart.Release()
            Case "SWITCH TO SMARTEAM"
                ComposerStart.SwitchToSmarTeam()
            ' Unknown commands are dropped without any action, so they do not repeat on later
            ' ticks.
            Case Else
                DoCommand = ""
        End Select
        DoCommand = ""
        CommandTimer.Enabled = True
    End Sub

End Class
