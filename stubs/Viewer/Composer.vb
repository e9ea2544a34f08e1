' Stand-in for the 3D viewer program's automation objects (DS3DVIAComposer): the program is a plain
' WinForms window that shows the open document and the products in it, below a menu that add-ins add
' their commands to. A document is a project file (.smgProj, whose ProductRoot names its product file
' relative to it) or a product file (.smgXml); its products are the CLitAssyGroup elements under the
' product file's CLitAssyRoot, with their file in IsInstanceOf and their name in Neutral/Actor.Name, as
' the project files hold them.
' Late-bound callers create it by its ProgID.
<Runtime.InteropServices.ProgId("3DVIAComposer.Application")>
Public Class Application
    Private Window As Form
    Private ReadOnly Products As New ListBox With {.Dock = DockStyle.Fill}
    Private ReadOnly Commands As New ToolStripMenuItem("PDM")
    Private Document As Document

    ' The viewer that was started as a program, until it quits (see RunningObjects).
    Friend Shared Running As Application

    ' Opens FileName as the active document; one that was open is closed without saving.
    Public Sub Open(ByVal FileName As String)
        Dim Opened As New Document(Me, FileName)
        If Document IsNot Nothing Then Document.Close(False)
        Document = Opened
        ShowDocument()
    End Sub

    ' Nothing when no document is open.
    Public ReadOnly Property ActiveDocument As Document
        Get
            Return Document
        End Get
    End Property

    Public Function GetActiveDocument() As Document
        Return Document
    End Function

    ' The menu of the add-ins' commands, in the window's menu bar; asking for it brings up the window.
    Public ReadOnly Property Menu As ToolStripMenuItem
        Get
            ShowDocument()
            Return Commands
        End Get
    End Property

    ' Ends the program: its window closes, and it is no longer the running instance.
    Public Sub Quit()
        If Running Is Me Then Running = Nothing
        If Window IsNot Nothing Then Window.Close()
        Window = Nothing
    End Sub

    Friend Sub Closed(ByVal Doc As Document)
        If Document Is Doc Then Document = Nothing
        ShowDocument()
    End Sub

    Friend Sub ShowDocument()
        If Window Is Nothing Then
            Window = New Form With {.Width = 480, .Height = 360}
            Window.Controls.Add(Products)
            Dim Bar As New MenuStrip
            Bar.Items.Add(Commands)
            Window.Controls.Add(Bar)
            Window.MainMenuStrip = Bar
        End If
        Products.Items.Clear()
        If Document Is Nothing Then
            Window.Text = "3D viewer"
        Else
            Window.Text = "3D viewer - " & Document.FileName
            Products.Items.AddRange(Document.ProductNames())
        End If
        Window.Show()
    End Sub
End Class

Public Class Document
    Private ReadOnly Owner As Application
    Private ReadOnly Path As String
    Private ReadOnly ProductFile As String
    Private ReadOnly Product As New XmlDocument

    Friend Sub New(ByVal Owner As Application, ByVal FileName As String)
        Me.Owner = Owner
        Path = FileName
        Dim Doc As New XmlDocument
        Doc.Load(FileName)
        Dim Root As XmlElement = CType(Doc.SelectSingleNode("//ProductRoot"), XmlElement)
        ProductFile = If(Root Is Nothing, FileName, IO.Path.Combine(IO.Path.GetDirectoryName(FileName), Root.GetAttribute("Value")))
        Product.Load(ProductFile)
    End Sub

    ' The document's file, as it was opened.
    Public ReadOnly Property FileName As String
        Get
            Return Path
        End Get
    End Property

    ' Adds the product file File under the group whose Ident is Parent ("-1": at the top).
    Public Sub AddProductIn(ByVal File As String, ByVal Parent As String)
        If Not IO.File.Exists(File) Then Throw New FileNotFoundException("No product file " & File, File)
        Dim Under As XmlElement = CType(Product.SelectSingleNode("//CLitAssyRoot"), XmlElement)
        If Under Is Nothing Then Under = CType(Product.DocumentElement.AppendChild(Product.CreateElement("CLitAssyRoot")), XmlElement)
        If Parent <> "-1" Then Under = CType(Product.SelectSingleNode("//CLitAssyGroup[@Ident='" & Parent.Replace("'", "") & "']"), XmlElement)
        If Under Is Nothing Then Throw New ArgumentException("No product " & Parent)
        Dim Folder As String = IO.Path.GetDirectoryName(ProductFile)
        Dim Group As XmlElement = Product.CreateElement("CLitAssyGroup")
        Group.SetAttribute("Ident", Guid.NewGuid().ToString("N").Substring(0, 16).ToUpper())
        Group.SetAttribute("IsInstanceOf", If(IO.Path.GetDirectoryName(File) = Folder, IO.Path.GetFileName(File), File))
        Dim Actor As XmlElement = Product.CreateElement("Actor.Name")
        Actor.SetAttribute("Value", IO.Path.GetFileNameWithoutExtension(File))
        Group.AppendChild(Product.CreateElement("Neutral")).AppendChild(Actor)
        Under.AppendChild(Group)
        Owner.ShowDocument()
    End Sub

    ' Writes the products back into the product file.
    Public Sub Save()
        Product.Save(ProductFile)
    End Sub

    ' Writes the document with its products as one viewer file.
    Public Sub SaveSMG(ByVal File As String)
        Product.Save(File)
    End Sub

    Public Sub Close(ByVal SaveChanges As Boolean)
        If SaveChanges Then Save()
        Owner.Closed(Me)
    End Sub

    ' Closes the document without saving; the file name that a caller gives is taken as given.
    Public Sub Close(ByVal FileName As String)
        Owner.Closed(Me)
    End Sub

    Friend Function ProductNames() As String()
        Return Product.SelectNodes("//CLitAssyGroup/Neutral/Actor.Name").Cast(Of XmlElement).Select(Function(A) A.GetAttribute("Value")).ToArray()
    End Function
End Class
