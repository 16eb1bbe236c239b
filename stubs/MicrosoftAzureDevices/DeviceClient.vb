' Stands in for the Azure IoT Hub device SDK (Microsoft.Azure.Devices.Client), through which the engine's Azure IoT
' interface (ClassAzureIoT_45) sends its telemetry. The cloud service can't be reached here: the client is built as
' usual, and each send fails with NotSupportedException, so the engine keeps the message in its store-and-forward
' buffer and reconnects later.
Namespace Microsoft.Azure.Devices.Client

    ''' <summary>Values as in the SDK; the engine passes its own transport setting (0 AMQP, 1 AMQP over WebSockets).</summary>
    Public Enum TransportType
        Amqp = 0
        Http1 = 1
        Amqp_WebSocket_Only = 2
    End Enum

    Public Interface IAuthenticationMethod
    End Interface

    Public Class DeviceAuthenticationWithRegistrySymmetricKey
        Implements IAuthenticationMethod
        Public Sub New(deviceId As String, key As String)
            Me.DeviceId = deviceId
            Me.Key = key
        End Sub
        Public ReadOnly Property DeviceId As String
        Public ReadOnly Property Key As String
    End Class

    ''' <summary>One telemetry message: its body bytes.</summary>
    Public Class Message
        Private ReadOnly m_Body As Byte()
        Public Sub New(byteArray As Byte())
            m_Body = If(byteArray, Array.Empty(Of Byte)())
        End Sub
    End Class

    Public Class DeviceClient
        Implements IDisposable

        Private ReadOnly m_Hostname As String
        Private ReadOnly m_Authentication As IAuthenticationMethod
        Private ReadOnly m_Transport As TransportType

        Private Sub New(hostname As String, authenticationMethod As IAuthenticationMethod, transportType As TransportType)
            m_Hostname = hostname
            m_Authentication = authenticationMethod
            m_Transport = transportType
        End Sub

        Public Shared Function Create(hostname As String, authenticationMethod As IAuthenticationMethod, transportType As TransportType) As DeviceClient
            If String.IsNullOrWhiteSpace(hostname) Then Throw New ArgumentNullException(NameOf(hostname))
            If authenticationMethod Is Nothing Then Throw New ArgumentNullException(NameOf(authenticationMethod))
            Return New DeviceClient(hostname, authenticationMethod, transportType)
        End Function

        Public Function SendEventAsync(message As Message) As Task
            Return Task.FromException(New NotSupportedException("Azure IoT Hub is not available here: cannot send to " & m_Hostname))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
