' Holds a process-wide registry of remote SCADA host server entries and offers permission-checked
' operations to read, add, change and delete them, save and load them as a binary file, and import
' or export them as CSV. Every entry is keyed by the string "Server: <ServerNodeName> Hosting
' Name: <HostingName>", so each write builds that key from the entry's own fields. A thread-pool
' timer runs the background pass. Each pass moves queued send requests into the queue of the
' connected hosting node they name, drops nodes whose last access is older than the watchdog rate,
' and prunes response bookkeeping. GetRemoteSCADAHostingData is the fetch side: a node that calls
' it is created or refreshed and receives everything queued for it. Each dictionary is guarded by
' SyncLock on itself. The timer nests RemoteSCADAHostingNodesConnected outside the response
' tables, so other code that takes these locks together should use the same order.
Imports BrateRa
Imports System.Threading

''' <summary>
''' Every member is Shared. The registry, the queues and the timer are therefore process-wide, and
''' the timer starts when the class is first used.
''' </summary>
Friend Class OASLDC
    Friend Shared m_LastProcessRemoteSCADAHostingCount As Integer
    ''' <summary>
    ''' Counts timer passes that got past the reentrancy guard. Once the count is above 1000 it is
    ''' set back to 1, so it stays in the range 1 to 1001.
    ''' </summary>
    Friend Shared m_ProcessRemoteSCADAHostingCount As Integer
    Friend Shared m_ThreadWatchProcessRemoteSCADAHosting As Integer
    Friend Shared m_LoadDefaultRemoteSCADAHostServersConfiguration As Boolean
    ''' <summary>
    ''' Set only after a save or load succeeds. It holds the fully resolved path, including the
    ''' directory and the .RemoteSCADAHosting extension.
    ''' </summary>
    Friend Shared m_LastUsedRemoteSCADAHostServersConfigurationFilePath As String

    ''' <summary>
    ''' The due time and the period are both 30 ms. Thread-pool callbacks can overlap when one pass
    ''' runs longer than the period, which is why ProcessRemoteSCADAHosting checks
    ''' m_InProcessRemoteSCADAHosting first.
    ''' </summary>
    Private Shared ProcessRemoteSCADAHostingTimer As New System.Threading.Timer(AddressOf ProcessRemoteSCADAHosting, Nothing, 30, 30)
    ''' <summary>
    ''' Makes a tick return at once while an earlier pass is still working.
    ''' ProcessRemoteSCADAHosting clears it again only at its very end.
    ''' </summary>
    Private Shared m_InProcessRemoteSCADAHosting As Boolean = False
    Friend Shared RemoteSCADAHostingStringUpperCase As String = "REMOTESCADAHOSTING"
    ''' <summary>
    ''' A non-generic queue whose items the timer treats as ClassRemoteSCADASend. The timer empties
    ''' it in one step under a lock on the queue itself, and copies the items into a typed array.
    ''' </summary>
    Friend Shared RemoteSCADAHostingSendQueue As New Queue
    ''' <summary>
    ''' Keyed by a send's GUIDFromClientNode. The timer adds a key with a Nothing value for each
    ''' send it cannot deliver, either because no node with that name is connected or because the
    ''' node timed out.
    ''' </summary>
    Friend Shared RemoteSCADAHostingResponseHashtable As New Generic.Dictionary(Of String, Object)
    ''' <summary>
    ''' Keyed by GUIDFromClientNode, with a time as the value; the timer reads it with CDate. An
    ''' entry is dropped once its GUID shows up in RemoteSCADAHostingResponseHashtable, which also
    ''' removes it there, or once its time is more than one UTC hour old.
    ''' </summary>
    Friend Shared RemoteSCADAHostingResponsesThatDidNotReturn As New Generic.Dictionary(Of String, Object)
    ''' <summary>
    ''' Maps a hosting name, compared case-sensitively, to its ClassRemoteSCADAHostingNode.
    ''' GetRemoteSCADAHostingData adds entries, and the timer removes a node when its watchdog
    ''' expires.
    ''' </summary>
    Friend Shared RemoteSCADAHostingNodesConnected As New Generic.Dictionary(Of String, Object)
    ''' <summary>
    ''' The main registry. For example, server "PLC1" with hosting name "Line2" is stored under
    ''' "Server: PLC1 Hosting Name: Line2". Changing either field therefore means removing the entry
    ''' and adding it again under the new key.
    ''' </summary>
    Friend Shared RemoteSCADAHostServers As New Generic.Dictionary(Of String, Object)
    ''' <summary>
    ''' Nodes in this table get one minute without access before the timer discards them. The same
    ''' clock-jump reset that connected nodes get applies here too.
    ''' </summary>
    Friend Shared RemoteSCADAHostingNodesThatAreTrying As New Generic.Dictionary(Of String, Object)
    Friend Shared m_RemoteSCADAHostServersConfigurationFilePath As String = ""
    ''' <summary>
    ''' When True, GetRemoteSCADAHostingData serves only hosting names listed in
    ''' AllowedRemoteSCADAHostingNames.
    ''' </summary>
    Friend Shared DisableRemoteSCADAHosting As Boolean = False

    ''' <summary>
    ''' Lookups use HostingName.ToUpper, so keys must be stored in upper case or they will never
    ''' match.
    ''' </summary>
    Friend Shared AllowedRemoteSCADAHostingNames As New Generic.Dictionary(Of String, Object)

    ''' <summary>
    ''' Returns a two-element array: "Error" with a message, or "Success" with a payload. ServerName
    ''' must be the full registry key, not just the server node name. From Version 2 on, the payload
    ''' is the Server, HostingName and EnableHosting properties converted by ClassOASProperties.
    ''' Older versions get a two-element array holding the fixed 1 and EnableHosting.
    ''' </summary>
    Friend Shared Function SecureGetRemoteSCADAHostingProperties(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ServerName As String, ByVal Version As Integer, ByVal ConvertPropertiesVersion As Integer, ByVal UseProtobuf As Boolean)
        Dim ErrorString As String = ""
        Dim ReturnObjects(1) As Object

        ' The caller needs the "GetRemoteSCADAHostServers" right. On failure, the validator's
        ' ErrorString is appended to the message.
        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetRemoteSCADAHostServers", ErrorString, False) = False Then
            ReturnObjects(0) = "Error"
            ReturnObjects(1) = "Invalid Security Access for Getting Get Remote SCADA Host Servers" & vbCrLf & vbCrLf & ErrorString
            Return ReturnObjects
        End If

        ReturnObjects(0) = "Success"
        Dim PropNames As New List(Of Object)
        Dim PropValues As New List(Of Object)
        Dim PropItem(1) As Object
        ' The legacy payload's first slot is always 1. Its second slot is filled only when the
        ' entry is found.
        PropItem(0) = 1

        ' The lock is held only while the entry is read into the two lists. The property
        ' conversion below runs after the lock is released.
        SyncLock RemoteSCADAHostServers
            If RemoteSCADAHostServers.ContainsKey(ServerName) Then
                Dim RemoteSCADAHostObject As ClassRemoteSCADAHostServer = DirectCast(RemoteSCADAHostServers.Item(ServerName), ClassRemoteSCADAHostServer)
                PropItem(1) = RemoteSCADAHostObject.EnableHosting
                PropNames.Add("Server")
                PropValues.Add(RemoteSCADAHostObject.ServerNodeName)
                PropNames.Add("HostingName")
                PropValues.Add(RemoteSCADAHostObject.RemoteSCADAHostingName)
                PropNames.Add("EnableHosting")
                PropValues.Add(RemoteSCADAHostObject.EnableHosting)

            Else
                ReturnObjects(0) = "Error"
                ReturnObjects(1) = "The Remote SCADA Host Server was not found"
                Return ReturnObjects
            End If
        End SyncLock

        ' The names and values lists are the same length and in the same order, so index X pairs
        ' each name with its value.
        If Version >= 2 Then
            Dim OASPropertiesObject As New ClassOASProperties
            Dim Properties As New List(Of ClassProperty)
            Dim Prop As ClassProperty
            For X As Integer = 0 To PropNames.Count - 1
                Prop = New ClassProperty
                Prop.PropName = CStr(PropNames.Item(X))
                Prop.PropValue = PropValues.Item(X)
                Properties.Add(Prop)
            Next
            ReturnObjects(1) = OASPropertiesObject.ConvertPropertiesToArray(Properties, ConvertPropertiesVersion, UseProtobuf)
        Else
            ReturnObjects(1) = PropItem
        End If

        Return ReturnObjects
    End Function

    ''' <summary>
    ''' Checks the same "GetRemoteSCADAHostServers" right as SecureGetRemoteSCADAHostingProperties,
    ''' then hands the work to localGetLDCProperties. Any exception is logged when error logging is
    ''' on, and is turned into an "Error" pair instead of being thrown.
    ''' </summary>
    Friend Shared Function SecureGetLDCProperties(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal GroupName As String, ByVal Version As Integer, ByVal CallDirectly As Boolean, ByVal ConvertPropertiesVersion As Integer, ByVal ReturnAllGroups As Boolean) As Object()
        Dim ReturnObjects(1) As Object

        Try
            Dim ErrorString As String = ""
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetRemoteSCADAHostServers", ErrorString, False) = False Then
                ReturnObjects(0) = "Error"
                ReturnObjects(1) = "Invalid Security Access for Obtaining Live Data Cloud Configuration" & vbCrLf & vbCrLf & ErrorString
                Return ReturnObjects
            End If
            Return localGetLDCProperties(GroupName, Version, ConvertPropertiesVersion, ReturnAllGroups)
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureGetLDCProperties: Main Exception: " & ex.Message)
            ReturnObjects(0) = "Error"
            ReturnObjects(1) = "Error obtaining live data cloud groups"
            Return ReturnObjects
        End Try
    End Function

    ''' <summary>
    ''' Returns one of three shapes. On success it returns {"Success", names, values}, where values
    ''' is one row of five items for a single group, or an array of such rows when ReturnAllGroups
    ''' is set. On failure it returns the two-element {"Error", message}. The reserved name
    ''' "return_defaults" skips the registry and returns the default configuration's names and
    ''' values.
    ''' </summary>
    Private Shared Function localGetLDCProperties(ByVal Name As String, ByVal Version As Integer, ByVal ConvertPropertiesVersion As Integer, ByVal ReturnAllGroups As Boolean) As Object()
        Dim ReturnObjects(1) As Object
        Try
            ' This special name is checked before the registry lookup. A registry key never
            ' collides with it, because every key starts with "Server: ".
            If Name = "return_defaults" Then
                Dim OASPropertiesObject As New ClassOASProperties
                Dim Properties As List(Of ClassProperty) = OASPropertiesObject.GetDefaultLiveDataCloudServersConfig()
                Dim NamesAndValues As Object() = OASPropertiesObject.ConvertPropertiesToNamesAndValues(Properties, False)
                Dim Names() As String = DirectCast(NamesAndValues(0), String())
                Dim Values() As Object = DirectCast(NamesAndValues(1), Object())
                ReDim ReturnObjects(2)
                ReturnObjects(0) = "Success"
                ReturnObjects(1) = Names
                ReturnObjects(2) = Values
                Return ReturnObjects
            End If
            Dim RemoteSCADAHostObject As ClassRemoteSCADAHostServer = Nothing
            ' The indexes of PropertyValues below follow this order. Slot 0, "name", holds the key
            ' string rebuilt from the entry's fields.
            Dim PropNames() As String = {"name", "Server", "HostingName", "EnableHosting", "Connected"}
            SyncLock RemoteSCADAHostServers
                If ReturnAllGroups Then
                    Dim ListOfGroups As New List(Of Object)
                    For Each KeyName As String In RemoteSCADAHostServers.Keys
                        ListOfGroups.Add(KeyName)
                    Next
                    ' The keys are sorted so that rows come back in key order, not in the
                    ' dictionary's insertion order.
                    If ListOfGroups.Count > 1 Then ListOfGroups.Sort()
                    ' The array is sized from the dictionary count, which matches the list because
                    ' both are read under the same lock. An empty registry gives a zero-length
                    ' array and still returns "Success".
                    Dim PropValues(RemoteSCADAHostServers.Count - 1) As Object
                    Dim GroupName As String
                    For X As Integer = 0 To ListOfGroups.Count - 1
                        GroupName = CStr(ListOfGroups.Item(X))
                        Dim RemoteSCADAHostingServerObject As ClassRemoteSCADAHostServer = DirectCast(RemoteSCADAHostServers.Item(GroupName), ClassRemoteSCADAHostServer)
                        Dim PropertyValues(4) As Object
                        ' For an entry whose fields match its key, this rebuilt string is
                        ' identical to GroupName. Clients can then pass it straight back as the
                        ' key for set or delete calls.
                        PropertyValues(0) = "Server: " & RemoteSCADAHostingServerObject.ServerNodeName & " Hosting Name: " & RemoteSCADAHostingServerObject.RemoteSCADAHostingName
                        PropertyValues(1) = RemoteSCADAHostingServerObject.ServerNodeName
                        PropertyValues(2) = RemoteSCADAHostingServerObject.RemoteSCADAHostingName
                        PropertyValues(3) = RemoteSCADAHostingServerObject.EnableHosting
                        PropertyValues(4) = RemoteSCADAHostingServerObject.Connected
                        PropValues(X) = PropertyValues
                    Next
                    ReDim ReturnObjects(2)
                    ReturnObjects(0) = "Success"
                    ReturnObjects(1) = PropNames
                    ReturnObjects(2) = PropValues
                    Return ReturnObjects
                Else
                    RemoteSCADAHostObject = Nothing
                    ' A missing name leaves RemoteSCADAHostObject as Nothing, which selects the
                    ' "Group Does Not Exist" branch.
                    If RemoteSCADAHostServers.ContainsKey(Name) Then RemoteSCADAHostObject = DirectCast(RemoteSCADAHostServers.Item(Name), ClassRemoteSCADAHostServer)
                    If RemoteSCADAHostObject Is Nothing Then
                        ReDim ReturnObjects(1)
                        ReturnObjects(0) = "Error"
                        ReturnObjects(1) = "Group Does Not Exist"
                        Return ReturnObjects
                    Else
                        ReDim ReturnObjects(2)
                        ReturnObjects(0) = "Success"
                        ReturnObjects(1) = PropNames
                        Dim PropertyValues(4) As Object
                        PropertyValues(0) = "Server: " & RemoteSCADAHostObject.ServerNodeName & " Hosting Name: " & RemoteSCADAHostObject.RemoteSCADAHostingName
                        PropertyValues(1) = RemoteSCADAHostObject.ServerNodeName
                        PropertyValues(2) = RemoteSCADAHostObject.RemoteSCADAHostingName
                        PropertyValues(3) = RemoteSCADAHostObject.EnableHosting
                        PropertyValues(4) = RemoteSCADAHostObject.Connected
                        ReturnObjects(2) = PropertyValues
                        Return ReturnObjects
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localGetLDCProperties: Main Exception: " & ex.Message)
            ReDim ReturnObjects(1)
            ReturnObjects(0) = "Error"
            ReturnObjects(1) = "Error obtaining Live Data Cloud Properties"
            Return ReturnObjects
        End Try
    End Function

    ''' <summary>
    ''' Picks the required right from Adding: "AddRemoteSCADAHostServers" when adding,
    ''' "SetRemoteSCADAHostServers" when editing. When editing, ServerName must be the entry's
    ''' current registry key. The rest of the work happens in localSetRemoteSCADAHostingProperties.
    ''' </summary>
    Friend Shared Function OrganizeSetRemoteSCADAHostingProperties(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal PropertyNames() As String, ByVal Values() As Object, ByVal ServerName As String, ByVal Adding As Boolean) As String()
        Dim ErrorString As String = ""
        If Adding Then
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddRemoteSCADAHostServers", ErrorString, False) = False Then
                Dim TempString(1) As String
                TempString(0) = "Error"
                TempString(1) = "Invalid Security Access for Adding Remote SCADA Host Servers" & vbCrLf & vbCrLf & ErrorString
                Return TempString
            End If
        Else
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetRemoteSCADAHostServers", ErrorString, False) = False Then
                Dim TempString(1) As String
                TempString(0) = "Error"
                TempString(1) = "Invalid Security Access for Setting Live Data Cloud Servers" & vbCrLf & vbCrLf & ErrorString
                Return TempString
            End If
        End If

        Dim args() As Object = {Adding, PropertyNames, Values}

        ' PropertyNames and Values are passed on as parallel arrays, so Values(X) must belong to
        ' PropertyNames(X).
        Return localSetRemoteSCADAHostingProperties(ServerName, PropertyNames, Values, Adding)

    End Function

    ''' <summary>
    ''' Succeeds with a one-element {"Success"} array and fails with a two-element {"Error",
    ''' message}. All validation and the registry change happen under one lock, so no other registry
    ''' write can run between the duplicate checks and the update.
    ''' </summary>
    Private Shared Function localSetRemoteSCADAHostingProperties(ByVal localExistingRemoteSCADAServerString As String, ByVal localPropertyNames() As String, ByVal localValues() As Object, ByVal localAdding As Boolean) As String()

        Try
            Dim ErrorReturn(1) As String

            SyncLock RemoteSCADAHostServers
                Dim Server As String = ""
                Dim HostingName As String = ""
                Dim EnableHosting As Boolean
                ' Names other than the three recognised ones are ignored. A missing EnableHosting
                ' counts as False. A null names array, or a values array shorter than the names
                ' array, throws, and the outer Catch turns that into the generic error.
                For X As Integer = 0 To localPropertyNames.GetLength(0) - 1
                    Select Case localPropertyNames(X)
                        Case "EnableHosting"
                            EnableHosting = CBool(localValues(X))
                        Case "Server"
                            Server = CStr(localValues(X))
                        Case "HostingName"
                            HostingName = CStr(localValues(X))
                    End Select
                Next

                If Server = "" Then
                    ErrorReturn(0) = "Error"
                    ErrorReturn(1) = "Server Name is blank"
                    Return ErrorReturn
                End If
                If HostingName = "" Then
                    ErrorReturn(0) = "Error"
                    ErrorReturn(1) = "Hosting Name is blank"
                    Return ErrorReturn
                End If
                ' A period is refused in hosting names here. The binary load and the CSV import
                ' apply the same period rule.
                If HostingName.Contains(".") Then
                    ErrorReturn(0) = "Error"
                    ErrorReturn(1) = "Hosting Name cannot contain a period."
                    Return ErrorReturn
                End If

                Dim RemoteSCADAHostObject As ClassRemoteSCADAHostServer
                For Each RSCADAHost As ClassRemoteSCADAHostServer In RemoteSCADAHostServers.Values
                    ' A server node name may belong to only one entry, compared exactly with case
                    ' counted. The entry being edited is skipped by matching its key. For example,
                    ' editing "Server: PLC1 Hosting Name: A" to host name B is allowed, but it is
                    ' refused if some other entry already uses PLC1.
                    If "Server: " & RSCADAHost.ServerNodeName & " Hosting Name: " & RSCADAHost.RemoteSCADAHostingName <> localExistingRemoteSCADAServerString AndAlso RSCADAHost.ServerNodeName = Server Then
                        ErrorReturn(0) = "Error"
                        ErrorReturn(1) = "Server " & Server & " is already setup for hosting from this service"
                        Return ErrorReturn
                    End If
                Next

                If localAdding Then
                    ' This check guards the Add below. Dictionary.Add would throw on a duplicate
                    ' key, and the outer Catch would then report only a generic failure.
                    If RemoteSCADAHostServers.ContainsKey("Server: " & Server & " Hosting Name: " & HostingName) = True Then
                        ErrorReturn(0) = "Error"
                        ErrorReturn(1) = "Server and Hosting Name combination already exist"
                        Return ErrorReturn
                    End If
                    RemoteSCADAHostObject = New ClassRemoteSCADAHostServer
                    RemoteSCADAHostObject.ServerNodeName = Server
                    RemoteSCADAHostObject.RemoteSCADAHostingName = HostingName
                    RemoteSCADAHostObject.EnableHosting = EnableHosting
                    RemoteSCADAHostServers.Add("Server: " & Server & " Hosting Name: " & HostingName, RemoteSCADAHostObject)
                Else
                    If RemoteSCADAHostServers.ContainsKey(localExistingRemoteSCADAServerString) Then
                        Dim NewKey As Boolean = False
                        ' The key is built from Server and HostingName, so any change to either
                        ' field makes a different key. Such an edit is handled as kill, remove and
                        ' add of a new object, not as an in-place update.
                        If localExistingRemoteSCADAServerString <> "Server: " & Server & " Hosting Name: " & HostingName Then
                            ' This is a name change
                            RemoteSCADAHostObject = DirectCast(RemoteSCADAHostServers.Item(localExistingRemoteSCADAServerString), ClassRemoteSCADAHostServer)
                            ' The old object is killed before it leaves the dictionary, so nothing
                            ' is left running for an entry that is no longer registered.
                            RemoteSCADAHostObject.Kill()
                            RemoteSCADAHostObject = New ClassRemoteSCADAHostServer
                            RemoteSCADAHostServers.Remove(localExistingRemoteSCADAServerString)
                            NewKey = True
                        Else
                            ' The key is unchanged, so the object stays in place and only its
                            ' fields are overwritten below.
                            RemoteSCADAHostObject = DirectCast(RemoteSCADAHostServers.Item(localExistingRemoteSCADAServerString), ClassRemoteSCADAHostServer)
                        End If
                        RemoteSCADAHostObject.ServerNodeName = Server
                        RemoteSCADAHostObject.RemoteSCADAHostingName = HostingName
                        RemoteSCADAHostObject.EnableHosting = EnableHosting
                        ' Only a renamed entry needs inserting again. An unchanged key still
                        ' points at the object that was just updated.
                        If NewKey Then
                            RemoteSCADAHostServers.Add("Server: " & Server & " Hosting Name: " & HostingName, RemoteSCADAHostObject)
                        End If
                    Else
                        ErrorReturn(0) = "Error"
                        ErrorReturn(1) = "Server and Hosting Name does not exist"
                        Return ErrorReturn
                    End If
                End If
            End SyncLock

            ' Callers tell success from failure by element 0. Success returns just one element,
            ' and errors return two.
            Dim ReturnObjects(0) As String
            ReturnObjects(0) = "Success"
            Return ReturnObjects

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localSetRemoteSCADAHostingProperties: Main Exception: " & ex.Message)
            Dim ReturnObjects(1) As String
            ReturnObjects(0) = "Error"
            ReturnObjects(1) = "Error setting Live Data Cloud Server Properties"
            Return ReturnObjects
        End Try

    End Function

    ''' <summary>
    ''' The background pass has four steps. It empties the global send queue into each connected
    ''' node's queue, and records sends for unknown nodes as responses with a Nothing value. It then
    ''' expires at most one connected node whose watchdog ran out, and prunes the did-not-return
    ''' table. Finally it drops at most one node that has been trying for over a minute.
    ''' </summary>
    Private Shared Sub ProcessRemoteSCADAHosting(ByVal state As Object)
        'Runs on a timer
        If m_InProcessRemoteSCADAHosting = True Then Exit Sub
        ' One UTC time is taken per pass and used for every watchdog comparison, so all nodes are
        ' judged against the same moment.
        Dim CurrentTime As DateTime = DateTime.UtcNow
        m_InProcessRemoteSCADAHosting = True
        ' Incremented on every pass that gets past the reentrancy guard.
        OASProcess.ThreadCountProcessRemoteSCADAHosting += 1
        ' Wrap example: a count of 1001 is greater than 1000 and goes back to 1, while a count of
        ' 1000 becomes 1001.
        If m_ProcessRemoteSCADAHostingCount > 1000 Then
            m_ProcessRemoteSCADAHostingCount = 1
        Else
            m_ProcessRemoteSCADAHostingCount += 1
        End If

        Dim CurrentNode As ClassRemoteSCADAHostingNode
        Dim Send, SendObject As ClassRemoteSCADASend
        Dim QueueCount As Integer
        Dim ToSend() As ClassRemoteSCADASend
        ' The queue is copied and cleared in one locked step. Producers adding to the queue are
        ' blocked only for that short moment, and no send is lost or taken twice.
        SyncLock RemoteSCADAHostingSendQueue
            QueueCount = RemoteSCADAHostingSendQueue.Count
            If QueueCount > 0 Then
                ReDim ToSend(QueueCount - 1)
                RemoteSCADAHostingSendQueue.CopyTo(ToSend, 0)
                RemoteSCADAHostingSendQueue.Clear()
            End If
        End SyncLock

        ' This lock stays held for the routing, the watchdog and the did-not-return cleanup. A
        ' concurrent GetRemoteSCADAHostingData waits until it is released, so a node cannot be
        ' created or fetched halfway through a pass.
        SyncLock RemoteSCADAHostingNodesConnected
            'Put all the items from send queue into the appropriate Node Connected Send Queues
            If QueueCount > 0 Then
                For Each Send In ToSend
                    ' Sends are routed by ClientNodeName, which must equal the hosting name that
                    ' the node used as its key in GetRemoteSCADAHostingData. Any other value falls
                    ' into the Else branch and is answered with a Nothing response.
                    If RemoteSCADAHostingNodesConnected.ContainsKey(Send.ClientNodeName) Then
                        CurrentNode = DirectCast(RemoteSCADAHostingNodesConnected.Item(Send.ClientNodeName), ClassRemoteSCADAHostingNode)
                        SyncLock CurrentNode.SendQueue
                            CurrentNode.SendQueue.Enqueue(Send)
                        End SyncLock
                    Else
                        SyncLock RemoteSCADAHostingResponseHashtable
                            ' The ContainsKey guard stops Dictionary.Add from throwing when two
                            ' sends carry the same GUID.
                            If RemoteSCADAHostingResponseHashtable.ContainsKey(Send.GUIDFromClientNode) = False Then RemoteSCADAHostingResponseHashtable.Add(Send.GUIDFromClientNode, Nothing)
                        End SyncLock
                    End If
                Next
            End If

            'Now process all the connected nodes to see if they have timed out 
            For Each RemoteSCADAHostingNodesConnectedKVP As KeyValuePair(Of String, Object) In RemoteSCADAHostingNodesConnected
                ' The value is cast without a check, so only ClassRemoteSCADAHostingNode objects
                ' may be stored in RemoteSCADAHostingNodesConnected.
                CurrentNode = DirectCast(RemoteSCADAHostingNodesConnectedKVP.Value, ClassRemoteSCADAHostingNode)

                'This is not the best fix, but the PLC stops running and comes back at about a 10,000 hour run time on the internal clock.
                If CurrentTime.AddMinutes(10) < CurrentNode.LastTimeAccessed Or CurrentTime.AddMinutes(-10) > CurrentNode.LastTimeAccessed Then
                    CurrentNode.LastTimeAccessed = CurrentTime
                End If

                ' The watchdog fires when the last access is older than ClientWatchDogRate
                ' seconds. With a rate of 60, a node last seen 90 seconds ago is dead, and one
                ' seen 30 seconds ago is kept. Because of the 10-minute reset above, a rate of 600
                ' seconds or more can never fire here.
                If CurrentTime.AddSeconds(-ModuleCommon.ClientWatchDogRate) > CurrentNode.LastTimeAccessed Then
                    'The Client Node is dead
                    'Add all the items in the sendqueue to the RemoteSCADAHostingResponseHashtable since nothing can read or write to them as no one is listening
                    SyncLock RemoteSCADAHostingResponseHashtable
                        ' Every send still waiting for the dead node gets a Nothing response
                        ' entry, so none of them stays waiting. A log line is written only when a
                        ' GUID is added for the first time.
                        Do Until CurrentNode.SendQueue.Count = 0
                            Dim oTemp As Object = Nothing
                            CurrentNode.SendQueue.TryDequeue(oTemp)
                            SendObject = DirectCast(oTemp, ClassRemoteSCADASend)
                            If RemoteSCADAHostingResponseHashtable.ContainsKey(SendObject.GUIDFromClientNode) = False Then
                                RemoteSCADAHostingResponseHashtable.Add(SendObject.GUIDFromClientNode, Nothing)
                                If OASLogs.m_LogErrors Then OASLogs.LogError("Remote SCADA Hosting Node " & SendObject.ClientNodeName & " is disconnecting due to Watchog Timeout")
                            End If
                        Loop
                    End SyncLock
                    ' Only one node is removed, then the loop exits, because removing from a
                    ' Dictionary during For Each breaks the enumerator. Other expired nodes are
                    ' removed on later passes, 30 ms apart.
                    RemoteSCADAHostingNodesConnected.Remove(RemoteSCADAHostingNodesConnectedKVP.Key)
                    Exit For
                End If
            Next

            ' A GUID found in both tables is removed from both. Otherwise the entry is kept until
            ' its stored time is more than one hour older than UtcNow, so the stored times must be
            ' UTC for that hour to be measured correctly.
            SyncLock RemoteSCADAHostingResponsesThatDidNotReturn
                If RemoteSCADAHostingResponsesThatDidNotReturn.Count > 0 Then
                    Dim ToDeleteList As New List(Of Object)
                    Dim GUIDFromClientNode As String
                    Dim TimeSent As DateTime
                    Dim OneHourAgo As DateTime = DateTime.UtcNow.AddHours(-1)
                    SyncLock RemoteSCADAHostingResponseHashtable
                        For Each RemoteSCADAHostingResponsesThatDidNotReturnKVP As KeyValuePair(Of String, Object) In RemoteSCADAHostingResponsesThatDidNotReturn
                            GUIDFromClientNode = RemoteSCADAHostingResponsesThatDidNotReturnKVP.Key
                            If RemoteSCADAHostingResponseHashtable.ContainsKey(GUIDFromClientNode) Then
                                RemoteSCADAHostingResponseHashtable.Remove(GUIDFromClientNode)
                                ToDeleteList.Add(GUIDFromClientNode)
                            Else
                                TimeSent = CDate(RemoteSCADAHostingResponsesThatDidNotReturnKVP.Value)
                                If OneHourAgo > TimeSent Then
                                    ToDeleteList.Add(GUIDFromClientNode)
                                End If
                            End If
                        Next
                    End SyncLock
                    ' Deletions are collected first and applied after the enumeration, because
                    ' removing keys while enumerating the same Dictionary would throw.
                    If ToDeleteList.Count > 0 Then
                        For Each ItemToDelete As String In ToDeleteList
                            If RemoteSCADAHostingResponsesThatDidNotReturn.ContainsKey(ItemToDelete) Then RemoteSCADAHostingResponsesThatDidNotReturn.Remove(ItemToDelete)
                        Next
                    End If
                End If
            End SyncLock
        End SyncLock

        ' Same clock-jump reset and the same one-removal-per-pass rule as for connected nodes, but
        ' with a fixed one-minute limit instead of ClientWatchDogRate.
        SyncLock RemoteSCADAHostingNodesThatAreTrying
            For Each RemoteSCADAHostingNodesThatAreTryingKVP As KeyValuePair(Of String, Object) In RemoteSCADAHostingNodesThatAreTrying
                CurrentNode = DirectCast(RemoteSCADAHostingNodesThatAreTryingKVP.Value, ClassRemoteSCADAHostingNode)

                'This is not the best fix, but the PLC stops running and comes back at about a 10,000 hour run time on the internal clock.
                If CurrentTime.AddMinutes(10) < CurrentNode.LastTimeAccessed Or CurrentTime.AddMinutes(-10) > CurrentNode.LastTimeAccessed Then
                    CurrentNode.LastTimeAccessed = CurrentTime
                End If

                'Only give one minute for the object to be instantiated
                If CurrentTime.AddMinutes(-1) > CurrentNode.LastTimeAccessed Then
                    'The Client Node was dead for too long and never got instantiated 

                    RemoteSCADAHostingNodesThatAreTrying.Remove(RemoteSCADAHostingNodesThatAreTryingKVP.Key)
                    Exit For
                End If
            Next
        End SyncLock

        ' Reached only after every step of the pass. Until then, later timer ticks return at the
        ' guard.
        m_InProcessRemoteSCADAHosting = False

    End Sub
    ''' <summary>
    ''' A live data cloud node's fetch (LDCMode 4): gets or makes the node under its hosting name,
    ''' marks it accessed and hands over the requests queued for it. Nothing when hosting is
    ''' restricted (DisableRemoteSCADAHosting) and the name is not in AllowedRemoteSCADAHostingNames.
    ''' </summary>
    Friend Shared Function GetRemoteSCADAHostingData(ByVal HostingName As String, ByVal InstanceGUID As String) As ClassRemoteSCADASend()
        ' When restricted, the name is upper-cased only for the allow-list check. The node table
        ' below still uses the name exactly as given, so "Line2" and "LINE2" become separate
        ' nodes.
        If DisableRemoteSCADAHosting Then
            SyncLock AllowedRemoteSCADAHostingNames
                If Not AllowedRemoteSCADAHostingNames.ContainsKey(HostingName.ToUpper) Then Return Nothing
            End SyncLock
        End If
        ' This lock is shared with the timer pass, so a fetch waits while sends are being routed
        ' and nodes expired.
        SyncLock RemoteSCADAHostingNodesConnected
            Dim Node As ClassRemoteSCADAHostingNode
            If RemoteSCADAHostingNodesConnected.ContainsKey(HostingName) Then
                Node = DirectCast(RemoteSCADAHostingNodesConnected(HostingName), ClassRemoteSCADAHostingNode)
            Else
                ' InstanceGUID is used only when the node is first created. A later call with a
                ' different GUID still gets the existing node.
                Node = New ClassRemoteSCADAHostingNode(HostingName, InstanceGUID)
                RemoteSCADAHostingNodesConnected.Add(HostingName, Node)
            End If
            ' This refresh is what keeps the timer's watchdog from expiring the node. A node that
            ' stops calling is dropped once ClientWatchDogRate seconds have passed.
            Node.LastTimeAccessed = DateTime.UtcNow
            Dim Sends As New List(Of ClassRemoteSCADASend)
            Dim Send As Object = Nothing
            ' Hands over everything queued at this moment, in queue order. An empty queue gives an
            ' empty array, which differs from the Nothing returned when the name is not allowed.
            While Node.SendQueue.TryDequeue(Send)
                Sends.Add(DirectCast(Send, ClassRemoteSCADASend))
            End While
            Return Sends.ToArray()
        End SyncLock
    End Function
    ''' <summary>
    ''' localArray must be {version, EnableHosting, Server, HostingName}. For example, {1, True,
    ''' "PLC1", "Line2"} adds the key "Server: PLC1 Hosting Name: Line2". The rights check runs
    ''' before the null check. Returns {"Success"} or {"Error", message}.
    ''' </summary>
    Friend Shared Function localAddRemoteSCADAHostServer(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal localArray() As Object) As String()
        Dim ErrorString As String = ""
        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddRemoteSCADAHostServers", ErrorString, False) = False Then
            Dim ErrorReturn(1) As String
            ErrorReturn(0) = "Error"
            ErrorReturn(1) = "Invalid Security Access for Adding Remote SCADA Host Servers" & vbCrLf & vbCrLf & ErrorString
            Return ErrorReturn
        End If
        SyncLock RemoteSCADAHostServers
            If localArray Is Nothing Then
                Dim ErrorReturn(1) As String
                ErrorReturn(0) = "Error"
                ErrorReturn(1) = "Object Array is null"
                Return ErrorReturn
            End If
            ' With a version below 1 the whole block is skipped, and "Success" is returned without
            ' adding anything.
            If CInt(localArray(0)) >= 1 Then
                Dim EnableHosting = CBool(localArray(1))
                Dim Server As String = CStr(localArray(2))
                Dim HostingName As String = CStr(localArray(3))

                If Server = "" Then
                    Dim ErrorReturn(1) As String
                    ErrorReturn(0) = "Error"
                    ErrorReturn(1) = "Server Name is blank"
                    Return ErrorReturn
                End If
                If HostingName = "" Then
                    Dim ErrorReturn(1) As String
                    ErrorReturn(0) = "Error"
                    ErrorReturn(1) = "Hosting Name is blank"
                    Return ErrorReturn
                End If
                If HostingName.Contains(".") Then
                    Dim ErrorReturn(1) As String
                    ErrorReturn(0) = "Error"
                    ErrorReturn(1) = "Hosting Name cannot contain a period."
                    Return ErrorReturn
                End If
                Dim RemoteSCADAServerToMap As ClassRemoteSCADAHostServer
                For Each RSCADAHost As ClassRemoteSCADAHostServer In RemoteSCADAHostServers.Values
                    ' Server names are compared here ignoring case. PLC1 and plc1 therefore count
                    ' as the same server and cannot both be added.
                    If RSCADAHost.ServerNodeName.ToUpper = Server.ToUpper Then
                        Dim ErrorReturn(1) As String
                        ErrorReturn(0) = "Error"
                        ErrorReturn(1) = "Server " & Server & " is already setup for hosting from this service"
                        Return ErrorReturn
                    End If
                Next

                If RemoteSCADAHostServers.ContainsKey("Server: " & Server & " Hosting Name: " & HostingName) = True Then
                    Dim ErrorReturn(1) As String
                    ErrorReturn(0) = "Error"
                    ErrorReturn(1) = "Server and Hosting Name combination already exist"
                    Return ErrorReturn
                End If
                RemoteSCADAServerToMap = New ClassRemoteSCADAHostServer
                RemoteSCADAServerToMap.ServerNodeName = Server
                RemoteSCADAServerToMap.RemoteSCADAHostingName = HostingName
                RemoteSCADAServerToMap.EnableHosting = EnableHosting
                ' The key is built from the same fields that were just stored on the object,
                ' keeping the key and fields in agreement as the other methods expect.
                RemoteSCADAHostServers.Add("Server: " & Server & " Hosting Name: " & HostingName, RemoteSCADAServerToMap)
            End If
        End SyncLock
        Dim ErrorReturn2(0) As String
        ErrorReturn2(0) = "Success"
        Return ErrorReturn2
    End Function

    ''' <summary>
    ''' localServerNodeNameAndHostingName must be the full registry key, for example "Server: PLC1
    ''' Hosting Name: Line2". The caller needs the "DeleteRemoteSCADAHostServers" right.
    ''' </summary>
    Friend Shared Function localDeleteRemoteSCADAHostServer(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal localServerNodeNameAndHostingName As String) As String()
        Dim ErrorString As String = ""

        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "DeleteRemoteSCADAHostServers", ErrorString, False) = False Then
            Dim ErrorReturn(1) As String
            ErrorReturn(0) = "Error"
            ErrorReturn(1) = "Invalid Security Access for Setting Live Data Cloud Servers" & vbCrLf & vbCrLf & ErrorString
            Return ErrorReturn
        End If
        SyncLock RemoteSCADAHostServers
            If RemoteSCADAHostServers.ContainsKey(localServerNodeNameAndHostingName) Then
                Dim ObjectToKill As ClassRemoteSCADAHostServer = DirectCast(RemoteSCADAHostServers.Item(localServerNodeNameAndHostingName), ClassRemoteSCADAHostServer)
                ' Kill runs before removal, as in the rename path of
                ' localSetRemoteSCADAHostingProperties.
                ObjectToKill.Kill()
                RemoteSCADAHostServers.Remove(localServerNodeNameAndHostingName)
            Else
                Dim ErrorReturn(1) As String
                ErrorReturn(0) = "Error"
                ErrorReturn(1) = "Server and Hosting Name Does Not Exist"
                Return ErrorReturn
            End If
        End SyncLock
        Dim ErrorReturn2(0) As String
        ErrorReturn2(0) = "Success"
        Return ErrorReturn2

    End Function

    ''' <summary>
    ''' Writes the registry as a sequence of BinaryFormatter values: the Integer version 1, the
    ''' Integer entry count, then for each entry its key, EnableHosting, ServerNodeName and
    ''' HostingName. localLoadRemoteSCADAHostServersConfiguration reads them back in exactly this
    ''' order.
    ''' </summary>
    Friend Shared Function localSaveRemoteSCADAHostServersConfiguration(ByVal ConfigurationFilePath As String) As String()
        Dim ReturnObjects(1) As String
        Try
            If ConfigurationFilePath = "" Then
                ReturnObjects(0) = "Error"
                ReturnObjects(1) = "Cannot Save Live Data Cloud Configuration, File Name is Blank"
                Return ReturnObjects
            ElseIf ConfigurationFilePath = "ConfigFiles" Then
                ReturnObjects(0) = "Error"
                ReturnObjects(1) = "Cannot Save Live Data Cloud Configuration, File Name is not specified"
                Return ReturnObjects
            End If

            ' Example: "ConfigFiles\Plant.RemoteSCADAHosting" loses its first 12 characters,
            ' leaving "Plant.RemoteSCADAHosting", which is appended to configFilesDir and the separator.
            If ConfigurationFilePath.StartsWith("ConfigFiles\") Or ConfigurationFilePath.StartsWith("ConfigFiles/") Then
                ConfigurationFilePath = ConfigurationFilePath.Remove(0, 12)
                ConfigurationFilePath = OASSystem.configFilesDir & System.IO.Path.DirectorySeparatorChar & ConfigurationFilePath
            End If
            ' A single leading backslash means a path relative to OASSystem.baseDir. The backslash
            ' is dropped and baseDir is put in front. A path starting with "\\" is left unchanged.
            If ConfigurationFilePath.StartsWith("\") AndAlso ConfigurationFilePath.StartsWith("\\") = False Then
                ConfigurationFilePath = OASSystem.baseDir & ConfigurationFilePath.Remove(0, 1)
            End If
            Dim OriginalPath As String = ConfigurationFilePath
            ' OASConvert.SetConfigFilePath is applied with the required extension. Any change it
            ' makes, compared ignoring case, means the requested path is refused.
            ConfigurationFilePath = OASConvert.SetConfigFilePath(ConfigurationFilePath, ".RemoteSCADAHosting")

            If OriginalPath.ToLower <> ConfigurationFilePath.ToLower Then
                ReturnObjects(0) = "Error"
                ReturnObjects(1) = "File must be saved to " & OASSystem.configFilesDir & " directory with file extension .RemoteSCADAHosting"
                Return ReturnObjects
            End If
            Try
                ' FileMode.Create replaces an existing file of the same name.
                Dim FileNumber As New IO.FileStream(ConfigurationFilePath, IO.FileMode.Create)
                Dim myBinaryFormatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                ' TypeOnlyBinder.Default is set on this formatter and again on the load side.
                myBinaryFormatter.Binder = TypeOnlyBinder.Default
                Dim LDCVersion As Integer = 1
                myBinaryFormatter.Serialize(FileNumber, LDCVersion)
                ' The registry lock is held while writing, so the count written above it matches
                ' the number of entries that follow.
                SyncLock RemoteSCADAHostServers
                    Dim GroupCount As Integer = RemoteSCADAHostServers.Count
                    myBinaryFormatter.Serialize(FileNumber, GroupCount)
                    If GroupCount > 0 Then
                        For Each RemoteSCADAHostingServerKVP As KeyValuePair(Of String, Object) In RemoteSCADAHostServers
                            ' An exception while writing one entry is swallowed so the loop goes
                            ' on to the next entry.
                            Try
                                Dim GroupName As String = RemoteSCADAHostingServerKVP.Key
                                myBinaryFormatter.Serialize(FileNumber, GroupName)
                                Dim RemoteSCADAHostObject As ClassRemoteSCADAHostServer = DirectCast(RemoteSCADAHostingServerKVP.Value, ClassRemoteSCADAHostServer)
                                'Now save all the properties
                                myBinaryFormatter.Serialize(FileNumber, RemoteSCADAHostObject.EnableHosting)
                                myBinaryFormatter.Serialize(FileNumber, RemoteSCADAHostObject.ServerNodeName)
                                myBinaryFormatter.Serialize(FileNumber, RemoteSCADAHostObject.RemoteSCADAHostingName)
                            Catch
                            End Try
                        Next
                    End If
                End SyncLock
                FileNumber.Close()
                ' The path is recorded only after the file has been closed without error.
                m_LastUsedRemoteSCADAHostServersConfigurationFilePath = ConfigurationFilePath
            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("SaveRemoteSCADAHostServers: Exception: " & ex.Message)
                ReDim ReturnObjects(1)
                ReturnObjects(0) = "Error"
                ReturnObjects(1) = "Error Saving Remote SCADA Host Servers Configuration"
                Return ReturnObjects
            End Try
            ReDim ReturnObjects(0)
            ReturnObjects(0) = "Success"
            Return ReturnObjects
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localSaveRemoteSCADAHostServers: Main Exception")
            ReDim ReturnObjects(1)
            ReturnObjects(0) = "Error"
            ReturnObjects(1) = "Error saving Remote SCADA Host Servers configuration"
            Return ReturnObjects
        End Try
    End Function

    ''' <summary>
    ''' Replaces the registry contents with the entries in the file. An entry missing from the file
    ''' is killed and removed. A file entry not yet registered is added, taking its EnableHosting
    ''' from the file. An entry present in both keeps its current object and its current
    ''' EnableHosting.
    ''' </summary>
    Public Shared Function localLoadRemoteSCADAHostServersConfiguration(ByVal ConfigurationFilePath As String, Optional ByVal localMasterOverride As Boolean = True) As String()
        Dim ReturnObjects(1) As String
        Dim FileNumber As IO.FileStream = Nothing
        Dim GroupsInFile As New Generic.Dictionary(Of String, Object)
        Try
            If ConfigurationFilePath = "" Then
                ReturnObjects(0) = "Error"
                ReturnObjects(1) = "Cannot Load Live Data Cloud Configuration, File Name is Blank"
                Return ReturnObjects
            ElseIf ConfigurationFilePath = "ConfigFiles" Then
                ReturnObjects(0) = "Error"
                ReturnObjects(1) = "Cannot Load Live Data Cloud Configuration, File Name is not specified"
                Return ReturnObjects
            End If

            ' Path resolution repeats the save's first two rules. It then adds two more: a bare
            ' file name goes under configFilesDir, and a missing .RemoteSCADAHosting extension is
            ' appended.
            If ConfigurationFilePath.StartsWith("ConfigFiles\") Or ConfigurationFilePath.StartsWith("ConfigFiles/") Then
                ConfigurationFilePath = ConfigurationFilePath.Remove(0, 12)
                ConfigurationFilePath = OASSystem.configFilesDir & System.IO.Path.DirectorySeparatorChar & ConfigurationFilePath
            End If
            If ConfigurationFilePath.StartsWith("\") AndAlso ConfigurationFilePath.StartsWith("\\") = False Then
                ConfigurationFilePath = OASSystem.baseDir & ConfigurationFilePath.Remove(0, 1)
            End If
            If ConfigurationFilePath.LastIndexOf(IO.Path.DirectorySeparatorChar) < 0 Then
                ConfigurationFilePath = OASSystem.configFilesDir & IO.Path.DirectorySeparatorChar & ConfigurationFilePath
            End If
            If ConfigurationFilePath.ToLower.EndsWith(".remotescadahosting") = False Then
                ConfigurationFilePath = ConfigurationFilePath & ".RemoteSCADAHosting"
            End If
            ' As a save, a load asked by a user reads only a file of the ConfigFiles directory.
            If Not localMasterOverride AndAlso ConfigurationFilePath.ToLower <> OASConvert.SetConfigFilePath(ConfigurationFilePath, ".RemoteSCADAHosting").ToLower Then
                ReturnObjects(0) = "Error"
                ReturnObjects(1) = "File must be loaded from " & OASSystem.configFilesDir & " directory with file extension .RemoteSCADAHosting"
                Return ReturnObjects
            End If
            FileNumber = New IO.FileStream(ConfigurationFilePath, IO.FileMode.Open, IO.FileAccess.Read)
            Dim myBinaryFormatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
            myBinaryFormatter.Binder = TypeOnlyBinder.Default
            ' This first Integer is the format version that the save writes (1). Only when it is
            ' at least 1 is the next Integer, the entry count, read and used as the loop bound.
            Dim GroupCount As Integer = CInt(myBinaryFormatter.Deserialize(FileNumber))
            If GroupCount >= 1 Then
                For X As Integer = 0 To CInt(myBinaryFormatter.Deserialize(FileNumber)) - 1
                    Try
                        ' The stored key is read to keep the stream aligned, but it is not used.
                        ' The key is rebuilt from Server and HostingName below.
                        Dim GroupName As String = CStr(myBinaryFormatter.Deserialize(FileNumber))
                        Dim ReadyToEnable As Boolean = CBool(myBinaryFormatter.Deserialize(FileNumber))
                        Dim Server As String = CStr(myBinaryFormatter.Deserialize(FileNumber))
                        Dim HostingName As String = CStr(myBinaryFormatter.Deserialize(FileNumber))
                        Dim RemoteSCADAServer As New ClassRemoteSCADAHostServer
                        RemoteSCADAServer.ServerNodeName = Server
                        RemoteSCADAServer.RemoteSCADAHostingName = HostingName
                        RemoteSCADAServer.ReadyToEnable = ReadyToEnable
                        ' All four values are read before this Add. A rebuilt key that repeats an
                        ' earlier one therefore throws here, drops only that entry, and leaves the
                        ' stream positioned at the next record.
                        GroupsInFile.Add("Server: " & Server & " Hosting Name: " & HostingName, RemoteSCADAServer)
                    Catch
                    End Try
                Next
            End If

            ' Removals are collected first because the registry cannot change while its Values are
            ' being enumerated.
            Dim ServersToDelete As New List(Of Object)
            Dim RemoteSCADAServerToMap As ClassRemoteSCADAHostServer
            SyncLock RemoteSCADAHostServers
                For Each RemoteSCADAHost As ClassRemoteSCADAHostServer In RemoteSCADAHostServers.Values
                    ' Example: the registry holds A and B and the file holds B and C. A is killed
                    ' and removed, B is left exactly as it is, and C is added.
                    If GroupsInFile.ContainsKey("Server: " & RemoteSCADAHost.ServerNodeName & " Hosting Name: " & RemoteSCADAHost.RemoteSCADAHostingName) = False Then
                        ServersToDelete.Add(RemoteSCADAHost)
                    End If
                Next
                If ServersToDelete.Count > 0 Then
                    For Each RSCADAHost As ClassRemoteSCADAHostServer In ServersToDelete

                        RSCADAHost.Kill()
                        ' The removal key is rebuilt from the object's fields, so it finds the
                        ' entry only while its key and fields still agree.
                        RemoteSCADAHostServers.Remove("Server: " & RSCADAHost.ServerNodeName & " Hosting Name: " & RSCADAHost.RemoteSCADAHostingName)

                    Next
                End If
                For Each ThisObject As ClassRemoteSCADAHostServer In GroupsInFile.Values
                    If RemoteSCADAHostServers.ContainsKey("Server: " & ThisObject.ServerNodeName & " Hosting Name: " & ThisObject.RemoteSCADAHostingName) = False Then
                        RemoteSCADAServerToMap = New ClassRemoteSCADAHostServer
                        RemoteSCADAServerToMap.ServerNodeName = ThisObject.ServerNodeName
                        RemoteSCADAServerToMap.RemoteSCADAHostingName = ThisObject.RemoteSCADAHostingName
                        ' ReadyToEnable carries the EnableHosting value that was read from the
                        ' file.
                        RemoteSCADAServerToMap.EnableHosting = ThisObject.ReadyToEnable
                        RemoteSCADAHostServers.Add("Server: " & ThisObject.ServerNodeName & " Hosting Name: " & ThisObject.RemoteSCADAHostingName, RemoteSCADAServerToMap)
                    End If
                Next
            End SyncLock
            FileNumber.Close()
            m_LastUsedRemoteSCADAHostServersConfigurationFilePath = ConfigurationFilePath
        Catch ex As Exception
            ' On any failure the stream is closed on a best-effort basis, and the generic error
            ' pair is returned.
            If OASLogs.m_LogErrors Then OASLogs.LogError("LoadRemoteSCADAHostServersConfiguration: Exception")
            Try
                If FileNumber IsNot Nothing Then FileNumber.Close()
            Catch
            End Try
            ReturnObjects(0) = "Error"
            ReturnObjects(1) = "Error Loading Remote SCADA Host Servers Configuration"
            Return ReturnObjects
        End Try
        ReDim ReturnObjects(0)
        ReturnObjects(0) = "Success"
        Return ReturnObjects
    End Function
    ''' <summary>
    ''' The first non-empty line is the header. The delimiter is the character right after "Server
    ''' Node Name", with a comma as the default. For example, "Server Node Name;Remote SCADA Hosting
    ''' Name;Enable Hosting;Last Column" splits on ";". Columns are found by trimmed name; Server
    ''' Node Name and Remote SCADA Hosting Name are required. Each later line is one record.
    ''' </summary>
    Friend Shared Function localCSVImportRemoteSCADAHostServers(ByVal CSVRemoteSCADAStrings() As String) As String()
        Dim ErrorReturn(1) As String
        Try
            Dim ToReturn As String = "? Remote SCADA Host Servers Imported Successfully"
            Dim ErrorInRows As String = ""
            Dim TempString As String = ""
            Dim Line As String
            Dim Values() As String
            Dim AddedCount As Integer = 0
            Dim UpdatedCount As Integer = 0
            Dim i As Integer, j As Integer, p As Integer
            Dim FoundStringCount As Integer
            Dim FoundString As Boolean
            Dim Counter As Integer
            Dim RowCounter As Integer = 0
            Dim ServerIndex As Integer = -1
            Dim HostingNameIndex As Integer = -1
            Dim EnableHostingIndex As Integer = -1
            Dim ServerNodeName As String
            Dim HostingName As String
            Dim EnableHosting As Boolean = False
            Dim ActualValues() As Object = {}  'This is for actual data specified for data logs and trends
            Dim RemoteSCADARecordFieldLength As Integer
            Dim RemoteSCADARecordField As String
            Dim SplitOnChar As String = ","
            Dim FirstChar As Integer
            Dim SkipNext As Boolean
            Dim NumberOfDoubleQuotes As Integer
            Dim QuotePaired As Boolean

            ' Only arrays with at least two lines are processed. A header alone, or a single line,
            ' skips the loop and reports "Success" with zero added and zero updated.
            If CSVRemoteSCADAStrings.GetLength(0) - 1 > 0 Then
                SyncLock RemoteSCADAHostServers
                    For Each Line In CSVRemoteSCADAStrings
                        ' TempString stays empty until the first non-empty line. That line is
                        ' treated as the header, and every line after it is data.
                        If TempString = "" Then
                            TempString = Line
                            j = TempString.IndexOf("Server Node Name")
                            If j >= 0 Then
                                If TempString.Length > j + 16 Then
                                    SplitOnChar = TempString.Substring(j + 16, 1)
                                End If
                            End If
                            Dim ColumnNames() As String = Line.Split(SplitOnChar, StringSplitOptions.None)
                            FoundStringCount = ColumnNames.GetLength(0)
                            Counter = -1
                            For Each ColumnName In ColumnNames
                                Counter += 1
                                Select Case ColumnName.Trim
                                    Case "Server Node Name"
                                        ServerIndex = Counter
                                    Case "Remote SCADA Hosting Name"
                                        HostingNameIndex = Counter
                                    Case "Enable Hosting"
                                        EnableHostingIndex = Counter
                                End Select
                            Next
                            If ServerIndex < 0 Then
                                ErrorReturn(0) = "Error"
                                ErrorReturn(1) = "No Remote SCADA Host Servers were imported.  Server Node Name column is required"
                                Return ErrorReturn
                            Else
                                If HostingNameIndex < 0 Then
                                    ErrorReturn(0) = "Error"
                                    ErrorReturn(1) = "No Remote SCADA Host Servers were imported.  Remote SCADA Hosting Name column is required"
                                    Return ErrorReturn
                                End If
                            End If
                        Else
                            Values = {}
                            RemoteSCADARecordFieldLength = Line.Length
                            RemoteSCADARecordField = ""
                            If RemoteSCADARecordFieldLength > 0 Then
                                For i = 0 To RemoteSCADARecordFieldLength - 1
                                    ' A delimiter ends the current field. If the next character is
                                    ' a double quote and at least two characters follow the
                                    ' delimiter, quoted mode starts: i skips past the delimiter
                                    ' and the opening quote, and j gathers characters until the
                                    ' closing quote.
                                    If Line(i) = SplitOnChar Then
                                        ReDim Preserve Values(Values.GetLength(0))
                                        Values(Values.GetLength(0) - 1) = RemoteSCADARecordField.Trim
                                        RemoteSCADARecordField = ""
                                        If i + 2 < RemoteSCADARecordFieldLength Then
                                            If Line(i + 1) = """"c Then
                                                i += 2
                                                NumberOfDoubleQuotes = 1
                                                SkipNext = False
                                                For j = i To RemoteSCADARecordFieldLength - 1
                                                    If Line(j) = """"c Then
                                                        NumberOfDoubleQuotes += 1
                                                        If j = RemoteSCADARecordFieldLength - 1 Then
                                                            ReDim Preserve Values(Values.GetLength(0))
                                                            Values(Values.GetLength(0) - 1) = RemoteSCADARecordField.Trim
                                                            RemoteSCADARecordField = ""
                                                            i = j
                                                            Exit For
                                                        ElseIf Line(j + 1) = SplitOnChar And NumberOfDoubleQuotes Mod 2 = 0 Then
                                                            ReDim Preserve Values(Values.GetLength(0))
                                                            Values(Values.GetLength(0) - 1) = RemoteSCADARecordField.Trim
                                                            RemoteSCADARecordField = ""
                                                            i = j + 1
                                                            Exit For
                                                        End If
                                                    End If
                                                    If SkipNext Then
                                                        SkipNext = False
                                                    Else
                                                        RemoteSCADARecordField &= Line.Substring(j, 1)
                                                        ' Inside quotes, a doubled quote keeps the first
                                                        ' quote and sets SkipNext to drop the second. "" in
                                                        ' the data therefore becomes a single quote.
                                                        If Line(j) = """"c AndAlso Line(j + 1) = """"c Then SkipNext = True
                                                    End If
                                                Next
                                                If j = RemoteSCADARecordFieldLength - 1 Then i = j
                                            End If
                                        End If
                                    ElseIf i > 0 And i < RemoteSCADARecordFieldLength - 1 Then
                                        ' Outside quoted mode, a quote next to a delimiter is
                                        ' dropped. The Else branch below also drops a quote at the
                                        ' very start or end of the line.
                                        If Not ((Line(i - 1) = SplitOnChar Or Line(i + 1) = SplitOnChar) And Line(i) = """"c) Then
                                            RemoteSCADARecordField &= Line.Substring(i, 1)
                                        End If
                                    ElseIf Line(i) <> """"c Then
                                        RemoteSCADARecordField &= Line.Substring(i, 1)
                                    End If
                                Next
                                ' A trailing empty field is never added, while the header's Split
                                ' does count one. Rows therefore need a non-empty last column,
                                ' which is what the "Last Column" trailer provides.
                                If RemoteSCADARecordField.Length > 0 Then
                                    ReDim Preserve Values(Values.GetLength(0))
                                    Values(Values.GetLength(0) - 1) = RemoteSCADARecordField.Trim
                                    RemoteSCADARecordField = ""
                                End If
                            End If
                            i = CInt(Values.GetLength(0))
                            RowCounter += 1
                            ' A row with a different number of fields than the header is skipped.
                            ' Its 1-based data row number is added to ErrorInRows.
                            If i <> FoundStringCount Then
                                'Wrong Number of Commas or Tabs
                                If ErrorInRows = "" Then
                                    ErrorInRows &= RowCounter.ToString
                                Else
                                    ErrorInRows &= ", " & RowCounter.ToString
                                End If
                            Else
                                'Need to check whether or not they currently exist
                                ServerNodeName = CStr(Values(ServerIndex))
                                HostingName = CStr(Values(HostingNameIndex))
                                ' Without an Enable Hosting column every row gets False. CBool
                                ' accepts the "1" and "0" that the export writes.
                                If EnableHostingIndex > -1 Then EnableHosting = CBool(Values(EnableHostingIndex))

                                ' A hosting name containing a period is listed as a row error and
                                ' skipped. The remaining rows are still imported.
                                If HostingName.Contains(".") Then
                                    If ErrorInRows = "" Then
                                        ErrorInRows &= RowCounter.ToString
                                    Else
                                        ErrorInRows &= ", " & RowCounter.ToString
                                    End If
                                    Continue For 'Allow processing of other servers
                                End If
                                Dim RemoteSCADAServerIsUnique As Boolean = True
                                Dim RemoteSCADAHostObject As ClassRemoteSCADAHostServer
                                For Each RemoteSCADAServer As ClassRemoteSCADAHostServer In RemoteSCADAHostServers.Values
                                    ' Server names are compared ignoring case. A new key whose
                                    ' server already hosts another name is rejected and logged,
                                    ' but it is not counted as a row error.
                                    If RemoteSCADAServer.ServerNodeName.ToUpper = ServerNodeName.ToUpper Then
                                        RemoteSCADAServerIsUnique = False
                                        Exit For
                                    End If
                                Next
                                ' A row whose server and hosting name pair already exists only
                                ' updates EnableHosting and counts as updated, not added.
                                If RemoteSCADAHostServers.ContainsKey("Server: " & ServerNodeName & " Hosting Name: " & HostingName) Then
                                    RemoteSCADAHostObject = DirectCast(RemoteSCADAHostServers.Item("Server: " & ServerNodeName & " Hosting Name: " & HostingName), ClassRemoteSCADAHostServer)
                                    UpdatedCount += 1
                                    RemoteSCADAHostObject.EnableHosting = EnableHosting
                                ElseIf RemoteSCADAServerIsUnique Then
                                    RemoteSCADAHostObject = New ClassRemoteSCADAHostServer
                                    RemoteSCADAHostObject.ServerNodeName = ServerNodeName
                                    RemoteSCADAHostObject.RemoteSCADAHostingName = HostingName
                                    RemoteSCADAHostServers.Add("Server: " & ServerNodeName & " Hosting Name: " & HostingName, RemoteSCADAHostObject)
                                    AddedCount += 1
                                    RemoteSCADAHostObject.EnableHosting = EnableHosting
                                Else
                                    If OASLogs.m_LogErrors Then OASLogs.LogError("Server is already defined to be hosted from this service for Remote SCADA Hosting, CSV record was rejected.")
                                End If
                            End If
                        End If
                    Next
                End SyncLock
            End If
            ' The summary counts are returned either way. With row errors, element 0 is "Error"
            ' but the rows that passed have already been applied.
            Dim Counts As String = AddedCount.ToString & " Remote SCADA Host Servers Added " & vbCrLf & UpdatedCount.ToString & " Remote SCADA Host Servers Updated"
            If ErrorInRows = "" Then
                ErrorReturn(0) = "Success"
                ErrorReturn(1) = Counts
                Return ErrorReturn
            Else
                ErrorReturn(0) = "Error"
                ErrorReturn(1) = "Errors in Rows:" & ErrorInRows & vbCrLf & Counts
                Return ErrorReturn
            End If
        Catch ex As Exception
            ' An exception, for example CBool on text that is not Boolean, aborts the rest of the
            ' import. Entries added before it stay in the registry.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localCSVImportRemoteSCADAHostServers: Main Exception: " & ex.Message)
            ReDim ErrorReturn(1)
            ErrorReturn(0) = "Error"
            ErrorReturn(1) = "Main Exception Error: " & ex.Message
            Return ErrorReturn
        End Try
    End Function

    Friend Shared Function localRemoteSCADAHostServersCSVHeaderString() As String
        ' The three column names are exactly the ones the import searches for. The trailing "Last
        ' Column" keeps each exported row's final field non-empty.
        Return "Server Node Name" & ModuleCommon.CSVDelimiter & "Remote SCADA Hosting Name" & ModuleCommon.CSVDelimiter & "Enable Hosting" & ModuleCommon.CSVDelimiter & "Last Column"
    End Function

    ''' <summary>
    ''' The entries are copied into a SortedList under the registry lock, so rows come out ordered
    ''' by registry key, and formatting runs after the lock is released. Each row is server, hosting
    ''' name, 1 or 0 for EnableHosting, then "Last Column". No header row is included, and the array
    ''' has no "Success" element. An empty registry gives {"Error", message}.
    ''' </summary>
    Friend Shared Function localGetCSVRemoteSCADAHostServers() As String()
        Dim ErrorReturn(1) As String
        Try
            Dim Strings As New List(Of String)
            Dim Found As Integer = 0
            Dim ValueString As String
            Dim SortList As New SortedList
            SyncLock RemoteSCADAHostServers
                For Each RemoteSCADAHostObject As KeyValuePair(Of String, Object) In RemoteSCADAHostServers
                    SortList.Add(RemoteSCADAHostObject.Key, RemoteSCADAHostObject.Value)
                Next
            End SyncLock
            For i As Integer = 0 To SortList.Count - 1
                Dim RemoteSCADAHostObject As ClassRemoteSCADAHostServer = DirectCast(SortList.GetByIndex(i), ClassRemoteSCADAHostServer)
                If RemoteSCADAHostObject IsNot Nothing Then
                    ValueString = ""
                    ' The text fields go through FullConvertForExcel before being joined with
                    ' ModuleCommon.CSVDelimiter, so a delimiter inside a name does not break the
                    ' row apart.
                    ValueString &= ModuleCommon_Status.FullConvertForExcel(RemoteSCADAHostObject.ServerNodeName)
                    ValueString &= ModuleCommon.CSVDelimiter
                    ValueString &= ModuleCommon_Status.FullConvertForExcel(RemoteSCADAHostObject.RemoteSCADAHostingName)
                    ValueString &= ModuleCommon.CSVDelimiter
                    If RemoteSCADAHostObject.EnableHosting = True Then
                        ValueString &= "1"
                    Else
                        ValueString &= "0"
                    End If
                    ValueString &= ModuleCommon.CSVDelimiter
                    ValueString &= "Last Column"
                    Strings.Add(ValueString)
                    Found += 1
                End If
            Next
            If Found > 0 Then
                Return Strings.ToArray
            Else
                ErrorReturn(0) = "Error"
                ErrorReturn(1) = "There are no Remote SCADA Host Servers to Export"
                Return ErrorReturn
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localGetCSVRemoteSCADAHostServers: Main Exception: " & ex.Message)
            ReDim ErrorReturn(1)
            ErrorReturn(0) = "Error"
            ErrorReturn(1) = "Errors performing CSV Export of Remote SCADA Host Servers"
            Return ErrorReturn
        End Try
    End Function

End Class
