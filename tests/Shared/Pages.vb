Imports System.Collections.Specialized
Imports System.Web.SessionState
Imports System.Web.UI

' Helpers of the page tests: a page object in a request of its own whose code is called directly,
' behind the licence check that the stand-in always refuses.

Module Pages

    ' The test's folder as the root of a web application, so that pages can be made outside a web host.
    Private ReadOnly Hosted As New Lazy(Of Boolean)(Function()
                                                         AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
                                                         AppDomain.CurrentDomain.SetData(".appVPath", "/")
                                                         AppDomain.CurrentDomain.SetData(".appId", Assembly.GetExecutingAssembly().GetName().Name)
                                                         Return True
                                                     End Function)

    Private LastOutput As StringWriter

    ' What the last page made has sent so far.
    Public Function Output(ByVal P As Page) As String
        P.Response.Flush()
        Return LastOutput.ToString()
    End Function

    ' A page of type T in a request for its page with the query and the posted form fields given;
    ' its server controls are plain new controls.
    Public Function NewPage(Of T As Page)(ByVal Query As String, Optional ByVal Form As NameValueCollection = Nothing) As T
        FreshDatabase()
        ' Signed in before the folder becomes a web application, whose web.config Mono won't read here.
        Dim Session As Object = SmarTeam.Std.Foundation.SessionUtility.SmSession
        Dim Done As Boolean = Hosted.Value
        Dim Writer As New StringWriter
        LastOutput = Writer
        Dim Ctx As New HttpContext(New Hosting.SimpleWorkerRequest("WebEditor/" & GetType(T).Namespace & "/" & GetType(T).Name & ".aspx", Query, Writer))
        SessionStateUtility.AddHttpSessionStateToContext(Ctx, New HttpSessionStateContainer("test", New SessionStateItemCollection(), New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        If Form IsNot Nothing Then
            Dim Fields As NameValueCollection = Ctx.Request.Form
            GetType(NameObjectCollectionBase).GetProperty("IsReadOnly", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(Fields, False)
            Fields.Add(Form)
        End If
        HttpContext.Current = Ctx
        Dim P As T = Activator.CreateInstance(Of T)()
        GetType(Page).GetMethod("SetContext", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(P, New Object() {Ctx})
        For Each Prop As PropertyInfo In GetType(T).GetProperties(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.DeclaredOnly)
            If GetType(Control).IsAssignableFrom(Prop.PropertyType) AndAlso Prop.CanWrite AndAlso Prop.GetValue(P) Is Nothing Then Prop.SetValue(P, Activator.CreateInstance(Prop.PropertyType))
        Next
        Return P
    End Function

    ' Calls a member of the page's own code, public or not.
    Public Function [Call](ByVal Target As Object, ByVal Name As String, ByVal ParamArray Args() As Object) As Object
        Try
            Return Target.GetType().GetMethod(Name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(Target, Args)
        Catch ex As TargetInvocationException
            Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
            Return Nothing
        End Try
    End Function

    ' A server control of the page (the code declares them Protected).
    Public Function Ctl(ByVal Target As Object, ByVal Name As String) As Object
        Return Target.GetType().GetProperty(Name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(Target)
    End Function

    ' Sets a field of the page's own code, as its Page_Load would.
    Public Sub SetField(ByVal Target As Object, ByVal Name As String, ByVal Value As Object)
        Target.GetType().GetField(Name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).SetValue(Target, Value)
    End Sub

    Public Function Field(ByVal Target As Object, ByVal Name As String) As Object
        Return Target.GetType().GetField(Name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(Target)
    End Function

End Module
