' Stands in for the Azure IoT Hub service SDK (Microsoft.Azure.Devices) as the engine's Azure IoT interface
' (ClassAzureIoT_45) registers its device. The cloud service can't be reached here: the registry is built from its
' connection string as usual, and each registry call fails with NotSupportedException, which the engine logs as a
' failed registration before it tries again.
Namespace Microsoft.Azure.Devices

    Public Class SymmetricKey
        Public Property PrimaryKey As String
    End Class

    Public Class AuthenticationMechanism
        Public Property SymmetricKey As New SymmetricKey()
    End Class

    ''' <summary>A device identity of the hub's registry.</summary>
    Public Class Device
        Public Sub New()
        End Sub
        Public Sub New(id As String)
            Me.Id = id
        End Sub
        Public Property Id As String
        Public Property Authentication As New AuthenticationMechanism()
    End Class

    Public Class RegistryManager
        Implements IDisposable

        Private ReadOnly m_ConnectionString As String

        Private Sub New(connectionString As String)
            m_ConnectionString = connectionString
        End Sub

        Public Shared Function CreateFromConnectionString(connectionString As String) As RegistryManager
            If String.IsNullOrWhiteSpace(connectionString) Then Throw New ArgumentNullException(NameOf(connectionString))
            Return New RegistryManager(connectionString)
        End Function

        Public Function AddDeviceAsync(device As Device) As Task(Of Device)
            Return Task.FromException(Of Device)(NotAvailable())
        End Function

        Public Function GetDeviceAsync(deviceId As String) As Task(Of Device)
            Return Task.FromException(Of Device)(NotAvailable())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Private Shared Function NotAvailable() As Exception
            Return New NotSupportedException("Azure IoT Hub is not available here")
        End Function

    End Class

End Namespace

Namespace Microsoft.Azure.Devices.Common.Exceptions

    ''' <summary>Raised by AddDeviceAsync when the device id is already registered.</summary>
    Public Class DeviceAlreadyExistsException
        Inherits Exception
        Public Sub New(deviceId As String)
            MyBase.New("Device " & deviceId & " already exists")
        End Sub
    End Class

End Namespace
