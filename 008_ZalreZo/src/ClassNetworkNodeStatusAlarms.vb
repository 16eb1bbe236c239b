Imports System.Threading

''' <summary>
''' The web alarm link to one remote network node (or a node hosted through it), for one user.
''' The connection and version come from ClassNetworkNodeStatus. Requests are sent in turn from a
''' timer through the node's byte-array call (a request that holds only a protobuf packet goes as
''' that packet), and the answer is kept under the request's GUID for GetResponse. Each web alarm client
''' registered with AddWebAlarmClient has its filter set on the remote node and its new rows
''' fetched every second for GetWebAlarmData.
''' </summary>
Public Class ClassNetworkNodeStatusAlarms
    Inherits ClassNetworkNodeStatus

    Private ReadOnly m_UserName As String
    Private ReadOnly m_EncryptedPassword As String

    Private ReadOnly m_Requests As New Queue(Of Object())
    Private ReadOnly m_Responses As New Dictionary(Of String, ClassResponse)

    ''' <summary>One registered web alarm client: its filter and the rows fetched but not yet read.</summary>
    Private Class WebAlarmClient
        Friend AlarmGroups As String()
        Friend MinPriority As Integer
        Friend MaxPriority As Integer
        Friend AlarmTypes As String()
        Friend IncludeActive As Boolean
        Friend IncludeActiveAcked As Boolean
        Friend IncludeNotActive As Boolean
        Friend IncludeNotActiveAcked As Boolean
        Friend Rows As New List(Of List(Of String))
        Friend LastTimeAccessed As Date = Date.UtcNow
    End Class
    Private ReadOnly m_WebAlarmClients As New Dictionary(Of String, WebAlarmClient)

    ''' <summary>A client that has not been read for this long is dropped.</summary>
    Private Const ClientTimeoutSeconds As Double = 120

    Private ReadOnly m_RequestTimer As Timer
    Private m_InProcessRequests As Boolean = False
    Private m_LastPollTime As Date = Date.MinValue

    Public Sub New(NetworkNodeAndRemoteSCADAHostingName As String, NetworkNode As String, RemoteSCADAHostingName As String, UserName As String, EncryptedPassword As String)
        MyBase.New(NetworkNodeAndRemoteSCADAHostingName, NetworkNode, RemoteSCADAHostingName)
        m_UserName = UserName
        m_EncryptedPassword = EncryptedPassword
        m_RequestTimer = New Timer(AddressOf ProcessRequests, Nothing, 100, 100)
    End Sub

#Region "Requests"

    ''' <summary>Queues a request whose answer GetResponse gives under the request's GUID.</summary>
    Friend Sub AddRequest(ByVal Request As ClassRequest)
        SyncLock m_Requests
            m_Requests.Enqueue(New Object() {Request, True})
        End SyncLock
    End Sub

    ''' <summary>Queues a request whose answer is not kept.</summary>
    Friend Sub AddRequestWithoutResponse(ByVal Request As ClassRequest)
        SyncLock m_Requests
            m_Requests.Enqueue(New Object() {Request, False})
        End SyncLock
    End Sub

    ''' <summary>
    ''' {1, ClassResponse} once the answer is in (it is then removed), else {0, Nothing}. A request
    ''' that failed is answered with a ClassResponse holding Nothing.
    ''' </summary>
    Friend Function GetResponse(ByVal RequestID As String) As Object()
        SyncLock m_Responses
            Dim Response As ClassResponse = Nothing
            If m_Responses.TryGetValue(RequestID, Response) Then
                m_Responses.Remove(RequestID)
                Return New Object() {1, Response}
            End If
        End SyncLock
        Return New Object() {0, Nothing}
    End Function

    Private Sub ProcessRequests(ByVal state As Object)
        If m_InProcessRequests Then Exit Sub
        m_InProcessRequests = True
        Try
            Do
                Dim Item As Object() = Nothing
                SyncLock m_Requests
                    If m_Requests.Count > 0 Then Item = m_Requests.Dequeue()
                End SyncLock
                If Item Is Nothing Then Exit Do
                Dim Request As ClassRequest = CType(Item(0), ClassRequest)
                Dim Response As ClassResponse = Send(Request)
                If CBool(Item(1)) Then
                    SyncLock m_Responses
                        m_Responses(Request.GUID) = Response
                    End SyncLock
                End If
            Loop

            If (Date.UtcNow - m_LastPollTime).TotalSeconds >= 1 OrElse Date.UtcNow < m_LastPollTime Then
                m_LastPollTime = Date.UtcNow
                PollWebAlarmClients()
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassNetworkNodeStatusAlarms: ProcessRequests: Main Exception: " & ex.Message)
        End Try
        m_InProcessRequests = False
    End Sub

    ''' <summary>
    ''' Sends one request: a node hosted through this engine ("localhost" with a hosting name) is
    ''' called in process, a remote node through its connection. The reply of the byte-array call
    ''' is an object array (UseProtobuf False). Any failure gives a response holding Nothing.
    ''' </summary>
    Private Function Send(ByVal Request As ClassRequest) As ClassResponse
        Try
            If m_NetworkNode = "localhost" Then
                Dim Reply As Object() = ClassByteConvert.FromByte(OASNetwork.SecureWCFOPCSystems(ClassByteConvert.ToByte(CType(Request.RequestObject, Object())), False, False, False, "", "", ""))
                Return New ClassResponse(Request.GUID, Reply, Request.RequestType, False)
            End If
            If OPCWCF Is Nothing OrElse VersionNumber < 1 Then Return New ClassResponse(Request.GUID, Nothing, Request.RequestType, False)

            If Request.RequestObject Is Nothing Then
                ' Only a protobuf packet: its reply is kept as the bytes the node sent.
                If VersionNumber < 300 OrElse Request.ProtobufPacket Is Nothing Then Return New ClassResponse(Request.GUID, Nothing, Request.RequestType, False)
                Dim Packet As New IO.MemoryStream
                ProtoBuf.Serializer.Serialize(Of BrilaRel.OASPacket)(Packet, Request.ProtobufPacket)
                Dim ReplyBytes As Byte()
                SyncLock LockList
                    ReplyBytes = OPCWCF.SecureBrilaRel(Packet.ToArray, "", "", True)
                End SyncLock
                Return New ClassResponse(Request.GUID, ReplyBytes, Request.RequestType, True)
            End If

            Dim ReplyArray As Object()
            SyncLock LockList
                ReplyArray = ClassByteConvert.FromByte(OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(CType(Request.RequestObject, Object()))))
            End SyncLock
            Return New ClassResponse(Request.GUID, ReplyArray, Request.RequestType, False)
        Catch ex As Exception
            If OASLogs.m_LogTransactionsNetworking Then OASLogs.LogCustomString("NetworkNodeStatus", "ClassNetworkNodeStatusAlarms: " & m_NetworkNodeAndRemoteSCADAHostingName & " " & Request.RequestType & " Exception: " & ex.Message)
            Return New ClassResponse(Request.GUID, Nothing, Request.RequestType, False)
        End Try
    End Function

#End Region

#Region "Web alarm clients"

    ''' <summary>The byte-array call of the node's GetWebAlarmData, addressed through the hosting name when there is one.</summary>
    Private Function WebAlarmRequest(ByVal RequestType As String, ByVal AlarmInstanceGUID As String, ByVal Client As WebAlarmClient) As Object()
        Dim Args(17) As Object
        Args(0) = 1
        Args(1) = m_UserName
        Args(2) = m_EncryptedPassword
        Args(3) = RequestType
        Args(4) = AlarmInstanceGUID
        Args(5) = Nothing
        Args(6) = Client.AlarmGroups
        Args(7) = Client.MinPriority
        Args(8) = Client.MaxPriority
        Args(9) = Client.AlarmTypes
        Args(10) = Client.IncludeActive
        Args(11) = Client.IncludeActiveAcked
        Args(12) = Client.IncludeNotActive
        Args(13) = Client.IncludeNotActiveAcked
        Args(14) = Date.UtcNow
        Args(15) = Date.UtcNow
        Args(16) = False
        Args(17) = False
        If m_RemoteSCADAHostingName = "" Then Return New Object() {CInt(BrilaRel.NetworkDestination.Networknode), "GetWebAlarmData", Args}
        Return New Object() {CInt(BrilaRel.NetworkDestination.RemoteSCADAHost), 1, m_RemoteSCADAHostingName, "", "GetWebAlarmData", Args}
    End Function

    ''' <summary>
    ''' Registers (or re-filters) a web alarm client and has the node start its alarm view with
    ''' this filter; earlier rows not yet read are dropped.
    ''' </summary>
    Friend Sub AddWebAlarmClient(ByVal AlarmInstanceGUID As String, ByVal AlarmGroups() As String, ByVal MinPriority As Integer, ByVal MaxPriority As Integer, ByVal AlarmTypes() As String, ByVal IncludeActive As Boolean, ByVal IncludeActiveAcked As Boolean, ByVal IncludeNotActive As Boolean, ByVal IncludeNotActiveAcked As Boolean)
        Dim Client As New WebAlarmClient With {
            .AlarmGroups = AlarmGroups, .MinPriority = MinPriority, .MaxPriority = MaxPriority, .AlarmTypes = AlarmTypes,
            .IncludeActive = IncludeActive, .IncludeActiveAcked = IncludeActiveAcked, .IncludeNotActive = IncludeNotActive, .IncludeNotActiveAcked = IncludeNotActiveAcked}
        SyncLock m_WebAlarmClients
            m_WebAlarmClients(AlarmInstanceGUID) = Client
        End SyncLock
        AddRequestWithoutResponse(New ClassRequest(Guid.NewGuid.ToString, WebAlarmRequest("Refresh", AlarmInstanceGUID, Client), "GetWebAlarmData", Nothing))
    End Sub

    ''' <summary>Fetches each client's new rows from the node; drops clients nobody reads any more.</summary>
    Private Sub PollWebAlarmClients()
        Dim Clients As List(Of KeyValuePair(Of String, WebAlarmClient))
        SyncLock m_WebAlarmClients
            For Each Stale As String In m_WebAlarmClients.Where(Function(c) (Date.UtcNow - c.Value.LastTimeAccessed).TotalSeconds > ClientTimeoutSeconds).Select(Function(c) c.Key).ToList()
                m_WebAlarmClients.Remove(Stale)
            Next
            Clients = m_WebAlarmClients.ToList()
        End SyncLock
        For Each Entry As KeyValuePair(Of String, WebAlarmClient) In Clients
            Dim Response As ClassResponse = Send(New ClassRequest(Guid.NewGuid.ToString, WebAlarmRequest("NewData", Entry.Key, Entry.Value), "GetWebAlarmData", Nothing))
            Dim Reply As Object() = TryCast(Response.ReponseObject, Object())
            ' The node answers {row count, history index, rows, "Success"}.
            If Reply Is Nothing OrElse Reply.Length < 4 OrElse CStr(Reply(3)) <> "Success" Then Continue For
            Dim Rows As IEnumerable = TryCast(Reply(2), IEnumerable)
            If Rows Is Nothing Then Continue For
            Dim NodeLabel As String = If(m_RemoteSCADAHostingName = "", m_NetworkNode, m_NetworkNodeAndRemoteSCADAHostingName)
            SyncLock m_WebAlarmClients
                For Each Row As IEnumerable In Rows
                    Dim Cells As New List(Of String)
                    For Each Cell As Object In Row
                        Cells.Add(CStr(Cell))
                    Next
                    ' Column 0 names the node the row came from, as seen from here.
                    If Cells.Count > 0 Then Cells(0) = NodeLabel
                    Entry.Value.Rows.Add(Cells)
                Next
            End SyncLock
        Next
    End Sub

    ''' <summary>{"Success", rows fetched since the last call} for a registered client, else {"Error", message}.</summary>
    Friend Function GetWebAlarmData(ByVal AlarmInstanceGUID As String) As Object()
        SyncLock m_WebAlarmClients
            Dim Client As WebAlarmClient = Nothing
            If Not m_WebAlarmClients.TryGetValue(AlarmInstanceGUID, Client) Then Return New Object() {"Error", "Alarm client " & AlarmInstanceGUID & " is not registered with " & m_NetworkNodeAndRemoteSCADAHostingName}
            Client.LastTimeAccessed = Date.UtcNow
            Dim Rows As List(Of List(Of String)) = Client.Rows
            Client.Rows = New List(Of List(Of String))
            Return New Object() {"Success", Rows}
        End SyncLock
    End Function

#End Region

End Class
