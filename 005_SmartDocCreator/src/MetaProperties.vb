Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmIntegrationTools

''' <summary>
''' The meta properties of Composer files. ChangeMetaProperties writes the properties that the CAD
''' integration maps to an object's attributes (the group META_GROUP of the group type
''' META_GROUP_TYPE in the settings) into the object's converted file in the shared Composer folder;
''' each value remembers the class, object and attribute it came from. UpdateSmgXmlValuesFromSmarTeam
''' reads those values again from their objects.
''' </summary>
Public Class MetaProperties
    Private ReadOnly Session As SmSession
    Private ReadOnly MySettings As New Settings
    ''' <summary>
    ''' True keeps failures quiet: no message box, only the result.
    ''' </summary>
    Public ShowNoError As Boolean = False

    Public Sub New(ByVal Session As SmSession)
        Me.Session = Session
        If Not MySettings.Load(Session) Then Throw New Exception("Settings could not be loaded")
    End Sub

    ''' <summary>
    ''' True when a value was written. An object without a converted file
    ''' (&lt;name&gt;_&lt;ext&gt;.smgXml of its CAD_REF_FILE_NAME) gives False.
    ''' </summary>
    Public Function ChangeMetaProperties(ByVal Obj As ISmObject, ByVal Integration As String) As Boolean
        Dim RefFile As String = Obj.Data.ValueAsString("CAD_REF_FILE_NAME")
        Dim FileName As String = IO.Path.Combine(MySettings.ComposerGeomFilesLocation, IO.Path.GetFileNameWithoutExtension(RefFile) & Replace(IO.Path.GetExtension(RefFile), ".", "_") & ".smgXml")
        If Not IO.File.Exists(FileName) Then Return False
        Dim Doc As New cXmlDoc(FileName)
        Doc.ShowNoError = ShowNoError
        If Not Doc.Load() Then Return False
        Dim Store As SmIntegrationStore = Session.GetService("SmIntegrationTool.SmIntegrationStore")
        Dim Group As ISmPropertyGroup = Store.SpecificIntegrationStore(Integration).PropertyGroupTypes.ItemByName(MySettings.Read("META_GROUP_TYPE")).Groups.ItemByName(MySettings.Read("META_GROUP"))
        Dim Changed As Boolean = False
        For Each Prop As ISmGroupProperty In Group.Properties
            If Not Prop.Updatable Then Continue For
            For Each Mapping As ISmClassMapping In Prop.Mappings
                Dim Value As String = Left(Obj.RetrieveDisplayValue(Mapping.Attribute.Name), Mapping.MaxLength)
                If Doc.ChangeValue(Prop.Name, Value, Prop.Description, CStr(Obj.ObjectId), CStr(Obj.ClassId), Mapping.Attribute.Name) Then Changed = True
            Next
        Next
        If Changed Then Doc.Save(FileName)
        Return Changed
    End Function

    ''' <summary>
    ''' Every meta value of the file that names its class, object and attribute gets that attribute's
    ''' value now; each one is listed in Log. False when the file cannot be read or written.
    ''' </summary>
    Public Function UpdateSmgXmlValuesFromSmarTeam(ByVal FileName As String, Optional ByVal Log As ListBox = Nothing) As Boolean
        Try
            Dim Doc As New XmlDocument
            Doc.XmlResolver = Nothing
            Doc.Load(FileName)
            For Each Node As XmlElement In Doc.SelectNodes("//*[starts-with(local-name(), 'Meta.') and string(@ClassId) != '' and string(@ObjectId) != '' and string(@Attribute) != '']")
                Dim Obj As ISmObject = Session.ObjectStore.RetrieveObject(CShort(Node.GetAttribute("ClassId")), CInt(Node.GetAttribute("ObjectId")))
                Node.SetAttribute("Value", Obj.RetrieveDisplayValue(Node.GetAttribute("Attribute")))
                If Log IsNot Nothing Then Log.Items.Add(Node.LocalName & " = " & Node.GetAttribute("Value"))
            Next
            Doc.Save(FileName)
            Return True
        Catch ex As Exception
            If Log IsNot Nothing Then Log.Items.Add(FileName & ": " & ex.Message)
            If Not ShowNoError Then MsgBox(FileName & ": " & ex.Message, MsgBoxStyle.Critical, "3DSmartDocCreator")
            Return False
        End Try
    End Function
End Class
