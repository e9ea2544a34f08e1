''' <summary>
''' One Composer file of a project as cXmlDoc reads it: the file, its type and folder, the actor that
''' shows it, its ident and its parent's, the file it is an instance of and its geometry file.
''' </summary>
Public Class cSmgXml
    Public Filename As String = ""
    Public FileType As String = ""
    Public ProjectPath As String = ""
    Public ActorName As String = ""
    Public Ident As String = ""
    Public Key As String = ""
    Public Parentkey As String = ""
    Public IsInstanceOf As String = ""
    Public GeomFilename As String = ""
    Public GeomIdent As String = ""
    ''' <summary>
    ''' True for the top-level actors of the project's root file.
    ''' </summary>
    Public IsRoot As Boolean
    ''' <summary>
    ''' True once SetSubActors has added a tree node for the file.
    ''' </summary>
    Public NodeCreated As Boolean
End Class
