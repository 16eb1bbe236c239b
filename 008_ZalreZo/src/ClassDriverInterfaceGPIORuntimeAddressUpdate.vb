''' <summary>
''' Passes a GPIO pin's new readings to whatever method is assigned to UpdateDelegate. The
''' constructor fills the first two slots of a shared three-slot array with the driver name and BCM
''' pin once. Each UpdateValue call puts the value in the last slot and invokes the delegate with
''' timestamp, quality and False. An exception from the call, including an unset delegate, sets
''' m_FailedUpdate, which silences every later call.
''' </summary>
Public Class ClassDriverInterfaceGPIORuntimeAddressUpdate
    Friend UpdateDelegate As ModuleCommon_Utils.DelegateDriverInterfaceUpdateValues

    Private m_DriverInterfaceName As String ' this should always be GPIO_Driver_X but used later in case we do a multi Pi with mutli channels
    Private m_BCMPin As BCMPins
    Friend FullTagPath As String

    Private m_ValueUpdateArray(2) As Object
    Private m_FailedUpdate As Boolean = False

    Public Sub New(NewBCMPin As BCMPins, NewFullTagPath As String)
        Try
            m_DriverInterfaceName = "GPIO_Driver_X"
            FullTagPath = NewFullTagPath
            m_BCMPin = NewBCMPin
            m_ValueUpdateArray(0) = "GPIO_Driver_X"
            m_ValueUpdateArray(1) = m_BCMPin
        Catch ex As Exception

        End Try
    End Sub

    Friend Sub UpdateValue(Value As String, TimeStamp As DateTime, Quality As Boolean)
        If m_FailedUpdate = True Then Exit Sub
        Try
            m_ValueUpdateArray(2) = Value
            UpdateDelegate.Invoke(m_ValueUpdateArray, TimeStamp, Quality, False)
        Catch ex As Exception
            m_FailedUpdate = True
        End Try
    End Sub
End Class
