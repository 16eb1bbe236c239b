''' <summary>
''' Stores one Logix address's identity and passes each new value to UpdateDelegate as a five-slot
''' array holding the name, address, data type and value, along with a timestamp and quality. After
''' the first exception while passing a value, every later UpdateValue call is ignored.
''' </summary>
Public Class ClassDriverInterfaceABLogixRuntimeAddressUpdate
    Friend UpdateDelegate As DelegateDriverInterfaceUpdateValues
    Private m_DriverInterfaceName As String
    Private m_ABLogixAddress As String
    Friend m_ABDataType As Integer
    Friend StringLength As Integer = 255
    Friend ArrayLength As Integer = 1
    Friend FullTagPath As String
    Friend TagDataType As ClassFENREVELProperties.DataTypeDBTypes
    ''' <summary>
    ''' Slots 0 to 2 are filled once in the constructor and slot 3 is overwritten on each update.
    ''' Slot 4 is never assigned, so it stays Nothing.
    ''' </summary>
    Private m_ValueUpdateArray(4) As Object
    Private m_FailedUpdate As Boolean = False
    Public Sub New(ByVal NewDriverInterfaceName As String, ByVal NewABLogixAddress As String, ByVal NewDataType As Integer, ByVal NewStringLength As Integer, ByVal NewArrayLength As Integer, ByVal NewFullTagPath As String, ByVal NewTagDataType As Integer)
        m_DriverInterfaceName = NewDriverInterfaceName
        m_ABLogixAddress = NewABLogixAddress
        m_ABDataType = NewDataType
        StringLength = NewStringLength
        ArrayLength = NewArrayLength
        FullTagPath = NewFullTagPath
        TagDataType = NewTagDataType

        m_ValueUpdateArray(0) = m_DriverInterfaceName
        m_ValueUpdateArray(1) = m_ABLogixAddress
        m_ValueUpdateArray(2) = m_ABDataType

    End Sub
    Friend Function GetAddress() As String
        Return m_ABLogixAddress
    End Function

    Friend Sub UpdateValue(ByVal Value As Object, ByVal TimeStamp As Date, ByVal Quality As Boolean)
        If m_FailedUpdate = False Then
            Try
                m_ValueUpdateArray(3) = Value
                ' The same array instance is passed on every call, so a receiver that keeps it
                ' will see slot 3 change on the next update.
                UpdateDelegate.Invoke(m_ValueUpdateArray, TimeStamp, Quality, False)
            Catch ex As Exception
                ' Nothing clears this flag, so the instance stays muted for the rest of its life.
                m_FailedUpdate = True
            End Try

        End If
    End Sub

End Class
