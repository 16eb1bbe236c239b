''' <summary>
''' Keeps one client connection object per network node and remote host for the tags that callers
''' ask for, feeds their current values back to the caller, and routes writes to the matching
''' connection. Callers queue tag requests with AddRefreshTags, and removals with RemoveGUID or
''' RemoveTagsInUse. A 30 ms timer, started when RuntimeActive turns True, drains those queues in
''' ProcessValuesMaster, groups tags by a key built from each tag path, creates or updates
''' ClassClientNetworkNode objects, and on every tenth pass handles refresh-all requests and pending
''' removals. Each pass ends by polling every node and raising ValuesChanged with one combined
''' array. The node dictionary also serves as the lock for every node operation, and the name given
''' to the first constructor decides which license flags, credential handling and bad-quality
''' notifications apply.
''' </summary>
Public Class ClassClientTags

    ''' <summary>
    ''' Live connection objects keyed by "node.RemoteSCADAHost.host" as built by
    ''' GetNetworkNodeAndRemoteSCADAHostAndTagFromTag, or by the write helper's key with a
    ''' "_user_password" suffix for credentialed writes; every read or change of it happens under
    ''' SyncLock on this dictionary.
    ''' </summary>
    Private colClientNetworkNodes As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Raised from ProcessValuesFromNodes with all records gathered in one pass and the credential
    ''' key, which is m_UserNamePasswordKey or, for the OPCUA instance, the client user and password
    ''' pair.
    ''' </summary>
    Public Event ValuesChanged(values() As Object, UserNameAndPasswordKey As String)
    Public Event ValuesChangedWithCtx(values() As Object, Ctx As String)
    ''' <summary>
    ''' Raised only by WebClientTags and UIEngine instances, when nodes are stopped or dropped
    ''' during a full refresh; an empty network node is reported as "localhost".
    ''' </summary>
    Public Event SetAsBadQuality(UserNamePasswordKey As String, NetworkNode As String, RemoteSCADAHost As String)

    ''' <summary>
    ''' Guard that makes a timer tick return at once while the previous tick's ProcessValuesMaster
    ''' is still running, so the work of two ticks never interleaves through this path.
    ''' </summary>
    Private m_InProcessValuesMaster As Boolean = False
    ''' <summary>
    ''' Counts completed passes toward m_ProcessValuesSubTarget; at the target of 10 the refresh-all
    ''' and removal steps run, about every 300 ms with the 30 ms timer.
    ''' </summary>
    Private m_ProcessValuesSubCount As Integer = 0
    Private m_ProcessValuesSubTarget As Integer = 10


    ''' <summary>
    ''' Created disabled with infinite due time and period; the RuntimeActive setter starts it at a
    ''' 30 ms period, Shutdown stops it, and StopAllTagClientData stops it for non-MQTT instances
    ''' with Change(-1, -1).
    ''' </summary>
    Private ProcessValuesTimer As New Threading.Timer(AddressOf ProcessValuesMaster, Nothing, Threading.Timeout.Infinite, Threading.Timeout.Infinite)

    ''' <summary>
    ''' Turned on for UIEngine and WebClientTags instances; ProcessValuesFromNodes then limits
    ''' polling to the shared WebsocketUpdateRate interval.
    ''' </summary>
    Private m_UseWebsocketUpdateRate As Boolean = False
    ''' <summary>
    ''' Starts one day in the past so that the first throttled poll in ProcessValuesFromNodes goes
    ''' through.
    ''' </summary>
    Private m_LastWebSocketUpdateTime As Date = DateTime.UtcNow.AddDays(-1)

    'this is not used
    Private CountToExecute As Integer = 0
    ''' <summary>
    ''' Checked by AddRefreshTags, RefreshAllClientTagData and each timer pass; change it through
    ''' the RuntimeActive property so that stopping the nodes and starting the timer happen with it.
    ''' </summary>
    Private m_RuntimeActive As Boolean = False
    Private m_NeedsRuntimeActive As Boolean = False

    Private m_InstanceGUIDToUse As String = "" ' we need the GUID here so that we can create unique tags which this would add on by using the GUID....i.e. there session GUID so that any controls that may be running in the UI can easily find the existing running tag.
    Private m_localInstanceName As String = "" 'this is just a simple decription so that we know what instance is running the services

    ''' <summary>
    ''' Set from the second constructor's DisableWatchDogSetToBadQuality argument and passed to
    ''' every new ClassClientNetworkNode.
    ''' </summary>
    Private m_DisableSetToBadQuality As Boolean = False

    ''' <summary>
    ''' Batches of ClassTagsToRefresh from AddRefreshTags; ProcessValuesMaster swaps in a new queue
    ''' to take everything queued so far in one step.
    ''' </summary>
    Private m_TagsToRefreshQueue As New Concurrent.ConcurrentQueue(Of Object)
    ''' <summary>
    ''' Pending tags for RefreshAllClientTagDataProcess, with the tag name as both key and value so
    ''' repeats collapse; it is also its own lock.
    ''' </summary>
    Private m_RefreshAllClientTagDataTags As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Set when any refresh since the last processing pass asked for a full rebuild; read and reset
    ''' under the same lock as the pending tags.
    ''' </summary>
    Private m_RefreshAllClientTagData_FullRefresh As Boolean = False
    ''' <summary>
    ''' Its negation goes to each new ClassClientNetworkNode; it is set for MQTT and for instance
    ''' GUIDs starting with DBDataChange_Service or Driver_Service.
    ''' </summary>
    Private m_IsDBDataChange_Or_Driver_Service As Boolean = False
    ''' <summary>
    ''' Tag name to ClassTagInUse, which records the instance GUIDs watching that tag; a tag leaves
    ''' through RemoveTagsInUse, or when RemoveGUID reports it is no longer held.
    ''' </summary>
    Private m_colTagsInUse As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Tags waiting for ProcessRemoveClientTagData; RefreshAllClientTagDataProcess deletes an entry
    ''' here when its tag is requested again before the removal runs.
    ''' </summary>
    Private m_ItemsToRemove As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Tag name to the UTC time it was last sent to a node, read by CheckIfTagAddedRecently and
    ''' dropped when the tag is removed.
    ''' </summary>
    Private m_TagsAddedAndAtWhatTime As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Seeded in the constructor with the ServiceTimeUpdate entry, which is indexed in both
    ''' directions.
    ''' </summary>
    Private m_TagIndexList As New Dictionary(Of String, Object)
    Private m_TagIndexByTagList As New Dictionary(Of String, Object)

    ''' <summary>
    ''' License flags chosen from the instance name in the first constructor and handed to every new
    ''' ClassClientNetworkNode; the OPC client flag also turns on extra logging in this class.
    ''' </summary>
    Private m_CheckForWebHMILicense As Boolean
    Private m_CheckForUIEngineLicense As Boolean
    Private m_CheckForOPCClientLicense As Boolean
    Private m_CheckForMQTTLicense As Boolean
    Private m_CheckForKafkaLicense As Boolean
    Private m_CheckForoBIXLicense As Boolean

    ''' <summary>
    ''' Only stored and returned through MasterOverride; no other code in this class reads it.
    ''' </summary>
    Private localMasterOverride As Boolean = False

    ' these options are used for passing in the user name and password instead of being logged to the SCADA Host Computer
    Private m_UserName As String = ""
    Private m_EncrPassword As String = ""
    ''' <summary>
    ''' Set from outside this class; for the OPCUA instance, ProcessValuesFromNodes builds the
    ''' ValuesChanged key from UserNameFromClient and PasswordFromClient instead of from the
    ''' instance credentials.
    ''' </summary>
    Friend UserNameFromClient As String = ""
    Friend PasswordFromClient As String = ""
    Friend EncrPasswordFromClient As String = ""
    ''' <summary>
    ''' True only for the OPCUA instance: AddRefreshTags then files every request under
    ''' m_InstanceGUIDForClient, a GUID made once in the constructor, and value events use the
    ''' client credential key.
    ''' </summary>
    Private m_UseClientKey As Boolean = False
    Private m_InstanceGUIDForClient As String = ""

    'used to combine this to User_Password in all of the Dictionaries so we can pass the which user and password is being used for security to identify which tags the client has
    Private m_UseUserName As Boolean
    ''' <summary>
    ''' Rebuilt by the UserName and EncrPassword setters; for example, user "op" and password "x"
    ''' give "op_x", and when both are empty it falls back to UserNamePasswordKeyBlank.
    ''' </summary>
    Private m_UserNamePasswordKey As String = ""
    'these will be used to refresh all of the clients to update the value changed and connection status
    Private m_RefreshAllClients As Boolean = False
    ''' <summary>
    ''' Set by RefreshAllClients and consumed on the next tenth pass of ProcessValuesMaster, so
    ''' several requests made in between collapse into one.
    ''' </summary>
    Private m_RefreshAllClientsFull As Boolean = False
    Private m_LocalFirstTimeConnection As Boolean = True


    ''' <summary>
    ''' Cache of parsed tag paths for the write methods, with one entry per distinct tag name ever
    ''' written, guarded by locking on itself.
    ''' </summary>
    Private m_TagPathsForGetNetworkNodeAndRemoteSCADAHostAndTagFromTag As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Once True, ProcessValuesMaster no longer waits for the runtime start delay.
    ''' </summary>
    Private m_StartedOnce As Boolean = False

    Private m_IsUIEngine As Boolean = False

    Public Property UseWebsocketUpdateRate As Boolean
        Get
            Return m_UseWebsocketUpdateRate
        End Get
        Set(value As Boolean)
            m_UseWebsocketUpdateRate = value
        End Set
    End Property

    Public Property UserName As String
        Get
            Return m_UserName
        End Get
        Set(value As String)
            ' Only a changed name is pushed to the existing nodes, and any exception there is
            ' swallowed so the local value is still stored; the key below is rebuilt either way.
            If value <> m_UserName Then
                SyncLock colClientNetworkNodes
                    Try
                        For Each client As ClassClientNetworkNode In colClientNetworkNodes.Values
                            client.UserName = value
                        Next
                    Catch
                    End Try
                End SyncLock
            End If
            m_UserName = value
            ' Either part being non-empty gives "user_password"; for example, name "op" with an
            ' empty password gives "op_".
            If m_UserName <> "" Or m_EncrPassword <> "" Then
                m_UserNamePasswordKey = m_UserName & "_" & m_EncrPassword
            Else
                m_UserNamePasswordKey = UserNamePasswordKeyBlank
            End If
        End Set
    End Property

    Public Property EncrPassword As String
        Get
            Return m_EncrPassword
        End Get
        Set(value As String)
            ' Follows the same pattern as UserName: nodes get the new password only when it
            ' differs, then the shared key is rebuilt from both values.
            If value <> m_EncrPassword Then
                SyncLock colClientNetworkNodes
                    Try
                        For Each client As ClassClientNetworkNode In colClientNetworkNodes.Values
                            client.EncrPassword = value
                        Next
                    Catch
                    End Try
                End SyncLock
            End If
            m_EncrPassword = value
            If m_UserName <> "" Or m_EncrPassword <> "" Then
                m_UserNamePasswordKey = m_UserName & "_" & m_EncrPassword
            Else
                m_UserNamePasswordKey = UserNamePasswordKeyBlank
            End If
        End Set
    End Property

    Public Property MasterOverride As Boolean
        Get
            Return localMasterOverride
        End Get
        Set(value As Boolean)
            localMasterOverride = value
        End Set
    End Property

    Public Property RuntimeActive As Boolean
        Get
            Return m_RuntimeActive
        End Get
        Set(value As Boolean)
            ' Only the True-to-False transition stops the nodes; assigning the same value again
            ' only reassigns the field.
            If m_RuntimeActive And Not value Then
                If m_LogTransactionsNetworking Then
                    Dim stb As New System.Text.StringBuilder
                    stb.AppendLine("Instance:" & m_localInstanceName)
                    stb.AppendLine(" RuntimeActive set to False")
                    LogCustomString("Network_ClientTags", stb.ToString)
                End If
                If m_CheckForOPCClientLicense AndAlso m_LogTransactionsOPCUA Then
                    LogCustomString("oas-opc-ua-server", "Client Tags: RuntimeActive set to False")
                End If
                ' Runs while m_RuntimeActive is still True, because the field is assigned only at
                ' the end of the setter.
                StopAllTagClientData()
            End If
            If Not m_RuntimeActive And value Then
                ' Starts the processing timer with a 30 ms first delay and a 30 ms period.
                ProcessValuesTimer.Change(30, 30)
                If m_LogTransactionsNetworking Then
                    Dim stb As New System.Text.StringBuilder
                    stb.AppendLine("Instance:" & m_localInstanceName)
                    stb.AppendLine(" RuntimeActive set to True")
                    LogCustomString("Network_ClientTags", stb.ToString)
                End If
                If m_CheckForOPCClientLicense AndAlso m_LogTransactionsOPCUA Then
                    LogCustomString("oas-opc-ua-server", "Client Tags: RuntimeActive set to True")
                End If
            End If
            m_RuntimeActive = value
        End Set
    End Property


    ''' <summary>
    ''' Ordinal, case-sensitive prefix test; a Nothing name returns False instead of throwing.
    ''' </summary>
    Friend Shared Function IsoBIXInstance(ByVal LocalInstanceName As String) As Boolean
        Return LocalInstanceName IsNot Nothing AndAlso LocalInstanceName.StartsWith("oBIX", StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Instance name prefixes pick the role: UIEngine and WebClientTags use the websocket throttle,
    ''' OPCUA gets a client key and its own GUID, MQTT is treated like a data or driver service,
    ''' Kafka and oBIX set their own license flags. A name matching none of these leaves every
    ''' license flag False.
    ''' </summary>
    Sub New(LocalInstanceName As String)
        m_UserNamePasswordKey = UserNamePasswordKeyBlank
        Me.m_localInstanceName = LocalInstanceName

        If Me.m_localInstanceName.StartsWith("UIEngine") Then
            If m_localInstanceName.StartsWith("UIEngine") Then m_IsUIEngine = True
            m_UseWebsocketUpdateRate = True
            Me.m_UseUserName = True
            Me.m_CheckForUIEngineLicense = True
        End If

        If Me.m_localInstanceName.StartsWith("WebClientTags") Then
            Me.m_UseWebsocketUpdateRate = True
            Me.m_UseUserName = True
            Me.m_CheckForWebHMILicense = True
        End If

        If Me.m_localInstanceName = "OPCUA" Then
            Me.m_UseClientKey = True
            Me.m_UseUserName = True
            Me.m_CheckForOPCClientLicense = True
            Me.m_InstanceGUIDForClient = System.Guid.NewGuid.ToString
        End If

        If Me.m_localInstanceName = "MQTT" Then
            Me.m_UseUserName = True
            Me.m_CheckForMQTTLicense = True
            Me.m_IsDBDataChange_Or_Driver_Service = True
        End If

        If Me.m_localInstanceName = "Kafka" Then
            Me.m_UseUserName = True
            Me.m_CheckForKafkaLicense = True
        End If

        If ClassClientTags.IsoBIXInstance(Me.m_localInstanceName) Then
            Me.m_UseUserName = True
            Me.m_CheckForoBIXLicense = True
        End If

        ' The Integer key -1 goes into a String-keyed dictionary through implicit conversion, so
        ' it is stored as the string "-1".
        Me.m_TagIndexList.Add(-1, "ServiceTimeUpdate")
        Me.m_TagIndexByTagList.Add("ServiceTimeUpdate", -1)

        If m_LogTransactionsNetworking Then
            Dim stb As New System.Text.StringBuilder
            stb.AppendLine("Instance:" & m_localInstanceName)
            stb.AppendLine(" Constructor")
            LogCustomString("Network_ClientTags", stb.ToString)
        End If

    End Sub

    ''' <summary>
    ''' Used when the instance is identified by a GUID. The GUID becomes the instance name, because
    ''' m_localInstanceName is still empty at this point, and none of the name-based license or
    ''' credential flags from the other constructor are set.
    ''' </summary>
    Sub New(ByVal InstanceGUIDToUse As String, ByVal DisableWatchDogSetToBadQuality As Boolean)

        Try

            'current password and user name being used
            m_UserNamePasswordKey = UserNamePasswordKeyBlank

            m_InstanceGUIDToUse = InstanceGUIDToUse
            If m_localInstanceName = "" Then m_localInstanceName = m_InstanceGUIDToUse
            If m_InstanceGUIDToUse.StartsWith("DBDataChange_Service") Or m_InstanceGUIDToUse.StartsWith("Driver_Service") Then
                m_IsDBDataChange_Or_Driver_Service = True
            End If

            Me.m_DisableSetToBadQuality = DisableWatchDogSetToBadQuality

            If m_LogTransactionsNetworking Then
                Dim stb As New System.Text.StringBuilder
                stb.AppendLine("Instance:" & m_localInstanceName)
                stb.AppendLine(" Constructor: DisableWatchDogSetToBadQuality: " & DisableWatchDogSetToBadQuality.ToString)
                LogCustomString("Network_ClientTags", stb.ToString)
            End If

        Catch ex As Exception

            If m_LogErrors Then LogError("ClassClientTags: New: Main Exception: " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Clears the source tags on every node for the given network node, across all of its remote
    ''' hosts; the nodes stay in the collection.
    ''' </summary>
    Friend Sub KillNode(ByVal localNetworkNode As String)

        Dim client As ClassClientNetworkNode

        SyncLock colClientNetworkNodes

            Try
                For Each client In colClientNetworkNodes.Values
                    If client.NetworkNode = localNetworkNode Then client.ClearSourceTags()
                Next
            Catch
            End Try

        End SyncLock

    End Sub

    ''' <summary>
    ''' Non-MQTT instances stop the timer, remove each node's service and empty the collection, so
    ''' the next refresh rebuilds from nothing. MQTT instances keep the timer and the nodes and only
    ''' mark each node as bad quality.
    ''' </summary>
    Friend Sub StopAllTagClientData()

        Try

            If Me.m_CheckForMQTTLicense = False Then
                ProcessValuesTimer.Change(-1, -1)
            End If

            If m_LogTransactionsNetworking Then
                Dim stb As New System.Text.StringBuilder
                stb.AppendLine("Instance:" & m_localInstanceName)
                stb.AppendLine(" StopAllTagClientData")
                LogCustomString("Network_ClientTags", stb.ToString)
            End If

            If m_CheckForOPCClientLicense And m_LogTransactionsOPCUA Then
                LogCustomString("oas-opc-ua-server", "Client Tags: StopAllTagClientData")
            End If

            ' Node and host names are gathered under the lock and the events are raised after it
            ' is released, so SetAsBadQuality handlers do not run while the node lock is held.
            Dim nodeList As New List(Of Object)

            SyncLock colClientNetworkNodes

                Dim client As ClassClientNetworkNode

                ' A throw from any node ends the whole loop in the empty Catch, and the Clear
                ' below still runs for non-MQTT instances.
                Try
                    For Each client In colClientNetworkNodes.Values
                        If Me.m_CheckForMQTTLicense Then
                            client.SetBadQualityForNetworkNode(True)
                        Else
                            client.RemoveService()
                        End If
                        nodeList.Add(New ClassNetworkNodeAndRemotSCADAName(client.NetworkNode, client.RemoteSCADAHostName))
                    Next
                Catch
                End Try
                If m_CheckForMQTTLicense = False Then
                    colClientNetworkNodes.Clear()
                End If

            End SyncLock

            If Me.m_CheckForMQTTLicense = False Then
                m_LocalFirstTimeConnection = True
            End If


            For Each NodeNameAndRemoteSCADAHost As ClassNetworkNodeAndRemotSCADAName In nodeList

                If m_localInstanceName.StartsWith("WebClientTags") OrElse m_localInstanceName.StartsWith("UIEngine") Then

                    Dim netNode As String = NodeNameAndRemoteSCADAHost.NetworkNode
                    If netNode = "" Then netNode = "localhost"

                    RaiseEvent SetAsBadQuality(m_UserNamePasswordKey, netNode, NodeNameAndRemoteSCADAHost.RemoteSCADAHostingName)

                End If

            Next
        Catch ex As Exception
            If m_LogTransactionsNetworking Then
                Dim stb As New System.Text.StringBuilder
                stb.AppendLine("Instance:" & m_localInstanceName)
                stb.AppendLine(" StopAllTagClientData: Main Exception: " & ex.Message)
                LogCustomString("Network_ClientTags", stb.ToString)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Sets the field directly rather than through RuntimeActive, so StopAllTagClientData with its
    ''' logging and bad-quality events does not run; the timer is stopped and the nodes removed for
    ''' every instance type, MQTT included.
    ''' </summary>
    Friend Sub Shutdown()

        Try

            m_RuntimeActive = False
            ProcessValuesTimer.Change(-1, -1)

            SyncLock colClientNetworkNodes

                Dim client As ClassClientNetworkNode

                ' Each RemoveService call has its own Try, so one failing node does not keep the
                ' others from being removed before Clear.
                For Each client In colClientNetworkNodes.Values
                    Try
                        client.RemoveService()
                    Catch ex As Exception

                    End Try
                Next
                colClientNetworkNodes.Clear()

            End SyncLock

        Catch ex As Exception
            If m_LogTransactionsNetworking Then
                LogCustomString("Network_ClientTags", "Instance:" & m_localInstanceName & " Shutdown: Main Exception: " & ex.Message)
            End If
        End Try


    End Sub

    ''' <summary>
    ''' Checks whether this instance has the supplied tag base in its current
    ''' watched set. Matches either the tag with or without the trailing
    ''' ".Value" sub-attribute.
    ''' </summary>
    Friend Function ContainsTag(ByVal tagBase As String) As Boolean

        ' Null or empty input returns False before taking the lock. For example, with "Ramp.Value"
        ' watched, ContainsTag("Ramp") is True through the second lookup.
        If String.IsNullOrEmpty(tagBase) Then Return False

        Try
            SyncLock m_colTagsInUse
                Return m_colTagsInUse.ContainsKey(tagBase) OrElse m_colTagsInUse.ContainsKey(tagBase & ".Value")
            End SyncLock
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns a snapshot of the tag bases currently being watched by this
    ''' instance (i.e. the source tags ClassClientTags has been told to
    ''' process via AddRefreshTags).
    ''' </summary>
    Friend Function GetWatchedTagBases() As List(Of String)

        Dim lst As New List(Of String)

        ' An error while reading returns whatever was collected so far instead of throwing.
        Try
            SyncLock m_colTagsInUse
                For Each tag As String In m_colTagsInUse.Keys
                    If Not String.IsNullOrEmpty(tag) Then
                        Dim baseTag As String = tag
                        ' Source tags stored in m_colTagsInUse typically include the
                        ' ".Value" attribute suffix; strip it so the emitted key matches
                        ' the base-tag convention.
                        If baseTag.Length > 6 AndAlso baseTag.EndsWith(".Value", StringComparison.OrdinalIgnoreCase) Then
                            baseTag = baseTag.Substring(0, baseTag.Length - 6)
                        End If
                        lst.Add(baseTag)
                    End If
                Next
            End SyncLock
        Catch
        End Try

        Return lst

    End Function

    ''' <summary>
    ''' Only queues the names; ProcessRemoveClientTagData detaches them from their nodes on a later
    ''' tenth timer pass. Names already queued are ignored.
    ''' </summary>
    Public Sub RemoveClientTagData(SourceTags() As String)

        SyncLock m_ItemsToRemove

            For Each tag As String In SourceTags

                If Not m_ItemsToRemove.ContainsKey(tag) Then
                    m_ItemsToRemove.Add(tag, tag)
                End If

            Next

        End SyncLock

    End Sub

    ''' <summary>
    ''' Takes a snapshot of the pending removals and clears the queue under its lock, groups the
    ''' tags by node/host key the same way the add path does, and asks each existing node to drop
    ''' its group. Groups for nodes that no longer exist are discarded, and nodes left without tags
    ''' stay in the collection.
    ''' </summary>
    Private Sub ProcessRemoveClientTagData()

        Dim TagsToProcess() As String
        Dim tagSCADA As String
        Dim localNodeName As String
        Dim localRemoteSCADAHostName As String
        Dim LocalNetworkNodeAndRemoteSCADAHostAndTag As String

        Try

            SyncLock m_ItemsToRemove

                ' Exit Sub inside SyncLock still releases the lock.
                If m_ItemsToRemove.Count < 1 Then Exit Sub

                ReDim TagsToProcess(m_ItemsToRemove.Count - 1)
                m_ItemsToRemove.Values.CopyTo(TagsToProcess, 0)
                m_ItemsToRemove.Clear()

            End SyncLock

            Dim colOfNetworkNodeAndRemoteSCADAHosts As New Dictionary(Of String, Object)
            Dim localNetworkNodeWithTags As ClassNetworkNodeWithTags


            For Each tag As String In TagsToProcess

                Try
                    ' Once the add time is forgotten, CheckIfTagAddedRecently returns False for
                    ' this tag.
                    If m_TagsAddedAndAtWhatTime.ContainsKey(tag) Then
                        m_TagsAddedAndAtWhatTime.Remove(tag)
                    End If
                Catch
                End Try

                LocalNetworkNodeAndRemoteSCADAHostAndTag = GetNetworkNodeAndRemoteSCADAHostAndTagFromTag(tag, localNodeName, localRemoteSCADAHostName, tagSCADA)

                ' Tags whose path cannot be parsed come back with an empty key and are skipped.
                If LocalNetworkNodeAndRemoteSCADAHostAndTag <> "" Then

                    If colOfNetworkNodeAndRemoteSCADAHosts.ContainsKey(LocalNetworkNodeAndRemoteSCADAHostAndTag) Then

                        localNetworkNodeWithTags = colOfNetworkNodeAndRemoteSCADAHosts(LocalNetworkNodeAndRemoteSCADAHostAndTag)

                    Else

                        localNetworkNodeWithTags = New ClassNetworkNodeWithTags(localNodeName, localRemoteSCADAHostName)
                        colOfNetworkNodeAndRemoteSCADAHosts.Add(LocalNetworkNodeAndRemoteSCADAHostAndTag, localNetworkNodeWithTags)

                    End If

                    ' tagSCADA is the short name with the network node and host removed, which is
                    ' the form the node stores.
                    localNetworkNodeWithTags.ListOfTags.Add(tagSCADA)

                End If

            Next

            SyncLock colClientNetworkNodes
                For Each localNetworkNodeWithTagInCol In colOfNetworkNodeAndRemoteSCADAHosts
                    localNetworkNodeWithTags = localNetworkNodeWithTagInCol.Value

                    Try

                        If colClientNetworkNodes.ContainsKey(localNetworkNodeWithTagInCol.Key) Then
                            CType(colClientNetworkNodes.Item(localNetworkNodeWithTagInCol.Key), ClassClientNetworkNode).RemoveSourceTags(localNetworkNodeWithTags.ListOfTags.ToArray)
                        End If
                    Catch
                    End Try

                Next

            End SyncLock

        Catch ex As Exception

            If m_LogErrors Then LogError("ClassClientTags: ProcessRemoveClientTagData: Main Exception: " & ex.Message)
            If m_LogTransactionsNetworking Then
                Dim stb As New System.Text.StringBuilder
                stb.AppendLine("Instance:" & m_localInstanceName)
                stb.AppendLine(" ProcessRemoveClientTagData: Main Exception: " & ex.Message)
                LogCustomString("Network_ClientTags", stb.ToString)
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Requests made while RuntimeActive is False are dropped, not queued; accepted batches are
    ''' handled on the next timer pass.
    ''' </summary>
    Public Sub AddRefreshTags(SourceTags() As String, FullRefresh As Boolean, localInstanceGUID As String, Optional ByVal tlid As String = "")

        If m_RuntimeActive Then

            If m_LogTransactionsNetworking Or (m_CheckForOPCClientLicense And m_LogTransactionsOPCUA) Then
                Dim stb As New System.Text.StringBuilder
                stb.AppendLine("AddRefreshTags:")
                stb.AppendLine(" FullRefresh: " & FullRefresh.ToString)
                stb.AppendLine(" InstanceGUID: " & localInstanceGUID)
                stb.AppendLine(" Number of Tags: " & SourceTags.Length.ToString)

                If m_LogTransactionsNetworking Then LogCustomString("Network_ClientTags", stb.ToString)
                If m_CheckForOPCClientLicense And m_LogTransactionsOPCUA Then LogCustomString("oas-opc-ua-server", "Client Tags: " & stb.ToString)

            End If

            'used in the in use service, so the GUID do not stay valid and never get removed the in use service
            SyncLock m_TagsToRefreshQueue

                Dim LocalInstanceGUIDToUse As String = localInstanceGUID
                ' The OPCUA instance records every request under its own constructor-made GUID
                ' instead of the caller's, so usage in m_colTagsInUse is tracked per instance
                ' rather than per caller.
                If m_UseClientKey Then
                    LocalInstanceGUIDToUse = m_InstanceGUIDForClient
                End If
                m_TagsToRefreshQueue.Enqueue(New ClassTagsToRefresh(SourceTags, FullRefresh, LocalInstanceGUIDToUse))

            End SyncLock


        End If


    End Sub

    ''' <summary>
    ''' Only raises flags; the work happens in RefreshAllClientsProcess on the next tenth pass. A
    ''' full request stays remembered even if a non-full one follows before then.
    ''' </summary>
    Friend Sub RefreshAllClients(ByVal FullRefresh As Boolean)

        If FullRefresh Then m_RefreshAllClientsFull = True
        m_RefreshAllClients = True

    End Sub

    ''' <summary>
    ''' Asks every node to refresh all of its tag data. FullRefresh appears only in the log line,
    ''' since each node receives the same call either way.
    ''' </summary>
    Friend Sub RefreshAllClientsProcess(ByVal FullRefresh As Boolean)

        Try

            If m_LogTransactionsNetworking Then
                Dim stb As New System.Text.StringBuilder
                stb.AppendLine("Instance:" & m_localInstanceName)
                stb.AppendLine(" RefreshAllClientsProcess: FullRefresh: " & FullRefresh.ToString)
                LogCustomString("Network_ClientTags", stb.ToString)
            End If

            Dim client As ClassClientNetworkNode
            SyncLock colClientNetworkNodes
                Try
                    For Each client In colClientNetworkNodes.Values
                        client.RefreshAllClientTagDataFromNetworkNode()
                    Next
                Catch
                End Try
            End SyncLock

        Catch ex As Exception

            If m_LogErrors Then LogError("ClassClientTags: RefreshAllClients: Main Exception: " & ex.Message)
            If m_LogTransactionsNetworking Then
                Dim stb As New System.Text.StringBuilder
                stb.AppendLine("Instance:" & m_localInstanceName)
                stb.AppendLine(" RefreshAllClientsProcess: Main Exception: " & ex.Message)
                LogCustomString("Network_ClientTags", stb.ToString)
            End If

        End Try

    End Sub


    ''' <summary>
    ''' True only when checkDate falls within ten seconds after the tag's last add time, both bounds
    ''' included. For example, with the tag added at T, T+5 s and T+10 s give True, while T+11 s and
    ''' T-1 s give False; a tag never added gives False.
    ''' </summary>
    Friend Function CheckIfTagAddedRecently(ByVal TagName As String, ByVal checkDate As Date) As Boolean

        Try
            If m_TagsAddedAndAtWhatTime.ContainsKey(TagName) Then

                Dim localLastAddTime As Date = CType(m_TagsAddedAndAtWhatTime.Item(TagName), Date)
                If checkDate > localLastAddTime.AddSeconds(10) Then Return False
                If checkDate < localLastAddTime Then Return False
                'give a little bit of slack time if the data service has not picked up the change yet
                Return True
            Else
                Return False
            End If
        Catch
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Collects tags for the next RefreshAllClientTagDataProcess call. A full refresh first
    ''' discards the tags still pending, so the rebuild holds only this batch plus whatever arrives
    ''' before processing.
    ''' </summary>
    Public Sub RefreshAllClientTagData(SourceTags() As String, FullRefresh As Boolean)

        If Me.m_RuntimeActive Then

            SyncLock m_RefreshAllClientTagDataTags

                If FullRefresh Then
                    m_RefreshAllClientTagDataTags.Clear()
                End If

                For Each tag As String In SourceTags

                    If Not m_RefreshAllClientTagDataTags.ContainsKey(tag) Then
                        m_RefreshAllClientTagDataTags.Add(tag, tag)
                    End If

                Next

                If FullRefresh Then

                    m_RefreshAllClientTagData_FullRefresh = True

                End If

            End SyncLock

        End If

    End Sub

    ''' <summary>
    ''' Splits a tag path into network node, remote host and short name, and returns the grouping
    ''' key "node.RemoteSCADAHost.host". Example: "\\MYCOMPUTER\RemoteSCADAHosting.CPU1.Prog.Test1"
    ''' gives node MYCOMPUTER, host CPU1, short name Prog.Test1 and key
    ''' "MYCOMPUTER.RemoteSCADAHost.CPU1". A plain "Ramp.Value" gives node localhost, an empty host,
    ''' short name "Ramp.Value" and key "localhost.RemoteSCADAHost.".
    ''' </summary>
    Private Function GetNetworkNodeAndRemoteSCADAHostAndTagFromTag(ByVal TagName As String, ByRef NetworkNodeName As String, ByRef RemoteSCADAHostingName As String, ByRef ShortTagName As String) As String
        Try
            Dim localTagName As String = TagName
            Dim localremlength As Integer


            If localTagName.StartsWith("\\") Then

                Dim twoSplashes As String() = localTagName.Split("\")
                ' Fewer than three parts after splitting on "\" means no node name follows the
                ' leading slashes, so nothing is stripped and localhost is assumed.
                If Not twoSplashes.GetLength(0) > 2 Then

                    'error this may not have the node.name in it....
                    localremlength = 0
                    NetworkNodeName = "localhost"

                Else

                    NetworkNodeName = twoSplashes(2)

                    ' Covers the two leading slashes, the node name and the slash after it; for
                    ' MYCOMPUTER that is 3 + 10 = 13 characters.
                    localremlength = 3 + NetworkNodeName.Length

                End If

            Else

                '"\\MYCOMPUTER\RemoteSCADAHosting.CPU1.Prog.Test1"

                localremlength = 0
                NetworkNodeName = "localhost"

            End If

            'remove the local name to get just the SCADA Host Name
            localTagName = localTagName.Remove(0, localremlength)

            'find the RemoteSCADAHosting and look for the next, = RemoteSCADAHost.CPU1.Prog.Test1

            Dim IndexOfHostName As Integer = localTagName.IndexOf("RemoteSCADAHosting.")
            ' 19 is the length of "RemoteSCADAHosting." including its dot, so everything up to and
            ' including the marker is removed.
            If IndexOfHostName > -1 Then

                'remove up to host name, CPU1.Prog.Test1
                localTagName = localTagName.Remove(0, IndexOfHostName + 19)

                Dim splitters As String() = localTagName.Split(".")
                ' A host with no further dot, such as "RemoteSCADAHosting.CPU1", has no tag part,
                ' so every output is cleared and the empty key is returned.
                If Not splitters.GetLength(0) > 1 Then

                    RemoteSCADAHostingName = ""
                    NetworkNodeName = ""
                    ShortTagName = ""
                    GetNetworkNodeAndRemoteSCADAHostAndTagFromTag = ""
                    Exit Function
                Else

                    'this is now the Remote SCADA Host Name
                    RemoteSCADAHostingName = splitters(0)

                    'remove the name and the "." 1 character.
                    ShortTagName = localTagName.Remove(0, RemoteSCADAHostingName.Length + 1)

                End If


            Else
                'this has no remotesscada host tag in it...
                RemoteSCADAHostingName = ""
                ShortTagName = localTagName

            End If

            'make the key be a defined Nodename.remotescadakey....
            If ShortTagName = "" Then
                ' Reached for a trailing dot such as "RemoteSCADAHosting.CPU1." or for a path that
                ' is only a node prefix such as "\\NODE\"; the empty key tells callers to skip the
                ' tag.
                RemoteSCADAHostingName = ""
                NetworkNodeName = ""
                ShortTagName = ""
                GetNetworkNodeAndRemoteSCADAHostAndTagFromTag = ""
                Exit Function

            End If

            ' Callers compare keys built in exactly this format, including the full-refresh check
            ' in RefreshAllClientTagDataProcess, which joins a node's NetworkNode and
            ' RemoteSCADAHostName the same way.
            GetNetworkNodeAndRemoteSCADAHostAndTagFromTag = NetworkNodeName & ".RemoteSCADAHost." & RemoteSCADAHostingName

        Catch ex As Exception

            If m_LogErrors Then LogError("ClassClientTags: GetNetworkNodeAndRemoteSCADAHostAndTagFromTag: Main Exception: " & ex.Message)

            ' Any exception, such as a node prefix longer than the string, yields an empty key;
            ' callers must act on the empty key and not on the ByRef outputs, which may already
            ' have been set.
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Applies the pending tag set to the nodes in several steps. It snapshots and clears the set,
    ''' stamps each tag's add time, cancels any pending removal and groups tags by node/host key. On
    ''' a full refresh it removes every existing node and reports bad quality for those not being
    ''' rebuilt. Finally it creates missing nodes, starts them and hands each its tag group.
    ''' </summary>
    Public Sub RefreshAllClientTagDataProcess()

        ' Early exit without the lock for the common empty case; the real snapshot is taken under
        ' the lock below.
        If m_RefreshAllClientTagDataTags.Count < 1 Then Exit Sub

        Dim localFullRefresh As Boolean
        Dim localTagList() As String = {}


        SyncLock m_RefreshAllClientTagDataTags

            localFullRefresh = m_RefreshAllClientTagData_FullRefresh
            m_RefreshAllClientTagData_FullRefresh = False
            ReDim localTagList(m_RefreshAllClientTagDataTags.Count - 1)
            m_RefreshAllClientTagDataTags.Keys.CopyTo(localTagList, 0)
            m_RefreshAllClientTagDataTags.Clear()

        End SyncLock

        Dim localNodeName As String
        Dim RemoteSCADAHostName As String

        Dim localTagsToDelete As New Dictionary(Of String, Object)
        Dim tagsandScadaHostsToCreate As New Dictionary(Of String, Object)
        Dim localClientNetworkNode As ClassClientNetworkNode
        Dim localNetworkNodeWithTags As ClassNetworkNodeWithTags
        Dim localNetworkNodeAndRemoteSCADAName As ClassNetworkNodeAndRemotSCADAName
        Dim tagSCADA As String
        Dim LocalNetworkNodeAndRemoteSCADAHostAndTag As String

        'make sure that only once a second that we set the created time of the package
        Dim LocalCreateTime As Date = DateTime.UtcNow


        If m_LogTransactionsNetworking Or (m_CheckForOPCClientLicense And m_LogTransactionsOPCUA) Then

            Dim stb As New System.Text.StringBuilder
            stb.AppendLine("Instance:" & m_localInstanceName)
            stb.AppendLine(" RefreshAllClientTagData:")
            stb.AppendLine(" FullRefresh: " & localFullRefresh.ToString)
            stb.AppendLine(" Number of Tags: " & localTagList.Length.ToString)

            If m_LogTransactionsNetworking Then LogCustomString("Network_ClientTags", stb.ToString)
            If m_CheckForOPCClientLicense And m_LogTransactionsOPCUA Then LogCustomString("oas-opc-ua-server", "Client Tags: " & stb.ToString)

        End If


        Try

            SyncLock m_ItemsToRemove

                For Each tag As String In localTagList

                    Try
                        If m_TagsAddedAndAtWhatTime.ContainsKey(tag) Then

                            ' Every tag in the batch gets the same timestamp, so
                            ' CheckIfTagAddedRecently's ten-second window starts at this pass for
                            ' all of them.
                            m_TagsAddedAndAtWhatTime(tag) = LocalCreateTime

                        Else
                            m_TagsAddedAndAtWhatTime.Add(tag, LocalCreateTime)
                        End If
                    Catch
                    End Try

                    ' A re-request that arrives before ProcessRemoveClientTagData runs cancels the
                    ' pending removal, so the node keeps the tag.
                    If m_ItemsToRemove.ContainsKey(tag) Then
                        m_ItemsToRemove.Remove(tag)
                    End If

                    LocalNetworkNodeAndRemoteSCADAHostAndTag = GetNetworkNodeAndRemoteSCADAHostAndTagFromTag(tag, localNodeName, RemoteSCADAHostName, tagSCADA)

                    If LocalNetworkNodeAndRemoteSCADAHostAndTag <> "" Then

                        If tagsandScadaHostsToCreate.ContainsKey(LocalNetworkNodeAndRemoteSCADAHostAndTag) Then
                            localNetworkNodeWithTags = tagsandScadaHostsToCreate.Item(LocalNetworkNodeAndRemoteSCADAHostAndTag)
                        Else
                            localNetworkNodeWithTags = New ClassNetworkNodeWithTags(localNodeName, RemoteSCADAHostName)
                            tagsandScadaHostsToCreate.Add(LocalNetworkNodeAndRemoteSCADAHostAndTag, localNetworkNodeWithTags)
                        End If

                        localNetworkNodeWithTags.ListOfTags.Add(tagSCADA)

                    End If


                Next

            End SyncLock

            If localFullRefresh Then

                Try

                    SyncLock colClientNetworkNodes

                        ' kill and rebuild from scratch


                        For Each localNetworkNodeAndSCADAHostInCol In colClientNetworkNodes

                            localClientNetworkNode = localNetworkNodeAndSCADAHostInCol.Value

                            If localClientNetworkNode IsNot Nothing Then

                                'found a bad apple so wants to refresh
                                localClientNetworkNode.RemoveService()

                                ' Nodes whose key is also in the new batch are rebuilt below, so
                                ' only the others are recorded for bad-quality reporting; the
                                ' second check keeps one entry per key.
                                If Not tagsandScadaHostsToCreate.ContainsKey(localClientNetworkNode.NetworkNode() & ".RemoteSCADAHost." & localClientNetworkNode.RemoteSCADAHostName) AndAlso Not localTagsToDelete.ContainsKey(localClientNetworkNode.NetworkNode() & ".RemoteSCADAHost." & localClientNetworkNode.RemoteSCADAHostName) Then
                                    localTagsToDelete.Add(localClientNetworkNode.NetworkNode() & ".RemoteSCADAHost." & localClientNetworkNode.RemoteSCADAHostName, New ClassNetworkNodeAndRemotSCADAName(localClientNetworkNode.NetworkNode, localClientNetworkNode.RemoteSCADAHostName))
                                End If

                            End If

                        Next

                        ' After Clear, the creation step below makes new node objects for every
                        ' key in the batch, including keys that existed before.
                        colClientNetworkNodes.Clear()

                    End SyncLock

                Catch
                End Try

                For Each localNetworkNodeAndRemoteSCADAName In localTagsToDelete.Values

                    ' Only WebClientTags and UIEngine instances raise SetAsBadQuality; other
                    ' instances drop these nodes without notice.
                    If m_localInstanceName.StartsWith("WebClientTags") OrElse m_localInstanceName.StartsWith("UIEngine") Then

                        Dim netNode As String = localNetworkNodeAndRemoteSCADAName.NetworkNode
                        If netNode = "" Then netNode = "localhost"

                        RaiseEvent SetAsBadQuality(m_UserNamePasswordKey, netNode, localNetworkNodeAndRemoteSCADAName.RemoteSCADAHostingName)

                    End If

                Next

            End If

            ' With no parseable tags this step is skipped, so after a full refresh the collection
            ' stays empty.
            If tagsandScadaHostsToCreate.Count > 0 Then

                'now look for the new nodes to create if nothing then keeps old forever.

                SyncLock colClientNetworkNodes

                    For Each networkNodeAndSCADAHostToCreate In tagsandScadaHostsToCreate

                        localNetworkNodeWithTags = CType(networkNodeAndSCADAHostToCreate.Value, ClassNetworkNodeWithTags)

                        Try

                            If colClientNetworkNodes.ContainsKey(networkNodeAndSCADAHostToCreate.Key) Then
                                localClientNetworkNode = CType(colClientNetworkNodes.Item(networkNodeAndSCADAHostToCreate.Key), ClassClientNetworkNode)
                            Else
                                ' New nodes take the instance credentials and flags; WebHMI and
                                ' UIEngine licensing share one argument, and the data or driver
                                ' service flag is passed inverted.
                                localClientNetworkNode = New ClassClientNetworkNode(localNetworkNodeWithTags.NetworkNode, localNetworkNodeWithTags.RemoteSCADAHostName, m_localInstanceName, Me.m_InstanceGUIDToUse, UserName, Me.EncrPassword, m_UseUserName, m_CheckForWebHMILicense Or m_CheckForUIEngineLicense, m_DisableSetToBadQuality, m_CheckForOPCClientLicense, m_CheckForMQTTLicense, Not Me.m_IsDBDataChange_Or_Driver_Service, m_CheckForKafkaLicense, m_CheckForoBIXLicense)
                                colClientNetworkNodes.Add(networkNodeAndSCADAHostToCreate.Key, localClientNetworkNode)
                            End If

                            ' StartData runs on every pass that adds tags to a node, new or
                            ' reused, before AddSourceTags receives the short names and the
                            ' full-refresh flag.
                            localClientNetworkNode.StartData()
                            localClientNetworkNode.AddSourceTags(localNetworkNodeWithTags.ListOfTags.ToArray, localFullRefresh)

                        Catch ex As Exception

                        End Try

                    Next

                End SyncLock

            End If

        Catch ex As Exception
            'ignore all inside errors 2017-02-16
            If m_LogErrors Then LogError("ClassClientTags: RefreshAllClientTagData: Exception: " & ex.Message)
            If m_LogTransactionsNetworking Then
                Dim stb As New System.Text.StringBuilder
                stb.AppendLine("Instance:" & m_localInstanceName)
                stb.AppendLine(" RefreshAllClientTagData: Main Exception: " & ex.Message)
                LogCustomString("Network_ClientTags", stb.ToString)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Groups the tag and value pairs by node/host key, using cached parse results, then makes one
    ''' WriteValues call per group on the matching node, creating the node if none exists. Values
    ''' pair with tags by index, and tags that do not parse are dropped together with their values.
    ''' </summary>
    Friend Sub WriteValues(ByVal TagsToWrite() As String, ValuesToWrite() As Object)

        Try
            ' m_LastIndexInProcessValuesStep29 is a shared marker set to fixed values (16, 17, 20,
            ' 21) as the write moves through its stages.
            m_LastIndexInProcessValuesStep29 = 16
            'break into network nodes 
            Dim LocalTag As String
            Dim localClientNetworkNode As ClassNetworkNodeWithTagsAndValues

            Dim colOfNetworkNodeAndRemoteSCADAHosts As New Dictionary(Of String, Object)
            Dim LocalIndex As Integer = 0
            Dim TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer As ClassTagNameToNetworkNodeSCADAHostAndTag

            SyncLock m_TagPathsForGetNetworkNodeAndRemoteSCADAHostAndTagFromTag


                For LocalIndex = 0 To TagsToWrite.GetLength(0) - 1

                    LocalTag = TagsToWrite(LocalIndex)

                    ' Each distinct tag name is parsed once and kept in the cache for later
                    ' writes.
                    If m_TagPathsForGetNetworkNodeAndRemoteSCADAHostAndTagFromTag.ContainsKey(LocalTag) Then
                        TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer = m_TagPathsForGetNetworkNodeAndRemoteSCADAHostAndTagFromTag(LocalTag)
                    Else
                        TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer = New ClassTagNameToNetworkNodeSCADAHostAndTag(LocalTag)
                        m_TagPathsForGetNetworkNodeAndRemoteSCADAHostAndTagFromTag.Add(LocalTag, TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer)
                    End If

                    If TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer.Valid Then

                        If colOfNetworkNodeAndRemoteSCADAHosts.ContainsKey(TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer.NetworkNodeAndRemoteSCADAHostName) Then
                            localClientNetworkNode = CType(colOfNetworkNodeAndRemoteSCADAHosts.Item(TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer.NetworkNodeAndRemoteSCADAHostName), ClassNetworkNodeWithTagsAndValues)
                        Else
                            localClientNetworkNode = New ClassNetworkNodeWithTagsAndValues(TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer.NetworkNode, TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer.RemoteSCADAHostName, False, "", "")
                            colOfNetworkNodeAndRemoteSCADAHosts.Add(TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer.NetworkNodeAndRemoteSCADAHostName, localClientNetworkNode)
                        End If

                        localClientNetworkNode.ListOfTags.Add(TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer.ShortTagName)
                        ' ValuesToWrite must have at least as many entries as TagsToWrite; a
                        ' shorter array throws here, and the outer Catch logs it before any group
                        ' is written.
                        localClientNetworkNode.ListOfValues.Add(ValuesToWrite(LocalIndex))

                    End If

                Next

            End SyncLock

            m_LastIndexInProcessValuesStep29 = 17

            For Each networkNodeAndSCADAHostToCreate In colOfNetworkNodeAndRemoteSCADAHosts

                localClientNetworkNode = CType(networkNodeAndSCADAHostToCreate.Value, ClassNetworkNodeWithTagsAndValues)

                Try

                    m_LastIndexInProcessValuesStep29 = 20

                    Dim newClientNetworkNode As ClassClientNetworkNode

                    SyncLock colClientNetworkNodes
                        If colClientNetworkNodes.ContainsKey(networkNodeAndSCADAHostToCreate.Key) Then
                            newClientNetworkNode = CType(colClientNetworkNodes.Item(networkNodeAndSCADAHostToCreate.Key), ClassClientNetworkNode)
                        Else
                            ' Nodes created here are not started with StartData, unlike those
                            ' created in RefreshAllClientTagDataProcess.
                            newClientNetworkNode = New ClassClientNetworkNode(localClientNetworkNode.NetworkNode, localClientNetworkNode.RemoteSCADAHostName, m_localInstanceName, Me.m_InstanceGUIDToUse, UserName, Me.EncrPassword, m_UseUserName, m_CheckForWebHMILicense Or m_CheckForUIEngineLicense, m_DisableSetToBadQuality, m_CheckForOPCClientLicense, m_CheckForMQTTLicense, Not Me.m_IsDBDataChange_Or_Driver_Service, m_CheckForKafkaLicense, m_CheckForoBIXLicense)
                            colClientNetworkNodes.Add(networkNodeAndSCADAHostToCreate.Key, newClientNetworkNode)
                        End If
                        ' The node write runs while the node lock is held, so it is serialized
                        ' with polling and refresh work.
                        newClientNetworkNode.WriteValues(localClientNetworkNode.ListOfTags.ToArray, localClientNetworkNode.ListOfValues.ToArray)

                    End SyncLock
                    m_LastIndexInProcessValuesStep29 = 21

                Catch ex As Exception

                End Try

            Next

        Catch ex As Exception

            If m_LogErrors Then LogError("ClassClientTags: WriteValues: Main Exception: " & ex.Message)

        End Try


    End Sub

    ''' <summary>
    ''' Single-tag write that carries an OPC UA write context and a write-tags result slot through
    ''' to the node. A tag that does not parse completes at once: the OPC UA write-complete callback
    ''' reports BadNodeIdUnknown when the write data is usable, and the result slot receives 9.
    ''' </summary>
    Friend Sub WriteValueWithGuid(ByVal TagToWrite As String, ByVal ValueToWrite As Object, ByVal locOPCUAWriteData As ClassOPCUAWriteData, ByVal UseWriteTagsResult As Boolean, ByVal writeTagsIndex As Integer, ByVal writeTagsGuid As String)

        Try

            m_LastIndexInProcessValuesStep29 = 16
            Dim TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer As ClassTagNameToNetworkNodeSCADAHostAndTag


            SyncLock m_TagPathsForGetNetworkNodeAndRemoteSCADAHostAndTagFromTag

                Dim localTag = TagToWrite
                If m_TagPathsForGetNetworkNodeAndRemoteSCADAHostAndTagFromTag.ContainsKey(localTag) Then
                    TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer = m_TagPathsForGetNetworkNodeAndRemoteSCADAHostAndTagFromTag(localTag)
                Else
                    TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer = New ClassTagNameToNetworkNodeSCADAHostAndTag(localTag)
                    m_TagPathsForGetNetworkNodeAndRemoteSCADAHostAndTagFromTag.Add(localTag, TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer)
                End If

                If Not TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer.Valid Then
                    Try
                        If locOPCUAWriteData.okToUse Then
                            CType(CType(locOPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).Callback, NormeTra.UaServer.WriteCompleteEventHandler).Invoke(locOPCUAWriteData.operationHandle, CType(locOPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).CallbackData, NormeTra.UaBase.StatusCodes.BadNodeIdUnknown, False)
                        End If
                    Catch
                    End Try
                    ' Recorded whether or not the callback ran, because the callback has its own
                    ' Try.
                    SetWriteTagsResult(UseWriteTagsResult, writeTagsGuid, writeTagsIndex, 9)
                    Exit Sub
                End If

            End SyncLock

            m_LastIndexInProcessValuesStep29 = 17

            Try

                SyncLock colClientNetworkNodes

                    Dim newClientNetworkNode As ClassClientNetworkNode

                    ' A node missing for this key is created on demand, as in WriteValues.
                    If colClientNetworkNodes.ContainsKey(TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer.NetworkNodeAndRemoteSCADAHostName) Then
                        newClientNetworkNode = CType(colClientNetworkNodes.Item(TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer.NetworkNodeAndRemoteSCADAHostName), ClassClientNetworkNode)
                    Else
                        newClientNetworkNode = New ClassClientNetworkNode(TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer.NetworkNode, TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer.RemoteSCADAHostName, m_localInstanceName, Me.m_InstanceGUIDToUse, UserName, Me.EncrPassword, m_UseUserName, m_CheckForWebHMILicense Or m_CheckForUIEngineLicense, m_DisableSetToBadQuality, m_CheckForOPCClientLicense, m_CheckForMQTTLicense, Not Me.m_IsDBDataChange_Or_Driver_Service, m_CheckForKafkaLicense, m_CheckForoBIXLicense)
                        colClientNetworkNodes.Add(TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer.NetworkNodeAndRemoteSCADAHostName, newClientNetworkNode)
                    End If
                    newClientNetworkNode.WriteValueWithGuid(TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer.ShortTagName, ValueToWrite, locOPCUAWriteData, UseWriteTagsResult, writeTagsIndex, writeTagsGuid)

                End SyncLock

            Catch ex As Exception

            End Try

        Catch ex As Exception

            If m_LogErrors Then LogError("ClassClientTags: WriteValueWithGuid: Main Exception: " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Provides the option of the passing the User Name And Password
    ''' </summary>
    ''' <param name="Users"></param>
    ''' <param name="EncryptedPasswords"></param>
    ''' <param name="TagsToWrite"></param>
    ''' <param name="ValuesToWrite"></param>
    Friend Sub WriteValues(ByVal Users() As String, ByVal EncryptedPasswords() As String, ByVal TagsToWrite() As String, ValuesToWrite() As Object)

        Try
            m_LastIndexInProcessValuesStep29 = 16
            'break into network nodes 
            Dim LocalTag As String
            Dim localClientNetworkNode As ClassNetworkNodeWithTagsAndValues

            Dim colOfNetworkNodeAndRemoteSCADAHosts As New Dictionary(Of String, Object)
            Dim LocalIndex As Integer = 0
            Dim TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer As ClassTagNameToNetworkNodeSCADAHostAndTag

            SyncLock m_TagPathsForGetNetworkNodeAndRemoteSCADAHostAndTagFromTag


                For LocalIndex = 0 To TagsToWrite.GetLength(0) - 1

                    LocalTag = TagsToWrite(LocalIndex)

                    If m_TagPathsForGetNetworkNodeAndRemoteSCADAHostAndTagFromTag.ContainsKey(LocalTag) Then
                        TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer = m_TagPathsForGetNetworkNodeAndRemoteSCADAHostAndTagFromTag(LocalTag)
                    Else
                        TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer = New ClassTagNameToNetworkNodeSCADAHostAndTag(LocalTag)
                        m_TagPathsForGetNetworkNodeAndRemoteSCADAHostAndTagFromTag.Add(LocalTag, TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer)
                    End If

                    If TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer.Valid Then

                        ' Users and EncryptedPasswords are read at the same index as TagsToWrite.
                        ' A non-empty user or password adds the pair to the group key; for
                        ' example, key K with user "op" and password "x" becomes "K_op_x", so each
                        ' credential pair gets its own group and, below, its own node.
                        If Users(LocalIndex) <> "" Or EncryptedPasswords(LocalIndex) <> "" Then

                            If colOfNetworkNodeAndRemoteSCADAHosts.ContainsKey(TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer.NetworkNodeAndRemoteSCADAHostName & "_" & Users(LocalIndex) & "_" & EncryptedPasswords(LocalIndex)) Then
                                localClientNetworkNode = CType(colOfNetworkNodeAndRemoteSCADAHosts.Item(TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer.NetworkNodeAndRemoteSCADAHostName & "_" & Users(LocalIndex) & "_" & EncryptedPasswords(LocalIndex)), ClassNetworkNodeWithTagsAndValues)
                            Else
                                localClientNetworkNode = New ClassNetworkNodeWithTagsAndValues(TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer.NetworkNode, TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer.RemoteSCADAHostName, True, Users(LocalIndex), EncryptedPasswords(LocalIndex))
                                colOfNetworkNodeAndRemoteSCADAHosts.Add(TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer.NetworkNodeAndRemoteSCADAHostName & "_" & Users(LocalIndex) & "_" & EncryptedPasswords(LocalIndex), localClientNetworkNode)
                            End If

                        Else


                            If colOfNetworkNodeAndRemoteSCADAHosts.ContainsKey(TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer.NetworkNodeAndRemoteSCADAHostName) Then
                                localClientNetworkNode = CType(colOfNetworkNodeAndRemoteSCADAHosts.Item(TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer.NetworkNodeAndRemoteSCADAHostName), ClassNetworkNodeWithTagsAndValues)
                            Else
                                localClientNetworkNode = New ClassNetworkNodeWithTagsAndValues(TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer.NetworkNode, TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer.RemoteSCADAHostName, False, "", "")
                                colOfNetworkNodeAndRemoteSCADAHosts.Add(TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer.NetworkNodeAndRemoteSCADAHostName, localClientNetworkNode)
                            End If

                        End If

                        localClientNetworkNode.ListOfTags.Add(TagPathForNetworkNodeAndRemoteSCADAHostAndTagFromTagDeserializer.ShortTagName)
                        localClientNetworkNode.ListOfValues.Add(ValuesToWrite(LocalIndex))

                    End If

                Next

            End SyncLock

            m_LastIndexInProcessValuesStep29 = 17

            For Each networkNodeAndSCADAHostToCreate In colOfNetworkNodeAndRemoteSCADAHosts

                localClientNetworkNode = CType(networkNodeAndSCADAHostToCreate.Value, ClassNetworkNodeWithTagsAndValues)

                Try

                    m_LastIndexInProcessValuesStep29 = 20

                    Dim newClientNetworkNode As ClassClientNetworkNode

                    SyncLock colClientNetworkNodes
                        If colClientNetworkNodes.ContainsKey(networkNodeAndSCADAHostToCreate.Key) Then
                            newClientNetworkNode = CType(colClientNetworkNodes.Item(networkNodeAndSCADAHostToCreate.Key), ClassClientNetworkNode)
                        Else
                            ' Credentialed groups build the node with that group's user and
                            ' password; the others use the instance credentials, as in the simpler
                            ' WriteValues.
                            If CType(localClientNetworkNode, ClassNetworkNodeWithTagsAndValues).UseUserAndPassword Then
                                newClientNetworkNode = New ClassClientNetworkNode(CType(localClientNetworkNode, ClassNetworkNodeWithTagsAndValues).NetworkNode, CType(localClientNetworkNode, ClassNetworkNodeWithTagsAndValues).RemoteSCADAHostName, m_localInstanceName, Me.m_InstanceGUIDToUse, CType(localClientNetworkNode, ClassNetworkNodeWithTagsAndValues).User, CType(localClientNetworkNode, ClassNetworkNodeWithTagsAndValues).EncryptedPassword, CType(localClientNetworkNode, ClassNetworkNodeWithTagsAndValues).UseUserAndPassword, m_CheckForWebHMILicense Or m_CheckForUIEngineLicense, m_DisableSetToBadQuality, m_CheckForOPCClientLicense, m_CheckForMQTTLicense, Not Me.m_IsDBDataChange_Or_Driver_Service, m_CheckForKafkaLicense, m_CheckForoBIXLicense)
                            Else
                                newClientNetworkNode = New ClassClientNetworkNode(CType(localClientNetworkNode, ClassNetworkNodeWithTagsAndValues).NetworkNode, CType(localClientNetworkNode, ClassNetworkNodeWithTagsAndValues).RemoteSCADAHostName, m_localInstanceName, Me.m_InstanceGUIDToUse, UserName, Me.EncrPassword, m_UseUserName, m_CheckForWebHMILicense Or m_CheckForUIEngineLicense, m_DisableSetToBadQuality, m_CheckForOPCClientLicense, m_CheckForMQTTLicense, Not Me.m_IsDBDataChange_Or_Driver_Service, m_CheckForKafkaLicense, m_CheckForoBIXLicense)
                            End If
                            colClientNetworkNodes.Add(networkNodeAndSCADAHostToCreate.Key, newClientNetworkNode)
                        End If
                        newClientNetworkNode.WriteValues(CType(localClientNetworkNode, ClassNetworkNodeWithTagsAndValues).ListOfTags.ToArray, CType(localClientNetworkNode, ClassNetworkNodeWithTagsAndValues).ListOfValues.ToArray)

                    End SyncLock
                    m_LastIndexInProcessValuesStep29 = 21

                Catch ex As Exception

                End Try

            Next

        Catch ex As Exception

            If m_LogErrors Then LogError("ClassClientTags: WriteValues: Main Exception: " & ex.Message)

        End Try


    End Sub

    ''' <summary>
    ''' Polls every node for pending records and raises one ValuesChanged with all of them. When the
    ''' websocket throttle is on and WebsocketUpdateRate is positive, a pass runs at most once per
    ''' rate interval and asks nodes for throttled values; otherwise every timer pass polls.
    ''' </summary>
    Private Sub ProcessValuesFromNodes()

        Dim localOSRecords As New List(Of Object)
        Dim localUseWebsocketUpdateRate As Boolean = False
        Dim localTimeRightNow As Date
        If m_UseWebsocketUpdateRate Then
            If WebsocketUpdateRate > 0 Then
                localUseWebsocketUpdateRate = True
                localTimeRightNow = DateTime.UtcNow

                ' Exits while now is at or after the last poll time but still inside the rate.
                ' With a 250 ms rate and the last poll at T, a pass at T+100 ms exits, and one at
                ' T+300 ms polls and records T+300 ms. A last poll time in the future, as after a
                ' clock change, also polls and resets.
                If m_LastWebSocketUpdateTime.AddMilliseconds(WebsocketUpdateRate) > localTimeRightNow Then
                    If m_LastWebSocketUpdateTime <= localTimeRightNow Then Exit Sub
                End If
                'we are ready to gget new values for this grouping because it is over 3 time the update rate fo 1/4 of a second
                m_LastWebSocketUpdateTime = localTimeRightNow
            End If
        End If

        SyncLock colClientNetworkNodes

            Dim client As ClassClientNetworkNode
            For Each client In colClientNetworkNodes.Values

                Dim recs() As Object = client.GetValues(localUseWebsocketUpdateRate)

                ' Empty record arrays from quiet nodes are skipped, and the event fires only if
                ' some node returned data.
                If recs.GetLength(0) > 0 Then

                    localOSRecords.AddRange(recs)

                End If

            Next

        End SyncLock

        If localOSRecords.Count > 0 Then
            Dim localUserNameAndPasswordKey As String = m_UserNamePasswordKey
            ' The OPCUA instance reports the client's user and password joined by "_+_"; for
            ' example, "op" and "pw" give "op_+_pw".
            If m_UseClientKey Then localUserNameAndPasswordKey = UserNameFromClient & "_+_" & PasswordFromClient
            RaiseEvent ValuesChanged(localOSRecords.ToArray, localUserNameAndPasswordKey)
        End If


    End Sub

    ''' <summary>
    ''' If the service is running then only then look for values
    ''' </summary>
    ''' <param name="state"></param>
    Private Sub ProcessValuesMaster(state As Object)

        ' Does nothing until the runtime's start delay count passes its target; after the first
        ' pass beyond it, m_StartedOnce skips this check from then on.
        If OASRuntime.StartDelayCount < OASRuntime.StartDelayTarget + 1 And Not m_StartedOnce Then

        Else
            m_StartedOnce = True
            ' A tick arriving while the previous one is still running is dropped, not deferred,
            ' and does not count toward the tenth-pass counter.
            If m_InProcessValuesMaster = False Then

                m_InProcessValuesMaster = True

                Try

                    If m_RuntimeActive Then

                        'using a consumer pattern....
                        Dim TagsToRefresh() As ClassTagsToRefresh = {}

                        SyncLock m_TagsToRefreshQueue
                            If m_TagsToRefreshQueue.Count > 0 Then

                                ' Copies every queued batch, then replaces the queue instead of
                                ' dequeuing; AddRefreshTags locks the same field and, once the
                                ' swap is done, enqueues into the fresh queue.
                                ReDim TagsToRefresh(m_TagsToRefreshQueue.Count - 1)
                                m_TagsToRefreshQueue.CopyTo(TagsToRefresh, 0)
                                m_TagsToRefreshQueue = New Concurrent.ConcurrentQueue(Of Object)

                            End If

                        End SyncLock

                        If TagsToRefresh.GetLength(0) > 0 Then

                            Dim LocalTagIndex As Integer
                            Dim locTagsToRefresh As ClassTagsToRefresh
                            Dim TagIndex As Integer

                            Dim localtagsadded As New Dictionary(Of String, Object)

                            ' Records each tag with the GUID that asked for it, either creating
                            ' the usage entry or adding the GUID to the existing one, then
                            ' forwards the tags to RefreshAllClientTagData.
                            SyncLock m_colTagsInUse

                                Dim loctag As String
                                Dim localGUID As String

                                For LocalTagIndex = 0 To TagsToRefresh.GetLength(0) - 1

                                    locTagsToRefresh = TagsToRefresh(LocalTagIndex)

                                    localGUID = locTagsToRefresh.InstanceGUID

                                    For TagIndex = 0 To locTagsToRefresh.TagsToRefresh.GetLength(0) - 1

                                        loctag = locTagsToRefresh.TagsToRefresh(TagIndex)
                                        If Not m_colTagsInUse.ContainsKey(loctag) Then
                                            m_colTagsInUse.Add(loctag, New ClassTagInUse(loctag, localGUID))
                                        Else
                                            CType(m_colTagsInUse(loctag), ClassTagInUse).AddGUID(localGUID)
                                        End If

                                        If Not localtagsadded.ContainsKey(loctag) Then
                                            localtagsadded.Add(loctag, loctag)
                                        End If

                                    Next

                                    'NOTE: anytime any client connects to any tag all of the other
                                    'clients will get a message that a tag connected
                                    If localtagsadded.Count > 0 Then

                                        ' localtagsadded is declared outside the batch loop and
                                        ' keeps growing, so each batch forwards the tags of all
                                        ' earlier batches too; RefreshAllClientTagData ignores
                                        ' those repeats.
                                        Dim tagsToAdd As String() = New String(localtagsadded.Count - 1) {}

                                        localtagsadded.Values.CopyTo(tagsToAdd, 0)

                                        RefreshAllClientTagData(tagsToAdd, False)

                                    End If

                                Next LocalTagIndex

                            End SyncLock

                        End If

                        'add and remove the the refresh all clients
                        RefreshAllClientTagDataProcess()

                        'NOTE: we now call process remove client tag data every 10 times through this loop....
                        'because these were lives closing when connected to OS after (1) minute, so now we reduce how long a tag is not being used before it is removed from the network node
                        'andf from the Service Tage in Use (what a user is lookign at at the moment), this should solve memory growth problems......
                        m_ProcessValuesSubCount += 1
                        ' With the 30 ms timer and a target of 10, refresh-all and removal run
                        ' about every 300 ms when passes finish in time; removals queued by
                        ' RemoveGUID or RemoveTagsInUse wait for this step.
                        If m_ProcessValuesSubCount >= m_ProcessValuesSubTarget Then
                            m_ProcessValuesSubCount = 0
                            If m_RefreshAllClients Then
                                m_RefreshAllClients = False
                                ' m_RefreshAllClients is cleared before the call, so a request
                                ' made while processing sets it again for a later pass.
                                RefreshAllClientsProcess(m_RefreshAllClientsFull)
                                m_RefreshAllClientsFull = False
                            End If
                            ProcessRemoveClientTagData()
                        End If

                        'New version of processing the ServiceGUIDInProcessValuesStep1Timer
                        ProcessValuesFromNodes()

                    End If

                Catch ex As Exception
                    If m_LogErrors Then LogError("ClassClientTags: ProcessValuesMaster: Main Exception: " & ex.Message)
                End Try
                ' Reset outside the Try, so an exception in any step still lets the next tick run.
                m_InProcessValuesMaster = False

            End If

        End If

    End Sub

    ''' <summary>
    ''' Drops the tags however many GUIDs still hold them, then queues their removal from the nodes.
    ''' </summary>
    Friend Sub RemoveTagsInUse(ByVal TagNames() As String)

        Try

            SyncLock m_colTagsInUse
                For Each TagName In TagNames
                    m_colTagsInUse.Remove(TagName)
                Next
            End SyncLock
            RemoveClientTagData(TagNames)

        Catch ex As Exception

            If m_LogErrors Then LogError("ClassClientTags: RemoveTagsInUse: Main Exception: " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Removes the GUID from every usage entry; tags for which ClassTagInUse.RemoveGUID returns
    ''' True are deleted from the usage set and queued for removal from the nodes.
    ''' </summary>
    Friend Sub RemoveGUID(ByVal localInstanceGUID As String)

        'also remove this from the m_colTagsInUse collections
        'go through each tag and then remove the GUID..,that will tell us if we need to remove it from the ClientNetworkNode 
        Dim localtagstoremove As New List(Of String)

        Try
            SyncLock m_colTagsInUse

                For Each localTagInUse As ClassTagInUse In m_colTagsInUse.Values

                    If localTagInUse.RemoveGUID(localInstanceGUID) Then
                        localtagstoremove.Add(localTagInUse.TagName)
                    End If

                Next

                ' Deletion waits until the enumeration ends, because removing dictionary entries
                ' while enumerating Values would throw.
                If localtagstoremove.Count > 0 Then

                    For Each TagName In localtagstoremove
                        m_colTagsInUse.Remove(TagName)
                    Next

                End If

            End SyncLock

            ' An empty list is harmless, since RemoveClientTagData then queues nothing.
            RemoveClientTagData(localtagstoremove.ToArray)

        Catch ex As Exception

            If m_LogErrors Then LogError("ClassClientTags: RemoveGUID: Main Exception: " & ex.Message)

        End Try

    End Sub

End Class
