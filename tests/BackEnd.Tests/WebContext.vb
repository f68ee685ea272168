Imports System.IO
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.SessionState

''' <summary>
''' Sets up HttpContext.Current as the web program does for a request: a request for a page of the
''' site folder Site (Server.MapPath maps into it), a response written to Output, and a session
''' holding the given values. Inside a request the settings come from the site's web.config, which
''' holds the test run's App.config.
''' </summary>
Public NotInheritable Class WebContext
    Public Shared ReadOnly Property Output As New StringWriter
    Public Shared ReadOnly Property Site As String = CreateSite()

    Private Shared Function CreateSite() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "backend-site-" & Process.GetCurrentProcess().Id) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(folder)
        File.Copy(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile, Path.Combine(folder, "web.config"), True)
        AppDomain.CurrentDomain.SetData(".appPath", folder)
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        ' Marks the domain as hosting a web application, so Mono reads the site's web.config.
        AppDomain.CurrentDomain.SetData(".:!MonoAspNetHostedApp!:.", "yes")
        Return folder
    End Function

    Private Class SiteRequest
        Inherits SimpleWorkerRequest

        Public Sub New(ByVal output As TextWriter)
            MyBase.New("/", Site, "default.aspx", "", output)
        End Sub

        Public Overrides Function MapPath(ByVal virtualPath As String) As String
            Return Path.Combine(Site, virtualPath.TrimStart("/"c))
        End Function
    End Class

    Public Shared Function Open(Optional ByVal session As IDictionary(Of String, Object) = Nothing) As HttpContext
        Output.GetStringBuilder().Clear()
        Dim context As New HttpContext(New SiteRequest(Output))
        Dim items As New SessionStateItemCollection
        If session IsNot Nothing Then
            For Each kv In session
                items(kv.Key) = kv.Value
            Next
        End If
        SessionStateUtility.AddHttpSessionStateToContext(context, New HttpSessionStateContainer("test", items, New HttpStaticObjectsCollection, 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        HttpContext.Current = context
        Return context
    End Function
End Class
