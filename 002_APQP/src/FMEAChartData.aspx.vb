Imports System.Web

''' <summary>
''' Serves XML stored in the session under "FMEAChartXmlData", so that value must be set before the
''' chart requests this page.
''' </summary>
Public Class FMEAChartData
    Inherits System.Web.UI.Page
    
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The three headers together stop HTTP/1.1 and HTTP/1.0 clients from caching, so every
        ' chart load gets the current session data.
        Response.AddHeader("Cache-Control", "no-cache")
        Response.AddHeader("Expires", "-1")
        Response.AddHeader("Pragma", "no-cache")

        Response.ContentType = "text/xml"

        ' A missing session value writes an empty body.
        Response.Write(Session("FMEAChartXmlData"))

    End Sub

    Private Function EncodeFilename(ByVal filename As String) As String
        Dim invalids() As Char = filename.ToCharArray()
        Dim newfilename As New String(invalids)
        Return newfilename
    End Function
    ''' <summary>
    ''' Characters outside ASCII come back as "?", e.g. "é" becomes "?".
    ''' </summary>
    Private Function Ascii2Unicode(ByVal Src As String) As String
        Dim ascii As System.Text.Encoding = System.Text.Encoding.ASCII
        Dim unicode As System.Text.Encoding = System.Text.Encoding.Unicode

        'Convert the string into a byte array.
        Dim asciiBytes As Byte() = ascii.GetBytes(Src)

        'Perform the conversion from ascii to unicode.
        Dim unicodeBytes As Byte() = System.Text.Encoding.Convert(ascii, unicode, asciiBytes)

        'Convert the new byte[] into a char[] and then into a string.
        Dim unicodeChars As Char() = unicode.GetChars(unicodeBytes)
        Dim unicodeString As New String(unicodeChars)

        Return unicodeString
    End Function

End Class
