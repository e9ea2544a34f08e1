' Stand-in for the PDM system's CAD integration store (SmIntegrationTools) and its CAD interface
' (SmCad): the profile card of a new object (a plain WinForms window, one text box per attribute),
' and the property mappings of an integrated application (table sm_property_mapping of
' stubs/Pdm/db/02_integration.sql: group types hold groups, groups hold properties, a property maps
' to class attributes with a maximum length). Showing the PDM shows the projects in a view window.
Imports System.Windows.Forms
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmGUISrv

Namespace SmarTeam.Std.Interop.SmarTeam.SmIntegrationTools

    Public Class SmIntegrationStore
        Private ReadOnly Session As ISmSession

        Friend Sub New(ByVal Session As ISmSession)
            Me.Session = Session
        End Sub

        Public Function GetIntegrationGUIStore() As SmIntegrationGUIStore
            Return New SmIntegrationGUIStore
        End Function

        Public Function SpecificIntegrationStore(ByVal Application As String) As ISmSpecificIntegrationStore
            Return New ISmSpecificIntegrationStore(Session, Application)
        End Function
    End Class

    Public Class ISmIntegrationGUIStore
        ' The profile card of a new object: its attributes' values as text; OK puts those changed in
        ' the object's data (it is not inserted). False when cancelled.
        Public Function OpenObjectForAdd(ByVal Obj As ISmObject, ByVal Parent As ISmObject, Optional ByVal Link As ISmObject = Nothing) As Boolean
            Dim Names As List(Of String) = Obj.SmClass.Attributes.Select(Function(A) A.Name).ToList()
            Dim Grid As New TableLayoutPanel With {.ColumnCount = 2, .AutoScroll = True}
            Dim Boxes As New List(Of TextBox)
            For Each N As String In Names
                Grid.Controls.Add(New Label With {.Text = N, .AutoSize = True})
                Dim Box As New TextBox With {.Text = Obj.Data.ValueAsString(N), .Width = 300}
                Grid.Controls.Add(Box)
                Boxes.Add(Box)
            Next
            If PlainWindows.Ask("Profile card - " & Obj.SmClass.Name, Grid, DialogResult.OK, DialogResult.Cancel) <> DialogResult.OK Then Return False
            For i As Integer = 0 To Names.Count - 1
                If Boxes(i).Text <> Obj.Data.ValueAsString(Names(i)) Then Obj.Data.Value(Names(i)) = Boxes(i).Text
            Next
            Return True
        End Function
    End Class

    Public Class SmIntegrationGUIStore
        Inherits ISmIntegrationGUIStore
    End Class

    Public Class ISmSpecificIntegrationStore
        Private ReadOnly Session As ISmSession
        Private ReadOnly Application As String

        Friend Sub New(ByVal Session As ISmSession, ByVal Application As String)
            Me.Session = Session
            Me.Application = Application
        End Sub

        Public ReadOnly Property PropertyGroupTypes As ISmPropertyGroupTypes
            Get
                Dim Result As New ISmPropertyGroupTypes
                For Each Row As DataRow In PdmDb.Table("select group_type, group_name, property, description, updatable, class_id, attr_name, max_length from sm_property_mapping where application = @p0 order by group_type, group_name, prop_order, property", Application).Rows
                    Dim GroupType As ISmPropertyGroupType = Result.Named(CStr(Row(0)))
                    Dim Group As ISmPropertyGroup = GroupType.Groups.Named(CStr(Row(1)))
                    Dim Prop As ISmGroupProperty = Group.Properties.Find(Function(P) P.Name = CStr(Row(2)))
                    If Prop Is Nothing Then
                        Prop = New ISmGroupProperty With {.Name = CStr(Row(2)), .Description = If(TypeOf Row(3) Is DBNull, "", CStr(Row(3))), .Updatable = CBool(Row(4))}
                        Group.Properties.Add(Prop)
                    End If
                    Prop.Mappings.Add(New ISmClassMapping With {.Attribute = Session.MetaInfo.SmClass(CShort(Row(5))).Attributes.ItemByName(CStr(Row(6))), .MaxLength = CInt(Row(7))})
                Next
                Return Result
            End Get
        End Property
    End Class

    Public Class ISmPropertyGroupTypes
        Inherits List(Of ISmPropertyGroupType)

        ' Nothing when there is none of that name.
        Public Function ItemByName(ByVal Name As String) As ISmPropertyGroupType
            Return Find(Function(G) G.Name = Name)
        End Function

        Friend Function Named(ByVal Name As String) As ISmPropertyGroupType
            If ItemByName(Name) Is Nothing Then Add(New ISmPropertyGroupType With {.Name = Name})
            Return ItemByName(Name)
        End Function
    End Class

    Public Class ISmPropertyGroupType
        Friend Name As String
        Public ReadOnly Groups As New ISmPropertyGroups
    End Class

    Public Class ISmPropertyGroups
        Inherits List(Of ISmPropertyGroup)

        Public Function ItemByName(ByVal Name As String) As ISmPropertyGroup
            Return Find(Function(G) G.Name = Name)
        End Function

        Friend Function Named(ByVal Name As String) As ISmPropertyGroup
            If ItemByName(Name) Is Nothing Then Add(New ISmPropertyGroup With {.Name = Name})
            Return ItemByName(Name)
        End Function
    End Class

    Public Class ISmPropertyGroup
        Friend Name As String
        Public ReadOnly Properties As New ISmGroupProperties
    End Class

    Public Class ISmGroupProperties
        Inherits List(Of ISmGroupProperty)
    End Class

    Public Class ISmGroupProperty
        Public Name As String
        Public Description As String
        Public Updatable As Boolean
        Public ReadOnly Mappings As New ISmClassesMappings
    End Class

    Public Class ISmClassesMappings
        Inherits List(Of ISmClassMapping)
    End Class

    Public Class ISmClassMapping
        Public Attribute As ISmAttribute
        Public MaxLength As Integer
    End Class

End Namespace

Namespace SmarTeam.Std.Interop.SmarTeam.SmCad

    Public Class SmCADInterface
        Private ReadOnly Session As ISmSession

        Friend Sub New(ByVal Session As ISmSession)
            Me.Session = Session
        End Sub

        ' Brings up the PDM: a view window of the projects.
        Public Sub ShowSmarTeam()
            Dim Projects As New ISmObjects
            Projects.AddRange(SmGUISrv.Projects.AllProjects(Session))
            Dim View As ISmView = New SmGUIServices(Session).NewView(ViewTypeEnum.vteView)
            View.DisplayObjects.CompositeObjects = Session.ObjectStore.CompositeObjectsFromData(Projects.Data)
            View.ViewTitle = "PDM"
            Dim Window As ISmViewWindow = New SmGUIServices(Session).NewViewWindow
            Window.SmView = View
            Window.Show()
        End Sub
    End Class

End Namespace
