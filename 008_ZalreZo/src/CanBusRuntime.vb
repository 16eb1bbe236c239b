' Builds a lookup of CANBus tags from a tag configuration and forwards value updates to each tag's
' delegate. TagConfigChange clears and refills CANBusDevicesOrderedList as a three-level index:
' network number, then node address string mapped to a ClassDriverInterfaceCANBusRuntimeObjects,
' then block index mapped to a list of ClassDriverInterfaceCANBusRuntimeUpdate objects. Each
' update object keeps a five-slot array that it hands to its delegate on every post.
' ClassCANBusMessage holds its own copy of received bytes together with block type and number.
' Configuration failures are logged once per run of failures, and a later successful rebuild logs
' a recovery.
Imports System.Threading.Thread

#Region "ClassCANBusMessage"

''' <summary> Received CANBus values </summary>
Public Class ClassCANBusMessage
    Friend ReceivedBytes() As Byte
    Friend BlockType As Integer
    Friend BlockNumber As Integer
    Friend Posted As Boolean = False

    Sub New(ByVal NewBlockType As Integer, ByVal NewBlockNumber As Integer, ByVal NewBytes() As Byte)
        ' Sizes a new array to the incoming length before copying, so later changes to the
        ' caller's array do not reach ReceivedBytes.
        ReDim ReceivedBytes(NewBytes.GetLength(0) - 1)
        NewBytes.CopyTo(ReceivedBytes, 0)
        BlockType = NewBlockType
        BlockNumber = NewBlockNumber
    End Sub
End Class

#End Region

#Region "ClassDriverInterfaceCANBusRuntime"

''' <summary>
''' Runtime structures for CANBus DriverInterface
''' </summary>
Public Class ClassDriverInterfaceCANBusRuntime
    Private m_SystemErrorCANBusConfig01 As Boolean
    ''' <summary>
    ''' Sorted by network number. Each value maps a node address, stored as a string, to its runtime
    ''' objects.
    ''' </summary>
    Friend CANBusDevicesOrderedList As New SortedDictionary(Of Integer, Dictionary(Of String, Object))
    Private m_LastNameForSystemError As String = ""

    ''' <summary>
    ''' Rebuilds the whole index from scratch and takes only tags whose DataSource is CANBus.
    ''' DriverInterfaceData slots 1, 2 and 3 give node address, block index and block type. An
    ''' exception partway through leaves a partly built index.
    ''' </summary>
    Friend Sub TagConfigChange(ByVal DriverInterfaceName As String, ByVal localHashtableOfDevicesForTags As Dictionary(Of String, Object), ByVal IsEnron As Boolean)
        Dim localCANHash As Dictionary(Of String, Object)
        Dim localCANDevice As ClassDriverInterfaceCANBusRuntimeObjects
        Try
            Dim localEnumParameterSourceType As ClassParameter.ParameterSourceType
            CANBusDevicesOrderedList.Clear()
            For Each LocalEntry As KeyValuePair(Of String, Object) In localHashtableOfDevicesForTags
                Dim LocalTagName As String = LocalEntry.Key
                Dim localTagAndDelegate As ClassDriverInterfaceTagAndDelegate = CType(LocalEntry.Value, ClassDriverInterfaceTagAndDelegate)
                localEnumParameterSourceType = localTagAndDelegate.DataSource
                Select Case localEnumParameterSourceType
                    Case ClassParameter.ParameterSourceType.CANBus
                        ' The network is fixed at 1, so every node lands in the same inner
                        ' dictionary.
                        Dim localCANBusNetwork As Integer = 1 'CANBusNetwork
                        Dim CANBusNodeAddress As Integer = localTagAndDelegate.DriverInterfaceData(1)
                        Dim CANBusBlockIndex As Integer = localTagAndDelegate.DriverInterfaceData(2)
                        Dim CANBusBlockType As ClassParameterCANBusTag.CANBusBlockTypes = localTagAndDelegate.DriverInterfaceData(3)
                        If CANBusDevicesOrderedList.ContainsKey(localCANBusNetwork) = True Then
                            localCANHash = CANBusDevicesOrderedList(localCANBusNetwork)
                        Else
                            localCANHash = New Dictionary(Of String, Object)
                            CANBusDevicesOrderedList.Add(localCANBusNetwork, localCANHash)
                        End If
                        If localCANHash.ContainsKey(CANBusNodeAddress.ToString) = True Then
                            localCANDevice = CType(localCANHash(CANBusNodeAddress.ToString), ClassDriverInterfaceCANBusRuntimeObjects)
                        Else
                            ' The node address is passed as the block number. The block type of
                            ' the first tag seen for a node is kept, and later tags on that node
                            ' do not change it.
                            localCANDevice = New ClassDriverInterfaceCANBusRuntimeObjects(CANBusNodeAddress, CANBusBlockType)
                            localCANHash.Add(CANBusNodeAddress.ToString, localCANDevice)
                        End If
                        Dim localHashForTagName As List(Of Object)
                        If localCANDevice.ListOfIndexesForUpdate.ContainsKey(CANBusBlockIndex) = True Then
                            localHashForTagName = localCANDevice.ListOfIndexesForUpdate(CANBusBlockIndex)
                        Else
                            localHashForTagName = New List(Of Object)
                            localCANDevice.ListOfIndexesForUpdate.Add(CANBusBlockIndex, localHashForTagName)
                        End If
                        ' Each tag gets its own update object. Several tags on the same node and
                        ' index share one list and are invoked separately.
                        Dim RuntimeUpdate As New ClassDriverInterfaceCANBusRuntimeUpdate(localTagAndDelegate.DriverInterface, CANBusNodeAddress, CANBusBlockIndex, CANBusBlockType)
                        RuntimeUpdate.UpdateDelegate = localTagAndDelegate.DelegateForValueUpdate
                        localHashForTagName.Add(RuntimeUpdate)
                End Select
            Next
            ' Logs "OK" only when the previous call failed. For example, a fail, fail, success
            ' sequence gives one error entry and then one OK entry.
            If m_SystemErrorCANBusConfig01 = True Then
                m_SystemErrorCANBusConfig01 = False
                LogSystemError(0, False, "CANBus", m_LastNameForSystemError, "Configuration - 001", 1, "ClassDriverInterfaceCANBusRuntime: TagConfigChange: OK", False, False, "")
            End If
        Catch ex As Exception
            ' Only the first failure in a run is logged. The interface name is remembered so the
            ' recovery message reports the same name.
            If m_SystemErrorCANBusConfig01 = False Then
                m_SystemErrorCANBusConfig01 = True
                m_LastNameForSystemError = DriverInterfaceName
                LogSystemErrorWithStack(0, True, "CANBus", m_LastNameForSystemError, "Configuration - 001", 1, "ClassDriverInterfaceCANBusRuntime: TagConfigChange: Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            End If
        End Try
    End Sub

End Class

''' <summary>
''' Runtime structures for CANBus DriverInterface objects
''' </summary>
Public Class ClassDriverInterfaceCANBusRuntimeObjects
    Private m_SystemErrorCANBusConfig02 As Boolean
    Private m_LastNameForSystemError As String = ""

#Region "Public Variables"

    Friend BlockNumber As Integer
    Friend BlockType As Integer
    Friend ListOfIndexesForUpdate As New SortedDictionary(Of Integer, List(Of Object))
    Friend BadValuesPosted As Boolean = False
    Friend GoodValuesPosted As Boolean = False

#End Region

#Region "New"

    Sub New(ByVal NewBlockNumber As Integer, ByVal NewBlockType As Integer)
        BlockNumber = NewBlockNumber
        BlockType = NewBlockType
    End Sub

#End Region

End Class

''' <summary>
''' Runtime structures for CANBus objects tags
''' </summary>
Public Class ClassDriverInterfaceCANBusRuntimeUpdate
    Friend UpdateDelegate As ModuleCommon_Utils.DelegateDriverInterfaceUpdateValues
    Friend Length As Integer
    Private m_DriverInterfaceName As String
    Private m_BlockNumber As Integer
    Private m_Index As Integer
    Private m_BlockType As ClassParameterCANBusTag.CANBusBlockTypes
    ''' <summary>
    ''' Indices 0 to 4. Slots 0 to 3 are fixed in the constructor and slot 4 is overwritten on each
    ''' update. The same array instance goes to the delegate on every call.
    ''' </summary>
    Private m_ValueUpdateArray(4) As Object
    Private m_FailedUpdate As Boolean = False
    Private m_PostedOnce As Boolean = False
    Private m_PrevQuality As Boolean

#Region "New"

    Sub New(ByVal NewDriverInterfaceName As String, ByVal NewBlockNumber As Integer, ByVal NewBlockIndex As Integer, ByVal NewBlockType As Integer)
        Try
            m_DriverInterfaceName = NewDriverInterfaceName
            m_BlockNumber = NewBlockNumber
            m_Index = NewBlockIndex
            m_BlockType = NewBlockType
            ' Binary gives a Length of 1 and Analog gives 4. Any other block type leaves Length at
            ' 0.
            Select Case m_BlockType
                Case ClassParameterCANBusTag.CANBusBlockTypes.Binary
                    Length = 1
                Case ClassParameterCANBusTag.CANBusBlockTypes.Analog
                    Length = 4
            End Select
            m_ValueUpdateArray(0) = m_DriverInterfaceName
            m_ValueUpdateArray(1) = m_BlockNumber
            m_ValueUpdateArray(2) = m_Index
            m_ValueUpdateArray(3) = m_BlockType
        Catch
        End Try
    End Sub

#End Region

#Region "UpdateValue"

    ''' <summary>
    ''' The first call always posts. After that, a repeat of bad quality is dropped, a repeat of
    ''' good quality posts with a Nothing value turned into bad quality, and any change in quality
    ''' posts. For example, the sequence good 5, good 6, bad, bad, good posts 5, 6, the first bad,
    ''' and the final good.
    ''' </summary>
    Friend Sub UpdateValue(ByVal Value As Object, ByVal TimeStamp As Date, ByVal Quality As Boolean)
        ' Once the delegate has thrown, this object never posts again.
        If m_FailedUpdate = True Then Exit Sub
        Try
            If m_PostedOnce = True Then
                If m_PrevQuality = Quality Then
                    If Quality = True Then
                        If Value Is Nothing Then
                            Quality = False
                        End If
                    Else
                        Exit Sub
                    End If
                End If
            Else
                m_PostedOnce = True
            End If
            ' Stores the possibly downgraded quality, so a Nothing value followed by a good value
            ' counts as a quality change and posts.
            m_PrevQuality = Quality
            m_ValueUpdateArray(4) = Value
            Try
                UpdateDelegate.Invoke(m_ValueUpdateArray, TimeStamp, Quality, False)
            Catch ex As Exception
                If m_LogErrors = True Then
                    LogError("ClassDriverInterfaceCANBusRuntimeUpdate: UpdateValue: Invoke Exception: " & ex.Message)
                End If
                m_FailedUpdate = True
            End Try
        Catch ex As Exception
            If m_LogErrors = True Then
                LogError("ClassDriverInterfaceCANBusRuntimeUpdate: UpdateValue: Main Exception: " & ex.Message)
            End If
        End Try
    End Sub

#End Region

End Class


#End Region
