' Defines the default tag property template and the enumerations that list the allowed choices for
' drivers, databases, messaging, reports and other settings, plus small holder classes for tag and
' parameter data. GetDefaultTagConfig adds a TagName text entry and then runs a fixed chain of
' section builders, all with the same version number. It returns the class field m_TagProps rather
' than a list of its own. The enums sit inside ClassOASProperties, so outside code names them as
' ClassOASProperties.X. Without an initializer, their values follow declaration order from 0. The
' holder classes are field bags set only by their constructors; two of them copy the arrays they
' are given.
Imports BrateRa

Partial Public Class ClassOASProperties


    'Default Tag Template
    Public Function GetDefaultTagConfig(versionNumber As Integer) As List(Of ClassProperty)


        ' TagName is added before any section builder runs, so it comes ahead of every section's
        ' entries in whatever order they are kept. The help text is a single string whose lines
        ' are joined with vbCrLf pairs.
        AddStr("TagName", "Tag Name", "The Tag Name Is used To identify the specific point and all of its parameters. The Tag can be included within a Group." & vbCrLf &
"For example the following would be the full path For a Tag within a Group:" & vbCrLf &
"- myGroup.myTag" & vbCrLf &
"- The client applications will reference the tag name and parameter by name." & vbCrLf &
"- myGroup.myTag.Value, myGroup.myTag.AlarmStatusHighHigh, or myGroup.myTag.ValueTimeOn.", "")

        ' Each builder gets the same versionNumber, and this method reads the number nowhere else,
        ' so any version-dependent choice happens inside these calls. They run from Value to
        ' Target, and moving a call changes where its entries fall relative to the others.
        GetDefaultTagsValueConfig(versionNumber)
        GetDefaultTagsHiHiAlarmConfig(versionNumber)
        GetDefaultTagsHiAlarmConfig(versionNumber)
        GetDefaultTagsLoAlarmConfig(versionNumber)
        GetDefaultTagsLoLoAlarmConfig(versionNumber)
        GetDefaultTagsDigAlarmConfig(versionNumber)
        GetDefaultTagsROCAlarmConfig(versionNumber)
        GetDefaultTagsTargetConfig(versionNumber)


        ' The method creates no list itself; its result is whatever the class field m_TagProps
        ' holds after the calls above, and that same field is what the caller receives.
        Return m_TagProps

    End Function

    ''' <summary>
    ''' With no initializers, members count up from 0 in declaration order: CSP is 0 and CLG_x_DH is
    ''' 3. This holds for every enum here that lacks explicit values, so inserting a member mid-list
    ''' renumbers all the members after it.
    ''' </summary>
    Public Enum ABDriverTypes
        CSP
        EIP
        ENI
        CLG_x_DH
    End Enum

    ''' <summary>
    ''' AUTO is value 0, so an unassigned field of this type holds AUTO.
    ''' </summary>
    Public Enum ABLogixDataTypes
        AUTO
        BOOL
        SINT
        DINT
        REAL
        STR
        LINT
        USINT
        UDINT
        ULINT
        LREAL
        DWORD
        INT
        UINT
    End Enum

    Public Enum ABProcessorTypes
        PLC5
        SLC500
        MicroLogix
    End Enum

    Public Enum ABlogixProcessorTypes
        ControlLogix
        Micro800
    End Enum

    Public Enum AEAlarmGroupSources
        Static_x_Name
        Alarm_x_Source

    End Enum

    Public Enum AEAlarmTypes
        Digital
        ROC
        OPC
        System
    End Enum

    ''' <summary>
    ''' The four provider enums share most member names but not their numbers. Here MongoDB is 6 and
    ''' Firebase 12. In DBProviderTypes, MSMQ takes 6 and pushes MongoDB to 7. RecipeDBProviderTypes
    ''' swaps Redshift and Firebase. DriverDBProviderTypes starts with SQL_x_Server at 0. Converting
    ''' between them must go by name, not by integer value.
    ''' </summary>
    Public Enum AlarmDBProviderTypes
        SQL_x_Server_x_MDSE
        SQL_x_Server
        MS_x_Access
        Oracle
        ODBC
        mySQL
        MongoDB
        Cassandra
        PostgreSQL
        MariaDB
        SQLite
        InfluxDB
        Firebase
        Redshift
    End Enum

    Public Enum AzureIoTTransportTypes
        AMQP
        AMQP_x_Web_x_Sockets_x_Only
    End Enum

    Public Enum AzureTypes
        IoT_x_Hub
        Event_x_Hubs
    End Enum

    ''' <summary>
    ''' The first seven members count up implicitly, so AnalogInput is 0 and Calendar is 6. After
    ''' that, the numbers are fixed explicitly and leave gaps: 7, 9 and 10 have no member.
    ''' Reordering the explicit members does not change their stored values.
    ''' </summary>
    Public Enum BACnetObjectTypes
        AnalogInput
        AnalogOutput
        AnalogValue
        BinaryInput
        BinaryOutput
        BinaryValue
        Calendar
        Device = 8
        ''' <summary>
        ''' Loop is a Visual Basic keyword, so the brackets are needed for it to be used as a member
        ''' name.
        ''' </summary>
        [Loop] = 12
        MultiStateInput = 13
        MultiStateOutput = 14
        Schedule = 17
        MultiStateValue = 19
        Accumulator = 23
        CharacterStringValue = 40
        IntegerValue = 45
        LargeAnalogValue = 46
        PositiveIntegerValue = 48
    End Enum

    Public Enum BACnetPropertyTypes
        ''' <summary>
        ''' Custom is the only negative value. Value 0 has no named member here, so an unassigned
        ''' field of this type holds an unnamed 0.
        ''' </summary>
        Custom = -1
        ActiveText = 4
        Description = 28
        InactiveText = 46
        MaxPresValue = 65
        MinPresValue = 69
        NumberOfStates = 74
        ObjectName = 77
        OutOfService = 81
        PresentValue = 85
        PriorityArray = 87
        Reliability = 103
        RelinquishDefault = 104
        StateText = 110
        StatusFlags = 111
        Units = 117
    End Enum

    ''' <summary>
    ''' Members hold their position, not the rate. Baud_x_Rate_x_110 is 0 and Baud_x_Rate_x_9600 is
    ''' 6, so code needing the actual rate must map the member, not cast it.
    ''' </summary>
    Public Enum BaudRateTypes
        Baud_x_Rate_x_110
        Baud_x_Rate_x_300
        Baud_x_Rate_x_600
        Baud_x_Rate_x_1200
        Baud_x_Rate_x_2400
        Baud_x_Rate_x_4800
        Baud_x_Rate_x_9600
        Baud_x_Rate_x_14400
        Baud_x_Rate_x_19200
        Baud_x_Rate_x_28800
        Baud_x_Rate_x_38400
        Baud_x_Rate_x_56000
        Baud_x_Rate_x_57600
        Baud_x_Rate_x_115200
        Baud_x_Rate_x_128000
        Baud_x_Rate_x_153600
        Baud_x_Rate_x_230400
        Baud_x_Rate_x_256000
        Baud_x_Rate_x_460800
        Baud_x_Rate_x_921600
    End Enum

    Public Enum CANBusBlockTypes
        Binary
        Analog
    End Enum

    Public Enum ConnectionTypes
        Ethernet
        Serial
        Simulation
    End Enum

    ''' <summary>
    ''' The brackets escape Visual Basic keywords and type names used as members. The order differs
    ''' from DBFieldTypes: here Boolean is 1 and Integer is 2, while there Single is 1 and Long is
    ''' 2. A value cannot be carried from one enum to the other by number.
    ''' </summary>
    Public Enum DBFieldDataTypes
        [Double]
        [Boolean]
        [Integer]
        [DateTime]
        [Single]
        [Long]
        [Short]
        [SByte]
        [String]
        NChar
        Varchar
        NVarchar
    End Enum

    Public Enum DBFieldTypes
        [Double]
        [Single]
        [Long]
        [Integer]
        [Short]
        [Byte]
        [String]
        [Boolean]
        [DateTime]
    End Enum

    ''' <summary>
    ''' MSMQ at 6 is what shifts MongoDB through Firebase one step higher than in
    ''' AlarmDBProviderTypes.
    ''' </summary>
    Public Enum DBProviderTypes
        SQL_x_Server_x_MDSE
        SQL_x_Server
        MS_x_Access
        Oracle
        ODBC
        mySQL
        MSMQ
        MongoDB
        Cassandra
        PostgreSQL
        MariaDB
        SQLite
        InfluxDB
        Redshift
        Firebase
    End Enum

    Public Enum DashboardAccessTypes
        Admin
        Access
        No_x_Access
    End Enum

    Public Enum DataBitsTypes
        Data_x_Bits_x_7
        Data_x_Bits_x_8
    End Enum

    Public Enum DataSourcesFile
        Binary
        Text
        XML
    End Enum

    Public Enum DataSourcesSystem
        CPU_x_Percent
        WorkingSet_x_MB
        PrivateBytes_x_MB
        ManagedHeap_x_MB
        Thread_x_Count
        Handle_x_Count
        GC_x_Gen0
        GC_x_Gen1
        GC_x_Gen2
        Uptime_x_Seconds
        Disk_x_Free_x_Percent
        Disk_x_Free_x_Bytes
        Disk_x_Total_x_Bytes
        Disk_x_Used_x_Percent
        Process_x_CPU_x_Percent
        Memory_x_Used_x_Percent
        Memory_x_Used_x_MB
        Memory_x_Total_x_MB
        Memory_x_Available_x_MB
        System_x_Uptime_x_Seconds
        Process_x_Count
        Network_x_Received_x_Kbps
        Network_x_Sent_x_Kbps
        Network_x_Errors_x_Per_x_Sec
        Network_x_Available
    End Enum

    Public Enum DataSourcesTime
        Date_x_Time_x_String
        Day
        Hour
        Minute
        Month
        Second
        Seconds_x_Today
        Weekday
        Weekday_x_Name
        Year
        UTC_x_Date_x_Time_x_String
        UTC_x_Day
        UTC_x_Hour
        UTC_x_Minute
        UTC_x_Month
        UTC_x_Second
        UTC_x_Seconds_x_Today
        UTC_x_Weekday
        UTC_x_Weekday_x_Name
        UTC_x_Year
    End Enum

    ''' <summary>
    ''' This enum shares values 0 to 11, Double_x_Float through String, with DefaultDataTypes and
    ''' RouteDataTypes. Beyond that it diverges: 12 is JSON here but Object in DefaultDataTypes.
    ''' Object here is 19.
    ''' </summary>
    Public Enum DataType

        Double_x_Float
        Single_x_Float
        [SByte]
        [Byte]
        Short_x_Integer
        Unsigned_x_Short_x_Integer
        [Integer]
        Unsigned_x_Integer
        Long_x_Integer
        Unsigned_x_Long_x_Integer
        [Boolean]
        [String]
        JSON
        Array_x_Double_x_Float
        Array_x_Single_x_Float
        Array_x_Integer
        Array_x_Byte
        Array_x_Boolean
        Array_x_String
        [Object]
    End Enum

    ''' <summary>
    ''' The order matches DBFieldDataTypes for 0 to 2. From 3 it differs: StringData is 3 here,
    ''' while DBFieldDataTypes has DateTime at 3 and String at 8.
    ''' </summary>
    Public Enum DataTypeDBTypes
        DoubleFloatData
        BooleanData
        IntegerData
        StringData
        DateTimeData
        SingleFloatData
        LongInteger
        ShortInteger
        SByteInteger
        NChar
        Varchar
        NVarchar
        Guid
    End Enum

    ''' <summary>
    ''' The array members run Double, Integer, String, Single, Byte, Bool, so ArrayInteger is 13
    ''' here but Array_x_Integer is 15 in DataType. JSON is last, at 19.
    ''' </summary>
    Public Enum DataTypeTypes
        DoubleFloat
        SingleFloat
        SByteInteger
        ByteInteger
        ShortInteger
        UShortInteger
        IntegerNumber
        UIntegerNumber
        LongInteger
        ULongInteger
        LogicalDiscrete
        TextString
        ArrayDouble
        ArrayInteger
        ArrayString
        ArraySingle
        ArrayByte
        ArrayBool
        ObjectType
        JSON
    End Enum

    ''' <summary>
    ''' Monday is 0 and Sunday is 6. System.DayOfWeek uses Sunday 0 and Monday 1, so a direct cast
    ''' between the two is off by one day.
    ''' </summary>
    Public Enum DayOfWeekTypes
        Monday
        Tuesday
        Wednesday
        Thursday
        Friday
        Saturday
        Sunday
    End Enum

    Public Enum DefaultDataTypes

        Double_x_Float
        Single_x_Float
        [SByte]
        [Byte]
        Short_x_Integer
        Unsigned_x_Short_x_Integer
        [Integer]
        Unsigned_x_Integer
        Long_x_Integer
        Unsigned_x_Long_x_Integer
        [Boolean]
        [String]
        [Object]
    End Enum

    ''' <summary>
    ''' SQL_x_Server_x_MDSE is 10 here but 0 in the other provider enums. Redshift happens to be 13
    ''' in both this enum and DBProviderTypes' neighbour AlarmDBProviderTypes.
    ''' </summary>
    Public Enum DriverDBProviderTypes
        SQL_x_Server
        Oracle
        mySQL
        Cassandra
        PostgreSQL
        MariaDB
        SQLite
        MongoDB
        InfluxDB
        Firebase
        SQL_x_Server_x_MDSE
        MS_x_Access
        ODBC
        Redshift
    End Enum

    Public Enum DynamicAlarmTextTypes
        Static_x_Alarm_x_Text
        Preset_x_Alarm_x_Text
        Overwrite_x_Alarm_x_Text
        Append_x_Alarm_x_Text
        Calculation
    End Enum

    ''' <summary>
    ''' EventLoggingTypes, EventPublishTypes and EventRouteTypes have identical members and values,
    ''' but they are distinct types. A value of one must be converted explicitly before it can be
    ''' used as another.
    ''' </summary>
    Public Enum EventLoggingTypes
        False_x_to_x_True
        True_x_to_x_False
        Both
    End Enum

    Public Enum EventPublishTypes
        False_x_to_x_True
        True_x_to_x_False
        Both
    End Enum

    Public Enum EventRouteTypes
        False_x_to_x_True
        True_x_to_x_False
        Both
    End Enum

    Public Enum ExcelFileTypes
        XLS
        XLSX
    End Enum

    Public Enum ImageTypes
        BMP
        EMF
        GIF
        JPEG
        PNG
        TIFF
        XML
    End Enum

    Public Enum KafkaAcks
        None
        Leader
        All
    End Enum

    Public Enum KafkaCompressionTypes
        None
        Gzip
        Snappy
        Lz4
        Zstd
    End Enum

    Public Enum KafkaOutputFormats
        [Default]
        ISA_y_95_x_Lite
        Custom_x_AVRO_x_Schema
    End Enum

    Public Enum KafkaSaslMechanisms
        Gssapi
        Plain
        ScramSha256
        ScramSha512
        OAuthBearer
    End Enum

    Public Enum KafkaSecurityProtocols
        Plaintext
        Ssl
        SaslPlaintext
        SaslSsl
    End Enum

    Public Enum LoggingTypes
        Continuous
        Continuous_x_Narrow
        Event_x_Driven
        Event_x_Driven_x_Narrow
        Snapshot
        Specific_x_Time_x_of_x_Day
        Data_x_Change_x_Row
        Data_x_Change_x_Narrow
        Merlin
    End Enum

    ''' <summary>
    ''' Unknown is last, at 3. An unassigned field therefore holds V310, not Unknown.
    ''' </summary>
    Public Enum MQTTProtcolVersions
        V310
        V311
        V500
        Unknown
    End Enum

    Public Enum MTConnectDataTypes
        Other
        DataItem
    End Enum

    Public Enum ModbusDataTypes
        Int16
        UInt16
        Int16_x_As_x_Boolean
        Int32
        UInt32
        Int32_x_As_x_Boolean
        Int64
        UInt64
        Int64_x_As_x_Boolean
        Float32
        Float64
        [String]
    End Enum

    Public Enum ModbusMemoryTypes
        Coil_x_Status
        Input_x_Status
        Holding_x_Register
        Input_x_Register
    End Enum

    Public Enum ModbusSerialTypes
        RTU
        ASCII
        TCP
        ENRON_x_RTU
        ENRON_x_ASCII
        ENRON_x_TCP
    End Enum

    Public Enum ModbusTypes
        Master
        Slave
    End Enum

    Public Enum MySQLSSLModes
        None
        Preferred
        Required
    End Enum

    Public Enum NotificationProviderTypes
        SMTP
        Twilio_x_SMS
        Twilio_x_WhatsApp
        Bandwidth_x_SMS
        Vonage_x_SMS
        MessageBird_x_SMS
        MessageBird_x_WhatsApp
        ClickSend
        Twilio
    End Enum

    Public Enum NotificationWebhookFormats
        Slack
        TeamsConnector
        TeamsWorkflow
        Generic
    End Enum

    Public Enum OPCUAAuthenticationTypes
        Anonymous
        Username
        Certificate
    End Enum

    Public Enum OPCUADataChangeTriggerTypes
        Status
        StatusValue
        StatusValueTimestamp
    End Enum

    Public Enum OPCUADeadbandTypes
        None
        Percent
        Absolute
    End Enum

    Public Enum OPCUAIDTypes

        Numeric
        [String]
        Guid
        Opaque
    End Enum

    Public Enum OPCUAStructureConversionTypes
        JSON
        None
    End Enum

    Public Enum OverrideValueTypes
        None
        Do_x_Not_x_Send
        Hold_x_Last_x_Value
        Set_x_To_x_Value
        Hold_x_Then_x_Set
    End Enum

    ''' <summary>
    ''' The numbers line up with System.IO.Ports.Parity, None 0 through Space 4, as StopBitsTypes
    ''' does with System.IO.Ports.StopBits.
    ''' </summary>
    Public Enum ParityTypes
        None
        Odd
        Even
        Mark
        Space
    End Enum

    Public Enum PublishTypes
        Continuous
        Event_x_Driven
        Specific_x_Time_x_of_x_Day
    End Enum

    ''' <summary>
    ''' Values 0, 1 and 2 match the MQTT quality-of-service levels of the same names.
    ''' </summary>
    Public Enum QosTypes
        AtMostOnce
        AtLeastOnce
        ExactlyOnce
    End Enum

    Public Enum ROCAlarmTypes
        Negative_x_And_x_Positive
        Negative_x_Only
        Positive_x_Only
    End Enum

    ''' <summary>
    ''' Redshift is 12 and Firebase 13 here, the reverse of AlarmDBProviderTypes.
    ''' </summary>
    Public Enum RecipeDBProviderTypes
        SQL_x_Server_x_MDSE
        SQL_x_Server
        MS_x_Access
        Oracle
        ODBC
        mySQL
        MongoDB
        Cassandra
        PostgreSQL
        MariaDB
        SQLite
        InfluxDB
        Redshift
        Firebase
    End Enum

    Public Enum RecipeExecutionTypes
        Event_x_Driven
        Continuous
        Specific_x_Time_x_of_x_Day
    End Enum

    Public Enum RecipeTypes
        Wide_x_Table
        Narrow_x_Table
        Queued_x_Wide_x_Table
        Queued_x_Narrow_x_Table
        OEM
    End Enum

    Public Enum ReportExecutionTypes
        None
        Event_x_Tag
        Continuous
        Hourly
        Daily
        Weekly
        Monthly
    End Enum

    Public Enum ReportFilterTypes
        None
        Previous_x_Hour
        Current_x_Hour
        Previous_x_Day
        Current_x_Day
        Previous_x_Week
        Current_x_Week
        Previous_x_Month
        Current_x_Month
        Previous_x_Year
        Current_x_Year
        Custom
    End Enum

    Public Enum ReportOutputClassicTypes
        HTML_x_Paged
        HTML_x_Drilldown
        HTML_x_Plain
        PDF_x_with_x_System_x_Fonts
        PDF_x_with_x_Embedded_x_Fonts
        Rich_x_Text_x_Format
        Microsoft_x_Excel
        Tag_x_Image_x_File_x_Format
        Text
        Printer
    End Enum

    Public Enum ReportOutputPageTypes
        HTML
        PDF
        Images
        XML
        Word
        Microsoft_x_Excel
        Rich_x_Text_x_Format
        Tag_x_Image_x_File_x_Format
        Text
        Printer
    End Enum

    Public Enum ReportOutputSectionTypes
        HTML
        PDF
        Rich_x_Text_x_Format
        Microsoft_x_Excel
        Tag_x_Image_x_File_x_Format
        Text
        Printer
    End Enum

    Public Enum ReportTypes
        Classic
        Section
        RDLorPage
    End Enum

    ''' <summary>
    ''' This shares values 0 to 11 with DataType and ends at String. It has no JSON, array or Object
    ''' member, so a DataType value above 11 has no counterpart here.
    ''' </summary>
    Public Enum RouteDataTypes

        Double_x_Float
        Single_x_Float
        [SByte]
        [Byte]
        Short_x_Integer
        Unsigned_x_Short_x_Integer
        [Integer]
        Unsigned_x_Integer
        Long_x_Integer
        Unsigned_x_Long_x_Integer
        [Boolean]
        [String]
    End Enum

    Public Enum RouteTypes
        Event_x_Driven
        Continuous
        Specific_x_Time_x_of_x_Day
        Destination_x_Change
        Source_x_Change
    End Enum

    Public Enum SNMPAuthProtocols

        None
        MD5
        SHA1
        SHA256
        SHA384
        SHA512
    End Enum

    Public Enum SNMPPrivProtocols

        None
        DES
        AES128
        AES192
        AES256
    End Enum

    Public Enum SNMPValueTypes
        Auto
        [Integer32]
        Gauge32
        [Counter32]
        [Counter64]
        TimeTicks
        OctetString
        IpAddress
        ObjectIdentifier
    End Enum

    Public Enum SNMPVersions
        v1
        v2c
        v3
    End Enum

    Public Enum SchemaTypes
        None
        Avro
    End Enum

    Public Enum SiemensDataTypes
        BCD8
        BCD16
        BCD32
        [Byte]
        Int16
        Int32
        [SByte]
        [Single]
        [String]
        [Structure]
        UInt16
        UInt32
        COUNTER
        [Date]
        [DT]
        [DTL]
        ERROR_STRUCT
        IEC_COUNTER
        IEC_DCOUNTER
        IEC_SCOUNTER
        IEC_TIMER
        IEC_UCOUNTER
        IEC_UDCOUNTER
        IEC_USCOUNTER
        [TIME]
        TIME_OF_DAY
        [TIMER]
        WString
    End Enum

    Public Enum SiemensLinkTypes
        PC
        OP
        PG
    End Enum

    Public Enum SiemensProcessorTypes
        S7_x_200
        S7_x_300
        S7_x_400
        S7_x_1200
        S7_x_1500
    End Enum

    Public Enum SimulationTypes
        Ramp
        Random
        Sine
        Toggle
    End Enum

    Public Enum SnowflakeAuthTypes
        Key_x_Pair_x_JWT
        Programmatic_x_Access_x_Token
    End Enum

    Public Enum SnowflakeCompressionTypes
        None
        Gzip
        Zstd
    End Enum

    ''' <summary>
    ''' As the only member, REST_x_API is 0 and is also the default.
    ''' </summary>
    Public Enum SnowflakeTransportTypes
        REST_x_API
    End Enum

    Public Enum SnowflakeValidationErrorActions
        Log_x_Only
        Raise_x_System_x_Error
        Raise_x_And_x_Set_x_Comm_x_Bad
    End Enum

    Public Enum SourceWhenBadTypes
        Normal_x_Bad_x_Quality
        Set_x_Sources_x_To_x_Default_x_Value
        Hold_x_Sources_x_To_x_Last_x_Good_x_Value
        Set_x_Sources_x_To_x_Tag_x_Value
    End Enum

    Public Enum SpBModes
        Host_x_App
        Client_x_App
        Edge_x_Node
    End Enum

    Public Enum SpBSCADAHostModes
        Self_x_Hosted
        Remote_x_Hosted
    End Enum

    Public Enum SpBVersions
        V2_2
        V3_0
    End Enum

    Public Enum StopBitsTypes
        None
        One
        Two
        One_x_Point_x_Five
    End Enum

    Public Enum TLSVersions
        TLS12
        TLS13
    End Enum

    Public Enum TargetTypes
        OPC
        Tag
        Azure_x_IoT
        Azure_x_IoT_x_Edge
        MQTT
    End Enum

    Public Enum TimeOnTypes
        Hours
        Minutes
        Seconds
    End Enum

    Public Enum TimestampTypes
        ISO_x_8601
        Unix
        Unix_x_ms
        Ticks
        Custom
    End Enum

    Public Enum VersionTypes
        V1
        V2
    End Enum

    Public Enum VoiceLanguages
        DefaultVoice
        Catalan_Spain
        Chinese_Mandarin
        Chinese_Cantonese
        Chinese_Taiwanese_Mandarin
        Danish_Denmark
        Dutch_Netherlands
        English_Australia
        English_Canada
        English_India
        English_UK
        English_US
        Finnish_Finland
        French_Canada
        French_France
        German_Germany
        Italian_Italy
        Japanese_Japan
        Korean_Korea
        Norwegian_Norway
        Polish_Poland
        Portuguese_Brazil
        Portuguese_Portugal
        Russian_Russia
        Spanish_Mexico
        Spanish_Spain
        Swedish_Sweden
    End Enum

    Public Enum oBIXAlarmGroupSources
        [Static]
        Source
        Child
    End Enum

    Public Enum oBIXBindings
        REST
        WebSocket
    End Enum

    Public Enum oBIXEncodings
        Auto
        XML
        JSON
    End Enum

    Public Enum oBIXReadModes
        Auto
        Watch
        Batch
        [Get]
    End Enum

    Public Enum oBIXTagFields
        Value
        Status
        AlarmRecord
        Display
        Units
    End Enum

    ''' <summary>
    ''' V1_1 is 1 and V1_0 is 2, so comparing values does not follow version order; Auto is the
    ''' default at 0.
    ''' </summary>
    Public Enum oBIXVersions
        Auto
        V1_1
        V1_0
    End Enum

    ''' <summary>
    ''' Kind of a driver-interface write item (element 6 of an OPC UA write item): Write sends
    ''' the value to the device; ClassDriverInterfaceOPCUA skips any other kind.
    ''' </summary>
    Public Enum DriverWriteType
        ''' <summary>
        ''' As the only member, Write is 0, which is also what an unassigned DriverWriteType holds.
        ''' </summary>
        Write
    End Enum

    Public Enum oBIXWriteMethods
        Auto
        WritePoint
        PutValue
        Operation
    End Enum

    ''' <summary>
    ''' None is first, so an unassigned pType is None.
    ''' </summary>
    Public Enum pType

        None
        [String]
        [Boolean]
        [Object]
        [Double]
        Int16
        Int32
        UInt32
        [Byte]
        [UInteger]
        [UShort]
        [Date]
        StringArray
        Enumerable
    End Enum

End Class

''' <summary>
''' Pairs an object array with an identifier generated when the instance is created.
''' </summary>
Public Class ClassObjectArrayWithGUID

    ''' <summary>
    ''' The constructor stores the caller's array reference, so changes the caller makes to that
    ''' array are seen through this field.
    ''' </summary>
    Friend ArrayOfValues As Object()
    Friend UniqueGUID As String

    Public Sub New(localArrayOfValues As Object())

        ArrayOfValues = localArrayOfValues
        ' A fresh Guid per instance: two wrappers built from the same array get different
        ' identifiers. ToString gives the 36-character hyphenated form.
        UniqueGUID = System.Guid.NewGuid.ToString

    End Sub


End Class

''' <summary>
''' Holds one parameter name with parallel arrays of property names and values. The constructor does
''' not check that their lengths match.
''' </summary>
Public Class ClassParameterWithPropertiesAndValues

    Friend Parameter As String
    Friend Properties() As String
    Friend Values() As Object


    Public Sub New(NewParameterName As String, NewProperties() As String, NewValues() As Object)

        Parameter = NewParameterName
        ' ReDim to length minus one gives an array of the same length. For example, 3 incoming
        ' properties give Properties(2), indices 0 to 2. An empty input gives ReDim(-1), a
        ' zero-length array. Input of Nothing fails at GetLength.
        ReDim Properties(NewProperties.GetLength(0) - 1)
        ' CopyTo makes this a shallow copy. Replacing elements in the caller's array later does
        ' not affect Properties, but object elements in Values are still shared.
        NewProperties.CopyTo(Properties, 0)
        ReDim Values(NewValues.GetLength(0) - 1)
        NewValues.CopyTo(Values, 0)

    End Sub


End Class

''' <summary>
''' The list form of the parameter holder. Both lists are created at declaration, so they start
''' empty and are never Nothing after construction; callers add to them afterwards.
''' </summary>
Public Class ClassParamWithPropertiesAndValuesAsLists

    Friend ParameterName As String
    Friend PropertiesList As New List(Of Object)
    Friend ValuesList As New List(Of Object)

    Public Sub New(NewParameterName As String)

        ParameterName = NewParameterName

    End Sub


End Class

''' <summary>
''' A plain pair of a tag name and its alias, set once by the constructor.
''' </summary>
Public Class ClassTagNamesWithAlias

    Friend TagName As String
    Friend AliasName As String

    Public Sub New(newTagName As String, newAliasName As String)
        TagName = newTagName
        AliasName = newAliasName
    End Sub

End Class

''' <summary>
''' ValuesList is a Dictionary keyed by string. With the default comparer, keys are case-sensitive.
''' Add throws on a duplicate key, while the indexer overwrites it.
''' </summary>
Public Class ClassTagReferenceAndList

    Friend TagName As String
    Friend ReferenceGroup As String
    Friend ValuesList As New Dictionary(Of String, Object)

    ''' <summary>
    ''' The constructor is Friend, so only code in the same assembly can create instances.
    ''' </summary>
    Friend Sub New(NewTagName As String, NewReferenceGroup As String)

        TagName = NewTagName
        ReferenceGroup = NewReferenceGroup

    End Sub

End Class

''' <summary>
''' Holds a tag, its reference group and an array of parameter holders. The Friend constructor
''' limits creation to the same assembly.
''' </summary>
Public Class ClassTagReferenceWithPropertiesAndArrays

    Friend TagName As String
    Friend ReferenceGroup As String
    Friend ParameterWithPropertiesAndValues() As ClassParameterWithPropertiesAndValues

    Friend Sub New(NewTagName As String, NewReferenceGroup As String, NewParameterWithPropertiesAndValues() As ClassParameterWithPropertiesAndValues)

        TagName = NewTagName
        ReferenceGroup = NewReferenceGroup
        ' Same length-preserving ReDim as above. The copy is of references only, so each
        ' ClassParameterWithPropertiesAndValues object is shared with the caller's array.
        ReDim ParameterWithPropertiesAndValues(NewParameterWithPropertiesAndValues.GetLength(0) - 1)
        NewParameterWithPropertiesAndValues.CopyTo(ParameterWithPropertiesAndValues, 0)

    End Sub

End Class

''' <summary>
''' Describes one parameter setting for one tag. ParameterType is stored as a plain string rather
''' than as a pType value, and the constructor performs no check on any argument.
''' </summary>
Public Class ClassTagSinglePropertyConfig

    Friend TagName As String
    Friend ReferenceGroup As String
    Friend Parameter As String
    Friend ParameterType As String
    Friend Value As Object

    Public Sub New(NewTagName As String, NewReferenceGroup As String, NewParameter As String, NewParameterType As String, NewValue As Object)

        TagName = NewTagName
        ReferenceGroup = NewReferenceGroup
        Parameter = NewParameter
        ParameterType = NewParameterType
        Value = NewValue

    End Sub
End Class
