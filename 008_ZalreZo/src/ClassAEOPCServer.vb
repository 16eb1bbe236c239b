' Holds the settings for one alarm-and-event server connection, saves and restores them through
' .NET serialization, and runs a background timer that keeps a ClassAEOPCUAServer session in line
' with those settings. Property setters change nothing on the live session directly; they only
' raise one of three flags. Each 100 ms tick reads the flags and either reconnects, shuts down, or
' pushes new alarm settings to the session. Acknowledge and comment requests from other threads
' collect under locks and are handed to the session in batches on the next tick. TurnOnTimer must
' be called before any of this happens.
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports System.Collections.Concurrent

<Serializable()> Friend Class ClassAEOPCServer
    Implements ISerializable

    ''' <summary>
    ''' Writes every setting under a fixed key, tagged with a format version that the reading
    ''' constructor below branches on. To add a field, raise Version, write the new key here, and
    ''' read it in a new "If Version &gt;= n" block so that older saved data still loads. If a step
    ''' throws, the error is logged and info keeps only the keys written so far.
    ''' </summary>
    Public Shadows Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        Try
            ' Readers accept any version from 1 up to this number; keys are only ever added, never
            ' renamed, so each older format is a prefix of this one.
            Dim Version As Integer = 13
            info.AddValue("Version", Version)

            info.AddValue("ServerName", Me.m_ServerName)
            ' The attribute list is flattened into a count plus keys "Attribute0", "Attribute1"
            ' and so on, because the array is not stored as one value. The setter and both
            ' constructors keep the array non-null, so GetLength is safe even when it is empty.
            info.AddValue("CountOfAttributes", Me.m_AttributesToLog.GetLength(0))
            Dim Counter As Integer
            For Counter = 0 To Me.m_AttributesToLog.GetLength(0) - 1
                info.AddValue("Attribute" & Counter.ToString, Me.m_AttributesToLog(Counter))
            Next
            info.AddValue("IncludeBlankConditionsAndSubConditionsInAlarmID", Me.IncludeBlankConditionsAndSubConditionsInAlarmID)

            'Version 3
            info.AddValue("ClassicOPC", Me.m_ClassicOPC)
            info.AddValue("OPCUAServerURL", Me.m_OPCUAServerURL)
            info.AddValue("OPCUAUseSecurity", Me.m_OPCUAUseSecurity)
            info.AddValue("OPCUADomainNameSecurityOverride", Me.m_OPCUADomainNameSecurityOverride)

            'Version 4
            info.AddValue("AlarmGroupStaticName", Me.m_AlarmGroupStaticName)
            ' Enums are saved as plain Integers so the stored value is their position in the enum
            ' declaration; reordering AlarmGroupSources or AlarmTypes would change what saved data
            ' means.
            Dim tempIntForSerialization As Integer = Me.m_AlarmGroupSource
            info.AddValue("AlarmGroupSource", tempIntForSerialization)
            tempIntForSerialization = Me.m_AlarmType
            info.AddValue("AlarmType", tempIntForSerialization)
            'Version 5
            info.AddValue("IncludeSourceNameInAlarmText", Me.m_IncludeSourceNameInAlarmText)
            info.AddValue("IncludeConditionNameInAlarmText", Me.m_IncludeConditionNameInAlarmText)
            info.AddValue("IncludeMessageInAlarmText", Me.m_IncludeMessageInAlarmText)
            info.AddValue("IncludeCurrentStateInAlarmText", Me.m_IncludeCurrentStateInAlarmText)
            'version 6
            Dim tempBoolForSerialization As Boolean
            'For backwards compatibility
            tempBoolForSerialization = (Me.m_OPCUAAuthenticationType = ClassOASProperties.OPCUAAuthenticationTypes.Username)
            info.AddValue("OPCUAUseUsername", tempBoolForSerialization)

            tempIntForSerialization = Me.m_OPCUAAuthenticationType
            info.AddValue("OPCUAAuthenticationType", tempIntForSerialization)
            info.AddValue("OPCUAUsername", Me.m_OPCUAUsername)
            info.AddValue("OPCUAPassword", Me.m_OPCUAPassword)
            info.AddValue("OPCUAPFXCertificateFilePath", Me.m_OPCUAPFXCertificateFilePath)
            info.AddValue("OPCUAPFXCertificatePassword", Me.m_OPCUAPFXCertificatePassword)
            'Version 7
            info.AddValue("OPCUAIncludeEvents", Me.m_OPCUAIncludeEvents)
            'Version 8
            info.AddValue("OPCUAEndPoint", Me.m_OPCUAEndPoint)
            'version 9
            info.AddValue("AllowInvalidCertificate", Me.m_AllowInvalidCertificate)
            'Version 10
            info.AddValue("IncludeSourceNameInDocument", Me.m_IncludeSourceNameInDocument)
            info.AddValue("IncludeConditionNameInDocument", Me.m_IncludeConditionNameInDocument)
            'Version 12
            info.AddValue("ConditionRefresh", Me.m_ConditionRefresh)

            'Version 13
            tempIntForSerialization = Me.m_IdType
            info.AddValue("IdType", tempIntForSerialization)
            info.AddValue("NodeId", Me.m_NodeId)
            info.AddValue("NamespaceIndex", Me.m_NamespaceIndex)

        Catch ex As Exception
            ' The error is logged and not rethrown, so the saved data can be missing later keys;
            ' the reading constructor would then fail on the first missing key and log as well.
            If OASLogs.m_LogErrors Then
                OASLogs.LogError("ClassAEOPCServer: GetObjectData: Main Exception: " & ex.Message())
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds an instance from saved data. Field initializers run first, so any setting absent
    ''' from an older version keeps its declared default. Example: data saved at version 4 restores
    ''' the alarm group fields, but the AlarmText flags stay True and ConditionRefresh stays False.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Try
            Dim Version As Integer = info.GetInt32("Version")
            Dim TempInt As Integer
            If Version >= 1 Then
                Me.m_ServerName = info.GetString("ServerName")
                Dim CountOfAttributes As Integer = info.GetInt32("CountOfAttributes")
                If CountOfAttributes > 0 Then
                    ' A count of 0 skips the ReDim and the loop, leaving the initializer's empty
                    ' array in place.
                    ReDim Me.m_AttributesToLog(CountOfAttributes - 1)
                End If
                Dim Counter As Integer
                For Counter = 0 To CountOfAttributes - 1
                    Me.m_AttributesToLog(Counter) = info.GetString("Attribute" & Counter.ToString)
                Next
            End If
            If Version >= 2 Then
                Me.IncludeBlankConditionsAndSubConditionsInAlarmID = info.GetBoolean("IncludeBlankConditionsAndSubConditionsInAlarmID")
            End If
            If Version >= 3 Then
                Me.m_ClassicOPC = info.GetBoolean("ClassicOPC")
                Me.m_OPCUAServerURL = info.GetString("OPCUAServerURL")
                Me.m_OPCUAUseSecurity = info.GetBoolean("OPCUAUseSecurity")
                Me.m_OPCUADomainNameSecurityOverride = info.GetString("OPCUADomainNameSecurityOverride")
            Else
                ' Data older than version 3 comes from before the UA settings existed, so it is
                ' forced to classic mode; otherwise the field default False would apply.
                Me.m_ClassicOPC = True
            End If
            ' Run after the version 3 block so it sees the restored override; for older data the
            ' override is still empty and the shared flag is untouched.
            If Me.m_OPCUADomainNameSecurityOverride <> "" Then
                OASOPCUA.OverrideCertificate = True
            End If
            If Version >= 4 Then
                Me.m_AlarmGroupStaticName = info.GetString("AlarmGroupStaticName")
                TempInt = info.GetInt32("AlarmGroupSource")
                Me.m_AlarmGroupSource = TempInt
                TempInt = info.GetInt32("AlarmType")
                Me.m_AlarmType = TempInt
            End If
            If Version >= 5 Then
                Me.m_IncludeSourceNameInAlarmText = info.GetBoolean("IncludeSourceNameInAlarmText")
                Me.m_IncludeConditionNameInAlarmText = info.GetBoolean("IncludeConditionNameInAlarmText")
                Me.m_IncludeMessageInAlarmText = info.GetBoolean("IncludeMessageInAlarmText")
                Me.m_IncludeCurrentStateInAlarmText = info.GetBoolean("IncludeCurrentStateInAlarmText")
            End If
            If Version >= 6 Then
                ' Version 11 and later store the full authentication type and the certificate file
                ' fields. Versions 6 to 10 only hold the username flag: True maps to Username and
                ' False keeps the Anonymous default, while the certificate path and password stay
                ' empty.
                If Version >= 11 Then
                    TempInt = info.GetInt32("OPCUAAuthenticationType")
                    Me.m_OPCUAAuthenticationType = TempInt
                    Me.m_OPCUAPFXCertificateFilePath = info.GetString("OPCUAPFXCertificateFilePath")
                    Me.m_OPCUAPFXCertificatePassword = info.GetString("OPCUAPFXCertificatePassword")
                Else
                    If info.GetBoolean("OPCUAUseUsername") = True Then
                        Me.m_OPCUAAuthenticationType = ClassOASProperties.OPCUAAuthenticationTypes.Username
                    End If
                End If
                Me.m_OPCUAUsername = info.GetString("OPCUAUsername")
                Me.m_OPCUAPassword = info.GetString("OPCUAPassword")
            End If
            If Version >= 7 Then
                Me.m_OPCUAIncludeEvents = info.GetBoolean("OPCUAIncludeEvents")
            End If
            If Version >= 8 Then
                Me.m_OPCUAEndPoint = info.GetString("OPCUAEndPoint")
            End If
            If Version >= 9 Then
                Me.m_AllowInvalidCertificate = info.GetBoolean("AllowInvalidCertificate")
            End If
            If Version >= 10 Then
                Me.m_IncludeSourceNameInDocument = info.GetBoolean("IncludeSourceNameInDocument")
                Me.m_IncludeConditionNameInDocument = info.GetBoolean("IncludeConditionNameInDocument")
            End If
            If Version >= 12 Then
                Me.m_ConditionRefresh = info.GetBoolean("ConditionRefresh")
            End If
            If Version >= 13 Then
                TempInt = info.GetInt32("IdType")
                Me.m_IdType = TempInt
                Me.m_NodeId = info.GetString("NodeId")
                ' NamespaceIndex was written as a UShort, so it has to be read back with the
                ' matching GetUInt16.
                Me.m_NamespaceIndex = info.GetUInt16("NamespaceIndex")
            End If

            ' Like the domain override check above, this only ever turns the shared
            ' OASOPCUA.OverrideCertificate on; nothing in this class turns it off.
            If Me.m_AllowInvalidCertificate Then
                OASOPCUA.OverrideCertificate = True
            End If

            ' A restored UA configuration asks the first timer tick to connect. In classic mode
            ' the flag stays at its default False.
            If Not Me.m_ClassicOPC Then
                Me.m_NeedsOPCUAConnect = True
            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors Then
                OASLogs.LogError("ClassAEOPCServer: New: Main Exception: " & ex.Message())
            End If
        End Try

    End Sub

    'Property List
    'Property List
    'Property List
    Private m_ServerName As String = ""
    ''' <summary>
    ''' Read-only: the server name is fixed at construction and also passed to ClassAEOPCUAServer
    ''' when the timer creates the session.
    ''' </summary>
    Public ReadOnly Property ServerName() As String
        Get
            Return m_ServerName
        End Get
    End Property

    ''' <summary>
    ''' An upper bound of -1 makes a zero-length array, so the field starts out empty rather than
    ''' Nothing.
    ''' </summary>
    Private m_AttributesToLog(-1) As String
    Public Property AttributesToLog() As String()
        Get
            Return m_AttributesToLog
        End Get
        Set(ByVal value As String())
            ' Nothing is turned into an empty array so that GetObjectData can call GetLength
            ' without a null check. Any other value is kept as the caller's own array, not a copy,
            ' so later changes by the caller show up here.
            If value Is Nothing Then
                ReDim m_AttributesToLog(-1)
            Else
                m_AttributesToLog = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' A plain field with no change flag; setting it does not alert the timer.
    ''' </summary>
    Friend IncludeBlankConditionsAndSubConditionsInAlarmID As Boolean = True

    Private m_ClassicOPC As Boolean = False
    ''' <summary>
    ''' A change of mode raises m_NeedsOPCUAUpdate, which the timer handles like a connect request:
    ''' switching to classic shuts the session down, and switching to UA reconnects it.
    ''' </summary>
    Public Property ClassicOPC As Boolean
        Get
            Return m_ClassicOPC
        End Get
        Set(value As Boolean)
            Dim ValueChanged As Boolean = (value <> Me.m_ClassicOPC)
            Me.m_ClassicOPC = value
            If ValueChanged Then
                ' The flag is raised only when the value really differs, so setting the same mode
                ' again does not restart the session.
                Me.m_NeedsOPCUAUpdate = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' These connection settings are only passed to ClassAEOPCUAServer.Connect, so the setters
    ''' below can only take effect through a reconnect.
    ''' </summary>
    Private m_OPCUAServerURL As String = ""
    Private m_OPCUAEndPoint As String = ""
    Private m_OPCUAUseSecurity As Boolean = False
    Private m_OPCUADomainNameSecurityOverride As String = ""
    Private m_OPCUAAuthenticationType As ClassOASProperties.OPCUAAuthenticationTypes = ClassOASProperties.OPCUAAuthenticationTypes.Anonymous
    Private m_OPCUAUsername As String = ""
    Private m_OPCUAPassword As String = ""
    Private m_OPCUAPFXCertificateFilePath As String = ""
    Private m_OPCUAPFXCertificatePassword As String = ""

    ''' <summary>
    ''' Every connection setter follows one pattern: compare, store, and raise m_NeedsOPCUAConnect
    ''' only when the value changed, so the next tick reconnects with all current settings.
    ''' </summary>
    Public Property OPCUAUseSecurity As Boolean
        Get
            Return m_OPCUAUseSecurity
        End Get
        Set(value As Boolean)
            Dim ValueChanged As Boolean = (value <> Me.m_OPCUAUseSecurity)
            Me.m_OPCUAUseSecurity = value
            If ValueChanged Then
                Me.m_NeedsOPCUAConnect = True
            End If
        End Set
    End Property

    Public Property OPCUADomainNameSecurityOverride As String
        Get
            Return m_OPCUADomainNameSecurityOverride
        End Get
        Set(value As String)
            Dim ValueChanged As Boolean = (value <> Me.m_OPCUADomainNameSecurityOverride)
            Me.m_OPCUADomainNameSecurityOverride = value
            ' The check is on the new value, not on whether it changed, so any non-empty override
            ' turns on the shared certificate override, even if the override was already set.
            If Me.m_OPCUADomainNameSecurityOverride <> "" Then
                OASOPCUA.OverrideCertificate = True
            End If
            If ValueChanged Then
                Me.m_NeedsOPCUAConnect = True
            End If
        End Set
    End Property

    Private m_AllowInvalidCertificate As Boolean = False
    Public Property AllowInvalidCertificate As Boolean
        Get
            Return m_AllowInvalidCertificate
        End Get
        Set(value As Boolean)
            Dim ValueChanged As Boolean = (value <> Me.m_AllowInvalidCertificate)
            Me.m_AllowInvalidCertificate = value
            ' Setting False does not clear OASOPCUA.OverrideCertificate; another server or the
            ' domain override may still need it.
            If Me.m_AllowInvalidCertificate = True Then
                OASOPCUA.OverrideCertificate = True
            End If
            If ValueChanged Then
                Me.m_NeedsOPCUAConnect = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Changing between Anonymous, Username and the certificate types forces a reconnect; the
    ''' username, password and PFX fields are all stored no matter which type is chosen.
    ''' </summary>
    Public Property OPCUAAuthenticationType As ClassOASProperties.OPCUAAuthenticationTypes
        Get
            Return m_OPCUAAuthenticationType
        End Get
        Set(value As ClassOASProperties.OPCUAAuthenticationTypes)
            Dim ValueChanged As Boolean = (value <> Me.m_OPCUAAuthenticationType)
            Me.m_OPCUAAuthenticationType = value
            If ValueChanged Then
                Me.m_NeedsOPCUAConnect = True
            End If
        End Set
    End Property

    Public Property OPCUAUsername As String
        Get
            Return m_OPCUAUsername
        End Get
        Set(value As String)
            Dim ValueChanged As Boolean = (value <> Me.m_OPCUAUsername)
            Me.m_OPCUAUsername = value
            If ValueChanged Then
                Me.m_NeedsOPCUAConnect = True
            End If
        End Set
    End Property

    Public Property OPCUAPassword As String
        Get
            Return m_OPCUAPassword
        End Get
        Set(value As String)
            Dim ValueChanged As Boolean = (value <> Me.m_OPCUAPassword)
            Me.m_OPCUAPassword = value
            If ValueChanged Then
                Me.m_NeedsOPCUAConnect = True
            End If
        End Set
    End Property

    Public Property OPCUAPFXCertificateFilePath As String
        Get
            Return m_OPCUAPFXCertificateFilePath
        End Get
        Set(value As String)
            Dim ValueChanged As Boolean = (value <> Me.m_OPCUAPFXCertificateFilePath)
            Me.m_OPCUAPFXCertificateFilePath = value
            If ValueChanged Then
                Me.m_NeedsOPCUAConnect = True
            End If
        End Set
    End Property

    Public Property OPCUAPFXCertificatePassword As String
        Get
            Return m_OPCUAPFXCertificatePassword
        End Get
        Set(value As String)
            Dim ValueChanged As Boolean = (value <> Me.m_OPCUAPFXCertificatePassword)
            Me.m_OPCUAPFXCertificatePassword = value
            If ValueChanged Then
                Me.m_NeedsOPCUAConnect = True
            End If
        End Set
    End Property

    Public Property OPCUAServerURL As String
        Get
            Return m_OPCUAServerURL
        End Get
        Set(value As String)
            Dim ValueChanged As Boolean = (value <> Me.m_OPCUAServerURL)
            Me.m_OPCUAServerURL = value
            If ValueChanged Then
                Me.m_NeedsOPCUAConnect = True
            End If
        End Set
    End Property

    Public Property OPCUAEndPoint As String
        Get
            Return m_OPCUAEndPoint
        End Get
        Set(value As String)
            Dim ValueChanged As Boolean = (value <> Me.m_OPCUAEndPoint)
            Me.m_OPCUAEndPoint = value
            If ValueChanged Then
                Me.m_NeedsOPCUAConnect = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' IdType, OPCUANodeId and NamespaceIndex are not passed to Connect; they are copied to the
    ''' live session through m_NeedsAlarmGroupUpdate, so changing them does not reconnect.
    ''' </summary>
    Private m_IdType As ClassOASProperties.OPCUAIDTypes = ClassOASProperties.OPCUAIDTypes.Numeric
    Public Property IdType As ClassOASProperties.OPCUAIDTypes
        Get
            Return m_IdType
        End Get
        Set(value As ClassOASProperties.OPCUAIDTypes)
            Dim ValueChanged As Boolean = (value <> Me.m_IdType)
            Me.m_IdType = value
            If ValueChanged Then
                Me.m_NeedsAlarmGroupUpdate = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Default node id text, used with the Numeric IdType and namespace 0 defaults above and below
    ''' it.
    ''' </summary>
    Private m_NodeId As String = "2253"
    Public Property OPCUANodeId As String
        Get
            Return m_NodeId
        End Get
        Set(value As String)
            Dim ValueChanged As Boolean = (value <> Me.m_NodeId)
            Me.m_NodeId = value
            If ValueChanged Then
                Me.m_NeedsAlarmGroupUpdate = True
            End If
        End Set
    End Property

    Private m_NamespaceIndex As UShort = 0
    Public Property NamespaceIndex As UShort
        Get
            Return m_NamespaceIndex
        End Get
        Set(value As UShort)
            Dim ValueChanged As Boolean = (value <> Me.m_NamespaceIndex)
            Me.m_NamespaceIndex = value
            If ValueChanged Then
                Me.m_NeedsAlarmGroupUpdate = True
            End If
        End Set
    End Property


    ''' <summary>
    ''' Saved as an Integer in GetObjectData and taken as an Integer by the public constructor, so
    ''' member order is part of the stored format.
    ''' </summary>
    Public Enum AlarmGroupSources
        StaticName
        AlarmSource
    End Enum

    ''' <summary>
    ''' The alarm group fields are only used by being copied to the ClassAEOPCUAServer instance,
    ''' both when the timer creates it and on each alarm group update.
    ''' </summary>
    Private m_AlarmGroupStaticName As String = "OPC Alarm And Event"
    Private m_AlarmGroupSource As AlarmGroupSources = AlarmGroupSources.StaticName

    ''' <summary>
    ''' Like AlarmGroupSources, stored by position; add new members only at the end.
    ''' </summary>
    Public Enum AlarmTypes
        Digital
        ROC
        OPC
        System
    End Enum
    Private m_AlarmType As AlarmTypes = AlarmTypes.Digital

    ''' <summary>
    ''' All four alarm text parts default to True, which is also what data saved before version 5
    ''' restores to.
    ''' </summary>
    Private m_IncludeSourceNameInAlarmText As Boolean = True
    Private m_IncludeConditionNameInAlarmText As Boolean = True
    Private m_IncludeMessageInAlarmText As Boolean = True
    Private m_IncludeCurrentStateInAlarmText As Boolean = True

    ''' <summary>
    ''' Every alarm presentation setter from here on raises m_NeedsAlarmGroupUpdate on a real
    ''' change. The next tick then copies all of these values to the existing session without
    ''' reconnecting.
    ''' </summary>
    Public Property AlarmGroupStaticName() As String
        Get
            Return m_AlarmGroupStaticName
        End Get
        Set(ByVal Value As String)
            Dim ValueChanged As Boolean = (Value <> Me.m_AlarmGroupStaticName)
            Me.m_AlarmGroupStaticName = Value
            If ValueChanged Then
                Me.m_NeedsAlarmGroupUpdate = True
            End If
        End Set
    End Property

    Public Property AlarmGroupSource() As AlarmGroupSources
        Get
            Return m_AlarmGroupSource
        End Get
        Set(ByVal Value As AlarmGroupSources)
            Dim ValueChanged As Boolean = (Value <> Me.m_AlarmGroupSource)
            Me.m_AlarmGroupSource = Value
            If ValueChanged Then
                Me.m_NeedsAlarmGroupUpdate = True
            End If
        End Set
    End Property

    Public Property AlarmType As AlarmTypes
        Get
            Return m_AlarmType
        End Get
        Set(value As AlarmTypes)
            Dim ValueChanged As Boolean = (value <> Me.m_AlarmType)
            Me.m_AlarmType = value
            If ValueChanged Then
                Me.m_NeedsAlarmGroupUpdate = True
            End If
        End Set
    End Property

    Public Property IncludeSourceNameInAlarmText As Boolean
        Get
            Return m_IncludeSourceNameInAlarmText
        End Get
        Set(value As Boolean)
            Dim ValueChanged As Boolean = (value <> Me.m_IncludeSourceNameInAlarmText)
            Me.m_IncludeSourceNameInAlarmText = value
            If ValueChanged Then
                Me.m_NeedsAlarmGroupUpdate = True
            End If
        End Set
    End Property

    Public Property IncludeConditionNameInAlarmText As Boolean
        Get
            Return m_IncludeConditionNameInAlarmText
        End Get
        Set(value As Boolean)
            Dim ValueChanged As Boolean = (value <> Me.m_IncludeConditionNameInAlarmText)
            Me.m_IncludeConditionNameInAlarmText = value
            If ValueChanged Then
                Me.m_NeedsAlarmGroupUpdate = True
            End If
        End Set
    End Property

    Public Property IncludeMessageInAlarmText As Boolean
        Get
            Return m_IncludeMessageInAlarmText
        End Get
        Set(value As Boolean)
            Dim ValueChanged As Boolean = (value <> Me.m_IncludeMessageInAlarmText)
            Me.m_IncludeMessageInAlarmText = value
            If ValueChanged Then
                Me.m_NeedsAlarmGroupUpdate = True
            End If
        End Set
    End Property

    Public Property IncludeCurrentStateInAlarmText As Boolean
        Get
            Return m_IncludeCurrentStateInAlarmText
        End Get
        Set(value As Boolean)
            Dim ValueChanged As Boolean = (value <> Me.m_IncludeCurrentStateInAlarmText)
            Me.m_IncludeCurrentStateInAlarmText = value
            If ValueChanged Then
                Me.m_NeedsAlarmGroupUpdate = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The Document flags default to False, unlike the AlarmText flags, so data saved before
    ''' version 10 leaves them off.
    ''' </summary>
    Private m_IncludeSourceNameInDocument As Boolean = False
    Public Property IncludeSourceNameInDocument As Boolean
        Get
            Return m_IncludeSourceNameInDocument
        End Get
        Set(value As Boolean)
            Dim ValueChanged As Boolean = (value <> Me.m_IncludeSourceNameInDocument)
            Me.m_IncludeSourceNameInDocument = value
            If ValueChanged Then
                Me.m_NeedsAlarmGroupUpdate = True
            End If
        End Set
    End Property

    Private m_IncludeConditionNameInDocument As Boolean = False
    Public Property IncludeConditionNameInDocument As Boolean
        Get
            Return m_IncludeConditionNameInDocument
        End Get
        Set(value As Boolean)
            Dim ValueChanged As Boolean = (value <> Me.m_IncludeConditionNameInDocument)
            Me.m_IncludeConditionNameInDocument = value
            If ValueChanged Then
                Me.m_NeedsAlarmGroupUpdate = True
            End If
        End Set
    End Property

    Private m_ConditionRefresh As Boolean = False
    Public Property ConditionRefresh As Boolean
        Get
            Return m_ConditionRefresh
        End Get
        Set(value As Boolean)
            Dim ValueChanged As Boolean = (value <> Me.m_ConditionRefresh)
            Me.m_ConditionRefresh = value
            If ValueChanged Then
                Me.m_NeedsAlarmGroupUpdate = True
            End If
        End Set
    End Property

    Private m_OPCUAIncludeEvents As Boolean = False
    ''' <summary>
    ''' Despite the OPCUA prefix this setting goes with the alarm group values, is copied to the
    ''' session's IncludeEvents, and does not trigger a reconnect.
    ''' </summary>
    Public Property OPCUAIncludeEvents As Boolean
        Get
            Return m_OPCUAIncludeEvents
        End Get
        Set(value As Boolean)
            Dim ValueChanged As Boolean = (value <> Me.m_OPCUAIncludeEvents)
            Me.m_OPCUAIncludeEvents = value
            If ValueChanged Then
                Me.m_NeedsAlarmGroupUpdate = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The live UA session. It is created lazily by TimerRoutine the first time a connect is needed
    ''' in UA mode, and then reused for every later reconnect; it stays Nothing while the class runs
    ''' in classic mode.
    ''' </summary>
    Private m_AEOPCUAServer As ClassAEOPCUAServer

    'Variable List
    'Variable List
    'Variable List
    Private ProcessTimer As New System.Threading.Timer(AddressOf Me.TimerRoutine, Nothing, Timeout.Infinite, Timeout.Infinite)
    ''' <summary>
    ''' A re-entry guard: if a tick is still running when the next one fires, the new tick does
    ''' nothing.
    ''' </summary>
    Private m_InTimerRoutine As Boolean = False
    ''' <summary>
    ''' Raised only by the ClassicOPC setter; the timer treats it the same as m_NeedsOPCUAConnect
    ''' but clears it on every handling.
    ''' </summary>
    Private m_NeedsOPCUAUpdate As Boolean = False
    Private m_NeedsOPCUAConnect As Boolean = False
    Private m_NeedsAlarmGroupUpdate As Boolean = False

    ''' <summary>
    ''' The time of the last Connect call, used to throttle retries to one every 20 seconds while
    ''' the session has not yet connected.
    ''' </summary>
    Private m_LastUCConnectTime As DateTime = DateTime.UtcNow

    ''' <summary>
    ''' Pending acknowledgements. The timer drains the queue by replacing it with a new one instead
    ''' of dequeuing, so every producer must enqueue while holding m_AlarmIDsToAckLock.
    ''' </summary>
    Private m_AlarmIDsToAckInOPCUAAE As New ConcurrentQueue(Of Object)
    ''' <summary>
    ''' A separate lock object is needed because the queue reference itself is swapped; locking on
    ''' the queue would let two threads hold locks on different queue objects at the same time.
    ''' </summary>
    Private ReadOnly m_AlarmIDsToAckLock As New Object
    ''' <summary>
    ''' Pending comments keyed by alarm id. This dictionary is never replaced, only cleared, so it
    ''' serves as its own lock.
    ''' </summary>
    Private m_AlarmIDsToCommentInOPCUAAE As New Dictionary(Of String, Object)


    ''' <summary>
    ''' Called from other threads. Ids are only queued here, and the next timer tick passes them to
    ''' the session in one Ack call. Each id is enqueued as given, so an id listed twice is
    ''' acknowledged twice.
    ''' </summary>
    Friend Sub SetAlarmIDsToAck(ByVal AlarmIDsToAck() As String)
        SyncLock Me.m_AlarmIDsToAckLock
            For Each AlarmID As String In AlarmIDsToAck
                Me.m_AlarmIDsToAckInOPCUAAE.Enqueue(AlarmID)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Only the latest comment for each alarm id is kept until the next tick. Example: commenting
    ''' "A" with "x" and then with "y" before the tick sends just "y". Comments must have at least
    ''' as many entries as AlarmIDsToComment, or indexing throws partway through with the earlier
    ''' pairs already stored.
    ''' </summary>
    Friend Sub SetAlarmIDsToComment(ByVal AlarmIDsToComment() As String, ByVal Comments() As String)
        SyncLock Me.m_AlarmIDsToCommentInOPCUAAE
            Dim Counter As Integer
            For Counter = 0 To AlarmIDsToComment.GetLength(0) - 1
                If Me.m_AlarmIDsToCommentInOPCUAAE.ContainsKey(AlarmIDsToComment(Counter)) Then
                    Me.m_AlarmIDsToCommentInOPCUAAE(AlarmIDsToComment(Counter)) = Comments(Counter)
                Else
                    Me.m_AlarmIDsToCommentInOPCUAAE.Add(AlarmIDsToComment(Counter), Comments(Counter))
                End If
            Next
        End SyncLock
    End Sub


    'Timer Routine()
    'Timer Routine()
    'Timer Routine()
    Private Sub TimerRoutine(ByVal state As Object)
        ' The check and the set are not atomic, so the guard only skips ticks that arrive after
        ' the flag is set.
        If m_InTimerRoutine = False Then
            m_InTimerRoutine = True
            Try
                'Check if the RuntimeStarted flag is false. If it is, then clear any PendingType variables and exit.  That way we turn on with a clean set of pending types...
                If RuntimeStarted = False Then
                    ' While runtime is stopped, the connect flag is raised so the first tick after
                    ' a restart reconnects, and any pending requests are discarded so they are not
                    ' sent to the new session.
                    Me.m_NeedsOPCUAConnect = True
                    If Me.m_AEOPCUAServer IsNot Nothing Then
                        If Me.m_AEOPCUAServer.IsConnected Then
                            Me.m_AEOPCUAServer.Shutdown()
                        End If
                    End If
                    SyncLock Me.m_AlarmIDsToAckLock
                        If Me.m_AlarmIDsToAckInOPCUAAE.Count > 0 Then
                            Me.m_AlarmIDsToAckInOPCUAAE = New ConcurrentQueue(Of Object)
                        End If
                    End SyncLock
                    SyncLock Me.m_AlarmIDsToCommentInOPCUAAE
                        If Me.m_AlarmIDsToCommentInOPCUAAE.Count > 0 Then
                            Me.m_AlarmIDsToCommentInOPCUAAE.Clear()
                        End If
                    End SyncLock
                    GoTo CleanExit
                End If

                'CONNECTION AND RUNTIME MANAGEMENT
                '---------------------------------
                Dim NeedsConnect As Boolean = False
                ' In classic mode m_NeedsOPCUAConnect is not cleared here, so every tick comes
                ' back into this branch and shuts down the session whenever it reports itself
                ' connected.
                If Me.m_NeedsOPCUAUpdate Or Me.m_NeedsOPCUAConnect Then
                    Me.m_NeedsOPCUAUpdate = False
                    If Me.m_ClassicOPC Then
                        If Me.m_AEOPCUAServer IsNot Nothing Then
                            If Me.m_AEOPCUAServer.IsConnected Then
                                Me.m_AEOPCUAServer.Shutdown()
                            End If
                        End If
                    Else
                        Me.m_NeedsOPCUAConnect = False
                        If Me.m_AEOPCUAServer IsNot Nothing Then
                            ' Clearing ConnectedOnce sends the session back into the throttled
                            ' retry check below, in case this Connect attempt does not succeed.
                            Me.m_AEOPCUAServer.ConnectedOnce = False
                        End If
                        NeedsConnect = True
                    End If
                End If

                ' Even with no flags raised, a UA session that has never connected is retried. The
                ' first condition catches the clock moving backwards; the second allows one
                ' attempt per 20 seconds. Example: with the last attempt at t=0 s, a tick at t=15
                ' s does nothing and a tick at t=21 s retries.
                If Me.m_ClassicOPC = False Then
                    If Me.m_AEOPCUAServer Is Nothing Then
                        NeedsConnect = True
                    Else
                        If Me.m_AEOPCUAServer.ConnectedOnce = False Then
                            Dim CurrentTime As DateTime = DateTime.UtcNow
                            If CurrentTime < Me.m_LastUCConnectTime Or CurrentTime > Me.m_LastUCConnectTime.AddSeconds(20) Then
                                NeedsConnect = True
                            End If
                        End If
                    End If
                End If

                If NeedsConnect Then
                    ' The first creation copies every alarm group setting. After that, changes
                    ' reach the session only through m_NeedsAlarmGroupUpdate.
                    If Me.m_AEOPCUAServer Is Nothing Then
                        Me.m_AEOPCUAServer = New ClassAEOPCUAServer(Me.m_ServerName)
                        Me.m_AEOPCUAServer.IdType = Me.m_IdType
                        Me.m_AEOPCUAServer.OPCUANodeId = Me.m_NodeId
                        Me.m_AEOPCUAServer.NamespaceIndex = Me.m_NamespaceIndex
                        Me.m_AEOPCUAServer.AlarmGroupSource = Me.m_AlarmGroupSource
                        Me.m_AEOPCUAServer.AlarmGroupStaticName = Me.m_AlarmGroupStaticName
                        Me.m_AEOPCUAServer.AlarmType = Me.m_AlarmType
                        Me.m_AEOPCUAServer.IncludeSourceNameInAlarmText = Me.m_IncludeSourceNameInAlarmText
                        Me.m_AEOPCUAServer.IncludeConditionNameInAlarmText = Me.m_IncludeConditionNameInAlarmText
                        Me.m_AEOPCUAServer.IncludeMessageInAlarmText = Me.m_IncludeMessageInAlarmText
                        Me.m_AEOPCUAServer.IncludeCurrentStateInAlarmText = Me.m_IncludeCurrentStateInAlarmText
                        Me.m_AEOPCUAServer.IncludeSourceNameInDocument = Me.m_IncludeSourceNameInDocument
                        Me.m_AEOPCUAServer.IncludeConditionNameInDocument = Me.m_IncludeConditionNameInDocument
                        Me.m_AEOPCUAServer.ConditionRefresh = Me.m_ConditionRefresh
                        Me.m_AEOPCUAServer.IncludeEvents = Me.m_OPCUAIncludeEvents
                    End If

                    ' Connect always gets the current values of all connection settings, so
                    ' several setters changed between ticks lead to a single reconnect. The
                    ' throttle time is stamped after the call returns, whatever the outcome.
                    Me.m_AEOPCUAServer.Connect(Me.m_OPCUAServerURL, Me.m_OPCUAUseSecurity, Me.m_OPCUADomainNameSecurityOverride, Me.m_OPCUAAuthenticationType, Me.m_OPCUAUsername, Me.m_OPCUAPassword, Me.m_OPCUAPFXCertificateFilePath, Me.m_OPCUAPFXCertificatePassword, Me.m_OPCUAEndPoint, Me.m_AllowInvalidCertificate)
                    Me.m_LastUCConnectTime = DateTime.UtcNow
                End If

                ' The flag is cleared even when no session exists yet; that is safe because
                ' creating the session copies the current values anyway.
                If Me.m_NeedsAlarmGroupUpdate Then
                    Me.m_NeedsAlarmGroupUpdate = False
                    If Me.m_AEOPCUAServer IsNot Nothing Then
                        Me.m_AEOPCUAServer.IdType = Me.m_IdType
                        Me.m_AEOPCUAServer.OPCUANodeId = Me.m_NodeId
                        Me.m_AEOPCUAServer.NamespaceIndex = Me.m_NamespaceIndex
                        Me.m_AEOPCUAServer.AlarmGroupSource = Me.m_AlarmGroupSource
                        Me.m_AEOPCUAServer.AlarmGroupStaticName = Me.m_AlarmGroupStaticName
                        Me.m_AEOPCUAServer.AlarmType = Me.m_AlarmType
                        Me.m_AEOPCUAServer.IncludeSourceNameInAlarmText = Me.m_IncludeSourceNameInAlarmText
                        Me.m_AEOPCUAServer.IncludeConditionNameInAlarmText = Me.m_IncludeConditionNameInAlarmText
                        Me.m_AEOPCUAServer.IncludeMessageInAlarmText = Me.m_IncludeMessageInAlarmText
                        Me.m_AEOPCUAServer.IncludeCurrentStateInAlarmText = Me.m_IncludeCurrentStateInAlarmText
                        Me.m_AEOPCUAServer.IncludeSourceNameInDocument = Me.m_IncludeSourceNameInDocument
                        Me.m_AEOPCUAServer.IncludeConditionNameInDocument = Me.m_IncludeConditionNameInDocument
                        Me.m_AEOPCUAServer.ConditionRefresh = Me.m_ConditionRefresh
                        Me.m_AEOPCUAServer.IncludeEvents = Me.m_OPCUAIncludeEvents
                    End If
                End If

                ' In classic mode, or before any session exists, nothing can carry out
                ' acknowledgements or comments, so pending requests are dropped on every tick
                ' instead of building up.
                If Me.m_ClassicOPC Or Me.m_AEOPCUAServer Is Nothing Then
                    '*************************************
                    'OPC Classic Not Supported
                    '*************************************
                    SyncLock Me.m_AlarmIDsToAckLock
                        If Me.m_AlarmIDsToAckInOPCUAAE.Count > 0 Then
                            Me.m_AlarmIDsToAckInOPCUAAE = New ConcurrentQueue(Of Object)
                        End If
                    End SyncLock
                    SyncLock Me.m_AlarmIDsToCommentInOPCUAAE
                        If Me.m_AlarmIDsToCommentInOPCUAAE.Count > 0 Then
                            Me.m_AlarmIDsToCommentInOPCUAAE.Clear()
                        End If
                    End SyncLock
                    GoTo CleanExit
                End If

                Dim AlarmIDsCount As Integer
                Dim AlarmIDs() As String
                ' The queue is copied and swapped under the lock, while Ack runs outside it, so
                ' producers are not blocked by a slow server call. Since producers also take this
                ' lock, the count stays valid through the ReDim and CopyTo.
                SyncLock Me.m_AlarmIDsToAckLock
                    AlarmIDsCount = Me.m_AlarmIDsToAckInOPCUAAE.Count
                    If AlarmIDsCount > 0 Then
                        ReDim AlarmIDs(AlarmIDsCount - 1)
                        Me.m_AlarmIDsToAckInOPCUAAE.CopyTo(AlarmIDs, 0)
                        Me.m_AlarmIDsToAckInOPCUAAE = New ConcurrentQueue(Of Object)
                    End If
                End SyncLock
                If AlarmIDsCount > 0 Then
                    Me.m_AEOPCUAServer.Ack(AlarmIDs)
                End If

                Dim AlarmIDsList As New List(Of String)
                Dim CommentsList As New List(Of String)
                ' Same snapshot-then-send pattern as the acknowledgements: the pairs are copied
                ' into parallel lists in matching order, the dictionary is cleared, and the
                ' session call happens after the lock is released.
                SyncLock Me.m_AlarmIDsToCommentInOPCUAAE
                    If Me.m_AlarmIDsToCommentInOPCUAAE.Count > 0 Then
                        For Each AlarmIDPair As KeyValuePair(Of String, Object) In Me.m_AlarmIDsToCommentInOPCUAAE
                            AlarmIDsList.Add(AlarmIDPair.Key)
                            CommentsList.Add(AlarmIDPair.Value)
                        Next
                        Me.m_AlarmIDsToCommentInOPCUAAE.Clear()
                    End If
                End SyncLock
                If AlarmIDsList.Count > 0 Then
                    Me.m_AEOPCUAServer.SetAlarmIDsToComment(AlarmIDsList.ToArray, CommentsList.ToArray)
                End If

' Both early exits jump here, inside the Try, so the re-entry guard below is still reset.
CleanExit:
            Catch ex As Exception
                If OASLogs.m_LogErrors Then
                    OASLogs.LogError("ClassAEOPCServer: TimerRoutine: Main Exception: " & ex.Message())
                End If
            End Try
            ' The guard is reset outside the Try, so a tick that threw does not block all later
            ' ticks.
            Me.m_InTimerRoutine = False
        End If
    End Sub

    Friend Sub TurnOnTimer()
        ' The first tick comes after 100 ms, and ticks repeat every 100 ms after that.
        ProcessTimer.Change(100, 100)
    End Sub

    Friend Sub Shutdown()
        ' -1 disables the timer, but a tick already running can still finish after this returns.
        ProcessTimer.Change(-1, -1)
        ' Shut down also while disconnected, so a session that is reconnecting stops.
        If Me.m_AEOPCUAServer IsNot Nothing Then
            Me.m_AEOPCUAServer.Shutdown()
        End If
    End Sub

    ''' <summary>
    ''' False whenever no session has been created, which includes classic mode from the start.
    ''' </summary>
    Friend ReadOnly Property IsConnected As Boolean
        Get
            Return Me.m_AEOPCUAServer IsNot Nothing AndAlso Me.m_AEOPCUAServer.IsConnected
        End Get
    End Property

    ''' <summary>
    ''' Builds an instance from explicit settings and sets the connect flag, so the first tick after
    ''' TurnOnTimer connects in UA mode; in classic mode the shutdown branch finds no session and
    ''' does nothing. Group source and alarm type arrive as Integers holding enum positions. If any
    ''' step throws, it is logged, and the fields not yet assigned keep their defaults.
    ''' </summary>
    Public Sub New(ByVal NewServerName As String, ByVal NewAttributesToLog() As String, ByVal NewIncludeBlankConditionsAndSubConditionsInAlarmID As Boolean, ByVal NewClassicOPC As Boolean, ByVal NewOPCUAServerURL As String, ByVal NewOPCUAUseSecurity As Boolean, NewOPCUADomainNameSecurityOverride As String, NewOPCUAAuthenticationType As ClassOASProperties.OPCUAAuthenticationTypes, ByVal NewOPCUAUsername As String, ByVal NewOPCUAPassword As String, ByVal NewOPCUAPFXCertificateFilePath As String, ByVal NewOPCUAPFXCertificatePassword As String, ByVal NewAlarmGroupStaticName As String, ByVal NewAlarmGroupSource As Integer, ByVal NewAlarmType As Integer, ByVal NewIncludeSourceNameInAlarmText As Boolean, ByVal NewIncludeConditionNameInAlarmText As Boolean, ByVal NewIncludeMessageInAlarmText As Boolean, ByVal NewIncludeCurrentStateInAlarmText As Boolean, ByVal NewOPCUAIncludeEvents As Boolean, NewOPCUAEndPoint As String, ByVal NewAllowInvalidCertificate As Boolean, ByVal NewIncludeSourceNameInDocument As Boolean, ByVal NewIncludeConditionNameInDocument As Boolean, ByVal NewConditionRefresh As Boolean, ByVal NewIdType As ClassOASProperties.OPCUAIDTypes, ByVal NewNodeId As String, ByVal NewNamespaceIndex As UShort)
        Try
            Me.m_ServerName = NewServerName
            If NewAttributesToLog Is Nothing OrElse NewAttributesToLog.GetLength(0) < 1 Then
                ReDim Me.m_AttributesToLog(-1)
            Else
                ' Unlike the AttributesToLog setter, the constructor copies the caller's array, so
                ' later changes to that array do not reach this instance.
                ReDim Me.m_AttributesToLog(NewAttributesToLog.GetLength(0) - 1)
                NewAttributesToLog.CopyTo(Me.m_AttributesToLog, 0)
            End If
            Me.IncludeBlankConditionsAndSubConditionsInAlarmID = NewIncludeBlankConditionsAndSubConditionsInAlarmID

            Me.m_ClassicOPC = NewClassicOPC
            Me.m_OPCUAServerURL = NewOPCUAServerURL
            Me.m_OPCUAUseSecurity = NewOPCUAUseSecurity
            Me.m_OPCUADomainNameSecurityOverride = NewOPCUADomainNameSecurityOverride
            Me.m_OPCUAAuthenticationType = NewOPCUAAuthenticationType
            Me.m_OPCUAPFXCertificateFilePath = NewOPCUAPFXCertificateFilePath
            Me.m_OPCUAPFXCertificatePassword = NewOPCUAPFXCertificatePassword
            Me.m_OPCUAUsername = NewOPCUAUsername
            Me.m_OPCUAPassword = NewOPCUAPassword
            Me.m_IdType = NewIdType
            Me.m_NodeId = NewNodeId
            Me.m_NamespaceIndex = NewNamespaceIndex

            Me.m_AlarmGroupStaticName = NewAlarmGroupStaticName
            Me.m_AlarmGroupSource = NewAlarmGroupSource
            Me.m_AlarmType = NewAlarmType
            Me.m_IncludeSourceNameInAlarmText = NewIncludeSourceNameInAlarmText
            Me.m_IncludeConditionNameInAlarmText = NewIncludeConditionNameInAlarmText
            Me.m_IncludeMessageInAlarmText = NewIncludeMessageInAlarmText
            Me.m_IncludeCurrentStateInAlarmText = NewIncludeCurrentStateInAlarmText
            Me.m_IncludeSourceNameInDocument = NewIncludeSourceNameInDocument
            Me.m_IncludeConditionNameInDocument = NewIncludeConditionNameInDocument
            Me.m_ConditionRefresh = NewConditionRefresh
            Me.m_OPCUAIncludeEvents = NewOPCUAIncludeEvents
            Me.m_OPCUAEndPoint = NewOPCUAEndPoint
            Me.m_AllowInvalidCertificate = NewAllowInvalidCertificate
            ' Both checks repeat the deserialization logic, so the shared certificate override is
            ' on as soon as any configured server needs it.
            If Me.m_AllowInvalidCertificate = True Then
                OASOPCUA.OverrideCertificate = True
            End If
            If Me.m_OPCUADomainNameSecurityOverride <> "" Then
                OASOPCUA.OverrideCertificate = True
            End If
            Me.m_NeedsOPCUAConnect = True
        Catch ex As Exception
            If OASLogs.m_LogErrors Then
                OASLogs.LogError("ClassAEOPCServer: New: Main Exception: " & ex.Message())
            End If
        End Try
    End Sub

End Class
