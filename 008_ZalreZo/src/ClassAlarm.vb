' Holds the live state of one alarm or operator event, including values, timestamps,
' acknowledgement and comment, and turns each new reading into a state transition. Callers build
' it with one of two constructors and then pass every new reading to SetState. SetState's Boolean
' result tells them whether the change is worth reporting. SetAck and SetComment apply operator
' actions and notify OASAlarms. The object persists through ISerializable under a numbered key
' scheme. GetAlarmAsArray and GetHeader give matching 23-column views of it, either as an Object()
' row or as a BrilaRel.Alarm_Data_Raw.
Option Strict On
Option Explicit On

Imports System
Imports System.Runtime
Imports System.Runtime.Serialization 'https://msdn.microsoft.com/en-us/library/ty01x675(v=vs.110).aspx
''' <summary>
''' Because the class implements ISerializable, the formatter calls GetObjectData to write and the
''' protected New(info, context) to read. The field initializers below still run before that
''' constructor body, so keys missing from older streams keep those defaults.
''' </summary>
<Serializable()> Friend Class ClassAlarm
    Implements ISerializable

    Private m_AlarmID As String
    Private m_AlarmType As String
    Private m_Group As String
    Private m_Priority As Integer
    Private m_Text As String
    Private m_Units As String
    Private m_Active As Boolean
    Private m_TimeDelay As Integer
    Private m_Acked As Boolean
    Private m_AlarmValue As Double
    Private m_ClearedValue As Double
    Private m_AlarmDateTime As DateTime
    ''' <summary>
    ''' DateTime.MinValue here and in m_AckedDateTime means not yet cleared or not yet acknowledged.
    ''' SetState writes MinValue back whenever it resets those states.
    ''' </summary>
    Private m_ClearedDateTime As DateTime = DateTime.MinValue
    Private m_AckedDateTime As DateTime = DateTime.MinValue
    Private m_AckedUser As String
    Private m_AdditionalAlarmLogDataInteger01 As Integer
    Private m_AdditionalAlarmLogDataInteger02 As Integer
    Private m_AdditionalAlarmLogDataInteger03 As Integer
    Private m_AdditionalAlarmLogDataInteger04 As Integer
    Private m_AdditionalAlarmLogDataInteger05 As Integer
    Private m_AdditionalAlarmLogDataInteger06 As Integer
    Private m_AdditionalAlarmLogDataInteger07 As Integer
    Private m_AdditionalAlarmLogDataInteger08 As Integer
    Private m_TagName As String = ""
    Private m_TagReference As String = ""
    Private m_TagParameter As String = ""
    Private m_AlarmLimit As Double
    ''' <summary>
    ''' These start empty so that streams older than version 5, which have no Document or Comment
    ''' keys, still load with a blank comment. SetComment treats a blank comment as addable.
    ''' </summary>
    Private m_Document As String = ""
    Private m_Comment As String = ""
    ''' <summary>
    ''' Only SetComment and deserialization set this field. Neither constructor fills it, so a
    ''' comment passed into a constructor has no recorded author until SetComment changes it.
    ''' </summary>
    Private m_LastUserForComment As String = ""
    ''' <summary>
    ''' SetAck passes this value with the current clock to ModuleCommon_Utils.AddHoursToDate.
    ''' SetState replaces it on every call.
    ''' </summary>
    Private m_TimeOffset As Integer = 0

    ''' <summary>
    ''' Creates a fresh occurrence. The alarm starts unacknowledged, m_ClearedValue is 0, both the
    ''' cleared and acked times are MinValue, and m_AckedUser stays Nothing.
    ''' </summary>
    Public Sub New(localAlarmID As String, localAlarmType As String, localGroup As String, localPriority As Integer, localText As String, localUnits As String, localActive As Boolean, localValue As Double, localDateTime As DateTime, localTimeDelay As Integer, localAdditionalAlarmLogDataInteger01 As Integer, localAdditionalAlarmLogDataInteger02 As Integer, localAdditionalAlarmLogDataInteger03 As Integer, localAdditionalAlarmLogDataInteger04 As Integer, localAdditionalAlarmLogDataInteger05 As Integer, localAdditionalAlarmLogDataInteger06 As Integer, localAdditionalAlarmLogDataInteger07 As Integer, localAdditionalAlarmLogDataInteger08 As Integer, localTagName As String, localTagReference As String, localTagParameter As String, localAlarmLimit As Double, localDocument As String, localComment As String, localTimeOffset As Integer)
        m_AlarmID = localAlarmID
        m_AlarmType = localAlarmType
        m_Group = localGroup
        m_Text = localText
        m_Units = localUnits
        m_Priority = localPriority
        m_Active = localActive
        m_AlarmValue = localValue
        m_AlarmDateTime = localDateTime
        m_TimeDelay = localTimeDelay
        m_Acked = False
        m_AdditionalAlarmLogDataInteger01 = localAdditionalAlarmLogDataInteger01
        m_AdditionalAlarmLogDataInteger02 = localAdditionalAlarmLogDataInteger02
        m_AdditionalAlarmLogDataInteger03 = localAdditionalAlarmLogDataInteger03
        m_AdditionalAlarmLogDataInteger04 = localAdditionalAlarmLogDataInteger04
        m_AdditionalAlarmLogDataInteger05 = localAdditionalAlarmLogDataInteger05
        m_AdditionalAlarmLogDataInteger06 = localAdditionalAlarmLogDataInteger06
        m_AdditionalAlarmLogDataInteger07 = localAdditionalAlarmLogDataInteger07
        m_AdditionalAlarmLogDataInteger08 = localAdditionalAlarmLogDataInteger08
        m_TagName = localTagName
        m_TagReference = localTagReference
        m_TagParameter = localTagParameter
        m_AlarmLimit = localAlarmLimit
        m_Document = localDocument
        m_Comment = localComment
        m_TimeOffset = localTimeOffset
    End Sub

    ''' <summary>
    ''' Restores a fully known state, including the acknowledgement and clear details. Like the
    ''' other constructor, it leaves m_LastUserForComment empty.
    ''' </summary>
    Public Sub New(localAlarmID As String, localAlarmType As String, localGroup As String, localPriority As Integer, localText As String, localUnits As String, localActive As Boolean, localValue As Double, localDateTime As DateTime, localTimeDelay As Integer, localAcked As Boolean, localClearedValue As Double, localClearedDateTime As DateTime, localAckedDateTime As DateTime, localAckedUser As String, localAdditionalAlarmLogDataInteger01 As Integer, localAdditionalAlarmLogDataInteger02 As Integer, localAdditionalAlarmLogDataInteger03 As Integer, localAdditionalAlarmLogDataInteger04 As Integer, localAdditionalAlarmLogDataInteger05 As Integer, localAdditionalAlarmLogDataInteger06 As Integer, localAdditionalAlarmLogDataInteger07 As Integer, localAdditionalAlarmLogDataInteger08 As Integer, localTagName As String, localTagReference As String, localTagParameter As String, localAlarmLimit As Double, localDocument As String, localComment As String, localTimeOffset As Integer)
        m_AlarmID = localAlarmID
        m_AlarmType = localAlarmType
        m_Group = localGroup
        m_Text = localText
        m_Units = localUnits
        m_Priority = localPriority
        m_Active = localActive
        m_AlarmValue = localValue
        m_ClearedValue = localClearedValue
        m_AlarmDateTime = localDateTime
        m_TimeDelay = localTimeDelay
        m_Acked = localAcked
        m_ClearedDateTime = localClearedDateTime
        m_AckedDateTime = localAckedDateTime
        m_AckedUser = localAckedUser
        m_AdditionalAlarmLogDataInteger01 = localAdditionalAlarmLogDataInteger01
        m_AdditionalAlarmLogDataInteger02 = localAdditionalAlarmLogDataInteger02
        m_AdditionalAlarmLogDataInteger03 = localAdditionalAlarmLogDataInteger03
        m_AdditionalAlarmLogDataInteger04 = localAdditionalAlarmLogDataInteger04
        m_AdditionalAlarmLogDataInteger05 = localAdditionalAlarmLogDataInteger05
        m_AdditionalAlarmLogDataInteger06 = localAdditionalAlarmLogDataInteger06
        m_AdditionalAlarmLogDataInteger07 = localAdditionalAlarmLogDataInteger07
        m_AdditionalAlarmLogDataInteger08 = localAdditionalAlarmLogDataInteger08
        m_TagName = localTagName
        m_TagReference = localTagReference
        m_TagParameter = localTagParameter
        m_AlarmLimit = localAlarmLimit
        m_Document = localDocument
        m_Comment = localComment
        m_TimeOffset = localTimeOffset
    End Sub

    Public ReadOnly Property AlarmID() As String
        Get
            Return m_AlarmID
        End Get
    End Property

    Public ReadOnly Property AlarmType() As String
        Get
            Return m_AlarmType
        End Get
    End Property

    Public ReadOnly Property [Group]() As String
        Get
            Return m_Group
        End Get
    End Property

    Public ReadOnly Property Priority() As Integer
        Get
            Return m_Priority
        End Get
    End Property

    ''' <summary>
    ''' Text, Units and Comment are the only writable properties. Setting Comment directly skips the
    ''' permission checks and the OASAlarms notification that SetComment performs.
    ''' </summary>
    Public Property Text() As String
        Get
            Return m_Text
        End Get
        Set(value As String)
            m_Text = value
        End Set
    End Property

    Public Property Units() As String
        Get
            Return m_Units
        End Get
        Set(value As String)
            m_Units = value
        End Set
    End Property

    Public ReadOnly Property Active() As Boolean
        Get
            Return m_Active
        End Get
    End Property

    Public ReadOnly Property Acked() As Boolean
        Get
            Return m_Acked
        End Get
    End Property

    Public ReadOnly Property AlarmValue() As Double
        Get
            Return m_AlarmValue
        End Get
    End Property

    Public ReadOnly Property ClearedValue() As Double
        Get
            Return m_ClearedValue
        End Get
    End Property

    Public ReadOnly Property AlarmDateTime() As DateTime
        Get
            Return m_AlarmDateTime
        End Get
    End Property

    Public ReadOnly Property ClearedDateTime() As DateTime
        Get
            Return m_ClearedDateTime
        End Get
    End Property

    Public ReadOnly Property AckedDateTime() As DateTime
        Get
            Return m_AckedDateTime
        End Get
    End Property

    Public ReadOnly Property AckedUser() As String
        Get
            Return m_AckedUser
        End Get
    End Property

    Public ReadOnly Property TimeDelay() As Integer
        Get
            Return m_TimeDelay
        End Get
    End Property

    Public ReadOnly Property AdditionalAlarmLogDataInteger01() As Integer
        Get
            Return m_AdditionalAlarmLogDataInteger01
        End Get
    End Property

    Public ReadOnly Property AdditionalAlarmLogDataInteger02() As Integer
        Get
            Return m_AdditionalAlarmLogDataInteger02
        End Get
    End Property

    Public ReadOnly Property AdditionalAlarmLogDataInteger03() As Integer
        Get
            Return m_AdditionalAlarmLogDataInteger03
        End Get
    End Property

    Public ReadOnly Property AdditionalAlarmLogDataInteger04() As Integer
        Get
            Return m_AdditionalAlarmLogDataInteger04
        End Get
    End Property

    Public ReadOnly Property AdditionalAlarmLogDataInteger05() As Integer
        Get
            Return m_AdditionalAlarmLogDataInteger05
        End Get
    End Property

    Public ReadOnly Property AdditionalAlarmLogDataInteger06() As Integer
        Get
            Return m_AdditionalAlarmLogDataInteger06
        End Get
    End Property

    Public ReadOnly Property AdditionalAlarmLogDataInteger07() As Integer
        Get
            Return m_AdditionalAlarmLogDataInteger07
        End Get
    End Property

    Public ReadOnly Property AdditionalAlarmLogDataInteger08() As Integer
        Get
            Return m_AdditionalAlarmLogDataInteger08
        End Get
    End Property

    Public ReadOnly Property TagName() As String
        Get
            Return m_TagName
        End Get
    End Property

    Public ReadOnly Property TagReference() As String
        Get
            Return m_TagReference
        End Get
    End Property

    Public ReadOnly Property TagParameter() As String
        Get
            Return m_TagParameter
        End Get
    End Property

    Public ReadOnly Property AlarmLimit() As Double
        Get
            Return m_AlarmLimit
        End Get
    End Property

    Public ReadOnly Property Document() As String
        Get
            Return m_Document
        End Get
    End Property

    Public Property Comment() As String
        Get
            Return m_Comment
        End Get
        Set(value As String)
            m_Comment = value
        End Set
    End Property

    Public ReadOnly Property TimeOffset() As Integer
        Get
            Return m_TimeOffset
        End Get
    End Property

    ''' <summary>
    ''' Applies a new reading and returns True when the change should be reported. Reportable
    ''' changes are: a group or priority change, any Operator Event update, a forced new alarm, an
    ''' active/inactive transition, or a forced repost as unacknowledged. Text, units, time delay,
    ''' time offset, m_Active and the eight extra integers are overwritten on every call without
    ''' affecting the result. Example: an inactive alarm that receives localActive True with no
    ''' forcing flags stamps m_AlarmDateTime with localDateTime, clears ack and clear data, and
    ''' returns True. Repeating that call while the alarm is still active returns False unless group
    ''' or priority differ.
    ''' </summary>
    Friend Function SetState(localGroup As String, localPriority As Integer, localText As String, localUnits As String, localActive As Boolean, localValue As Double, localDateTime As DateTime, localTimeDelay As Integer, forceNewAlarm As Boolean, repostWithUnAckedState As Boolean, localAdditionalAlarmLogDataInteger01 As Integer, localAdditionalAlarmLogDataInteger02 As Integer, localAdditionalAlarmLogDataInteger03 As Integer, localAdditionalAlarmLogDataInteger04 As Integer, localAdditionalAlarmLogDataInteger05 As Integer, localAdditionalAlarmLogDataInteger06 As Integer, localAdditionalAlarmLogDataInteger07 As Integer, localAdditionalAlarmLogDataInteger08 As Integer, forceAlarmDateTime As Boolean, localAlarmDateTime As DateTime, forceAcked As Boolean, localAlarmLimit As Double, localTimeOffset As Integer) As Boolean

        m_AdditionalAlarmLogDataInteger01 = localAdditionalAlarmLogDataInteger01
        m_AdditionalAlarmLogDataInteger02 = localAdditionalAlarmLogDataInteger02
        m_AdditionalAlarmLogDataInteger03 = localAdditionalAlarmLogDataInteger03
        m_AdditionalAlarmLogDataInteger04 = localAdditionalAlarmLogDataInteger04
        m_AdditionalAlarmLogDataInteger05 = localAdditionalAlarmLogDataInteger05
        m_AdditionalAlarmLogDataInteger06 = localAdditionalAlarmLogDataInteger06
        m_AdditionalAlarmLogDataInteger07 = localAdditionalAlarmLogDataInteger07
        m_AdditionalAlarmLogDataInteger08 = localAdditionalAlarmLogDataInteger08

        m_TimeOffset = localTimeOffset

        Dim LocalAlarmChanged As Boolean = False

        ' Each comparison must run before its assignment; otherwise the old value is lost and the
        ' change goes unreported.
        If m_Group <> localGroup Then
            LocalAlarmChanged = True
        End If
        m_Group = localGroup

        If m_Priority <> localPriority Then
            LocalAlarmChanged = True
        End If
        m_Priority = localPriority

        m_Text = localText
        m_Units = localUnits

        ' Operator Event entries are treated as a new event on every call. They always report a
        ' change, take the new value and timestamps, and drop any acknowledgement or clear,
        ' whatever forceNewAlarm or m_Active hold. m_AlarmLimit is not updated on this path.
        If m_AlarmType = "Operator Event" Then
            LocalAlarmChanged = True
            m_AlarmValue = localValue
            ' With forceAlarmDateTime, the event time comes from localAlarmDateTime and
            ' localDateTime becomes the acknowledged time. m_Acked is still set False just below.
            If forceAlarmDateTime = True Then
                m_AlarmDateTime = localAlarmDateTime
                m_AckedDateTime = localDateTime
            Else
                m_AlarmDateTime = localDateTime
                m_AckedDateTime = DateTime.MinValue
            End If
            m_Acked = False
            m_ClearedValue = 0.0#
            m_ClearedDateTime = DateTime.MinValue
            m_AckedUser = ""
        Else
            ' forceNewAlarm restarts the occurrence even when the active state has not changed.
            ' Both of its sub-branches clear the acked user and the comment.
            If forceNewAlarm = True Then
                LocalAlarmChanged = True
                m_AlarmValue = localValue
                m_AlarmLimit = localAlarmLimit
                ' With forced timestamps and forceAcked, the alarm comes back acknowledged at
                ' localDateTime. Without forceAcked it is unacknowledged and, if localActive is
                ' False, is marked cleared at localDateTime with localValue.
                If forceAlarmDateTime = True Then
                    m_AlarmDateTime = localAlarmDateTime
                    If forceAcked = True Then
                        m_AckedDateTime = localDateTime
                        m_Acked = True
                    Else
                        m_AckedDateTime = DateTime.MinValue
                        m_Acked = False
                        If localActive = False Then
                            m_ClearedValue = localValue
                            m_ClearedDateTime = localDateTime
                        End If
                    End If
                    m_Active = localActive
                Else
                    m_AlarmDateTime = localDateTime
                    m_AckedDateTime = DateTime.MinValue
                    m_Acked = False
                    m_ClearedValue = 0.0#
                    m_ClearedDateTime = DateTime.MinValue
                End If
                m_AckedUser = ""
                m_Comment = ""
            ElseIf m_Active <> localActive Then
                LocalAlarmChanged = True
                If localActive = True Then
                    m_AlarmValue = localValue
                    m_AlarmLimit = localAlarmLimit
                    ' forceAcked only chooses the acknowledged timestamp here; m_Acked is still
                    ' set False below.
                    If forceAlarmDateTime = True Then
                        m_AlarmDateTime = localAlarmDateTime
                        If forceAcked = True Then
                            m_AckedDateTime = localDateTime
                        Else
                            m_AckedDateTime = DateTime.MinValue
                        End If
                    Else
                        m_AlarmDateTime = localDateTime
                        m_AckedDateTime = DateTime.MinValue
                    End If
                    m_Acked = False
                    m_ClearedValue = 0.0#
                    m_ClearedDateTime = DateTime.MinValue
                    m_AckedUser = ""
                    m_Comment = ""
                Else
                    m_ClearedValue = localValue
                    m_ClearedDateTime = localDateTime
                End If
            ElseIf repostWithUnAckedState = True Then
                LocalAlarmChanged = True
                m_Acked = False
                m_AckedDateTime = DateTime.MinValue
                m_AckedUser = ""
            End If
        End If

        ' This is assigned after the branches because the transition test above compares against
        ' the previous m_Active.
        m_Active = localActive
        m_TimeDelay = localTimeDelay

        Return LocalAlarmChanged

    End Function

    ''' <summary>
    ''' Uses the same permission rule as CheckIfCanEditComment: a blank comment needs AllowAdd, and
    ''' an existing one needs AllowEdit or the same User who last set it. Example: with comment "x"
    ''' last set by A and AllowEdit False, User B gets False, while User A writing "y" gets True.
    ''' </summary>
    Friend Function SetComment(NewComment As String, AllowAdd As Boolean, AllowEdit As Boolean, User As String) As Boolean
        Dim ReturnValue As Boolean = False

        If m_Comment = "" Then
            If AllowAdd = False Then
                Return False
            End If
        Else
            If AllowEdit = False AndAlso User <> m_LastUserForComment Then
                Return False
            End If
        End If

        ' Resubmitting the same text returns False and keeps the recorded author, even though
        ' permission was granted. Clearing the comment to an empty string goes through the edit
        ' rule, and the next write then needs AllowAdd.
        If NewComment <> m_Comment Then
            m_Comment = NewComment
            m_LastUserForComment = User
            ReturnValue = True
            OASAlarms.AddAlarmIDForAEComment(m_AlarmID, m_Comment)
        End If

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Performs the permission check of SetComment without changing anything, so keep the two in
    ''' step when the rule changes. An existing comment whose m_LastUserForComment is still empty,
    ''' as after construction, matches a User that is an empty string.
    ''' </summary>
    Friend Function CheckIfCanEditComment(AllowAdd As Boolean, AllowEdit As Boolean, User As String) As Boolean

        If m_Comment = "" Then
            If AllowAdd = True Then
                Return True
            End If
            Return False
        End If

        If AllowEdit = True Then
            Return True
        End If

        If User = m_LastUserForComment Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' VB's = treats Nothing as equal to an empty string, so a Nothing comment also counts as
    ''' blank, both here and in the permission checks.
    ''' </summary>
    Friend Function CommentIsBlank() As Boolean
        If m_Comment = "" Then
            Return True
        End If
        Return False
    End Function

    Friend Function LastUserForComment() As String
        Return m_LastUserForComment
    End Function

    ''' <summary>
    ''' Only the first acknowledgement records the time and user, notifies
    ''' OASAlarms.AddAlarmIDForAEAck and returns True. Later calls return False and keep the
    ''' original user and time. The clock reading is UTC or local according to TimeStampIsUTC, and
    ''' is then passed with m_TimeOffset to ModuleCommon_Utils.AddHoursToDate.
    ''' </summary>
    Friend Function SetAck(localAckedUser As String) As Boolean
        Dim ReturnValue As Boolean = False
        If m_Acked = False Then
            If TimeStampIsUTC = True Then
                m_AckedDateTime = DateTime.UtcNow
            Else
                m_AckedDateTime = DateTime.Now
            End If
            m_AckedDateTime = ModuleCommon_Utils.AddHoursToDate(m_AckedDateTime, m_TimeOffset)
            m_AckedUser = localAckedUser
            OASAlarms.AddAlarmIDForAEAck(m_AlarmID)
            ReturnValue = True
        End If
        ' This sits outside the If, so the flag ends True after every call, whether or not this
        ' call recorded the acknowledgement.
        m_Acked = True
        Return ReturnValue
    End Function

    'This serialization code writes pairs of values as follows:
    'Name of value (String) - Value. When reading the data back, each variable is handled explicitly.
    'This way it doesn't matter in what order the values appear. Any values not known in this version of the program are
    'simply skipped by this code
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' A missing key or a type mismatch throws and stops reading at that key. Fields already
        ' read keep their values, the rest keep their initializers, and construction still
        ' completes.
        Try
            ' Each block reads only keys written since that version. For example, a version 3
            ' stream fills fields up to the extra integers 06 to 08, and leaves Units, AlarmLimit,
            ' Document, Comment, LastUserForComment and TimeOffset at their defaults.
            Dim VersionNumber As Integer = info.GetInt32("AlarmVersionNumber")

            If VersionNumber >= 1 Then

                m_AlarmID = info.GetString("AlarmID")
                m_AlarmType = info.GetString("AlarmType")
                m_Group = info.GetString("Group")
                m_Priority = info.GetInt32("Priority")
                m_Text = info.GetString("Text")

                m_Active = info.GetBoolean("Active")
                m_TimeDelay = info.GetInt32("TimeDelay")
                m_Acked = info.GetBoolean("Acked")
                m_AlarmValue = info.GetDouble("AlarmValue")
                m_ClearedValue = info.GetDouble("ClearedValue")
                m_AlarmDateTime = info.GetDateTime("AlarmDateTime")
                m_ClearedDateTime = info.GetDateTime("ClearedDateTime")
                m_AckedDateTime = info.GetDateTime("AckedDateTime")

                m_AdditionalAlarmLogDataInteger01 = info.GetInt32("AdditionalAlarmLogDataInteger01")
                m_AdditionalAlarmLogDataInteger02 = info.GetInt32("AdditionalAlarmLogDataInteger02")
                m_AdditionalAlarmLogDataInteger03 = info.GetInt32("AdditionalAlarmLogDataInteger03")
                m_AdditionalAlarmLogDataInteger04 = info.GetInt32("AdditionalAlarmLogDataInteger04")
                m_AdditionalAlarmLogDataInteger05 = info.GetInt32("AdditionalAlarmLogDataInteger05")

                m_TagName = info.GetString("TagName")
                m_TagReference = info.GetString("TagReference")
                m_TagParameter = info.GetString("TagParameter")

            End If

            If VersionNumber >= 2 Then

                m_AckedUser = info.GetString("AckedUser")

            End If

            If VersionNumber >= 3 Then

                m_AdditionalAlarmLogDataInteger06 = info.GetInt32("AdditionalAlarmLogDataInteger06")
                m_AdditionalAlarmLogDataInteger07 = info.GetInt32("AdditionalAlarmLogDataInteger07")
                m_AdditionalAlarmLogDataInteger08 = info.GetInt32("AdditionalAlarmLogDataInteger08")

            End If

            If VersionNumber >= 4 Then

                m_Units = info.GetString("Units")

            End If

            If VersionNumber >= 5 Then

                m_AlarmLimit = info.GetDouble("AlarmLimit")
                m_Document = info.GetString("Document")
                m_Comment = info.GetString("Comment")

            End If

            If VersionNumber >= 6 Then
                m_LastUserForComment = info.GetString("LastUserForComment")
            End If

            If VersionNumber >= 7 Then

                m_TimeOffset = info.GetInt32("TimeOffset")

            End If

        Catch ex As Exception

        End Try

    End Sub

    'Only used because the class is marked as serializable.
    Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) _
            Implements ISerializable.GetObjectData

        ' Writes every key and stamps version 7. Adding a field means raising this number and
        ' adding a matching If VersionNumber >= block in the deserialization constructor, so that
        ' older streams still load.
        Dim VersionNumber As Integer = 7
        info.AddValue("AlarmVersionNumber", VersionNumber)
        info.AddValue("AlarmID", m_AlarmID)
        info.AddValue("AlarmType", m_AlarmType)
        info.AddValue("Group", m_Group)
        info.AddValue("Priority", m_Priority)
        info.AddValue("Text", m_Text)

        info.AddValue("Active", m_Active)
        info.AddValue("TimeDelay", m_TimeDelay)
        info.AddValue("Acked", m_Acked)
        info.AddValue("AlarmValue", m_AlarmValue)
        info.AddValue("ClearedValue", m_ClearedValue)
        info.AddValue("AlarmDateTime", m_AlarmDateTime)
        info.AddValue("ClearedDateTime", m_ClearedDateTime)
        info.AddValue("AckedDateTime", m_AckedDateTime)

        info.AddValue("AdditionalAlarmLogDataInteger01", m_AdditionalAlarmLogDataInteger01)
        info.AddValue("AdditionalAlarmLogDataInteger02", m_AdditionalAlarmLogDataInteger02)
        info.AddValue("AdditionalAlarmLogDataInteger03", m_AdditionalAlarmLogDataInteger03)
        info.AddValue("AdditionalAlarmLogDataInteger04", m_AdditionalAlarmLogDataInteger04)
        info.AddValue("AdditionalAlarmLogDataInteger05", m_AdditionalAlarmLogDataInteger05)
        info.AddValue("AdditionalAlarmLogDataInteger06", m_AdditionalAlarmLogDataInteger06)
        info.AddValue("AdditionalAlarmLogDataInteger07", m_AdditionalAlarmLogDataInteger07)
        info.AddValue("AdditionalAlarmLogDataInteger08", m_AdditionalAlarmLogDataInteger08)

        info.AddValue("TagName", m_TagName)
        info.AddValue("TagReference", m_TagReference)
        info.AddValue("TagParameter", m_TagParameter)

        info.AddValue("AckedUser", m_AckedUser)

        info.AddValue("Units", m_Units)
        info.AddValue("AlarmLimit", m_AlarmLimit)

        info.AddValue("Document", m_Document)
        info.AddValue("Comment", m_Comment)
        info.AddValue("LastUserForComment", m_LastUserForComment)
        info.AddValue("TimeOffset", m_TimeOffset)

    End Sub

    ''' <summary>
    ''' Returns either a BrilaRel.Alarm_Data_Raw or an Object() row whose 23 entries follow
    ''' GetHeader's column order. The eight extra integers appear in neither form. Any reordering
    ''' here must be mirrored in GetHeader so clients pair names with values correctly.
    ''' </summary>
    Friend Function GetAlarmAsArray(UseProtoBuf As Boolean) As Object
        If UseProtoBuf = True Then
            Dim TempAlarm As New BrilaRel.Alarm_Data_Raw With {
                .AlarmID = m_AlarmID,
                .AlarmType = m_AlarmType,
                .Group = m_Group,
                .Priority = m_Priority,
                .Text = m_Text,
                .Active = m_Active,
                .Acked = m_Acked,
                .AlarmLimit = m_AlarmLimit,
                .AlarmValue = m_AlarmValue,
                .ClearedValue = m_ClearedValue,
                .AlarmDateTime = m_AlarmDateTime,
                .ClearedDateTime = m_ClearedDateTime,
                .AckedDateTime = m_AckedDateTime,
                .AckedUser = m_AckedUser,
                .TimeDelay = m_TimeDelay,
                .TimeOffset = m_TimeOffset,
                .Units = m_Units,
                .Document = m_Document,
                .Comment = m_Comment,
                .LastUserForComment = m_LastUserForComment,
                .TagName = m_TagName,
                .TagReference = m_TagReference,
                .TagParameter = m_TagParameter
                }
            Return TempAlarm
        Else
            ' Index 0 is AlarmID and index 22 is TagParameter, matching GetHeader position for
            ' position.
            Return New Object() {m_AlarmID, m_AlarmType, m_Group, m_Priority, m_Text,
                          m_Active, m_Acked, m_AlarmLimit, m_AlarmValue,
                          m_ClearedValue, m_AlarmDateTime, m_ClearedDateTime, m_AckedDateTime, m_AckedUser, m_TimeDelay,
                          m_TimeOffset, m_Units, m_Document, m_Comment, m_LastUserForComment, m_TagName, m_TagReference, m_TagParameter}
        End If
    End Function

    ''' <summary>
    ''' Both branches return the same 23 names. The array literal in the protobuf branch is inferred
    ''' as String() while the other branch is Object(), so callers receive different runtime array
    ''' types.
    ''' </summary>
    Friend Function GetHeader(UseProtobuf As Boolean) As Object
        If UseProtobuf = True Then
            Return {"AlarmID", "AlarmType", "Group", "Priority", "Text",
                          "Active", "Acked", "AlarmLimit", "AlarmValue",
                          "ClearedValue", "AlarmDateTime", "ClearedDateTime", "AckedDateTime", "AckedUser", "TimeDelay",
                          "TimeOffset", "Units", "Document", "Comment", "LastUserForComment", "TagName", "TagReference", "TagParameter"}
        Else
            Return New Object() {"AlarmID", "AlarmType", "Group", "Priority", "Text",
                          "Active", "Acked", "AlarmLimit", "AlarmValue",
                          "ClearedValue", "AlarmDateTime", "ClearedDateTime", "AckedDateTime", "AckedUser", "TimeDelay",
                          "TimeOffset", "Units", "Document", "Comment", "LastUserForComment", "TagName", "TagReference", "TagParameter"}
        End If
    End Function

End Class
