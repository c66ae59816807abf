' Decides whether an IP address lies in an inclusive start-to-end range. AddressIsInRange rejects
' null or mixed-family input, then makes three byte-wise comparisons through CompareIPAddresses.
Imports System.Net
Imports System.Net.Sockets

Friend NotInheritable Class IPTools

    Private Sub New()
        ' no public instantiation
    End Sub

    Friend Shared Function AddressIsInRange(ByVal startAddress As IPAddress, ByVal endAddress As IPAddress, ByVal referenceAddress As IPAddress) As Boolean

        If startAddress Is Nothing OrElse endAddress Is Nothing OrElse referenceAddress Is Nothing Then Return False

        'Address family mismatch!
        If startAddress.AddressFamily <> referenceAddress.AddressFamily OrElse endAddress.AddressFamily <> referenceAddress.AddressFamily Then
            Return False
        End If

        'return false if it's just not in range. If all tests pass it returns true
        If CompareIPAddresses(startAddress.GetAddressBytes(), endAddress.GetAddressBytes()) = 1 OrElse _
            CompareIPAddresses(referenceAddress.GetAddressBytes(), startAddress.GetAddressBytes()) = -1 OrElse _
            CompareIPAddresses(referenceAddress.GetAddressBytes(), endAddress.GetAddressBytes()) = 1 Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Returns -1 or +1 at the first byte that differs, else 0; [10,0,1,0] against [10,0,0,255]
    ''' gives +1 at the third byte. The second array must be at least as long as the first, which
    ''' same-family addresses satisfy.
    ''' </summary>
    Friend Shared Function CompareIPAddresses(ByVal ipaddress As Byte(), ByVal referenceaddress As Byte()) As Integer

        Dim position As Integer = 0

        For Each b As Byte In ipaddress

            Select Case b
                Case Is < referenceaddress(position)
                    Return -1
                Case Is > referenceaddress(position)
                    Return +1
                Case Else
                    position += 1
                    Continue For
            End Select

        Next

        Return 0

    End Function

End Class
