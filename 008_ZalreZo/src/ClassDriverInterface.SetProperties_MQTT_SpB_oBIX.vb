' Applies named configuration values to the MQTT, Sparkplug B and oBIX setting fields of the
' driver interface, converting each loosely typed value and normalizing, clamping or mapping some
' of them onto enumerations. SetProperties_MQTT_SpB and SetProperties_oBIX each dispatch on a
' property name and leave every field unchanged for names they don't list, and ToStringArray
' shapes the Sparkplug filter values. oBIXConfigSignature flattens the oBIX fields into one
' comparable string. The shared oBIXNameRefusal check refuses interface names containing _|_ when
' the driver in effect is oBIX.
Imports System.Text.Json.Serialization
Imports System.Runtime.Serialization
Imports System.Security.Cryptography
Imports BrateRa

Partial Public Class ClassDriverInterface
    Implements System.Runtime.Serialization.ISerializable, IDriverInterface
#Region "Variables"

#Region "MQTT Settings"
#End Region

#Region "oBIX Settings"
    ' ----- oBIX Alarming Settings
#End Region

#Region "Sparkplug Driver"
#End Region

#Region "Store and Forward Integration"
#End Region

#Region "Dequeues Latest"
#End Region

#Region "Failover"
#End Region


#End Region

#Region "SubClasses"
    ''' <summary>
    ''' Only the listed names change a field, so this can be handed names meant for other settings
    ''' groups without effect; conversion failures such as CDbl on non-numeric text raise an
    ''' exception to the caller.
    ''' </summary>
    Private Sub SetProperties_MQTT_SpB(PropertyName As String, Value As Object, Version As Integer)
        Select Case PropertyName
            Case "SSL"
                m_SSL = CBool(Value)
            Case "TLSVersion"
                Dim TLSStr As String = CStr(Value)
                ' Uppercasing makes the match case-insensitive, so "tls13" selects TLS13, while
                ' any other text such as "TLS11" keeps the previous m_TLSVersion.
                TLSStr = TLSStr.ToUpper
                Select Case TLSStr
                    Case "TLS12"
                        m_TLSVersion = ClassFENREVELProperties.TLSVersions.TLS12
                    Case "TLS13"
                        m_TLSVersion = ClassFENREVELProperties.TLSVersions.TLS13
                End Select
            Case "UserName"
                m_UserName = CStr(Value)
            Case "Password"
                m_Password = CStr(Value)
            Case "LastWill"
                m_LastWill = CStr(Value)
            Case "KeepAliveTime"
                m_KeepAliveTime = CDbl(Value)
            Case "SessionExpiryInterval"
                m_SessionExpiryInterval = CUInt(Value)
            Case "ReconnectTime"
                m_ReconnectTime = CDbl(Value)
            Case "MQTTBufferTimeout"
                m_MQTTBufferTimeout = CDbl(Value)
                ' Values strictly between 0 and 2 are raised to 2, e.g. 0.5 becomes 2; zero,
                ' negatives and values of 2 or more are stored as given.
                If m_MQTTBufferTimeout > 0 And m_MQTTBufferTimeout < 2 Then
                    m_MQTTBufferTimeout = 2
                End If
            Case "MQTTMaxBufferMessages"
                m_MQTTMaxBufferMessages = CInt(Value)
            Case "RetainMessages"
                m_RetainMessages = CBool(Value)
            ' Both spellings of the property name are accepted.
            Case "MQTTProtcolVersion", "MQTTProtocolVersion"
                ' Accepts either the enum name or its digit as text; unlike the other enum
                ' settings this text is not uppercased, so "v311" matches nothing and the old
                ' version is kept.
                Select Case CStr(Value)
                    Case "V310", "0"
                        m_MQTTProtcolVersion = ClassFENREVELProperties.MQTTProtcolVersions.V310
                    Case "V311", "1"
                        m_MQTTProtcolVersion = ClassFENREVELProperties.MQTTProtcolVersions.V311
                    Case "V500", "2"
                        m_MQTTProtcolVersion = ClassFENREVELProperties.MQTTProtcolVersions.V500
                    Case "Uknown", "Unknown", "3"
                        m_MQTTProtcolVersion = ClassFENREVELProperties.MQTTProtcolVersions.Unknown
                End Select
            Case "ClientID"
                m_ClientID = CStr(Value)
            Case "EnableStoreAndForward"
                m_EnableStoreAndForward = CBool(Value)
            Case "LastInFirstOut"
                m_LastInFirstOut = CBool(Value)
            Case "EnableFailover"
                m_EnableFailover = CBool(Value)
            Case "Interval"
                m_Interval = CDbl(Value)
                ' Capped at 30, e.g. 45 becomes 30; there is no lower bound, so zero or negative
                ' intervals are stored.
                If m_Interval > 30 Then
                    m_Interval = 30
                End If
            Case "Host"
                m_Host = CStr(Value)
            Case "SpBMode"
                Dim SpBModeStr As String = CStr(Value)
                SpBModeStr = SpBModeStr.ToUpper
                ' Spaced and unspaced forms are both accepted after uppercasing, e.g. "Edge Node"
                ' gives Edge_x_Node; unmatched text keeps the previous mode.
                Select Case SpBModeStr
                    Case "HOST APP", "HOSTAPP"
                        m_SpBMode = ClassFENREVELProperties.SpBModes.Host_x_App
                    Case "CLIENT APP", "CLIENTAPP"
                        m_SpBMode = ClassFENREVELProperties.SpBModes.Client_x_App
                    Case "EDGE NODE", "EDGE OF NODE", "EDGENODE"
                        m_SpBMode = ClassFENREVELProperties.SpBModes.Edge_x_Node
                End Select
            Case "SpBSCADAHostMode"
                Dim SpBSCADAHostModeStr As String = CStr(Value)
                SpBSCADAHostModeStr = SpBSCADAHostModeStr.ToUpper
                Select Case SpBSCADAHostModeStr
                    Case "SELF HOSTED", "SELFHOSTED"
                        m_SpBSCADAHostMode = ClassFENREVELProperties.SpBSCADAHostModes.Self_x_Hosted
                    Case "REMOTE HOSTED", "REMOTEHOSTED"
                        m_SpBSCADAHostMode = ClassFENREVELProperties.SpBSCADAHostModes.Remote_x_Hosted
                End Select
            Case "SpBSCADAHostID"
                m_SpBSCADAHostID = CStr(Value)
                ' Spaces become underscores, e.g. "Plant Host" is stored as "Plant_Host"; other
                ' whitespace is kept.
                m_SpBSCADAHostID = m_SpBSCADAHostID.Replace(" ", "_")
            Case "SpBSubscribe"
                m_SpBSubscribe = CStr(Value)
            Case "SpBVersion"
                Dim SpBVersionStr As String = CStr(Value)
                SpBVersionStr = SpBVersionStr.ToUpper
                ' Short forms map too, e.g. "v2" gives V2_2 and "V3.0" gives V3_0.
                Select Case SpBVersionStr
                    Case "V22", "V2.2", "V2_2", "V2"
                        m_SpBVersion = ClassFENREVELProperties.SpBVersions.V2_2
                    Case "V30", "V3.0", "V3_0", "V3"
                        m_SpBVersion = ClassFENREVELProperties.SpBVersions.V3_0
                End Select
            Case "SpBReorderTimeout"
                m_SpBReorderTimeout = CInt(Value)
                ' Negative timeouts become 0; there is no upper bound.
                If m_SpBReorderTimeout < 0 Then
                    m_SpBReorderTimeout = 0
                End If
            Case "AddTagsAutomatically"
                m_AddTagsAutomatically = CBool(Value)
            Case "SpBFilterGroups"
                ' Filter values may arrive as a single string, a string array or another
                ' collection, so each is normalized to String() first.
                m_SpBFilterGroups = ToStringArray(Value)
            Case "SpBFilterEdgeNodes"
                m_SpBFilterEdgeNodes = ToStringArray(Value)
            Case "SpBFilterDevices"
                m_SpBFilterDevices = ToStringArray(Value)
            Case "SpBExcludeMetrics"
                m_SpBExcludeMetrics = ToStringArray(Value)


        End Select
    End Sub
    ''' <summary>
    ''' The String test must come before the IEnumerable test, because a String is itself an
    ''' enumerable of Char and would otherwise become {"a","b","c"} for "abc". A String() is
    ''' returned as the same array, a blank string gives an empty array, and a non-blank string is
    ''' kept whole, neither split nor trimmed.
    ''' </summary>
    Private Function ToStringArray(Value As Object) As String()
        If Value Is Nothing Then Return Array.Empty(Of String)
        If TypeOf Value Is String() Then Return DirectCast(Value, String())
        If TypeOf Value Is String Then
            Dim s As String = DirectCast(Value, String)
            If s.Trim.Length = 0 Then Return Array.Empty(Of String)
            Return {s}
        End If

        ' Nothing items are skipped and the rest go through ToString, e.g. a list holding 1,
        ' Nothing and "x" gives {"1","x"}.
        If TypeOf Value Is IEnumerable Then
            Dim List As New List(Of String)
            For Each Item In DirectCast(Value, IEnumerable)
                If Item IsNot Nothing Then List.Add(Item.ToString())
            Next
            Return List.ToArray()
        End If

        ' Any other single value becomes a one-element array, e.g. 5 gives {"5"}.
        Return {Value.ToString()}
    End Function

    ''' <summary>
    ''' Same dispatch pattern as the MQTT method: unlisted names change nothing, and the integer and
    ''' Boolean settings are stored without range checks, so a watch lease of 0 or below is kept.
    ''' </summary>
    Private Sub SetProperties_oBIX(PropertyName As String, Value As Object, Version As Integer)
        Select Case PropertyName
            Case "oBIX_LobbyUrl"
                m_oBIX_LobbyUrl = CStr(Value)
            Case "Failover_oBIX_LobbyUrl"
                m_Failover_oBIX_LobbyUrl = CStr(Value)
            Case "oBIX_Version"
                ' Each enum setting passes its current field value to oBIXEnumValue together with
                ' the incoming value.
                m_oBIX_Version = oBIXEnumValue(Of ClassFENREVELProperties.oBIXVersions)(Value, m_oBIX_Version)
            Case "oBIX_Binding"
                m_oBIX_Binding = oBIXEnumValue(Of ClassFENREVELProperties.oBIXBindings)(Value, m_oBIX_Binding)
            Case "oBIX_Encoding"
                m_oBIX_Encoding = oBIXEnumValue(Of ClassFENREVELProperties.oBIXEncodings)(Value, m_oBIX_Encoding)
            Case "oBIX_ReadMode"
                m_oBIX_ReadMode = oBIXEnumValue(Of ClassFENREVELProperties.oBIXReadModes)(Value, m_oBIX_ReadMode)
            Case "oBIX_WatchLease"
                m_oBIX_WatchLease = CInt(Value)
            Case "oBIX_MaxItemsPerRequest"
                m_oBIX_MaxItemsPerRequest = CInt(Value)
            Case "oBIX_ImportAlarms"
                m_oBIX_ImportAlarms = CBool(Value)
            Case "oBIX_AlarmSubjectHref"
                m_oBIX_AlarmSubjectHref = CStr(Value)
            Case "oBIX_AlarmType"
                m_oBIX_AlarmType = oBIXEnumValue(Of ClassFENREVELProperties.AEAlarmTypes)(Value, m_oBIX_AlarmType)
            Case "oBIX_AlarmGroupSource"
                m_oBIX_AlarmGroupSource = oBIXEnumValue(Of ClassFENREVELProperties.oBIXAlarmGroupSources)(Value, m_oBIX_AlarmGroupSource)
            Case "oBIX_AlarmGroup"
                m_oBIX_AlarmGroup = CStr(Value)
            Case "oBIX_AlarmGroupChild"
                m_oBIX_AlarmGroupChild = CStr(Value)
            Case "oBIX_AlarmPriorityChild"
                m_oBIX_AlarmPriorityChild = CStr(Value)
            Case "oBIX_AlarmDefaultPriority"
                m_oBIX_AlarmDefaultPriority = CInt(Value)
            Case "oBIX_AlarmAckRemote"
                m_oBIX_AlarmAckRemote = CBool(Value)
        End Select
    End Sub

    ''' <summary>
    ''' The order of the fields fixes the layout of the signature, so two signatures compare
    ''' meaningfully only when built by this same method; an oBIX setting left out of this list can
    ''' change without changing the signature.
    ''' </summary>
    Private Function oBIXConfigSignature() As String
        'Builds a signature string from all driver properties used by oBIX.
        'Values are null delimited to prevent string collisions.
        Return String.Join(ChrW(0), {oBIXSig(m_oBIX_LobbyUrl),
                                    oBIXSig(m_Failover_oBIX_LobbyUrl),
                                    oBIXSig(m_oBIX_Version),
                                    oBIXSig(m_oBIX_Binding),
                                    oBIXSig(m_oBIX_Encoding),
                                    oBIXSig(m_oBIX_ReadMode),
                                    oBIXSig(m_oBIX_WatchLease),
                                    oBIXSig(m_oBIX_MaxItemsPerRequest),
                                    oBIXSig(m_oBIX_ImportAlarms),
                                    oBIXSig(m_oBIX_AlarmSubjectHref),
                                    oBIXSig(m_oBIX_AlarmType),
                                    oBIXSig(m_oBIX_AlarmGroupSource),
                                    oBIXSig(m_oBIX_AlarmGroup),
                                    oBIXSig(m_oBIX_AlarmGroupChild),
                                    oBIXSig(m_oBIX_AlarmPriorityChild),
                                    oBIXSig(m_oBIX_AlarmDefaultPriority),
                                    oBIXSig(m_oBIX_AlarmAckRemote)})
    End Function

    ''' <summary>
    ''' Nothing maps to "", so a Nothing field and an empty string give the same segment; enum
    ''' fields render through ToString as their member names.
    ''' </summary>
    Private Shared Function oBIXSig(Value As Object) As String
        If Value Is Nothing Then Return ""
        Return Value.ToString()
    End Function

    Friend Shared Function oBIXNameRefusal(Name As String,
                                           PropertyNames() As String,
                                           Values() As Object,
                                           Existing As ClassDriverInterface) As String
        'This function checks to see if a starting or existing interface can drive Name correctly.
        'If the name can't use oBIX, an error message is returned.  Nothing indicates success.
        '
        'Name is the proposed name of the interface
        'PropertyNames and Values are the collections of new or changed values that are going into the interface.
        'PropertyNames and Values can be Nothing when a starting driver is being checked.
        'Existing is the existing instance of ClassDriverInterface if available, and Nothing for start modes.

        If String.IsNullOrEmpty(Name) OrElse Not Name.Contains("_|_") Then Return Nothing

        ' The existing instance's driver type is the starting point, and an incoming "Driver"
        ' property overrides it.
        Dim CurrDriver As String = If(Existing Is Nothing, "", Existing.DriverTypeAsString)

        'If driver information is coming with the name or properties, check that.
        If PropertyNames IsNot Nothing AndAlso Values IsNot Nothing Then
            ' When the two arrays differ in length only the overlapping pairs are scanned, and if
            ' "Driver" appears more than once the last one wins.
            For i = 0 To Math.Min(PropertyNames.Length, Values.Length) - 1
                If PropertyNames(i) = "Driver" Then CurrDriver = CStr(Values(i))
            Next
        End If

        ' If(CurrDriver, "") covers a Nothing value converted by CStr, and ToUpper makes the check
        ' case-insensitive, so "obix" is refused while "MQTT" or an empty driver returns Nothing.
        If If(CurrDriver, "").ToUpper <> "OBIX" Then Return Nothing
        Return "An oBIX driver interface name can't contain _|_, which separates the parts of its alarm IDs: " & Name
    End Function

#End Region

End Class
