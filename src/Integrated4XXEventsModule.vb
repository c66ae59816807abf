Imports System.Web
Imports System.Collections.Specialized
Imports System.Web.Management

Public NotInheritable Class Integrated4XXEventsModule
    Implements IHttpModule

    Public Sub Dispose() Implements IHttpModule.Dispose
    End Sub

    Public Sub Init(ByVal context As HttpApplication) Implements IHttpModule.Init
        ' LogRequest is raised late in the integrated pipeline, so the response status code read
        ' here is the final one, whatever set it.
        AddHandler context.LogRequest, AddressOf OnLogRequest
    End Sub

    Private Sub OnLogRequest(ByVal sender As Object, ByVal args As EventArgs)
        Dim application = DirectCast(sender, HttpApplication)
        Dim context = application.Context
        Dim collection As NameValueCollection

        Dim code = context.Response.StatusCode
        ' Same 400–499 window as the error-based module, so 404 maps to 100404 and its text
        ' resource. No exception is required, so status codes set directly by handlers are
        ' reported as well.
        If code < 500 AndAlso code > 399 Then
            ' event has been logged by IIS
            context.Response.TrySkipIisCustomErrors = True
            Dim extendedCode = WebEventCodes.WebExtendedBase + code
            Dim requestedUrl = Helper.CurrentRequest.Url.OriginalString
            collection = New NameValueCollection
            collection("RequestedUrl") = requestedUrl
            Dim httpEvent = New CustomEvent(RSManager.GetTextResource(extendedCode.ToString(LogSettings.DefaultCulture)), _
                                            "System.Web", EventLogTypes.Warning, code, collection)
            httpEvent.Raise()
        End If
    End Sub

End Class
