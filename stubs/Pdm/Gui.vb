' Stand-in for the PDM system's GUI services (SmGUISrv): plain WinForms windows over the same data.
' Views list objects beside the attributes of the one selected (its profile card); the open dialog
' picks objects of given classes, the save-as dialog a parent and a project and three choices, the
' life-cycle view runs an operation on objects through the session utilities; the login asks for a
' user name, a message is a message box. The stand-in has no main window of its own.
Imports System.Windows.Forms
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic

Namespace SmarTeam.Std.Interop.SmarTeam.SmGUISrv

    ' A window's result: the value of the WinForms DialogResult its buttons give.
    Public Enum ModalResultEnum
        smOK = 1
        smIgnore = 5
    End Enum

    Public Enum ViewTypeEnum
        vteView
        vteFolder
        vteLegacy
        vteSingleObject
        smCompoundResult
    End Enum

    Public Enum WindowStyleEnum
        wseOverLap
    End Enum

    Public Enum RefreshActionEnum
        raeInsert
        raeUpdate
        raActivateDocument
    End Enum

    Friend Module PlainWindows
        ' An object in a list: its class and the value of its primary identifier.
        Friend Class Listed
            Public ReadOnly Obj As ISmObject

            Public Sub New(ByVal Obj As ISmObject)
                Me.Obj = Obj
            End Sub

            Public Overrides Function ToString() As String
                Dim Key As ISmAttribute = Obj.SmClass.Attributes.Find(Function(A) A.InPrimaryIdentifier(A.Name))
                Return Obj.SmClass.Name & "  " & If(Key Is Nothing, CStr(Obj.ObjectId), Obj.RetrieveDisplayValue(Key.Name))
            End Function
        End Class

        Friend Function ListOf(ByVal Objs As IEnumerable(Of ISmObject), Optional ByVal WithNone As Boolean = False) As ListBox
            Dim Box As New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False}
            If WithNone Then Box.Items.Add("(none)")
            For Each O As ISmObject In Objs
                Box.Items.Add(New Listed(O))
            Next
            If Box.Items.Count > 0 Then Box.SelectedIndex = 0
            Return Box
        End Function

        Friend Function Chosen(ByVal Box As ListBox) As ISmObject
            Dim Item As Listed = TryCast(Box.SelectedItem, Listed)
            If Item Is Nothing Then Return Nothing
            Return Item.Obj
        End Function

        Friend Sub Choose(ByVal Box As ListBox, ByVal Obj As ISmObject)
            If Obj Is Nothing Then Return
            For i As Integer = 0 To Box.Items.Count - 1
                Dim Item As Listed = TryCast(Box.Items(i), Listed)
                If Item IsNot Nothing AndAlso Item.Obj.ClassId = Obj.ClassId AndAlso Item.Obj.ObjectId = Obj.ObjectId Then Box.SelectedIndex = i
            Next
        End Sub

        ' The objects of the classes and of the classes below them.
        Friend Function ObjectsOf(ByVal Store As ISmObjectStore, ByVal Classes As IEnumerable(Of ISmClass)) As List(Of ISmObject)
            Dim Result As New List(Of ISmObject)
            For Each C As ISmClass In Classes.Where(Function(K) K IsNot Nothing)
                Dim Query As ISmQuery = Store.NewQuery()
                Query.QueryDefinition.Roles.Add(C.ClassId, "F")
                Query.Run()
                For Each O As ISmObject In Store.ObjectsFromData(Query.QueryResult)
                    If Not Result.Any(Function(R) R.ObjectId = O.ObjectId) Then Result.Add(O)
                Next
            Next
            Return Result
        End Function

        ' The object's attributes and their values.
        Friend Function Card(ByVal Obj As ISmObject) As ListView
            Dim Grid As New ListView With {.Dock = DockStyle.Fill, .View = View.Details}
            Grid.Columns.Add("Attribute", 160)
            Grid.Columns.Add("Value", 240)
            If Obj IsNot Nothing Then
                For Each A As ISmAttribute In Obj.SmClass.Attributes
                    Grid.Items.Add(New ListViewItem(New String() {A.Name, Obj.RetrieveDisplayValue(A.Name)}))
                Next
            End If
            Return Grid
        End Function

        ' Shows Body above a row of buttons and returns the button pressed (Cancel when closed).
        Friend Function Ask(ByVal Title As String, ByVal Body As Control, ByVal ParamArray Buttons() As DialogResult) As DialogResult
            Using Window As New Form With {.Text = Title, .Width = 560, .Height = 420, .StartPosition = FormStartPosition.CenterScreen}
                Dim Row As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 36, .FlowDirection = FlowDirection.RightToLeft}
                For Each Result As DialogResult In Buttons.Reverse()
                    Row.Controls.Add(New Button With {.Text = Result.ToString(), .DialogResult = Result})
                Next
                Window.Controls.Add(Body)
                Window.Controls.Add(Row)
                Return Window.ShowDialog()
            End Using
        End Function

        Friend Function Stack(ByVal ParamArray Parts() As Control) As Control
            Dim Panel As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = Parts.Length}
            For Each P As Control In Parts
                P.Dock = DockStyle.Fill
                Panel.RowStyles.Add(If(TypeOf P Is ListBox OrElse TypeOf P Is ListView, New RowStyle(SizeType.Percent, 50), New RowStyle(SizeType.AutoSize)))
                Panel.Controls.Add(P)
            Next
            Return Panel
        End Function
    End Module

    Public Class SmGUIServices
        Private ReadOnly Session As ISmSession
        Friend Shared ReadOnly OpenWindows As New List(Of ISmViewWindow)

        Friend Sub New(ByVal Session As ISmSession)
            Me.Session = Session
        End Sub

        Public ReadOnly Property GUIStore As ISmGUIStore
            Get
                Return New ISmGUIStore(Session)
            End Get
        End Property

        Public Function NewView(ByVal ViewType As ViewTypeEnum) As ISmView
            Return New ISmView(ViewType)
        End Function

        Public ReadOnly Property NewViewWindow As ISmViewWindow
            Get
                Return New ISmViewWindow
            End Get
        End Property

        ' The view window shown last that is still open; Nothing when none is.
        Public ReadOnly Property ActiveViewWindow As ISmViewWindow
            Get
                Return OpenWindows.LastOrDefault()
            End Get
        End Property

        Public ReadOnly Property SmViewWindows As ISmViewWindows
            Get
                Return New ISmViewWindows
            End Get
        End Property

        ' The stand-in has no main window.
        Public ReadOnly MainWindowHandle As Integer = 0
    End Class

    Public Class ISmGUIStore
        Private ReadOnly Session As ISmSession

        Friend Sub New(ByVal Session As ISmSession)
            Me.Session = Session
        End Sub

        ' Asks for a user name and password and logs the session in.
        Public Function Login() As Boolean
            Dim User As New TextBox, Password As New TextBox With {.UseSystemPasswordChar = True}
            If Ask("Login", Stack(New Label With {.Text = "User"}, User, New Label With {.Text = "Password"}, Password), DialogResult.OK, DialogResult.Cancel) <> DialogResult.OK Then Return False
            Return Session.UserLogin(User.Text, Password.Text)
        End Function

        ' The stand-in has no message catalogue: the box shows the number and the parameters.
        Public Sub DisplayMessage(ByVal Source As Integer, ByVal Number As Integer, ByVal Degree As Integer, ByVal HelpId As Integer, ByVal Variants As ISmVariantList, ByVal Strings As SmStrings)
            Dim Style As MsgBoxStyle = If(Degree = 2, MsgBoxStyle.Critical, If(Degree = 1, MsgBoxStyle.Exclamation, MsgBoxStyle.Information))
            MsgBox("Message " & Number & ": " & String.Join(", ", Strings), Style, "PDM")
        End Sub
    End Class

    Public Class ISmDisplayObjects
        Public SingleObject As ISmObject
        Public CompositeObjects As ISmCompositeObjects
        Public LeadingObject As ISmObject
    End Class

    Public Class ISmSelected
        Public SingleObject As ISmObject
    End Class

    ' A tree view's data source is its leading object.
    Public Class ISmTreeComponent
        Public ReadOnly DataSource As ISmDisplayObjects

        Friend Sub New(ByVal DataSource As ISmDisplayObjects)
            Me.DataSource = DataSource
        End Sub
    End Class

    ' The objects a view shows: a single object, the "S" (or first) object of each composite, or a
    ' leading object and its children.
    Public Class ISmView
        Friend ReadOnly ViewType As ViewTypeEnum
        Public ReadOnly DisplayObjects As New ISmDisplayObjects
        Public ReadOnly Selected As New ISmSelected
        Public ViewTitle As String = ""
        Friend Event Changed()

        Friend Sub New(ByVal ViewType As ViewTypeEnum)
            Me.ViewType = ViewType
        End Sub

        Public ReadOnly Property Controller As Object
            Get
                Return New ISmTreeComponent(DisplayObjects)
            End Get
        End Property

        Friend Function Shown() As List(Of ISmObject)
            Dim Result As New List(Of ISmObject)
            With DisplayObjects
                If .SingleObject IsNot Nothing Then Result.Add(.SingleObject)
                If .CompositeObjects IsNot Nothing Then Result.AddRange(.CompositeObjects.Select(Function(C) If(C.ItemByRole("S"), C.ItemByIndex(0))))
                If .LeadingObject IsNot Nothing Then
                    Result.Add(.LeadingObject)
                    Result.AddRange(.LeadingObject.RetrieveChildren())
                End If
            End With
            Return Result
        End Function

        ' Reads the shown objects among Objs again; an insert also shows those it did not.
        Public Sub Refresh(ByVal Action As RefreshActionEnum, ByVal Objs As ISmObjects)
            Dim Now As List(Of ISmObject) = Shown()
            For Each O As ISmObject In Objs
                Dim Same As ISmObject = Now.Find(Function(S) S.ClassId = O.ClassId AndAlso S.ObjectId = O.ObjectId)
                If Same IsNot Nothing Then
                    Same.Retrieve()
                ElseIf Action = RefreshActionEnum.raeInsert Then
                    If DisplayObjects.CompositeObjects Is Nothing Then DisplayObjects.CompositeObjects = New ISmCompositeObjects(O.ObjectStore)
                    DisplayObjects.CompositeObjects.Add(New ISmCompositeObject(New String() {"S"}, New ISmObject() {O}))
                End If
            Next
            RaiseEvent Changed()
        End Sub
    End Class

    ' A window for a view: its objects on the left, the selected one's profile card on the right.
    Public Class ISmViewWindow
        Private WithEvents View As ISmView
        Public Style As WindowStyleEnum
        Public ModalResult As ModalResultEnum
        Private ReadOnly List As New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False}
        Private ReadOnly CardPanel As New Panel With {.Dock = DockStyle.Fill}

        Public Property SmView As ISmView
            Get
                Return View
            End Get
            Set(ByVal Value As ISmView)
                View = Value
            End Set
        End Property

        Private Sub Fill() Handles View.Changed
            List.Items.Clear()
            For Each O As ISmObject In View.Shown()
                List.Items.Add(New Listed(O))
            Next
            If List.Items.Count > 0 Then List.SelectedIndex = 0
        End Sub

        Private Sub ShowCard(ByVal sender As Object, ByVal e As EventArgs)
            CardPanel.Controls.Clear()
            CardPanel.Controls.Add(Card(Chosen(List)))
        End Sub

        Private Function Body() As Control
            Dim Split As New SplitContainer With {.Dock = DockStyle.Fill}
            Split.Panel1.Controls.Add(List)
            Split.Panel2.Controls.Add(CardPanel)
            AddHandler List.SelectedIndexChanged, AddressOf ShowCard
            Fill()
            Return Split
        End Function

        Public Sub ShowModal()
            ModalResult = CType(Ask(View.ViewTitle, Body(), DialogResult.OK, DialogResult.Cancel), ModalResultEnum)
            If ModalResult = ModalResultEnum.smOK Then View.Selected.SingleObject = Chosen(List)
        End Sub

        ' Shows the window without waiting; while it is open it is the active view window.
        Public Sub Show()
            Dim Window As New Form With {.Text = View.ViewTitle, .Width = 560, .Height = 420}
            Window.Controls.Add(Body())
            SmGUIServices.OpenWindows.Add(Me)
            AddHandler Window.FormClosed, Sub() SmGUIServices.OpenWindows.Remove(Me)
            Window.Show()
        End Sub
    End Class

    Public Class ISmViewWindows
        Public Sub Refresh(ByVal Action As RefreshActionEnum, ByVal Objs As ISmObjects)
            For Each W As ISmViewWindow In SmGUIServices.OpenWindows.ToList()
                W.SmView.Refresh(Action, Objs)
            Next
        End Sub
    End Class

    Public Class SmCommonGUI
        Public ReadOnly Dialogs As ISmDialogs
        Public ReadOnly Views As ISmViews

        Friend Sub New(ByVal Session As ISmSession)
            Dialogs = New ISmDialogs(Session)
            Views = New ISmViews(Session)
        End Sub
    End Class

    Public Class ISmDialogs
        Private ReadOnly Session As ISmSession

        Friend Sub New(ByVal Session As ISmSession)
            Me.Session = Session
        End Sub

        Public Function NewOpenDialog() As ISmOpenDialog
            Return New ISmOpenDialog(Session)
        End Function

        Public Function NewSaveAsDialog() As ISmSaveAsDialog
            Return New ISmSaveAsDialog(Session)
        End Function

        ' Picks objects of one object class; 1 when some were chosen (then in Multi), else 0.
        Public Function ExecuteSelectFromQueryResult(ByRef Multi As ISmMultiObjects) As Integer
            Dim Classes As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
            Dim Found As New ListBox With {.SelectionMode = SelectionMode.MultiExtended, .IntegralHeight = False}
            Dim Meta As ISmMetaInfo = Session.MetaInfo
            Classes.Items.AddRange(Meta.AllClasses().Where(Function(C) C.ClassType = ClassTypeEnum.octObjectClass).Select(Function(C) C.Name).ToArray())
            AddHandler Classes.SelectedIndexChanged, Sub()
                                                          Found.Items.Clear()
                                                          For Each O As ISmObject In ObjectsOf(Session.ObjectStore, {Meta.SmClassByName(CStr(Classes.SelectedItem))})
                                                              Found.Items.Add(New Listed(O))
                                                          Next
                                                      End Sub
            If Ask("Select", Stack(Classes, Found), DialogResult.OK, DialogResult.Cancel) <> DialogResult.OK OrElse Found.SelectedItems.Count = 0 Then Return 0
            Dim Objs As New ISmObjects
            Objs.AddRange(Found.SelectedItems.Cast(Of Listed).Select(Function(L) L.Obj))
            Multi = New ISmMultiObjects From {Objs}
            Return 1
        End Function
    End Class

    ' A choice of the dialogs: its name, caption and whether it is checked.
    Public Class ISmGUIProperty
        Public Name As String
        Public Caption As String
        Public Checked As Boolean
    End Class

    Public Class ISmGUIProperties
        Inherits List(Of ISmGUIProperty)

        Public Function ItemByName(ByVal Name As String) As ISmGUIProperty
            Return Find(Function(P) P.Name = Name)
        End Function
    End Class

    ' The main-class object (project) an object is linked to; Nothing when there is none.
    Friend Module Projects
        Friend Function ProjectOf(ByVal Obj As ISmObject) As ISmObject
            Dim Main As Short = Obj.ObjectStore.Session.MetaInfo.MainClassId
            If Main = 0 Then Return Nothing
            Dim Query As ISmQueryDefinition = Obj.ObjectStore.NewQueryDefinition()
            Query.Roles.Add(Main, "S")
            Return Obj.RetrieveRelations(Query).FirstOrDefault()
        End Function

        Friend Function AllProjects(ByVal Session As ISmSession) As List(Of ISmObject)
            Dim Main As Short = Session.MetaInfo.MainClassId
            If Main = 0 Then Return New List(Of ISmObject)
            Return ObjectsOf(Session.ObjectStore, {Session.MetaInfo.SmClass(Main)})
        End Function
    End Module

    Public Class ISmOpenDialog
        Private ReadOnly Session As ISmSession
        Public Classes As ISmClasses
        Public Caption As String = "Open"
        Public ModalResult As ModalResultEnum
        Public ReadOnly SelectedObjects As New ISmObjects
        Public SelectedMainClassObject As ISmObject

        Friend Sub New(ByVal Session As ISmSession)
            Me.Session = Session
            Classes = Session.MetaInfo.NewSmClasses()
        End Sub

        ' Lists the objects of the classes; the one chosen, and its project, are the selection.
        Public Sub ShowModal()
            Dim Box As ListBox = ListOf(ObjectsOf(Session.ObjectStore, Classes))
            ModalResult = CType(Ask(Caption, Box, DialogResult.OK, DialogResult.Cancel), ModalResultEnum)
            SelectedObjects.Clear()
            If ModalResult <> ModalResultEnum.smOK OrElse Chosen(Box) Is Nothing Then Return
            SelectedObjects.Add(Chosen(Box))
            SelectedMainClassObject = ProjectOf(Chosen(Box))
        End Sub
    End Class

    ' Where a new object goes: a parent (an object the hierarchical link classes allow above the
    ' classes) and a project, with the choices chkAddToDesktop, chkLinkToMainClass and
    ' chkDontDisplayAgain. The stand-in's dialog has no options beyond these.
    Public Class ISmSaveAsDialog
        Private ReadOnly Session As ISmSession
        Public Classes As ISmClasses
        Public FileName As String = ""
        Public SelectedParent As ISmObject
        Public SelectedMainClassObject As ISmObject
        Public ModalResult As ModalResultEnum
        Public ReadOnly ControlsProperties As New ISmGUIProperties From {
            New ISmGUIProperty With {.Name = "chkAddToDesktop", .Caption = "Add to the project's desktop"},
            New ISmGUIProperty With {.Name = "chkLinkToMainClass", .Caption = "Link to the project"},
            New ISmGUIProperty With {.Name = "chkDontDisplayAgain", .Caption = "Don't show this dialog again"}}
        Public ReadOnly OptionsProperties As New ISmGUIProperties

        Friend Sub New(ByVal Session As ISmSession)
            Me.Session = Session
            Classes = Session.MetaInfo.NewSmClasses()
        End Sub

        Public Sub ShowModal()
            Dim Meta As ISmMetaInfo = Session.MetaInfo
            Dim ParentClasses As IEnumerable(Of ISmClass) = Meta.LinkClasses().Where(Function(L) L.IsHierarchical AndAlso Classes.Any(Function(C) C.IsA(L.ClassId2))).Select(Function(L) Meta.SmClass(L.ClassId1))
            Dim Parents As ListBox = ListOf(ObjectsOf(Session.ObjectStore, ParentClasses), True)
            Dim Projects As ListBox = ListOf(AllProjects(Session), True)
            Choose(Parents, SelectedParent)
            Choose(Projects, SelectedMainClassObject)
            Dim Boxes As CheckBox() = ControlsProperties.Select(Function(P) New CheckBox With {.Text = P.Caption, .Checked = P.Checked, .AutoSize = True}).ToArray()
            Dim Parts As New List(Of Control) From {New Label With {.Text = FileName, .AutoSize = True}, New Label With {.Text = "Parent"}, Parents, New Label With {.Text = "Project"}, Projects}
            Parts.AddRange(Boxes)
            ModalResult = CType(Ask("Save As", Stack(Parts.ToArray()), DialogResult.OK, DialogResult.Ignore, DialogResult.Cancel), ModalResultEnum)
            If ModalResult <> ModalResultEnum.smOK AndAlso ModalResult <> ModalResultEnum.smIgnore Then Return
            SelectedParent = Chosen(Parents)
            SelectedMainClassObject = Chosen(Projects)
            For i As Integer = 0 To Boxes.Length - 1
                ControlsProperties(i).Checked = Boxes(i).Checked
            Next
        End Sub
    End Class

    Public Class ISmViews
        Private ReadOnly Session As ISmSession

        Friend Sub New(ByVal Session As ISmSession)
            Me.Session = Session
        End Sub

        Public Function NewLifeCycleView() As ISmLifeCycleView
            Return New ISmLifeCycleView(Session)
        End Function
    End Class

    ' Shows the objects and the operation; on OK runs it on each object: CHECKIN, APPROVE and
    ' CHECKOUT through the session utilities, COPYFILE as a view copy into the work folder.
    Public Class ISmLifeCycleView
        Private ReadOnly Session As ISmSession
        Public Objects As ISmObjects
        Public Operation As ISmOperation
        Public Style As WindowStyleEnum
        Public ModalResult As ModalResultEnum

        Friend Sub New(ByVal Session As ISmSession)
            Me.Session = Session
        End Sub

        Public Sub ShowModal()
            ModalResult = CType(Ask(Operation.Name, Stack(New Label With {.Text = Operation.Name, .AutoSize = True}, ListOf(Objects)), DialogResult.OK, DialogResult.Cancel), ModalResultEnum)
            If ModalResult <> ModalResultEnum.smOK Then Return
            Dim Util As New SmUtil.SmSessionUtil(Session)
            Try
                For Each O As ISmObject In Objects
                    Select Case Operation.Name
                        Case "CHECKIN" : Util.CheckIn(O)
                        Case "APPROVE" : Util.Approve(O)
                        Case "CHECKOUT" : Util.CheckOut(O)
                        Case "COPYFILE" : Util.CopyViewFile(O.ClassId, O.ObjectId, Session.Config.Value("$Local\Directory Structure\USER_DIR"))
                        Case Else : Throw New InvalidOperationException("No operation " & Operation.Name)
                    End Select
                Next
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, Operation.Name)
                ModalResult = CType(DialogResult.Cancel, ModalResultEnum)
            End Try
        End Sub
    End Class

End Namespace
