Imports System.IO.BACnet

Namespace BACnetDriver

    ''' <summary>
    ''' Pure BACnet device-address equality.
    ''' </summary>
    ''' <remarks>
    ''' Two addresses are the same device iff their MAC bytes are equal AND
    ''' their routed sources agree (both absent, or same network and MAC).
    ''' </remarks>
    Public NotInheritable Class BACnetAddressMatch

        Private Sub New()
        End Sub

        ''' <summary>True when <paramref name="a"/> and <paramref name="b"/>
        ''' refer to the same BACnet device (MAC + routed-source equality).
        ''' Never throws; returns False for Nothing inputs.</summary>
        Public Shared Function SameDevice(ByVal a As BacnetAddress,
                                          ByVal b As BacnetAddress) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return False

            ' The MAC bytes must match before routed sources are checked.
            If Not SameBytes(a.adr, b.adr) Then Return False

            Dim re1 As BacnetAddress = a.RoutedSource
            Dim re2 As BacnetAddress = b.RoutedSource
            ' If only one address is routed, they are different devices.
            If re1 Is Nothing OrElse re2 Is Nothing Then
                Return re1 Is Nothing AndAlso re2 Is Nothing
            End If

            ' Routed sources must agree on both network number and MAC.
            Return re1.net = re2.net AndAlso SameBytes(re1.adr, re2.adr)
        End Function

        Private Shared Function SameBytes(ByVal x() As Byte, ByVal y() As Byte) As Boolean
            ' Two Nothing arrays count as equal. Nothing and a zero-length array do not.
            If x Is Nothing OrElse y Is Nothing Then Return x Is Nothing AndAlso y Is Nothing
            If x.Length <> y.Length Then Return False
            For i As Integer = 0 To x.Length - 1
                If x(i) <> y(i) Then Return False
            Next
            Return True
        End Function

    End Class

End Namespace
