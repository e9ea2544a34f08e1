Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports PdmConfiguration = SmarTeam.Std.Foundation.Configuration

''' <summary>
''' The part's settings for one session, read by Load from the configuration set
''' "Ds.Dsk.SmartDocCreator.config" (ConfigurationSettings\Data\Default\
''' smarteam.std.SmartDocCreator.config.xml): the folders of the converted Composer files and of the
''' templates (relative paths are below the library's folder), the ID and description attributes,
''' the classes by name, the file type lookups and the attribute mappers.
''' </summary>
Public Class Settings
    Private Const ConfigurationSet As String = "Ds.Dsk.SmartDocCreator.config"
    Friend Session As SmSession

    Public ComposerGeomFilesLocation As String
    ''' <summary>
    ''' The templates' path without extension: ".smgProj", ".smgXml", ".smgView", ".smgSce" and
    ''' ".zip" are added to it.
    ''' </summary>
    Public ComposerTemplatePrefix As String
    Public IDAttributeName As String
    Public DescriptionAttributeName As String

    Public AssemblyClass As ISmClass
    Public ItemClass As ISmClass
    Public ComposerProjectClass As ISmClass
    Public ComposerFileClass As ISmClass
    ''' <summary>
    ''' The lookup class of the Composer project's FILE_TYPE attribute.
    ''' </summary>
    Public FileTypeClass As ISmClass

    Public DocLinkClassId As Short
    Public DocumentClId As Short
    Public ItemClId As Short
    Public SpecificationClId As Short
    Public ItemLinkClassId As Short

    Public ComposerViewFile As ISmLookUpObject
    Public ComposerSceneFile As ISmLookUpObject

    ''' <summary>
    ''' False when the session is missing or a setting, class or lookup is not found; the reason is
    ''' shown.
    ''' </summary>
    Public Function Load(ByVal Session As SmSession) As Boolean
        Try
            Me.Session = Session
            ComposerGeomFilesLocation = FullPath(Read("COMPOSER_GEOM_FILES_LOCATION"))
            ComposerTemplatePrefix = FullPath(Read("COMPOSER_TEMPLATE_PREFIX"))
            IDAttributeName = Read("ID_ATTRIBUTE")
            DescriptionAttributeName = Read("DESCRIPTION_ATTRIBUTE")
            AssemblyClass = ClassNamed("ASSEMBLY_CLASS")
            ItemClass = ClassNamed("ITEM_CLASS")
            ComposerProjectClass = ClassNamed("COMPOSER_PROJECT_CLASS")
            ComposerFileClass = ClassNamed("COMPOSER_FILE_CLASS")
            FileTypeClass = Session.MetaInfo.SmClass(ComposerProjectClass.Attributes.ItemByName("FILE_TYPE").ReferencedClassId)
            DocLinkClassId = ClassNamed("DOCUMENT_LINK_CLASS").ClassId
            DocumentClId = ClassNamed("DOCUMENT_CLASS").ClassId
            ItemClId = ItemClass.ClassId
            SpecificationClId = ClassNamed("SPECIFICATION_LINK_CLASS").ClassId
            ItemLinkClassId = ClassNamed("ITEM_LINK_CLASS").ClassId
            ComposerViewFile = LookupNamed("COMPOSER_VIEW_FILE")
            ComposerSceneFile = LookupNamed("COMPOSER_SCENE_FILE")
            Return True
        Catch ex As Exception
            Errbox("EN", "SettingsError", "Settings could not be loaded", ex, MsgBoxStyle.Critical, " -" & ConfigurationSet)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' "Source:Target" attribute pairs, from the assembly to the new project.
    ''' </summary>
    Public ReadOnly Property AssemblyMapper As Collection
        Get
            Return Mapper("ASSEMBLY_MAPPER")
        End Get
    End Property

    ''' <summary>
    ''' "Source:Target" attribute pairs, from the item to the new project.
    ''' </summary>
    Public ReadOnly Property ItemMapper As Collection
        Get
            Return Mapper("ITEM_MAPPER")
        End Get
    End Property

    ''' <summary>
    ''' The setting's value; a missing or empty setting throws.
    ''' </summary>
    Friend Function Read(ByVal Key As String) As String
        Dim Value As String = PdmConfiguration.GetInstance(Session.USID)(ConfigurationSet, Key)
        If Value = "" Then Throw New Exception("No setting " & Key)
        Return Value
    End Function

    Private Function FullPath(ByVal Value As String) As String
        Return IO.Path.Combine(My.Application.Info.DirectoryPath, Value)
    End Function

    Private Function ClassNamed(ByVal Key As String) As ISmClass
        Dim Found As ISmClass = Session.MetaInfo.SmClassByName(Read(Key))
        If Found Is Nothing Then Throw New Exception("No class " & Read(Key))
        Return Found
    End Function

    Private Function LookupNamed(ByVal Key As String) As ISmLookUpObject
        Dim Found As ISmLookUpObject = Session.ObjectStore.GetSmLookUpByUniqueName(FileTypeClass.ClassId, Read(Key))
        If Found Is Nothing Then Throw New Exception("No " & FileTypeClass.Name & " " & Read(Key))
        Return Found
    End Function

    ''' <summary>
    ''' The pairs of a setting "a:b;c:d" in a Collection (1-based); an empty setting gives none.
    ''' </summary>
    Private Function Mapper(ByVal Key As String) As Collection
        Dim Result As New Collection
        For Each Pair As String In Split(PdmConfiguration.GetInstance(Session.USID)(ConfigurationSet, Key), ";")
            If Trim(Pair) <> "" Then Result.Add(Trim(Pair))
        Next
        Return Result
    End Function
End Class
