' Holds the settings for one alarm notification configuration when the azure symbol is not "true":
' which alarm kinds, priorities, groups and network nodes qualify, and which tags turn
' notification on or supply recipients. Most setters store the new value and call PropertyChanged
' with the property's name, many of them only when the value actually changed. The NetworkNodes
' setter rebuilds a keyed lookup under a lock, and HasNetworkNode reads it under the same lock.
' The functions near the end report the configured tag references and a status word for display,
' and swallow exceptions so callers always get a result.
#If azure <> "true" Then

Imports System.Threading
Imports Newtonsoft.Json
Imports System.Net.Mail
Imports System.Linq
Imports System.ComponentModel
Imports Limilabs.Client.POP3
Imports Limilabs.Mail
Imports Limilabs.Mail.MIME

#End If

#If azure <> "true" Then

<Serializable()>
Partial Public Class ClassAlarmNotification
    Implements System.Runtime.Serialization.ISerializable

#Region "alarms"
#Region "System alarm property changes"
    Private m_SystemError01 As Boolean
    Private m_SystemError02 As Boolean
    Private m_SystemError03 As Boolean
    Private m_SystemError04 As Boolean
    Private m_SystemError15 As Boolean

#Region "Alarm notification email errors"
    Private Const EmailErrorLogIntervalSeconds As Integer = 60
#End Region
    Private m_SystemError17 As Boolean
    Private m_SystemError18 As Boolean
    Private m_SystemError19 As Boolean
    Private m_SystemError20 As Boolean
    Private m_SystemError21 As Boolean
    Private m_SystemError22 As Boolean
    Private m_SystemError23 As Boolean
    Private m_SystemError24 As Boolean
    Private m_SystemError25 As Boolean
    Private m_SystemError47 As Boolean
    Private m_SystemError48 As Boolean
    Private m_SystemError49 As Boolean
    Private m_SystemError50 As Boolean
    Private m_SystemError51 As Boolean

#End Region

#Region "alarm property changes"












    Private pop As Pop3
    Private m_CheckForIncomingAckTimerEnabled As Boolean
    Private m_InCheckForIncomingAck As Boolean
#End Region

    ''' <summary>
    ''' Write-only switch for the runtime state. The flag is stored before the follow-up call, so
    ''' RefreshAllAlarmData(True) runs after a True and StopAllAlarmData after a False. No
    ''' PropertyChanged is raised here, even when the value changes.
    ''' </summary>
    Public WriteOnly Property OPCSystemsRuntimeActive As Boolean
        Set(value As Boolean)
            m_OPCSystemsRuntimeActive = value
            If value Then
                RefreshAllAlarmData(True)
            Else
                StopAllAlarmData()
            End If
        End Set
    End Property

    Public Property Name As String
        Get
            Return m_Name
        End Get
        Set(value As String)
            Dim Changed As Boolean
            ' Empty input is ignored and the old name is kept. Because Visual Basic compares
            ' Nothing as equal to "", Nothing is ignored too. Assigning the current name stores it
            ' again but raises no notification.
            If value <> "" Then
                If value <> m_Name Then
                    Changed = True
                End If
                m_Name = value
                If Changed Then
                    PropertyChanged("Name")
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Along with the raw array, the setter builds a key for each node in the form
    ''' "Node.RemoteSCADAHost.Host", mapped to the original entry. For example,
    ''' "RemoteSCADAHosting.Node1.RemoteSCADAHost.HostA" becomes the key
    ''' "Node1.RemoteSCADAHost.HostA", and a plain "Node2" becomes "Node2.RemoteSCADAHost." with an
    ''' empty host part.
    ''' </summary>
    Public Property NetworkNodes As String()
        Get
            Return m_NetworkNodes
        End Get
        Set(value As String())
            m_NetworkNodes = value
            ' The lock keeps HasNetworkNode from seeing the dictionary while it is cleared and
            ' refilled.
            SyncLock m_NetworkNodesAsRemoteSCADAHost
                m_NetworkNodesAsRemoteSCADAHost.Clear()
                Dim NetworkNode As String
                For Each NetworkNode In m_NetworkNodes
                    Dim NodeName As String
                    Dim RemoteSCADAHost As String = ""
                    If NetworkNode.StartsWith("RemoteSCADAHosting.") Then
                        Dim NodeAndHost As String = NetworkNode.Remove(0, 19)
                        Dim HostIndex As Integer = NodeAndHost.IndexOf(".RemoteSCADAHost.")
                        ' Skips an entry when the marker is missing (IndexOf returns -1) or when
                        ' it sits at position 0, which would leave an empty node name.
                        If HostIndex < 1 Then
                            Continue For
                        End If
                        NodeName = NodeAndHost.Remove(HostIndex)
                        RemoteSCADAHost = NodeAndHost.Remove(0, HostIndex + 17)
                    Else
                        NodeName = NetworkNode
                        RemoteSCADAHost = ""
                    End If
                    ' Duplicate keys keep their first original entry. Because the dictionary was
                    ' just cleared, NeedsCheckOnNewNetworkNodes is set whenever at least one valid
                    ' node is present, not only when a node is new.
                    If Not m_NetworkNodesAsRemoteSCADAHost.ContainsKey(NodeName & ".RemoteSCADAHost." & RemoteSCADAHost) Then
                        m_NetworkNodesAsRemoteSCADAHost.Add(NodeName & ".RemoteSCADAHost." & RemoteSCADAHost, NetworkNode)
                        NeedsCheckOnNewNetworkNodes = True
                    End If
                Next
            End SyncLock
            PropertyChanged("NetworkNodes")
        End Set
    End Property

    ''' <summary>
    ''' The caller must pass a key already in the composite form built by the NetworkNodes setter,
    ''' including the trailing ".RemoteSCADAHost." for a node without a host. A bare node name does
    ''' not match.
    ''' </summary>
    Friend Function HasNetworkNode(NetworkNodeAndRemoteSCADAHost As String) As Boolean
        SyncLock m_NetworkNodesAsRemoteSCADAHost
            If m_NetworkNodesAsRemoteSCADAHost.ContainsKey(NetworkNodeAndRemoteSCADAHost) Then
                Return True
            End If
            Return False
        End SyncLock
    End Function

    ''' <summary>
    ''' Each Include flag below follows the same pattern: store the value, then notify only if it
    ''' differed from the previous value, so assigning the same value again is silent.
    ''' </summary>
    Public Property IncludeActiveAlarm As Boolean
        Get
            Return m_IncludeActiveAlarm
        End Get
        Set(value As Boolean)
            Dim Changed As Boolean = Not (m_IncludeActiveAlarm = value)
            m_IncludeActiveAlarm = value
            If Changed Then
                PropertyChanged("IncludeActiveAlarm")
            End If
        End Set
    End Property

    Public Property IncludeNotActiveAlarm As Boolean
        Get
            Return m_IncludeNotActiveAlarm
        End Get
        Set(value As Boolean)
            Dim Changed As Boolean = Not (m_IncludeNotActiveAlarm = value)
            m_IncludeNotActiveAlarm = value
            If Changed Then
                PropertyChanged("IncludeNotActiveAlarm")
            End If
        End Set
    End Property

    Public Property IncludeActiveAckedAlarm As Boolean
        Get
            Return m_IncludeActiveAckedAlarm
        End Get
        Set(value As Boolean)
            Dim Changed As Boolean = Not (m_IncludeActiveAckedAlarm = value)
            m_IncludeActiveAckedAlarm = value
            If Changed Then
                PropertyChanged("IncludeActiveAckedAlarm")
            End If
        End Set
    End Property

    Public Property IncludeNotActiveAckedAlarm As Boolean
        Get
            Return m_IncludeNotActiveAckedAlarm
        End Get
        Set(value As Boolean)
            Dim Changed As Boolean = Not (m_IncludeNotActiveAckedAlarm = value)
            m_IncludeNotActiveAckedAlarm = value
            If Changed Then
                PropertyChanged("IncludeNotActiveAckedAlarm")
            End If
        End Set
    End Property

    Public Property IncludeSystemAlarm As Boolean
        Get
            Return m_IncludeSystemAlarm
        End Get
        Set(value As Boolean)
            Dim Changed As Boolean = Not (m_IncludeSystemAlarm = value)
            m_IncludeSystemAlarm = value
            If Changed Then
                PropertyChanged("IncludeSystemAlarm")
            End If
        End Set
    End Property

    Public Property IncludeOPCAlarm As Boolean
        Get
            Return m_IncludeOPCAlarm
        End Get
        Set(value As Boolean)
            Dim Changed As Boolean = Not (m_IncludeOPCAlarm = value)
            m_IncludeOPCAlarm = value
            If Changed Then
                PropertyChanged("IncludeOPCAlarm")
            End If
        End Set
    End Property

    Public Property IncludeTagClientAlarm As Boolean
        Get
            Return m_IncludeTagClientAlarm
        End Get
        Set(value As Boolean)
            Dim Changed As Boolean = Not (m_IncludeTagClientAlarm = value)
            m_IncludeTagClientAlarm = value
            If Changed Then
                PropertyChanged("IncludeTagClientAlarm")
            End If
        End Set
    End Property

    Public Property IncludeHighHighAlarm As Boolean
        Get
            Return m_IncludeHighHighAlarm
        End Get
        Set(value As Boolean)
            Dim Changed As Boolean = Not (m_IncludeHighHighAlarm = value)
            m_IncludeHighHighAlarm = value
            If Changed Then
                PropertyChanged("IncludeHighHighAlarm")
            End If
        End Set
    End Property

    Public Property IncludeHighAlarm As Boolean
        Get
            Return m_IncludeHighAlarm
        End Get
        Set(value As Boolean)
            Dim Changed As Boolean = Not (m_IncludeHighAlarm = value)
            m_IncludeHighAlarm = value
            If Changed Then
                PropertyChanged("IncludeHighAlarm")
            End If
        End Set
    End Property

    Public Property IncludeLowAlarm As Boolean
        Get
            Return m_IncludeLowAlarm
        End Get
        Set(value As Boolean)
            Dim Changed As Boolean = Not (m_IncludeLowAlarm = value)
            m_IncludeLowAlarm = value
            If Changed Then
                PropertyChanged("IncludeLowAlarm")
            End If
        End Set
    End Property

    Public Property IncludeLowLowAlarm As Boolean
        Get
            Return m_IncludeLowLowAlarm
        End Get
        Set(value As Boolean)
            Dim Changed As Boolean = Not (m_IncludeLowLowAlarm = value)
            m_IncludeLowLowAlarm = value
            If Changed Then
                PropertyChanged("IncludeLowLowAlarm")
            End If
        End Set
    End Property

    Public Property IncludeDigitalAlarm As Boolean
        Get
            Return m_IncludeDigitalAlarm
        End Get
        Set(value As Boolean)
            Dim Changed As Boolean = Not (m_IncludeDigitalAlarm = value)
            m_IncludeDigitalAlarm = value
            If Changed Then
                PropertyChanged("IncludeDigitalAlarm")
            End If
        End Set
    End Property

    Public Property IncludeROCAlarm As Boolean
        Get
            Return m_IncludeROCAlarm
        End Get
        Set(value As Boolean)
            Dim Changed As Boolean = Not (m_IncludeROCAlarm = value)
            m_IncludeROCAlarm = value
            If Changed Then
                PropertyChanged("IncludeROCAlarm")
            End If
        End Set
    End Property

    Public Property IncludeTagEvents As Boolean
        Get
            Return m_IncludeTagEvents
        End Get
        Set(value As Boolean)
            Dim Changed As Boolean = Not (m_IncludeTagEvents = value)
            m_IncludeTagEvents = value
            If Changed Then
                PropertyChanged("IncludeTagEvents")
            End If
        End Set
    End Property

    Public Property IncludeOperatorEvents As Boolean
        Get
            Return m_IncludeOperatorEvents
        End Get
        Set(value As Boolean)
            Dim Changed As Boolean = Not (m_IncludeOperatorEvents = value)
            m_IncludeOperatorEvents = value
            If Changed Then
                PropertyChanged("IncludeOperatorEvents")
            End If
        End Set
    End Property

    ''' <summary>
    ''' MinPriority and MaxPriority are stored independently. Nothing here checks that the minimum
    ''' is at or below the maximum.
    ''' </summary>
    Public Property MinPriority As Integer
        Get
            Return m_MinPriority
        End Get
        Set(value As Integer)
            Dim Changed As Boolean = Not (m_MinPriority = value)
            m_MinPriority = value
            If Changed Then
                PropertyChanged("MinPriority")
            End If
        End Set
    End Property

    Public Property MaxPriority As Integer
        Get
            Return m_MaxPriority
        End Get
        Set(value As Integer)
            Dim Changed As Boolean = Not (m_MaxPriority = value)
            m_MaxPriority = value
            If Changed Then
                PropertyChanged("MaxPriority")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Keeps two views of the groups. m_colAlarmGroups is keyed by group name in input order and
    ''' rebuilt under its lock, while m_AlarmGroups is a sorted copy. For example, input {"B","A"}
    ''' is returned by the getter as {"A","B"}.
    ''' </summary>
    Public Property AlarmGroups As String()
        Get
            Return m_AlarmGroups
        End Get
        Set(value As String())
            Dim AlarmGroup As String
            Dim SortedGroups As New List(Of Object)
            SyncLock m_colAlarmGroups
                m_colAlarmGroups.Clear()
                For Each AlarmGroup In value
                    m_colAlarmGroups.Add(AlarmGroup, AlarmGroup)
                    SortedGroups.Add(AlarmGroup)
                Next
            End SyncLock
            If SortedGroups.Count > 0 Then
                SortedGroups.Sort()
                ' The sorted list is copied into a new array instead of reusing the caller's
                ' array, so the getter returns the sorted order. An empty input yields an empty
                ' array rather than Nothing.
                m_AlarmGroups = New String(SortedGroups.Count - 1) {}
                SortedGroups.CopyTo(m_AlarmGroups, 0)
            Else
                m_AlarmGroups = New String() {}
            End If
            ' Raised on every assignment, even when the groups are unchanged.
            PropertyChanged("AlarmGroups")
        End Set
    End Property

    Public Property NotificationActive As Boolean
        Get
            Return m_NotificationActive
        End Get
        Set(value As Boolean)
            Dim Changed As Boolean
            If value <> m_NotificationActive Then
                Changed = True
            End If
            m_NotificationActive = value
            If Changed Then
                PropertyChanged("NotificationActive")
            End If
        End Set
    End Property

#End Region

#Region "config timers and file"

#End Region

#Region "tag references"

    ''' <summary>
    ''' Returns triples of {direction, label, tag}. "in" marks the activation and recipient tags,
    ''' and "out" marks the alarm list and count tags. An entry is added only when its Use flag is
    ''' on and its tag name is not blank. For example, UseTagValueForSMSToNumber True with
    ''' TagForSMSToNumber "Pump.Alarm" adds {"in","SMS to","Pump.Alarm"}, while a tag of "  " adds
    ''' nothing.
    ''' </summary>
    Friend Function GetConfigTagReferences() As List(Of String())
        Dim ConfigTagReferencesList As New List(Of String())

        Try
            ' The two lambdas differ only in the direction text they write. Both add to the list
            ' captured from the enclosing function.
            Dim SetConfigTagReference1 = Sub(flag As Boolean, tag As String, what As String)
                                             If flag AndAlso Not String.IsNullOrWhiteSpace(tag) Then ConfigTagReferencesList.Add({"in", what, tag})
                                         End Sub
            Dim SetConfigTagReference2 = Sub(flag As Boolean, tag As String, what As String)
                                             If flag AndAlso Not String.IsNullOrWhiteSpace(tag) Then ConfigTagReferencesList.Add({"out", what, tag})
                                         End Sub

            SetConfigTagReference1(UseTagValueToActivateNotification, TagForActivateNotification, "activate")
            SetConfigTagReference1(UseTagValueForEMailToAddress, TagForEMailToAddress, "email to")
            SetConfigTagReference1(UseTagValueForEMailResendToAddress, TagForEMailResendToAddress, "email resend to")
            SetConfigTagReference1(UseTagValueForSMSToNumber, TagForSMSToNumber, "SMS to")
            SetConfigTagReference1(UseTagValueForSMSResendToNumber, TagForSMSResendToNumber, "SMS resend to")
            SetConfigTagReference1(UseTagValueForVoiceToNumber, TagForVoiceToNumber, "voice to")
            SetConfigTagReference1(UseTagValueForVoiceResendToNumber, TagForVoiceResendToNumber, "voice resend to")

            SetConfigTagReference2(UseTagValueForActiveAlarms, TagForActiveAlarms, "Active alarms")
            SetConfigTagReference2(UseTagValueForActiveNotAckedAlarms, TagForActiveNotAckedAlarms, "Active, not acked")
            SetConfigTagReference2(UseTagValueForActiveAckedAlarms, TagForActiveAckedAlarms, "Active, acked")
            SetConfigTagReference2(UseTagValueForNotActiveNotAckedAlarms, TagForNotActiveNotAckedAlarms, "Cleared, not acked")
            SetConfigTagReference2(UseTagValueForNotActiveAckedAlarms, TagForNotActiveAckedAlarms, "Cleared, acked")
            SetConfigTagReference2(UseTagValueForActiveAlarmsCount, TagForActiveAlarmsCount, "Active count")
            SetConfigTagReference2(UseTagValueForActiveNotAckedAlarmsCount, TagForActiveNotAckedAlarmsCount, "Active not-acked count")
            SetConfigTagReference2(UseTagValueForActiveAckedAlarmsCount, TagForActiveAckedAlarmsCount, "Active acked count")
            SetConfigTagReference2(UseTagValueForNotActiveNotAckedAlarmsCount, TagForNotActiveNotAckedAlarmsCount, "Cleared not-acked count")
            SetConfigTagReference2(UseTagValueForNotActiveAckedAlarmsCount, TagForNotActiveAckedAlarmsCount, "Cleared acked count")
            SetConfigTagReference2(UseTagValueForNumberOfActiveAlarmsInPeriod, TagForNumberOfActiveAlarmsInPeriod, "Active in period")
            SetConfigTagReference2(UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod, TagForNumberOfAlarmsStillActiveMoreThanPeriod, "Still active > period")
        Catch ex As Exception

        End Try

        Return ConfigTagReferencesList
    End Function
#End Region

#Region "Notification"


    ''' <summary>
    ''' Unlike the Include flags, these setters raise PropertyChanged on every assignment, whether
    ''' or not the value changed.
    ''' </summary>
    Public Property UseTagValueToActivateNotification As Boolean
        Get
            Return m_UseTagValueToActivateNotification
        End Get
        Set(value As Boolean)
            m_UseTagValueToActivateNotification = value
            PropertyChanged("UseTagValueToActivateNotification")
        End Set
    End Property

    Public Property TagForActivateNotification As String
        Get
            Return m_TagForActivateNotification
        End Get
        Set(value As String)
            m_TagForActivateNotification = value
            PropertyChanged("TagForActivateNotification")
        End Set
    End Property

#End Region


#Region "UI tag references"
#Region "Notification status"

    ''' <summary>
    ''' The checks run in a fixed order, and the first match wins: "inactive" when notification is
    ''' off, then the activation tag checks, then "error" when a system error is active for this
    ''' name, else "notifying". Any unexpected exception gives "na".
    ''' </summary>
    Friend Function GetUIStatus() As String
        Try
            If Not m_NotificationActive Then Return "inactive"
            If m_UseTagValueToActivateNotification Then
                If String.IsNullOrEmpty(m_TagForActivateNotification) Then Return "misconfigured"
                Try
                    ' The result is expected to have at least three elements. Element 1 holds the
                    ' tag values and element 2 their error codes, read by position with one entry
                    ' per requested tag.
                    Dim tagValueResult() As Object = OASTags.SyncReadTags("<TAG_CLIENT_CLASS_KEY>", "", New String() {m_TagForActivateNotification}, False, True)
                    If tagValueResult Is Nothing OrElse tagValueResult.Length < 3 Then Return "misconfigured"

                    Dim TagObjects() As Object = tagValueResult(1)
                    Dim TagErrors() As Integer = tagValueResult(2)
                    If TagObjects Is Nothing OrElse TagErrors Is Nothing OrElse TagObjects.Length < 1 OrElse TagErrors.Length < 1 Then Return "misconfigured"
                    ' A nonzero error code for the activation tag counts as a configuration
                    ' problem, not as "inactive".
                    If TagErrors(0) <> 0 Then Return "misconfigured"
                    ' A missing value or a value that converts to False means the configured tag
                    ' has switched notification off. For example, a reading of 0 with error code 0
                    ' returns "inactive". A value that CBool cannot convert throws and is caught
                    ' below as "misconfigured".
                    If TagObjects(0) Is Nothing OrElse CBool(TagObjects(0)) = False Then Return "inactive"
                Catch
                    Return "misconfigured"
                End Try
            End If
            ' This check is reached only when notification is active and, if tag activation is
            ' used, the tag read as True.
            If OASLogs.HasActiveSystemError("AlarmNotification", m_Name) Then Return "error"
            Return "notifying"
        Catch
            Return "na"
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Returns {label, tag} pairs for the tags the configuration currently uses. Unlike
    ''' GetConfigTagReferences, recipient tags are listed only when their channel (email, SMS or
    ''' voice) is enabled, and blank or Nothing tag names are still listed, with Nothing shown as
    ''' "". For example, with SMS off but UseTagValueForSMSToNumber on, the SMS tag appears there
    ''' but not here.
    ''' </summary>
    Friend Function GetActiveTagReferences() As List(Of String())
        Dim tagList As New List(Of String())
        Try
            If m_UseTagValueToActivateNotification Then
                tagList.Add(New String() {"activate-notification tag", If(m_TagForActivateNotification, "")})
            End If
            If m_EMailAlarms Then
                If m_UseTagValueForEMailToAddress Then
                    tagList.Add(New String() {"email To-address tag", If(m_TagForEMailToAddress, "")})
                End If
                If m_UseTagValueForEMailResendToAddress Then
                    tagList.Add(New String() {"email resend To-address tag", If(m_TagForEMailResendToAddress, "")})
                End If
            End If
            If m_SMSAlarms Then
                If m_UseTagValueForSMSToNumber Then
                    tagList.Add(New String() {"SMS To-number tag", If(m_TagForSMSToNumber, "")})
                End If
                If m_UseTagValueForSMSResendToNumber Then
                    tagList.Add(New String() {"SMS resend To-number tag", If(m_TagForSMSResendToNumber, "")})
                End If
            End If
            If m_VoiceAlarms Then
                If m_UseTagValueForVoiceToNumber Then
                    tagList.Add(New String() {"voice To-number tag", If(m_TagForVoiceToNumber, "")})
                End If
                If m_UseTagValueForVoiceResendToNumber Then
                    tagList.Add(New String() {"voice resend To-number tag", If(m_TagForVoiceResendToNumber, "")})
                End If
            End If
        Catch : End Try
        Return tagList
    End Function


#End Region
End Class

#End If
