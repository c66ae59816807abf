Imports System.IO
Imports System.Reflection
Imports System.Web
Imports System.Web.Hosting

''' <summary>
''' An ASP.NET application domain of the test's own making, over a copy of src/App_Data and of the
''' example's web.config (both edited as asked) in a new folder, and the built assemblies in its bin.
''' </summary>
Public Class AspNetSite
    Inherits MarshalByRefObject

    ''' <summary>
    ''' replacements holds pairs of texts: each first one in Settings.xml and web.config becomes the second.
    ''' </summary>
    Private Shared Function NewSiteFolder(ByVal replacements() As String) As String
        Dim here As String = Path.GetDirectoryName(GetType(AspNetSite).Assembly.Location)
        Dim root As String = Path.Combine(Path.GetTempPath(), "spotafault-" & Guid.NewGuid().ToString("N"))
        Dim resources As String = Path.Combine(root, "App_Data", "SpotAFault", "Resources")
        Directory.CreateDirectory(Path.Combine(root, "bin"))
        Directory.CreateDirectory(Path.Combine(root, "App_Data", "SpotAFault", "Logs"))
        Directory.CreateDirectory(resources)
        For Each file As String In Directory.GetFiles(here, "*.dll")
            IO.File.Copy(file, Path.Combine(root, "bin", Path.GetFileName(file)))
        Next
        For Each file As String In Directory.GetFiles(Path.Combine(here, "App_Data", "SpotAFault", "Resources"))
            IO.File.Copy(file, Path.Combine(resources, Path.GetFileName(file)))
        Next
        IO.File.Copy(Path.Combine(here, "web.config"), Path.Combine(root, "web.config"))
        For Each edited As String In {Path.Combine(resources, "Settings.xml"), Path.Combine(root, "web.config")}
            Dim text As String = IO.File.ReadAllText(edited)
            For i As Integer = 0 To replacements.Length - 1 Step 2
                text = text.Replace(replacements(i), replacements(i + 1))
            Next
            IO.File.WriteAllText(edited, text)
        Next
        Return root
    End Function

    ''' <summary>
    ''' Runs a shared method inside a new site's domain and fails the test with whatever it threw.
    ''' Returns the site's folder.
    ''' </summary>
    Public Shared Function Run(ByVal test As Action, ByVal ParamArray replacements() As String) As String
        Dim root As String = NewSiteFolder(replacements)
        Dim site = DirectCast(ApplicationHost.CreateApplicationHost(GetType(AspNetSite), "/", root), AspNetSite)
        Dim failure As String = site.Invoke(test.Method.DeclaringType.AssemblyQualifiedName, test.Method.Name)
        If failure IsNot Nothing Then Throw New Xunit.Sdk.XunitException(failure)
        Return root
    End Function

    Public Function Invoke(ByVal typeName As String, ByVal methodName As String) As String
        ' Mono's cache starts its expiry timer with the due time of its first timed entry. At 0, which the
        ' settings' cacheDuration of 0 gives, the timer can fire before the cache has stored it, and the
        ' NullReferenceException of its callback ends the process. So an entry of one second goes first.
        HttpRuntime.Cache.Insert("SpotAFault.Tests.ExpiryTimer", True, Nothing, Date.Now.AddSeconds(1), TimeSpan.Zero)
        Try
            Type.GetType(typeName).GetMethod(methodName).Invoke(Nothing, Nothing)
            Return Nothing
        Catch ex As TargetInvocationException
            Return ex.InnerException.ToString()
        End Try
    End Function

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    ''' <summary>
    ''' Makes the current request one from another machine, as a browser elsewhere would send it.
    ''' </summary>
    Public Shared Sub RequestFromElsewhere()
        HttpContext.Current = New HttpContext(New RemoteRequest())
    End Sub

    Private Class RemoteRequest
        Inherits SimpleWorkerRequest

        Public Sub New()
            MyBase.New("default.aspx", String.Empty, New StringWriter())
        End Sub

        Public Overrides Function GetRemoteAddress() As String
            Return "203.0.113.7"
        End Function
    End Class

End Class
