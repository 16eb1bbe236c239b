Namespace BACnetDriver

    ''' <summary>
    ''' Per-device communication-state tracker backing the driver's UI status.
    ''' A device's comm state is set from poll results: clean reads mark it good,
    ''' an errored poll flags it, and a device that stops answering is marked offline.
    ''' Access is guarded by a lock.
    ''' </summary>
    Public NotInheritable Class BACnetStatus

        Private Enum DeviceState
            Ok
            CommError
            Offline
        End Enum

        Private ReadOnly m_Lock As New Object
        Private ReadOnly m_Devices As New Dictionary(Of UInt32, DeviceState)
        Private m_ConfigError As String = ""
        Private m_LastError As String = ""

        ''' <summary>
        ''' Any poll success returns the device to Ok, including from Offline; this is the only way
        ''' out of the Offline state.
        ''' </summary>
        Public Sub ReportSuccess(deviceInstance As UInt32)
            SyncLock m_Lock
                m_Devices(deviceInstance) = DeviceState.Ok
            End SyncLock
        End Sub

        Public Sub ReportError(deviceInstance As UInt32, message As String)
            SyncLock m_Lock
                Dim s As DeviceState
                ' A device that has been flagged offline stays offline until it
                ' reports success again; a simple comm error on a live device shows as "error".
                If Not m_Devices.TryGetValue(deviceInstance, s) OrElse s <> DeviceState.Offline Then
                    m_Devices(deviceInstance) = DeviceState.CommError
                End If
                ' The message is recorded even when the device stays Offline, so LastError can
                ' name a device that still shows as offline.
                m_LastError = If(message, "")
            End SyncLock
        End Sub

        Public Sub ReportOffline(deviceInstance As UInt32)
            SyncLock m_Lock
                m_Devices(deviceInstance) = DeviceState.Offline
            End SyncLock
        End Sub

        ''' <summary>
        ''' A forgotten device no longer counts toward UIStatus; forgetting the last one brings the
        ''' status back to "connecting".
        ''' </summary>
        Public Sub Forget(deviceInstance As UInt32)
            SyncLock m_Lock
                m_Devices.Remove(deviceInstance)
            End SyncLock
        End Sub

        Public Sub ReportConfigurationError(message As String)
            SyncLock m_Lock
                ' An empty message is replaced because a non-empty m_ConfigError is what UIStatus
                ' treats as the error flag.
                m_ConfigError = If(String.IsNullOrEmpty(message), "configuration error", message)
                m_LastError = m_ConfigError
            End SyncLock
        End Sub

        Public Sub ClearConfigurationError()
            SyncLock m_Lock
                ' LastError keeps the configuration message until another error overwrites it.
                m_ConfigError = ""
            End SyncLock
        End Sub

        Public ReadOnly Property LastError As String
            Get
                SyncLock m_Lock
                    Return m_LastError
                End SyncLock
            End Get
        End Property

        ''' <summary>Maps tracked device states to a UI status string.</summary>
        Public ReadOnly Property UIStatus As String
            Get
                SyncLock m_Lock
                    ' A configuration error outranks every device state.
                    If m_ConfigError <> "" Then Return "error"
                    If m_Devices.Count = 0 Then Return "connecting"

                    Dim nOffline As Integer = 0
                    Dim nErr As Integer = 0
                    For Each s As DeviceState In m_Devices.Values
                        If s = DeviceState.Offline Then nOffline += 1
                        If s = DeviceState.CommError Then nErr += 1
                    Next

                    ' "offline" only when every tracked device is offline; with 3 devices and 1
                    ' offline the result is "error".
                    If nOffline = m_Devices.Count Then Return "offline"
                    If nOffline > 0 OrElse nErr > 0 Then Return "error"
                    Return "connected"
                End SyncLock
            End Get
        End Property

    End Class

End Namespace
