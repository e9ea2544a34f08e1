Imports SmarTeam.Std.Interop.SmarTeam.SmApplic

''' <summary>
''' Chooses the view and the scene a new project starts from: the template files
''' (ComposerTemplatePrefix with ".smgView" and ".smgSce") and the view and scene files saved in
''' SmarTeam (objects of the Composer file class with the file type "Composer View File" or
''' "Composer Scene File"). ViewTemplate and SceneTemplate hold the choice: a file path, or
''' "Library;classId;objectId" for a saved file.
''' </summary>
Public Class SelectSceneAndView
    Public ViewTemplate As String = ""
    Public SceneTemplate As String = ""

    ''' <summary>
    ''' A choice as the list shows it and the value it gives.
    ''' </summary>
    Private Class Choice
        Public Caption As String
        Public Value As String

        Public Overrides Function ToString() As String
            Return Caption
        End Function
    End Class

    Public Sub New(ByVal MySettings As Settings)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Fill(Views, MySettings, ".smgView", MySettings.ComposerViewFile)
        Fill(Scenes, MySettings, ".smgSce", MySettings.ComposerSceneFile)
    End Sub

    Private Sub Fill(ByVal List As ListBox, ByVal MySettings As Settings, ByVal Extension As String, ByVal FileType As ISmLookUpObject)
        Dim Template As String = MySettings.ComposerTemplatePrefix & Extension
        If IO.File.Exists(Template) Then List.Items.Add(New Choice With {.Caption = IO.Path.GetFileName(Template), .Value = Template})
        Dim Query As ISmQuery = MySettings.Session.ObjectStore.NewQuery
        Query.QueryDefinition.Roles.Add(MySettings.ComposerFileClass.ClassId, "F")
        Query.QueryDefinition.Where.Add("", "FILE_TYPE", "=", FileType.Id, , "F")
        Query.Run()
        For i As Integer = 0 To Query.QueryResult.RecordCount - 1
            Dim Rec = Query.QueryResult.GetRecord(i)
            List.Items.Add(New Choice With {.Caption = Rec.ValueAsString(MySettings.IDAttributeName) & " " & Rec.ValueAsString(MySettings.DescriptionAttributeName), .Value = "Library;" & Rec.ValueAsInteger("CLASS_ID") & ";" & Rec.ValueAsInteger("OBJECT_ID")})
        Next
        If List.Items.Count > 0 Then List.SelectedIndex = 0
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        If Views.SelectedItem Is Nothing Or Scenes.SelectedItem Is Nothing Then
            MsgBox("Please choose a view and a scene", MsgBoxStyle.Exclamation, "3DSmartDocCreator")
            Return
        End If
        ViewTemplate = CType(Views.SelectedItem, Choice).Value
        SceneTemplate = CType(Scenes.SelectedItem, Choice).Value
        DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub
End Class
