' Stand-in for the PDM system's web foundation: the web sign-in (a PDM session for each ASP.NET
' session, logged in as the user that the appSettings "PdmUser" names), NLS texts and configuration
' sets read from the flat XML files in the folder that the appSettings "PdmConfigurationDir" names.
Imports System.Web
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic

Namespace SmarTeam.Std.Foundation

    Public Class SessionUtility
        ' Where there is no web request (a test or a desktop host), one session serves the process.
        Private Shared ProcessSession As SmSession

        Public Shared Property SmSession As SmSession
            Get
                Dim Ctx As HttpContext = HttpContext.Current
                If Ctx Is Nothing OrElse Ctx.Session Is Nothing Then
                    If ProcessSession Is Nothing Then ProcessSession = SignIn()
                    Return ProcessSession
                End If
                If Ctx.Session("PdmSession") Is Nothing Then Ctx.Session("PdmSession") = SignIn()
                Return CType(Ctx.Session("PdmSession"), SmSession)
            End Get
            Set(ByVal Value As SmSession)
                Dim Ctx As HttpContext = HttpContext.Current
                If Ctx Is Nothing OrElse Ctx.Session Is Nothing Then ProcessSession = Value Else Ctx.Session("PdmSession") = Value
            End Set
        End Property

        Private Shared Function SignIn() As SmSession
            Dim Session As SmSession = New SmEngine().CreateSession(Guid.NewGuid().ToString())
            If Not Session.UserLogin(PdmDb.UserName) Then Throw New Exception("PDM login failed for " & PdmDb.UserName)
            Return Session
        End Function
    End Class

    Public Class NlsUtility
        ' There are no translations here: the default text is the message.
        Public Shared Function GetTranslatedMessage(ByVal Resource As String, ByVal Key As String, ByVal DefaultText As String) As String
            Return DefaultText
        End Function
    End Class

    ' Configuration sets: "Ds.Dsk.APQP.config" is read from smarteam.std.APQP.config.xml, one
    ' <KEY>value</KEY> element a key.
    Public Class Configuration
        Private Shared ReadOnly Instance As New Configuration

        Public Shared Function GetInstance(ByVal Usid As String) As Configuration
            Return Instance
        End Function

        Default Public ReadOnly Property Item(ByVal SetName As String, ByVal Key As String) As String
            Get
                Dim Node As XmlElement = Element(SetName, Key)
                If Node Is Nothing Then Return ""
                Return Node.InnerText
            End Get
        End Property

        ' The key's element in the set's file, Nothing where there is none.
        Friend Shared Function Element(ByVal SetName As String, ByVal Key As String) As XmlElement
            Dim Parts() As String = SetName.Split("."c)
            Dim Doc As New XmlDocument
            Doc.Load(Path.Combine(Folder(), "smarteam.std." & Parts(Parts.Length - 2) & ".config.xml"))
            Return CType(Doc.DocumentElement.SelectSingleNode(Key), XmlElement)
        End Function

        Friend Shared Function Folder() As String
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, PdmDb.ConfigurationDir.Replace("\", Path.DirectorySeparatorChar))
        End Function
    End Class

End Namespace

Namespace SmarTeam.Std.Foundation.Specialized
    ' Only imported by the pages.
    Friend Class Specialized
    End Class
End Namespace
