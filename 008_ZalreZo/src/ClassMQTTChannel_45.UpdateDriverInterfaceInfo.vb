' Applies a new driver configuration to the fields of an MQTT channel and records whether the
' connection must be rebuilt; the configuration arrives as a positional object array.
' UpdateDriverInterfaceInfo first copies the current connection, certificate, failover and
' Sparkplug B settings into locals. It then overwrites the fields from fixed array indexes and
' compares old against new, setting m_DriverInterfaceParameterHasChanged when a compared value
' differs. Sparkplug B name filters are also rebuilt into lookup collections that are locked while
' they are refilled. Success and failure are reported through a latch that logs once per state
' change, and any exception leaves the change flag set.
Partial Public Class ClassMQTTChannel_45
    Implements IDriverChannel

    '--------------------------------------------------------------------------------------------------------------------------------------------

    '---------------------------------------------------------
#Region "Driver Parameters"

    '----------------------------------------------------------------------------
    ' UpdateDriverInterfaceInfo
    '----------------------------------------------------------------------------
    'This subroutine will update the parameters used to connect to your PLC
    ' based on the configuration.
    '
    'This is called when a change is deployed so the user can create the
    ' infomration required to connect to the PLC.
    '----------------------------------------------------------------------------
    Friend Sub UpdateDriverInterfaceInfo(ByVal DriverInterfaceInfo() As Object) Implements IDriverChannel.UpdateDriverInterfaceInfo
        ' Every step runs inside this Try, including the late-bound conversions from Object to
        ' each field's type. A value that cannot be converted throws, and then fields assigned
        ' before the failing index keep their new values while later ones keep their old ones.
        Try

            'This property is used to track to see if a parameter has changed
            Dim CurrentDriver As DriverTypes
            Dim CurrentIPAddress As String
            Dim CurrentPort As Integer
            Dim CurrentSSL As Boolean
            Dim CurrentAllowInvalidCertificates As Boolean
            Dim CurrentTLSVersion As ClassOASProperties.TLSVersions
            Dim CurrentUserName As String
            Dim CurrentPassword As String
            Dim CurrentLastWill As String
            Dim CurrentSimulate As Boolean
            Dim CurrentKeepAliveTime As Double
            Dim CurrentSessionExpiryInterval As UInt32
            ' The initial values on these three locals are overwritten by the snapshot below
            ' before any comparison, so they never affect the outcome.
            Dim CurrentReconnectTime As Double = 10000
            Dim CurrentMQTTBufferTimeout As Double = 5000
            Dim CurrentMQTTMaxBufferMessages As Integer = 0
            Dim CurrentRetainMessages As Boolean

            Dim CurrentCreateCertificate As Boolean

            Dim CurrentCertificateFilePath As String
            Dim CurrentPrivateKeyFilePath As String
            Dim CurrentPFXCertificateFilePath As String
            Dim CurrentPFXCertificatePassword As String
            Dim CurrentServerCertificateFilePath As String
            Dim CurrentServerPFXCertificateFilePath As String
            Dim CurrentServerPFXCertificatePassword As String

            Dim CurrentMQTTProtcolVersion As ClassOASProperties.MQTTProtcolVersions

            Dim CurrentClientID As String

            Dim CurrentEnableFailover As Boolean
            Dim CurrentFailover_IPAddress As String
            Dim CurrentFailover_Port As Integer
            Dim CurrentFailover_UserName As String
            Dim CurrentFailover_Password As String
            Dim CurrentFailover_CreateCertificate As Boolean
            Dim CurrentFailover_CertificateFilePath As String
            Dim CurrentFailover_PrivateKeyFilePath As String
            Dim CurrentFailover_PFXCertificateFilePath As String
            Dim CurrentFailover_PFXCertificatePassword As String
            Dim CurrentFailover_ServerCertificateFilePath As String
            Dim CurrentFailover_ServerPFXCertificateFilePath As String
            Dim CurrentFailover_ServerPFXCertificatePassword As String

            Dim CurrentAddTagsAutomatically As Boolean

            Dim CurrentSpBMode As ClassOASProperties.SpBModes
            Dim CurrentSpBSCADAHost As ClassOASProperties.SpBSCADAHostModes
            Dim CurrentSpBSCADAHostID As String
            Dim CurrentSpBSubscribe As String
            Dim CurrentSpBVersion As ClassOASProperties.SpBVersions
            Dim CurrentSpBFilterGroups() As String
            Dim CurrentSpBFilterEdgeNodes() As String
            Dim CurrentSpBFilterDevices() As String
            Dim CurrentSpBExcludeMetrics() As String

            Dim CurrentPublish_SpB_Group_ID_Filter As String
            Dim CurrentPublish_SpB_Edge_Node_ID_Filter As String

            Dim CurrentLastInFirstOut As Boolean

            ' Entry is logged only when both the MQTT transaction log switch and this channel's
            ' detail logging are on.
            If (OASLogs.m_LogTransactionsMQTT And m_LogDetails) Then
                OASLogs.LogCustomString("Driver-" & m_Name, "UpdateDriverInterfaceInfo")
            End If

            '-------------------------------------------------------------------------------
            'Save old values into local variables
            CurrentDriver = m_Driver
            ' The snapshot must be taken before any field is overwritten, because the checks
            ' further down compare these locals with the newly assigned fields. The filter arrays
            ' are captured by reference, so a difference shows up only when the field is
            ' reassigned, not when the same array is edited in place.
            CurrentIPAddress = m_IPAddress
            CurrentPort = m_Port
            CurrentSSL = m_SSL
            CurrentAllowInvalidCertificates = m_AllowInvalidCertificate
            CurrentTLSVersion = m_TLSVersion
            CurrentUserName = m_UserName
            CurrentPassword = m_Password
            CurrentLastWill = m_LastWill
            CurrentSimulate = m_Simulate
            CurrentKeepAliveTime = m_KeepAliveTime
            CurrentSessionExpiryInterval = m_SessionExpiryInterval
            CurrentReconnectTime = m_ReconnectTime
            CurrentMQTTBufferTimeout = m_MQTTBufferTimeout
            CurrentMQTTMaxBufferMessages = m_MQTTMaxBufferMessages
            CurrentRetainMessages = m_RetainMessages

            CurrentCreateCertificate = m_CreateCertificate

            CurrentCertificateFilePath = m_CertificateFilePath
            CurrentPrivateKeyFilePath = m_PrivateKeyFilePath
            CurrentPFXCertificateFilePath = m_PFXCertificateFilePath
            CurrentPFXCertificatePassword = m_PFXCertificatePassword
            CurrentServerCertificateFilePath = m_ServerCertificateFilePath
            CurrentServerPFXCertificateFilePath = m_ServerPFXCertificateFilePath
            CurrentServerPFXCertificatePassword = m_ServerPFXCertificatePassword

            CurrentMQTTProtcolVersion = m_MQTTProtcolVersion

            CurrentClientID = m_ClientID

            CurrentEnableFailover = m_EnableFailover
            CurrentFailover_IPAddress = m_Failover_IPAddress
            CurrentFailover_Port = m_Failover_Port
            CurrentFailover_UserName = m_Failover_UserName
            CurrentFailover_Password = m_Failover_Password
            CurrentFailover_CreateCertificate = m_Failover_CreateCertificate
            CurrentFailover_CertificateFilePath = m_Failover_CertificateFilePath
            CurrentFailover_PrivateKeyFilePath = m_Failover_PrivateKeyFilePath
            CurrentFailover_PFXCertificateFilePath = m_Failover_PFXCertificateFilePath
            CurrentFailover_PFXCertificatePassword = m_Failover_PFXCertificatePassword
            CurrentFailover_ServerCertificateFilePath = m_Failover_ServerCertificateFilePath
            CurrentFailover_ServerPFXCertificateFilePath = m_Failover_ServerPFXCertificateFilePath
            CurrentFailover_ServerPFXCertificatePassword = m_Failover_ServerPFXCertificatePassword

            CurrentSpBMode = m_SpBMode
            CurrentSpBSCADAHost = m_SpBSCADAHostMode
            CurrentSpBSCADAHostID = m_SpBSCADAHostID
            CurrentSpBSubscribe = m_SpBSubscribe
            CurrentSpBVersion = m_SpBVersion
            CurrentAddTagsAutomatically = m_AddTagsAutomatically
            CurrentSpBFilterGroups = m_SpBFilterGroups
            CurrentSpBFilterEdgeNodes = m_SpBFilterEdgeNodes
            CurrentSpBFilterDevices = m_SpBFilterDevices
            CurrentSpBExcludeMetrics = m_SpBExcludeMetrics
            CurrentPublish_SpB_Group_ID_Filter = m_Publish_SpB_Group_ID_Filter
            CurrentPublish_SpB_Edge_Node_ID_Filter = m_Publish_SpB_Edge_Node_ID_Filter

            CurrentLastInFirstOut = m_LastInFirstOut

            'Update DriverInterface entires now
            m_Driver = DriverInterfaceInfo(2)
            ' Each field is read from a fixed position in DriverInterfaceInfo, so these indexes
            ' must match the order in which the caller builds the array; positions 0 and 1 are not
            ' read here. m_Driver, read from index 2, decides whether the Sparkplug B block below
            ' runs.
            m_IPAddress = DriverInterfaceInfo(3)
            m_Port = DriverInterfaceInfo(4)
            m_SSL = DriverInterfaceInfo(5)
            m_UserName = DriverInterfaceInfo(6)
            m_Password = DriverInterfaceInfo(7)
            m_LastWill = DriverInterfaceInfo(8)
            m_Simulate = DriverInterfaceInfo(9)
            m_KeepAliveTime = DriverInterfaceInfo(10)
            m_ReconnectTime = DriverInterfaceInfo(11)

            m_CertificateFilePath = DriverInterfaceInfo(12)
            m_PrivateKeyFilePath = DriverInterfaceInfo(13)

            m_ClientID = DriverInterfaceInfo(15)
            m_MQTTBufferTimeout = DriverInterfaceInfo(16)
            m_MQTTMaxBufferMessages = DriverInterfaceInfo(17)

            ' The failover broker settings at indexes 18 to 24 parallel the primary's address,
            ' port, credentials and certificate paths, and each one is compared separately below.
            m_EnableFailover = DriverInterfaceInfo(18)
            m_Failover_IPAddress = DriverInterfaceInfo(19)
            m_Failover_Port = DriverInterfaceInfo(20)
            m_Failover_UserName = DriverInterfaceInfo(21)
            m_Failover_Password = DriverInterfaceInfo(22)
            m_Failover_CertificateFilePath = DriverInterfaceInfo(23)
            m_Failover_PrivateKeyFilePath = DriverInterfaceInfo(24)
            ' The return-to-online check rate and the store-and-forward switch have no matching
            ' snapshot, so changing only these never raises the change flag.
            m_CheckToReturnToOnlineRate = DriverInterfaceInfo(25)
            m_EnableStoreAndForward = DriverInterfaceInfo(26)
            m_MQTTProtcolVersion = DriverInterfaceInfo(27)


            ' The Sparkplug B settings at indexes 28 to 34 and 55 are read only when the newly
            ' assigned driver type is SparkplugB. For other driver types those fields keep their
            ' previous contents, so the comparisons of them further down find no change.
            If m_Driver = DriverTypes.SparkplugB Then
                m_AddTagsAutomatically = DriverInterfaceInfo(28)

                m_SpBFilterGroups = DriverInterfaceInfo(29)
                ' The lookup collection is locked while it is cleared and refilled, so other code
                ' that locks the same object never sees it half-built.
                SyncLock m_SpBFilterGroupsList
                    m_SpBFilterGroupsList.Clear()
                    ' A Nothing array leaves the collection empty, the same result as a
                    ' zero-length array.
                    If Not (m_SpBFilterGroups Is Nothing) Then
                        For Each GroupName In m_SpBFilterGroups
                            ' Blank entries are skipped, and Nothing entries are skipped too
                            ' because VB compares them equal to "". Repeated names are added once,
                            ' with the name as both key and value, so the entries A, "", A, B
                            ' produce the two keys A and B.
                            If GroupName <> "" Then
                                If m_SpBFilterGroupsList.ContainsKey(GroupName) = False Then
                                    m_SpBFilterGroupsList.Add(GroupName, GroupName)
                                End If
                            End If
                        Next
                    End If
                End SyncLock


                ' Edge node names go through the same clear, skip-blank and de-duplicate rebuild
                ' as the group filter, under the lock on their own collection.
                m_SpBFilterEdgeNodes = DriverInterfaceInfo(30)
                SyncLock m_SpBFilterEdgeNodesList
                    m_SpBFilterEdgeNodesList.Clear()
                    If Not (m_SpBFilterEdgeNodes Is Nothing) Then
                        For Each EdgeNodeName In m_SpBFilterEdgeNodes
                            If EdgeNodeName <> "" Then
                                If m_SpBFilterEdgeNodesList.ContainsKey(EdgeNodeName) = False Then
                                    m_SpBFilterEdgeNodesList.Add(EdgeNodeName, EdgeNodeName)
                                End If
                            End If
                        Next
                    End If
                End SyncLock

                ' Device names are rebuilt the same way under their own lock.
                m_SpBFilterDevices = DriverInterfaceInfo(31)
                SyncLock m_SpBFilterDevicesList
                    m_SpBFilterDevicesList.Clear()
                    If Not (m_SpBFilterDevices Is Nothing) Then
                        For Each DeviceName In m_SpBFilterDevices
                            If DeviceName <> "" Then
                                If m_SpBFilterDevicesList.ContainsKey(DeviceName) = False Then
                                    m_SpBFilterDevicesList.Add(DeviceName, DeviceName)
                                End If
                            End If
                        Next
                    End If
                End SyncLock

                ' The metric exclusion list is read from index 55, out of sequence with its
                ' neighbours, and is rebuilt with the same blank and duplicate rules.
                m_SpBExcludeMetrics = DriverInterfaceInfo(55)
                SyncLock m_SpBExcludeMetricsList
                    m_SpBExcludeMetricsList.Clear()
                    If Not (m_SpBExcludeMetrics Is Nothing) Then
                        For Each MetricName In m_SpBExcludeMetrics
                            If MetricName <> "" Then
                                If m_SpBExcludeMetricsList.ContainsKey(MetricName) = False Then
                                    m_SpBExcludeMetricsList.Add(MetricName, MetricName)
                                End If
                            End If
                        Next
                    End If
                End SyncLock

                m_SpBSCADAHostMode = DriverInterfaceInfo(32)

                m_SpBSCADAHostID = DriverInterfaceInfo(33)

                m_SpBVersion = DriverInterfaceInfo(34)
            End If

            ' From index 35 on, the fields are read for every driver type, whatever the branch
            ' above decided. These cover certificates, Sparkplug B mode, publish filters, PFX
            ' passwords, retain, server certificates, session expiry, storage order and TLS
            ' settings.
            m_CreateCertificate = DriverInterfaceInfo(35)
            m_PFXCertificateFilePath = DriverInterfaceInfo(36)
            m_Failover_CreateCertificate = DriverInterfaceInfo(37)
            m_Failover_PFXCertificateFilePath = DriverInterfaceInfo(38)

            ' The reorder timeout has no snapshot and takes part in no change check.
            m_SpBReorderTimeout = DriverInterfaceInfo(39)

            ' m_SpBMode and the two publish filters are assigned for every driver type, so their
            ' comparisons below apply even when the driver is not SparkplugB.
            m_SpBMode = DriverInterfaceInfo(40)
            m_Publish_SpB_Group_ID_Filter = DriverInterfaceInfo(41)
            m_Publish_SpB_Edge_Node_ID_Filter = DriverInterfaceInfo(42)

            m_PFXCertificatePassword = DriverInterfaceInfo(43)
            m_Failover_PFXCertificatePassword = DriverInterfaceInfo(44)

            m_RetainMessages = DriverInterfaceInfo(45)

            m_ServerCertificateFilePath = DriverInterfaceInfo(46)
            m_ServerPFXCertificateFilePath = DriverInterfaceInfo(47)
            m_ServerPFXCertificatePassword = DriverInterfaceInfo(48)

            m_Failover_ServerCertificateFilePath = DriverInterfaceInfo(49)
            m_Failover_ServerPFXCertificateFilePath = DriverInterfaceInfo(50)
            m_Failover_ServerPFXCertificatePassword = DriverInterfaceInfo(51)
            ' m_SessionExpiryInterval is a UInt32, so a negative or oversized number at this index
            ' makes the conversion throw and sends control to the Catch block.
            m_SessionExpiryInterval = DriverInterfaceInfo(52)

            ' A change of storage order is handled on its own further down and does not by itself
            ' set the change flag.
            m_LastInFirstOut = DriverInterfaceInfo(53)

            m_SpBSubscribe = DriverInterfaceInfo(54)

            m_TLSVersion = DriverInterfaceInfo(56)

            ' The communication status values and their tag names have no snapshot, so editing
            ' only these never raises the change flag.
            m_Comm_Bad = DriverInterfaceInfo(57)
            m_Comm_BadTag = DriverInterfaceInfo(58)
            m_Comm_Good = DriverInterfaceInfo(59)
            m_Comm_GoodTag = DriverInterfaceInfo(60)
            m_Comm_Buffering = DriverInterfaceInfo(61)
            m_Comm_BufferingTag = DriverInterfaceInfo(62)

            m_AllowInvalidCertificate = DriverInterfaceInfo(63)

            ' The buffer timer interval is the timeout multiplied by 1000, so a timeout of 5 gives
            ' 5000. Zero or a negative timeout falls back to 10000. This runs on every call,
            ' whether or not anything changed.
            If (m_MQTTBufferTimeout > 0) Then
                BufferTimer.Interval = (m_MQTTBufferTimeout * 1000)
            Else
                BufferTimer.Interval = 10000
            End If

            'Determine is some parameters have changed
            '-----------------------------------------
            If (CurrentDriver <> m_Driver) Then m_DriverInterfaceParameterHasChanged = True
            ' Each comparison here can only set the flag to True, and nothing in this method
            ' clears it, so a True left by an earlier call stays until other code resets it.
            ' Strings are compared with VB's <> operator, under which Nothing equals "", so
            ' switching a field between the two is not counted as a change.
            If (CurrentIPAddress <> m_IPAddress) Then m_DriverInterfaceParameterHasChanged = True
            If (CurrentPort <> m_Port) Then m_DriverInterfaceParameterHasChanged = True
            If (CurrentSSL <> m_SSL) Then m_DriverInterfaceParameterHasChanged = True
            If (CurrentAllowInvalidCertificates <> m_AllowInvalidCertificate) Then m_DriverInterfaceParameterHasChanged = True
            If (CurrentTLSVersion <> m_TLSVersion) Then m_DriverInterfaceParameterHasChanged = True
            If (CurrentUserName <> m_UserName) Then m_DriverInterfaceParameterHasChanged = True
            If (CurrentPassword <> m_Password) Then m_DriverInterfaceParameterHasChanged = True
            If (CurrentLastWill <> m_LastWill) Then m_DriverInterfaceParameterHasChanged = True
            If (CurrentSimulate <> m_Simulate) Then m_DriverInterfaceParameterHasChanged = True
            If (CurrentKeepAliveTime <> m_KeepAliveTime) Then m_DriverInterfaceParameterHasChanged = True
            If (CurrentSessionExpiryInterval <> m_SessionExpiryInterval) Then m_DriverInterfaceParameterHasChanged = True
            If (CurrentReconnectTime <> m_ReconnectTime) Then m_DriverInterfaceParameterHasChanged = True
            If (CurrentMQTTBufferTimeout <> m_MQTTBufferTimeout) Then m_DriverInterfaceParameterHasChanged = True
            If (CurrentMQTTMaxBufferMessages <> m_MQTTMaxBufferMessages) Then m_DriverInterfaceParameterHasChanged = True
            If (CurrentRetainMessages <> m_RetainMessages) Then m_DriverInterfaceParameterHasChanged = True

            If (CurrentCreateCertificate <> m_CreateCertificate) Then m_DriverInterfaceParameterHasChanged = True

            If (CurrentCertificateFilePath <> m_CertificateFilePath) Then m_DriverInterfaceParameterHasChanged = True
            If (CurrentPrivateKeyFilePath <> m_PrivateKeyFilePath) Then m_DriverInterfaceParameterHasChanged = True
            If (CurrentPFXCertificateFilePath <> m_PFXCertificateFilePath) Then m_DriverInterfaceParameterHasChanged = True
            If (CurrentPFXCertificatePassword <> m_PFXCertificatePassword) Then m_DriverInterfaceParameterHasChanged = True
            If (CurrentServerCertificateFilePath <> m_ServerCertificateFilePath) Then m_DriverInterfaceParameterHasChanged = True
            If (CurrentServerPFXCertificateFilePath <> m_ServerPFXCertificateFilePath) Then m_DriverInterfaceParameterHasChanged = True
            If (CurrentServerPFXCertificatePassword <> m_ServerPFXCertificatePassword) Then m_DriverInterfaceParameterHasChanged = True

            If (CurrentMQTTProtcolVersion <> m_MQTTProtcolVersion) Then m_DriverInterfaceParameterHasChanged = True

            If (CurrentClientID <> m_ClientID) Then m_DriverInterfaceParameterHasChanged = True

            If (CurrentEnableFailover <> m_EnableFailover) Then m_DriverInterfaceParameterHasChanged = True
            If (CurrentFailover_IPAddress <> m_Failover_IPAddress) Then m_DriverInterfaceParameterHasChanged = True
            If (CurrentFailover_Port <> m_Failover_Port) Then m_DriverInterfaceParameterHasChanged = True
            If (CurrentFailover_UserName <> m_Failover_UserName) Then m_DriverInterfaceParameterHasChanged = True
            If (CurrentFailover_Password <> m_Failover_Password) Then m_DriverInterfaceParameterHasChanged = True
            If (CurrentFailover_CreateCertificate <> m_Failover_CreateCertificate) Then m_DriverInterfaceParameterHasChanged = True
            If (CurrentFailover_CertificateFilePath <> m_Failover_CertificateFilePath) Then m_DriverInterfaceParameterHasChanged = True
            If (CurrentFailover_PrivateKeyFilePath <> m_Failover_PrivateKeyFilePath) Then m_DriverInterfaceParameterHasChanged = True
            If (CurrentFailover_PFXCertificateFilePath <> m_Failover_PFXCertificateFilePath) Then m_DriverInterfaceParameterHasChanged = True
            If (CurrentFailover_PFXCertificatePassword <> m_Failover_PFXCertificatePassword) Then m_DriverInterfaceParameterHasChanged = True
            If (CurrentFailover_ServerCertificateFilePath <> m_Failover_ServerCertificateFilePath) Then m_DriverInterfaceParameterHasChanged = True
            If (CurrentFailover_ServerPFXCertificateFilePath <> m_Failover_ServerPFXCertificateFilePath) Then m_DriverInterfaceParameterHasChanged = True
            If (CurrentFailover_ServerPFXCertificatePassword <> m_Failover_ServerPFXCertificatePassword) Then m_DriverInterfaceParameterHasChanged = True

            If (CurrentSpBMode <> m_SpBMode) Then m_DriverInterfaceParameterHasChanged = True
            If (CurrentPublish_SpB_Group_ID_Filter <> m_Publish_SpB_Group_ID_Filter) Then m_DriverInterfaceParameterHasChanged = True
            If (CurrentPublish_SpB_Edge_Node_ID_Filter <> m_Publish_SpB_Edge_Node_ID_Filter) Then m_DriverInterfaceParameterHasChanged = True

            If (CurrentSpBSCADAHost <> m_SpBSCADAHostMode) Then m_DriverInterfaceParameterHasChanged = True
            If (CurrentSpBSCADAHostID <> m_SpBSCADAHostID) Then m_DriverInterfaceParameterHasChanged = True
            If (CurrentSpBSubscribe <> m_SpBSubscribe) Then m_DriverInterfaceParameterHasChanged = True

            If (CurrentSpBVersion <> m_SpBVersion) Then m_DriverInterfaceParameterHasChanged = True

            ' Changing the storage order does not set the change flag; it only requests a
            ' store-and-forward reset through m_ResetStoreAndForward.
            If (CurrentLastInFirstOut <> m_LastInFirstOut) Then
                ' If the storage order changes then we need to purge the buffer and start over as they are not compaticle.
                m_ResetStoreAndForward = True
            End If

            'Only need to reset all tags if a parameter is changed that would require
            ' reconnecting with the PLC
            If ((CurrentAddTagsAutomatically <> m_AddTagsAutomatically) And m_AddTagsAutomatically) Then
                ' Only a switch from off to on raises the flag; turning automatic tag adding off
                ' leaves it as it was.
                m_DriverInterfaceParameterHasChanged = True
            End If


            ' The four nested tests treat Nothing and a zero-length array alike, so both Nothing,
            ' or Nothing against empty in either direction, means no change. Nothing against a
            ' non-empty array reaches the Else branch and counts as a change. When both arrays
            ' exist, lengths are compared first and then elements in order, so A,B against B,A
            ' counts as a change.
            If (Not ((CurrentSpBFilterGroups Is Nothing) AndAlso (m_SpBFilterGroups Is Nothing))) Then
                ' The test above has already ruled out both being Nothing. So whenever AndAlso
                ' goes on to read Length, that array is not Nothing and the read cannot throw.
                If (Not ((CurrentSpBFilterGroups Is Nothing) AndAlso (m_SpBFilterGroups.Length = 0))) Then
                    ' This mirrors the previous test with the roles of the old and new arrays
                    ' swapped, and the same reasoning keeps the Length read from throwing.
                    If (Not ((m_SpBFilterGroups Is Nothing) AndAlso (CurrentSpBFilterGroups.Length = 0))) Then
                        If Not ((CurrentSpBFilterGroups Is Nothing) OrElse (m_SpBFilterGroups Is Nothing)) Then
                            ' Arrays of different length differ regardless of content. Blank and
                            ' duplicate entries count here even though the lookup collection
                            ' ignores them, so A against A,"" is a change although both yield the
                            ' same keys.
                            If (CurrentSpBFilterGroups.Length <> m_SpBFilterGroups.Length) Then
                                m_DriverInterfaceParameterHasChanged = True
                            Else
                                ' The loop stops at the first mismatch, since the flag is already
                                ' set and further elements cannot change the result.
                                For I = 0 To CurrentSpBFilterGroups.Length - 1
                                    If CurrentSpBFilterGroups(I) <> m_SpBFilterGroups(I) Then
                                        m_DriverInterfaceParameterHasChanged = True
                                        Exit For
                                    End If
                                Next
                            End If
                        Else
                            ' One side is Nothing and the other holds at least one entry, which
                            ' counts as a change.
                            m_DriverInterfaceParameterHasChanged = True
                        End If
                    End If
                End If
            End If

            ' Edge node filters follow the same Nothing, empty, length and in-order element rules
            ' as the group filter.
            If (Not ((CurrentSpBFilterEdgeNodes Is Nothing) AndAlso (m_SpBFilterEdgeNodes Is Nothing))) Then
                If (Not ((CurrentSpBFilterEdgeNodes Is Nothing) AndAlso (m_SpBFilterEdgeNodes.Length = 0))) Then
                    If (Not ((m_SpBFilterEdgeNodes Is Nothing) AndAlso (CurrentSpBFilterEdgeNodes.Length = 0))) Then
                        If Not ((CurrentSpBFilterEdgeNodes Is Nothing) OrElse (m_SpBFilterEdgeNodes Is Nothing)) Then
                            If (CurrentSpBFilterEdgeNodes.Length <> m_SpBFilterEdgeNodes.Length) Then
                                m_DriverInterfaceParameterHasChanged = True
                            Else
                                For I = 0 To CurrentSpBFilterEdgeNodes.Length - 1
                                    If CurrentSpBFilterEdgeNodes(I) <> m_SpBFilterEdgeNodes(I) Then
                                        m_DriverInterfaceParameterHasChanged = True
                                        Exit For
                                    End If
                                Next
                            End If
                        Else
                            m_DriverInterfaceParameterHasChanged = True
                        End If
                    End If
                End If
            End If

            ' Device filters use the same comparison rules.
            If (Not ((CurrentSpBFilterDevices Is Nothing) AndAlso (m_SpBFilterDevices Is Nothing))) Then
                If (Not ((CurrentSpBFilterDevices Is Nothing) AndAlso (m_SpBFilterDevices.Length = 0))) Then
                    If (Not ((m_SpBFilterDevices Is Nothing) AndAlso (CurrentSpBFilterDevices.Length = 0))) Then
                        If Not ((CurrentSpBFilterDevices Is Nothing) OrElse (m_SpBFilterDevices Is Nothing)) Then
                            If (CurrentSpBFilterDevices.Length <> m_SpBFilterDevices.Length) Then
                                m_DriverInterfaceParameterHasChanged = True
                            Else
                                For I = 0 To CurrentSpBFilterDevices.Length - 1
                                    If CurrentSpBFilterDevices(I) <> m_SpBFilterDevices(I) Then
                                        m_DriverInterfaceParameterHasChanged = True
                                        Exit For
                                    End If
                                Next
                            End If
                        Else
                            m_DriverInterfaceParameterHasChanged = True
                        End If
                    End If
                End If
            End If

            ' Metric exclusions use the same comparison rules, so reordering the excluded names
            ' alone raises the flag.
            If (Not ((CurrentSpBExcludeMetrics Is Nothing) AndAlso (m_SpBExcludeMetrics Is Nothing))) Then
                If (Not ((CurrentSpBExcludeMetrics Is Nothing) AndAlso (m_SpBExcludeMetrics.Length = 0))) Then
                    If (Not ((m_SpBExcludeMetrics Is Nothing) AndAlso (CurrentSpBExcludeMetrics.Length = 0))) Then
                        If Not ((CurrentSpBExcludeMetrics Is Nothing) OrElse (m_SpBExcludeMetrics Is Nothing)) Then
                            If (CurrentSpBExcludeMetrics.Length <> m_SpBExcludeMetrics.Length) Then
                                m_DriverInterfaceParameterHasChanged = True
                            Else
                                For I = 0 To CurrentSpBExcludeMetrics.Length - 1
                                    If CurrentSpBExcludeMetrics(I) <> m_SpBExcludeMetrics(I) Then
                                        m_DriverInterfaceParameterHasChanged = True
                                        Exit For
                                    End If
                                Next
                            End If
                        Else
                            m_DriverInterfaceParameterHasChanged = True
                        End If
                    End If
                End If
            End If

            ' Both last reconnect times are set a hundred years before the current UTC time, so
            ' the time elapsed since them exceeds any configured reconnect interval. The failover
            ' state also returns to FirstConnect.
            m_LastReconnectTime = Date.UtcNow.AddYears(-100)
            m_LastFailoverReconnectTime = m_LastReconnectTime
            m_LastFailoverMode = FailOverState.FirstConnect

            ' A channel that had been shut down is marked active again. It is also flagged as
            ' changed even when every setting matches the previous values.
            If (m_HasBeenShutdown = True) Then
                m_HasBeenShutdown = False
                m_DriverInterfaceParameterHasChanged = True
            End If

            ' Records that configuration has been applied at least once; it is set even when no
            ' parameter changed.
            m_DriverInterfaceParameterHaveBeenSetOnce = True

            ' m_SystemErrorMQTTConfig01 latches the error state. After a failed call has logged an
            ' error, the first successful call clears the latch and logs one OK entry under the
            ' same code. Successful calls with no earlier error log nothing.
            If (m_SystemErrorMQTTConfig01 = True) Then
                m_SystemErrorMQTTConfig01 = False
                OASLogs.LogSystemError(0, False, "MQTT", m_Name, "Configuration - 001",
                               1, "MQTTChannel: UpdateDriverInterfaceInfo: OK",
                               False, False, "")
            End If

        Catch ex As Exception
            ' Any exception sets the change flag, so a partly applied configuration is treated as
            ' changed.
            m_DriverInterfaceParameterHasChanged = True
            ' The error is logged only when entering the error state, with the exception message
            ' and current stack frame. Repeated failing calls produce a single entry until a
            ' successful call resets the latch.
            If (m_SystemErrorMQTTConfig01 = False) Then
                m_SystemErrorMQTTConfig01 = True
                OASLogs.LogSystemErrorWithStack(0, True, "MQTT", m_Name, "Configuration - 001",
                               1, "MQTTChannel: UpdateDriverInterfaceInfo: Exception: " & ex.Message,
                               False, False, "", New StackFrame(0, True))
            End If
        End Try
    End Sub

#End Region

    '--------------------------------------------------------------------------------------------------------------------------------------------

End Class
