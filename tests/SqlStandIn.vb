Imports System.Diagnostics
Imports System.IO
Imports System.Net.Sockets

''' <summary>
''' The SQL Server stand-in of stubs/ on a free port of 127.0.0.1.
''' </summary>
Public Class SqlStandIn
    Implements IDisposable

    Public ReadOnly Port As Integer = MailServer.FreePort()
    Private ReadOnly _Process As Process

    Public Sub New()
        Dim program As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(SqlStandIn).Assembly.Location),
            "..", "..", "..", "..", "stubs", "SqlServerStandIn", "bin", "Debug", "net462", "SqlServerStandIn.exe"))
        _Process = Process.Start(New ProcessStartInfo("mono", program & " " & Port) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        _Process.StandardOutput.ReadLine()
    End Sub

    ''' <summary>
    ''' The settings and web.config edits that enable the SQL Server target on this stand-in.
    ''' </summary>
    Public Function SiteSettings() As String()
        Return {"<Target type=""ToMSSQL"" enabled=""false""", "<Target type=""ToMSSQL"" enabled=""true""", "127.0.0.1,14330", "127.0.0.1," & Port}
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _Process.Kill()
        _Process.WaitForExit()
    End Sub

End Class
