' Declares the shared public enumerations for driver kinds, database providers, connection and
' file states, serial port settings, logging modes, hardware pins, ISA-95 levels and certificate
' checks. Apart from BCMPins, every enum here takes implicit values that count up from zero in
' declaration order. Inserting, removing or reordering a member therefore shifts the value of each
' member after it. An unset variable of any of these types holds zero, which is the first member
' listed.
Option Strict Off
Option Explicit On

Imports System.Text.Json

''' <summary>
''' Values follow declaration order, so Modbus is 0 and BACnet is 23.
''' </summary>
Public Enum DriverTypes
    Modbus
    ABLogix
    ABClassic
    Siemens
    MQTT
    AzureIoT
    AWSIoTGateway
    CANBus
    OPTO
    DNP
    Beckhoff
    OPCUA
    AzureIoTEdge
    UDI
    MTConnect
    GPIO
    Kafka
    SparkplugB
    Database
    ABSmart
    Snowflake
    SNMP
    oBIX
    BACnet
End Enum

''' <summary>
''' The members after MongoDB (7) run from 8 to 14, with Firebase at 14. Adding a provider anywhere
''' but the end renumbers every later member.
''' </summary>
Public Enum DBProviderTypes
    SQLServerDesktop_MDSE
    SQLServer
    MSAccess
    Oracle
    ODBC
    mySQL
    MSMQ
    MongoDB
    Cassandra ' Sprint 36
    PostgreSQL ' Sprint 36
    MariaDB ' Sprint 36
    SQLite ' Sprint 36
    InfluxDB ' Sprint 36
    Redshift ' Sprint 36
    Firebase ' Sprint 36
End Enum

Public Enum RecipeTypes
    MultipleRecords
    SingleRecord
    Queued
    OEM
    QueuedMultipleRecord
End Enum

Public Enum ModbusTypes
    Master
    Slave
End Enum

Public Enum ABDriverTypes
    CSP
    EIP
    ENI
    CLG_DH
End Enum

Public Enum ConnectionTypes
    Ethernet
    Serial
    Simulation
End Enum

''' <summary>
''' Monday is 0 and Sunday is 6, unlike System.DayOfWeek where Sunday is 0, so a direct cast between
''' the two does not line up.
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

Public Enum ConnectionStateTypes
    Closed
    Open
    Pending
    ErrorCreatingDB
    ErrorOpeningDB
    ErrorCreatingTable
    ErrorCreatingFields
    ErrorCreatingStoredProcedure
    ErrorWritingValues

End Enum

''' <summary>
''' This enum is separate from ConnectionStateTypes, and its zero value is NotIntialized.
''' </summary>
Public Enum ConnectionStates
    NotIntialized
    PendingConnection
    Open
    Closed
End Enum

Public Enum FileStateTypes
    NoWriteAttempted
    SuccesfulWrite
    ErrorCreatingFile
    ErrorOpeningFile
    ErrorWritingValues
    WritePending
End Enum

''' <summary>
''' None is the last member, with value 9, so a zero or unset value means Continuous rather than
''' None.
''' </summary>
Public Enum LoggingTypeTypes
    Continuous
    EventDriven
    SpecificTimeOfDay
    DataChangeNarrow
    Merlin
    DataChangeRow
    Snapshot
    ContinuousNarrow
    EventDrivenNarrow
    None
End Enum

Public Enum SimulationTypes
    StaticReadWrite 'Values are just held in memory when they are written
    DynamicReadOnly 'Values are randomized automatically
End Enum

''' <summary>
''' Members are positions, not rates: BaudRate_110 is 0, BaudRate_9600 is 6 and BaudRate_921600 is
''' 19, so the numeric value is not the baud rate.
''' </summary>
Public Enum BaudRateTypes
    BaudRate_110
    BaudRate_300
    BaudRate_600
    BaudRate_1200
    BaudRate_2400
    BaudRate_4800
    BaudRate_9600
    BaudRate_14400
    BaudRate_19200
    BaudRate_28800
    BaudRate_38400
    BaudRate_56000
    BaudRate_57600
    BaudRate_115200
    BaudRate_128000
    BaudRate_153600
    BaudRate_230400
    BaudRate_256000
    BaudRate_460800
    BaudRate_921600
End Enum

''' <summary>
''' DataBits_7 is 0 and DataBits_8 is 1, so these values are also positions rather than bit counts.
''' </summary>
Public Enum DataBitsTypes
    DataBits_7
    DataBits_8
End Enum

''' <summary>
''' Values run from None at 0 to Space at 4, in the same order and with the same numbers as
''' System.IO.Ports.Parity.
''' </summary>
Public Enum ParityTypes
    None
    Odd
    Even
    Mark
    Space
End Enum

''' <summary>
''' None is 0, One is 1, Two is 2 and OnePointFive is 3, matching System.IO.Ports.StopBits; None is
''' also the default.
''' </summary>
Public Enum StopBitsTypes
    None
    One
    Two
    OnePointFive
End Enum

Public Enum SiemensProcessorTypes
    S7_200
    S7_300
    S7_400
    S7_1200
    S7_1500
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

Public Enum AzureIoTTransportTypes
    AMQP
    AMQPWebSocketsOnly
End Enum

Public Enum TypeOfStatProcessTypes
    Avg
    Max
    Min
    LastSample
End Enum

Public Enum SiemensLinkTypes
    PC
    OP
    PG
End Enum

Public Enum VoiceLanguages 'note made public for NetAPI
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

Public Enum FailOverState
    FirstConnect
    Primary
    Failover
End Enum

Public Enum SerialTypes
    RTU
    ASCII
    TCP
    ENRON_RTU
    ENRON_ASCII
    ENRON_TCP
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

''' <summary>
''' This is the only enum here with explicit values. Each value equals the GPIO number in its name,
''' from 2 to 26, so a cast to Integer yields that number. Zero and 1 are not members, so a default
''' BCMPins holds 0, which matches no name.
''' </summary>
Public Enum BCMPins
    GPIO2_I2C_SDA1 = 2
    GPIO3_I2C_SCL1 = 3
    GPIO4_GCLK = 4
    GPIO5 = 5
    GPIO6 = 6
    GPIO7_SPI_CE1_N = 7
    GPIO8_SPI_CE0_N = 8
    GPIO9_SPI_MISO = 9
    GPIO10_SPI_MOSI = 10
    GPIO11_SPI_SCLK = 11
    GPIO12 = 12
    GPIO13 = 13
    GPIO14_UART_TxD = 14
    GPIO15_UART_RxD = 15
    GPIO16 = 16
    GPIO17 = 17
    GPIO18_PCM_CLK = 18
    GPIO19 = 19
    GPIO20 = 20
    GPIO21 = 21
    GPIO22 = 22
    GPIO23 = 23
    GPIO24 = 24
    GPIO25 = 25
    GPIO26 = 26
End Enum

Public Enum PinModes
    Input
    InputPullDown
    InputPullUp
    Output
End Enum

Public Enum WebRESTSessionType
    Web
    REST
End Enum

''' <summary>
''' Values rise from Unassigned at 0 through Enterprise at 1 down to ControlModule at 7, so numeric
''' order follows the listed hierarchy.
''' </summary>
Public Enum Isa95Level
    Unassigned
    Enterprise
    Site
    Area
    WorkCenter
    WorkUnit
    EquipmentModule
    ControlModule
End Enum

Public Enum Isa95WorkCenterType
    ProcessCell
    ProductionUnit
    ProductionLine
    StorageZone
End Enum

Public Enum Isa95WorkUnitType
    Unit
    WorkCell
    StorageUnit
End Enum

''' <summary>
''' Info is 0, Warning is 1 and Critical is 2, so the values rise in the listed order.
''' </summary>
Public Enum CertSeverity
    Info
    Warning
    Critical
End Enum

''' <summary>
''' Names are upper case with underscores, so ToString yields text such as EXPIRED directly.
''' </summary>
Public Enum CertFindingCode
    FILE_NOT_FOUND
    BAD_FORMAT
    PASSWORD_REQUIRED
    PASSWORD_WRONG
    EXPIRED
    NOT_YET_VALID
    EXPIRING_SOON
    NO_PRIVATE_KEY
    KEY_MISMATCH
    SELF_SIGNED
    UNTRUSTED_ROOT
    PARTIAL_CHAIN
    WRONG_EKU
    WEAK_ALGO
    SAN_MISMATCH
    PEER_UNTRUSTED
    PEER_EXPIRED
    NAME_MISMATCH
    REVOKED
    REVOCATION_UNKNOWN
    CLIENT_CERT_REJECTED
    NO_TLS_ON_PORT
    PROTOCOL_MISMATCH
    TLS_HANDSHAKE_FAILED
End Enum

Public Enum CertSourceKind
    PublicCert
    Pfx
    PemPair
    PemInline
    Thumbprint
End Enum

Public Enum CertChainStatus
    Unknown
    Trusted
    SelfSigned
    UntrustedRoot
    PartialChain
End Enum

Public Enum CertExpectedRole
    Unknown
    OwnClientIdentity
    OwnServerIdentity
    PeerCaAnchor
End Enum

''' <summary>
''' NA is zero, so an unset status reads as not applicable rather than Ok.
''' </summary>
Public Enum CertPasswordStatus
    NA
    Ok
    RequiredButMissing
    Wrong
End Enum
