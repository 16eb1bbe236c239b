' Polls a remote server on a timer, fetching pending remote-hosting payloads for this instance,
' passing each through OASNetwork.SecureWCFOPCSystems and posting the results back in a second
' call. ClassRemoteSCADAHostServer owns the work: EnableHosting arms or disarms a
' System.Threading.Timer, and its callback ProcessSCADAHosting first calls GetZalreZo to reuse or
' build a connection and learn the server version. It then picks a protobuf packet path for
' version 300 and up, or an object-array path below that. The connection (mOPCWCF) and version
' (m_OPCSystemsVersion) are shared by both methods, and any failure clears them so the next tick
' reconnects. ClassRemoteSCADAHostingNode and ClassRemoteSCADASend only hold per-node queue and
' send data.
Imports System.Collections.Concurrent
Imports System.Runtime.Serialization
Imports System.Threading

Public Class ClassRemoteSCADAHostingNode

    ''' <summary>
    ''' ConcurrentQueue lets producers and consumers on different threads enqueue and dequeue
    ''' without an explicit lock.
    ''' </summary>
    Friend SendQueue As New ConcurrentQueue(Of Object) 'Key/byte

    ''' <summary>
    ''' Set in UTC when the node is constructed, so any age check against it must also use UTC.
    ''' </summary>
    Friend LastTimeAccessed As DateTime = DateTime.UtcNow 'Heartbeat messages will be used to update the last time accessed data in this client communication node is fetched via Client Heartbeat so we do not remove this in RemoteCommunication Nodes

    Friend InstanceGUID As String
    Friend RemoteSCADAHostingName As String

    ''' <summary>
    ''' Stores both values exactly as given, with no checks for empty or Nothing.
    ''' </summary>
    Public Sub New(ByVal NewRemoteSCADAHostingName As String, ByVal NewInstanceGUID As String)
        RemoteSCADAHostingName = NewRemoteSCADAHostingName
        InstanceGUID = NewInstanceGUID
    End Sub
End Class

''' <summary>
''' Holds the remote-hosting settings, the timer that drives polling and the cached connection, and
''' persists only the settings through ISerializable.
''' </summary>
<Serializable()> Public Class ClassRemoteSCADAHostServer
    Implements ISerializable

    Private m_EnableHosting As Boolean = False
    ''' <summary>
    ''' Plain flag with no side effects; GetObjectData does not write it, so it is False again after
    ''' deserialization.
    ''' </summary>
    Private m_ReadyToEnable As Boolean = False
    Private m_ServerNodeName As String

    Private m_RemoteSCADAHostingName As String

    ''' <summary>
    ''' Server node name used for the last connection attempt; GetZalreZo compares it with
    ''' m_ServerNodeName to tell when the target changed.
    ''' </summary>
    Private m_LastUsedServerNodeName As String

    ''' <summary>
    ''' Current connection, or Nothing when there is none; set only in GetZalreZo and cleared
    ''' wherever a call through it fails.
    ''' </summary>
    Private mOPCWCF As BrilaRel.IOPCWCF

    ''' <summary>
    ''' Zero means "no usable connection". GetZalreZo reuses the connection at 140 or more, and
    ''' ProcessSCADAHosting switches to protobuf packets at 300 or more.
    ''' </summary>
    Private m_OPCSystemsVersion As Integer

    ''' <summary>
    ''' Overwritten at the end of every tick, and cleared when hosting is disabled.
    ''' </summary>
    Private m_HostingAccepted As Boolean = False

    ''' <summary>
    ''' Created with due time and period of -1 (Timeout.Infinite), so it stays dormant until Change
    ''' arms it; field initializers run in both constructors.
    ''' </summary>
    Private ProcessValuesTimer As Timer = New Timer(New TimerCallback(AddressOf ProcessSCADAHosting), Nothing, -1, -1)
    ''' <summary>
    ''' Tracks whether the timer is armed, so setting EnableHosting True twice does not restart the
    ''' schedule.
    ''' </summary>
    Private ProcessValuesTimerIsEnabled As Boolean = False

    ''' <summary>
    ''' Defaults the hosting name to the machine name; if reading it throws, the name stays Nothing.
    ''' </summary>
    Public Sub New()
        Try
            m_RemoteSCADAHostingName = System.Environment.MachineName
        Catch ex As Exception

        End Try
    End Sub

    Friend Property ReadyToEnable As Boolean
        Get
            Return m_ReadyToEnable
        End Get
        Set(ByVal value As Boolean)
            m_ReadyToEnable = value
        End Set
    End Property

    ''' <summary>
    ''' Setting True arms the timer only if it is not already armed; setting False disarms it and
    ''' drops the accepted state.
    ''' </summary>
    Friend Property EnableHosting() As Boolean
        Get
            Return m_EnableHosting
        End Get
        Set(ByVal value As Boolean)
            Try
                Dim mOldEnableHosting As Boolean = m_EnableHosting
                m_EnableHosting = value
                If m_EnableHosting Then
                    If ProcessValuesTimerIsEnabled = False Then
                        ProcessValuesTimerIsEnabled = True
                        ' Both the first delay and the repeat interval are ClientPacketRate
                        ' milliseconds, so the first poll is one period after enabling.
                        ProcessValuesTimer.Change(ClientPacketRate, ClientPacketRate)
                    End If
                Else
                    If ProcessValuesTimerIsEnabled Then
                        ProcessValuesTimerIsEnabled = False
                        ProcessValuesTimer.Change(-1, -1)
                    End If
                    ' Makes Connected report False at once instead of waiting for a tick that will
                    ' no longer run.
                    m_HostingAccepted = False
                End If
            Catch ex As Exception
                'Something went wrong
                If m_LogErrors Then LogError("ClassRemoteSCADAHostServer: EnableHosting: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Reflects only the most recently completed tick: True when that tick's server reply carried
    ''' version 1 or more.
    ''' </summary>
    Friend ReadOnly Property Connected As Boolean
        Get
            Return m_HostingAccepted
        End Get
    End Property

    Friend Property ServerNodeName() As String
        Get
            Return m_ServerNodeName
        End Get
        Set(ByVal value As String)
            m_ServerNodeName = value
        End Set
    End Property

    Friend Property RemoteSCADAHostingName() As String
        Get
            Return m_RemoteSCADAHostingName
        End Get
        Set(ByVal value As String)
            ' Empty values are ignored, and so is Nothing, because VB compares Nothing as equal to
            ' "".
            If value <> "" Then m_RemoteSCADAHostingName = value
        End Set
    End Property

    ''' <summary>
    ''' Re-entry guard for ProcessSCADAHosting, set at entry and cleared at exit.
    ''' </summary>
    Private m_InProcessValues As Boolean = False
    ''' <summary>
    ''' One polling tick: fetch pending GUID/payload pairs, convert each payload, then send the
    ''' converted list back, using the same protocol generation for both calls.
    ''' </summary>
    Private Sub ProcessSCADAHosting(ByVal state As Object)
        ' Timer callbacks run on pool threads and can overlap when a tick takes longer than the
        ' period, so a tick that finds the previous one running simply returns.
        If m_InProcessValues Then Exit Sub
        m_InProcessValues = True

        ' Starts False and becomes True only when a reply reports version 1 or more; it is
        ' published to m_HostingAccepted even when an exception occurs.
        Dim mHostingAccepted As Boolean = False

        Try

            Dim mGetSendList As New List(Of Object)
            Dim mSetReceiveList As New List(Of BrilaRel.GUID_And_Bytes)

            Dim HasData As Boolean = False

            ' If no connection can be made, both phases are skipped and the tick ends with hosting
            ' not accepted.
            If GetZalreZo() Then
                Try

                    If m_OPCSystemsVersion >= 300 Then
                        Dim mServer As New BrilaRel.Request_GetRemoteSCADAHostingData

                        mServer.Version = 1
                        mServer.InstanceGUID = InstanceGUID

                        Dim stream0 As New System.IO.MemoryStream()
                        ' Two-level envelope: the request is serialized first, and its bytes
                        ' become DataAsBytes inside an OASPacket, which is serialized again for
                        ' sending.
                        ProtoBuf.Serializer.Serialize(Of BrilaRel.Request_GetRemoteSCADAHostingData)(stream0, mServer)
                        Dim SendBytes() As Byte = stream0.ToArray()

                        Dim stream1 As New System.IO.MemoryStream()
                        Dim Packet0 As New BrilaRel.OASPacket

                        Packet0.Version = 2
                        ' The fetch uses LDCMode 4 with CommandNumber 1, while the send-back below
                        ' uses LDCMode 5 with CommandNumber 2.
                        Packet0.LDCMode = 4
                        Packet0.LDCHost = m_RemoteSCADAHostingName
                        Packet0.CommandNumber = 1
                        Packet0.DataAsBytes = SendBytes
                        ProtoBuf.Serializer.Serialize(Of BrilaRel.OASPacket)(stream1, Packet0)
                        Dim SendBytesPacket As Byte() = stream1.ToArray()

                        Dim ReceivedBytes() As Byte = mOPCWCF.SecureBrilaRel(SendBytesPacket, ServiceUserName, EncryptedServicePassword, False)

                        Dim mReceived As BrilaRel.Response_GetRemoteSCADAHostingData = ProtoBuf.Serializer.Deserialize(Of BrilaRel.Response_GetRemoteSCADAHostingData)(New IO.MemoryStream(ReceivedBytes))

                        If mReceived IsNot Nothing Then
                            If mReceived.Version >= 1 Then
                                mHostingAccepted = True
                            End If
                            ' Each entry's ForceOld picks the second argument to
                            ' SecureWCFOPCSystems: False when ForceOld is set, True otherwise. The
                            ' GUID is carried over unchanged into mSetReceiveList.
                            If mReceived.GUIDBytesForceOld IsNot Nothing Then
                                Dim Send As BrilaRel.GUID_And_Bytes_Force_Old
                                For Each Send In mReceived.GUIDBytesForceOld
                                    Dim mSend As New BrilaRel.GUID_And_Bytes
                                    mSend.GUID = Send.GUID
                                    If Send.ForceOld Then
                                        mSend.DataAsBytes = OASNetwork.SecureWCFOPCSystems(Send.DataAsBytes, False, False, False, "", "", "")
                                    Else
                                        mSend.DataAsBytes = OASNetwork.SecureWCFOPCSystems(Send.DataAsBytes, True, False, False, "", "", "")
                                    End If
                                    mSetReceiveList.Add(mSend)
                                    HasData = True
                                Next
                            End If
                        End If
                    Else
                        ' Older servers take a ToByte-encoded object array holding the header
                        ' values, the host name, a command string and a nested argument array with
                        ' the instance GUID; the reply is decoded the same way.
                        Dim Receive() As Object = ClassByteConvert.FromByte(mOPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {2, 4, m_RemoteSCADAHostingName, "", "GetRemoteSCADAHostingData", New Object() {1, InstanceGUID, Nothing}})))
                        If Receive IsNot Nothing Then

                            Dim NumberOfResponses As Integer = 0
                            Dim Receives() As Object = {}
                            ' A usable reply has at least three elements: a version, an integer,
                            ' and a flat array of results. Shorter replies leave NumberOfResponses
                            ' at 0.
                            If Receive.GetLength(0) >= 3 Then
                                Dim mVersion As Integer = CInt(Receive(0))
                                Dim mIntegerOfBits As Integer = CInt(Receive(1))

                                If mVersion >= 1 Then
                                    mHostingAccepted = True
                                End If

                                Receives = Receive(2)

                                ' The flat array alternates GUID and payload, so six elements give
                                ' three responses.
                                NumberOfResponses = Receives.GetLength(0) / 2
                            End If

                            If NumberOfResponses > 0 Then
                                Dim DeviceGuid As String
                                Dim Pointer As Integer = 0
                                ' Pointer steps by two per response: first the GUID at an even
                                ' index, then its payload at the next odd index.
                                For k As Integer = 0 To NumberOfResponses - 1

                                    DeviceGuid = CStr(Receives(Pointer))
                                    Pointer += 1
                                    ' mGetSendList keeps the same flat GUID, payload alternation
                                    ' that the older set call below sends back.
                                    mGetSendList.Add(DeviceGuid)

                                    'Actual Value
                                    mGetSendList.Add(OASNetwork.SecureWCFOPCSystems(Receives(Pointer), False, False, False, "", "", ""))
                                    Pointer += 1
                                    HasData = True
                                Next
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' Clearing the version and connection makes the next GetZalreZo call
                    ' rebuild the connection instead of reusing a broken one.
                    m_OPCSystemsVersion = 0
                    mOPCWCF = Nothing
                End Try
            End If

            ' HasData is True only if at least one payload was converted. GetZalreZo returns at
            ' once when the version is still 140 or more and the node name is unchanged; otherwise
            ' it reconnects first.
            If HasData AndAlso GetZalreZo() Then
                Try
                    If m_OPCSystemsVersion >= 300 Then
                        Dim mServer As New BrilaRel.Request_SetRemoteSCADAHostingData

                        mServer.Version = 1
                        ' Only the protobuf list is sent here; the flat mGetSendList is used by
                        ' the older branch.
                        mServer.GUIDAndBytes = mSetReceiveList.ToArray

                        Dim stream0 As New System.IO.MemoryStream()
                        ProtoBuf.Serializer.Serialize(Of BrilaRel.Request_SetRemoteSCADAHostingData)(stream0, mServer)
                        Dim SendBytes() As Byte = stream0.ToArray()

                        Dim stream1 As New System.IO.MemoryStream()
                        Dim Packet0 As New BrilaRel.OASPacket

                        Packet0.Version = 2
                        Packet0.LDCMode = 5
                        Packet0.LDCHost = m_RemoteSCADAHostingName
                        Packet0.CommandNumber = 2
                        Packet0.DataAsBytes = SendBytes
                        ProtoBuf.Serializer.Serialize(Of BrilaRel.OASPacket)(stream1, Packet0)
                        Dim SendBytesPacket As Byte() = stream1.ToArray()

                        Dim ReceivedBytes() As Byte = mOPCWCF.SecureBrilaRel(SendBytesPacket, ServiceUserName, EncryptedServicePassword, False)

                    Else
                        'Set old version
                        mOPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {2, 5, m_RemoteSCADAHostingName, "", "SetRemoteSCADAHostingData", New Object() {1, mGetSendList.ToArray}}))
                    End If
                Catch ex As Exception
                    ' A failed send clears the connection and version, so the next tick's
                    ' GetZalreZo rebuilds it.
                    If m_LogErrors Then LogError("ClassRemoteSCADAHostServer: ProcessSCADAHosting: Send Exception: " & ex.Message)
                    mOPCWCF = Nothing
                    m_OPCSystemsVersion = 0
                End Try
            End If

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassRemoteSCADAHostServer: ProcessSCADAHosting: Main Exception: " & ex.Message)
        End Try

        ' Written unconditionally, so one failed tick is enough to turn Connected False.
        m_HostingAccepted = mHostingAccepted

        ' Every exception above is caught, so the guard is always released and later ticks keep
        ' running.
        m_InProcessValues = False
    End Sub

    ''' <summary>
    ''' Returns True with mOPCWCF ready and m_OPCSystemsVersion set to 1 or more; otherwise it
    ''' returns False with the version at 0. It first tries a protobuf version query, then the older
    ''' GetVersion command, and on the preferred network finally the backup port.
    ''' </summary>
    Private Function GetZalreZo() As Boolean
        Try

            ' A changed server node name forces a full reconnect even if the cached version would
            ' otherwise be reused.
            If m_LastUsedServerNodeName <> m_ServerNodeName Then
                'the server node name (from the device) may have changed so reset the version
                m_OPCSystemsVersion = 0
            End If

            ' Fast path: the connection built by an earlier call is reused without a round trip.
            If m_OPCSystemsVersion >= 140 Then Return True

            Try
                m_OPCSystemsVersion = 0
                mOPCWCF = Nothing
                Try
                    ' Recorded before connecting, so the name-change check above compares against
                    ' this attempt even if it fails.
                    m_LastUsedServerNodeName = m_ServerNodeName
                    Dim GetTimeout As New TimeSpan(1, 0, 0)

                    Dim NodeName As String = m_ServerNodeName

                    Dim mConnectionType As Integer
                    Try
                        Dim mClientGUID = System.Guid.NewGuid.ToString
                        Dim mPreferredNetworkHasServiceRunning As Boolean = False

                        ' Without a port suffix in the node name, the client port comes from
                        ' ClientTCPPortNumber and the destination port from the default below.
                        Dim mTCPPortNumber As Integer = ClientTCPPortNumber
                        Dim mDestinationTCPPortNumber As Integer = 58724 'Default OAS Port used

                        Dim mComputerName As String = NodeName
                        ' The text after the last colon is the port: "server:1234" gives computer
                        ' "server", and both ports become 1234. A non-numeric suffix such as
                        ' "server:abc" still strips the name but keeps the default ports.
                        Dim PortInput As Integer = NodeName.LastIndexOf(":")
                        If PortInput > -1 Then
                            Dim PortString As String = NodeName.Remove(0, PortInput + 1)
                            mComputerName = NodeName.Remove(PortInput)
                            Dim TestPortNumber As Integer
                            Try
                                TestPortNumber = Convert.ToInt32(PortString)
                                mTCPPortNumber = TestPortNumber
                                mDestinationTCPPortNumber = TestPortNumber

                            Catch ex As Exception
                                'Ignore invalid port numbers
                            End Try
                        End If

                        ' Returns the connection type (1 preferred, 2 backup, 3 none, per the
                        ' cases below) and sets mPreferredNetworkHasServiceRunning through its
                        ' ByRef argument.
                        mConnectionType = OASNetwork.CheckPreferredNetwork(mComputerName, mTCPPortNumber, mDestinationTCPPortNumber, mClientGUID, False, mPreferredNetworkHasServiceRunning)
                        If mPreferredNetworkHasServiceRunning Then
                            ' Returning here leaves the version at 0, so the next tick repeats the
                            ' whole check.
                            Return False '6-6-2022 For Remote SCADA Hosting because we really want the actual service not the program hosting.
                        End If

                        mOPCWCF = Nothing

                        ' Type 1 connects on the parsed port, type 2 on ClientBackupPortNumber,
                        ' and type 3 leaves mOPCWCF Nothing, so the query below throws and falls
                        ' through to the retry path.
                        Select Case mConnectionType
                            Case 1 'Preferred network
                                Dim mOASTCP As New BrilaRel.OASTCP.OASTCPClient
                                mOASTCP.Connect(mComputerName, mTCPPortNumber)
                                mOPCWCF = mOASTCP
                            Case 2 'Backup network
                                Dim mOASTCP As New BrilaRel.OASTCP.OASTCPClient
                                mOASTCP.Connect(mComputerName, ClientBackupPortNumber)
                                mOPCWCF = mOASTCP
                            Case 3 'No network 

                        End Select

                    Catch ex As Exception
                        mOPCWCF = Nothing
                    End Try

                    Dim TryAgain As Boolean = False

                    Try
                        Dim stream0 As New IO.MemoryStream
                        ' The version query sends the integer 6 as its payload, inside a version 1
                        ' packet with CommandNumber 300.
                        Dim Packet0 As Integer = 6
                        ProtoBuf.Serializer.Serialize(Of  _
                                                        Integer)(stream0, _
                                                                  Packet0)
                        Dim SendBytes As Byte() = stream0.ToArray()

                        Dim stream1 As New IO.MemoryStream
                        Dim Packet1 As New BrilaRel.OASPacket
                        Packet1.Version = 1
                        Packet1.CommandNumber = 300
                        Packet1.DataAsBytes = SendBytes
                        ProtoBuf.Serializer.Serialize(Of  _
                                                        BrilaRel.OASPacket)(stream1, _
                                                                               Packet1)
                        Dim PacketBytes As Byte() = stream1.ToArray()

                        Dim ReceivedBytes() As Byte = mOPCWCF.SecureBrilaRel(PacketBytes, ServiceUserName, EncryptedServicePassword, False)
                        Dim Packet2 As BrilaRel.Response_GetVersion_6 = ProtoBuf.Serializer.Deserialize(Of  _
                                                                BrilaRel.Response_GetVersion_6)(New  _
                                                                    IO.MemoryStream(ReceivedBytes))


                        ' A reply below 1 counts the same as a failed call and sends control to
                        ' the older GetVersion command.
                        If Packet2.OASVersion < 1 Then
                            TryAgain = True
                        Else
                            m_OPCSystemsVersion = Packet2.OASVersion

                        End If
                    Catch
                        TryAgain = True
                    End Try

                    If TryAgain Then
                        Try
                            ' The older protocol returns the version as the first element of the
                            ' decoded object array.
                            Dim Receive() As Object = ClassByteConvert.FromByte(mOPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {1, "GetVersion", New Object() {1}})))
                            m_OPCSystemsVersion = CInt(Receive(0))
                        Catch ex As Exception

                            ' Only a preferred-network connection gets a second attempt on the
                            ' backup port; for other types the version stays 0 and the check below
                            ' fails.
                            If mConnectionType = 1 Then
                                'Try 2nd Time for Preferred Network Only
                                Dim mClientGUID = System.Guid.NewGuid.ToString
                                Dim mPreferredNetworkHasServiceRunning As Boolean = False
                                Dim mDestinationTCPPortNumber As Integer = 58724 'Default OAS Port used

                                Dim mComputerName As String = NodeName

                                ' Strips up to two colon suffixes: "server:1:2" becomes "server:1"
                                ' and then "server".
                                Dim PortInput As Integer = NodeName.LastIndexOf(":")
                                If PortInput > -1 Then
                                    mComputerName = NodeName.Remove(PortInput)
                                    PortInput = mComputerName.LastIndexOf(":")
                                    If PortInput > -1 Then
                                        mComputerName = mComputerName.Remove(PortInput)

                                    End If
                                End If

                                ' This check passes ClientBackupPortNumber as the client port and
                                ' True for the fourth flag; only a result of 2 leads to a new
                                ' connection.
                                mConnectionType = OASNetwork.CheckPreferredNetwork(mComputerName, ClientBackupPortNumber, mDestinationTCPPortNumber, mClientGUID, True, mPreferredNetworkHasServiceRunning)

                                If mConnectionType = 2 Then 'Preferred network ON BACKUP PORT
                                    Dim mOASTCP As New BrilaRel.OASTCP.OASTCPClient
                                    mOASTCP.Connect(mComputerName, ClientBackupPortNumber)
                                    mOPCWCF = mOASTCP
                                    Dim stream0 As New IO.MemoryStream
                                    Dim Packet0 As Integer = 6
                                    ProtoBuf.Serializer.Serialize(Of  _
                                                        Integer)(stream0, _
                                                                  Packet0)
                                    Dim SendBytes As Byte() = stream0.ToArray()

                                    Dim stream1 As New IO.MemoryStream
                                    Dim Packet1 As New BrilaRel.OASPacket
                                    Packet1.Version = 1
                                    Packet1.CommandNumber = 300
                                    Packet1.DataAsBytes = SendBytes
                                    ProtoBuf.Serializer.Serialize(Of  _
                                                                    BrilaRel.OASPacket)(stream1, _
                                                                                           Packet1)
                                    Dim PacketBytes As Byte() = stream1.ToArray()

                                    Dim ReceivedBytes() As Byte = mOPCWCF.SecureBrilaRel(PacketBytes, ServiceUserName, EncryptedServicePassword, False)
                                    Dim Packet2 As BrilaRel.Response_GetVersion_6 = ProtoBuf.Serializer.Deserialize(Of  _
                                                                            BrilaRel.Response_GetVersion_6)(New  _
                                                                                IO.MemoryStream(ReceivedBytes))

                                    If Packet2.OASVersion < 1 Then
                                        TryAgain = True
                                    Else
                                        m_OPCSystemsVersion = Packet2.OASVersion

                                    End If

                                End If

                            End If

                        End Try

                    End If

                    ' Any path that ended without a version of 1 or more discards the connection,
                    ' so a half-built client is never kept.
                    If m_OPCSystemsVersion < 1 Then
                        m_OPCSystemsVersion = 0
                        mOPCWCF = Nothing
                        Return False
                    End If

                Catch ex As Exception
                    ' Connection or parsing failures anywhere in the attempt leave no connection
                    ' and version 0.
                    m_OPCSystemsVersion = 0
                    mOPCWCF = Nothing
                    Return False
                End Try

            Catch ex As Exception
                m_OPCSystemsVersion = 0
                Return False
            End Try

            Return True
        Catch ex As Exception
            ' Only this outer handler logs; failures caught by the inner handlers return False
            ' silently.
            If m_LogErrors Then LogError("ClassRemoteSCADAHostServer: GetZalreZo: Main Exception: " & ex.Message)
            Return False
        End Try

    End Function

    Private Function localGetClientConnection(ByVal NetworkNode As String, Optional ByVal timeout As Object = Nothing) As BrilaRel.IOPCWCF
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a fixed string for index 1 or 2, and an empty string for any other index.
    ''' </summary>
    Private Function GetKeyPart(ByVal Index As Integer) As String
        Select Case Index
            Case 1
                Return "KEY_PART_1_PLACEHOLDER"
            Case 2
                Return "KEY_PART_2_PLACEHOLDER"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Writes a version tag first so the deserializing constructor can branch on it. Only the
    ''' enable flag, server node name and hosting name are persisted; the connection, version and
    ''' ReadyToEnable are not.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        Try
            Dim VersionNumber As Integer = 1
            info.AddValue("VersionNumber", VersionNumber)

            'Version = 1
            info.AddValue("EnableHosting", m_EnableHosting)
            info.AddValue("ServerNodeName", m_ServerNodeName)
            info.AddValue("RemoteSCADAHostingName", m_RemoteSCADAHostingName)


        Catch ex As Exception
            If m_LogErrors Then LogError("ClassRemoteSCADAHostServer: GetObjectData: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the same keys that GetObjectData writes; a missing key throws, which is logged and
    ''' leaves the defaults in place. The machine-name default from the other constructor does not
    ''' run here.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Try
            Dim VersionNumber As Integer = info.GetInt32("VersionNumber")

            If VersionNumber >= 1 Then
                m_EnableHosting = info.GetBoolean("EnableHosting")
                m_ServerNodeName = info.GetString("ServerNodeName")
                m_RemoteSCADAHostingName = info.GetString("RemoteSCADAHostingName")
            End If

            ' A restored enabled state arms the timer straight away, because the EnableHosting
            ' setter is not called during deserialization.
            If m_EnableHosting Then
                If ProcessValuesTimerIsEnabled = False Then
                    ProcessValuesTimerIsEnabled = True
                    ProcessValuesTimer.Change(ClientPacketRate, ClientPacketRate)
                End If
            End If
        Catch ex As Exception
            If m_LogErrors Then LogError("ClassRemoteSCADAHostServer: New: Main Exception: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Disarms the timer without disposing it and without changing m_EnableHosting or
    ''' ProcessValuesTimerIsEnabled.
    ''' </summary>
    Friend Sub Kill()
        ProcessValuesTimer.Change(-1, -1)
    End Sub

End Class

''' <summary>
''' Plain holder that pairs a client node name and GUID with the bytes to send and the ForceOld
''' choice.
''' </summary>
Public Class ClassRemoteSCADASend
    Friend ClientNodeName As String
    Friend GUIDFromClientNode As String
    Friend SendBytes As Byte()
    ''' <summary>
    ''' Defaults to False but is always overwritten by the constructor.
    ''' </summary>
    Friend ForceOld As Boolean = False

    Public Sub New(ByVal NewClientNodeName As String, ByVal NewGUIDFromClientNode As String, ByVal NewSendBytes() As Byte, ByVal NewForceOld As Boolean)
        ClientNodeName = NewClientNodeName
        GUIDFromClientNode = NewGUIDFromClientNode
        SendBytes = NewSendBytes
        ForceOld = NewForceOld
    End Sub


End Class
