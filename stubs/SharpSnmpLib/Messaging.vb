' Stands in for Lextm.SharpSnmpLib.Messaging of the Lextm.SharpSnmpLib library: SNMP v1/v2c/v3
' messages (get, get-next, get-bulk, set, response, report, v1/v2 trap, inform) with their BER
' encoding and the SNMPv3 header, USM security parameters and scope; parsing of received
' datagrams; request/response over UDP with a timeout; SNMPv3 engine discovery.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices
Imports Lextm.SharpSnmpLib.Security

Namespace Lextm.SharpSnmpLib.Messaging

    ''' <summary>msgGlobalData of an SNMPv3 message.</summary>
    Public NotInheritable Class Header
        Public Sub New(messageId As Integer32, maxMessageSize As Integer32, securityLevel As Levels)
            Me.MessageId = messageId.ToInt32()
            MaxSize = maxMessageSize.ToInt32()
            Me.SecurityLevel = securityLevel
        End Sub

        Public ReadOnly Property MessageId As Integer
        Public ReadOnly Property MaxSize As Integer
        Public ReadOnly Property SecurityLevel As Levels

        Friend Shared ReadOnly Empty As New Header(New Integer32(0), New Integer32(0), Levels.None)

        Friend Function ToBytes() As Byte()
            Return Constructed(SnmpType.Sequence, IntegerTlv(MessageId), IntegerTlv(MaxSize), Tlv(SnmpType.OctetString, {CByte(SecurityLevel)}), IntegerTlv(3))
        End Function
    End Class

    ''' <summary>USM security parameters; in a v1/v2c message UserName holds the community.</summary>
    Public NotInheritable Class SecurityParameters
        Public Sub New(engineId As OctetString, engineBoots As Integer32, engineTime As Integer32, userName As OctetString, authenticationParameters As OctetString, privacyParameters As OctetString)
            Me.EngineId = If(engineId, OctetString.Empty)
            Me.EngineBoots = If(engineBoots, New Integer32(0))
            Me.EngineTime = If(engineTime, New Integer32(0))
            Me.UserName = If(userName, OctetString.Empty)
            Me.AuthenticationParameters = If(authenticationParameters, OctetString.Empty)
            Me.PrivacyParameters = If(privacyParameters, OctetString.Empty)
        End Sub

        Public ReadOnly Property EngineId As OctetString
        Public ReadOnly Property EngineBoots As Integer32
        Public ReadOnly Property EngineTime As Integer32
        Public ReadOnly Property UserName As OctetString
        Public ReadOnly Property AuthenticationParameters As OctetString
        Public ReadOnly Property PrivacyParameters As OctetString

        Friend Shared Function Community(text As OctetString) As SecurityParameters
            Return New SecurityParameters(Nothing, Nothing, Nothing, text, Nothing, Nothing)
        End Function

        Friend Function WithAuthentication(digest As Byte()) As SecurityParameters
            Return New SecurityParameters(EngineId, EngineBoots, EngineTime, UserName, New OctetString(digest), PrivacyParameters)
        End Function

        Friend Function ToBytes() As Byte()
            Return Constructed(SnmpType.Sequence, EngineId.ToBytes(), EngineBoots.ToBytes(), EngineTime.ToBytes(), UserName.ToBytes(), AuthenticationParameters.ToBytes(), PrivacyParameters.ToBytes())
        End Function
    End Class

    ''' <summary>The scoped PDU: context engine ID, context name, PDU.</summary>
    Public NotInheritable Class Scope
        Public Sub New(contextEngineId As OctetString, contextName As OctetString, pdu As ISnmpPdu)
            Me.ContextEngineId = If(contextEngineId, OctetString.Empty)
            Me.ContextName = If(contextName, OctetString.Empty)
            Me.Pdu = pdu
        End Sub

        Public Sub New(pdu As ISnmpPdu)
            Me.New(Nothing, Nothing, pdu)
        End Sub

        Public ReadOnly Property ContextEngineId As OctetString
        Public ReadOnly Property ContextName As OctetString
        Public ReadOnly Property Pdu As ISnmpPdu

        Friend Function ToBytes() As Byte()
            Return Constructed(SnmpType.Sequence, ContextEngineId.ToBytes(), ContextName.ToBytes(), Pdu.ToBytes())
        End Function
    End Class

    Public Interface ISnmpMessage
        ReadOnly Property Version As VersionCode
        ReadOnly Property Header As Header
        ReadOnly Property Parameters As SecurityParameters
        ReadOnly Property Scope As Scope
        ReadOnly Property Privacy As IPrivacyProvider
        Function ToBytes() As Byte()
    End Interface

    ''' <summary>What every message shares: its parts and their encoding.</summary>
    Public MustInherit Class SnmpMessageBase
        Implements ISnmpMessage

        Private m_NeedAuthentication As Boolean
        ''' <summary>Where the digest sits in the datagram a parsed message came from (-1: none).</summary>
        Friend DigestOffset As Integer = -1

        Friend Sub New()
        End Sub

        Friend Sub Init(version As VersionCode, header As Header, parameters As SecurityParameters, scope As Scope, privacy As IPrivacyProvider, needAuthentication As Boolean)
            If version = VersionCode.V1 AndAlso scope.Pdu.TypeCode = SnmpType.GetBulkRequestPdu Then Throw New ArgumentException("SNMPv1 has no get-bulk.")
            _Version = version
            _Header = If(header, Messaging.Header.Empty)
            _Parameters = parameters
            _Scope = scope
            _Privacy = If(privacy, DefaultPrivacyProvider.DefaultPair)
            m_NeedAuthentication = needAuthentication
        End Sub

        ''' <summary>A v1/v2c message.</summary>
        Friend Sub InitCommunity(version As VersionCode, community As OctetString, pdu As ISnmpPdu)
            If version = VersionCode.V3 Then Throw New ArgumentException("This constructor is for SNMP v1 and v2c.")
            Init(version, Nothing, SecurityParameters.Community(community), New Scope(pdu), Nothing, False)
        End Sub

        ''' <summary>A v3 request built from the discovery report's engine ID, boots and time.</summary>
        Friend Sub InitV3Request(version As VersionCode, messageId As Integer, userName As OctetString, contextName As OctetString, pdu As ISnmpPdu, privacy As IPrivacyProvider, maxMessageSize As Integer, report As ISnmpMessage)
            If version <> VersionCode.V3 Then Throw New ArgumentException("This constructor is for SNMPv3.")
            If report Is Nothing Then Throw New ArgumentNullException(NameOf(report))
            privacy = If(privacy, DefaultPrivacyProvider.DefaultPair)
            Dim p = report.Parameters
            Init(version, New Header(New Integer32(messageId), New Integer32(maxMessageSize), privacy.ToSecurityLevel() Or Levels.Reportable),
                 New SecurityParameters(p.EngineId, p.EngineBoots, p.EngineTime, userName, privacy.AuthenticationProvider.CleanDigest, privacy.Salt),
                 New Scope(p.EngineId, contextName, pdu), privacy, True)
        End Sub

        Public ReadOnly Property Version As VersionCode Implements ISnmpMessage.Version
        Public ReadOnly Property Header As Header Implements ISnmpMessage.Header
        Public ReadOnly Property Parameters As SecurityParameters Implements ISnmpMessage.Parameters
        Public ReadOnly Property Scope As Scope Implements ISnmpMessage.Scope
        Public ReadOnly Property Privacy As IPrivacyProvider Implements ISnmpMessage.Privacy

        Public Function ToBytes() As Byte() Implements ISnmpMessage.ToBytes
            If Version <> VersionCode.V3 Then
                Return Constructed(SnmpType.Sequence, IntegerTlv(Version), Parameters.UserName.ToBytes(), Scope.Pdu.ToBytes())
            End If
            Dim level = Header.SecurityLevel
            Dim data = Scope.ToBytes()
            If (level And Levels.Privacy) <> Levels.None Then data = Tlv(SnmpType.OctetString, Privacy.Encrypt(data, Parameters))
            Dim build = Function(p As SecurityParameters) Constructed(SnmpType.Sequence, IntegerTlv(VersionCode.V3), Header.ToBytes(), Tlv(SnmpType.OctetString, p.ToBytes()), data)
            If Not m_NeedAuthentication OrElse (level And Levels.Authentication) = Levels.None Then Return build(Parameters)
            Dim auth = Privacy.AuthenticationProvider
            Dim clean = build(Parameters.WithAuthentication(auth.CleanDigest.GetRaw()))
            Return build(Parameters.WithAuthentication(auth.ComputeHash(clean, Parameters.EngineId.GetRaw())))
        End Function
    End Class

    Public NotInheritable Class GetRequestMessage
        Inherits SnmpMessageBase
        Friend Sub New()
        End Sub
        Public Sub New(requestId As Integer, version As VersionCode, community As OctetString, variables As IList(Of Variable))
            InitCommunity(version, community, New GenericPdu(SnmpType.GetRequestPdu, requestId, 0, 0, variables))
        End Sub
        Public Sub New(version As VersionCode, messageId As Integer, requestId As Integer, userName As OctetString, contextName As OctetString, variables As IList(Of Variable), privacy As IPrivacyProvider, maxMessageSize As Integer, report As ISnmpMessage)
            InitV3Request(version, messageId, userName, contextName, New GenericPdu(SnmpType.GetRequestPdu, requestId, 0, 0, variables), privacy, maxMessageSize, report)
        End Sub
    End Class

    Public NotInheritable Class GetNextRequestMessage
        Inherits SnmpMessageBase
        Friend Sub New()
        End Sub
        Public Sub New(requestId As Integer, version As VersionCode, community As OctetString, variables As IList(Of Variable))
            InitCommunity(version, community, New GenericPdu(SnmpType.GetNextRequestPdu, requestId, 0, 0, variables))
        End Sub
        Public Sub New(version As VersionCode, messageId As Integer, requestId As Integer, userName As OctetString, contextName As OctetString, variables As IList(Of Variable), privacy As IPrivacyProvider, maxMessageSize As Integer, report As ISnmpMessage)
            InitV3Request(version, messageId, userName, contextName, New GenericPdu(SnmpType.GetNextRequestPdu, requestId, 0, 0, variables), privacy, maxMessageSize, report)
        End Sub
    End Class

    Public NotInheritable Class GetBulkRequestMessage
        Inherits SnmpMessageBase
        Friend Sub New()
        End Sub
        Public Sub New(requestId As Integer, version As VersionCode, community As OctetString, nonRepeaters As Integer, maxRepetitions As Integer, variables As IList(Of Variable))
            InitCommunity(version, community, New GenericPdu(SnmpType.GetBulkRequestPdu, requestId, nonRepeaters, maxRepetitions, variables))
        End Sub
        Public Sub New(version As VersionCode, messageId As Integer, requestId As Integer, userName As OctetString, contextName As OctetString, nonRepeaters As Integer, maxRepetitions As Integer, variables As IList(Of Variable), privacy As IPrivacyProvider, maxMessageSize As Integer, report As ISnmpMessage)
            InitV3Request(version, messageId, userName, contextName, New GenericPdu(SnmpType.GetBulkRequestPdu, requestId, nonRepeaters, maxRepetitions, variables), privacy, maxMessageSize, report)
        End Sub
    End Class

    Public NotInheritable Class SetRequestMessage
        Inherits SnmpMessageBase
        Friend Sub New()
        End Sub
        Public Sub New(requestId As Integer, version As VersionCode, community As OctetString, variables As IList(Of Variable))
            InitCommunity(version, community, New GenericPdu(SnmpType.SetRequestPdu, requestId, 0, 0, variables))
        End Sub
        Public Sub New(version As VersionCode, messageId As Integer, requestId As Integer, userName As OctetString, contextName As OctetString, variables As IList(Of Variable), privacy As IPrivacyProvider, maxMessageSize As Integer, report As ISnmpMessage)
            InitV3Request(version, messageId, userName, contextName, New GenericPdu(SnmpType.SetRequestPdu, requestId, 0, 0, variables), privacy, maxMessageSize, report)
        End Sub
    End Class

    Public NotInheritable Class ResponseMessage
        Inherits SnmpMessageBase
        Friend Sub New()
        End Sub
        Public Sub New(requestId As Integer, version As VersionCode, community As OctetString, [error] As ErrorCode, index As Integer, variables As IList(Of Variable))
            InitCommunity(version, community, New ResponsePdu(requestId, [error], index, variables))
        End Sub
        ''' <summary>
        ''' The length argument is ignored in this stub, and the message is re-encoded from its
        ''' parts on each ToBytes call, whereas Lextm.SharpSnmpLib's constructor uses the given
        ''' length bytes when it packs the message.
        ''' </summary>
        Public Sub New(version As VersionCode, header As Header, parameters As SecurityParameters, scope As Scope, privacy As IPrivacyProvider, needAuthentication As Boolean, length As Byte())
            Init(version, header, parameters, scope, privacy, needAuthentication)
        End Sub
    End Class

    Public NotInheritable Class ReportMessage
        Inherits SnmpMessageBase
        Friend Sub New()
        End Sub
        ''' <summary>
        ''' As with ResponseMessage, this stub ignores the length argument and re-encodes on each
        ''' ToBytes call, whereas the library's ReportMessage uses it when packing the message's
        ''' bytes.
        ''' </summary>
        Public Sub New(version As VersionCode, header As Header, parameters As SecurityParameters, scope As Scope, privacy As IPrivacyProvider, length As Byte())
            Init(version, header, parameters, scope, privacy, True)
        End Sub
    End Class

    Public NotInheritable Class TrapV1Message
        Inherits SnmpMessageBase
        Friend Sub New()
        End Sub
        Private ReadOnly Property Trap As TrapV1Pdu
            Get
                Return CType(Scope.Pdu, TrapV1Pdu)
            End Get
        End Property
        Public ReadOnly Property AgentAddress As IPAddress
            Get
                Return Trap.AgentAddress
            End Get
        End Property
        Public ReadOnly Property Enterprise As ObjectIdentifier
            Get
                Return Trap.Enterprise
            End Get
        End Property
        Public ReadOnly Property Generic As GenericCode
            Get
                Return Trap.Generic
            End Get
        End Property
        Public ReadOnly Property Specific As Integer
            Get
                Return Trap.Specific
            End Get
        End Property
    End Class

    Public NotInheritable Class TrapV2Message
        Inherits SnmpMessageBase
        Friend Sub New()
        End Sub
        ''' <summary>The snmpTrapOID.0 value the trap carries.</summary>
        Public ReadOnly Property Enterprise As ObjectIdentifier
            Get
                Return TrapOid(Scope.Pdu)
            End Get
        End Property
    End Class

    Public NotInheritable Class InformRequestMessage
        Inherits SnmpMessageBase
        Friend Sub New()
        End Sub
        ''' <summary>The snmpTrapOID.0 value the inform carries.</summary>
        Public ReadOnly Property Enterprise As ObjectIdentifier
            Get
                Return TrapOid(Scope.Pdu)
            End Get
        End Property
    End Class

    Public NotInheritable Class TimeoutException
        Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Module Messenger
        Public Const MaxMessageSize As Integer = 65507
        ''' <summary>usmStatsNotInTimeWindows.0</summary>
        Public ReadOnly NotInTimeWindow As New ObjectIdentifier("1.3.6.1.6.3.15.1.1.2.0")
        ''' <summary>usmStatsUnknownEngineIDs.0</summary>
        Public ReadOnly UnknownEngineId As New ObjectIdentifier("1.3.6.1.6.3.15.1.1.4.0")
        Private ReadOnly s_TrapOid As New ObjectIdentifier("1.3.6.1.6.3.1.1.4.1.0")

        ''' <summary>The text of a usmStats report OID (RFC 3414).</summary>
        Public Function GetErrorMessage(id As ObjectIdentifier) As String
            Select Case id.ToString()
                Case "1.3.6.1.6.3.15.1.1.1.0" : Return "unsupported security level"
                Case "1.3.6.1.6.3.15.1.1.2.0" : Return "not in time window"
                Case "1.3.6.1.6.3.15.1.1.3.0" : Return "unknown user name"
                Case "1.3.6.1.6.3.15.1.1.4.0" : Return "unknown engine ID"
                Case "1.3.6.1.6.3.15.1.1.5.0" : Return "wrong digest"
                Case "1.3.6.1.6.3.15.1.1.6.0" : Return "decryption error"
                Case Else : Return id.ToString()
            End Select
        End Function

        Friend Function TrapOid(pdu As ISnmpPdu) As ObjectIdentifier
            Dim v = pdu.Variables.FirstOrDefault(Function(x) x.Id.Equals(s_TrapOid))
            Return If(v Is Nothing, Nothing, TryCast(v.Data, ObjectIdentifier))
        End Function
    End Module

    Public Module SnmpMessageExtension

        <Extension>
        Public Function Pdu(message As ISnmpMessage) As ISnmpPdu
            Return message.Scope.Pdu
        End Function

        <Extension>
        Public Function RequestId(message As ISnmpMessage) As Integer
            Return message.Scope.Pdu.RequestId.ToInt32()
        End Function

        <Extension>
        Public Function MessageId(message As ISnmpMessage) As Integer
            Return message.Header.MessageId
        End Function

        <Extension>
        Public Function Variables(message As ISnmpMessage) As IList(Of Variable)
            Return message.Scope.Pdu.Variables
        End Function

        ''' <summary>The community of a v1/v2c message.</summary>
        <Extension>
        Public Function Community(message As ISnmpMessage) As OctetString
            Return message.Parameters.UserName
        End Function

        ''' <summary>Sends the request over UDP and waits up to timeout ms for the answer with the
        ''' same request ID (v3: also the report with the same message ID).</summary>
        <Extension>
        Public Function GetResponse(request As ISnmpMessage, timeout As Integer, receiver As IPEndPoint) As ISnmpMessage
            Dim registry As New UserRegistry
            If request.Version = VersionCode.V3 Then registry.Add(request.Parameters.UserName, request.Privacy)
            Using udp As New UdpClient(receiver.AddressFamily)
                Dim bytes = request.ToBytes()
                udp.Send(bytes, bytes.Length, receiver)
                Dim deadline = Environment.TickCount64 + timeout
                Do
                    Dim left = deadline - Environment.TickCount64
                    If left <= 0 Then Exit Do
                    udp.Client.ReceiveTimeout = CInt(Math.Max(1, left))
                    Dim remote As New IPEndPoint(IPAddress.Any, 0)
                    Dim answer As Byte()
                    Try
                        answer = udp.Receive(remote)
                    Catch ex As SocketException When ex.SocketErrorCode = SocketError.TimedOut
                        Exit Do
                    Catch ex As SocketException When ex.SocketErrorCode = SocketError.ConnectionReset
                        Continue Do
                    End Try
                    For Each m In ParseMessages(answer, registry)
                        Dim matches = If(request.Version = VersionCode.V3 AndAlso TypeOf m Is ReportMessage, m.MessageId() = request.MessageId(), m.RequestId() = request.RequestId())
                        If Not matches OrElse m.Pdu().TypeCode = SnmpType.GetRequestPdu Then Continue For
                        If request.Version = VersionCode.V3 AndAlso (m.Header.SecurityLevel And Levels.Authentication) <> Levels.None Then CheckDigest(CType(m, SnmpMessageBase), answer, request.Privacy)
                        Return m
                    Next
                Loop
            End Using
            Throw New TimeoutException("Request timed out after " & timeout.ToString() & " ms.")
        End Function

        Private Sub CheckDigest(m As SnmpMessageBase, raw As Byte(), privacy As IPrivacyProvider)
            Dim digest = m.Parameters.AuthenticationParameters.GetRaw()
            Dim data = CType(raw.Clone(), Byte())
            Array.Clear(data, m.DigestOffset, digest.Length)
            Dim expected = privacy.AuthenticationProvider.ComputeHash(data, m.Parameters.EngineId.GetRaw())
            If Not expected.AsSpan().SequenceEqual(digest) Then Throw New InvalidDataException("The response's authentication digest is wrong.")
        End Sub

    End Module

    Public Module MessageFactory

        ''' <summary>Decodes every SNMP message in a datagram; v3 messages are decrypted with the
        ''' user's privacy provider from the registry.</summary>
        Public Function ParseMessages(buffer As Byte(), registry As UserRegistry) As IList(Of ISnmpMessage)
            Dim result As New List(Of ISnmpMessage)
            Dim top As New BerReader(buffer)
            Do Until top.AtEnd
                Dim tag As Byte, start As Integer
                Dim content = top.Read(tag, start)
                If tag <> SnmpType.Sequence Then Throw New InvalidDataException("An SNMP message is a SEQUENCE.")
                result.Add(ParseOne(buffer, start, content.Length, registry))
            Loop
            Return result
        End Function

        Private Function ParseOne(buffer As Byte(), start As Integer, length As Integer, registry As UserRegistry) As ISnmpMessage
            Dim r As New BerReader(buffer, start, length)
            Dim version = CType(r.ReadInteger(), VersionCode)
            Dim pduTag As Byte
            If version <> VersionCode.V3 Then
                If version <> VersionCode.V1 AndAlso version <> VersionCode.V2 Then Throw New InvalidDataException("Unknown SNMP version " & CInt(version).ToString() & ".")
                Dim community = New OctetString(r.Expect(SnmpType.OctetString))
                Dim pduContent = r.Read(pduTag)
                Dim m = Create(CType(pduTag, SnmpType))
                m.Init(version, Nothing, SecurityParameters.Community(community), New Scope(GenericPdu.Decode(CType(pduTag, SnmpType), pduContent)), Nothing, False)
                Return m
            End If
            Dim g As New BerReader(r.Expect(SnmpType.Sequence))
            Dim messageId = g.ReadInteger(), maxSize = g.ReadInteger()
            Dim flags = g.Expect(SnmpType.OctetString)
            If flags.Length <> 1 OrElse g.ReadInteger() <> 3 Then Throw New InvalidDataException("Only the USM security model is understood.")
            Dim level = CType(flags(0), Levels)
            Dim secTag As Byte, secStart As Integer
            Dim secContent = r.Read(secTag, secStart)
            If secTag <> SnmpType.OctetString Then Throw New InvalidDataException("Bad msgSecurityParameters.")
            Dim sr As New BerReader(New BerReader(buffer, secStart, secContent.Length).Expect(SnmpType.Sequence))
            Dim engineId = New OctetString(sr.Expect(SnmpType.OctetString))
            Dim boots = sr.ReadInteger(), time = sr.ReadInteger()
            Dim user = New OctetString(sr.Expect(SnmpType.OctetString))
            Dim authParams = sr.Expect(SnmpType.OctetString)
            Dim privParams = sr.Expect(SnmpType.OctetString)
            ' The digest's place in the datagram, for checking it: the security SEQUENCE header
            ' follows the OCTET STRING header, then the fields before authParams.
            Dim digestOffset = -1
            If authParams.Length > 0 Then
                Dim inner As New BerReader(buffer, secStart, secContent.Length)
                Dim t As Byte, seqStart As Integer
                inner.Read(t, seqStart)
                Dim fields As New BerReader(buffer, seqStart, secContent.Length - (seqStart - secStart))
                For i = 1 To 4
                    fields.Read(t)
                Next
                fields.Read(t, digestOffset)
            End If
            Dim parameters As New SecurityParameters(engineId, New Integer32(boots), New Integer32(time), user, New OctetString(authParams), New OctetString(privParams))
            Dim privacy = If(registry?.Find(user), DefaultPrivacyProvider.DefaultPair)
            Dim scopedBytes As Byte()
            If (level And Levels.Privacy) <> Levels.None Then
                If TypeOf privacy Is DefaultPrivacyProvider Then Throw New InvalidDataException("An encrypted message for a user with no privacy key: " & user.ToString())
                scopedBytes = privacy.Decrypt(r.Expect(SnmpType.OctetString), parameters)
            Else
                Dim t As Byte, s As Integer
                Dim c = r.Read(t, s)
                If t <> SnmpType.Sequence Then Throw New InvalidDataException("Bad scoped PDU.")
                scopedBytes = Tlv(SnmpType.Sequence, c)
            End If
            Dim sp As New BerReader(New BerReader(scopedBytes).Expect(SnmpType.Sequence))
            Dim contextEngineId = New OctetString(sp.Expect(SnmpType.OctetString))
            Dim contextName = New OctetString(sp.Expect(SnmpType.OctetString))
            Dim pduBytes = sp.Read(pduTag)
            Dim msg = Create(CType(pduTag, SnmpType))
            msg.Init(version, New Header(New Integer32(messageId), New Integer32(maxSize), level), parameters,
                     New Scope(contextEngineId, contextName, GenericPdu.Decode(CType(pduTag, SnmpType), pduBytes)), privacy, False)
            msg.DigestOffset = digestOffset
            Return msg
        End Function

        Private Function Create(type As SnmpType) As SnmpMessageBase
            Select Case type
                Case SnmpType.GetRequestPdu : Return New GetRequestMessage()
                Case SnmpType.GetNextRequestPdu : Return New GetNextRequestMessage()
                Case SnmpType.GetBulkRequestPdu : Return New GetBulkRequestMessage()
                Case SnmpType.SetRequestPdu : Return New SetRequestMessage()
                Case SnmpType.ResponsePdu : Return New ResponseMessage()
                Case SnmpType.ReportPdu : Return New ReportMessage()
                Case SnmpType.TrapV1Pdu : Return New TrapV1Message()
                Case SnmpType.TrapV2Pdu : Return New TrapV2Message()
                Case SnmpType.InformRequestPdu : Return New InformRequestMessage()
                Case Else : Throw New InvalidDataException(String.Format("Unknown PDU type 0x{0:X2}.", CByte(type)))
            End Select
        End Function

    End Module

    ''' <summary>SNMPv3 engine discovery: an unauthenticated request with an empty engine ID that
    ''' the agent answers with a report carrying its engine ID, boots and time.</summary>
    Public NotInheritable Class Discovery
        Private ReadOnly m_Request As GetRequestMessage

        Public Sub New(messageId As Integer, requestId As Integer, maxMessageSize As Integer, type As SnmpType)
            m_Request = New GetRequestMessage()
            m_Request.Init(VersionCode.V3, New Header(New Integer32(messageId), New Integer32(maxMessageSize), Levels.Reportable),
                           New SecurityParameters(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing),
                           New Scope(New GenericPdu(type, requestId, 0, 0, New List(Of Variable))), Nothing, False)
        End Sub

        Public Function GetResponse(timeout As Integer, receiver As IPEndPoint) As ReportMessage
            Dim answer = m_Request.GetResponse(timeout, receiver)
            Dim report = TryCast(answer, ReportMessage)
            If report Is Nothing Then Throw New InvalidDataException("The agent answered discovery without a report.")
            Return report
        End Function
    End Class

End Namespace
