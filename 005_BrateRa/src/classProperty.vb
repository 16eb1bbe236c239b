Imports System.Collections.Generic
''' <summary>
''' Describes one configuration setting for a driver or tag: its name, text, type, value and editor
''' input type, plus optional help metadata that drivers may leave empty.
''' </summary>
Public Class ClassProperty
    Private m_PropName As String
    Private m_PropDescription As String
    Private m_PropHelp As String
    Private m_PropType As Type
    Private m_PropValue As Object
    ''' <summary>
    ''' Starts as Manual, the enum's zero value, until a constructor or PropInputType sets it.
    ''' </summary>
    Private m_InputType As New ePropInputType
    Private m_Binding As String
    Private m_Units As String

    ''' <summary>
    ''' Members are numbered from 0 in declaration order, so inserting or reordering one shifts the
    ''' number of every later member and changes the meaning of any value stored or compared as a
    ''' number.
    ''' </summary>
    Public Enum ePropInputType
        Manual ' Direct text input allowed
        TagBrowser ' Property expects a tag Id
        AlarmGroupBrowse ' Property expects an Alarm Group
        FileBrowse ' Property expects a file
        WriteValue ' Property contains a static write value
        Value ' Property contains a single value, usually reserved for calculations
        DataQuality ' Property wants the quality of another tag
        Calculation ' Property contains calculation parameters
        OPCBrowser ' Property wants a list of OPC servers from the local computer
        OPCUABrowse
        DateAndTime ' User input of a combined date and time
        Time ' User input for a time
        DBFieldNamesList ' Internal use to show DB fields we will insert
        DBTagAliasList ' Internal list for tag aliases available for DB/CSV driver
        AlogNetNodesList ' Internal list for available Netnodes
        AlarmGroupList ' Internal list for available alarm groups
        TestEmail ' Test button for the email functionality
        TestSMS ' Test button for the SMS functionality
        TestVoice ' Test button for the text-to-speech functionality
        TwilioAccount ' Child data files for Twilio voice/SMS connections
        Password ' Fields used for entering password data
        NetNodeBrowse ' Internal list of THIS Netnode and the connected Lxd nodes
        SceEnableAll
        SecDisableAll
        SecEnableTagList
        SecDisableTagList
        SecAlarmGroupList
        OptLDCNamesList
        OptAlarmRemoteServicesList
        SysStatusList
        SysErrorsTree
        LicElectronicAct
        LicManualAct
        LicMoveLic
        LicUpdateLic
        LicList
        TextBlock ' Special class used for formatting long text in a properties editor
        DriverAddEdit ' Used for editing external driver configs
        DriverRefresh ' Used to re-initialize and reload an external driver
        OPCUAServerBrowse ' Internal list of available OPC UA servers
        OPCAEServerBrowse ' OPC A&E server browse
        OPCAEAttribList ' OPC A&E attrib list browse
        PathBrowse ' File system path browse
        TagGroupBrowse ' Special case for tag group selector
        ReportFileBrowse ' Special case for AutoReports Browse File (ability to preview from the browser)
        RecipeFieldNamesList ' Special case for Recipe
        UDPBroadcastList ' Special case for UDP Broadcast
        UDPReceiveList ' Special case for UDP Receive
        LicActivateDemo
        LicCode
        LicKey
        OPCUAServerEndPoint
        SecDBFieldList ' Used for updating records using security
        ValueEdit ' Used to write to a tag value (with confirmation)
        UpdateVersion ' Update to a new version of the software
        FileTransferIn ' Used to copy a file into an HDA
        FileTransferOut ' Used to copy a file out of an HDA
        ResetModbusStats ' Used to reset modbus tx rx statistics
        OPCServerFailOver ' Used to provide a failover server
        ABBrowse ' Used for browsing the Alarm Book/Action Book
        DataRouteList ' Used for browsing the available data routes
        SecEnableDriverList ' Used to select drivers to enable
        SecDisableDriverList ' Used to select drivers to disable
        WebhookEndpointList ' Used to select from a list of Webhook endpoints
        TestWebhook ' Used to select a test button
        TestNorbeTecGateway ' Used for NorbeTec posting
        AlarmGroupCsv ' Used to create the default alarm group CSV file
        CopyText ' Used to copy the text content of the control to the clipboard.
        Heading ' Used to create a heading divider in a properties editor
        SNMPBrowse ' Used to browse SNMP variables
        oBIXBrowse ' Used to browse oBIX mappable points
        BACnetBrowse ' Used to browse BACnet variables
        ' Input types the engine's editors use beyond this library's first version (appended, so the numbers above stay).
        ABAddress
        ABLogixAddress
        ABLogixTag
        AlarmGroup
        AlarmGroups
        AllenBradley
        AllenBradleyAddress
        Allen_Bradley
        BrowseTagGroup
        BrowseTags
        Browsing
        Button
        CAEventAttributes
        CAEventBrowser
        CLC
        CalcBuilder
        CalculationEditor
        CheckBox
        ClientIPandPortList
        ColumnAliases
        Comments
        DataRouteTagGroup
        DateOnly
        DateTimeFormat
        DefaultInput
        Directory
        DirectoryLocation
        DisplayOnly
        Document
        DocumentPath
        EventFormatPreview
        File
        FileName
        FilePath
        Folder
        FolderPath
        Generic
        Grid
        Group
        Header
        IP_x_Address
        Implicit_Write
        Int_Dec
        [Integer]
        JSON
        Label
        License
        LicenseDemo
        LicenseFingerprint
        LicenseMaintenance
        LicenseManual
        LicenseMove
        ModelOnlyAttributeTagAutoComplete
        MultiLineString
        Multiline
        NeedsMethodButtonFromClient
        NetworkNodes
        Node
        NodeId
        None
        NotInUse
        NumberNotInt32
        NumericBox
        OBIXServer
        OPC
        OPCItem
        OPCItemProperty
        OPCUABrowser
        OPCUAEndPoints
        OPCUANode
        OPCUANodeID
        OPCWizard
        ObjectNet
        OpenFileName
        PasswordBox
        PasswordString
        PortList
        PropLabel
        [ReadOnly]
        Read_Only
        RemoteSCADAHostingNames
        RichEditor
        SNMPOID
        SNMPOIDProperty
        SelectGroups
        SelectTagInternal
        SelectionList
        SelectionString
        ServicesStatus
        Standard
        [String]
        StringArray
        StringList
        StringListDisable
        StringListMaint
        StringListMaintDisable
        Tag
        TagCommonProperty
        TagGrid
        TagName
        TagNameList
        TagPicker
        TagVariable
        TagWithAliases
        Text
        TextBox
        TextEditor
        Text_Multi_Line
        Text_String
        TimeOnly
        Title
        ToggleDisableAll
        ToggleEnableAll
        TopicAliases
        UDTTag
        Universal
        UserEdit
        UserEditTagPicker
        UserGroups
        ValueOnly
        WebhookEndpoints
    End Enum


    'Default Constructor
    Public Sub New()

    End Sub

    ''' <summary>
    ''' A six-argument call binds here rather than to the next constructor, because VB prefers the
    ''' overload that needs no optional arguments. PropBinding and PropUnits then stay Nothing, not
    ''' the empty string.
    ''' </summary>
    Public Sub New(ByVal newPropName As String, ByVal newPropDescription As String, ByVal newPropHelp As String, ByVal newPropType As Type, ByVal newPropValue As Object, ByVal newPropInputType As ePropInputType)
        m_PropName = newPropName
        m_PropDescription = newPropDescription
        m_PropHelp = newPropHelp
        m_PropType = newPropType
        m_PropValue = newPropValue
        m_InputType = newPropInputType
    End Sub

    ''' <summary>
    ''' Property Constructor 
    ''' </summary>
    Public Sub New(ByVal newPropName As String, ByVal newPropDescription As String, ByVal newPropHelp As String, ByVal newPropType As Type, newPropValue As Object, ByVal newPropInputType As ePropInputType, Optional newBinding As String = "", Optional newUnits As String = "")
        m_PropName = newPropName
        m_PropDescription = newPropDescription
        m_PropHelp = newPropHelp
        m_PropType = newPropType
        m_PropValue = newPropValue
        m_InputType = newPropInputType
        m_Binding = newBinding
        m_Units = newUnits
    End Sub

    ''' <summary>
    ''' GetPropValue in BaseClass looks settings up by this name and returns the first match, so
    ''' later entries with the same name are never read.
    ''' </summary>
    Public Property PropName() As String
        Get
            Return (m_PropName)
        End Get
        Set(ByVal Value As String)
            m_PropName = Value
        End Set
    End Property

    Public Property PropDescription() As String
        Get
            Return (m_PropDescription)
        End Get
        Set(ByVal Value As String)
            m_PropDescription = Value
        End Set
    End Property

    Public Property PropHelp() As String
        Get
            Return (m_PropHelp)
        End Get
        Set(ByVal Value As String)
            m_PropHelp = Value
        End Set
    End Property

    Public Property PropType() As Type
        Get
            Return (m_PropType)
        End Get
        Set(ByVal Value As Type)
            m_PropType = Value
        End Set
    End Property

    ''' <summary>
    ''' Not checked against PropType; any object, or Nothing, can be stored.
    ''' </summary>
    Public Property PropValue() As Object
        Get
            Return (m_PropValue)
        End Get
        Set(ByVal Value As Object)
            m_PropValue = Value
        End Set
    End Property

    Public Property PropInputType() As ePropInputType
        Get
            Return (m_InputType)
        End Get
        Set(ByVal Value As ePropInputType)
            m_InputType = Value
        End Set
    End Property

    Public Property PropBinding() As String
        Get
            Return m_Binding
        End Get
        Set(ByVal Value As String)
            m_Binding = Value
        End Set
    End Property

    Public Property PropUnits() As String
        Get
            Return m_Units
        End Get
        Set(value As String)
            m_Units = value
        End Set
    End Property

    ' ---------------- Fluent metadata on ClassProperty ----------------
    ' These properties let driver authors attach richer help content to
    ' individual config properties. They can be set in fluent form:
    '     New ClassProperty("Name", "Desc", "Short Help", GetType(X), val, ...).
    '         Detail("longer prose...").
    '         Example("MyTag=500; ...").
    '         Range(0, 10000).
    '         AppliesImmediately().
    '         Related("OtherProp").
    '         Doc("SectionName").
    '         Since("V22")
    ' Drivers that don't use them get empty metadata.
    Public Property HelpDetail As String = ""
    ''' <summary>
    ''' These start empty, but the fluent helpers store whatever they are given, so Nothing can
    ''' still end up here.
    ''' </summary>
    Public Property HelpExample As String = ""
    ''' <summary>
    ''' Nothing means no bound. The bounds are only stored; nothing in this class checks PropValue
    ''' against them.
    ''' </summary>
    Public Property MinValue As Double? = Nothing
    Public Property MaxValue As Double? = Nothing

    ' ApplyTiming tells when an edit to this property takes effect.
    ' Unspecified means no classification.
    Public Enum eApplyTiming
        Unspecified       ' No apply-timing classification.
        Immediate         ' Takes effect without a driver restart.
        RestartRequired   ' Takes effect only after the driver is restarted.
    End Enum
    ''' <summary>
    ''' Stays Unspecified unless AppliesImmediately or RequiresRestart is called or the property is
    ''' set directly.
    ''' </summary>
    Public Property ApplyTiming As eApplyTiming = eApplyTiming.Unspecified

    ' Names of other properties this one relates to or constrains.
    Public Property RelatedNames As New List(Of String)

    ' Key into the documentation for this property. Free-form string.
    Public Property DocKey As String = ""

    ' Version string in which this property was introduced (e.g. "V22").
    Public Property SinceVersion As String = ""

    ' ---- Fluent setter helpers ----
    ' These return `Me` so setters can be chained:
    '     New ClassProperty(...).Detail("...").Range(0, 10000).AppliesImmediately()
    Public Function Detail(text As String) As ClassProperty
        ' Like every helper below, this changes this instance and returns it, so chaining on a
        ' shared ClassProperty alters it for every holder.
        HelpDetail = text
        Return Me
    End Function

    Public Function [Example](text As String) As ClassProperty
        HelpExample = text
        Return Me
    End Function

    ''' <summary>
    ''' Both bounds are set together and min is not checked against max, so Range(10, 0) is kept as
    ''' given.
    ''' </summary>
    Public Function Range(min As Double, max As Double) As ClassProperty
        MinValue = min
        MaxValue = max
        Return Me
    End Function

    ''' <summary>
    ''' Shares ApplyTiming with RequiresRestart, so whichever is called last wins.
    ''' </summary>
    Public Function AppliesImmediately() As ClassProperty
        ApplyTiming = eApplyTiming.Immediate
        Return Me
    End Function

    Public Function RequiresRestart() As ClassProperty
        ApplyTiming = eApplyTiming.RestartRequired
        Return Me
    End Function

    ''' <summary>
    ''' Appends, never replaces: Related("A").Related("A", "B") leaves A, A, B. A call with no names
    ''' adds nothing, and an explicit Nothing array is skipped.
    ''' </summary>
    Public Function Related(ParamArray names As String()) As ClassProperty
        If names IsNot Nothing Then RelatedNames.AddRange(names)
        Return Me
    End Function

    Public Function Doc(key As String) As ClassProperty
        DocKey = key
        Return Me
    End Function

    Public Function [Since](version As String) As ClassProperty
        SinceVersion = version
        Return Me
    End Function
End Class
