Imports System.Web
Imports System.Collections.Specialized
Imports System.Web.Management

Public NotInheritable Class Classic4XXEventsModule
    Implements IHttpModule

    Public Sub Dispose() Implements IHttpModule.Dispose
    End Sub

    Public Sub Init(ByVal app As HttpApplication) Implements IHttpModule.Init
        ' Only the application Error event is hooked, so this module acts only when an exception
        ' escapes to that point. Dispose has nothing to release.
        AddHandler app.Error, AddressOf OnError
    End Sub

    Private Sub OnError(ByVal sender As Object, ByVal args As EventArgs)

        Dim application = DirectCast(sender, HttpApplication)
        ' GetLastError returns the exception that raised the Error event. It is not cleared here,
        ' so later error handling still sees it.
        Dim exception = application.Server.GetLastError()
        Dim collection As NameValueCollection

        ' Any exception that is not an HttpException, including Nothing, ends the handler without
        ' raising an event.
        If Not IsHttpException(exception) Then Exit Sub

        Dim code = DirectCast(exception, HttpException).GetHttpCode

        Select Case code
            ' Only client-error codes are handled. For example, 404 gives 100404, and its text
            ' "100404" is the resource key. Every other code falls through the Select without
            ' effect.
            Case 400 To 499
                ' event has not been logged, it is impossible to know whether IIS is configured to hide custom errors
                HttpContext.Current.Response.TrySkipIisCustomErrors = True
                ' possible event ID range from 100,400 to 100,499
                Dim extendedCode = WebEventCodes.WebExtendedBase + code
                Dim requestedUrl = Helper.CurrentRequest.Url.OriginalString
                collection = New NameValueCollection
                collection("RequestedUrl") = requestedUrl
                Dim httpEvent = New CustomEvent(RSManager.GetTextResource(extendedCode.ToString(LogSettings.DefaultCulture)), _
                                                exception.Source, EventLogTypes.Warning, code, collection)
                ' The event is built from the resource text, the exception's Source, a Warning
                ' type, the raw status code and the URL collection.
                httpEvent.Raise()
        End Select

    End Sub

    Private Shared Function IsHttpException(ByVal ex As Exception) As Boolean
        Return TypeOf ex Is HttpException
    End Function

End Class
