''' <summary>
''' Processor backplane type for CIP connections
''' </summary>
Public Enum ProcessorType
    ''' <summary>
    ''' Numbering starts at 1, so an unset ProcessorType (0) matches no member.
    ''' </summary>
    LGX = 1    ' ControlLogix processors (1756 series)
    CLX = 2    ' CompactLogix processors (1769 series)
    SLC = 3    ' SLC processors
    PLC5 = 4   ' PLC-5 processors
    MLGX = 5   ' MicroLogix processors
    MICRO800 = 6 ' Micro820/830/850 processors
End Enum

''' <summary>
''' Bulk read type enumeration for categorizing different data types and patterns
''' </summary>
Public Enum BulkReadType
    ''' <summary>
    ''' Numbering starts at 1, so an unset BulkReadType (0) matches no member.
    ''' </summary>
    TimerStructure = 1  ' Timer UDT structures and members
    CounterStructure = 2  ' Counter UDT structures and members
    DintArray = 3  ' Individual DINT arrays that can be efficiently bulk read
    RealArray = 4  ' Individual REAL arrays that can be efficiently bulk read
    BoolArray = 5  ' Individual BOOL arrays that can be efficiently bulk read
    Individual = 6  ' Individual tags that can be read/written with single operations
End Enum

''' <summary>
''' Memory event type enumeration
''' </summary>
Public Enum MemoryEventType
    MemoryThresholdExceeded
    MemoryLeakDetected
    MemoryLeakResolved
    GarbageCollectionPerformed
    NativeHandleLeakDetected
    MemoryOptimizationSuggestion
End Enum

''' <summary>
''' Memory health status enumeration
''' </summary>
Public Enum MemoryHealth
    Excellent
    Good
    Warning
    Critical
End Enum

''' <summary>
''' PLC data types for ControlLogix/CompactLogix
''' </summary>
Public Enum PlcDataType
    ''' <summary>
    ''' Numbers are grouped: atomic types 1-16, structures from 100, arrays from 200 and
    ''' user-defined types from 300. An unset value (0) is none of them.
    ''' </summary>
    BOOL = 1
    SINT = 2    ' Signed 8-bit integer
    INT = 3    ' Signed 16-bit integer
    DINT = 4    ' Signed 32-bit integer
    LINT = 5    ' Signed 64-bit integer
    REAL = 6    ' 32-bit floating point
    LREAL = 7    ' 64-bit floating point
    STR = 8     ' String
    USINT = 9    ' Unsigned 8-bit integer
    UINT = 10   ' Unsigned 16-bit integer
    UDINT = 11   ' Unsigned 32-bit integer
    ULINT = 12   ' Unsigned 64-bit integer
    Byte_Type = 13   ' 8-bit bit string
    WORD = 14   ' 16-bit bit string
    DWORD = 15   ' 32-bit bit string
    LWORD = 16   ' 64-bit bit string

    ' Complex Types - Timer, Counter and other structures
    TIMER = 100   ' Timer structure
    COUNTER = 101   ' Counter structure
    PID = 102   ' PID structure
    CONTROL = 103   ' Control structure
    MESSAGE = 104   ' Message structure
    ALARM_DIGITAL = 105   ' Digital alarm structure
    ALARM_ANALOG = 106   ' Analog alarm structure

    ' Array Types
    BOOL_ARRAY = 200
    DINT_ARRAY = 201
    REAL_ARRAY = 202
    INT_ARRAY = 203
    SINT_ARRAY = 204
    STRING_ARRAY = 205

    ' User-Defined Type
    UDT = 300   ' User-defined structure

    ' Advanced Types
    AOI = 301   ' Add-On Instruction type (complex structure)
End Enum

''' <summary>
''' Interface for tag quality change events
''' </summary>
Public Interface ITagQualityEvent
    Property TagName As String
    Property Timestamp As DateTime
    Property Quality As TagQuality
    Property PreviousQuality As TagQuality
    Property ChangeReason As String
End Interface

''' <summary>
''' Tag quality enumeration
''' </summary>
Public Enum TagQuality
    ''' <summary>
    ''' Numbering starts at 1, so an unset TagQuality (0) matches no member.
    ''' </summary>
    Good = 1
    Bad = 2
    Uncertain = 3
    Initializing = 4
End Enum

''' <summary>
''' Tag quality level (numeric)
''' </summary>
Public Enum TagQualityLevel
    ''' <summary>
    ''' This numbering differs from TagQuality, and only Bad shares its number. A numeric cast
    ''' turns TagQuality.Good (1) into Uncertain here. An unset TagQualityLevel reads as Good
    ''' (0). Values rise with severity, so Good &lt; Uncertain &lt; Bad.
    ''' </summary>
    Good = 0
    Uncertain = 1
    Bad = 2
End Enum

''' <summary>
''' Tag quality decision action
''' </summary>
Public Enum TagQualityAction
    ''' <summary>
    ''' Implicit numbering from 0 means an unset action is NoChange. Reordering members changes
    ''' their numbers.
    ''' </summary>
    NoChange
    MonitorClosely
    MoveToQuarantine
    RestoreToMainGroup
End Enum

''' <summary>
''' Polling strategy enumeration
''' </summary>
Public Enum PollingStrategy
    Optimized
    Conservative
    Emergency
End Enum

''' <summary>
''' Throttle level enumeration
''' </summary>
Public Enum ThrottleLevel
    ''' <summary>
    ''' Values rise with severity from None (0) to Emergency (3). Inserting a member in the
    ''' middle shifts the ones after it.
    ''' </summary>
    None
    Warning
    Critical
    Emergency
End Enum

''' <summary>
''' Memory pressure level enumeration
''' </summary>
Public Enum MemoryPressureLevel
    ''' <summary>
    ''' Values rise with pressure from Low (0) to Critical (3). An unset value reads as Low.
    ''' </summary>
    Low
    Medium
    High
    Critical
End Enum

''' <summary>
''' Memory leak risk level enumeration
''' </summary>
Public Enum MemoryLeakRiskLevel
    Low
    Medium
    High
End Enum

''' <summary>
''' Optimization type enumeration
''' </summary>
Public Enum OptimizationType
    SplitLargeGroup
    CombineSmallGroups
    AdjustPollingRate
    OptimizeTagTypes
End Enum

''' <summary>
''' Tag pattern type enumeration
''' </summary>
Public Enum TagPatternType
    ''' <summary>
    ''' Implicit numbering from 0 means an unset pattern is Invalid.
    ''' </summary>
    Invalid
    Atomic
    SimpleArray
    UdtMember
    NestedUdtMember
    UdtArrayMember
End Enum

''' <summary>
''' ControlLogix family classification enumeration
''' </summary>
Public Enum ControlLogixFamily
    ''' <summary>
    ''' Implicit numbering means an unset family is Unknown (0). 5580 is 5, after
    ''' CompactLogix_Legacy (4), so ordering by value does not follow series number.
    ''' </summary>
    Unknown
    ControlLogix_5500_Series
    ControlLogix_5560_Series
    ControlLogix_5570_Series
    CompactLogix_Legacy
    ControlLogix_5580_Series
    Micro800
    CompactLogix_L1x_L2x
    CompactLogix_L3x_EarlyFW
End Enum
