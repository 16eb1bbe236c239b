' Holds the values that describe one alarm, set once through one of five constructors and then
' read back through properties. Each constructor takes the previous one's arguments plus more, so
' a field that a shorter constructor omits keeps its declared default: empty strings for the tag,
' document and comment fields, zero for the numbers, and Nothing for the units. After construction
' only two values can change: Comment has a public setter, and the time stamp can be replaced
' through the Friend SetDateTime. The explicit alarm date/time and its force flag are set only by
' the longest constructor.
Imports System.Data.Common
Imports System.Net.Security
Imports CallaTec.OASDBEngine

''' <summary>
''' Declared without an access modifier, so the class is Friend and visible only inside its own
''' assembly, even though its members are Public.
''' </summary>
Class ClassAlarmToProcess
    Private m_AlarmID As String
    Private m_AlarmType As String
    Private m_Group As String
    Private m_Priority As Integer
    Private m_Text As String
    ''' <summary>
    ''' Has no initializer, so it stays Nothing when one of the first three constructors is used,
    ''' and Units then returns Nothing rather than an empty string.
    ''' </summary>
    Private m_Units As String
    Private m_Active As Boolean
    Private m_Value As Double
    ''' <summary>
    ''' Besides m_Comment, this is the only field that can change after construction, through
    ''' SetDateTime.
    ''' </summary>
    Private m_DateTime As DateTime
    ''' <summary>
    ''' Keeps the default Date value (DateTime.MinValue, midnight on 1 January 0001) unless the
    ''' fifth constructor supplies one.
    ''' </summary>
    Private m_AlarmDateTime As DateTime
    ''' <summary>
    ''' Is False for every object built with one of the first four constructors, because only the
    ''' fifth one assigns it.
    ''' </summary>
    Private m_ForceAlarmDateTime As Boolean
    Private m_TimeDelay As Integer
    Private m_AckDirectly As Boolean
    Private m_ForceNewAlarm As Boolean
    ''' <summary>
    ''' The eight integer slots stay 0 when the first constructor is used, since only the longer
    ''' constructors receive values for them.
    ''' </summary>
    Private m_AdditionalAlarmLogDataInteger01 As Integer
    Private m_AdditionalAlarmLogDataInteger02 As Integer
    Private m_AdditionalAlarmLogDataInteger03 As Integer
    Private m_AdditionalAlarmLogDataInteger04 As Integer
    Private m_AdditionalAlarmLogDataInteger05 As Integer
    Private m_AdditionalAlarmLogDataInteger06 As Integer
    Private m_AdditionalAlarmLogDataInteger07 As Integer
    Private m_AdditionalAlarmLogDataInteger08 As Integer
    ''' <summary>
    ''' These tag strings start as "" so that objects from the first constructor return empty
    ''' strings here rather than Nothing.
    ''' </summary>
    Private m_TagName As String = ""
    Private m_TagReference As String = ""
    Private m_TagParameter As String = ""
    ''' <summary>
    ''' Stays 0 for the first two constructors, which take no offset argument.
    ''' </summary>
    Private m_TimeStampOffsetHours As Integer = 0
    ''' <summary>
    ''' Is 0.0 for the first three constructors, which take no limit argument.
    ''' </summary>
    Private m_AlarmLimit As Double
    ''' <summary>
    ''' Document and Comment default to "" for objects from the first three constructors.
    ''' </summary>
    Private m_Document As String = ""
    Private m_Comment As String = ""

#Region "Class - ClassAlarmToProcess - Constructors / Destructor"
    ''' <summary>
    ''' Shortest form, with eleven arguments; the additional integers, tag strings, offset, limit,
    ''' document, comment, units and the forced alarm time all remain at their field defaults.
    ''' </summary>
    Public Sub New(ByVal localAlarmID As String, ByVal localAlarmType As String, ByVal localGroup As String,
                   ByVal localPriority As Integer, ByVal localText As String, ByVal localActive As Boolean,
                   ByVal localValue As Double, ByVal localDateTime As Date,
                   ByVal localTimeDelay As Integer, ByVal localAckDirectly As Boolean, ByVal localForceNewAlarm As Boolean)
        m_AlarmID = localAlarmID
        m_AlarmType = localAlarmType
        m_Group = localGroup
        m_Priority = localPriority
        m_Text = localText
        m_Active = localActive
        m_Value = localValue
        m_DateTime = localDateTime
        m_TimeDelay = localTimeDelay
        m_AckDirectly = localAckDirectly
        m_ForceNewAlarm = localForceNewAlarm
    End Sub

    ''' <summary>
    ''' Adds the eight integers and the three tag strings to the first form's arguments, for 22 in
    ''' all; passing Nothing for a tag string replaces the "" default with Nothing.
    ''' </summary>
    Public Sub New(ByVal localAlarmID As String, ByVal localAlarmType As String, ByVal localGroup As String,
                   ByVal localPriority As Integer, ByVal localText As String, ByVal localActive As Boolean,
                   ByVal localValue As Double, ByVal localDateTime As Date,
                   ByVal localTimeDelay As Integer, ByVal localAckDirectly As Boolean, ByVal localForceNewAlarm As Boolean,
                   ByVal localAdditionalAlarmLogDataInteger01 As Integer, ByVal localAdditionalAlarmLogDataInteger02 As Integer, ByVal localAdditionalAlarmLogDataInteger03 As Integer,
                   ByVal localAdditionalAlarmLogDataInteger04 As Integer, ByVal localAdditionalAlarmLogDataInteger05 As Integer, ByVal localAdditionalAlarmLogDataInteger06 As Integer,
                   ByVal localAdditionalAlarmLogDataInteger07 As Integer, ByVal localAdditionalAlarmLogDataInteger08 As Integer, ByVal localTagName As String,
                   ByVal localTagReference As String, ByVal localTagParameter As String)
        m_AlarmID = localAlarmID
        m_AlarmType = localAlarmType
        m_Group = localGroup
        m_Priority = localPriority
        m_Text = localText
        m_Active = localActive
        m_Value = localValue
        m_DateTime = localDateTime
        m_TimeDelay = localTimeDelay
        m_AckDirectly = localAckDirectly
        m_ForceNewAlarm = localForceNewAlarm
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
    End Sub

    ''' <summary>
    ''' Same as the 22-argument form plus a time stamp offset in hours, for 23 arguments; the other
    ''' overloads leave this value at 0.
    ''' </summary>
    Public Sub New(ByVal localAlarmID As String, ByVal localAlarmType As String, ByVal localGroup As String,
                   ByVal localPriority As Integer, ByVal localText As String, ByVal localActive As Boolean,
                   ByVal localValue As Double, ByVal localDateTime As Date,
                   ByVal localTimeDelay As Integer, ByVal localAckDirectly As Boolean, ByVal localForceNewAlarm As Boolean,
                   ByVal localAdditionalAlarmLogDataInteger01 As Integer, ByVal localAdditionalAlarmLogDataInteger02 As Integer, ByVal localAdditionalAlarmLogDataInteger03 As Integer,
                   ByVal localAdditionalAlarmLogDataInteger04 As Integer, ByVal localAdditionalAlarmLogDataInteger05 As Integer, ByVal localAdditionalAlarmLogDataInteger06 As Integer,
                   ByVal localAdditionalAlarmLogDataInteger07 As Integer, ByVal localAdditionalAlarmLogDataInteger08 As Integer, ByVal localTagName As String,
                   ByVal localTagReference As String, ByVal localTagParameter As String, ByVal localTimeStampOffsetHours As Integer)
        m_AlarmID = localAlarmID
        m_AlarmType = localAlarmType
        m_Group = localGroup
        m_Priority = localPriority
        m_Text = localText
        m_Active = localActive
        m_Value = localValue
        m_DateTime = localDateTime
        m_TimeDelay = localTimeDelay
        m_AckDirectly = localAckDirectly
        m_ForceNewAlarm = localForceNewAlarm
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
        m_TimeStampOffsetHours = localTimeStampOffsetHours
    End Sub

    ''' <summary>
    ''' Inserts the units directly after the text, so positional calls do not line up with the
    ''' shorter overloads, and appends limit, document and an optional comment. A call with 26
    ''' arguments therefore leaves Comment as "".
    ''' </summary>
    Public Sub New(ByVal localAlarmID As String, ByVal localAlarmType As String, ByVal localGroup As String,
                   ByVal localPriority As Integer, ByVal localText As String, ByVal localUnits As String, ByVal localActive As Boolean,
                   ByVal localValue As Double, ByVal localDateTime As Date,
                   ByVal localTimeDelay As Integer, ByVal localAckDirectly As Boolean, ByVal localForceNewAlarm As Boolean,
                   ByVal localAdditionalAlarmLogDataInteger01 As Integer, ByVal localAdditionalAlarmLogDataInteger02 As Integer, ByVal localAdditionalAlarmLogDataInteger03 As Integer,
                   ByVal localAdditionalAlarmLogDataInteger04 As Integer, ByVal localAdditionalAlarmLogDataInteger05 As Integer, ByVal localAdditionalAlarmLogDataInteger06 As Integer,
                   ByVal localAdditionalAlarmLogDataInteger07 As Integer, ByVal localAdditionalAlarmLogDataInteger08 As Integer, ByVal localTagName As String,
                   ByVal localTagReference As String, ByVal localTagParameter As String, ByVal localTimeStampOffsetHours As Integer, ByVal localAlarmLimit As Double,
                   ByVal localDocument As String, Optional ByVal localComment As String = "")
        m_AlarmID = localAlarmID
        m_AlarmType = localAlarmType
        m_Group = localGroup
        m_Priority = localPriority
        m_Text = localText
        ' This is the first constructor to set m_Units; the shorter overloads leave it Nothing.
        m_Units = localUnits
        m_Active = localActive
        m_Value = localValue
        m_DateTime = localDateTime
        m_TimeDelay = localTimeDelay
        m_AckDirectly = localAckDirectly
        m_ForceNewAlarm = localForceNewAlarm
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
        m_TimeStampOffsetHours = localTimeStampOffsetHours
        m_AlarmLimit = localAlarmLimit
        m_Document = localDocument
        ' When the caller omits the last argument, the Optional default "" is stored, which
        ' matches the field initializer.
        m_Comment = localComment
    End Sub


#End Region
''' <summary>
''' Has no access modifier, which makes it Public like the others; it requires the comment
''' explicitly and is the only constructor that sets the forced alarm time and its flag.
''' </summary>
Sub New(ByVal localAlarmID As String, ByVal localAlarmType As String, ByVal localGroup As String, ByVal localPriority As Integer, ByVal localText As String, ByVal localUnits As String, ByVal localActive As Boolean, ByVal localValue As Double, ByVal localDateTime As Date, ByVal localTimeDelay As Integer, ByVal localAckDirectly As Boolean, ByVal localForceNewAlarm As Boolean, ByVal localAdditionalAlarmLogDataInteger01 As Integer, ByVal localAdditionalAlarmLogDataInteger02 As Integer, ByVal localAdditionalAlarmLogDataInteger03 As Integer, ByVal localAdditionalAlarmLogDataInteger04 As Integer, ByVal localAdditionalAlarmLogDataInteger05 As Integer, ByVal localAdditionalAlarmLogDataInteger06 As Integer, ByVal localAdditionalAlarmLogDataInteger07 As Integer, ByVal localAdditionalAlarmLogDataInteger08 As Integer, ByVal localTagName As String, ByVal localTagReference As String, ByVal localTagParameter As String, ByVal localTimeStampOffsetHours As Integer, ByVal localAlarmLimit As Double, ByVal localDocument As String, ByVal localComment As String, ForceAlarmDateTime As Boolean, AlarmDateTime As Date)
    m_AlarmID = localAlarmID
    m_AlarmType = localAlarmType
    m_Group = localGroup
    m_Priority = localPriority
    m_Text = localText
    m_Units = localUnits
    m_Active = localActive
    m_Value = localValue
    m_DateTime = localDateTime
    m_TimeDelay = localTimeDelay
    m_AckDirectly = localAckDirectly
    m_ForceNewAlarm = localForceNewAlarm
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
    m_TimeStampOffsetHours = localTimeStampOffsetHours
    m_AlarmLimit = localAlarmLimit
    m_Document = localDocument
    m_Comment = localComment
    ' Assigned only here; an object from any other constructor reports False through
    ' ForceAlarmDateTime.
    m_ForceAlarmDateTime = ForceAlarmDateTime
    ' Assigned only here; an object from any other constructor reports DateTime.MinValue through
    ' GetAlarmDateTime.
    m_AlarmDateTime = AlarmDateTime
End Sub

#Region "Class - ClassAlarmToProcess - Properties"
    Public ReadOnly Property AlarmID As String
        Get
            Return m_AlarmID
        End Get
    End Property

    Public ReadOnly Property AlarmType As String
        Get
            Return m_AlarmType
        End Get
    End Property
    Public ReadOnly Property Group As String
        Get
            Return m_Group
        End Get
    End Property
    Public ReadOnly Property Priority As Integer
        Get
            Return m_Priority
        End Get
    End Property
    Public ReadOnly Property Text As String
        Get
            Return m_Text
        End Get
    End Property
    ''' <summary>
    ''' Can return Nothing, because the first three constructors never assign the units.
    ''' </summary>
    Public ReadOnly Property Units As String
        Get
            Return m_Units
        End Get
    End Property
    Public ReadOnly Property Active As Boolean
        Get
            Return m_Active
        End Get
    End Property
    Public ReadOnly Property Value As Double
        Get
            Return m_Value
        End Get
    End Property
    ''' <summary>
    ''' Returns the date passed to the constructor until SetDateTime replaces it, after which it
    ''' returns the last value set.
    ''' </summary>
    Public ReadOnly Property GetDateTime As DateTime
        Get
            Return m_DateTime
        End Get
    End Property
    ''' <summary>
    ''' Friend, so only code in the same assembly can move the time stamp; it leaves m_AlarmDateTime
    ''' and m_ForceAlarmDateTime untouched.
    ''' </summary>
    Friend Sub SetDateTime(ChangeDateTime As DateTime)
        m_DateTime = ChangeDateTime
    End Sub
    Public ReadOnly Property TimeDelay As Integer
        Get
            Return m_TimeDelay
        End Get
    End Property
    Public ReadOnly Property AckDirectly As Boolean
        Get
            Return m_AckDirectly
        End Get
    End Property
    Public ReadOnly Property ForceNewAlarm As Boolean
        Get
            Return m_ForceNewAlarm
        End Get
    End Property
    ''' <summary>
    ''' Is True only when the fifth constructor received True, and no setter exists to change it
    ''' afterwards.
    ''' </summary>
    Public ReadOnly Property ForceAlarmDateTime As Boolean
        Get
            Return m_ForceAlarmDateTime
        End Get
    End Property
    ''' <summary>
    ''' Separate from GetDateTime: SetDateTime does not update this value, so the two dates can
    ''' differ.
    ''' </summary>
    Public ReadOnly Property GetAlarmDateTime As DateTime
        Get
            Return m_AlarmDateTime
        End Get
    End Property
    ''' <summary>
    ''' This and the next seven integer properties return 0 when the first constructor was used.
    ''' </summary>
    Public ReadOnly Property AdditionalAlarmLogDataInteger01 As Integer
        Get
            Return m_AdditionalAlarmLogDataInteger01
        End Get
    End Property

    Public ReadOnly Property AdditionalAlarmLogDataInteger02 As Integer
        Get
            Return m_AdditionalAlarmLogDataInteger02
        End Get
    End Property

    Public ReadOnly Property AdditionalAlarmLogDataInteger03 As Integer
        Get
            Return m_AdditionalAlarmLogDataInteger03
        End Get
    End Property
    Public ReadOnly Property AdditionalAlarmLogDataInteger04 As Integer
        Get
            Return m_AdditionalAlarmLogDataInteger04
        End Get
    End Property
    Public ReadOnly Property AdditionalAlarmLogDataInteger05 As Integer
        Get
            Return m_AdditionalAlarmLogDataInteger05
        End Get
    End Property
    Public ReadOnly Property AdditionalAlarmLogDataInteger06 As Integer
        Get
            Return m_AdditionalAlarmLogDataInteger06
        End Get
    End Property
    Public ReadOnly Property AdditionalAlarmLogDataInteger07 As Integer
        Get
            Return m_AdditionalAlarmLogDataInteger07
        End Get
    End Property

    Public ReadOnly Property AdditionalAlarmLogDataInteger08 As Integer
        Get
            Return m_AdditionalAlarmLogDataInteger08
        End Get
    End Property

    ''' <summary>
    ''' Returns "" unless one of the four longer constructors supplied a tag name, and Nothing if a
    ''' caller passed Nothing.
    ''' </summary>
    Public ReadOnly Property TagName As String
        Get
            Return m_TagName
        End Get
    End Property

    Public ReadOnly Property TagReference As String
        Get
            Return m_TagReference
        End Get
    End Property

    Public ReadOnly Property TagParameter As String
        Get
            Return m_TagParameter
        End Get
    End Property
    ''' <summary>
    ''' A plain stored integer; this class only stores it and never applies it to GetDateTime.
    ''' </summary>
    Public ReadOnly Property TimeStampOffsetHours As Integer
        Get
            Return m_TimeStampOffsetHours
        End Get
    End Property
    Public ReadOnly Property AlarmLimit As Double
        Get
            Return m_AlarmLimit
        End Get
    End Property
    Public ReadOnly Property Document As String
        Get
            Return m_Document
        End Get
    End Property
    ''' <summary>
    ''' The only property with a public setter, so the last assignment wins; assigning Nothing
    ''' replaces the "" default.
    ''' </summary>
    Public Property Comment As String
        Get
            Return m_Comment
        End Get
        Set(value As String)
            m_Comment = value
        End Set
    End Property

#End Region


End Class
