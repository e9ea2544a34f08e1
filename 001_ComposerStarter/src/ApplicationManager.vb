' StartServer's link to the viewer and the PDM: it starts the viewer, adds the commands to the viewer's
' menu and hands each command to SmartDocCreator's SmarTeam class with the viewer. A menu command only
' names itself in StartForm.DoCommand; StartServer's timer then runs it on the form's thread.
Public Class ApplicationManager
    Public StartForm As StartServer
    Private Composer As DS3DVIAComposer.Application
    Private ReadOnly Smart As New SmartDocCreator.SmarTeam

    ' Logs in to the PDM; a login that fails ends the start with its message.
    Public Sub Connect()
        If Not Smart.Connect() Then Throw New Exception("Login to SmarTeam failed")
    End Sub

    ' Starts the viewer. Its stand-in runs in this process and shows its window with its document and
    ' its menu.
    Public Function CreateApplication(ByVal Visible As Boolean, ByVal Owner As Form) As DS3DVIAComposer.Application
        Composer = New DS3DVIAComposer.Application
        Return Composer
    End Function

    ' Opens the project file; "" lets the user choose a project in the PDM.
    Public Sub Open(ByVal FileName As String)
        Smart.OpenComposerProject(Composer, FileName)
    End Sub

    Public Sub InitMenus()
        AddCommand("New", "NEW")
        AddCommand("Insert", "INSERT")
        AddCommand("Insert from CAD", "INSERTCAD")
        AddCommand("Insert from PDM", "INSERTSMARTEAM")
        AddCommand("Analyze", "ANALYZE")
        AddCommand("Check in", "CHECKIN")
        AddCommand("Release", "RELEASE")
        AddCommand("Switch to PDM", "SWITCH TO SMARTEAM")
    End Sub

    Private Sub AddCommand(ByVal Text As String, ByVal Command As String)
        Composer.Menu.DropDownItems.Add(Text, Nothing, Sub() StartForm.DoCommand = Command)
    End Sub

    ' The commands below on the open document do nothing while none is open.
    Public Sub NewProject()
        Smart.AddComposerProjectFromComposer(Composer)
    End Sub

    Public Sub ShowStructure()
        If Composer.ActiveDocument Is Nothing Then Return
        Smart.ShowStructure(Composer, Path.GetDirectoryName(Composer.ActiveDocument.FileName), Path.GetFileName(Composer.ActiveDocument.FileName))
    End Sub

    Public Sub InsertProduct(ByVal FromCad As Boolean)
        If Composer.ActiveDocument Is Nothing Then Return
        Smart.InsertProduct(Composer, StartForm, FromCad)
    End Sub

    Public Sub InsertProductSmarTeam()
        If Composer.ActiveDocument Is Nothing Then Return
        Smart.AddAssemblyToProject(Composer)
    End Sub

    Public Sub CheckIn()
        If Composer.ActiveDocument Is Nothing Then Return
        Smart.CheckInFromComposer(Composer, Path.GetDirectoryName(Composer.ActiveDocument.FileName), Path.GetFileName(Composer.ActiveDocument.FileName))
    End Sub

    Public Sub Release()
        If Composer.ActiveDocument Is Nothing Then Return
        Smart.ReleaseFromComposer(Composer, Path.GetDirectoryName(Composer.ActiveDocument.FileName), Path.GetFileName(Composer.ActiveDocument.FileName))
    End Sub

    Public Sub SwitchToSmarTeam()
        Smart.SwitchToSmarTeam()
    End Sub
End Class
