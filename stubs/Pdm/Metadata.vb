' Stand-in for more of the PDM system's metadata (SmApplic): what a class is (object, lookup), its
' leaf classes, its links, its object tree (the classes that may go under it), whether it holds files
' and revisions, its attributes' external names and whether they must have a value, the main class,
' and the programs registered for file types (table sm_application_tool of
' stubs/Pdm/db/02_integration.sql).

Namespace SmarTeam.Std.Interop.SmarTeam.SmApplic

    ' The kinds of sm_class.class_type the parts name.
    Public Enum ClassTypeEnum
        octObjectClass = 1
        octLookUpClass = 2
    End Enum

    Public Enum ApplicationToolTypeEnum
        attAppModule
    End Enum

    Partial Public Class ISmBehavior
        Public ViewObjectAuthorization As ViewObjectAuthorizationEnum
    End Class

    Partial Public Class ISmMetaInfo
        Friend Function AllClasses() As List(Of ISmClass)
            Return Classes.Values.ToList()
        End Function

        Public Function SmClassByTableName(ByVal TableName As String) As ISmClass
            Return Classes.Values.FirstOrDefault(Function(C) String.Compare(C.TableName, TableName, True) = 0)
        End Function

        ' The main class, whose objects hold the others on their desktop: the class "Projects"; 0
        ' when there is none.
        Public ReadOnly Property MainClassId As Short
            Get
                Dim Main As ISmClass = SmClassByName("Projects")
                Return If(Main Is Nothing, 0S, Main.ClassId)
            End Get
        End Property

        Public Function NewSmClasses() As ISmClasses
            Return New ISmClasses(Me)
        End Function

        Public ReadOnly Property DefaultApplicationTools As ISmApplicationTools
            Get
                Return New ISmApplicationTools
            End Get
        End Property
    End Class

    Partial Public Class ISmClass
        Public ReadOnly Property ExternalName As String
            Get
                Return Name
            End Get
        End Property

        Public ReadOnly Property InternalName As String
            Get
                Return TableName
            End Get
        End Property

        ' The hierarchical link class between objects of this class; 0 when there is none.
        Public ReadOnly Property DefaultHierachicalClassId As Short
            Get
                Return Meta.HierarchicalLinkClassByClasses(ClassId, ClassId)
            End Get
        End Property

        ' An object of the class may go on a desktop: a link class that is not hierarchical has it on
        ' side 1.
        Public ReadOnly Property EnabledTopLevelAssignment As Boolean
            Get
                Return Meta.LinkClasses().Any(Function(L) Not L.IsHierarchical AndAlso IsA(L.ClassId1))
            End Get
        End Property

        Public ReadOnly Property FileManaged As Boolean
            Get
                Return Attribute("FILE_NAME") IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property RevisionManaged As Boolean
            Get
                Return Attribute("REVISION") IsNot Nothing
            End Get
        End Property

        ' The classes of this one's tree that have none below them: this class itself when it has none.
        Public ReadOnly Property LeafClasses As ISmClasses
            Get
                Dim All As List(Of ISmClass) = Meta.AllClasses()
                Dim Result As New ISmClasses(Meta)
                Result.AddRange(All.Where(Function(C) C.IsA(ClassId) AndAlso Not All.Any(Function(D) D.SuperClassId = C.ClassId AndAlso D.ClassId <> C.ClassId)))
                Return Result
            End Get
        End Property

        Public ReadOnly Property GeneralLinks As ISmGeneralLinks
            Get
                Return New ISmGeneralLinks(Meta, Me)
            End Get
        End Property

        Public ReadOnly Property ObjectTree As ISmObjectTree
            Get
                Return New ISmObjectTree(Meta, Me)
            End Get
        End Property
    End Class

    ' The classes whose objects may go under an object of one class.
    Public Class ISmObjectTree
        Private ReadOnly Meta As ISmMetaInfo
        Private ReadOnly Owner As ISmClass

        Friend Sub New(ByVal Meta As ISmMetaInfo, ByVal Owner As ISmClass)
            Me.Meta = Meta
            Me.Owner = Owner
        End Sub

        ' By the hierarchical link class: the leaf classes of its child side (that class itself when
        ' it has none below it); none when the owner is not of its parent side.
        Public Function GetChildClasses(ByVal LinkClassId As Short) As ISmClasses
            Dim Result As New ISmClasses(Meta)
            Dim L As ISmClass = Meta.SmClass(LinkClassId)
            If L Is Nothing OrElse Not L.IsHierarchical OrElse Not Owner.IsA(L.ClassId1) Then Return Result
            Dim Child As ISmClass = Meta.SmClass(L.ClassId2)
            Result.AddRange(Child.LeafClasses)
            Return Result
        End Function
    End Class

    ' The link classes that are not hierarchical, from one class to others.
    Public Class ISmGeneralLinks
        Private ReadOnly Meta As ISmMetaInfo
        Private ReadOnly Owner As ISmClass

        Friend Sub New(ByVal Meta As ISmMetaInfo, ByVal Owner As ISmClass)
            Me.Meta = Meta
            Me.Owner = Owner
        End Sub

        Public Function GetLinkClasses(ByVal OtherClassId As Short) As ISmClasses
            Dim Other As ISmClass = Meta.SmClass(OtherClassId)
            Dim Result As New ISmClasses(Meta)
            Result.AddRange(Meta.LinkClasses().Where(Function(L) Not L.IsHierarchical AndAlso ((Owner.IsA(L.ClassId1) AndAlso Other.IsA(L.ClassId2)) OrElse (Other.IsA(L.ClassId1) AndAlso Owner.IsA(L.ClassId2)))))
            Return Result
        End Function
    End Class

    Partial Public Class ISmClasses
        Private ReadOnly Meta As ISmMetaInfo

        Public Sub New()
        End Sub

        Friend Sub New(ByVal Meta As ISmMetaInfo)
            Me.Meta = Meta
        End Sub

        Public Overloads Sub Add(ByVal ClassId As Short)
            Add(Meta.SmClass(ClassId))
        End Sub
    End Class

    ' A primary identifier attribute must have a value.
    Partial Public Class ISmAttribute
        Public ReadOnly Property ExternalName As String
            Get
                Return Name
            End Get
        End Property

        Public ReadOnly Property Mandatory As Boolean
            Get
                Return InPrimaryIdentifier(Name)
            End Get
        End Property
    End Class

    ' The programs registered for file types.
    Public Class ISmApplicationTools
        Public Function ItemByFileType(ByVal ToolType As ApplicationToolTypeEnum, ByVal FileTypeId As Integer) As ISmApplicationTool
            Dim Command As Object = PdmDb.Scalar("select command_line from sm_application_tool where tool_type = @p0 and file_type_id = @p1", CShort(ToolType), FileTypeId)
            If Command Is Nothing Then Return Nothing
            Return New ISmApplicationTool With {.CommandLine = CStr(Command)}
        End Function
    End Class

    Public Class ISmApplicationTool
        Public CommandLine As String
    End Class

End Namespace
