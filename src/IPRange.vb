Imports System.Net

Friend NotInheritable Class IPRange

    ''' <summary>
    ''' Both ends start as loopback, so an end whose text fails TryParse stays at loopback.
    ''' </summary>
    Private _EndAddress As IPAddress = IPAddress.Loopback
    Private _StartAddress As IPAddress = IPAddress.Loopback

    Public Sub New(ByVal range As String)
        Dim parts As String() = range.Split(New Char() {"-"c})
        Dim lastIndex As Integer
        If parts.Length <> 0 Then
            IPAddress.TryParse(parts(0), _StartAddress)
            lastIndex = parts.Length - 1
            IPAddress.TryParse(parts(lastIndex), _EndAddress)
        End If
    End Sub

#Region " Properties "

    Friend ReadOnly Property EndAddress() As IPAddress
        Get
            Return _EndAddress
        End Get
    End Property

    Friend ReadOnly Property StartAddress() As IPAddress
        Get
            Return _StartAddress
        End Get
    End Property

#End Region

End Class
