' Connects to a node, either in process for "localhost" or over a TCP client for a remote address,
' optionally routing requests through to a named remote SCADA hosting target, and browses that
' target's hosting nodes, group names, tag names and tag properties. The constructor stores the
' node and hosting name and runs GetZalreZo, which fills m_WCFVersion (the directly connected
' node), m_OPCSystemsVersion (the target) and, for remote nodes, m_OPCWCF. Each browse method
' reruns GetZalreZo while the target version is below 1. It then picks a protobuf packet path
' (version 300 or above, remote node, UseProtobuf), a routed object-array path when a hosting name
' is set, or a plain object-array path. Most failure paths clear the connection and both versions
' to zero, so the next call detects the version again from scratch.
Imports BrilaRel
Imports ZalreZo.ClassByteConvert

Public Class ClassNetworkNodeBrowse
    ''' <summary>
    ''' Node address, which may end in ":port". The exact text "localhost" selects in-process calls
    ''' instead of m_OPCWCF throughout the class.
    ''' </summary>
    Friend m_NetworkNode As String
    ''' <summary>
    ''' An empty value sends requests to the node itself. Any other value routes each request to
    ''' this hosting name, either as OASPacket Version 2 with LDCMode 1 and LDCHost set, or as an
    ''' object array led by 2, 1 and the name.
    ''' </summary>
    Friend m_RemoteSCADAHostingName As String
    Private m_InProcessCheckVersion As Boolean = False
    ''' <summary>
    ''' TCP client connection, assigned only for remote nodes. It stays Nothing on localhost and is
    ''' set back to Nothing by most failure paths.
    ''' </summary>
    Private m_OPCWCF As IOPCWCF
    ''' <summary>
    ''' Version of the target that requests are answered by. 0 means not yet known, and browse
    ''' methods then retry detection. The thresholds 128, 272, 300 and 311 choose which request
    ''' format is sent.
    ''' </summary>
    Private m_OPCSystemsVersion As Integer = 0
    ''' <summary>
    ''' Version reported by the directly connected node. A value below 1 makes GetZalreZo open a new
    ''' connection before asking for versions.
    ''' </summary>
    Private m_WCFVersion As Integer = 0
    ''' <summary>
    ''' Returns the target version found by detection; 0 when detection has not succeeded.
    ''' </summary>
    Public ReadOnly Property VersionNumber As Integer
        Get
            Return m_OPCSystemsVersion
        End Get
    End Property
    Public Sub New(NetworkNodeAndRemoteSCADAHostingName As String, ByVal NetworkNode As String, ByVal RemoteSCADAHostingName As String)
        ' An empty node becomes "localhost", so every later "localhost" comparison treats it as
        ' the in-process case.
        If NetworkNode = "" Then NetworkNode = "localhost"
        m_NetworkNode = NetworkNode
        m_RemoteSCADAHostingName = RemoteSCADAHostingName
        ' The Boolean result is discarded. On failure m_OPCSystemsVersion stays 0, and each browse
        ' method calls this again on its next use.
        GetZalreZo()
    End Sub
    ''' <summary>
    ''' Detects versions, and for remote nodes opens m_OPCWCF. Returns True at once through the
    ''' final success log when the target version is already 1 or more. Each catch logs when
    ''' networking logging is on and returns False.
    ''' </summary>
    Private Function GetZalreZo() As Boolean
        ' Result of CheckPreferredNetwork: 1 connects on the parsed port and 2 on
        ' ClientBackupPortNumber; any other value leaves m_OPCWCF unset. Kept after the connection
        ' step so the version fallback below knows whether the primary route was used.
        Dim PreferredFound As Integer
        Try
            If m_OPCSystemsVersion < 1 Then
                ' Local node with no hosting name: both versions come from the local OASVersion,
                ' and no request is made.
                If m_NetworkNode = "localhost" And m_RemoteSCADAHostingName = "" Then
                    m_WCFVersion = OASVersion.VersionNumber
                    m_OPCSystemsVersion = OASVersion.VersionNumber
                    Return True
                End If
                ' Local node with a hosting name: only the hosting target is asked for its
                ' version, through the in-process SecureWCFOPCSystems routed call.
                If m_NetworkNode = "localhost" Then
                    m_WCFVersion = OASVersion.VersionNumber
                    Dim ReturnedParameters As Object()
                    ReturnedParameters = ClassByteConvert.FromByte(ZalreZo.OASNetwork.SecureWCFOPCSystems(ToByte(New Object() {2, 1,
                    m_RemoteSCADAHostingName, "", "GetVersion", New Object() {1}}), False, False, False, "", "", ""))
                    Try
                        ' A null result, a missing element or a non-numeric first element lands in
                        ' the catch, which leaves the version at 0 and returns False.
                        m_OPCSystemsVersion = CInt(ReturnedParameters(0))
                    Catch ex As Exception
                        If OASLogs.m_LogTransactionsNetworking Then OASLogs.LogCustomString(
                        "NetworkNodeBrowse_" & m_NetworkNode & ".RemoteSCADAHosting." & m_RemoteSCADAHostingName, "**** GetZalreZo Exception: " & ex.Message)
                        m_OPCSystemsVersion = 0
                        Return False
                    End Try
                    ' Leaves the outer Try so control reaches the success log and returns True,
                    ' skipping the remote connection steps.
                    Exit Try
                End If
                Try
                    ' Connects only when no node version is held yet. A failure in the hosting
                    ' step below keeps m_WCFVersion and m_OPCWCF, so a retry reuses that
                    ' connection.
                    If m_WCFVersion < 1 Then
                        Dim timeout As System.TimeSpan = New System.TimeSpan(1, 0, 0)
                        Dim remoteAddressString As String = m_NetworkNode
                        Try
                            ' A new GUID is passed to CheckPreferredNetwork on each connection
                            ' attempt.
                            Dim ClientGUID As String = System.Guid.NewGuid.ToString
                            Dim ClientBackupFound As Boolean = False
                            Dim Port As Integer = ClientTCPPortNumber
                            ' Default backup port, replaced when the address carries an explicit
                            ' port.
                            Dim ClientBackupPort As Integer = 58724
                            Dim Node As String = remoteAddressString
                            ' Splits at the last colon. For example "server1:58725" gives Node
                            ' "server1" with Port and ClientBackupPort both 58725. With a
                            ' non-numeric suffix the conversion error is swallowed: the node is
                            ' still cut at the colon and the default ports are kept.
                            Dim Pos As Integer = remoteAddressString.LastIndexOf(":")
                            If Pos > -1 Then
                                Dim PortString = remoteAddressString.Remove(0, Pos + 1)
                                Node = remoteAddressString.Remove(Pos)
                                Try
                                    Port = Convert.ToInt32(PortString)
                                    ClientBackupPort = Port
                                Catch
                                End Try
                            End If
                            ' When CheckPreferredNetwork reports a client backup through the ByRef
                            ' flag, the method returns False without connecting.
                            PreferredFound = OASNetwork.CheckPreferredNetwork(Node, Port, ClientBackupPort, ClientGUID, False, ClientBackupFound)
                            If ClientBackupFound = True Then
                                Return False
                            End If
                            Select Case PreferredFound
                                Case (1)
                                    Dim ClientTCPBinding As New BrilaRel.OASTCP.OASTCPClient
                                    ClientTCPBinding.Connect(Node, Port)
                                    m_OPCWCF = ClientTCPBinding
                                Case (2)
                                    Dim ClientTCPBinding As New BrilaRel.OASTCP.OASTCPClient
                                    ClientTCPBinding.Connect(Node, ClientBackupPortNumber)
                                    m_OPCWCF = ClientTCPBinding
                                Case (3)
                            End Select
                        Catch ex As Exception
                            Return False
                        End Try
                        ' Reached with Nothing when PreferredFound was 3 or any value other than 1
                        ' or 2, so no connection was made.
                        If m_OPCWCF Is Nothing Then
                            Return False
                        End If
                    End If
                    ' Set when the protobuf version request throws or reports a version below 1.
                    ' The object-array GetVersion request is then tried.
                    Dim ChangeToProtobuf As Boolean = False
                    Try
                        Dim ms As New IO.MemoryStream
                        ' The payload is the command number 6 serialized alone. It travels inside
                        ' an OASPacket with CommandNumber 300, and the reply is read as
                        ' Response_GetVersion_6.
                        Dim LCD_COMMAND_Get_Version As Integer = 6
                        ProtoBuf.Serializer.Serialize(ms, LCD_COMMAND_Get_Version)
                        Dim b() As Byte
                        b = ms.ToArray
                        Dim OASms As New IO.MemoryStream
                        Dim OASPacket As New OASPacket With {.Version = 1, .CommandNumber = 300, .DataAsBytes = b}
                        ProtoBuf.Serializer.Serialize(OASms, OASPacket)
                        Dim OASbytes() As Byte = OASms.ToArray
                        ' Sent with the service account credentials and False, so it is not routed
                        ' to a hosting target; this asks the node itself.
                        Dim returnbytes() As Byte = m_OPCWCF.SecureBrilaRel(OASbytes, ServiceUserName, EncryptedServicePassword, False)
                        Dim RetParameter As Response_GetVersion_6 = ProtoBuf.Serializer.Deserialize(Of Response_GetVersion_6)(New IO.MemoryStream(returnbytes))
                        If RetParameter.OASVersion < 1 Then
                            ChangeToProtobuf = True
                        Else
                            m_WCFVersion = RetParameter.OASVersion
                        End If
                    Catch
                        ChangeToProtobuf = True
                    End Try
                    If ChangeToProtobuf Then
                        Try
                            ' Object-array fallback: {1, "GetVersion", {1}}, and the first
                            ' returned element is the node version.
                            Dim ReturnedParameters As Object() = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ToByte(New Object() {1, "GetVersion", New Object() {1}})))
                            m_WCFVersion = CInt(ReturnedParameters(0))
                        Catch ex As Exception
                            ' Only when the first connection used the primary route. It asks
                            ' CheckPreferredNetwork again with the backup port and True. If that
                            ' answers 2, it reconnects on ClientBackupPortNumber and repeats the
                            ' protobuf version request. Here an explicit port in the address sets
                            ' only ClientBackupPort. Errors thrown in this block reach the outer
                            ' catch, which clears everything.
                            If PreferredFound = 1 Then
                                Dim remoteAddressString As String = m_NetworkNode
                                Dim ClientGUID As String = System.Guid.NewGuid.ToString
                                Dim ClientBackupFound As Boolean = False
                                Dim Port As Integer = ClientTCPPortNumber
                                Dim ClientBackupPort As Integer = 58724
                                Dim Node As String = remoteAddressString
                                Dim Pos As Integer = remoteAddressString.LastIndexOf(":")
                                If Pos > -1 Then
                                    Dim PortString = remoteAddressString.Remove(0, Pos + 1)
                                    Node = remoteAddressString.Remove(Pos)
                                    Try
                                        ClientBackupPort = Convert.ToInt32(PortString)
                                    Catch ex2 As Exception
                                    End Try
                                End If
                                PreferredFound = OASNetwork.CheckPreferredNetwork(Node, ClientBackupPortNumber, ClientBackupPort, ClientGUID, True, ClientBackupFound)
                                If PreferredFound = 2 Then
                                    Dim ClientTCPBinding As New BrilaRel.OASTCP.OASTCPClient
                                    ClientTCPBinding.Connect(Node, ClientBackupPortNumber)
                                    m_OPCWCF = ClientTCPBinding
                                    Dim ms As New IO.MemoryStream
                                    Dim LCD_COMMAND_Get_Version As Integer = 6
                                    ProtoBuf.Serializer.Serialize(ms, LCD_COMMAND_Get_Version)
                                    Dim b() As Byte
                                    b = ms.ToArray
                                    Dim OASms As New IO.MemoryStream
                                    Dim OASPacket As New OASPacket With {.Version = 1, .CommandNumber = 300, .DataAsBytes = b}
                                    ProtoBuf.Serializer.Serialize(OASms, OASPacket)
                                    Dim OASbytes() As Byte = OASms.ToArray
                                    Dim returnbytes() As Byte = m_OPCWCF.SecureBrilaRel(OASbytes, ServiceUserName, EncryptedServicePassword, False)
                                    Dim RetParameter As Response_GetVersion_6 = ProtoBuf.Serializer.Deserialize(Of Response_GetVersion_6)(New IO.MemoryStream(returnbytes))
                                    If RetParameter.OASVersion < 1 Then
                                        ChangeToProtobuf = True
                                    Else
                                        m_WCFVersion = RetParameter.OASVersion
                                    End If
                                End If
                            End If
                        End Try
                    End If
                    ' Cleared because the hosting step below reuses the flag for its own fallback
                    ' decision.
                    ChangeToProtobuf = False
                    ' Without a hosting name the node is the target, so both versions are equal.
                    If m_RemoteSCADAHostingName = "" Then
                        m_OPCSystemsVersion = m_WCFVersion
                    Else
                        Try
                            ' The hosting target is asked only when the node is at version 300 or
                            ' above and the connection uses protobuf. Otherwise
                            ' m_OPCSystemsVersion keeps its value, 0 on this path, and the success
                            ' return is still reached, so browse methods return empty results and
                            ' retry detection.
                            If m_WCFVersion >= 300 Then
                                If m_OPCWCF.UseProtobuf Then
                                    Try
                                        Dim LCD_COMMAND_Get_Version As Integer = 6
                                        Dim ms As New IO.MemoryStream
                                        ProtoBuf.Serializer.Serialize(ms, LCD_COMMAND_Get_Version)
                                        Dim b() As Byte
                                        b = ms.ToArray
                                        Dim OASms As New IO.MemoryStream
                                        ' Same version request as above, but with Version 2,
                                        ' LDCMode 1 and LDCHost so the node forwards it to the
                                        ' hosting target; SecureBrilaRel is told it is routed.
                                        Dim OASPacket As New OASPacket With {.Version = 2, .LDCMode = 1, .LDCHost = m_RemoteSCADAHostingName, .CommandNumber = 300, .DataAsBytes = b}
                                        ProtoBuf.Serializer.Serialize(OASms, OASPacket)
                                        Dim OASbytes() As Byte = OASms.ToArray
                                        Dim returnbytes() As Byte = m_OPCWCF.SecureBrilaRel(OASbytes, ServiceUserName, EncryptedServicePassword, m_RemoteSCADAHostingName <> "")
                                        Dim RetParameter As Response_GetVersion_6 = ProtoBuf.Serializer.Deserialize(Of Response_GetVersion_6)(New IO.MemoryStream(returnbytes))
                                        If RetParameter.OASVersion < 1 Then
                                            ChangeToProtobuf = True
                                        Else
                                            m_OPCSystemsVersion = RetParameter.OASVersion
                                        End If
                                    Catch ex As Exception
                                        ChangeToProtobuf = True
                                    End Try
                                    If ChangeToProtobuf Then
                                        ' Routed object-array fallback: {2, 1, hosting name, "",
                                        ' "GetVersion", {1}}. Its first element becomes the target
                                        ' version.
                                        Dim ReturnedParameters As Object() = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ToByte(New Object() {2, 1, m_RemoteSCADAHostingName,
                                                                                                                                         "", "GetVersion", New Object() {1}})))
                                        m_OPCSystemsVersion = CInt(ReturnedParameters(0))
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            If OASLogs.m_LogTransactionsNetworking Then OASLogs.LogCustomString(
                            "NetworkNodeBrowse_" & m_NetworkNode & ".RemoteSCADAHosting." & m_RemoteSCADAHostingName, "**** GetZalreZo Exception: " & ex.Message)
                            m_OPCSystemsVersion = 0
                            Return False
                        End Try
                    End If
                Catch ex As Exception
                    If OASLogs.m_LogTransactionsNetworking Then OASLogs.LogCustomString(
                    "NetworkNodeBrowse_" & m_NetworkNode & ".RemoteSCADAHosting." & m_RemoteSCADAHostingName, "**** GetZalreZo Exception: " & ex.Message)
                    m_OPCWCF = Nothing
                    m_OPCSystemsVersion = 0
                    m_WCFVersion = 0
                    Return False
                End Try
            End If
        Catch ex As Exception
            If OASLogs.m_LogTransactionsNetworking Then OASLogs.LogCustomString(
            "NetworkNodeBrowse_" & m_NetworkNode & ".RemoteSCADAHosting." & m_RemoteSCADAHostingName, "**** GetZalreZo Exception: " & ex.Message)
            m_OPCWCF = Nothing
            m_OPCSystemsVersion = 0
            m_WCFVersion = 0
            Return False
        End Try
        ' Also reached when the target version was already known on entry, so a skipped detection
        ' still logs success.
        If OASLogs.m_LogTransactionsNetworking Then OASLogs.LogCustomString(
        "NetworkNodeBrowse_" & m_NetworkNode & ".RemoteSCADAHosting." & m_RemoteSCADAHostingName, "GetZalreZo Success")
        Return True
    End Function
    ''' <summary>
    ''' Returns the names of hosting targets connected to the node itself; the stored hosting name
    ''' is not used. Returns an empty array when detection fails, the server answers without
    ''' "Success", or any exception occurs.
    ''' </summary>
    Public Function RemoteSCADAHostingNodes(ByVal UserName As String,
                                      ByVal EncryptedPassword As String) As String()
        If m_OPCSystemsVersion < 1 Then
            GetZalreZo()
        End If
        If m_OPCSystemsVersion < 1 Then
            Return {}
        End If
        Try
            Dim ReturnedParameters() As Object
            ' On localhost m_OPCWCF is Nothing. The False comparison before AndAlso keeps
            ' UseProtobuf from being read.
            If m_OPCSystemsVersion >= 300 And m_NetworkNode <> "localhost" AndAlso m_OPCWCF.UseProtobuf Then
                Dim ms0 As New IO.MemoryStream
                Dim ver0 As New Ver_User_Pass With {.Version = 1, .UserName = UserName, .EncryptedPassword = EncryptedPassword}
                If m_OPCSystemsVersion < 311 Then
                    ver0.UserName = UserName : ver0.EncryptedPassword = EncryptedPassword
                End If
                ProtoBuf.Serializer.Serialize(ms0, ver0)
                Dim b0() As Byte = ms0.ToArray
                Dim OASms As New IO.MemoryStream
                ' Command 27 carries a Ver_User_Pass payload with the caller's credentials, sent
                ' unrouted.
                Dim OASPacket As New OASPacket With {.Version = 1, .CommandNumber = 27, .DataAsBytes = b0}
                ProtoBuf.Serializer.Serialize(OASms, OASPacket)
                Dim OASbytes() As Byte = OASms.ToArray
                Dim returnbytes() As Byte = m_OPCWCF.SecureBrilaRel(OASbytes, UserName, EncryptedPassword, False)
                Dim RetParameters As Connected_Nodes = ProtoBuf.Serializer.Deserialize(Of Connected_Nodes)(New IO.MemoryStream(returnbytes))
                ' Puts the protobuf reply into the same {result, names} shape the object-array
                ' calls return. A null Nodes list becomes an empty array, so the shared check
                ' below handles both.
                ReturnedParameters = {RetParameters.Result, If(RetParameters.Nodes Is Nothing, New String() {}, RetParameters.Nodes)}
            Else
                ' The in-process call takes the object array directly, with no byte conversion.
                If m_NetworkNode = "localhost" Then
                    ReturnedParameters = OASNetwork.SecureLocalOPCSystems(
                       New Object() {1, "SecureGetOPCSystemsObject", New Object() {1, UserName, EncryptedPassword, "RemoteSCADAHostingNodesConnected"}})
                Else
                    Try
                        ReturnedParameters = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {
                                            1, "SecureGetOPCSystemsObject", New Object() {1, UserName, EncryptedPassword, "RemoteSCADAHostingNodesConnected"}})))
                    Catch ex As Exception
                        m_OPCWCF = Nothing
                        m_OPCSystemsVersion = 0
                        m_WCFVersion = 0
                        Return {}
                    End Try
                End If
            End If
            If ReturnedParameters Is Nothing Then
                Return {}
            End If
            ' The second element must be a String array; a wrong type throws into the catch, which
            ' returns empty without clearing state.
            If CStr(ReturnedParameters(0)) = "Success" Then
                Return CType(ReturnedParameters(1), String())
            Else
                Return {}
            End If
        Catch ex As Exception
            Return {}
        End Try
    End Function
    ''' <summary>
    ''' Returns the group names under ReferenceGroup, browsed as "OPCUA". Returns an empty array on
    ''' any failure, and clears the connection and versions when no reply is obtained or an
    ''' exception occurs.
    ''' </summary>
    Public Function GetGroupNames(ByVal ReferenceGroup As String,
                   ByVal UserName As String, ByVal EncryptedPassword As String) As String()
        Dim ReturnedParameters As Object() = Nothing
        If m_OPCSystemsVersion < 1 Then
            GetZalreZo()
        End If
        If m_OPCSystemsVersion < 1 Then
            Return {}
        End If
        Try
            ' A target below version 128 skips every request. ReturnedParameters stays Nothing, so
            ' the check below clears state and returns empty. For example, version 100 gives an
            ' empty result and a fresh detection on the next call.
            If m_OPCSystemsVersion >= 128 Then
                If m_OPCSystemsVersion >= 300 And m_NetworkNode <> "localhost" AndAlso m_OPCWCF.UseProtobuf Then
                    Dim ms As New IO.MemoryStream
                    Dim Get_Group_Names As New Get_Group_Names With {.Version = 1}
                    ' Credential rule for protobuf payloads: below version 311 the caller's name
                    ' and password go in the payload. From 311 with a hosting name, the user name
                    ' is empty and the password field holds ComputeABAsString of both. From 311
                    ' without a hosting name, credentials travel only as SecureBrilaRel arguments.
                    If m_OPCSystemsVersion < 311 Then
                        Get_Group_Names.UserName = UserName
                        Get_Group_Names.EncryptedPassword = EncryptedPassword
                    Else
                        If m_RemoteSCADAHostingName <> "" Then
                            Get_Group_Names.UserName = ""
                            Get_Group_Names.EncryptedPassword = ABFunctions.ComputeABAsString(UserName, EncryptedPassword)
                        End If
                    End If
                    Get_Group_Names.ReferenceGroup = ReferenceGroup
                    Get_Group_Names.BrowseType = "OPCUA"
                    ProtoBuf.Serializer.Serialize(ms, Get_Group_Names)
                    Dim b() As Byte = ms.ToArray
                    Dim OASms As New IO.MemoryStream
                    Dim OASPacket As New OASPacket
                    ' Routing fields as in version detection: Version 2, LDCMode 1 and LDCHost
                    ' when a hosting name is set, otherwise a plain Version 1 packet.
                    If m_RemoteSCADAHostingName <> "" Then
                        OASPacket.Version = 2
                        OASPacket.LDCMode = 1
                        OASPacket.LDCHost = m_RemoteSCADAHostingName
                    Else
                        OASPacket.Version = 1
                    End If
                    ' Command 76 returns a string array whose first element is the result status
                    ' and whose later elements are the names.
                    OASPacket.CommandNumber = 76
                    OASPacket.DataAsBytes = b
                    ProtoBuf.Serializer.Serialize(OASms, OASPacket)
                    Dim OASbytes() As Byte = OASms.ToArray
                    Dim returnbytes() As Byte = m_OPCWCF.SecureBrilaRel(OASbytes, UserName, EncryptedPassword, m_RemoteSCADAHostingName <> "")
                    Dim Strings() As String = ProtoBuf.Serializer.Deserialize(Of String())(New IO.MemoryStream(returnbytes))
                    ' Copies into an Object array so the shared status check below serves every
                    ' path. An empty reply gives a zero-length array, and reading element 0 below
                    ' then throws into the catch.
                    ReDim ReturnedParameters(0 To Strings.Length - 1)
                    Strings.CopyTo(ReturnedParameters, 0)
                ElseIf m_RemoteSCADAHostingName <> "" Then
                    If m_NetworkNode = "localhost" Then
                        ReturnedParameters = ClassByteConvert.FromByte(OASNetwork.SecureWCFOPCSystems(ToByte(New Object() {2, 1,
                               m_RemoteSCADAHostingName, "", "SecureGetGroupNames", New Object() {2, UserName, EncryptedPassword, ReferenceGroup, "OPCUA"}}),
                               False, False, False, "", "", ""))
                    Else
                        ReturnedParameters = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ToByte(New Object() {2, 1,
                               m_RemoteSCADAHostingName, "", "SecureGetGroupNames", New Object() {2, UserName, EncryptedPassword, ReferenceGroup, "OPCUA"}})))
                    End If
                Else
                    ' Unrouted request with leading 1. The in-process call needs no byte
                    ' conversion.
                    If m_NetworkNode = "localhost" Then
                        ReturnedParameters = OASNetwork.SecureLocalOPCSystems(New Object() {1, "SecureGetGroupNames",
                               New Object() {2, UserName, EncryptedPassword, ReferenceGroup, "OPCUA"}})
                    Else
                        ReturnedParameters = ClassByteConvert.FromByte(
                                  m_OPCWCF.SecureOPCSystems(ToByte(New Object() {1, "SecureGetGroupNames",
                               New Object() {2, UserName, EncryptedPassword, ReferenceGroup, "OPCUA"}})))
                    End If
                End If
            End If
            If ReturnedParameters Is Nothing Then
                m_OPCWCF = Nothing
                m_OPCSystemsVersion = 0
                m_WCFVersion = 0
                Return {}
            End If
            ' Drops the status element. For example {"Success", "A", "B"} has length 3, so
            ' strArray has upper bound 1 and holds {"A", "B"}. A lone {"Success"} gives upper
            ' bound -1, an empty array.
            If CStr(ReturnedParameters(0)) = "Success" Then
                Dim i As Integer
                Dim strArray(ReturnedParameters.GetLength(0) - 2) As String
                For i = 1 To ReturnedParameters.GetLength(0) - 1
                    strArray(i - 1) = CStr(ReturnedParameters(i))
                Next
                Return strArray
            Else
                Return {}
            End If
        Catch ex As Exception
            m_OPCWCF = Nothing
            m_OPCSystemsVersion = 0
            m_WCFVersion = 0
            Return {}
        End Try
    End Function
    ''' <summary>
    ''' Same transport selection, credential rule and result handling as GetGroupNames, but for tag
    ''' names under ReferenceGroup.
    ''' </summary>
    Public Function GetTagNames(ByVal ReferenceGroup As String,
                   ByVal UserName As String, ByVal EncryptedPassword As String) As String()
        Dim ReturnedParameters As Object() = Nothing
        If m_OPCSystemsVersion < 1 Then
            GetZalreZo()
        End If
        If m_OPCSystemsVersion < 1 Then
            Return {}
        End If
        Try
            If m_OPCSystemsVersion >= 128 Then
                If m_OPCSystemsVersion >= 300 And m_NetworkNode <> "localhost" AndAlso m_OPCWCF.UseProtobuf Then
                    Dim ms As New IO.MemoryStream
                    ' Payload version 3 with GetAllTagNames False, sent as command 48, so only the
                    ' tags of the given group are listed.
                    Dim Get_Tags_Names As New Get_Tag_Names With {.Version = 3}
                    If m_OPCSystemsVersion < 311 Then
                        Get_Tags_Names.UserName = UserName
                        Get_Tags_Names.EncryptedPassword = EncryptedPassword
                    Else
                        If m_RemoteSCADAHostingName <> "" Then
                            Get_Tags_Names.UserName = ""
                            Get_Tags_Names.EncryptedPassword = ABFunctions.ComputeABAsString(UserName, EncryptedPassword)
                        End If
                    End If
                    Get_Tags_Names.ReferenceGroup = ReferenceGroup
                    Get_Tags_Names.GetAllTagNames = False
                    Get_Tags_Names.BrowseType = "OPCUA"
                    ProtoBuf.Serializer.Serialize(ms, Get_Tags_Names)
                    Dim b() As Byte = ms.ToArray
                    Dim OASms As New IO.MemoryStream
                    Dim OASPacket As New OASPacket
                    If m_RemoteSCADAHostingName <> "" Then
                        OASPacket.Version = 2
                        OASPacket.LDCMode = 1
                        OASPacket.LDCHost = m_RemoteSCADAHostingName
                    Else
                        OASPacket.Version = 1
                    End If
                    OASPacket.CommandNumber = 48
                    OASPacket.DataAsBytes = b
                    ProtoBuf.Serializer.Serialize(OASms, OASPacket)
                    Dim OASbytes() As Byte = OASms.ToArray
                    Dim returnbytes() As Byte = m_OPCWCF.SecureBrilaRel(OASbytes, UserName, EncryptedPassword, m_RemoteSCADAHostingName <> "")
                    Dim Strings() As String = ProtoBuf.Serializer.Deserialize(Of String())(New IO.MemoryStream(returnbytes))
                    ReDim ReturnedParameters(0 To Strings.Length - 1)
                    Strings.CopyTo(ReturnedParameters, 0)
                ElseIf m_RemoteSCADAHostingName <> "" Then
                    ' Five slots for the older parameter form. From target version 272 it is
                    ' replaced by a six-element version-3 form that adds False before "OPCUA".
                    Dim TagParameters(4) As Object
                    If m_OPCSystemsVersion >= 272 Then
                        TagParameters = New Object() {3, UserName, EncryptedPassword, ReferenceGroup, False, "OPCUA"}
                    Else
                        TagParameters(0) = 2
                        TagParameters(1) = UserName
                        TagParameters(2) = EncryptedPassword
                        TagParameters(3) = ReferenceGroup
                        TagParameters(4) = "OPCUA"
                    End If
                    If m_NetworkNode = "localhost" Then
                        ReturnedParameters = ClassByteConvert.FromByte(OASNetwork.SecureWCFOPCSystems(ToByte(New Object() {2, 1,
                                m_RemoteSCADAHostingName, "", "SecureGetTagNames", TagParameters}), False, False, False, "", "", ""))
                    Else
                        ReturnedParameters = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ToByte(New Object() {2, 1,
                                m_RemoteSCADAHostingName, "", "SecureGetTagNames", TagParameters})))
                    End If
                Else
                    Dim TagParameters(4) As Object
                    If m_OPCSystemsVersion >= 272 Then
                        TagParameters = New Object() {3, UserName, EncryptedPassword, ReferenceGroup, False, "OPCUA"}
                    Else
                        TagParameters(0) = 2
                        TagParameters(1) = UserName
                        TagParameters(2) = EncryptedPassword
                        TagParameters(3) = ReferenceGroup
                        TagParameters(4) = "OPCUA"
                    End If
                    If m_NetworkNode = "localhost" Then
                        ' The outer array starts with 3 here, unlike the leading 1 of the other
                        ' unrouted browse calls.
                        ReturnedParameters = OASNetwork.SecureLocalOPCSystems(New Object() {3, "SecureGetTagNames", TagParameters})
                    Else
                        ReturnedParameters = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ToByte(New Object() {3, "SecureGetTagNames", TagParameters})))
                    End If
                End If
            End If
            If ReturnedParameters Is Nothing Then
                m_OPCWCF = Nothing
                m_OPCSystemsVersion = 0
                m_WCFVersion = 0
                Return {}
            End If
            ' Same status stripping as GetGroupNames: names start at element 1.
            If CStr(ReturnedParameters(0)) = "Success" Then
                Dim i As Integer
                Dim strArray(ReturnedParameters.GetLength(0) - 2) As String
                For i = 1 To ReturnedParameters.GetLength(0) - 1
                    strArray(i - 1) = CStr(ReturnedParameters(i))
                Next
                Return strArray
            Else
                Return {}
            End If
        Catch ex As Exception
            m_OPCWCF = Nothing
            m_OPCSystemsVersion = 0
            m_WCFVersion = 0
            Return {}
        End Try
    End Function
    ''' <summary>
    ''' Returns a flat Object array of tag names with their properties. Failures after the version
    ''' check return Nothing, while a failed detection returns an empty String array, so callers
    ''' must handle both.
    ''' </summary>
    Public Function GetTagNamesAndProperties(ByVal ReferenceGroup As String,
                   ByVal UserName As String, ByVal EncryptedPassword As String) As Object()
        If m_OPCSystemsVersion < 1 Then
            GetZalreZo()
        End If
        If m_OPCSystemsVersion < 1 Then
            Return New String() {}
        End If
        Try
            If m_OPCSystemsVersion >= 128 Then
                Dim ReturnedParameters As Object()
                If m_OPCSystemsVersion >= 300 And m_NetworkNode <> "localhost" AndAlso m_OPCWCF.UseProtobuf Then
                    Dim ms As New IO.MemoryStream
                    Dim Get_Tags_Properties As New Get_Tags_And_Properties With {.Version = 1}
                    If m_OPCSystemsVersion < 311 Then
                        Get_Tags_Properties.UserName = UserName
                        Get_Tags_Properties.EncryptedPassword = EncryptedPassword
                    Else
                        If m_RemoteSCADAHostingName <> "" Then
                            Get_Tags_Properties.UserName = ""
                            Get_Tags_Properties.EncryptedPassword = ABFunctions.ComputeABAsString(UserName, EncryptedPassword)
                        End If
                    End If
                    Get_Tags_Properties.ReferenceGroup = ReferenceGroup
                    Get_Tags_Properties.GetAllTagNames = False
                    ' OPCUABrowseDirect is copied into the request unchanged, on every path.
                    Get_Tags_Properties.DirectCall = OPCUABrowseDirect
                    Get_Tags_Properties.BrowseType = "OPCUA"
                    ProtoBuf.Serializer.Serialize(ms, Get_Tags_Properties)
                    Dim b() As Byte = ms.ToArray
                    Dim OASms As New IO.MemoryStream
                    Dim OASPacket As New OASPacket
                    If m_RemoteSCADAHostingName <> "" Then
                        OASPacket.Version = 2
                        OASPacket.LDCMode = 1
                        OASPacket.LDCHost = m_RemoteSCADAHostingName
                    Else
                        OASPacket.Version = 1
                    End If
                    ' Command 49; the reply is a Tags_And_Properties message.
                    OASPacket.CommandNumber = 49
                    OASPacket.DataAsBytes = b
                    ProtoBuf.Serializer.Serialize(OASms, OASPacket)
                    Dim OASbytes() As Byte = OASms.ToArray
                    Dim returnbytes() As Byte = m_OPCWCF.SecureBrilaRel(OASbytes, UserName, EncryptedPassword, m_RemoteSCADAHostingName <> "")
                    ' From version 311 on an unrouted connection, the reply is first unpacked by
                    ' ConfigUnPack, keyed by ComputeABAsString of the credentials and the
                    ' connection's BaseInstanceID. Routed replies are deserialized as received.
                    If m_OPCSystemsVersion >= 311 Then
                        If m_RemoteSCADAHostingName = "" Then
                            returnbytes = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(UserName, EncryptedPassword), m_OPCWCF.BaseInstanceID, returnbytes)
                        End If
                    End If
                    Dim TagsAndProperties As Tags_And_Properties = ProtoBuf.Serializer.Deserialize(Of Tags_And_Properties)(New IO.MemoryStream(returnbytes))
                    If TagsAndProperties.Result = "Success" Then
                        ' Eleven slots per tag, in a fixed order from name to LowRange. For
                        ' example, two tags give 22 elements: the second tag's name is at index 11
                        ' and its LowRange at index 21.
                        ReDim ReturnedParameters(0 To (TagsAndProperties.TagsAndProps.Length * 11) - 1)
                        For i As Integer = 0 To TagsAndProperties.TagsAndProps.Length - 1
                            Dim ot As Tag_And_Properties = TagsAndProperties.TagsAndProps(i)
                            ReturnedParameters(i * 11) = ot.TagName
                            ReturnedParameters(i * 11 + 1) = ot.DataType
                            ReturnedParameters(i * 11 + 2) = ot.IsTrendPoint
                            ReturnedParameters(i * 11 + 3) = ot.IsHighHighAlarmLimit
                            ReturnedParameters(i * 11 + 4) = ot.IsHighAlarmLimit
                            ReturnedParameters(i * 11 + 5) = ot.IsLowAlarmLimit
                            ReturnedParameters(i * 11 + 6) = ot.IsLowLowAlarmLimit
                            ReturnedParameters(i * 11 + 7) = ot.IsDigitalAlarmLimit
                            ReturnedParameters(i * 11 + 8) = ot.IsROCAlarmLimit
                            ReturnedParameters(i * 11 + 9) = ot.HighRange
                            ReturnedParameters(i * 11 + 10) = ot.LowRange
                        Next
                        Return ReturnedParameters
                    Else
                        ' The protobuf path returns here in every case, so the object-array code
                        ' below runs only when that path was not taken.
                        Return Nothing
                    End If
                End If
                If m_RemoteSCADAHostingName <> "" Then
                    If m_NetworkNode = "localhost" Then
                        ' Routed object-array request whose nine parameters end with False.
                        ReturnedParameters = ClassByteConvert.FromByte(OASNetwork.SecureWCFOPCSystems(ToByte(New Object() {2, 1,
                                m_RemoteSCADAHostingName, "", "SecureGetTagsAndProperties",
                                New Object() {2, UserName, EncryptedPassword, ReferenceGroup, False, 1, OPCUABrowseDirect, "OPCUA", False}}),
                                False, False, False, "", "", ""))
                    Else
                        ReturnedParameters = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ToByte(New Object() {2, 1,
                                m_RemoteSCADAHostingName, "", "SecureGetTagsAndProperties",
                                New Object() {2, UserName, EncryptedPassword, ReferenceGroup, False, 1, OPCUABrowseDirect, "OPCUA", False}})))
                    End If
                Else
                    If m_NetworkNode = "localhost" Then
                        ReturnedParameters = OASNetwork.SecureLocalOPCSystems(New Object() {1, "SecureGetTagsAndProperties",
                                New Object() {2, UserName, EncryptedPassword, ReferenceGroup, False, 1, OPCUABrowseDirect, "OPCUA", m_NetworkNode = "localhost"}})
                    Else
                        ReturnedParameters = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ToByte(New Object() {1, "SecureGetTagsAndProperties",
                                                         New Object() {2, UserName, EncryptedPassword, ReferenceGroup, False, 1, OPCUABrowseDirect, "OPCUA", m_NetworkNode = "localhost"}})))
                    End If
                End If
                If ReturnedParameters Is Nothing Then
                    Return Nothing
                End If
                If CStr(ReturnedParameters(0)) = "Success" Then
                    ' Returns the second element as it is; a wrong type throws into the catch.
                    Return CType(ReturnedParameters(1), Object())
                Else
                    Return Nothing
                End If
            End If
        Catch ex As Exception
            ' Any exception clears the connection and versions, so the next call redoes detection.
            m_OPCWCF = Nothing
            m_OPCSystemsVersion = 0
            m_WCFVersion = 0
            Return Nothing
        End Try
        ' Reached when the target version is below 128, since no request is made then.
        Return Nothing
    End Function
End Class
