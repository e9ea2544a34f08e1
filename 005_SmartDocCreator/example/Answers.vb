Imports System.Reflection

' Answers the windows that the jobs open, as their user would: OK to the PDM's dialogs (save as,
' life cycle, views) and to the choice of view and scene, the project ID into an empty ID of a profile
' card, No to a question and OK to a message, whose caption and text it keeps, the file given to a file
' dialog. It answers from a timer of the thread that opens the windows, which ticks while a window
' waits for its answer.
Public Class Answers
    Implements IDisposable

    ' What an empty TDM_ID of a profile card gets.
    Public ProjectId As String = ""
    ' What the next window with a list chooses there: the item whose text ends with it.
    Public Pick As String = ""
    ' What a file dialog opens.
    Public FileToOpen As String = ""
    ' The messages shown, each as "caption: text".
    Public ReadOnly Messages As New List(Of String)
    Private WithEvents Clock As New Timer With {.Interval = 100, .Enabled = True}

    Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs) Handles Clock.Tick
        For Each Window As Form In System.Windows.Forms.Application.OpenForms.Cast(Of Form)().ToList()
            If Not Window.Modal OrElse Not Window.Visible OrElse Window.Tag Is Me Then Continue For
            Window.Tag = Me
            Dim Text As FieldInfo = Window.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
            If Text IsNot Nothing Then
                Messages.Add(Window.Text & ": " & CStr(Text.GetValue(Window)))
                If Not Press(Window, "No") Then Press(Window, "OK")
            Else
                If Window.Text.StartsWith("Profile card") Then FillId(Window)
                If Pick <> "" AndAlso Choose(Window) Then Pick = ""
                If Not Press(Window, "OK") Then OpenFile(Window)
            End If
        Next
    End Sub

    ' The box after the label TDM_ID, when it is empty.
    Private Sub FillId(ByVal Window As Control)
        Dim All As List(Of Control) = Descendants(Window)
        Dim Label As Control = All.FirstOrDefault(Function(C) TypeOf C Is Label AndAlso C.Text = "TDM_ID")
        If Label Is Nothing Then Return
        Dim Box As Control = All(All.IndexOf(Label) + 1)
        If Box.Text = "" Then Box.Text = ProjectId
    End Sub

    Private Function Choose(ByVal Window As Control) As Boolean
        For Each Box As ListBox In Descendants(Window).OfType(Of ListBox)()
            For i As Integer = 0 To Box.Items.Count - 1
                If Box.Items(i).ToString().EndsWith(Pick) Then Box.SelectedIndex = i : Return True
            Next
        Next
        Return False
    End Function

    ' The file dialog's file name box is its one that can be typed into.
    Private Sub OpenFile(ByVal Window As Control)
        Dim Box As ComboBox = Descendants(Window).OfType(Of ComboBox)().FirstOrDefault(Function(B) B.DropDownStyle = ComboBoxStyle.DropDown)
        If Box Is Nothing Then Return
        Box.Text = FileToOpen
        Press(Window, "Open")
    End Sub

    Private Function Press(ByVal Window As Control, ByVal Caption As String) As Boolean
        Dim Button As Button = Descendants(Window).OfType(Of Button)().FirstOrDefault(Function(B) B.Text.Replace("&", "") = Caption)
        If Button Is Nothing Then Return False
        Button.PerformClick()
        Return True
    End Function

    Private Function Descendants(ByVal Parent As Control) As List(Of Control)
        Dim Result As New List(Of Control)
        For Each C As Control In Parent.Controls
            Result.Add(C)
            Result.AddRange(Descendants(C))
        Next
        Return Result
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Clock.Dispose()
    End Sub

End Class
