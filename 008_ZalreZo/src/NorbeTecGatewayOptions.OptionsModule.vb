Option Explicit On

'''-------------------------------------------------------------------------------
''' <summary>
''' Module:   NorbeTecGatewayOptions
''' 
''' Purpose
''' This module owns the NorbeTec Gateway configuration: connection settings,
''' event naming options and alarm filtering. Configuration events route here
''' through the single dispatch seam <see cref="ApplyOne"/>.
''' 
''' API-key handling
''' ----------------
''' Dispatch runs before OASEngine has finished its startup phase and possibly
''' before any directory exists. <see cref="ApplyOne"/> therefore only caches
'''  the value in RAM and signals a debounced persist; it never writes a file.
''' OASEngine writes the file once, after the startup phase, through
''' <see cref="ToPersistString"/>. <see cref="FromPersistString"/> reads it
'''  back, decrypting the API key with ClassSecEncrypt.
''' </summary>
'''-------------------------------------------------------------------------------
Friend Module NorbeTecGatewayOptions
    Friend Const Prefix As String = "NorbeTecGateway_"

    Friend Const DefaultPort As Integer = 8445

    Friend Const DefaultClientHost As String = "LOCALHOST"

    Friend Const DefaultAgentAppl As String = "OASALARMS"

    ''' <summary>
    ''' This is the segment separator used by JoinEventName.
    ''' </summary>
    Friend Const EventNameSeparator As String = "~"

    Friend Const DefaultNetworkNodes As String = "localhost"

    Private Const ENCRYPTION_KEY As String = "<ENCRYPTION_KEY>"
    ''' <summary>
    ''' This lock guards every cached field. The property accessors do not take it; ApplyOne,
    ''' Snapshot, Current, EventFormat and AlarmGroupNames do.
    ''' </summary>
    Private ReadOnly s_lock As New Object

    '-------------------------------------------------------------------------------
    ' Connection
    '-------------------------------------------------------------------------------
    Private _Enable As Boolean = False

    Friend Property Enable As Boolean
        Get
            Return _Enable
        End Get
        Set(Value As Boolean)
            _Enable = Value
        End Set
    End Property

    '-------------------------------------------------------------------------------
    'Purpose:  In-RAM cache of the NorbeTec Gateway host
    '-------------------------------------------------------------------------------
    Private _Host As String = ""

    Friend Property Host As String
        Get
            Return _Host
        End Get
        Set(Value As String)
            _Host = Value
        End Set
    End Property

    '-------------------------------------------------------------------------------
    'Purpose:  In-RAM cache of the NorbeTec Gateway port
    '-------------------------------------------------------------------------------
    Private _Port As Integer = DefaultPort

    ''' <summary>
    ''' When set through ApplyOne, the port always stays within 1 to 65535.
    ''' </summary>
    Friend Property Port As Integer
        Get
            Return _Port
        End Get
        Set(Value As Integer)
            _Port = Value
        End Set
    End Property

    '-------------------------------------------------------------------------------
    'Purpose:  In-RAM cache of the gateway API key (x-api-key header)
    '-------------------------------------------------------------------------------
    Private _ApiKey As String = ""

    Friend Property ApiKey As String
        Get
            Return _ApiKey
        End Get
        Set(Value As String)
            _ApiKey = Value
        End Set
    End Property

    '-------------------------------------------------------------------------------
    'Purpose:  In-RAM cache of the accept-untrusted-certificate option
    '-------------------------------------------------------------------------------
    Private _AcceptUntrustedCertificate As Boolean = False

    Friend Property AcceptUntrustedCertificate As Boolean
        Get
            Return _AcceptUntrustedCertificate
        End Get
        Set(Value As Boolean)
            _AcceptUntrustedCertificate = Value
        End Set
    End Property

    '-------------------------------------------------------------------------------
    ' Event naming / filtering
    '   ClientHost and AgentAppl identify this client at the gateway; the
    '   EventInclude flags select the optional segments of the event name.
    '-------------------------------------------------------------------------------
    Private _ClientHost As String = DefaultClientHost

    Friend Property ClientHost As String
        Get
            Return _ClientHost
        End Get
        Set(Value As String)
            _ClientHost = Value
        End Set
    End Property

    '-------------------------------------------------------------------------------
    'Purpose:  In-RAM cache of the MT Connect agent application
    '-------------------------------------------------------------------------------
    Private _AgentAppl As String = DefaultAgentAppl

    Friend Property AgentAppl As String
        Get
            Return _AgentAppl
        End Get
        Set(Value As String)
            _AgentAppl = Value
        End Set
    End Property

    '-------------------------------------------------------------------------------
    'Purpose:  In-RAM cache of the include network node options
    '-------------------------------------------------------------------------------
    Private _EventIncludeNetworkNode As Boolean = False

    Friend Property EventIncludeNetworkNode As Boolean
        Get
            Return _EventIncludeNetworkNode
        End Get
        Set(Value As Boolean)
            _EventIncludeNetworkNode = Value
        End Set
    End Property

    '-------------------------------------------------------------------------------
    'Purpose: In-RAM cache of the include alarm group options
    '-------------------------------------------------------------------------------
    Private _EventIncludeAlarmGroup As Boolean = False

    Friend Property EventIncludeAlarmGroup As Boolean
        Get
            Return _EventIncludeAlarmGroup
        End Get
        Set(Value As Boolean)
            _EventIncludeAlarmGroup = Value
        End Set
    End Property

    '-------------------------------------------------------------------------------
    'Purpose: In-RAM cache of the include alarm type options
    '-------------------------------------------------------------------------------
    Private _EventIncludeAlarmType As Boolean = False

    Friend Property EventIncludeAlarmType As Boolean
        Get
            Return _EventIncludeAlarmType
        End Get
        Set(Value As Boolean)
            _EventIncludeAlarmType = Value
        End Set
    End Property

    '-------------------------------------------------------------------------------
    ' Alarm filters
    '   Network nodes and groups are comma lists (empty = all); priorities are
    '   an inclusive range; the alarm types form the multi-select filter.
    '   Cached as a canonical comma-separated string (so the map property is a
    '   plain String), but exposed as the string array the filter code uses.
    '-------------------------------------------------------------------------------
    Private _NetworkNodes As String = DefaultNetworkNodes

    ''' <summary>
    ''' This is held in the canonical ", "-joined form that ApplyOne produces, e.g. "N1, N2".
    ''' </summary>
    Friend Property NetworkNodes As String
        Get
            Return _NetworkNodes
        End Get
        Set(Value As String)
            _NetworkNodes = Value
        End Set
    End Property

    '-------------------------------------------------------------------------------
    'Purpose:  In-RAM cache of the alarm groups
    '-------------------------------------------------------------------------------
    Private _AlarmGroups As String = ""

    Friend Property AlarmGroups As String
        Get
            Return _AlarmGroups
        End Get
        Set(Value As String)
            _AlarmGroups = Value
        End Set
    End Property

    '-------------------------------------------------------------------------------
    'Purpose:  In-RAM cache of the minimum priority value
    '-------------------------------------------------------------------------------
    Private _MinPriority As Integer = 0

    Friend Property MinPriority As Integer
        Get
            Return _MinPriority
        End Get
        Set(Value As Integer)
            _MinPriority = Value
        End Set
    End Property

    '-------------------------------------------------------------------------------
    'Purpose:  In-RAM cache of the maximum priority value
    '-------------------------------------------------------------------------------
    Private _MaxPriority As Integer = Integer.MaxValue

    ''' <summary>
    ''' With MinPriority at 0, this default range admits every non-negative priority.
    ''' </summary>
    Friend Property MaxPriority As Integer
        Get
            Return _MaxPriority
        End Get
        Set(Value As Integer)
            _MaxPriority = Value
        End Set
    End Property

    '-------------------------------------------------------------------------------
    ' Alarm types include flags
    '-------------------------------------------------------------------------------
    Private _IncludeSystem As Boolean = False

    Friend Property IncludeSystem As Boolean
        Get
            Return _IncludeSystem
        End Get
        Set(Value As Boolean)
            _IncludeSystem = Value
        End Set
    End Property

    '-------------------------------------------------------------------------------
    'Purpose:  In-RAM cache of the include OPC option
    '-------------------------------------------------------------------------------
    Private _IncludeOPC As Boolean = False

    Friend Property IncludeOPC As Boolean
        Get
            Return _IncludeOPC
        End Get
        Set(Value As Boolean)
            _IncludeOPC = Value
        End Set
    End Property

    '-------------------------------------------------------------------------------
    'Purpose:  In-RAM cache of the include tag client option
    '-------------------------------------------------------------------------------
    Private _IncludeTagClient As Boolean = False

    Friend Property IncludeTagClient As Boolean
        Get
            Return _IncludeTagClient
        End Get
        Set(Value As Boolean)
            _IncludeTagClient = Value
        End Set
    End Property

    '-------------------------------------------------------------------------------
    'Purpose:  In-RAM cache of the include high high option
    '-------------------------------------------------------------------------------
    Private _IncludeHighHigh As Boolean = False

    Friend Property IncludeHighHigh As Boolean
        Get
            Return _IncludeHighHigh
        End Get
        Set(Value As Boolean)
            _IncludeHighHigh = Value
        End Set
    End Property

    '-------------------------------------------------------------------------------
    'Purpose:  In-RAM cache of the include high option
    '-------------------------------------------------------------------------------
    Private _IncludeHigh As Boolean = False

    Friend Property IncludeHigh As Boolean
        Get
            Return _IncludeHigh
        End Get
        Set(Value As Boolean)
            _IncludeHigh = Value
        End Set
    End Property

    '-------------------------------------------------------------------------------
    'Purpose:  In-RAM cache of the include low option
    '-------------------------------------------------------------------------------
    Private _IncludeLow As Boolean = False

    Friend Property IncludeLow As Boolean
        Get
            Return _IncludeLow
        End Get
        Set(Value As Boolean)
            _IncludeLow = Value
        End Set
    End Property

    '-------------------------------------------------------------------------------
    'Purpose:  In-RAM cache of the include low low option
    '-------------------------------------------------------------------------------
    Private _IncludeLowLow As Boolean = False

    Friend Property IncludeLowLow As Boolean
        Get
            Return _IncludeLowLow
        End Get
        Set(Value As Boolean)
            _IncludeLowLow = Value
        End Set
    End Property

    '-------------------------------------------------------------------------------
    'Purpose:  In-RAM cache of the include digital option
    '-------------------------------------------------------------------------------
    Private _IncludeDigital As Boolean = False

    Friend Property IncludeDigital As Boolean
        Get
            Return _IncludeDigital
        End Get
        Set(Value As Boolean)
            _IncludeDigital = Value
        End Set
    End Property

    '-------------------------------------------------------------------------------
    'Purpose:  In-RAM cache of the include ROC option
    '-------------------------------------------------------------------------------
    Private _IncludeROC As Boolean = False

    Friend Property IncludeROC As Boolean
        Get
            Return _IncludeROC
        End Get
        Set(Value As Boolean)
            _IncludeROC = Value
        End Set
    End Property

    '-------------------------------------------------------------------------------
    'Purpose:  In-RAM cache of the include tag event option
    '-------------------------------------------------------------------------------
    Private _IncludeTagEvent As Boolean = False

    Friend Property IncludeTagEvent As Boolean
        Get
            Return _IncludeTagEvent
        End Get
        Set(Value As Boolean)
            _IncludeTagEvent = Value
        End Set
    End Property

    '-------------------------------------------------------------------------------
    ' Alarm types filter include flags
    '-------------------------------------------------------------------------------
    Private _IncludeOperatorEvent As Boolean = False

    Friend Property IncludeOperatorEvent As Boolean
        Get
            Return _IncludeOperatorEvent
        End Get
        Set(Value As Boolean)
            _IncludeOperatorEvent = Value
        End Set
    End Property

    ''' <summary>
    ''' Status is not in PropertyNames or Snapshot, so it is never persisted and a reset does
    ''' not touch it.
    ''' </summary>
    Private _Status As String = ""

    '-------------------------------------------------------------------------------
    'Purpose:  In-RAM cache of the connection status
    '-------------------------------------------------------------------------------
    Friend Property Status As String
        Get
            Return _Status
        End Get
        Set(Value As String)
            _Status = Value
        End Set
    End Property

    '-------------------------------------------------------------------------------
    'Purpose:  Returns a value indicating whether is displayonly
    '-------------------------------------------------------------------------------
    Friend Function IsDisplayOnly(ByVal name As String) As Boolean
        ' These names have no field, are absent from PropertyNames, and have no ApplyOne case,
        ' so they are never persisted or applied.
        Return name = "Status" OrElse
               name = "Test" OrElse
               name = "EventFormat" OrElse
               name = "AlarmFilterHeading"
    End Function

    '-------------------------------------------------------------------------------
    'Purpose:  Persisted property names in declaration order - the single source
    '          for serialisation and reset.
    '-------------------------------------------------------------------------------
    Friend ReadOnly PropertyNames As String() = {
        "Enable",
        "Host",
        "Port",
        "ApiKey",
        "AcceptUntrustedCertificate",
        "ClientHost",
        "AgentAppl",
        "EventIncludeNetworkNode",
        "EventIncludeAlarmGroup",
        "EventIncludeAlarmType",
        "NetworkNodes",
        "AlarmGroups",
        "MinPriority",
        "MaxPriority",
        "IncludeSystem",
        "IncludeOPC",
        "IncludeTagClient",
        "IncludeHighHigh",
        "IncludeHigh",
        "IncludeLow",
        "IncludeLowLow",
        "IncludeDigital",
        "IncludeROC",
        "IncludeTagEvent",
        "IncludeOperatorEvent"
    }

    '-------------------------------------------------------------------------------
    'Purpose:  Joins the populated event-name segments in fixed order with the
    '          reserved "~" separator, skipping any disabled segment.
    '-------------------------------------------------------------------------------
    Friend Function JoinEventName(ByVal includeNetworkNode As Boolean,
                                  ByVal includeAlarmGroup As Boolean,
                                  ByVal includeAlarmType As Boolean,
                                  ByVal networkNode As String,
                                  ByVal group As String,
                                  ByVal alarmId As String,
                                  ByVal alarmType As String) As String
        Dim lstSegments As New List(Of String)

        If includeNetworkNode Then lstSegments.Add(networkNode)
        If includeAlarmGroup Then lstSegments.Add(group)
        lstSegments.Add(alarmId) 'Alarm ID is mandatory, always included
        If includeAlarmType Then lstSegments.Add(alarmType)

        ' Segments are joined as given; a value that contains "~" cannot be split back into
        ' the same segments, and a Nothing segment still takes a slot. Example: all flags set
        ' with "N1", "G1", "A7", "High" gives "N1~G1~A7~High", and no flags gives "A7".
        Return String.Join(EventNameSeparator, lstSegments)
    End Function

    '-------------------------------------------------------------------------------
    'Purpose:  The event format shown beside the event name options.
    '-------------------------------------------------------------------------------
    Friend Function EventFormatFor(ByVal includeNetworkNode As Boolean,
                                   ByVal includeAlarmGroup As Boolean,
                                   ByVal includeAlarmType As Boolean) As String
        ' Example: the network node and type flags set gives "{networknode}~{alarm
        ' id}~{type}".
        Return JoinEventName(includeNetworkNode,
                             includeAlarmGroup,
                             includeAlarmType,
                             "{networknode}",
                             "{group}",
                             "{alarm id}",
                             "{type}")
    End Function

    '-------------------------------------------------------------------------------
    'Purpose:  The event format string sent to the UI.
    '-------------------------------------------------------------------------------
    Friend Function EventFormat() As String
        ' The lock makes the three flags come from one consistent state.
        SyncLock s_lock
            Return EventFormatFor(EventIncludeNetworkNode,
                                  EventIncludeAlarmGroup,
                                  EventIncludeAlarmType)
        End SyncLock
    End Function

    '-------------------------------------------------------------------------------
    'Purpose:  Updates one cached property from a change event and reports whether
    '          it changed so OASEngine signals a debounced persist. Only the RAM
    '          cache is updated here; the engine writes the file once.
    '-------------------------------------------------------------------------------
    Friend Function ApplyOne(ByVal name As String, ByVal value As Object) As Boolean
        ' The whole compare-and-set runs under s_lock, so two concurrent change events for one
        ' property cannot both report True for the same new value.
        SyncLock s_lock
            Try
                Select Case name
                    Case "Enable"
                        Dim bNew As Boolean = ToBool(value, Enable)
                        ' Exit Function returns the Boolean default False and leaves the
                        ' SyncLock block, which releases the lock, so an unchanged value never
                        ' asks for a persist.
                        If bNew = Enable Then Exit Function
                        Enable = bNew
                        Return True

                    Case "Host"
                        ' Host is trimmed but may be stored empty; there is no default to fall
                        ' back to.
                        Dim sHost As String = ToText(value).Trim()
                        If sHost = Host Then Exit Function
                        Host = sHost
                        Return True

                    Case "Port"
                        Dim iPort As Integer = ToInt(value, Port)
                        ' An out-of-range value falls back to the current port and is then
                        ' treated as no change, e.g. 70000 or 0 leaves 8445 and returns False.
                        If iPort < 1 OrElse iPort > 65535 Then iPort = Port
                        If iPort = Port Then Exit Function
                        Port = iPort
                        Return True

                    Case "ApiKey"
                        ' The key is trimmed, so leading or trailing spaces never reach the
                        ' cache or the persisted string.
                        Dim sKey As String = ToText(value).Trim()
                        If sKey = ApiKey Then Exit Function
                        ApiKey = sKey
                        Return True

                    Case "AcceptUntrustedCertificate"
                        Dim bAccept As Boolean = ToBool(value, AcceptUntrustedCertificate)
                        If bAccept = AcceptUntrustedCertificate Then Exit Function
                        AcceptUntrustedCertificate = bAccept
                        Return True

                    Case "ClientHost"
                        Dim sClientHost As String = ToText(value).Trim()
                        ' Blank or whitespace-only input resets to "LOCALHOST" rather than
                        ' storing an empty name.
                        If sClientHost.Length = 0 Then sClientHost = DefaultClientHost
                        If sClientHost = ClientHost Then Exit Function
                        ClientHost = sClientHost
                        Return True

                    Case "EventIncludeNetworkNode"
                        Dim bIncludeNetworkNode As Boolean = ToBool(value, EventIncludeNetworkNode)
                        If bIncludeNetworkNode = EventIncludeNetworkNode Then Exit Function
                        EventIncludeNetworkNode = bIncludeNetworkNode
                        Return True

                    Case "EventIncludeAlarmGroup"
                        Dim bIncludeAlarmGroup As Boolean = ToBool(value, EventIncludeAlarmGroup)
                        If bIncludeAlarmGroup = EventIncludeAlarmGroup Then Exit Function
                        EventIncludeAlarmGroup = bIncludeAlarmGroup
                        Return True

                    Case "EventIncludeAlarmType"
                        Dim bIncludeAlarmType As Boolean = ToBool(value, EventIncludeAlarmType)
                        If bIncludeAlarmType = EventIncludeAlarmType Then Exit Function
                        EventIncludeAlarmType = bIncludeAlarmType
                        Return True

                    Case "AgentAppl"
                        Dim sAgentAppl As String = ToText(value).Trim()
                        ' Blank input resets to "OASALARMS", as ClientHost does.
                        If sAgentAppl.Length = 0 Then sAgentAppl = DefaultAgentAppl
                        If sAgentAppl = AgentAppl Then Exit Function
                        AgentAppl = sAgentAppl
                        Return True

                    Case "NetworkNodes"
                        ' Rejoining with ", " gives one canonical form: "B1,B2" and " B1 , B2
                        ' " both become "B1, B2", so a change that only reformats the list
                        ' returns False and triggers no persist.
                        Dim sNodes As String = String.Join(", ", SplitCommaList(value))
                        ' An empty list is replaced by "localhost", so ApplyOne never leaves
                        ' NetworkNodes empty.
                        If sNodes.Length = 0 Then sNodes = DefaultNetworkNodes
                        If sNodes = NetworkNodes Then Exit Function
                        NetworkNodes = sNodes
                        Return True

                    Case "AlarmGroups"
                        Dim sAlarmGroups As String = String.Join(", ", SplitCommaList(value))
                        ' Unlike NetworkNodes, an empty group list is stored as empty.
                        If sAlarmGroups = AlarmGroups Then Exit Function
                        AlarmGroups = sAlarmGroups
                        Return True

                    Case "MinPriority"
                        ' Negative input is clamped to 0, e.g. "-5" gives 0; text that does
                        ' not parse keeps the current value.
                        Dim iMin As Integer = Math.Max(0, ToInt(value, MinPriority))
                        If iMin = MinPriority Then Exit Function
                        MinPriority = iMin
                        Return True

                    Case "MaxPriority"
                        ' Only the lower bound is clamped here; values up to Integer.MaxValue
                        ' are kept.
                        Dim iMax As Integer = Math.Max(0, ToInt(value, MaxPriority))
                        If iMax = MaxPriority Then Exit Function
                        MaxPriority = iMax
                        Return True

                    Case "IncludeSystem"
                        Dim bIncludeSystem As Boolean = ToBool(value, IncludeSystem)
                        If bIncludeSystem = IncludeSystem Then Exit Function
                        IncludeSystem = bIncludeSystem
                        Return True

                    Case "IncludeOPC"
                        Dim bIncludeOPC As Boolean = ToBool(value, IncludeOPC)
                        If bIncludeOPC = IncludeOPC Then Exit Function
                        IncludeOPC = bIncludeOPC
                        Return True

                    Case "IncludeTagClient"
                        Dim bIncludeTagClient As Boolean = ToBool(value, IncludeTagClient)
                        If bIncludeTagClient = IncludeTagClient Then Exit Function
                        IncludeTagClient = bIncludeTagClient
                        Return True

                    Case "IncludeHighHigh"
                        Dim bIncludeHighHigh As Boolean = ToBool(value, IncludeHighHigh)
                        If bIncludeHighHigh = IncludeHighHigh Then Exit Function
                        IncludeHighHigh = bIncludeHighHigh
                        Return True

                    Case "IncludeHigh"
                        Dim bIncludeHigh As Boolean = ToBool(value, IncludeHigh)
                        If bIncludeHigh = IncludeHigh Then Exit Function
                        IncludeHigh = bIncludeHigh
                        Return True

                    Case "IncludeLow"
                        Dim bIncludeLow As Boolean = ToBool(value, IncludeLow)
                        If bIncludeLow = IncludeLow Then Exit Function
                        IncludeLow = bIncludeLow
                        Return True

                    Case "IncludeLowLow"
                        Dim bIncludeLowLow As Boolean = ToBool(value, IncludeLowLow)
                        If bIncludeLowLow = IncludeLowLow Then Exit Function
                        IncludeLowLow = bIncludeLowLow
                        Return True

                    Case "IncludeDigital"
                        Dim bIncludeDigital As Boolean = ToBool(value, IncludeDigital)
                        If bIncludeDigital = IncludeDigital Then Exit Function
                        IncludeDigital = bIncludeDigital
                        Return True

                    Case "IncludeROC"
                        Dim bIncludeROC As Boolean = ToBool(value, IncludeROC)
                        If bIncludeROC = IncludeROC Then Exit Function
                        IncludeROC = bIncludeROC
                        Return True

                    Case "IncludeTagEvent"
                        Dim bIncludeTagEvent As Boolean = ToBool(value, IncludeTagEvent)
                        If bIncludeTagEvent = IncludeTagEvent Then Exit Function
                        IncludeTagEvent = bIncludeTagEvent
                        Return True

                    Case "IncludeOperatorEvent"
                        Dim bIncludeOperatorEvent As Boolean = ToBool(value, IncludeOperatorEvent)
                        If bIncludeOperatorEvent = IncludeOperatorEvent Then Exit Function
                        IncludeOperatorEvent = bIncludeOperatorEvent
                        Return True

                End Select
            Catch
            End Try
            ' Reached for a name with no Case (including the display-only names) or when a
            ' conversion threw; both report no change.
            Return False
        End SyncLock
    End Function

    '-------------------------------------------------------------------------------
    ' Typed current-value access.
    '-------------------------------------------------------------------------------
    '        Method:   Snapshot
    '        Purpose:  Takes a thread-safe snapshot of every cached value as the UI
    '                  type. Used by the persist plumbing and resets.
    '-------------------------------------------------------------------------------
    Friend Function Snapshot() As Dictionary(Of String, Object)
        SyncLock s_lock
            ' The ordinal comparer makes key lookups case-sensitive; the keys must match
            ' PropertyNames and the ApplyOne cases exactly.
            Return New Dictionary(Of String, Object)(StringComparer.Ordinal) From {
                {"Enable", Enable},
                {"Host", Host},
                {"Port", Port},
                {"ApiKey", ApiKey},
                {"AcceptUntrustedCertificate", AcceptUntrustedCertificate},
                {"ClientHost", ClientHost},
                {"AgentAppl", AgentAppl},
                {"EventIncludeNetworkNode", EventIncludeNetworkNode},
                {"EventIncludeAlarmGroup", EventIncludeAlarmGroup},
                {"EventIncludeAlarmType", EventIncludeAlarmType},
                {"NetworkNodes", NetworkNodes},
                {"AlarmGroups", AlarmGroups},
                {"MinPriority", MinPriority},
                {"MaxPriority", MaxPriority},
                {"IncludeSystem", IncludeSystem},
                {"IncludeOPC", IncludeOPC},
                {"IncludeTagClient", IncludeTagClient},
                {"IncludeHighHigh", IncludeHighHigh},
                {"IncludeHigh", IncludeHigh},
                {"IncludeLow", IncludeLow},
                {"IncludeLowLow", IncludeLowLow},
                {"IncludeDigital", IncludeDigital},
                {"IncludeROC", IncludeROC},
                {"IncludeTagEvent", IncludeTagEvent},
                {"IncludeOperatorEvent", IncludeOperatorEvent}
            }
        End SyncLock
    End Function

    '-------------------------------------------------------------------------------
    '   One settings snapshot for the engine - taken from the single RAM cache,
    '   never a disk read. The API key is held decrypted in the RAM cache; it is
    '   encrypted only in the persisted string.
    '-------------------------------------------------------------------------------
    Friend Function Current() As NorbeTecGatewaySettings
        SyncLock s_lock
            ' A new settings object is built on each call, so later ApplyOne calls do not
            ' change one already returned; the two list strings are split back into arrays
            ' here.
            Return New NorbeTecGatewaySettings With {
                .Enable = Enable,
                .Host = Host,
                .Port = Port,
                .ApiKey = ApiKey,
                .AcceptUntrustedCertificate = AcceptUntrustedCertificate,
                .ClientHost = ClientHost,
                .AgentAppl = AgentAppl,
                .EventIncludeNetworkNode = EventIncludeNetworkNode,
                .EventIncludeAlarmGroup = EventIncludeAlarmGroup,
                .EventIncludeAlarmType = EventIncludeAlarmType,
                .NetworkNodes = SplitCommaList(NetworkNodes),
                .AlarmGroups = SplitCommaList(AlarmGroups),
                .MinPriority = MinPriority,
                .MaxPriority = MaxPriority,
                .AlarmTypes = AlarmTypes()
            }
        End SyncLock
    End Function

    '-------------------------------------------------------------------------------
    'Purpose:  Converts a cache of the comma-separated alarm-groups property to
    '          the string array the filter code consumes.
    '-------------------------------------------------------------------------------
    Friend Function AlarmGroupNames() As String()
        SyncLock s_lock
            ' Splits the canonical ", " string back into trimmed entries; an empty cache gives
            ' an empty array.
            Return SplitCommaList(AlarmGroups)
        End SyncLock
    End Function

    '-------------------------------------------------------------------------------
    'Purpose:  Converts the alarm-type include flags into the alarm type
    '          filter string list used by the filter code.
    '-------------------------------------------------------------------------------
    Friend Function AlarmTypes() As String()
        ' This takes no lock of its own; Current calls it inside s_lock so all the flags are
        ' read at one moment.
        Dim lstTypes As New List(Of String)
        If IncludeSystem Then lstTypes.Add("System")
        If IncludeOPC Then lstTypes.Add("OPC")
        If IncludeTagClient Then lstTypes.Add("Tag Client")
        If IncludeHighHigh Then lstTypes.Add("High High")
        If IncludeHigh Then lstTypes.Add("High")
        If IncludeLow Then lstTypes.Add("Low")
        If IncludeLowLow Then lstTypes.Add("Low Low")
        If IncludeDigital Then lstTypes.Add("Digital")
        If IncludeROC Then lstTypes.Add("ROC")
        If IncludeTagEvent Then lstTypes.Add("Tag Event")
        If IncludeOperatorEvent Then lstTypes.Add("Operator Event")

        ' The order of the list is fixed, e.g. IncludeHigh and IncludeLow set gives {"High",
        ' "Low"}.
        Return lstTypes.ToArray()
    End Function

    '-------------------------------------------------------------------------------
    ' Persist seam: the single read/write pair for the file I/O OASEngine owns.
    ' OASEngine writes the file once, after the startup phase, through
    ' ToPersistString; FromPersistString seeds the RAM cache at load.
    '-------------------------------------------------------------------------------
    '        Method:   ToPersistString
    '        Purpose:  Serialises every option into the persisted JSON string the
    '                  engine writes. Every value is always present; the API key is
    '                  encrypted at rest by ClassSecEncrypt.
    '-------------------------------------------------------------------------------
    Friend Function ToPersistString() As String
        Try
            Dim dic As Dictionary(Of String, Object) = Snapshot()
            Dim o As New Newtonsoft.Json.Linq.JObject()

            ' Keys are written in PropertyNames order, and every listed name is always present
            ' in the output.
            For Each sName As String In PropertyNames
                ' Snapshot uses an ordinal comparer, so every PropertyNames entry must match a
                ' Snapshot key exactly; a missing key throws here and the Catch returns "".
                Dim value As Object = dic(sName)
                ' ApiKey is tested before the type checks, because as a String it would
                ' otherwise fall through to the plain-text Else branch.
                If sName = "ApiKey" Then
                    '' The API key is encrypted at rest through ClassSecEncrypt.
                    o(sName) = EncryptSecret(CType(value, String))
                ElseIf TypeOf value Is Boolean Then
                    o(sName) = CBool(value)
                ElseIf TypeOf value Is Integer Then
                    o(sName) = CInt(value)
                Else
                    o(sName) = CStr(value)
                End If
            Next

            ' Formatting.None writes the object on a single line.
            Return o.ToString(Newtonsoft.Json.Formatting.None)

        Catch
            ' Any failure yields "", which FromPersistString treats as nothing to load.
            Return ""
        End Try
    End Function

    '-------------------------------------------------------------------------------
    '        Method:   FromPersistString
    '        Purpose:  Deserialises the persisted JSON string back into the in-RAM
    '                  cache at load/reset. Only known properties are overwritten;
    '                  absent ones keep their current values.
    '-------------------------------------------------------------------------------
    Friend Sub FromPersistString(ByVal persisted As String)
        ' Null, empty or whitespace input leaves every cached value unchanged.
        If String.IsNullOrWhiteSpace(persisted) Then Exit Sub

        Try
            ' Malformed JSON, or JSON whose root is not an object, throws here; the Catch
            ' swallows it and nothing is applied.
            Dim o As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(persisted)
            ' Properties are applied in PropertyNames order, each under its own lock; if one
            ' throws, the ones before it stay applied and the rest keep their current values.
            For Each sName As String In PropertyNames
                Dim tok As Newtonsoft.Json.Linq.JToken = o(sName)
                ' A missing or null key keeps the current value, so a file written before a
                ' property existed still loads.
                If tok Is Nothing OrElse tok.Type = Newtonsoft.Json.Linq.JTokenType.Null Then Continue For

                ' If DecryptData throws, the loop ends here and every property after ApiKey in
                ' PropertyNames keeps its current value.
                If sName = "ApiKey" Then
                    '' The API key is encrypted at rest; decrypt it into the
                    '' in-RAM cache through ClassSecEncrypt.
                    ApplyOne(sName, DecryptSecret(tok.ToString()))
                ElseIf tok.Type = Newtonsoft.Json.Linq.JTokenType.Array Then
                    ' Array tokens are flattened to their element texts; ApplyOne's
                    ' SplitCommaList then splits each element on commas as well.
                    Dim lst As New List(Of String)
                    For Each element As Newtonsoft.Json.Linq.JToken In CType(tok, Newtonsoft.Json.Linq.JArray)
                        lst.Add(element.ToString())
                    Next
                    ApplyOne(sName, lst.ToArray())
                Else
                    ' Boolean and number tokens arrive as text and are parsed by ToBool and
                    ' ToInt, so they get the same validation as change events.
                    ApplyOne(sName, tok.ToString())
                End If
            Next
        Catch
        End Try
    End Sub

    '-------------------------------------------------------------------------------
    ' Encryption helpers
    '-------------------------------------------------------------------------------
    '        Function: EncryptSecret
    '        Purpose:  Symmetric encryption helper.
    '        Return:   The encrypted string
    '        Param:    plain - the plaintext
    '-------------------------------------------------------------------------------
    Private Function EncryptSecret(ByVal plain As String) As String
        ' An empty key skips ClassSecEncrypt and is stored as "", which DecryptSecret maps
        ' back to "".
        If String.IsNullOrEmpty(plain) Then Return ""

        ' EncryptSecret and DecryptSecret must use the same key constant for a persisted API
        ' key to round-trip.
        Dim enc As New ClassSecEncrypt(ENCRYPTION_KEY)
        Return enc.EncryptData(plain)
    End Function

    '-------------------------------------------------------------------------------
    '        Function: DecryptSecret
    '        Purpose:  Symmetric decryption helper.
    '        Return:   The decrypted string
    '        Param:    cipher - the cipher string
    '-------------------------------------------------------------------------------
    Private Function DecryptSecret(ByVal cipher As String) As String
        ' An empty cipher returns "" without calling ClassSecEncrypt.
        If String.IsNullOrEmpty(cipher) Then Return ""

        Dim enc As New ClassSecEncrypt(ENCRYPTION_KEY)
        Return enc.DecryptData(cipher)
    End Function

    '-------------------------------------------------------------------------------
    ' Value coercion helpers for the dispatch seam.
    '-------------------------------------------------------------------------------
    Private Function ToText(ByVal value As Object) As String
        ' Nothing maps to an empty string, so callers can Trim the result without a null
        ' check.
        If value Is Nothing Then Return ""
        Return value.ToString()
    End Function

    '-------------------------------------------------------------------------------
    'Purpose:  Converts a value to Boolean, accepting native booleans and common
    '          string forms; falls back to the supplied default when it cannot.
    '-------------------------------------------------------------------------------
    Private Function ToBool(ByVal value As Object, ByVal fallback As Boolean) As Boolean
        If value Is Nothing Then Return fallback
        ' A native Boolean is returned before any text parsing.
        If TypeOf value Is Boolean Then Return CBool(value)

        Dim s As String = value.ToString().Trim()
        Dim b As Boolean
        ' Boolean.TryParse accepts "True" and "false" in any letter case.
        If Boolean.TryParse(s, b) Then Return b

        If s = "1" Then Return True
        ' Any other text, such as "yes", "on" or "2", returns the fallback.
        If s = "0" Then Return False

        Return fallback
    End Function

    '-------------------------------------------------------------------------------
    'Purpose:  Converts a value to Integer, accepting native numbers and numeric
    '          strings (including "1.50000000" from the UI, truncated); falls back
    '          to the supplied default when it cannot.
    '-------------------------------------------------------------------------------
    Private Function ToInt(ByVal value As Object, ByVal fallback As Integer) As Integer
        If value Is Nothing Then Return fallback
        ' Only a boxed Integer is taken directly; Long, Double and other numbers go through
        ' their text.
        If TypeOf value Is Integer Then Return CInt(value)

        Dim d As Double
        If Double.TryParse(value.ToString().Trim(),
                           Globalization.NumberStyles.Float,
                           Globalization.CultureInfo.InvariantCulture, d) Then
            ' These bounds are checked before CInt, which would throw OverflowException for an
            ' out-of-range Double; e.g. "3e9" gives 2147483647 and "-3e9" gives -2147483648.
            If d >= Integer.MaxValue Then Return Integer.MaxValue
            If d <= Integer.MinValue Then Return Integer.MinValue
            ' Truncation goes toward zero: "1.50000000" gives 1 and "-2.7" gives -2.
            Return CInt(Math.Truncate(d))
        End If

        Return fallback
    End Function

    '-------------------------------------------------------------------------------
    'Purpose:  Converts a comma-separated list (string, enumerable, or any single
    '          value) to a String array, trimming and dropping empty entries.
    '-------------------------------------------------------------------------------
    Private Function SplitCommaList(ByVal value As Object) As String()
        Dim lst As New List(Of String)
        If value Is Nothing Then Return lst.ToArray()

        ' This test must stay ahead of the IEnumerable branch, because String is itself
        ' enumerable and would otherwise be walked one character at a time.
        If TypeOf value Is String Then
            For Each part As String In CStr(value).Split(","c)
                ' Parts are trimmed and empty parts dropped, e.g. " a ,, b " gives {"a", "b"};
                ' duplicates are kept.
                If part.Trim().Length > 0 Then lst.Add(part.Trim())
            Next
        ElseIf TypeOf value Is System.Collections.IEnumerable Then
            For Each item In CType(value, System.Collections.IEnumerable)
                ' Each element is split again, so {"a,b", "c"} becomes {"a", "b", "c"};
                ' Nothing elements are dropped.
                If item IsNot Nothing Then lst.AddRange(SplitCommaList(item.ToString()))
            Next
        Else
            ' Other single values become one entry from their text, e.g. 5 gives {"5"}.
            lst.AddRange(SplitCommaList(value.ToString()))
        End If

        Return lst.ToArray()
    End Function

End Module
