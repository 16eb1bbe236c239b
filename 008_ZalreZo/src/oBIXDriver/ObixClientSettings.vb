' Holds the connection, protocol, alarm and polling settings for one driver interface as plain
' properties with starting values. HasFailover treats failover as configured only when it is
' enabled and has a usable address. SameConnection compares only the fields that shape a server
' session. InterfaceName and the polling and write-behaviour values are left out, so settings that
' differ only in those still count as the same connection.
Option Strict On
Option Explicit On

Imports System

Namespace oBIXDriver
    '''=========================================================================
    ''' <summary>
    ''' Driver-wide session and protocol settings.
    ''' </summary>
    '''=========================================================================
    Friend NotInheritable Class ObixClientSettings
        Friend Property InterfaceName As String = ""
        Friend Property LobbyUrl As String = ""
        Friend Property UserName As String = ""
        Friend Property Password As String = ""
        Friend Property FailoverEnabled As Boolean
        Friend Property FailoverLobbyUrl As String = ""
        Friend Property FailoverUserName As String = ""
        Friend Property FailoverPassword As String = ""
        Friend Property ConnectionTimeoutMs As Integer = 2500
        Friend Property ServerCertificateFilePath As String = ""
        Friend Property AllowInvalidCertificate As Boolean
        Friend Property Version As ClassFENREVELProperties.oBIXVersions = ClassFENREVELProperties.oBIXVersions.Auto
        Friend Property Encoding As ClassFENREVELProperties.oBIXEncodings = ClassFENREVELProperties.oBIXEncodings.Auto
        Friend Property Binding As ClassFENREVELProperties.oBIXBindings = ClassFENREVELProperties.oBIXBindings.REST
        Friend Property ReadMode As ClassFENREVELProperties.oBIXReadModes = ClassFENREVELProperties.oBIXReadModes.Auto
        Friend Property ImportAlarms As Boolean
        Friend Property AlarmSubjectHref As String = ""
        ''' <summary>
        ''' With no initializer, this starts at the enum's zero value rather than a named default.
        ''' </summary>
        Friend Property AlarmType As ClassFENREVELProperties.AEAlarmTypes
        ''' <summary>
        ''' This and the values through WriteLatestValueOnly are not part of SameConnection, so
        ''' changing only these keeps the existing session.
        ''' </summary>
        Friend Property TimeoutMs As Integer = 1000
        Friend Property NumberOfRetries As Integer = 3
        Friend Property ReturnToOnlineSeconds As Double = 60
        Friend Property LeaseSeconds As Integer = 60
        Friend Property MaxItemsPerRequest As Integer = 100
        Friend Property ReadAfterWrite As Boolean
        Friend Property SingleWrite As Boolean
        Friend Property WriteLatestValueOnly As Boolean
        ''' <summary>
        ''' SameConnection compares this by reference, so two equal-looking trackers still differ,
        ''' while Nothing on both sides matches.
        ''' </summary>
        Friend Property AlarmTracker As ObixAlarmTracker

        '---------------------------------------------------------------------
        ' True when a failover server is configured
        '---------------------------------------------------------------------
        Friend ReadOnly Property HasFailover As Boolean
            Get
                ' Both conditions must hold. For example, FailoverEnabled True with
                ' FailoverLobbyUrl "   " gives False, because a blank or whitespace address cannot
                ' be used.
                Return FailoverEnabled AndAlso Not String.IsNullOrWhiteSpace(FailoverLobbyUrl)
            End Get
        End Property

        '---------------------------------------------------------------------
        ' True when both settings describe the same server session.
        '---------------------------------------------------------------------
        Friend Function SameConnection(other As ObixClientSettings) As Boolean
            ' The other argument must not be Nothing, or the property reads throw. String fields
            ' use VB's = operator, under which Nothing equals an empty string. Strings are
            ' compared case-sensitively when the default binary comparison is in effect. The URL,
            ' user name and password fields are compared for both the primary and failover
            ' servers.
            Return LobbyUrl = other.LobbyUrl _
                AndAlso FailoverLobbyUrl = other.FailoverLobbyUrl _
                AndAlso FailoverEnabled = other.FailoverEnabled _
                AndAlso UserName = other.UserName _
                AndAlso Password = other.Password _
                AndAlso FailoverUserName = other.FailoverUserName _
                AndAlso FailoverPassword = other.FailoverPassword _
                AndAlso ConnectionTimeoutMs = other.ConnectionTimeoutMs _
                AndAlso ServerCertificateFilePath = other.ServerCertificateFilePath _
                AndAlso AllowInvalidCertificate = other.AllowInvalidCertificate _
                AndAlso Version = other.Version _
                AndAlso Encoding = other.Encoding _
                AndAlso Binding = other.Binding _
                AndAlso ReadMode = other.ReadMode _
                AndAlso ImportAlarms = other.ImportAlarms _
                AndAlso AlarmSubjectHref = other.AlarmSubjectHref _
                AndAlso AlarmType = other.AlarmType _
                AndAlso AlarmTracker Is other.AlarmTracker
        End Function

    End Class
End Namespace
