Public Class ClassDriverInterfaceMTConnectRuntimeAddressUpdate

    Friend UpdateDelegate As ModuleCommon_Utils.DelegateDriverInterfaceUpdateValues

    Private m_DriverInterfaceName As String ' name of the driver interface we are updating
    Private m_Id As String ' MTConnect ID of the dataItem
    Friend FullTagPath As String ' MTConnect Device name and data item ID to include in the OAS tag path
    ''' <summary>
    ''' Slot 0 holds the driver interface name and slot 1 the data item ID, both set once in the
    ''' constructor. Slot 2 is overwritten with each new value.
    ''' </summary>
    Private m_ValueUpdateArray(2) As Object ' object array for passing the update arguments to the OAS delegate
    Private m_FailedUpdate As Boolean = False

    Friend Function Id() As String
        Return m_Id
    End Function

    Public Sub New(ByVal NewDriverInterfaceName As String, ByVal NewID As String, ByVal NewFullTagPath As String)

        Try

            m_DriverInterfaceName = NewDriverInterfaceName
            m_Id = NewID
            FullTagPath = NewFullTagPath
            m_ValueUpdateArray(0) = m_DriverInterfaceName
            m_ValueUpdateArray(1) = m_Id

        Catch
        End Try

    End Sub

    Friend Sub UpdateValue(ByVal Value As String, ByVal TimeStamp As Date, ByVal Quality As Boolean)
        ' This routine calls the OAS update delegate to store a new value for the owner driver interface

        If m_FailedUpdate Then Exit Sub
        Try

            m_ValueUpdateArray(2) = Value
            UpdateDelegate.Invoke(m_ValueUpdateArray, TimeStamp, Quality, False)

        Catch ex As Exception
            ' After the first exception, every later update for this data item is skipped for
            ' the life of the object.
            m_FailedUpdate = True
        End Try

    End Sub

End Class
