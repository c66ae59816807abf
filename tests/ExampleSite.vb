Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Xml

''' <summary>
''' The example site that the README's start command runs, on its own port, with a log that
''' EventLogger wrote: 28 events "event 1" to "event 28" (codes 1 to 28, Error, Warning and
''' Information in turn) and three Heartbeat events, "delete me" and twice "clear me"; and, in its
''' SQL Server stand-in, the events of SeedSqlStore.
''' </summary>
Public Class ExampleSite
    Implements IDisposable

    Private Const Port As String = "8190"
    Private ReadOnly _Repository As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(ExampleSite).Assembly.Location), "..", "..", "..", ".."))
    Private ReadOnly _Log As New XmlDocument()
    Private ReadOnly _Client As New HttpClient(New HttpClientHandler() With {.UseCookies = False})

    Public Sub New()
        Dim seeded As String = Path.Combine(AspNetSite.Run(AddressOf SeedLog), "App_Data", "SpotAFault", "Logs", "EventLog.xml")
        Script("start")
        File.Copy(seeded, Path.Combine(_Repository, "example", "run", Port, "site", "App_Data", "SpotAFault", "Logs", "EventLog.xml"), True)
        _Log.Load(seeded)
        AspNetSite.Run(AddressOf SeedSqlStore, "<Target type=""ToMSSQL"" enabled=""false""", "<Target type=""ToMSSQL"" enabled=""true""",
                       "127.0.0.1,14330", "127.0.0.1," & (CInt(Port) + 3))
    End Sub

    Public Shared Sub SeedLog()
        Dim types() As EventLogTypes = {EventLogTypes.Error, EventLogTypes.Warning, EventLogTypes.Information}
        For i As Integer = 1 To 28
            EventLogger.LogEvent(EventLogger.ExtendedProviderDetails("event " & i, i, types(i Mod 3)))
        Next
        For Each message As String In {"delete me", "clear me", "clear me"}
            EventLogger.LogEvent(EventLogger.ExtendedProviderDetails(message, 99, EventLogTypes.Heartbeat))
        Next
    End Sub

    ''' <summary>
    ''' Writes to the site's SQL Server stand-in "sql 1" to "sql 4" (codes 101 to 104, Error, Warning,
    ''' Information and Error), "sql delete me" (105, Warning) and "sql clear me" twice (106 and 107,
    ''' Information).
    ''' </summary>
    Public Shared Sub SeedSqlStore()
        Dim types() As EventLogTypes = {EventLogTypes.Error, EventLogTypes.Warning, EventLogTypes.Information, EventLogTypes.Error, EventLogTypes.Warning, EventLogTypes.Information, EventLogTypes.Information}
        Dim messages() As String = {"sql 1", "sql 2", "sql 3", "sql 4", "sql delete me", "sql clear me", "sql clear me"}
        For i As Integer = 0 To messages.Length - 1
            EventLogger.LogEvent(EventLogger.ExtendedProviderDetails(messages(i), 101 + i, types(i)))
        Next
    End Sub

    ''' <summary>
    ''' The ID of the first seeded event with this message.
    ''' </summary>
    Public Function IdOf(ByVal message As String) As String
        Return _Log.SelectSingleNode("EventLog/EventInformation/BaseEventDetails[EventMessage='" & message & "']/EventID").InnerText
    End Function

    Public Function [Get](ByVal query As String, Optional ByVal cookie As String = Nothing) As HttpResponseMessage
        Return Send(New HttpRequestMessage(HttpMethod.Get, Url(query)), cookie)
    End Function

    ''' <summary>
    ''' Posts the form fields given as name, value pairs.
    ''' </summary>
    Public Function Post(ByVal cookie As String, ByVal ParamArray fields() As String) As HttpResponseMessage
        Dim pairs As New List(Of KeyValuePair(Of String, String))
        For i As Integer = 0 To fields.Length - 1 Step 2
            pairs.Add(New KeyValuePair(Of String, String)(fields(i), fields(i + 1)))
        Next
        Return Send(New HttpRequestMessage(HttpMethod.Post, Url(String.Empty)) With {.Content = New FormUrlEncodedContent(pairs)}, cookie)
    End Function

    Private Function Send(ByVal request As HttpRequestMessage, ByVal cookie As String) As HttpResponseMessage
        If cookie IsNot Nothing Then request.Headers.Add("Cookie", "SpotAFaultFilter=" & cookie)
        Return _Client.SendAsync(request).Result
    End Function

    Private Shared Function Url(ByVal query As String) As String
        Return "http://127.0.0.1:" & Port & "/spotafault.axd" & query
    End Function

    Private Sub Script(ByVal name As String)
        Dim start As New ProcessStartInfo("bash", Path.Combine(_Repository, "example", name)) With {.UseShellExecute = False}
        start.EnvironmentVariables("SPOTAFAULT_PORT") = Port
        Using process As Process = Diagnostics.Process.Start(start)
            process.WaitForExit()
            If process.ExitCode <> 0 Then Throw New InvalidOperationException("example/" & name & " failed")
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Script("stop")
    End Sub

End Class
