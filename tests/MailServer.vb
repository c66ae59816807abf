Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Debian's aiosmtpd on a free port of 127.0.0.1, keeping what it receives in a maildir of its own.
''' </summary>
Public Class MailServer
    Implements IDisposable

    Public ReadOnly Port As Integer = FreePort()
    Private ReadOnly _Folder As String = Path.Combine(Path.GetTempPath(), "spotafault-mail-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _Process As Process

    Public Sub New()
        _Process = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-m aiosmtpd -n -l 127.0.0.1:" & Port & " -c aiosmtpd.handlers.Mailbox " & _Folder) With {.UseShellExecute = False})
        For i As Integer = 1 To 100
            Try
                Using client As New TcpClient("127.0.0.1", Port)
                    Return
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Throw New InvalidOperationException("aiosmtpd did not start")
    End Sub

    ''' <summary>
    ''' A port of 127.0.0.1 that nothing listens on.
    ''' </summary>
    Public Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = DirectCast(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    ''' <summary>
    ''' Waits up to ten seconds for count messages and returns them as received, oldest first.
    ''' </summary>
    Public Function Messages(ByVal count As Integer) As String()
        Dim arrived As String = Path.Combine(_Folder, "new")
        For i As Integer = 1 To 100
            If Directory.Exists(arrived) AndAlso Directory.GetFiles(arrived).Length >= count Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Return Directory.GetFiles(arrived).OrderBy(Function(f) File.GetLastWriteTimeUtc(f)).Select(Function(f) File.ReadAllText(f)).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _Process.Kill()
        _Process.WaitForExit()
    End Sub

End Class
