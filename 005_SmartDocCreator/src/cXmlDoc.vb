' Wraps an XmlDocument for a scene or project XML file. It reads values from the file, writes meta
' properties and assembly groups into it, and walks assembly files into a TreeView. Only Load sets
' MainNode and Version, and GetMetaCollection and CreateNode depend on them, so Load must run
' before those. SetProjectStructure starts the tree walk: it adds the view, scene and geometry
' nodes, then SetMainActors reads the product root file and SetSubActors recurses through each
' CLitAssyGroup. The recursion loads each referenced file into one shared XmlDocument. Each file
' path met is recorded once in Files, with its cSmgXml in SmgData, and GetProductFiles and
' GetProjectFiles return that collection.
Option Strict Off
Option Explicit On
Imports System
Imports System.Xml
Public Class cXmlDoc

    Dim xDoc As XmlDocument
    Dim Filename As String
    Dim sObjectId As String
    Dim sClassId As String
    Dim ProjectPath As String
    Dim sAttribute As String
    ''' <summary>
    ''' Set by Load to the first DocumentSMG element; GetMetaCollection searches below it.
    ''' </summary>
    Dim MainNode As XmlNode
    Public ErrorTxt As String
    ''' <summary>
    ''' First three characters of the root's version attribute. Load sets it for .smgxml files,
    ''' SetSubActors overwrites it for each file it loads, and CreateNode branches on it.
    ''' </summary>
    Public Version As String
    ''' <summary>
    ''' Distinct paths collected while walking assemblies; AddToFiles skips duplicates and .smgproj
    ''' paths.
    ''' </summary>
    Public Files As Collection
    ''' <summary>
    ''' Filled in step with Files: an object is added only when its path is new, so a repeated path
    ''' adds to neither collection.
    ''' </summary>
    Public SmgData As Collection
    ''' <summary>
    ''' Set by SetProjectStructure; when empty, main actors use the root file's folder as their
    ''' ProjectPath.
    ''' </summary>
    Dim GeomFilesLocation As String
    ''' <summary>
    ''' When True, ChangeValue fails without the message box for a missing or unwritable node.
    ''' </summary>
    Public ShowNoError As Boolean = False
    Const GEOMEXTENSION = ".smgGeom"

    ''' <summary>
    ''' Only stores the path, and nothing is read until Load. XmlResolver is Nothing so external
    ''' DTDs and entities are not fetched during loading.
    ''' </summary>
    Public Sub New(ByVal Filen As String)
        xDoc = New XmlDocument
        xDoc.XmlResolver = Nothing
        Filename = Filen
        Files = New Collection
        SmgData = New Collection
    End Sub
    ''' <summary>
    ''' Wraps a document that is already loaded; MainNode and Version stay unset because Load is not
    ''' called.
    ''' </summary>
    Public Sub New(ByVal xmlFile As XmlDocument, ByVal xmlFilename As String)
        xDoc = xmlFile
        Filename = xmlFilename
        Files = New Collection
        SmgData = New Collection
    End Sub
    ''' <summary>
    ''' Returns a live list of every element with TagName in document order, or Nothing if the
    ''' lookup throws.
    ''' </summary>
    Public Function GetAssiCollection(ByVal TagName As String, ByVal DocId As String) As XmlNodeList
        Dim coll As New Collection
        Try
            Dim xList As XmlNodeList = xDoc.GetElementsByTagName(TagName)
            Return xList
        Catch ex As Exception

        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns False after a message box when the file cannot be read or parsed. For an .smgxml
    ''' file it also fails when the DocumentSMG root or its version attribute is missing, since both
    ''' throw inside the Try.
    ''' </summary>
    Public Function Load() As Boolean
        Try
            xDoc.Load(Filename)
            Dim MainNode As XmlNode = xDoc.GetElementsByTagName("DocumentSMG").Item(0)
            Me.MainNode = MainNode
            ' The extension is compared case-insensitively; e.g. a version value "6.3.1" gives
            ' Version "6.3".
            If UCase(IO.Path.GetExtension(Filename)) = ".SMGXML" Then
                Version = Left(MainNode.Attributes.GetNamedItem("VersionSeemage").Value, 3)
            End If
        Catch ex As Exception
            ErrorTxt = "Failed to open " & Filename
            MsgBox(ErrorTxt, MsgBoxStyle.Critical, "Mapping Error")
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Reads the first element named ID.LANGUAGE. E.g. ID "Title" with Language "de" reads the
    ''' Value attribute of the first Title.DE element. A missing element or attribute throws, and
    ''' the result is then an empty string.
    ''' </summary>
    Public Function GetNLSString(ByVal Language As String, ByVal ID As String) As String
        Try
            Dim Node As XmlNode = xDoc.GetElementsByTagName(ID & "." & UCase(Language)).Item(0)
            Dim retstr As String = Node.Attributes.GetNamedItem("Value").Value
            Return retstr
        Catch
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Reads the Value attribute of the first License element; on any failure it shows a message
    ''' and returns an empty string.
    ''' </summary>
    Public Function GetLicense() As String
        Try
            Globaldefinitions.WriteLog("-> cXmlDoc.GetLicense")
            Dim Node As XmlNode = xDoc.GetElementsByTagName("License").Item(0)
            Dim ret As String = Node.Attributes.GetNamedItem("Value").Value
            Return ret
        Catch ex As Exception
            MsgBox("Licensecode from:" & Filename & " could not be read")
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Empties the visibility state first, then the Configuration elements. Neither helper returns
    ''' False, so the result is True unless a helper throws.
    ''' </summary>
    Public Function CleanViewFile() As Boolean
        If Not CleanGhosts() Then Return False
        If Not CleanConfiguration() Then Return False
        Return True
    End Function
    Private Function CleanConfiguration() As Boolean
        Dim xNodes As XmlNodeList = xDoc.GetElementsByTagName("Configuration")
        Dim rNode As XmlNode
        ' RemoveAll drops each element's children and attributes but keeps the element itself in
        ' place.
        For Each rNode In xNodes
            rNode.RemoveAll()
        Next
        Return True
    End Function
    ''' <summary>
    ''' Empties every Ghostly, then Living, then Invisible element the same way CleanConfiguration
    ''' does.
    ''' </summary>
    Private Function CleanGhosts() As Boolean
        Dim xNodes As XmlNodeList = xDoc.GetElementsByTagName("Ghostly")
        Dim rNode As XmlNode
        For Each rNode In xNodes
            rNode.RemoveAll()
        Next
        xNodes = xDoc.GetElementsByTagName("Living")
        For Each rNode In xNodes
            rNode.RemoveAll()
        Next
        xNodes = xDoc.GetElementsByTagName("Invisible")
        For Each rNode In xNodes
            rNode.RemoveAll()
        Next

        Return True
    End Function
    ''' <summary>
    ''' Sets Value on the first element named Meta.&lt;Prop&gt; anywhere in the document; e.g. Prop
    ''' "Title" targets Meta.Title. If no such element exists, GetElement creates both its
    ''' description and its value element. When attr is non-empty, the IDs are also written to the
    ''' element. A failure in either stage shows a message and returns False, but a Value already
    ''' set in the first stage stays.
    ''' </summary>
    Public Function ChangeValue(ByVal Prop As String, ByVal Value As String, ByVal label As String, Optional ByVal ObjectId As String = "", Optional ByVal ClassId As String = "", Optional ByVal attr As String = "") As Boolean
        WriteLog("-> cXmlDoc.ChangeValue")
        Dim xNode As XmlNode
        Try
            xNode = GetElement("Meta." & Prop, label)
            ' Nodes from CreateMetaValue always carry a Value attribute; an existing element
            ' without one throws here.
            xNode.Attributes.GetNamedItem("Value").Value = Value
            sObjectId = ObjectId
            sClassId = ClassId
            sAttribute = attr
        Catch ex As Exception
            If Not ShowNoError Then MsgBox(Prop & " - " & Value & " - " & label & " : " & ObjectId & ":" & ClassId & ":" & attr & " node not created ->" & ex.Message)
            Return False
        End Try
        Try
            ' ClassId, ObjectId and Attribute must already exist on the element; CreateMetaValue
            ' adds all three empty.
            If sAttribute <> "" Then
                xNode.Attributes.GetNamedItem("ClassId").Value = ClassId
                xNode.Attributes.GetNamedItem("ObjectId").Value = ObjectId
                xNode.Attributes.GetNamedItem("Attribute").Value = attr
            End If
        Catch
            MsgBox("extented data not changed")
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Works only below ParentNode. It finds a direct child named Meta.&lt;Prop&gt; or appends a
    ''' new value element there, and adds no MetaProperties description.
    ''' </summary>
    Public Function ChangeNodeValues(ByVal ParentNode As XmlNode, ByVal Prop As String, ByVal Value As String, ByVal label As String, Optional ByVal ObjectId As String = "", Optional ByVal ClassId As String = "", Optional ByVal attr As String = "") As Boolean
        WriteLog("-> cXmlDoc.ChangeValue")
        Dim xNode As XmlNode
        Try
            ' The name is used as an XPath step, so only direct children match; an XPath error
            ' goes to the catch, which appends a new element.
            xNode = ParentNode.SelectSingleNode("Meta." & Prop)
            If xNode Is Nothing Then xNode = CreateNode(ParentNode, "Meta." & Prop, label)
        Catch ex As Exception
            xNode = CreateNode(ParentNode, "Meta." & Prop, label)
        End Try

        Try
            xNode.Attributes.GetNamedItem("Value").Value = Value

        Catch
            MsgBox("extented data not changed")
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Returns the first element named Prop; otherwise CreateNode builds the description and value
    ''' nodes, and label is used only in that case.
    ''' </summary>
    Private Function GetElement(ByVal Prop As String, ByVal label As String) As XmlNode
        Dim xNodeList As XmlNodeList = xDoc.GetElementsByTagName(Prop)
        Dim xNode As XmlNode
        If xNodeList.Count > 0 Then
            xNode = xNodeList.Item(0)
        Else
            xNode = CreateNode(Prop, label)
        End If
        Return xNode
    End Function
    ''' <summary>
    ''' Pairs each Meta description under Server/MetaProperties below MainNode with its value
    ''' element, using the Name attribute as the tag to look up. E.g. DefaultLabel "Title" and a
    ''' value "Pump" add "Title,Pump". Descriptions without a value element are skipped. Needs Load
    ''' first, since MainNode is otherwise Nothing.
    ''' </summary>
    Public Function GetMetaCollection() As Collection
        Dim coll As New Collection
        Dim xNodes As XmlNodeList = MainNode.SelectNodes("Server/MetaProperties/Meta")
        Dim xNode As XmlNode
        Dim Value As String
        For Each xNode In xNodes
            Dim label As String = xNode.Attributes.GetNamedItem("DefaultLabel").Value
            Dim name As String = xNode.Attributes.GetNamedItem("Name").Value
            Dim xValue As XmlNode = xDoc.GetElementsByTagName(name).Item(0)
            If xValue IsNot Nothing Then
                Value = xValue.Attributes.GetNamedItem("Value").Value
                Dim str As String = label & "," & Value
                coll.Add(str)
            End If
        Next
        Return coll
    End Function
    ''' <summary>
    ''' Adds a description for Meta.&lt;PropName&gt; to the first MetaProperties element unless one
    ''' with that Name exists, so repeated calls add it once. Returns False only when there is no
    ''' MetaProperties element. No value element is created.
    ''' </summary>
    Public Function AddMetaDescription(ByVal PropName As String, ByVal PropLabel As String) As Boolean
        Dim xList As XmlNodeList = xDoc.GetElementsByTagName("MetaProperties")
        Dim MetaProp As XmlNode = xList.Item(0)
        If MetaProp Is Nothing Then Return False
        Dim MetaNode As XmlNode = MetaProp.SelectSingleNode("Meta[@Name='Meta." & PropName & "']")
        If MetaNode Is Nothing Then
            Dim xMeta As XmlElement = CreateMetaDescription("Meta." & PropName, PropLabel)
            MetaProp.AppendChild(xMeta)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Creates a missing property in two places. A description goes under MetaProperties, and the
    ''' Server/MetaProperties block is built first if absent. An empty value element goes under the
    ''' first child of the first assembly element. Returns the value element for the caller to fill.
    ''' </summary>
    Private Function CreateNode(ByVal prop As String, ByVal label As String) As XmlElement
        Dim xList As XmlNodeList = xDoc.GetElementsByTagName("MetaProperties")
        Dim MetaProp As XmlNode
        MetaProp = xList.Item(0)
        If MetaProp Is Nothing Then
            CreateMetaServer()
            xList = xDoc.GetElementsByTagName("MetaProperties")
            MetaProp = xList.Item(0)
        End If
        Dim xMeta As XmlElement = CreateMetaDescription(prop, label)
        MetaProp.AppendChild(xMeta)
        Dim AssyGroupe As XmlNode
        ' Compared as strings: "6.3" and later values such as "7.0" use CLitAssyRoot, and "6.2"
        ' uses CLitAssyGroup. An unset Version compares as empty and so takes the CLitAssyGroup
        ' branch.
        If Version >= "6.3" Then
            xList = xDoc.GetElementsByTagName("CLitAssyRoot")
            AssyGroupe = xList.Item(0)
            ' The value element is appended to the first child of the assembly element, not to the
            ' assembly element itself.
            AssyGroupe = AssyGroupe.FirstChild
            xMeta = CreateMetaValue(prop)
            AssyGroupe.AppendChild(xMeta)
        Else
            xList = xDoc.GetElementsByTagName("CLitAssyGroup")
            AssyGroupe = xList.Item(0)
            AssyGroupe = AssyGroupe.FirstChild
            xMeta = CreateMetaValue(prop)
            AssyGroupe.AppendChild(xMeta)
        End If
        Return xMeta
    End Function
    ''' <summary>
    ''' Appends an empty value element directly under ParentNode and adds no description.
    ''' </summary>
    Private Function CreateNode(ByVal ParentNode As XmlNode, ByVal prop As String, ByVal label As String) As XmlElement
        Dim xMeta As XmlElement = CreateMetaValue(prop)
        ParentNode.AppendChild(xMeta)
        Return xMeta
    End Function
    Private Function CreateAllMetaProperties(ByVal PropList As Collection) As Boolean
        Dim xList As XmlNodeList = xDoc.GetElementsByTagName("MetaProperties")
        Dim MetaProp As XmlNode = xList.Item(0)
    End Function
    ''' <summary>
    ''' Builds a Server element with Type "PropertyDefinitions" holding an empty MetaProperties,
    ''' inserted after the first existing Server under the DocumentSMG root. With no Server element,
    ''' InsertAfter with a Nothing reference puts it first among the root's children. On failure it
    ''' shows the message and returns False.
    ''' </summary>
    Private Function CreateMetaServer() As Boolean
        Dim MetaNode As XmlNode
        Try
            Dim xMain As XmlNode = xDoc.GetElementsByTagName("Server").Item(0)
            Dim root As XmlNode = xDoc.GetElementsByTagName("DocumentSMG").Item(0)
            Dim xChild As XmlElement = xDoc.CreateElement("Server")
            Dim xAttr As XmlAttribute = xDoc.CreateAttribute("Type")
            xAttr.Value = "PropertyDefinitions"
            xChild.Attributes.Append(xAttr)
            MetaNode = root.InsertAfter(xChild, xMain)
            xChild = xDoc.CreateElement("MetaProperties")
            MetaNode.AppendChild(xChild)
            Return True

        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Builds a detached Meta description with Name and DefaultLabel from the arguments. Type is
    ''' fixed at "String", Mergeable, AnimAble and VizAble at "1", and VizOrder at "-1". The caller
    ''' must append it.
    ''' </summary>
    Private Function CreateMetaDescription(ByVal PropName As String, ByVal Label As String) As XmlElement
        Dim xChild As XmlElement = xDoc.CreateElement("Meta")
        Dim xAttr As XmlAttribute = xDoc.CreateAttribute("Name")
        xAttr.Value = PropName
        xChild.Attributes.Append(xAttr)
        xAttr = xDoc.CreateAttribute("Type")
        xAttr.Value = "String"
        xChild.Attributes.Append(xAttr)
        xAttr = xDoc.CreateAttribute("DefaultLabel")
        xAttr.Value = Label
        xChild.Attributes.Append(xAttr)
        xAttr = xDoc.CreateAttribute("Mergeable")
        xAttr.Value = "1"
        xChild.Attributes.Append(xAttr)
        xAttr = xDoc.CreateAttribute("AnimAble")
        xAttr.Value = "1"
        xChild.Attributes.Append(xAttr)
        xAttr = xDoc.CreateAttribute("VizAble")
        xAttr.Value = "1"
        xChild.Attributes.Append(xAttr)
        xAttr = xDoc.CreateAttribute("VizOrder")
        xAttr.Value = "-1"
        xChild.Attributes.Append(xAttr)

        Return xChild
    End Function
    ''' <summary>
    ''' Builds a detached element named after the property, with empty Value, ClassId, ObjectId and
    ''' Attribute attributes that ChangeValue later fills. PropName must be a valid XML name or
    ''' CreateElement throws; dots, as in Meta.Title, are allowed.
    ''' </summary>
    Private Function CreateMetaValue(ByVal PropName As String) As XmlElement
        Dim xChild As XmlElement = xDoc.CreateElement(PropName)
        Dim xAttr As XmlAttribute = xDoc.CreateAttribute("Value")
        xChild.Attributes.Append(xAttr)
        xAttr = xDoc.CreateAttribute("ClassId")
        xChild.Attributes.Append(xAttr)
        xAttr = xDoc.CreateAttribute("ObjectId")
        xChild.Attributes.Append(xAttr)
        xAttr = xDoc.CreateAttribute("Attribute")
        xChild.Attributes.Append(xAttr)
        Return xChild
    End Function
    ''' <summary>
    ''' Writes the in-memory document to newFile without changing Filename; an IO error propagates
    ''' to the caller.
    ''' </summary>
    Public Function Save(ByVal newFile As String) As Boolean
        WriteLog("->  cXmlDoc.Save")
        xDoc.Save(newFile)
        Return True
    End Function

    ''' <summary>
    ''' Appends a new group under the single CLitAssyRoot. It is a clone of the first CLitAssyGroup
    ''' found at any depth, or a fresh group from CreateAssyNode when none exists. The copy gets a
    ''' new random Ident and newAssembly as both IsInstanceOf and Actor.Name. Returns False unless
    ''' there is exactly one CLitAssyRoot.
    ''' </summary>
    Public Function AddAssembly(ByVal newAssembly As String) As Boolean
        Dim xMain As XmlElement
        Dim xChild As XmlElement
        Dim xList As XmlNodeList = xDoc.GetElementsByTagName("CLitAssyRoot")
        If xList.Count <> 1 Then Return False
        xMain = xList.Item(0)
        xList = xMain.GetElementsByTagName("CLitAssyGroup")
        If xList.Count = 0 Then
            xChild = CreateAssyNode()
        Else
            ' Clone is deep, so the copy keeps all of the source group's children, including
            ' nested groups and meta values.
            xChild = xList.Item(0).Clone
        End If
        xChild.Attributes.GetNamedItem("Ident").Value = CreateIdent()
        xChild.Attributes.GetNamedItem("IsInstanceOf").Value = newAssembly
        ' Takes the first Actor.Name inside the copy in document order.
        xChild.GetElementsByTagName("Actor.Name").Item(0).Attributes.GetNamedItem("Value").Value = newAssembly
        xMain.AppendChild(xChild)
        Return True
    End Function
    ''' <summary>
    ''' Builds a detached CLitAssyGroup with empty Ident, IsInstanceOf, ObjectId and Attribute
    ''' attributes. Its Neutral child holds an identity frame (origin 0,0,0, VX 1,0,0, VY 0,1,0) and
    ''' an empty Actor.Name, which AddAssembly then fills.
    ''' </summary>
    Public Function CreateAssyNode() As XmlElement
        Dim xChild As XmlElement = xDoc.CreateElement("CLitAssyGroup")
        Dim xAttr As XmlAttribute = xDoc.CreateAttribute("Ident")
        xChild.Attributes.Append(xAttr)
        xAttr = xDoc.CreateAttribute("IsInstanceOf")
        xChild.Attributes.Append(xAttr)
        Dim Neutral As XmlElement = xDoc.CreateElement("Neutral")
        xChild.AppendChild(Neutral)
        Dim ActorLoc As XmlElement = xDoc.CreateElement("Actor.Location")
        Neutral.AppendChild(ActorLoc)
        Dim frame As XmlElement = xDoc.CreateElement("Frame")
        ActorLoc.AppendChild(frame)
        Dim FrameLoc As XmlElement = frame
        Dim Origin As XmlElement = xDoc.CreateElement("Origin")
        xAttr = xDoc.CreateAttribute("X")
        xAttr.Value = "0"
        Origin.Attributes.Append(xAttr)
        xAttr = xDoc.CreateAttribute("Y")
        xAttr.Value = "0"
        Origin.Attributes.Append(xAttr)
        xAttr = xDoc.CreateAttribute("Z")
        xAttr.Value = "0"
        Origin.Attributes.Append(xAttr)
        FrameLoc.AppendChild(Origin)
        Dim VectorX As XmlElement = xDoc.CreateElement("VX")
        xAttr = xDoc.CreateAttribute("X")
        xAttr.Value = "1"
        VectorX.Attributes.Append(xAttr)
        xAttr = xDoc.CreateAttribute("Y")
        xAttr.Value = "0"
        VectorX.Attributes.Append(xAttr)
        xAttr = xDoc.CreateAttribute("Z")
        xAttr.Value = "0"
        VectorX.Attributes.Append(xAttr)
        FrameLoc.AppendChild(VectorX)
        Dim VectorY As XmlElement = xDoc.CreateElement("VY")
        xAttr = xDoc.CreateAttribute("X")
        xAttr.Value = "0"
        VectorY.Attributes.Append(xAttr)
        xAttr = xDoc.CreateAttribute("Y")
        xAttr.Value = "1"
        VectorY.Attributes.Append(xAttr)
        xAttr = xDoc.CreateAttribute("Z")
        xAttr.Value = "0"
        VectorY.Attributes.Append(xAttr)
        FrameLoc.AppendChild(VectorY)
        Dim ActorName As XmlElement = xDoc.CreateElement("Actor.Name")
        xAttr = xDoc.CreateAttribute("Value")
        xAttr.Value = ""
        ActorName.Attributes.Append(xAttr)
        Neutral.AppendChild(ActorName)
        xAttr = xDoc.CreateAttribute("ObjectId")
        xChild.Attributes.Append(xAttr)
        xAttr = xDoc.CreateAttribute("Attribute")
        xChild.Attributes.Append(xAttr)
        Return xChild
    End Function
    ''' <summary>
    ''' Joins 8 random bytes, each written as uppercase hex without zero padding, so the result has
    ''' 8 to 16 characters; e.g. a byte 10 adds "A" and a byte 255 adds "FF".
    ''' </summary>
    Public Shared Function CreateIdent() As String
        Dim Ident As String = ""
        ' Static keeps one Random for all calls, so calls in quick succession do not repeat a
        ' time-based seed.
        Static Random As New Random()
        Dim aBytes(7) As Byte
        Random.NextBytes(aBytes)
        Dim aByte As Byte
        For Each aByte In aBytes
            Ident &= Hex(aByte)
        Next
        Return Ident
    End Function
    ''' <summary>
    ''' Fills nTree with a top node for this document, the view, scene and (if present) geometry
    ''' file nodes, and then a product node whose children SetMainActors builds. ProductRoot's Value
    ''' is taken relative to this document's folder. E.g. C:\p\doc.xml with Value "b.smg" gives
    ''' MainSmg C:\p\b.smg and ProjectPath C:\p\b\.
    ''' </summary>
    Public Sub SetProjectStructure(ByRef nTree As TreeView, Optional ByVal GeomDirectory As String = "")
        GeomFilesLocation = GeomDirectory
        Dim root As XmlNode = GetProductRoot()
        Dim newSmg As cSmgXml
        Dim ProjectFilename As String = root.Attributes.GetNamedItem("Value").Value
        Dim MainSmg As String = IO.Path.GetDirectoryName(Filename) & "\" & ProjectFilename
        ProjectPath = IO.Path.GetDirectoryName(Filename) & "\" & IO.Path.GetFileNameWithoutExtension(MainSmg) & "\"
        ' The document path serves as both key and text of the top node.
        Dim RootNode As TreeNode = nTree.Nodes.Add(Filename, Filename)
        SetViewNode(RootNode)
        SetSceneNode(RootNode)
        SetGeomNode(RootNode, root.Attributes.GetNamedItem("Value").Value)
        newSmg = New cSmgXml()
        newSmg.Filename = IO.Path.GetFileName(ProjectFilename)
        newSmg.FileType = "Composer Meta File"
        newSmg.ProjectPath = ProjectPath
        ' RootNode is reassigned so the actor nodes hang under the product node, not the top node.
        RootNode = RootNode.Nodes.Add(IO.Path.GetFileName(ProjectFilename), IO.Path.GetFileName(ProjectFilename))
        RootNode.Tag = newSmg
        RootNode.Text = newSmg.ActorName
        ' SetMainActors resets ProjectPath to the root file's folder.
        SetMainActors(MainSmg, nTree, RootNode)
    End Sub

    ''' <summary>
    ''' Adds a child named by the file-name part of the first ViewRoot's Value, tagged with a
    ''' cSmgXml; without a ViewRoot this throws.
    ''' </summary>
    Public Function SetViewNode(ByVal rootnode As TreeNode) As Boolean
        Dim newSmg As cSmgXml
        Dim root As XmlNode = xDoc.GetElementsByTagName("ViewRoot").Item(0)
        newSmg = New cSmgXml()
        newSmg.Filename = IO.Path.GetFileName(root.Attributes.GetNamedItem("Value").Value)
        newSmg.FileType = "Composer View File"
        Dim newNode As TreeNode = rootnode.Nodes.Add(newSmg.Filename, newSmg.Filename)
        newNode.Tag = newSmg
    End Function
    ''' <summary>
    ''' Same as SetViewNode, for the first ScenarioRoot element.
    ''' </summary>
    Public Function SetSceneNode(ByVal rootnode As TreeNode) As Boolean
        Dim newSmg As cSmgXml
        Dim root As XmlNode = xDoc.GetElementsByTagName("ScenarioRoot").Item(0)
        newSmg = New cSmgXml()

        newSmg.Filename = IO.Path.GetFileName(root.Attributes.GetNamedItem("Value").Value)
        newSmg.FileType = "Composer Scene File"
        Dim newNode As TreeNode = rootnode.Nodes.Add(newSmg.Filename, newSmg.Filename)
        newNode.Tag = newSmg

    End Function
    ''' <summary>
    ''' Adds a geometry node only if the derived file exists. E.g. C:\p\doc.xml with RootName
    ''' "b.v2.smg" gives C:\p\b.v2\b.v2. Every dot in that whole path, folder names included, then
    ''' becomes an underscore before the extension is added, so the result is
    ''' C:\p\b_v2\b_v2.smgGeom.
    ''' </summary>
    Public Function SetGeomNode(ByVal rootnode As TreeNode, ByVal RootName As String) As Boolean
        Dim newSmg As cSmgXml
        Dim GeomFilename As String
        Dim RootFilename As String = IO.Path.GetDirectoryName(Filename) & "\" & RootName
        GeomFilename = IO.Path.GetDirectoryName(Filename) & "\" & IO.Path.GetFileNameWithoutExtension(RootFilename) & "\" & IO.Path.GetFileNameWithoutExtension(RootFilename)
        GeomFilename = Replace(GeomFilename, ".", "_") & GEOMEXTENSION
        If IO.File.Exists(GeomFilename) Then
            newSmg = New cSmgXml()
            newSmg.Filename = IO.Path.GetFileName(GeomFilename)
            newSmg.FileType = "Composer Geom File"
            Dim newNode As TreeNode = rootnode.Nodes.Add(newSmg.Filename, newSmg.Filename)
            newNode.Tag = newSmg
        End If
    End Function
    Public Function CreateSubStructure(ByRef node As TreeNode, ByVal xNode As XmlNode) As Boolean
        Dim Cnode As Object = node.Tag
        Dim smgX As cSmgXml = Cnode
    End Function

    Public Function CreateSubStructureOld(ByRef node As TreeNode) As Boolean
        Dim Cnode As Object = node.Tag
        Dim smgX As cSmgXml = Cnode
    End Function
    ''' <summary>
    ''' Loads rootfile into its own XmlDocument and records it in Files. For each CLitAssyGroup
    ''' directly under the first CLitAssyRoot it builds a root cSmgXml keyed by its Ident, and
    ''' SetSubActors adds that group's tree nodes. Returns False when the file cannot be loaded or
    ''' has no groups.
    ''' </summary>
    Public Function SetMainActors(ByVal rootfile As String, ByVal ntree As TreeView, ByVal rootnode As TreeNode) As Boolean
        Dim xdoc As New XmlDocument
        xdoc.XmlResolver = Nothing
        Dim xNodes As XmlNodeList
        Try
            xdoc.Load(rootfile)
            AddToFiles(rootfile)
            ' Paths in IsInstanceOf are combined with this folder before going into Files.
            ProjectPath = IO.Path.GetDirectoryName(rootfile)


        Catch ex As Exception
            MsgBox("No Rootfile")
            Return False
        End Try
        Dim xRoot As XmlNode = xdoc.GetElementsByTagName("CLitAssyRoot").Item(0)
        xNodes = xRoot.SelectNodes("CLitAssyGroup")
        If xNodes.Count = 0 Then Return False
        Dim aNode As Integer
        Dim axNode As XmlNode
        Dim newSmg As cSmgXml
        For aNode = 0 To xNodes.Count - 1
            newSmg = New cSmgXml()
            axNode = xNodes.Item(aNode)
            ' Each group needs a Neutral/Actor.Name element with a Value, otherwise the loop
            ' throws.
            newSmg.ActorName = axNode.SelectNodes("Neutral/Actor.Name").Item(0).Attributes.GetNamedItem("Value").Value
            newSmg.Ident = axNode.Attributes.GetNamedItem("Ident").Value
            newSmg.Key = newSmg.Ident
            newSmg.IsRoot = True
            ' A GeomDirectory passed to SetProjectStructure changes the folder from which
            ' SetSubActors loads referenced files.
            If GeomFilesLocation = "" Then
                newSmg.ProjectPath = IO.Path.GetDirectoryName(rootfile)
            Else
                newSmg.ProjectPath = GeomFilesLocation
            End If

            ' Without IsInstanceOf, reading .Value throws and the names stay empty; SetSubActors
            ' then walks this group's nested groups in the same document instead of loading a
            ' file.
            Try
                ' Filename keeps only the file-name part, while Files gets the full attribute
                ' value combined with ProjectPath.
                newSmg.IsInstanceOf = IO.Path.GetFileName(axNode.Attributes.GetNamedItem("IsInstanceOf").Value)
                newSmg.Filename = newSmg.IsInstanceOf
                AddToFiles(IO.Path.Combine(ProjectPath, axNode.Attributes.GetNamedItem("IsInstanceOf").Value), newSmg)
            Catch
                newSmg.IsInstanceOf = ""
                newSmg.Filename = ""
            End Try
            ' The same xdoc is reloaded inside SetSubActors, so after each call it holds the last
            ' file loaded there, not rootfile.
            SetSubActors(rootnode, axNode, newSmg, xdoc)
        Next
    End Function
    ''' <summary>
    ''' Adds smg to Files unless an entry with the same Filename is there; errors during the scan
    ''' are ignored.
    ''' </summary>
    Private Sub AddToReferences(ByVal smg As cSmgXml)
        Try
            Dim smgFile As cSmgXml
            For Each smgFile In Files
                If smg.Filename = smgFile.Filename Then Exit Sub
            Next
            Files.Add(smg)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Prevents duplicate entries in Files with an exact, case-sensitive comparison, and never adds
    ''' .smgproj paths (any case). smgobj goes into SmgData only when the path is new, so SmgData
    ''' keeps the first object seen for each file.
    ''' </summary>
    Private Sub AddToFiles(ByVal Filename As String, Optional ByVal smgobj As cSmgXml = Nothing)
        If UCase(IO.Path.GetExtension(Filename)) = ".SMGPROJ" Then Exit Sub
        Dim SmgFile As String
        Try
            For Each SmgFile In Files
                If Filename = SmgFile Then Exit Sub
            Next
            Files.Add(Filename)
            If Not smgobj Is Nothing Then SmgData.Add(smgobj)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Recursively builds tree nodes for an assembly. When nSmg references a file, that file is
    ''' loaded into the shared xdoc, a node keyed by nSmg.Key is added and its mesh data filled, and
    ''' the file's top-level groups become children. Otherwise the nested groups of xNode are walked
    ''' in place and no node is added for nSmg. Returns False on a load failure or when there are no
    ''' groups, and that ends the recursion.
    ''' </summary>
    Public Function SetSubActors(ByVal node As TreeNode, ByVal xNode As XmlNode, ByVal nSmg As cSmgXml, ByVal xdoc As XmlDocument) As Boolean
        Dim xAssyNodes As XmlNodeList
        Dim aNode As Integer
        Dim axNode As XmlNode
        Dim newSmg As cSmgXml
        If nSmg.IsInstanceOf <> "" Then
            Try
                xdoc.Load(IO.Path.Combine(nSmg.ProjectPath, nSmg.Filename))
                Dim root As XmlNode = xdoc.GetElementsByTagName("DocumentSMG").Item(0)
                Version = Left(root.Attributes.GetNamedItem("VersionSeemage").Value, 3)
                Dim xRoot As XmlNode
                xRoot = xdoc.GetElementsByTagName("CLitAssyRoot").Item(0)
                xAssyNodes = xRoot.SelectNodes("CLitAssyGroup")
                ' node is reassigned so children hang under the new node; the caller's reference
                ' is untouched because node is passed ByVal.
                node = node.Nodes.Add(nSmg.Key, nSmg.Filename)
                node.Tag = nSmg
                node.Text = nSmg.ActorName
                setMeshInformation(node, nSmg, Nothing)
                nSmg.NodeCreated = True
            Catch ex As Exception
                Return False
            End Try
        Else
            xAssyNodes = xNode.SelectNodes("CLitAssyGroup")
        End If
        ' Because groups without a file add no node, their nested groups attach to the same tree
        ' node as their parent's.
        If xAssyNodes.Count = 0 Then Return False
        For aNode = 0 To xAssyNodes.Count - 1
            axNode = xAssyNodes.Item(aNode)
            newSmg = New cSmgXml()
            newSmg.Ident = axNode.Attributes.GetNamedItem("Ident").Value
            newSmg.Key = newSmg.Ident
            newSmg.ProjectPath = nSmg.ProjectPath
            ' Only nested groups get a Parentkey, taken from the enclosing group's Ident; groups
            ' directly under CLitAssyRoot get none.
            Dim pAssy As XmlNode = axNode.ParentNode
            If Not pAssy Is Nothing Then
                If pAssy.LocalName <> "CLitAssyRoot" Then
                    newSmg.Parentkey = pAssy.Attributes.GetNamedItem("Ident").Value
                End If
            End If
            Try
                newSmg.IsInstanceOf = IO.Path.GetFileName(axNode.Attributes.GetNamedItem("IsInstanceOf").Value)
                newSmg.Filename = newSmg.IsInstanceOf
                AddToFiles(IO.Path.Combine(nSmg.ProjectPath, axNode.Attributes.GetNamedItem("IsInstanceOf").Value), newSmg)
            Catch
                newSmg.IsInstanceOf = ""
                newSmg.Filename = ""
            End Try
            newSmg.ActorName = axNode.SelectNodes("Neutral/Actor.Name").Item(0).Attributes.GetNamedItem("Value").Value
            SetSubActors(node, axNode, newSmg, xdoc)
        Next
    End Function

    ''' <summary>
    ''' Looks for geometry beside the referenced file by swapping the extension of Filename; e.g.
    ''' "b.smg" under C:\p gives C:\p\b.smgGeom. If that file exists, GeomFilename is the full path
    ''' and GeomIdent the name; otherwise both are empty.
    ''' </summary>
    Private Function setMeshInformation(ByVal node As TreeNode, ByRef newSmg As cSmgXml, ByVal assygroup As XmlNode) As Boolean
        Try
            Dim Filename As String = IO.Path.ChangeExtension(newSmg.Filename, GEOMEXTENSION)
            If IO.File.Exists(newSmg.ProjectPath & "\" & Filename) Then
                newSmg.GeomFilename = newSmg.ProjectPath & "\" & Filename
                newSmg.GeomIdent = Filename
            Else
                newSmg.GeomFilename = ""
                newSmg.GeomIdent = ""
            End If
        Catch ex As Exception
        End Try
    End Function
    Private Function AddGeomDataToSmgXml(ByRef newSmg As cSmgXml, ByVal xDoc As XmlDocument) As Boolean
        Dim CLitActorMesh As XmlNodeList = xDoc.GetElementsByTagName("CLitActorMesh")
    End Function
    ''' <summary>
    ''' Returns the first ProductRoot element or Nothing; SetProjectStructure reads its Value as the
    ''' product file path.
    ''' </summary>
    Private Function GetProductRoot() As XmlNode

        Dim result As XmlNode = xDoc.GetElementsByTagName("ProductRoot").Item(0)
        Return result
    End Function
    ''' <summary>
    ''' Walks ProductXML into a tree that is then discarded, only so that AddToFiles fills Files.
    ''' Returns the Files collection object itself, which also holds paths from earlier walks on
    ''' this instance.
    ''' </summary>
    Public Function GetProductFiles(ByVal ProductXML As String) As Collection
        Dim mtree As TreeView = New TreeView
        Dim rootnode As TreeNode = mtree.Nodes.Add("ProductRoot")
        SetMainActors(ProductXML, mtree, rootnode)
        GetProductFiles = Files
    End Function
    ''' <summary>
    ''' Runs SetProjectStructure on this document into a tree that is then discarded.
    ''' GeomFilesLocation is left empty, so referenced files are looked for beside the root file.
    ''' Returns Files.
    ''' </summary>
    Public Function GetProjectFiles(ByVal ProjectXML As String) As Collection
        Dim mtree As TreeView = New TreeView
        Dim rootnode As TreeNode = mtree.Nodes.Add("ProductRoot")
        SetProjectStructure(mtree)
        GetProjectFiles = Files
    End Function
    ''' <summary>
    ''' Collects names from the nodes below the tree's first top-level node; the tree must contain
    ''' at least one node.
    ''' </summary>
    Public Function RetrieveFiles(ByRef theTree As TreeView) As Collection
        Dim result As New Collection
        GetFile(theTree.Nodes(0), result)
        RetrieveFiles = result
    End Function
    ''' <summary>
    ''' Walks the tree depth-first, adding each node's Filename and then its GeomFilename, so names
    ''' come in pairs and duplicates are kept. The catch skips nodes whose Tag is not a cSmgXml, but
    ''' their children are still visited.
    ''' </summary>
    Private Function GetFile(ByVal Node As TreeNode, ByRef FileCollection As Collection) As Boolean
        Dim theNode As TreeNode
        For Each theNode In Node.Nodes
            Dim PNode As TreeNode = theNode.Parent
            If Not PNode Is Nothing Then
                Dim theFile As cSmgXml
                Try
                    theFile = theNode.Tag
                    FileCollection.Add(theFile.Filename)
                    FileCollection.Add(theFile.GeomFilename)
                Catch ex As Exception
                End Try
            End If
            GetFile(theNode, FileCollection)
        Next
    End Function
    ''' <summary>
    ''' True when any item in col has the same Filename; every item must be a cSmgXml or the loop
    ''' throws.
    ''' </summary>
    Private Function Exist(ByVal col As Collection, ByVal newobj As cSmgXml) As Boolean
        For Each obj As cSmgXml In col
            If obj.Filename = newobj.Filename Then
                Exist = True
                Exit Function
            End If
        Next
        Return False
    End Function
End Class
