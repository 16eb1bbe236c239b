' Part of the ClassParameter partial class: it decides which kind of source feeds the parameter
' and pushes fresh values from that source into the parameter's shared update path. System-counter
' values arrive through UpdateSystemCounterValue, and OPC client values arrive through
' OPCClientValueUpdate. Both set m_ActualQuality and m_OPCQuality, call localQualityClientUpdate,
' and then hand a value, time stamp and quality to UpdateValue. The SNMP, oBIX and system-drive
' settings live in sub-objects that are created only when first needed, and the getters return
' fixed defaults while those objects are Nothing. The NeedToKeepOnScan checks tell callers whether
' any enabled feature still needs the source polled.
Imports System.Runtime.Serialization

Partial Friend Class ClassParameter
    Implements ISerializable

    ''' <summary>
    ''' Returns True for exactly twenty sources: the ten local calendar and clock sources and their
    ''' ten UTC counterparts. All other sources, including the system counters, return False.
    ''' </summary>
    Friend Function HasDateTimeDataSource() As Boolean
        If m_ParameterSource = ParameterSourceType.Year _
            Or m_ParameterSource = ParameterSourceType.Month _
            Or m_ParameterSource = ParameterSourceType.Day _
            Or m_ParameterSource = ParameterSourceType.Hour _
            Or m_ParameterSource = ParameterSourceType.Minute _
            Or m_ParameterSource = ParameterSourceType.Second _
            Or m_ParameterSource = ParameterSourceType.SecondsToday _
            Or m_ParameterSource = ParameterSourceType.Weekday _
            Or m_ParameterSource = ParameterSourceType.WeekdayName _
            Or m_ParameterSource = ParameterSourceType.DateTimeString _
            Or m_ParameterSource = ParameterSourceType.UTCYear _
            Or m_ParameterSource = ParameterSourceType.UTCMonth _
            Or m_ParameterSource = ParameterSourceType.UTCDay _
            Or m_ParameterSource = ParameterSourceType.UTCHour _
            Or m_ParameterSource = ParameterSourceType.UTCMinute _
            Or m_ParameterSource = ParameterSourceType.UTCSecond _
            Or m_ParameterSource = ParameterSourceType.UTCSecondsToday _
            Or m_ParameterSource = ParameterSourceType.UTCWeekday _
            Or m_ParameterSource = ParameterSourceType.UTCWeekdayName _
            Or m_ParameterSource = ParameterSourceType.UTCDateTimeString Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns True for the twenty-five system-counter sources. UpdateSystemCounterValue handles
    ''' the same set and exits early for anything else, so a source added here also needs a case
    ''' there.
    ''' </summary>
    Friend Function HasSystemDataSource() As Boolean
        Select Case m_ParameterSource
            Case ParameterSourceType.SysCPUPercent, _
                ParameterSourceType.SysWorkingSetMB, _
                ParameterSourceType.SysPrivateBytesMB, _
                ParameterSourceType.SysManagedHeapMB, _
                ParameterSourceType.SysThreadCount, _
                ParameterSourceType.SysHandleCount, _
                ParameterSourceType.SysGCGen0, _
                ParameterSourceType.SysGCGen1, _
                ParameterSourceType.SysGCGen2, _
                ParameterSourceType.SysUptimeSeconds, _
                ParameterSourceType.SysProcessCPUPercent, _
                ParameterSourceType.SysMemoryUsedPercent, _
                ParameterSourceType.SysMemoryUsedMB, _
                ParameterSourceType.SysMemoryTotalMB, _
                ParameterSourceType.SysMemoryAvailableMB, _
                ParameterSourceType.SysSystemUptimeSeconds, _
                ParameterSourceType.SysProcessCount, _
                ParameterSourceType.SysNetworkReceivedKbps, _
                ParameterSourceType.SysNetworkSentKbps, _
                ParameterSourceType.SysNetworkErrorsPerSec, _
                ParameterSourceType.SysNetworkAvailable, _
                ParameterSourceType.SysDiskFreePercent, _
                ParameterSourceType.SysDiskFreeBytes, _
                ParameterSourceType.SysDiskTotalBytes, _
                ParameterSourceType.SysDiskUsedPercent
                Return True
            Case Else
                Return False
        End Select
    End Function

    Friend Property SystemDrive() As ClassParameterSystemTag.SystemDriveTypes
        Get
            ' With no system tag object the getter reports DriveC. UpdateSystemCounterValue,
            ' however, passes the integer 0 to the disk lookup when the tag object is missing.
            If m_ParameterSystemTag Is Nothing Then
                SystemDrive = ClassParameterSystemTag.SystemDriveTypes.DriveC
            Else
                SystemDrive = m_ParameterSystemTag.m_SystemDrive
            End If
        End Get
        Set(ByVal value As ClassParameterSystemTag.SystemDriveTypes)
            ' Unlike the SNMP and oBIX setters, this setter always creates the tag object, even
            ' when it is given the default drive.
            If m_ParameterSystemTag IsNot Nothing Then
                m_ParameterSystemTag.m_SystemDrive = value
            Else
                m_ParameterSystemTag = New ClassParameterSystemTag(value)
            End If
        End Set
    End Property

    Friend Property SNMPOid() As String
        Get
            ' A missing SNMP tag object reads as an empty OID, so callers never need to check for
            ' Nothing.
            If m_ParameterSNMPTag Is Nothing Then
                SNMPOid = ""
            Else
                SNMPOid = m_ParameterSNMPTag.m_SNMPOid
            End If
        End Get
        Set(ByVal value As String)
            ' Nothing is stored as an empty string. An empty OID on a parameter without an SNMP
            ' tag object is dropped, so parameters that never use SNMP carry no tag object.
            If value Is Nothing Then value = ""
            If m_ParameterSNMPTag Is Nothing Then
                If value = "" Then
                    Exit Property
                End If
                m_ParameterSNMPTag = New ClassParameterSNMPTag
            End If
            m_ParameterSNMPTag.m_SNMPOid = value
        End Set
    End Property

    Friend Property SNMPWriteType() As ClassOASProperties.SNMPValueTypes
        Get
            ' A missing SNMP tag object reads as the Auto write type.
            If m_ParameterSNMPTag Is Nothing Then
                SNMPWriteType = ClassOASProperties.SNMPValueTypes.Auto
            Else
                SNMPWriteType = m_ParameterSNMPTag.m_SNMPWriteType
            End If
        End Get
        Set(ByVal value As ClassOASProperties.SNMPValueTypes)
            ' Setting Auto when no tag object exists changes nothing and allocates nothing. Any
            ' other type creates the tag object first.
            If m_ParameterSNMPTag Is Nothing Then
                If value = ClassOASProperties.SNMPValueTypes.Auto Then
                    Exit Property
                End If
                m_ParameterSNMPTag = New ClassParameterSNMPTag
            End If
            m_ParameterSNMPTag.m_SNMPWriteType = value
        End Set
    End Property

    ' oBIX Properties - follow the same pattern as the other data sources
    Friend Property oBIX_Href() As String
        Get
            ' The getter reads the shared default object whenever this parameter has no oBIX tag
            ' of its own. The same fallback is used by every oBIX property below.
            Return If(m_ParameteroBIXTag, s_oBIXTagDefaults).m_Href
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = ""
            ' A tag object is created only when the new value differs from the shared default. For
            ' example, setting the default href on a fresh parameter leaves m_ParameteroBIXTag as
            ' Nothing. Once the object exists, every later write is stored, including writes back
            ' to the default.
            If m_ParameteroBIXTag Is Nothing Then
                If value = s_oBIXTagDefaults.m_Href Then
                    Exit Property
                End If
                m_ParameteroBIXTag = New ClassParameteroBIXTag
            End If
            m_ParameteroBIXTag.m_Href = value
        End Set
    End Property

    Friend Property oBIX_Field() As ClassOASProperties.oBIXTagFields
        Get
            Return If(m_ParameteroBIXTag, s_oBIXTagDefaults).m_Field
        End Get
        Set(ByVal value As ClassOASProperties.oBIXTagFields)
            ' This follows the same rule as the href setter: a default field value on a parameter
            ' with no tag object is not stored.
            If m_ParameteroBIXTag Is Nothing Then
                If value = s_oBIXTagDefaults.m_Field Then
                    Exit Property
                End If
                m_ParameteroBIXTag = New ClassParameteroBIXTag
            End If
            m_ParameteroBIXTag.m_Field = value
        End Set
    End Property

    Friend Property oBIX_ValueChild() As String
        Get
            Return If(m_ParameteroBIXTag, s_oBIXTagDefaults).m_ValueChild
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = ""
            ' Nothing is first turned into an empty string. The value is then compared with the
            ' shared default to decide whether a tag object is needed.
            If m_ParameteroBIXTag Is Nothing Then
                If value = s_oBIXTagDefaults.m_ValueChild Then
                    Exit Property
                End If
                m_ParameteroBIXTag = New ClassParameteroBIXTag
            End If
            m_ParameteroBIXTag.m_ValueChild = value
        End Set
    End Property

    Friend Property oBIX_WriteMethod() As ClassOASProperties.oBIXWriteMethods
        Get
            Return If(m_ParameteroBIXTag, s_oBIXTagDefaults).m_WriteMethod
        End Get
        Set(ByVal value As ClassOASProperties.oBIXWriteMethods)
            ' Writing the default write method to a parameter that has no oBIX tag object is
            ' ignored.
            If m_ParameteroBIXTag Is Nothing Then
                If value = s_oBIXTagDefaults.m_WriteMethod Then
                    Exit Property
                End If
                m_ParameteroBIXTag = New ClassParameteroBIXTag
            End If
            m_ParameteroBIXTag.m_WriteMethod = value
        End Set
    End Property

    Friend Property oBIX_WriteOperation() As String
        Get
            Return If(m_ParameteroBIXTag, s_oBIXTagDefaults).m_WriteOperation
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = ""
            ' The empty-string normalisation and the default comparison match the other oBIX
            ' string setters.
            If m_ParameteroBIXTag Is Nothing Then
                If value = s_oBIXTagDefaults.m_WriteOperation Then
                    Exit Property
                End If
                m_ParameteroBIXTag = New ClassParameteroBIXTag
            End If
            m_ParameteroBIXTag.m_WriteOperation = value
        End Set
    End Property

    Friend Property oBIX_OverrideDuration() As Integer
        Get
            Return If(m_ParameteroBIXTag, s_oBIXTagDefaults).m_OverrideDuration
        End Get
        Set(ByVal value As Integer)
            ' Writing the default override duration to a parameter without a tag object allocates
            ' nothing.
            If m_ParameteroBIXTag Is Nothing Then
                If value = s_oBIXTagDefaults.m_OverrideDuration Then
                    Exit Property
                End If
                m_ParameteroBIXTag = New ClassParameteroBIXTag
            End If
            m_ParameteroBIXTag.m_OverrideDuration = value
        End Set
    End Property

    Friend Property ParameterSourceSystem() As ClassOASProperties.DataSourcesSystem
        Get
            ' Converts the general source enum to the system-counter sub-type through OASTags.
            Return OASTags.ParameterSourceToSystemSubType(m_ParameterSource)
        End Get
        Set(ByVal oValue As ClassOASProperties.DataSourcesSystem)
            ' The sub-type can only be changed while the parameter already has a system source. On
            ' any other source the assignment is silently ignored, so it cannot switch a parameter
            ' to a system source.
            If HasSystemDataSource() = False Then Exit Property
            m_ParameterSource = OASTags.SystemSubTypeToParameterSource(oValue)
        End Set
    End Property

    ''' <summary>
    ''' Value is the time stamp given to the update, not the counter reading. The reading is taken
    ''' from ModuleSystemCounters according to m_ParameterSource.
    ''' </summary>
    Friend Sub UpdateSystemCounterValue(Value As Date)
        Try
            Dim oCounterValue As Double = 0.0
            Dim bIsGoodQuality As Boolean = True
            ' Each counter case copies a value that ModuleSystemCounters has already computed.
            ' Only the disk cases do their own arithmetic below.
            Select Case m_ParameterSource
                Case ParameterSourceType.SysCPUPercent
                    oCounterValue = ModuleSystemCounters.CpuPercent
                Case ParameterSourceType.SysWorkingSetMB
                    oCounterValue = ModuleSystemCounters.WorkingSetMB
                Case ParameterSourceType.SysPrivateBytesMB
                    oCounterValue = ModuleSystemCounters.PrivateBytesMB
                Case ParameterSourceType.SysManagedHeapMB
                    oCounterValue = ModuleSystemCounters.ManagedHeapMB
                Case ParameterSourceType.SysThreadCount
                    oCounterValue = ModuleSystemCounters.ThreadCount
                Case ParameterSourceType.SysHandleCount
                    oCounterValue = ModuleSystemCounters.HandleCount
                Case ParameterSourceType.SysGCGen0
                    oCounterValue = ModuleSystemCounters.GCGen0
                Case ParameterSourceType.SysGCGen1
                    oCounterValue = ModuleSystemCounters.GCGen1
                Case ParameterSourceType.SysGCGen2
                    oCounterValue = ModuleSystemCounters.GCGen2
                Case ParameterSourceType.SysUptimeSeconds
                    oCounterValue = ModuleSystemCounters.UptimeSeconds
                Case ParameterSourceType.SysProcessCPUPercent
                    oCounterValue = ModuleSystemCounters.ProcessCpuPercent
                Case ParameterSourceType.SysMemoryUsedPercent
                    oCounterValue = ModuleSystemCounters.MemoryUsedPercent
                Case ParameterSourceType.SysMemoryUsedMB
                    oCounterValue = ModuleSystemCounters.MemoryUsedMB
                Case ParameterSourceType.SysMemoryTotalMB
                    oCounterValue = ModuleSystemCounters.MemoryTotalMB
                Case ParameterSourceType.SysMemoryAvailableMB
                    oCounterValue = ModuleSystemCounters.MemoryAvailableMB
                Case ParameterSourceType.SysSystemUptimeSeconds
                    oCounterValue = ModuleSystemCounters.SystemUptimeSeconds
                Case ParameterSourceType.SysProcessCount
                    oCounterValue = ModuleSystemCounters.ProcessCount
                Case ParameterSourceType.SysNetworkReceivedKbps
                    oCounterValue = ModuleSystemCounters.NetworkReceivedKbps
                Case ParameterSourceType.SysNetworkSentKbps
                    oCounterValue = ModuleSystemCounters.NetworkSentKbps
                Case ParameterSourceType.SysNetworkErrorsPerSec
                    oCounterValue = ModuleSystemCounters.NetworkErrorsPerSec
                Case ParameterSourceType.SysNetworkAvailable
                    oCounterValue = ModuleSystemCounters.NetworkAvailable
                Case ParameterSourceType.SysDiskFreePercent, _
                    ParameterSourceType.SysDiskFreeBytes, _
                    ParameterSourceType.SysDiskTotalBytes, _
                    ParameterSourceType.SysDiskUsedPercent
                    Dim nFreeBytes As Long = 0
                    Dim nTotalBytes As Long = 0
                    ' The drive enum is passed as its integer value, or 0 when no system tag
                    ' exists. The lookup must succeed and report a total above zero before any
                    ' division happens. A failed lookup or a zero total marks the quality bad and
                    ' leaves the value at 0.0.
                    If ModuleSystemCounters.TryGetDiskForDrive(If(m_ParameterSystemTag IsNot Nothing, CInt(m_ParameterSystemTag.m_SystemDrive), 0), nFreeBytes, nTotalBytes) = True AndAlso nTotalBytes > 0 Then
                        Select Case m_ParameterSource
                            Case ParameterSourceType.SysDiskFreePercent
                                ' For example, 25 GB free of 100 GB total gives 25.0 here and 75.0
                                ' in the used-percent case.
                                oCounterValue = (CDbl(nFreeBytes) / CDbl(nTotalBytes)) * 100.0
                            Case ParameterSourceType.SysDiskFreeBytes
                                oCounterValue = CDbl(nFreeBytes)
                            Case ParameterSourceType.SysDiskTotalBytes
                                oCounterValue = CDbl(nTotalBytes)
                            Case ParameterSourceType.SysDiskUsedPercent
                                oCounterValue = (1.0 - (CDbl(nFreeBytes) / CDbl(nTotalBytes))) * 100.0
                        End Select
                    Else
                        bIsGoodQuality = False
                    End If
                Case Else
                    ' Sources that are not system counters leave without touching quality or
                    ' value.
                    Exit Sub
            End Select

            ' Good quality is recorded as OPC quality 192 and bad quality as 0. m_ActualQuality
            ' tracks the same flag.
            If bIsGoodQuality = True Then
                m_ActualQuality = True
                m_OPCQuality = 192
            Else
                m_ActualQuality = False
                m_OPCQuality = 0
            End If

            ' The quality change is published before the value is updated.
            localQualityClientUpdate()

            Dim oValueToUpdate As Double = oCounterValue

            ' Gain and offset apply only to good readings. For example, 50 with gain 2 and offset
            ' 10 becomes 110. If the calculation throws, the raw counter value is kept.
            If bIsGoodQuality = True AndAlso m_UseGainOffset = True Then
                Try
                    oValueToUpdate = (oCounterValue * m_Gain) + m_Offset
                    m_PreviousGainOffsetUpdate = True
                Catch ex As Exception

                End Try
            End If

            ' When time stamps are kept in UTC, only a Local-kind date is converted. Utc and
            ' Unspecified dates pass through unchanged.
            If TimeStampIsUTC = True Then
                If Value.Kind = DateTimeKind.Local Then
                    UpdateValue(oValueToUpdate, Value.ToUniversalTime, False, bIsGoodQuality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                Else
                    UpdateValue(oValueToUpdate, Value, False, bIsGoodQuality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                End If
            Else
                UpdateValue(oValueToUpdate, Value, False, bIsGoodQuality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then
                OASLogs.LogError("ClassParameter: UpdateSystemCounterValue: Main Exception: " & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the cached path string as stored in the field; nothing is computed here.
    ''' </summary>
    Friend ReadOnly Property FullTagPath() As String
        Get
            Return m_FullTagPath
        End Get
    End Property

    Friend ReadOnly Property FullTagPathWithParameter() As String
        Get
            Return m_FullTagPathWithParameter
        End Get
    End Property

    Friend ReadOnly Property HasTagTarget() As Boolean
        Get
            ' A tag target counts only when it is enabled, its destination type is Tag and it
            ' names a non-empty target tag.
            If m_ParameterTarget Is Nothing Then Return False
            If m_ParameterTarget.m_TargetEnable = True AndAlso m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.Tag AndAlso String.IsNullOrEmpty(m_ParameterTarget.m_TargetTag) = False Then Return True
            Return False
        End Get
    End Property

    Friend Function NumberOfStatisticSamples() As Integer
        ' Returns 0 when neither averaging nor moving-sum calculation is on.
        If IsAVGCalc = False And IsMOVSUMCalc = False Then Return 0

        Dim nCount As Integer, nTotalCount As Integer
        Try
            Dim oTagAndTimeFrames As List(Of Object)

            If IsAVGCalc = True Then
                ' Each dictionary is locked while it is enumerated, so other code that changes it
                ' under the same lock cannot change it mid-count. The AVG and MOVSUM totals are
                ' added into one count.
                SyncLock m_AVGTags
                    For Each oDictionaryTradeEntry As KeyValuePair(Of String, Object) In m_AVGTags
                        oTagAndTimeFrames = CType(oDictionaryTradeEntry.Value, List(Of Object))
                        ' Every dictionary value is cast to a list. Each element is then cast to
                        ' the time-frame class by the typed For Each, and a failed cast lands in
                        ' the Catch.
                        For Each oTagAndTimeFrame As ClassTagAndTimeFrame In oTagAndTimeFrames
                            nCount = oTagAndTimeFrame.GetCount()
                            nTotalCount += nCount
                        Next
                    Next
                End SyncLock
            End If

            If IsMOVSUMCalc = True Then
                SyncLock m_MOVSUMTags
                    For Each oDictionaryTradeEntry As KeyValuePair(Of String, Object) In m_MOVSUMTags
                        oTagAndTimeFrames = CType(oDictionaryTradeEntry.Value, List(Of Object))
                        For Each oTagAndTimeFrame As ClassTagAndTimeFrameMOVSUM In oTagAndTimeFrames
                            nCount = oTagAndTimeFrame.GetCount()
                            nTotalCount += nCount
                        Next
                    Next
                End SyncLock
            End If

            Return nTotalCount

        Catch ex As Exception
            ' -1 means the count could not be taken; callers should not read it as a sample count.
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' The checks run in a fixed order and stop at the first feature that needs live data: trend
    ''' point, OPC keep-on-scan, time-on/count, totaliser, parent alarms, then an enabled target.
    ''' m_ParentTag is dereferenced without a Nothing check, so it must be set before this is
    ''' called.
    ''' </summary>
    Friend Function NeedToKeepOnScan() As Boolean

        If m_IsTrendPoint = True Then Return True

        If m_ParameterOPCItem IsNot Nothing AndAlso m_ParameterOPCItem.m_KeepOPCItemOnScan = True Then Return True
        If m_ParameterTimeOnAndCount IsNot Nothing AndAlso m_ParameterTimeOnAndCount.m_TimeOnAndCountEnable = True Then Return True
        If m_ParameterTotal IsNot Nothing AndAlso m_ParameterTotal.m_Enable = True Then Return True

        If m_ParentTag.HasAlarmEnabled = True Then Return True

        If m_ParameterTarget IsNot Nothing AndAlso m_ParameterTarget.m_TargetEnable = True Then Return True

        Return False

    End Function

    ''' <summary>
    ''' This is the driver-interface form of NeedToKeepOnScan. A parameter with no driver-interface
    ''' tag always stays on scan. A parameter whose tag has the keep flag off falls through to the
    ''' same feature checks as NeedToKeepOnScan.
    ''' </summary>
    Friend Function NeedToKeepOnScanDriverInterface() As Boolean

        If m_IsTrendPoint = True Then Return True

        If m_ParameterDriverInterfaceTag IsNot Nothing Then
            If m_ParameterDriverInterfaceTag.m_KeepItemOnScan = True Then
                Return True
            Else
                'now walk the other methods requiring a scan (in this case time on and count, total and alarms)
            End If
        Else
            Return True
        End If

        If m_ParameterTimeOnAndCount IsNot Nothing AndAlso m_ParameterTimeOnAndCount.m_TimeOnAndCountEnable = True Then Return True
        If m_ParameterTotal IsNot Nothing AndAlso m_ParameterTotal.m_Enable = True Then Return True

        If m_ParentTag.HasAlarmEnabled = True Then Return True

        If m_ParameterTarget IsNot Nothing AndAlso m_ParameterTarget.m_TargetEnable = True Then Return True

        Return False

    End Function

    ''' <summary>
    ''' Value, TimeStamp and Quality come straight from the OPC client. Only parameters whose source
    ''' is an OPC item and that have an OPC item object are processed.
    ''' </summary>
    Friend Sub OPCClientValueUpdate(ByVal Value As Object, ByVal TimeStamp As DateTime, ByVal Quality As Integer)
        Try
            If m_ParameterSource <> ParameterSourceType.OPCItem Then Exit Sub
            If m_ParameterOPCItem Is Nothing Then Exit Sub

            Dim bQuaility As Boolean
            Dim OPCGoodQuality As Short = 128
            Dim OPCSecondaryGoodQuality As Short = 64

            'PERHAPS I can be cleaner in doing this but for the moment will set OPC Quality member...hack
            'm_ActualQuality is to indicate that there is no defined quality bad found so that tag doesn't become invalid
            'and for now what the opc server gives us being bad is bad zero trust in what they are sending
            m_OPCQuality = CShort(Quality)
            ' bResult is True only when both the 128 and the 64 bits are set. For example, 192 or
            ' 195 pass, while 64 alone, 128 alone or 0 fail.
            Dim bResult As Boolean
            bResult = False

            '64 is good, 128 is limited so good value but not good to control from engine
            If (m_OPCQuality And OPCGoodQuality) Then
                'this is good value and quality so let's do this
                If (m_OPCQuality And OPCSecondaryGoodQuality) Then
                    bResult = True
                End If
            End If

            ' A Nothing value is treated as bad even when the quality bits are good.
            If bResult AndAlso Value Is Nothing Then bResult = False
            ' The raw read quality is reported before the retain-file check below can cause an
            ' early exit.
            UpdateReadQuality(bResult)

            ' This applies only to the first OPC update after the value was restored from the
            ' retain file. A bad reading under the hold-last-good or normal-bad-quality policies
            ' exits here, so the restored value and m_ActualQuality are left untouched.
            If m_ValueSetFromRetainFile AndAlso (m_OPCClientUpdatedOnce = False) Then
                m_OPCClientUpdatedOnce = True
                If bResult = False AndAlso (m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.HoldToLastGoodValue Or m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.NormalBadQuality) Then
                    Exit Sub
                End If
            End If

            If bResult Then
                bQuaility = True
            Else
                bQuaility = False
            End If

            'yes I realize I put this code above and keep going back and forth between OK and not ok in terms of when\if i should set this but it is specifically used to track by tag whether the source opc item is good to aid in redundancy
            m_ActualQuality = bQuaility

            ' Bad-quality policies may replace the value. SetToDefaults and SetToTagValue can turn
            ' the update into a good one; the quality byte becomes 192 only when the override flag
            ' is on.
            If bQuaility = False Then 'Not good value
                If m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.SetToDefaults Then
                    bQuaility = True
                    If m_OverrideOPCQualityOnBadQuality = True Then
                        m_OPCQuality = CShort(192)
                    End If
                    Value = m_DefaultValue
                End If

                If m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.SetToTagValue Then
                    ' The stored tag value and its own time stamp are used only once one has been
                    ' recorded. Until then the update stays bad.
                    If m_LastTagForSourceOnBadQualityValueSet = True Then
                        bQuaility = True
                        If m_OverrideOPCQualityOnBadQuality = True Then
                            m_OPCQuality = CShort(192)
                        End If
                        Value = m_LastTagForSourceOnBadQualityValue
                        TimeStamp = m_LastTagForSourceOnBadQualityValueTimeStamp
                    Else
                        bQuaility = False
                    End If
                End If

                ' All policies except hold-last-good send the (possibly replaced) value with its
                ' resulting quality. If UpdateValue throws, the update is repeated with Nothing so
                ' the quality still propagates.
                If m_SourceValuesOnBadQuality <> ValuesOnBadQualityTypes.HoldToLastGoodValue Then

                    'No good?
                    'Keep looping in UpdateValue as there are a few situations where we still want to execute due to Bad Quality
                    'Whether that has logic building given our rolling values or time on\off to change the update, may allow for a value but the quality may still be bad.
                    'Bad Quality override or set defaults or set to tags may override the bad quality but if the option is to set to bad then we pass that to the updatevalue below

                    Try
                        UpdateValue(Value, TimeStamp, False, bQuaility, UpdateValueTypes.FromOPC, False, Nothing, False, 0, "", False)
                    Catch ex As Exception
                        UpdateValue(Nothing, TimeStamp, False, bQuaility, UpdateValueTypes.FromOPC, False, Nothing, False, 0, "", False)
                    End Try

                Else
                    ' Under hold-last-good, the current value and quality are re-sent only when
                    ' the quality override is off. With the override on, nothing is sent.
                    If m_OverrideOPCQualityOnBadQuality = False Then
                        UpdateValue(m_Value, TimeStamp, False, m_Quality, UpdateValueTypes.FromOPC, False, Nothing, False, 0, "", False)
                    End If
                End If
            Else
                'This OK (good quality value)
                If m_UseBitmask = True Then
                    ' If the bitmask is not a valid UInt64 the reading is marked bad, but gain and
                    ' offset below are still attempted.
                    If m_BitmaskAsUInt64IsValid = True Then
                        '15-DEC-2022
                        m_PreviousBitmaskRawValue = Value

                        If m_BitmaskCompress = True Then
                            If m_BitmaskAsBinaryString.Length > 0 Then

                                ' The compress mode keeps only the bits where the mask has a 1 and
                                ' packs them together. For example, value 13 ("1101") with mask
                                ' "1010" keeps positions 0 and 2, giving "10" = 2.
                                Dim sDecimalAsBinaryString As String = Convert.ToString(Convert.ToInt64(Value), 2)
                                Dim sBinaryString As String = m_BitmaskAsBinaryString

                                'This code had to be used if somebody doesn't type in the binary string bitmask correctly with every zero imaginable something a person sould do.  ie 1001 typed in the bitmask becomes 1000000000000001 but then the value may be 10001010010 which is shorter so it removes the leading zeros and converts to the smaller value of 1010010

                                'Assure binary string values are same length doing this right about here
                                'so that we can use indexing to strip away bits that should not be included
                                If sDecimalAsBinaryString.Length > sBinaryString.Length Then
                                    ' When the value is longer than the mask, its leading bits are
                                    ' dropped. For example, 29 ("11101") with mask "101" becomes
                                    ' "101", and then "11" = 3.
                                    sDecimalAsBinaryString = sDecimalAsBinaryString.Remove(0, sDecimalAsBinaryString.Length - sBinaryString.Length)
                                ElseIf sDecimalAsBinaryString.Length < sBinaryString.Length Then
                                    ' When the mask is longer than the value, the mask's leading
                                    ' characters are dropped. For example, mask "100000001" with
                                    ' value 5 ("101") becomes "001", giving 1.
                                    sBinaryString = sBinaryString.Remove(0, sBinaryString.Length - sDecimalAsBinaryString.Length)
                                End If

                                Dim aChrDecimal() As Char = sDecimalAsBinaryString.ToCharArray
                                Dim aChrBinary() As Char = sBinaryString.ToCharArray

                                Dim sBuilderBinary As New System.Text.StringBuilder
                                For i As Integer = 0 To aChrBinary.Length - 1
                                    If CStr(aChrBinary(i)) = "1" Then
                                        sBuilderBinary.Append(aChrDecimal(i))
                                    End If
                                Next

                                If sBuilderBinary.Length > 0 Then
                                    Value = Convert.ToInt64(sBuilderBinary.ToString, 2)
                                Else
                                    ' An empty selection, where the mask has no 1 in the compared
                                    ' range, yields 0. An empty mask string also yields 0.
                                    Value = 0
                                End If
                            Else
                                Value = 0
                            End If
                            m_PreviousBitmaskUpdate = True
                        Else
                            Try
                                ' In plain mode the value is ANDed with the mask; for example, 255
                                ' with mask 15 gives 15. A value that cannot convert to UInt64,
                                ' such as a negative number, makes the reading bad.
                                Value = Convert.ToUInt64(Value) And m_BitmaskAsUInt64
                                m_PreviousBitmaskUpdate = True
                            Catch ex As Exception
                                bQuaility = False
                            End Try
                        End If
                    Else
                        bQuaility = False
                    End If
                End If

                If m_UseGainOffset = True Then
                    Try
                        ' A value that cannot convert to Double keeps its un-scaled value, because
                        ' the exception is swallowed.
                        Dim dValue As Double = (CDbl(Value) * m_Gain) + m_Offset
                        m_PreviousGainOffsetUpdate = True
                        Value = dValue
                    Catch ex As Exception

                    End Try
                End If

                ' A reading made bad by the bitmask step is sent as Nothing with bad quality. If
                ' UpdateValue throws on a good value, the update is repeated as Nothing with bad
                ' quality.
                If bQuaility = True Then
                    Try
                        UpdateValue(Value, TimeStamp, False, bQuaility, UpdateValueTypes.FromOPC, False, Nothing, False, 0, "", False)
                    Catch ex As Exception
                        bQuaility = False
                        UpdateValue(Nothing, TimeStamp, False, bQuaility, UpdateValueTypes.FromOPC, False, Nothing, False, 0, "", False)
                    End Try
                Else
                    UpdateValue(Nothing, TimeStamp, False, bQuaility, UpdateValueTypes.FromOPC, False, Nothing, False, 0, "", False)
                End If
            End If

            ' The quality is published after the value update, which is the reverse of the order
            ' in UpdateSystemCounterValue.
            localQualityClientUpdate()

            ' bQuaility here is the quality after any policy replacement. A SetToDefaults
            ' substitution therefore counts as good and does not raise a bad-communication event.
            If bQuaility = True Then
                ' m_OPCFailure makes events fire only on a change of state. A "Good" event is
                ' queued only when recovering from a recorded failure, and the flag is then
                ' cleared.
                If m_ParameterOPCItem.m_OPCFailure = True Then
                    'Add OPC Item Good Quality Event
                    If IncludeOPCErrorsInAlarms = True Then
                        Dim dValue As Double = 0.0
                        Try
                            ' The event carries the current value as a Double, or 0.0 when it
                            ' cannot be converted.
                            dValue = Convert.ToDouble(m_ValueToUse)
                        Catch ex As Exception

                        End Try
                        Dim oOPCAlarm As ClassAlarmToProcess
                        ' The OEM_ZALDETOR flag only selects whether the third constructor
                        ' argument is the tag path or "OPC". The event id, text and other
                        ' arguments are the same in both branches.
                        If OEM_ZALDETOR = True Then
                            oOPCAlarm = New ClassAlarmToProcess(m_FullTagPath & "_OPC", "OPC", m_FullTagPath, 0, m_FullTagPath & " OPC Comm with " & m_ParameterOPCItem.m_OPCItem & " is Good", False, dValue, TimeStamp, 0, False, False)
                        Else
                            oOPCAlarm = New ClassAlarmToProcess(m_FullTagPath & "_OPC", "OPC", "OPC", 0, m_FullTagPath & " OPC Comm with " & m_ParameterOPCItem.m_OPCItem & " is Good", False, dValue, TimeStamp, 0, False, False)
                        End If
                        ' The shared alarm queue is locked around the enqueue, since other code
                        ' reads the same queue.
                        SyncLock OASAlarms.AlarmsToProcessQueue
                            OASAlarms.AlarmsToProcessQueue.Enqueue(oOPCAlarm)
                        End SyncLock

                    End If
                End If
                m_ParameterOPCItem.m_OPCFailure = False
            Else
                'NOT BQUALITY
                If m_ParameterOPCItem.m_OPCFailure = False Then
                    If IncludeOPCErrorsInAlarms = True Then
                        Dim dValue As Double = 0.0
                        Try
                            dValue = Convert.ToDouble(m_ValueToUse)
                        Catch ex As Exception

                        End Try
                        Dim oOPCAlarm As ClassAlarmToProcess
                        If OEM_ZALDETOR = True Then
                            oOPCAlarm = New ClassAlarmToProcess(m_FullTagPath & "_OPC", "OPC", m_FullTagPath, 0, m_FullTagPath & " OPC Comm with " & m_ParameterOPCItem.m_OPCItem & " is Bad", True, dValue, TimeStamp, 0, False, False)
                        Else
                            oOPCAlarm = New ClassAlarmToProcess(m_FullTagPath & "_OPC", "OPC", "OPC", 0, m_FullTagPath & " OPC Comm with " & m_ParameterOPCItem.m_OPCItem & " is Bad", True, dValue, TimeStamp, 0, False, False)
                        End If

                        SyncLock OASAlarms.AlarmsToProcessQueue
                            OASAlarms.AlarmsToProcessQueue.Enqueue(oOPCAlarm)
                        End SyncLock

                    End If
                    ' The OPC error log entry needs both the parameter-level flag and the global
                    ' log flag to be on.
                    If IncludeOPCErrorsInErrorLog = True AndAlso OASLogs.m_LogOPCErrors = True Then
                        OASLogs.LogOPCError("ClassParameter: OPCClientValueUpdate : Tag " & m_FullTagPath & " Source OPC Item " & m_ParameterOPCItem.m_OPCItem & " Source OPC Item quality is bad, check OPC Server.")
                    End If
                    m_ParameterOPCItem.m_OPCFailure = True
                End If
            End If

        Catch ex As Exception
            ' Any exception not handled inside is logged only when error logging is on, and the
            ' update is otherwise dropped.
            If OASLogs.m_LogErrors = True Then
                OASLogs.LogError("ClassParameter: OPCClientValueUpdate: Main Exception: " & ex.Message)
            End If
        End Try
    End Sub

End Class
