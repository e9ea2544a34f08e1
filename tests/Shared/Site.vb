Imports System.Collections.Specialized
Imports System.Net
Imports System.Text.RegularExpressions

' The site as web/serve.sh serves it, for the tests of one class; Get and PostBack ask its pages as a
' browser does.
Public Class Site
    Implements IDisposable

    Public Sub New()
        Serve("")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Serve("stop")
    End Sub

    Private Shared Sub Serve(ByVal Args As String)
        Dim Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
        Dim Info As New ProcessStartInfo("bash", Path.Combine(Root, "web", "serve.sh") & " " & Args)
        Info.UseShellExecute = False
        Info.RedirectStandardOutput = True
        Dim P As Process = Process.Start(Info)
        P.StandardOutput.ReadToEnd()
        P.WaitForExit()
    End Sub

    Public Shared Function [Get](ByVal Page As String) As String
        Using Client As New WebClient
            Return Client.DownloadString("http://127.0.0.1:8080/WebEditor/" & Page)
        End Using
    End Function

    ' Opens the page, then posts its form back with its view state and the fields given.
    Public Shared Function PostBack(ByVal Page As String, ByVal Fields As NameValueCollection) As String
        Dim Form As String = [Get](Page)
        For Each Name As String In {"__VIEWSTATE", "__EVENTVALIDATION"}
            Dim Found As Match = Regex.Match(Form, "id=""" & Name & """ value=""([^""]*)""")
            If Found.Success Then Fields(Name) = Found.Groups(1).Value
        Next
        Using Client As New WebClient
            Return Text.Encoding.UTF8.GetString(Client.UploadValues("http://127.0.0.1:8080/WebEditor/" & Page, Fields))
        End Using
    End Function

End Class
