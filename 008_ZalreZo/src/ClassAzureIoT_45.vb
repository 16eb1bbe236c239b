' Publishes tag values from a driver interface to Azure IoT Hub or Azure Event Hubs, and applies
' values received back in m_DataQueue to runtime items. SetProperties stores the primary and
' failover settings and flags a reconnect. WriteValue and WriteValues queue outgoing rows. A 30 ms
' timer runs TimerRoutine, which schedules reconnects through SetUpDevice, serializes each row as
' JSON or Avro, and sends it on its own or in Event Hubs batches. With store and forward on,
' unsent messages wait in a memory queue, are flushed to .azb files, and are replayed before new
' data so that delivery keeps its order.
#Region "Imports"

Imports System.Threading
Imports System.Security.Cryptography
Imports System.Text
Imports System.Collections.Concurrent
Imports System.IO
Imports Microsoft.Azure.Devices
Imports Microsoft.Azure.Devices.Client
Imports Microsoft.Azure.Devices.Common.Exceptions
Imports Azure.Messaging.EventHubs.Producer
Imports Azure.Messaging.EventHubs
Imports Azure.Core
Imports Azure.Identity
Imports Azure.Data.SchemaRegistry
Imports Microsoft.Azure.Data.SchemaRegistry
Imports Microsoft.Azure.Data.SchemaRegistry.ApacheAvro
Imports Avro
Imports Avro.IO
Imports Avro.Generic
Imports System.Text.RegularExpressions

#End Region ' Imports

#Region "Classes"
''' <summary>
''' One instance serves one named driver interface. Its timer starts as soon as the object is built,
''' but TimerRoutine does no sending or item updating until SetUpDevice has run once and cleared
''' m_WaitingForSetupDevice.
''' </summary>
Public Class ClassAzureIoT_45
#Region "Class Variables"
    ' Note that TimerRoutine performs the reading from devices.

    ' Debug - Used to test the runtime without access to hardware
    Private m_Simulate As Boolean = False

    ''' <summary>
    ''' Each m_SystemError flag records that an error entry is currently raised. The matching code
    ''' logs the error once when it first occurs, then logs one clearing entry when the same step
    ''' next succeeds or at Shutdown. Config01 belongs to SetProperties, and Config03 to Config05
    ''' belong to the three levels of SetupTagDelegatesInGroup.
    ''' </summary>
    Dim m_SystemErrorConfig01 As Boolean = False
    Dim m_SystemErrorConfig02 As Boolean = False
    Dim m_SystemErrorConfig03 As Boolean = False
    Dim m_SystemErrorConfig04 As Boolean = False
    Dim m_SystemErrorConfig05 As Boolean = False
    Dim m_SystemErrorChannel01 As Boolean = False
    ''' <summary>
    ''' Keys are topics with a raised item error. In TimerRoutine, a good-quality value for such a
    ''' topic logs a recovery entry with the topic as item key. Shutdown clears every key the same
    ''' way and then empties the dictionary.
    ''' </summary>
    Dim m_SystemErrorItem01List As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Comm01 guards TimerRoutine as a whole and Comm04 guards sending rows from the write queue.
    ''' Comm05 covers device registration and Comm06 the registry step of SetUpDevice. Comm07 covers
    ''' message size, Comm08 the handling of a single row, Comm09 batch sends, Comm10 events too
    ''' large for a batch, and Comm11 batch creation.
    ''' </summary>
    Dim m_SystemErrorComm01 As Boolean = False
    Dim m_SystemErrorComm02 As Boolean = False
    Dim m_SystemErrorComm03 As Boolean = False
    Dim m_SystemErrorComm04 As Boolean = False
    Dim m_SystemErrorComm05 As Boolean = False
    Dim m_SystemErrorComm06 As Boolean = False
    Dim m_SystemErrorComm07 As Boolean = False
    Dim m_SystemErrorComm08 As Boolean = False
    Dim m_SystemErrorComm09 As Boolean = False
    Dim m_SystemErrorComm10 As Boolean = False
    Dim m_SystemErrorComm11 As Boolean = False
    ''' <summary>
    ''' Raised when a structure row cannot be filled into or encoded as an Avro record; cleared by
    ''' the next structure row that encodes.
    ''' </summary>
    Dim m_SystemErrorAzureAvro01 As Boolean = False
    ''' <summary>
    ''' Raised while OASLicense.Azure_License is False. During that time, values received in
    ''' m_DataQueue are taken off the queue and discarded instead of updating items.
    ''' </summary>
    Dim m_SystemErrorLicense01 As Boolean = False

    ' Config Variables
    Dim m_Name As String
    ''' <summary>
    ''' Selects which client SetUpDevice builds and which send path TimerRoutine takes.
    ''' SetProperties accepts both the underscore spelling and the spaced display text of each type.
    ''' </summary>
    Dim m_Azure_Type As ClassOASProperties.AzureTypes = ClassOASProperties.AzureTypes.IoT_x_Hub
    ''' <summary>
    ''' With Avro, SetUpDevice connects Event Hubs through a tenant client credential and loads a
    ''' record schema, and structure rows are encoded against it. With None, the producer is built
    ''' from the connection string.
    ''' </summary>
    Dim m_Schema_Type As ClassOASProperties.SchemaTypes = ClassOASProperties.SchemaTypes.None
    ''' <summary>
    ''' Primary connection settings. For Event Hubs without a schema, the connection string and the
    ''' hub URL field build the producer, with the hub URL acting as the event hub name. With a
    ''' schema, the host, tenant, client, secret, schema group and schema GUID are used instead. For
    ''' IoT Hub, the connection string feeds the registry, and the device ID and hub URL build the
    ''' device client.
    ''' </summary>
    Dim m_AzureEventHubHost As String = ""
    Dim m_AzureTenantId As String = ""
    Dim m_AzureClientId As String = ""
    Dim m_AzureClientSecret As String = ""
    Dim m_AzureSchemaGroup As String = ""
    Dim m_AzureSchemaGUID As String = ""
    Dim m_AzureIoTDeviceID As String = ""
    Dim m_AzureIoTConnectionString As String = ""
    Dim m_AzureIoTHubURL As String = ""
    ''' <summary>
    ''' When not empty, every Event Hubs batch, whether live or replayed, is created with this
    ''' partition key, so all events in the batch go to the same partition.
    ''' </summary>
    Dim m_AzurePartitionKey As String = ""
    ''' <summary>
    ''' Set only from the strings AMQP or AMQPWebSocketsOnly. For Event Hubs, the WebSockets value
    ''' switches the producer's transport to AMQP over WebSockets.
    ''' </summary>
    Dim m_AzureIoTTransport As ClassAzureIoT_45.AzureIoTTransportTypes_45 = ClassAzureIoT_45.AzureIoTTransportTypes_45.AMQP
    ''' <summary>
    ''' When True, messages that cannot be sent now are queued in memory and later written to buffer
    ''' files for replay. When False, TimerRoutine deletes any buffer files it finds and empties the
    ''' memory queue.
    ''' </summary>
    Dim m_EnableStoreAndForward As Boolean = False
    ''' <summary>
    ''' Chooses the replay order of buffer files: True sends the newest file first, False the oldest
    ''' first. Changing it makes the next pass reload the file list in the new order.
    ''' </summary>
    Dim m_LastInFirstOut As Boolean = False

    ''' <summary>
    ''' Turns on the failover settings below. TimerRoutine alternates between primary and failover
    ''' only while this is True, and ForceFailover has no effect without it.
    ''' </summary>
    Dim m_EnableFailover As Boolean
    ''' <summary>
    ''' Failover copies of the primary settings. Whenever m_UseFailoverSettings is True, they are
    ''' used by SetUpDevice, by the deviceId in generated JSON, and for the Event Hubs partition
    ''' key.
    ''' </summary>
    Dim m_Failover_AzureEventHubHost As String = ""
    Dim m_Failover_AzureTenantId As String = ""
    Dim m_Failover_AzureClientId As String = ""
    Dim m_Failover_AzureClientSecret As String = ""
    Dim m_Failover_AzureSchemaGroup As String = ""
    Dim m_Failover_AzureSchemaGUID As String = ""
    Dim m_Failover_AzureIoTDeviceID As String = ""
    Dim m_Failover_AzureIoTConnectionString As String = ""
    Dim m_Failover_AzureIoTHubURL As String = ""
    Dim m_Failover_AzurePartitionKey As String = ""
    Dim m_Failover_AzureIoTTransport As ClassAzureIoT_45.AzureIoTTransportTypes_45 = ClassAzureIoT_45.AzureIoTTransportTypes_45.AMQP

    ''' <summary>
    ''' Optional tag outputs for connection state. UpdateCommState writes the inverse of the quality
    ''' to the bad tag and the quality itself to the good tag. UpdateBufferingState writes whether
    ''' buffer files are pending. Each write happens only when its flag is True and its tag name is
    ''' not empty.
    ''' </summary>
    Dim m_Comm_Bad As Boolean = False
    Dim m_Comm_BadTag As String = ""
    Dim m_Comm_Good As Boolean = False
    Dim m_Comm_GoodTag As String = ""
    Dim m_Comm_Buffering As Boolean = False
    Dim m_Comm_BufferingTag As String = ""

    ''' <summary>
    ''' True while the current or next client is built from the failover settings. Only the
    ''' reconnect logic in TimerRoutine changes it, and SetUpDevice reads it to pick the settings.
    ''' </summary>
    Private m_UseFailoverSettings As Boolean = False
    Private m_ForceFailover As Boolean = False
    Private m_ForcePrimary As Boolean = False
    ''' <summary>
    ''' Set a century back so the first rate comparison in TimerRoutine is already past due and the
    ''' first retry is immediate. SetProperties resets both timestamps the same way.
    ''' </summary>
    Private m_LastReconnectTime As DateTime = Date.UtcNow.AddYears(-100)
    Private m_LastFailoverReconnectTime As DateTime = Date.UtcNow.AddYears(-100)
    ''' <summary>
    ''' Number of seconds between reconnect attempts on the same settings, and between checks to
    ''' switch between primary and failover. SetProperties converts the incoming value with CDbl.
    ''' </summary>
    Private m_CheckToReturnToOnlineRate As Double = 60
    ''' <summary>
    ''' Failover state. FirstConnect means the next reconnect goes to primary at once. Primary and
    ''' Failover record which settings the last connection attempt used.
    ''' </summary>
    Private m_LastFailoverMode As FailOverState = FailOverState.FirstConnect

    ''' <summary>
    ''' Set when setup or a send fails. On the next tick, TimerRoutine decides from the failover
    ''' state and the rate whether to reconnect now and with which settings. The flag stays set
    ''' until a reconnect actually starts.
    ''' </summary>
    Private m_NeedsReconnect As Boolean = False
    ''' <summary>
    ''' Set when LastInFirstOut changes, so that TimerRoutine reloads the buffer file list and
    ''' GetAllBufferedFileNames applies the new order.
    ''' </summary>
    Private m_ResetStoreAndForward As Boolean = False

    ''' <summary>
    ''' Requests SetUpDevice on the next tick. SetProperties sets it on a connection change,
    ''' ForceFailover and ForcePrimary set it on a switch, and the reconnect schedule in
    ''' TimerRoutine sets it.
    ''' </summary>
    Dim m_DriverInterfaceParameterHasChanged As Boolean = False

    Dim m_DriverInterfaceParameterHaveBeenSetOnce As Boolean
    ''' <summary>
    ''' True between Shutdown and the next SetProperties call. While True, the timer is stopped and
    ''' SetUpDevice returns before connecting.
    ''' </summary>
    Dim m_HasBeenShutdown As Boolean = False
    ''' <summary>
    ''' Requests a rebuild of m_AddressesAndDelegates from PollingList. TimerRoutine sets it after
    ''' every reconnect so items are remapped.
    ''' </summary>
    Private m_TagsHaveChanged As Boolean = False 'for polling
    ''' <summary>
    ''' Set when SetUpDevice fails. The next TimerRoutine pass marks every item bad once and then
    ''' clears it.
    ''' </summary>
    Private m_SetAllAsBadQuality As Boolean = False

    ' Key is the topic name, value is the list of references for the topic.
    Dim PollingList As New Dictionary(Of String, Object)


    ''' <summary>
    ''' Copy of PollingList built by SetupTagDelegatesInGroup, mapping each topic to a List(Of
    ''' Object) of ClassDriverInterfaceAzureIoTRuntimeUpdate. Incoming values and the bad-quality
    ''' sweep read only this copy, and always under its own lock.
    ''' </summary>
    Dim m_AddressesAndDelegates As New Dictionary(Of String, Object)


    ''' <summary>
    ''' Values received for items, as ClassMQTTValue_45 entries. Each tick, TimerRoutine swaps in an
    ''' empty queue under this field's lock and applies the entries it took out.
    ''' </summary>
    Friend m_DataQueue As New ConcurrentQueue(Of Object)

    ''' <summary>
    ''' Serialized messages as Byte arrays that could not be sent. When no files are pending, they
    ''' go straight to the IoT Hub client; otherwise they are written to a buffer file once the 60
    ''' second window has passed.
    ''' </summary>
    Private m_StoreAndForwardQueue As New ConcurrentQueue(Of Object)
    ''' <summary>
    ''' Start of the current 60 second window before the memory queue is written to disk. It is
    ''' reset on every tick while the queue is empty and after every write attempt.
    ''' </summary>
    Private m_LastWriteToBufferTime As Date = Date.UtcNow

    ''' <summary>
    ''' Full paths of buffer files waiting to be replayed, kept in send order. Entry 0 is always the
    ''' next file to send, and it is removed only once the file has been handled.
    ''' </summary>
    Private BufferredFileNames As New List(Of Object)
    ''' <summary>
    ''' True while buffer files may still exist. While True, new rows are stored instead of sent, so
    ''' they follow the buffered data rather than overtaking it.
    ''' </summary>
    Private m_checkForBufferFiles As Boolean = True
    ' Note that TimerRoutine performs the reading from devices.
    Private localTimer As New Threading.Timer(AddressOf TimerRoutine, Nothing, 30, 30) 'Use for polling interval type
    ''' <summary>
    ''' Re-entry guard. TimerRoutine is an Async Sub, so the timer may fire again while an earlier
    ''' pass is awaiting a send. Ticks that arrive in the meantime exit at once until the flag is
    ''' cleared at the end of the pass.
    ''' </summary>
    Private m_InTimerRoutine As Boolean = False

    ''' <summary>
    ''' Rows queued by WriteValue and WriteValues. Each row is an Object array in the layout parsed
    ''' in the Write region of TimerRoutine.
    ''' </summary>
    Private m_WriteValuesQueue As New ConcurrentQueue(Of Object)

    Private m_TagsAndAddressesThatHaveBeenAddedBefore As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Set by the owner to stop work. The next tick that does not overlap a running pass sets
    ''' ReadyToBeKilled and returns without doing anything. SetProperties sets Kill back to False.
    ''' </summary>
    Friend Kill As Boolean = False
    Friend ReadyToBeKilled As Boolean

    ''' <summary>
    ''' Starts True, so TimerRoutine stays idle until the first SetUpDevice finishes. SetUpDevice
    ''' sets it True again for the whole of each connection attempt.
    ''' </summary>
    Private m_WaitingForSetupDevice As Boolean = True

#Region "Azure"
    ''' <summary>
    ''' Used only for IoT Hub, to register or look up the device and obtain its symmetric key. A new
    ''' one is created on every IoT Hub setup.
    ''' </summary>
    Private RegistryManager As RegistryManager
    Private m_deviceClient As DeviceClient
    ''' <summary>
    ''' Primary symmetric key returned by the last successful AddDeviceAsync. It authenticates the
    ''' device client, and it is kept when a later registry step raises.
    ''' </summary>
    Private m_deviceKey As String = ""
    ''' <summary>
    ''' Event Hubs producer. A value of Nothing means not connected, which makes TimerRoutine store
    ''' messages and request a reconnect.
    ''' </summary>
    Dim m_eventHubClient As EventHubProducerClient
    Dim m_schemaRegistryClient As SchemaRegistryClient
    Dim m_SchemaSerializerAvro As SchemaRegistryAvroSerializer
    ''' <summary>
    ''' Avro record schema parsed from the schema registry during setup. Structure rows in
    ''' TimerRoutine are encoded against it.
    ''' </summary>
    Dim m_recordSchemaAvro As RecordSchema
    Private m_schemaMapping As Dictionary(Of String, String)

    ''' <summary>
    ''' Last value and quality sent for each topic, stored as ClassMQTTValue_45 and used to skip
    ''' unchanged values. It is cleared after each reconnect, and one topic is removed after a
    ''' failed send, so that value is sent again.
    ''' </summary>
    Private m_PreviousValuesSent As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Settings the current clients were built with. SetUpDevice compares them with the active
    ''' settings to decide whether an existing client can be kept.
    ''' </summary>
    Private prevDeviceId As String = ""
    Private prevIoTHubURL As String = ""
    Private prevConnectionString As String = ""
    Private prevSchemaType As ClassOASProperties.SchemaTypes = ClassOASProperties.SchemaTypes.None
    Private prevAzureEventHubHost As String = ""
    Private prevAzureTenantId As String = ""
    Private prevAzureClientId As String = ""
    Private prevAzureClientSecret As String = ""
    Private prevAzureSchemaGroup As String = ""
    Private prevAzureSchemaGUID As String = ""
    Private prevIoTTransport As AzureIoTTransportTypes_45

    ''' <summary>
    ''' True once SetUpDevice has been called. The store-and-forward code starts setup directly only
    ''' while this is False, and afterwards it only requests a reconnect.
    ''' </summary>
    Private m_ConnectedCalledAtLeastOnce As Boolean = False
    ''' <summary>
    ''' When True, GetAllBufferedFileNames scans the folder. It stays True only while the last scan
    ''' found files, or after a new buffer file has been written.
    ''' </summary>
    Private m_CheckBufferedState As Boolean = True
#End Region

#End Region ' Class Variables

#Region "Class Properties"

    ''' <summary>
    ''' Reports whether the active connection settings are the failover set.
    ''' </summary>
    Friend ReadOnly Property IsUsingFailoverParameters As Boolean
        Get
            Return m_UseFailoverSettings
        End Get
    End Property

    ''' <summary>
    ''' Setting True while failover is enabled makes the next reconnect use the failover settings
    ''' and keep them. Setting False resets the state to FirstConnect, so the next reconnect goes
    ''' back to primary. With failover disabled, only the stored value changes.
    ''' </summary>
    Friend Property ForceFailover As Boolean
        Get
            Return m_ForceFailover
        End Get
        Set(value As Boolean)
            ' Writing the same value again does nothing, so repeated writes do not trigger
            ' reconnects.
            If value = m_ForceFailover Then Return

            m_ForceFailover = value
            If Not m_EnableFailover Then Return

            If value Then
                'we use the value in config and we don't want to switch back
                'until the user sets to false or until they change 
            Else
                m_LastFailoverMode = FailOverState.FirstConnect
            End If

            ' In both directions a reconnect runs on the next tick, and TimerRoutine applies the
            ' forced mode before calling SetUpDevice.
            m_DriverInterfaceParameterHasChanged = True
        End Set
    End Property

    ''' <summary>
    ''' Setting True while connected on failover settings resets the state, so the next tick
    ''' reconnects to primary. FailoverAllowed then stays False, so a failing primary is retried
    ''' instead of falling back. Setting False changes nothing until the next failure.
    ''' </summary>
    Friend Property ForcePrimary As Boolean
        Get
            Return m_ForcePrimary
        End Get

        Set(value As Boolean)
            ' Writing the same value again does nothing and leaves the connection as it is.
            If value = m_ForcePrimary Then Return

            m_ForcePrimary = value
            If value AndAlso m_EnableFailover AndAlso m_UseFailoverSettings Then
                m_LastFailoverMode = FailOverState.FirstConnect
                m_DriverInterfaceParameterHasChanged = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Consulted only in the Primary branch of the reconnect schedule, to choose between trying
    ''' failover and retrying primary.
    ''' </summary>
    Private ReadOnly Property FailoverAllowed As Boolean
        Get
            Return m_EnableFailover AndAlso Not m_ForcePrimary
        End Get
    End Property

#End Region ' Class Properties

#Region "Constructor/Destructors"

    ''' <summary>
    ''' Only stores the name. The timer field is already running, but it stays idle until a setting
    ''' change leads to the first SetUpDevice.
    ''' </summary>
    Public Sub New(NewName As String)
        m_Name = NewName
    End Sub

#End Region ' Constructor/Destructors

#Region "Opcode Handlers Called by Driver Interface"

    Friend Function HasBeenShutdown() As Boolean
        Return m_HasBeenShutdown
    End Function

    ''' <summary>
    ''' Flattens a DriverPropertySet into matching name and value arrays and passes them to the
    ''' array overload, which does all the parsing and change detection. The names here must match
    ''' the Case labels in that overload, or the value is ignored.
    ''' </summary>
    Friend Sub SetProperties(ps As DriverPropertySet)
        ' Pass through the Properties into the local variables, change flags, etc.
        Dim PropertyNames As New List(Of String)
        Dim Values As New List(Of Object)
        ' Adding to both lists in one call keeps them aligned, so index i of the names always
        ' matches index i of the values.
        Dim AddProperty As Action(Of String, Object) = Sub(localName As String, localValue As Object)
                                                           PropertyNames.Add(localName)
                                                           Values.Add(localValue)
                                                       End Sub
        AddProperty("Name", ps.Name)
        AddProperty("Azure_Type", ps.Azure_Type)
        AddProperty("Schema_Type", ps.Schema_Type)
        AddProperty("AzureEventHubHost", ps.AzureEventHubHost)
        AddProperty("AzureTenantId", ps.AzureTenantId)
        AddProperty("AzureClientId", ps.AzureClientId)
        AddProperty("AzureClientSecret", ps.AzureClientSecret)
        AddProperty("AzureSchemaGroup", ps.AzureSchemaGroup)
        AddProperty("AzureSchemaGUID", ps.AzureSchemaGUID)
        AddProperty("AzureIoTDeviceID", ps.AzureIoTDeviceID)
        AddProperty("AzureIoTConnectionString", ps.AzureIoTConnectionString)
        AddProperty("AzureIoTHubURL", ps.AzureIoTHubURL)
        AddProperty("AzurePartitionKey", ps.AzurePartitionKey)
        AddProperty("AzureIoTTransport", ps.AzureIoTTransport)
        AddProperty("Comm_Bad", ps.Comm_Bad)
        AddProperty("Comm_BadTag", ps.Comm_BadTag)
        AddProperty("Comm_Good", ps.Comm_Good)
        AddProperty("Comm_GoodTag", ps.Comm_GoodTag)
        AddProperty("Comm_Buffering", ps.Comm_Buffering)
        AddProperty("Comm_BufferingTag", ps.Comm_BufferingTag)

        AddProperty("EnableFailover", ps.EnableFailover)
        AddProperty("EnableStoreAndForward", ps.EnableStoreAndForward)
        AddProperty("LastInFirstOut", ps.LastInFirstOut)
        AddProperty("Failover_AzureEventHubHost", ps.Failover_AzureEventHubHost)
        AddProperty("Failover_AzureTenantId", ps.Failover_AzureTenantId)
        AddProperty("Failover_AzureClientId", ps.Failover_AzureClientId)
        AddProperty("Failover_AzureClientSecret", ps.Failover_AzureClientSecret)
        AddProperty("Failover_AzureSchemaGroup", ps.Failover_AzureSchemaGroup)
        AddProperty("Failover_AzureSchemaGUID", ps.Failover_AzureSchemaGUID)
        AddProperty("Failover_AzureIoTDeviceID", ps.Failover_AzureIoTDeviceID)
        AddProperty("Failover_AzureIoTConnectionString", ps.Failover_AzureIoTConnectionString)
        AddProperty("Failover_AzureIoTHubURL", ps.Failover_AzureIoTHubURL)
        AddProperty("Failover_AzurePartitionKey", ps.Failover_AzurePartitionKey)
        AddProperty("Failover_AzureIoTTransport", ps.Failover_AzureIoTTransport)
        AddProperty("CheckToReturnToOnlineRate", ps.CheckToReturnToOnlineRate)
        SetProperties(PropertyNames.ToArray, Values.ToArray)
    End Sub


    ''' <summary>
    ''' Pass in properties and set values in their derived classes with their property interface.
    ''' Each derived class has to overwrite this function and take the properties they need and assign them here.
    ''' </summary>
    ''' <param name="PropertyNames">Array of strings which are the property names</param>
    ''' <param name="Values">Array of objects</param>
    ''' <remarks></remarks>
    Friend Sub SetProperties(PropertyNames() As String, Values() As Object)

        ' Starts False and becomes True when any connection setting differs from its copy taken
        ' before the loop.
        Dim NeedsSetupDevice As Boolean
        Dim SchemaType As ClassOASProperties.SchemaTypes
        Dim AzureType As ClassOASProperties.AzureTypes
        Dim AzureEventHubHost As String
        Dim AzureTenantId As String
        Dim AzureClientId As String
        Dim AzureClientSecret As String
        Dim AzureSchemaGroup As String
        Dim AzureSchemaGUID As String
        Dim AzureIoTDeviceID As String
        Dim AzureIoTConnectionString As String
        Dim AzureIoTHubURL As String
        Dim AzurePartitionKey As String
        Dim AzureIoTTransport As AzureIoTTransportTypes_45
        Dim EnableFailover As Boolean
        Dim Failover_AzureEventHubHost As String
        Dim Failover_AzureTenantId As String
        Dim Failover_AzureClientId As String
        Dim Failover_AzureClientSecret As String
        Dim Failover_AzureSchemaGroup As String
        Dim Failover_AzureSchemaGUID As String
        Dim Failover_AzureIoTDeviceID As String
        Dim Failover_AzureIoTConnectionString As String
        Dim Failover_AzureIoTHubURL As String
        Dim Failover_AzurePartitionKey As String
        Dim Failover_AzureIoTTransport As AzureIoTTransportTypes_45
        Dim LastInFirstOut As Boolean

        Try

            ' Clears any earlier kill request so that the timer resumes its work.
            Kill = False

            ' Note the following examples of properties that might be used:
            SchemaType = m_Schema_Type
            AzureType = m_Azure_Type
            AzureEventHubHost = m_AzureEventHubHost
            AzureTenantId = m_AzureTenantId
            AzureClientId = m_AzureClientId
            AzureClientSecret = m_AzureClientSecret
            AzureSchemaGroup = m_AzureSchemaGroup
            AzureSchemaGUID = m_AzureSchemaGUID
            AzureIoTDeviceID = m_AzureIoTDeviceID
            AzureIoTConnectionString = m_AzureIoTConnectionString
            AzureIoTHubURL = m_AzureIoTHubURL
            AzurePartitionKey = m_AzurePartitionKey
            AzureIoTTransport = m_AzureIoTTransport
            EnableFailover = m_EnableFailover

            Failover_AzureEventHubHost = m_Failover_AzureEventHubHost
            Failover_AzureTenantId = m_Failover_AzureTenantId
            Failover_AzureClientId = m_Failover_AzureClientId
            Failover_AzureClientSecret = m_Failover_AzureClientSecret
            Failover_AzureSchemaGroup = m_Failover_AzureSchemaGroup
            Failover_AzureSchemaGUID = m_Failover_AzureSchemaGUID
            Failover_AzureIoTDeviceID = m_Failover_AzureIoTDeviceID
            Failover_AzureIoTConnectionString = m_Failover_AzureIoTConnectionString
            Failover_AzureIoTHubURL = m_Failover_AzureIoTHubURL
            Failover_AzurePartitionKey = m_Failover_AzurePartitionKey
            Failover_AzureIoTTransport = m_Failover_AzureIoTTransport
            ' LastInFirstOut is copied as well, but a change to it only reorders the buffer files
            ' and does not reconnect.
            LastInFirstOut = m_LastInFirstOut

            ' Loop through all properties of interest for the interface as a whole
            For i = 0 To PropertyNames.GetLength(0) - 1
                Select Case PropertyNames(i)
                    Case "Name"
                        ' The name is also part of the buffer file names, so after a rename the
                        ' rescan no longer finds files written under the old name.
                        m_Name = Values(i)
                    Case "Azure_Type"
                        ' Both the enum name and the display text are accepted; for example,
                        ' Event_x_Hubs and Event Hubs both select Event Hubs. Any other text keeps
                        ' the current type.
                        Select Case CStr(Values(i))
                            Case "IoT_x_Hub", "IoT Hub"
                                m_Azure_Type = ClassOASProperties.AzureTypes.IoT_x_Hub
                            Case "Event_x_Hubs", "Event Hubs"
                                m_Azure_Type = ClassOASProperties.AzureTypes.Event_x_Hubs
                        End Select
                    Case "Schema_Type"
                        Select Case CStr(Values(i))
                            Case "None"
                                m_Schema_Type = ClassOASProperties.SchemaTypes.None
                            Case "Avro"
                                m_Schema_Type = ClassOASProperties.SchemaTypes.Avro
                        End Select
                    Case "AzureEventHubHost"
                        m_AzureEventHubHost = Values(i)
                    Case "AzureTenantId"
                        m_AzureTenantId = Values(i)
                    Case "AzureClientId"
                        m_AzureClientId = Values(i)
                    Case "AzureClientSecret"
                        m_AzureClientSecret = Values(i)
                    Case "AzureSchemaGroup"
                        m_AzureSchemaGroup = Values(i)
                    Case "AzureSchemaGUID"
                        m_AzureSchemaGUID = Values(i)
                    Case "AzureIoTDeviceID"
                        m_AzureIoTDeviceID = Values(i)
                    Case "AzureIoTConnectionString"
                        m_AzureIoTConnectionString = Values(i)
                    Case "AzureIoTHubURL"
                        m_AzureIoTHubURL = Values(i)
                    Case "AzurePartitionKey"
                        m_AzurePartitionKey = Values(i)
                    Case "AzureIoTTransport"
                        Select Case CStr(Values(i))
                            Case "AMQP"
                                m_AzureIoTTransport = ClassAzureIoT_45.AzureIoTTransportTypes_45.AMQP
                            Case "AMQPWebSocketsOnly"
                                m_AzureIoTTransport = ClassAzureIoT_45.AzureIoTTransportTypes_45.AMQPWebSocketsOnly
                        End Select
                    Case "Comm_Bad"
                        m_Comm_Bad = Values(i)
                    Case "Comm_BadTag"
                        m_Comm_BadTag = Values(i)
                    Case "Comm_Good"
                        m_Comm_Good = Values(i)
                    Case "Comm_GoodTag"
                        m_Comm_GoodTag = Values(i)
                    Case "Comm_Buffering"
                        m_Comm_Buffering = Values(i)
                    Case "Comm_BufferingTag"
                        m_Comm_BufferingTag = Values(i)
                    Case "EnableFailover"
                        m_EnableFailover = Values(i)
                    Case "EnableStoreAndForward"
                        m_EnableStoreAndForward = Values(i)
                    Case "LastInFirstOut"
                        m_LastInFirstOut = Values(i)
                    Case "Failover_AzureEventHubHost"
                        m_Failover_AzureEventHubHost = Values(i)
                    Case "Failover_AzureTenantId"
                        m_Failover_AzureTenantId = Values(i)
                    Case "Failover_AzureClientId"
                        m_Failover_AzureClientId = Values(i)
                    Case "Failover_AzureClientSecret"
                        m_Failover_AzureClientSecret = Values(i)
                    Case "Failover_AzureSchemaGroup"
                        m_Failover_AzureSchemaGroup = Values(i)
                    Case "Failover_AzureSchemaGUID"
                        m_Failover_AzureSchemaGUID = Values(i)
                    Case "Failover_AzureIoTDeviceID"
                        m_Failover_AzureIoTDeviceID = Values(i)
                    Case "Failover_AzureIoTConnectionString"
                        m_Failover_AzureIoTConnectionString = Values(i)
                    Case "Failover_AzureIoTHubURL"
                        m_Failover_AzureIoTHubURL = Values(i)
                    Case "Failover_AzurePartitionKey"
                        m_Failover_AzurePartitionKey = Values(i)
                    Case "Failover_AzureIoTTransport"
                        Select Case CStr(Values(i))
                            Case "AMQP"
                                m_Failover_AzureIoTTransport = ClassAzureIoT_45.AzureIoTTransportTypes_45.AMQP
                            Case "AMQPWebSocketsOnly"
                                m_Failover_AzureIoTTransport = ClassAzureIoT_45.AzureIoTTransportTypes_45.AMQPWebSocketsOnly
                        End Select
                    Case "CheckToReturnToOnlineRate"
                        ' The value goes through text first, so both the number 30 and the string
                        ' 30 give 30 seconds. Text that is not a number raises, which is logged as
                        ' Configuration - 001.
                        m_CheckToReturnToOnlineRate = CDbl(CStr(Values(i)))

                End Select

            Next


            ' Moving the timestamps a century back and returning to FirstConnect lets the next
            ' reconnect start at once on primary settings, without waiting out
            ' m_CheckToReturnToOnlineRate.
            m_LastReconnectTime = Date.UtcNow.AddYears(-100)
            m_LastFailoverReconnectTime = m_LastReconnectTime
            m_LastFailoverMode = FailOverState.FirstConnect

            ' Test the interface specific properties here that require a change to the connection.

            If SchemaType <> m_Schema_Type Then NeedsSetupDevice = True
            ' A difference in any primary or failover setting, in the Azure type, or in the
            ' failover switch requests a new SetUpDevice. Changes to the Comm tag settings, store
            ' and forward, or CheckToReturnToOnlineRate take effect without reconnecting.
            If AzureType <> m_Azure_Type Then NeedsSetupDevice = True
            If AzureEventHubHost <> m_AzureEventHubHost Then NeedsSetupDevice = True
            If AzureTenantId <> m_AzureTenantId Then NeedsSetupDevice = True
            If AzureClientId <> m_AzureClientId Then NeedsSetupDevice = True
            If AzureClientSecret <> m_AzureClientSecret Then NeedsSetupDevice = True
            If AzureSchemaGroup <> m_AzureSchemaGroup Then NeedsSetupDevice = True
            If AzureSchemaGUID <> m_AzureSchemaGUID Then NeedsSetupDevice = True
            If AzureIoTDeviceID <> m_AzureIoTDeviceID Then NeedsSetupDevice = True
            If AzureIoTConnectionString <> m_AzureIoTConnectionString Then NeedsSetupDevice = True
            If AzureIoTHubURL <> m_AzureIoTHubURL Then NeedsSetupDevice = True
            If AzurePartitionKey <> m_AzurePartitionKey Then NeedsSetupDevice = True
            If AzureIoTTransport <> m_AzureIoTTransport Then NeedsSetupDevice = True

            If EnableFailover <> m_EnableFailover Then NeedsSetupDevice = True

            If Failover_AzureEventHubHost <> m_Failover_AzureEventHubHost Then NeedsSetupDevice = True
            If Failover_AzureTenantId <> m_Failover_AzureTenantId Then NeedsSetupDevice = True
            If Failover_AzureClientId <> m_Failover_AzureClientId Then NeedsSetupDevice = True
            If Failover_AzureClientSecret <> m_Failover_AzureClientSecret Then NeedsSetupDevice = True
            If Failover_AzureSchemaGroup <> m_Failover_AzureSchemaGroup Then NeedsSetupDevice = True
            If Failover_AzureSchemaGUID <> m_Failover_AzureSchemaGUID Then NeedsSetupDevice = True
            If Failover_AzureIoTDeviceID <> m_Failover_AzureIoTDeviceID Then NeedsSetupDevice = True
            If Failover_AzureIoTConnectionString <> m_Failover_AzureIoTConnectionString Then NeedsSetupDevice = True
            If Failover_AzureIoTHubURL <> m_Failover_AzureIoTHubURL Then NeedsSetupDevice = True
            If Failover_AzurePartitionKey <> m_Failover_AzurePartitionKey Then NeedsSetupDevice = True
            If Failover_AzureIoTTransport <> m_Failover_AzureIoTTransport Then NeedsSetupDevice = True

            ' A changed order only asks TimerRoutine to rebuild the buffer file list.
            If LastInFirstOut <> m_LastInFirstOut Then
                m_ResetStoreAndForward = True
            End If

            m_DriverInterfaceParameterHaveBeenSetOnce = True

            If NeedsSetupDevice Then
                m_DriverInterfaceParameterHasChanged = True
            End If

            ' Shutdown stopped the timer, so a new property set restarts it at the 30 ms interval
            ' and clears the shutdown state.
            If m_HasBeenShutdown Then
                m_HasBeenShutdown = False
                localTimer.Change(30, 30)
            End If

            ' The first success after a logged failure writes the clearing entry.
            If m_SystemErrorConfig01 Then
                m_SystemErrorConfig01 = False
                OASLogs.LogSystemError(0, False, "AzureIoT", m_Name, "Configuration - 001", 1, "AzureIoT: SetProperties: OK", False, False, "")
            End If

        Catch ex As Exception
            If Not m_SystemErrorConfig01 Then
                m_SystemErrorConfig01 = True
                OASLogs.LogSystemErrorWithStack(0, True, "AzureIoT", m_Name, "Configuration - 001", 1, "AzureIoT: SetProperties: Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            End If
            If OASLogs.m_LogTransactionsAzureIoT Then OASLogs.LogCustom("Azure-" & m_Name, "*** Driver Interface: " & m_Name & " SetProperties: Exception: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds m_AddressesAndDelegates from PollingList under both locks, taking PollingList
    ''' first. Each topic maps to the same list object as in PollingList, not to a copy. A topic
    ''' whose entry cannot be read is logged and left out, and the rebuild continues with the
    ''' others.
    ''' </summary>
    Private Sub SetupTagDelegatesInGroup()
        ' Assign the delegates for each tag, taking into account no tag renaming if not needed.

        ' Protect from access by OPC Server: AddTag, WriteValue, setting 
        Dim CurrentTime As DateTime
        ' Step marker written into logged exception messages, to show how far the method got
        ' before it failed.
        Dim ICanWaitMaybeIHaveToSomeDay As Integer = 0

        Try

            ICanWaitMaybeIHaveToSomeDay = 1
            ICanWaitMaybeIHaveToSomeDay = 2
            ICanWaitMaybeIHaveToSomeDay = 5

            CurrentTime = Date.UtcNow
            ICanWaitMaybeIHaveToSomeDay = 6

            ' Lock PollingList and m_AddressesAndDelegates since we read from one and add to the other.
            SyncLock PollingList
                SyncLock m_AddressesAndDelegates
                    ' Clearing first drops topics that are no longer in PollingList.
                    m_AddressesAndDelegates.Clear() ' Rebuild the whole thing
                    ICanWaitMaybeIHaveToSomeDay = 10
                    For Each kvp As KeyValuePair(Of String, Object) In PollingList
                        Try
                            ICanWaitMaybeIHaveToSomeDay = 11
                            ' Here, the key is the topic
                            ' References is a list of objects as defined below
                            ICanWaitMaybeIHaveToSomeDay = 12
                            Try
                                ICanWaitMaybeIHaveToSomeDay = 13
                                Dim Topic As String = kvp.Key
                                Dim References As List(Of Object) = CType(kvp.Value, List(Of Object))
                                ICanWaitMaybeIHaveToSomeDay = 14
                                ' Reads the first reference to check the entry. An empty or
                                ' wrongly typed list raises here, the inner Catch logs it, and
                                ' that topic is left out of the rebuilt map.
                                Dim Reference As ClassDriverInterfaceAzureIoTRuntimeUpdate = CType(References(0), ClassDriverInterfaceAzureIoTRuntimeUpdate)
                                Dim ReadOnlyItem As Boolean = Reference.m_ReadOnly
                                Dim WriteOnlyItem As Boolean = Reference.m_WriteOnly

                                ICanWaitMaybeIHaveToSomeDay = 25
                                If m_AddressesAndDelegates.ContainsKey(Topic) Then
                                    m_AddressesAndDelegates(Topic) = kvp.Value
                                Else
                                    ICanWaitMaybeIHaveToSomeDay = 27
                                    m_AddressesAndDelegates.Add(Topic, kvp.Value)
                                End If
                                ' Success on a topic clears the inner error entry if one is
                                ' raised.
                                If m_SystemErrorConfig04 Then
                                    m_SystemErrorConfig04 = False
                                    OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 004", 4, "AzureIoT: SetupTagDelegatesInGroup: OK", False, False, "")
                                End If
                            Catch ex As Exception
                                If Not m_SystemErrorConfig04 Then
                                    m_SystemErrorConfig04 = True
                                    OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Configuration - 004", 4, "AzureIoT: SetupTagDelegatesInGroup: Step: " & ICanWaitMaybeIHaveToSomeDay.ToString & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                End If
                            End Try
                            ICanWaitMaybeIHaveToSomeDay = 28
                            ICanWaitMaybeIHaveToSomeDay = 29
                            If m_SystemErrorConfig05 Then
                                m_SystemErrorConfig05 = False
                                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 005", 5, "AzureIoT: SetupTagDelegatesInGroup: OK", False, False, "")
                            End If
                        Catch ex As Exception
                            If Not m_SystemErrorConfig05 Then
                                m_SystemErrorConfig05 = True
                                OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Configuration - 005", 5, "AzureIoT: SetupTagDelegatesInGroup: Step: " & ICanWaitMaybeIHaveToSomeDay.ToString & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                            End If
                        End Try
                    Next
                End SyncLock
            End SyncLock

            If m_SystemErrorConfig03 Then
                m_SystemErrorConfig03 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 003", 3, "AzureIoT: SetupTagDelegatesInGroup: OK", False, False, "")
            End If
        Catch ex As Exception
            If Not m_SystemErrorConfig03 Then
                m_SystemErrorConfig03 = True
                OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Configuration - 003", 3, "AzureIoT: SetupTagDelegatesInGroup: Step: " & ICanWaitMaybeIHaveToSomeDay.ToString & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Queues one row for TimerRoutine, which takes it on its next pass. The row format is not
    ''' checked until it is parsed there.
    ''' </summary>
    Friend Sub WriteValue(ByVal DriverSpecificInfo() As Object)

        ' Protect from multiple access by routine TimerRoutine
        SyncLock m_WriteValuesQueue
            m_WriteValuesQueue.Enqueue(CType(DriverSpecificInfo, Object))
        End SyncLock

    End Sub

    ''' <summary>
    ''' Queues a list of rows in order under one lock, so TimerRoutine's snapshot takes them
    ''' together. An element that is not an Object array raises, and the rows queued before it stay
    ''' queued.
    ''' </summary>
    Friend Sub WriteValues(ByVal ArrayOfDriverSpecificInfoRows As List(Of Object))

        ' Protect from multiple access by routine TimerRoutine
        SyncLock m_WriteValuesQueue
            For j = 0 To ArrayOfDriverSpecificInfoRows.Count - 1
                Dim DriverSpecificInfo() As Object = CType(ArrayOfDriverSpecificInfoRows(j), Object())

                m_WriteValuesQueue.Enqueue(DriverSpecificInfo)
            Next
        End SyncLock

    End Sub

    ''' <summary>
    ''' Reports to the optional buffering tag whether buffer files are pending.
    ''' </summary>
    Private Sub UpdateBufferingState(BufferingState As Boolean)
        If m_Comm_Buffering AndAlso m_Comm_BufferingTag <> "" Then
            OASWriteTagValues.AddWriteValue(m_Comm_BufferingTag, BufferingState)
        End If
    End Sub

    ''' <summary>
    ''' Mirrors the connection result to the optional tags. For example, a failed send writes True
    ''' to the bad tag and False to the good tag.
    ''' </summary>
    Private Sub UpdateCommState(NewQuality As Boolean)
        If m_Comm_Bad AndAlso m_Comm_BadTag <> "" Then
            OASWriteTagValues.AddWriteValue(m_Comm_BadTag, Not NewQuality)
        End If

        If m_Comm_Good AndAlso m_Comm_GoodTag <> "" Then
            OASWriteTagValues.AddWriteValue(m_Comm_GoodTag, NewQuality)
        End If
    End Sub

    ''' <summary>
    ''' Marks every mapped item bad once, time-stamped in local time or UTC as
    ''' ModuleCommon.TimeStampIsUTC selects. TimerRoutine calls it after SetUpDevice has raised
    ''' m_SetAllAsBadQuality.
    ''' </summary>
    Private Sub SetAllAsBadQuality()
        Dim References As List(Of Object)
        Dim CurrentTime As DateTime

        If ModuleCommon.TimeStampIsUTC Then
            CurrentTime = DateTime.UtcNow
        Else
            CurrentTime = DateTime.Now
        End If

        SyncLock m_AddressesAndDelegates

            ' Runs under the map lock, so TimerRoutine cannot apply received values to the same
            ' items at the same time.
            For Each References In m_AddressesAndDelegates.Values
                For Each Item As ClassDriverInterfaceAzureIoTRuntimeUpdate In References
                    Item.UpdateValue(Nothing, CurrentTime, False)
                Next
            Next

        End SyncLock
    End Sub

    ''' <summary>
    ''' Clears the client fields first, so the rest of the current pass sees no client and stores
    ''' new messages. It then flags a reconnect for the next tick and closes the old clients off the
    ''' timer thread.
    ''' </summary>
    Private Sub ForceReconnectAfterSendFailure()
        Dim disposeClient As DeviceClient = m_deviceClient
        Dim closeEventHubClient As EventHubProducerClient = m_eventHubClient

        m_deviceClient = Nothing
        m_eventHubClient = Nothing
        m_NeedsReconnect = True

        DisposeClientsInBackground(disposeClient, closeEventHubClient)
    End Sub

    ''' <summary>
    ''' Releases replaced clients on a background task, so a slow close does not hold up setup.
    ''' </summary>
    Private Sub DisposeClientsInBackground(disposeClient As DeviceClient, closeEventHubClient As EventHubProducerClient)
        ' Each client is closed in its own Try, so a failure disposing the device client still
        ' lets the Event Hubs producer close. Errors from either close are ignored.
        If disposeClient Is Nothing AndAlso closeEventHubClient Is Nothing Then Return
        ' The caller does not wait for this task, so a slow close cannot delay SetUpDevice or the
        ' timer pass.
        Task.Run(Sub()
                     Try
                         If disposeClient IsNot Nothing Then
                             disposeClient.Dispose()
                         End If
                     Catch
                     End Try

                     Try
                         If closeEventHubClient IsNot Nothing Then
                             closeEventHubClient.CloseAsync().GetAwaiter().GetResult()
                         End If
                     Catch
                     End Try
                 End Sub)
    End Sub

    'This is called from  store and forward or at startup once, other read from the BufferredFileNames array
    Private Sub GetAllBufferedFileNames(localGroupName As String)
        ' Rebuilds BufferredFileNames from disk only while m_CheckBufferedState is True; otherwise
        ' the list and the buffering tag are left as they are. Clearing m_ResetStoreAndForward
        ' here means a requested reorder counts as handled by this call.
        Dim DirectoryPath As String
        Dim SearchPattern As String
        Dim Files As System.IO.FileInfo()

        m_ResetStoreAndForward = False

        If m_CheckBufferedState Then

            ' Cleared before the scan and set again only if files are found, so an empty folder is
            ' not rescanned until a new buffer file is written.
            m_CheckBufferedState = False

            DirectoryPath = OASStoreAndForward.StoreDataLogBufferPathToUse ' path that is set in the scripts, e.g. "C:\OPCSystemsStoreAndForward\"

            ' The pattern matches the names written by TimerRoutine: AzureIoT_, the interface
            ' name, _AzureIoT, a fourteen-digit UTC timestamp and .azb.
            SearchPattern = "AzureIoT_" & localGroupName & "_AzureIoT*.azb" ' for safety, different then SaF files from other drivers

            BufferredFileNames.Clear()

            Try
                Dim thisDir As New System.IO.DirectoryInfo(DirectoryPath)
                Dim FileName As String
                Files = thisDir.GetFiles(SearchPattern) ' note that GetFiles reads the list into memory so you have to update it every time you need it or call this function...

                For Each foundFile In Files
                    FileName = foundFile.FullName
                    BufferredFileNames.Add(FileName)
                Next

                ' The timestamp in each name has a fixed width, so sorting the full paths puts the
                ' files in order from oldest to newest before the optional reversal.
                If BufferredFileNames.Count > 0 Then
                    m_CheckBufferedState = True
                    BufferredFileNames.Sort() ' may need to add 0's so sort is correct, e.g. 001, 002, 003...101...
                    If m_LastInFirstOut Then BufferredFileNames.Reverse() ' so it starts at the end of the list
                End If

            Catch ex As Exception

            End Try
            ' A scan that fails, for example because the folder is missing, leaves the list empty
            ' and reports no buffering.
            UpdateBufferingState(BufferredFileNames.Count > 0)
        End If
    End Sub

    ''' <summary>
    ''' Stops the timer and clears every raised error entry with a Shutdown message. A later
    ''' SetProperties restarts the timer.
    ''' </summary>
    Friend Sub Shutdown()

        ' Setting this first stops SetUpDevice from starting a new connection even if a pass is
        ' still running.
        m_HasBeenShutdown = True

        localTimer.Change(-1, -1) ' stop the timer

        If OASLogs.m_LogTransactionsAzureIoT Then OASLogs.LogCustom("Azure-" & m_Name, "Driver Interface: " & m_Name & " Shutdown")

        Try
            ' Reset any errors
            If m_SystemErrorConfig01 Then
                m_SystemErrorConfig01 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 001", 1, "Shutdown", False, False, "")
            End If

            If m_SystemErrorConfig02 Then
                m_SystemErrorConfig02 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 002", 2, "Shutdown", False, False, "")
            End If

            If m_SystemErrorConfig03 Then
                m_SystemErrorConfig03 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 003", 3, "Shutdown", False, False, "")
            End If

            If m_SystemErrorConfig04 Then
                m_SystemErrorConfig04 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 004", 4, "Shutdown", False, False, "")
            End If

            If m_SystemErrorConfig05 Then
                m_SystemErrorConfig05 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 005", 5, "Shutdown", False, False, "")
            End If

            If m_SystemErrorComm01 Then
                m_SystemErrorComm01 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 001", 1, "Shutdown", False, False, "")
            End If

            If m_SystemErrorComm02 Then
                m_SystemErrorComm02 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 002", 2, "Shutdown", False, False, "")
            End If

            If m_SystemErrorComm03 Then
                m_SystemErrorComm03 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 003", 3, "Shutdown", False, False, "")
            End If

            If m_SystemErrorComm04 Then
                m_SystemErrorComm04 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 001", 1, "Shutdown", False, False, "")
            End If

            If m_SystemErrorComm05 Then
                m_SystemErrorComm05 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 001", 1, "Shutdown", False, False, "")
            End If

            If m_SystemErrorComm06 Then
                m_SystemErrorComm06 = False
                OASLogs.LogSystemError(0, False, "DriverInterface - Registry Manager", m_Name, "Communications - 001", 1, "Shutdown", False, False, "")
            End If

            If m_SystemErrorComm07 Then
                m_SystemErrorComm07 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Message Size", 1, "Shutdown", False, False, "")
            End If

            If m_SystemErrorComm08 Then
                m_SystemErrorComm08 = False
                OASLogs.LogSystemError(0, False, "AzureIoT", m_Name, "Writing Value", 1, "Shutdown", False, False, "")
            End If

            If m_SystemErrorComm09 Then
                m_SystemErrorComm09 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Send", 1, "Shutdown", False, False, "")
            End If

            If m_SystemErrorComm10 Then
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Event Size", 1, "Shutdown", False, False, "") 'clear if has logged
                m_SystemErrorComm10 = False
            End If

            If m_SystemErrorComm11 Then
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Create Batch", 1, "Shutdown", False, False, "") 'clear if has logged
                m_SystemErrorComm11 = False
            End If

            If m_SystemErrorAzureAvro01 Then
                m_SystemErrorAzureAvro01 = False
                OASLogs.LogSystemError(0, False, "Azure Event Hubs", m_Name, "Avro", 1, "Shutdown", False, False, "")
            End If

            If m_SystemErrorChannel01 Then
                m_SystemErrorChannel01 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 001", 1, "Shutdown", False, False, "")
            End If

            ' Item errors are cleared one topic at a time, passing the topic as the item key.
            If m_SystemErrorItem01List.Count > 0 Then
                Dim key As String
                For Each key In m_SystemErrorItem01List.Keys
                    OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Item - 001", 1, key & ": Shutdown", False, True, key)
                Next
                m_SystemErrorItem01List.Clear()
            End If

        Catch
        End Try

    End Sub

#End Region ' Opcode Handlers Called by Driver Interface

#Region "Timer Routine that handles reading, writing and status updates"

    ''' <summary>
    ''' One pass of the driver loop, in a fixed order: apply the reconnect schedule, reconnect if
    ''' settings changed, rebuild the item map, snapshot the write queue, replay or buffer stored
    ''' data, send the snapshot, then apply received values. Sending the snapshot only after the
    ''' buffered data is what keeps delivery in order. Any unhandled exception is logged once as
    ''' Communications - 001, and the pass still ends normally.
    ''' </summary>
    Private Async Sub TimerRoutine(ByVal State As Object)

        ' Checked before Kill, so a kill request is only acknowledged on a tick that does not
        ' overlap a running pass.
        If m_InTimerRoutine Then Exit Sub

        If Kill Then
            ReadyToBeKilled = True
            Exit Sub
        End If

        m_InTimerRoutine = True

        ' When transaction logging is on, timings and events are collected in LogString and
        ' written as a single entry at the end of the pass.
        Dim LogTransactions As Boolean = False
        Dim Routine As Stopwatch
        Dim LogString As StringBuilder
        If OASLogs.m_LogTransactionsAzureIoT Then
            Routine = New Stopwatch
            Routine.Start()
            LogTransactions = True
            LogString = New StringBuilder
        End If

        Dim UseTopicName As String
        Dim localDeviceId As String
        Dim Value As Object
        Dim Quality As Boolean
        Dim ValueStatus As String
        Dim Timestamp As DateTime
        Dim ValueIsJSONString As Boolean
        Dim ExecuteBrowseAndPoll As Boolean

        Try

#Region "Any Setup Device that needed to be done?"
            'Any Setup Device that needed to be done?
            If m_NeedsReconnect AndAlso Not m_HasBeenShutdown Then
                ' Runs only after a failure has asked for a reconnect. Each branch either starts a
                ' new attempt by setting m_DriverInterfaceParameterHasChanged, or waits. A current
                ' time earlier than the last attempt, as after a clock change, counts as past due.
                Dim newTimeStamp As DateTime = Date.UtcNow
                Dim ReattemptTime As Date
                Dim CheckForFailBackTime As Date
                Dim CheckForFailOverTime As Date

                ' Forced failover retries the failover settings, but at most once per
                ' m_CheckToReturnToOnlineRate while already on failover. For example, with a rate
                ' of 60 and a failed failover attempt at 10:00:00, the next attempt waits until
                ' after 10:01:00.
                If m_ForceFailover AndAlso m_EnableFailover Then

                    CheckForFailOverTime = m_LastFailoverReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate)
                    ' Coming from Primary or FirstConnect, the switch to failover happens at once.
                    If (m_LastFailoverMode <> FailOverState.Failover) OrElse (newTimeStamp < m_LastFailoverReconnectTime) OrElse (newTimeStamp > CheckForFailOverTime) Then
                        'if failover is activated but they are already trying failover then we don't want to just keep trying
                        'since the connection process may not be completed. Wait until we have checked if failback can be done
                        '(first if statement) before trying this.
                        If m_LastFailoverMode = FailOverState.Failover Then
                            'they are trying failover but connection could not be made not and failback is not active
                            ForcedFailoverLog.LogForcedFailoverFailure("AzureIoT", m_Name, "not connected to the failover endpoint")
                        End If
                        ' The failover settings are applied by the reconnect that the parameter
                        ' flag starts below, in this same pass.
                        m_UseFailoverSettings = True
                        m_DriverInterfaceParameterHasChanged = True
                        m_LastFailoverReconnectTime = newTimeStamp
                        m_LastFailoverMode = FailOverState.Failover
                    End If
                    'else they are trying to connect to failover but it is not done, do nothing until the connection fails
                Else

                    ' FirstConnect retries primary at once. Primary tries failover when it is
                    ' allowed and retries primary otherwise. Failover returns to primary once the
                    ' rate has passed. While a wait is running, m_NeedsReconnect stays True, so
                    ' every tick checks again.
                    Select Case m_LastFailoverMode
                        Case FailOverState.FirstConnect
                            m_DriverInterfaceParameterHasChanged = True  'just means start trying to reconnect
                            m_UseFailoverSettings = False
                            m_LastReconnectTime = newTimeStamp
                            m_LastFailoverMode = FailOverState.Primary

                        Case FailOverState.Primary
                            ' Failover is tried at once after the first primary failure, because
                            ' m_LastFailoverReconnectTime starts a century back. Later switches to
                            ' failover wait for the rate.
                            If FailoverAllowed Then
                                CheckForFailOverTime = m_LastFailoverReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate)
                                If (newTimeStamp < m_LastFailoverReconnectTime) Or (newTimeStamp > CheckForFailOverTime) Then 'could be that the system clock time was changed
                                    m_UseFailoverSettings = True
                                    m_DriverInterfaceParameterHasChanged = True
                                    m_LastFailoverReconnectTime = newTimeStamp
                                    m_LastFailoverMode = FailOverState.Failover
                                Else
                                    'do nothing, wait until the next time to check since it failed, do not want to be too agressive
                                End If
                            Else
                                ' Without failover, primary is retried once the rate has passed
                                ' since the last primary attempt; for example, 60 seconds after an
                                ' attempt at 10:00:00.
                                ReattemptTime = m_LastReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate)
                                If (newTimeStamp < m_LastReconnectTime) Or (newTimeStamp > ReattemptTime) Then 'could be that the system clock time was changed
                                    m_UseFailoverSettings = False
                                    m_DriverInterfaceParameterHasChanged = True
                                    m_LastReconnectTime = newTimeStamp
                                    m_LastFailoverMode = FailOverState.Primary
                                Else
                                    'wait longer
                                End If
                            End If

                        Case FailOverState.Failover
                            ' A failure while on failover goes back to primary once the rate has
                            ' passed since the last primary attempt. If primary then fails again,
                            ' the Primary branch can move back to failover after its own wait.
                            CheckForFailBackTime = m_LastReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate)
                            If (newTimeStamp < m_LastReconnectTime) Or (newTimeStamp > CheckForFailBackTime) Then 'could be that the system clock time was changed
                                m_UseFailoverSettings = False
                                m_DriverInterfaceParameterHasChanged = True
                                m_LastReconnectTime = newTimeStamp
                                m_LastFailoverMode = FailOverState.Primary
                            End If
                    End Select
                End If
            End If
#End Region

#Region "Reconnect if parameter modified."
            If m_DriverInterfaceParameterHasChanged Then

                ' A first connection always starts on the primary settings.
                If m_LastFailoverMode = FailOverState.FirstConnect Then
                    m_UseFailoverSettings = False
                    m_LastReconnectTime = DateTime.UtcNow
                    m_LastFailoverMode = FailOverState.Primary
                End If
                ' A forced failover overrides that choice and switches to failover before
                ' SetUpDevice reads m_UseFailoverSettings.
                If m_ForceFailover AndAlso m_EnableFailover Then
                    If Not m_UseFailoverSettings Then
                        m_UseFailoverSettings = True
                        m_LastFailoverReconnectTime = Date.UtcNow
                        m_LastFailoverMode = FailOverState.Failover
                    End If
                End If
                ' Both flags are cleared before setup, so a failure inside SetUpDevice can set
                ' m_NeedsReconnect again for the next tick.
                m_NeedsReconnect = False
                m_DriverInterfaceParameterHasChanged = False

                ' Driver specific code here ... basically
                SetUpDevice()

                ' Since the driver just reconnected, start with a fresh list of previously sent values.
                SyncLock m_PreviousValuesSent
                    m_PreviousValuesSent.Clear()
                End SyncLock
                ' A reconnect also rebuilds the item map from PollingList, in the section just
                ' below.
                m_TagsHaveChanged = True
            End If
#End Region

#Region "Any groups to update?"
            ' Any groups to update?
            If m_TagsHaveChanged Then
                ' Cleared before the rebuild, so a change flagged during the rebuild triggers
                ' another rebuild on the next tick.
                m_TagsHaveChanged = False
                SetupTagDelegatesInGroup()
            End If
#End Region

            ' SetUpDevice runs without being awaited. It sets this flag before its first await and
            ' clears it when done, so passes during a connection attempt stop here and leave
            ' queued rows for a later pass.
            If m_WaitingForSetupDevice Then
                m_InTimerRoutine = False
                'do nothing until we are done trying to reconnect after switching modes
                Exit Sub
            End If
            '.... Send writes in the queue to the device....
#Region "Write Values"

            ' Swapping in a new queue under the lock takes every row queued so far; rows added
            ' later wait for the next pass. The snapshot is sent only after any buffered data
            ' below has been handled.
            Dim TempWriteValuesQueue() As Object = {}

            SyncLock m_WriteValuesQueue
                '....Pass m_WriteValuesQueue  into TempWriteValuesQueue for internal processing  and then reset for filling by other processes....
                If m_WriteValuesQueue.Count > 0 Then
                    ReDim TempWriteValuesQueue(m_WriteValuesQueue.Count - 1)
                    m_WriteValuesQueue.CopyTo(TempWriteValuesQueue, 0)
                    m_WriteValuesQueue = New ConcurrentQueue(Of Object) ' clear the queue
                End If
            End SyncLock

#End Region
            UseTopicName = ""

            ' Device ID placed in each generated JSON message, taken from the same settings set as
            ' the connection.
            If m_UseFailoverSettings Then
                localDeviceId = m_Failover_AzureIoTDeviceID
            Else
                localDeviceId = m_AzureIoTDeviceID
            End If

            '....Check if there are store and forward files, if so we will publish them....

#Region "Publish Store and Forward data If it is enabled and connection exists"
            If m_EnableStoreAndForward Then

                '....Update buffer status periodically
                If m_checkForBufferFiles Then
                    ' The file list is reloaded when it is empty or when the order was changed.
                    ' Finding nothing stops file checks until a new buffer file is written.
                    If BufferredFileNames.Count < 1 Or m_ResetStoreAndForward Then
                        GetAllBufferedFileNames(m_Name)
                        If BufferredFileNames.Count < 1 Then m_checkForBufferFiles = False
                    End If

                    '....Publish store and forward file data....
                    If BufferredFileNames.Count > 0 Then

                        ' There are buffered files but no client for the active type. Before any
                        ' setup has run, setup is started here; after that, only a reconnect is
                        ' requested so that the schedule applies.
                        If Not m_Simulate AndAlso (((m_Azure_Type = ClassOASProperties.AzureTypes.Event_x_Hubs) And m_eventHubClient Is Nothing) Or
                            ((m_Azure_Type = ClassOASProperties.AzureTypes.IoT_x_Hub) And m_deviceClient Is Nothing)) Then
                            If Not (m_ConnectedCalledAtLeastOnce) Then
                                SetUpDevice()
                            Else
                                'only reconnect after a timeout or if losing the connection
                                m_NeedsReconnect = True
                            End If
                        End If

                        ' Azure - PublishStoredAndForward
                        If m_Simulate OrElse
                            ((m_Azure_Type = ClassOASProperties.AzureTypes.Event_x_Hubs) And m_eventHubClient IsNot Nothing) OrElse
                            ((m_Azure_Type = ClassOASProperties.AzureTypes.IoT_x_Hub) And m_deviceClient IsNot Nothing) Then

                            ' Start time of this replay, used below to stop after 60 seconds so
                            ' that new data is not held back without end.
                            Dim BeginTime As DateTime = DateTime.UtcNow

                            While BufferredFileNames.Count > 0
                                Dim FileName As String
                                Dim messageBytes As Byte()
                                Dim EventDataBatch As EventDataBatch
                                Dim CreatingBatch As Boolean
                                Dim dataBack As Boolean
                                Dim msgCount As Integer
                                Dim msgBytes As Integer
                                Dim AddedToBatch As Boolean

                                UpdateBufferingState(True) 'only update if we have files

                                ' Files are always processed from the head of the list, which
                                ' GetAllBufferedFileNames or the LIFO insert has already put in
                                ' send order.
                                FileName = CStr(BufferredFileNames.Item(0))
                                ' A dataBack of True means keep the file and stop replaying for
                                ' this pass. It stays False only when every message of the file
                                ' was handled, and the file is then deleted. A file that is kept
                                ' is sent again from its first message on a later pass.
                                dataBack = False

                                Try
                                    If File.Exists(FileName) Then
                                        CreatingBatch = False

                                        Try
                                            AddedToBatch = False
                                            msgCount = 0
                                            msgBytes = 0

                                            If m_Azure_Type = ClassOASProperties.AzureTypes.Event_x_Hubs AndAlso Not m_Simulate AndAlso m_eventHubClient IsNot Nothing Then

                                                If LogTransactions Then
                                                    LogString.AppendLine("  Event Hub Publish from Store and Forward:")
                                                End If

                                                ' Marks that an exception at this point comes from
                                                ' batch creation, which the Catch below treats as a
                                                ' reason to keep the file.
                                                CreatingBatch = True

                                                Dim szPartitionKey As String = ""
                                                If m_UseFailoverSettings Then
                                                    szPartitionKey = m_Failover_AzurePartitionKey
                                                Else
                                                    szPartitionKey = m_AzurePartitionKey
                                                End If

                                                ' A partition key pins the whole batch to one
                                                ' partition; without one, the service picks the
                                                ' partition.
                                                If szPartitionKey <> "" Then
                                                    EventDataBatch = Await m_eventHubClient.CreateBatchAsync(New CreateBatchOptions With {
                                                                                                                .PartitionKey = szPartitionKey
                                                                                                             })
                                                Else
                                                    EventDataBatch = Await m_eventHubClient.CreateBatchAsync()
                                                End If

                                                CreatingBatch = False

                                                If m_SystemErrorComm11 Then
                                                    OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Create Batch", 1, "Success", False, False, "")
                                                    m_SystemErrorComm11 = False
                                                End If

                                            End If

                                            ' Azure - StoreAndForward
                                            Try
                                                messageBytes = System.IO.File.ReadAllBytes(FileName)
                                            Catch ex As Exception
                                                ' Setting dataBack before rethrowing keeps an
                                                ' unreadable file for a later pass.
                                                dataBack = True
                                                Throw
                                            End Try

                                            ' A buffer file holds the array that
                                            ' ClassByteConvert.ToByte wrote in the flush step
                                            ' below. Each element is one serialized message.
                                            Dim BufferedObjects() As Object = ClassByteConvert.FromByte(messageBytes)

                                            For Each ByteMessage As Byte() In BufferedObjects

                                                Try

                                                    'Azure - StoreAndForward
                                                    If m_Azure_Type = ClassOASProperties.AzureTypes.Event_x_Hubs Then

                                                        If Not m_Simulate Then
                                                            If m_eventHubClient IsNot Nothing Then

                                                                ' Event Hubs messages are packed into the batch
                                                                ' until it is full. A full batch is then sent, and a
                                                                ' new one is started with the message that did not
                                                                ' fit.
                                                                If EventDataBatch.TryAdd(New EventData(ByteMessage)) Then
                                                                    AddedToBatch = True
                                                                    msgCount += 1
                                                                    msgBytes += ByteMessage.Length
                                                                ElseIf AddedToBatch Then
                                                                    'batch has reached the size limit of the account tier, send it and start a new one
                                                                    If LogTransactions Then
                                                                        LogString.AppendLine("  *** Had to break up batch due to size limitation in Azure tier, 256 KB for basic, 1 MB for Standard and Premium")
                                                                        LogString.AppendLine("  Suggest to set publish frequency to 1 second and use multiple drivers each with fewer tags to publish and/or decrease Max Tags per Publish.")
                                                                        LogString.AppendLine("  Number of events: " & msgCount.ToString)
                                                                        LogString.AppendLine("  Number of total bytes: " & msgBytes.ToString)
                                                                    End If

                                                                    Try
                                                                        Await m_eventHubClient.SendAsync(EventDataBatch)

                                                                        UpdateCommState(True)

                                                                        If LogTransactions Then
                                                                            LogString.AppendLine("  Send Success")
                                                                        End If

                                                                        If m_SystemErrorComm09 Then
                                                                            m_SystemErrorComm09 = False
                                                                            OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Send", 1, "Success", False, False, "")
                                                                        End If

                                                                        CreatingBatch = True

                                                                        Dim NextPartitionKey As String = ""
                                                                        If m_UseFailoverSettings Then
                                                                            NextPartitionKey = m_Failover_AzurePartitionKey
                                                                        Else
                                                                            NextPartitionKey = m_AzurePartitionKey
                                                                        End If

                                                                        If NextPartitionKey <> "" Then
                                                                            EventDataBatch = Await m_eventHubClient.CreateBatchAsync(New CreateBatchOptions With {
                                                                                                                                        .PartitionKey = NextPartitionKey
                                                                                                                                     })
                                                                        Else
                                                                            EventDataBatch = Await m_eventHubClient.CreateBatchAsync()
                                                                        End If

                                                                        CreatingBatch = False

                                                                        If m_SystemErrorComm11 Then
                                                                            OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Create Batch", 1, "Batch Created", False, False, "")
                                                                            m_SystemErrorComm11 = False
                                                                        End If

                                                                        msgCount = 0
                                                                        msgBytes = 0
                                                                        AddedToBatch = False

                                                                        ' If the message does not fit even an empty batch,
                                                                        ' it is logged and skipped, and the file can still
                                                                        ' be deleted afterwards.
                                                                        If EventDataBatch.TryAdd(New EventData(ByteMessage)) Then
                                                                            AddedToBatch = True
                                                                            msgCount += 1
                                                                            msgBytes += ByteMessage.Length
                                                                            If m_SystemErrorComm10 Then
                                                                                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Event Size", 1, "Event added", False, False, "")
                                                                                m_SystemErrorComm10 = False
                                                                            End If
                                                                        Else
                                                                            If Not m_SystemErrorComm10 Then
                                                                                OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Event Size", 1, "Event was not added, message size too large for Event Hub account. Number of bytes: " & ByteMessage.Length.ToString, False, False, "", New StackFrame(0, True))
                                                                                m_SystemErrorComm10 = True
                                                                            End If
                                                                            If LogTransactions Then
                                                                                LogString.AppendLine("  *** Event was not added, message size too large for Event Hub account. Number of bytes: " & ByteMessage.Length.ToString)
                                                                                LogString.AppendLine("  See https://learn.microsoft.com/en-us/azure/event-hubs/event-hubs-quotas")
                                                                                LogString.AppendLine("  Suggest to set publish frequency to 1 second and use multiple drivers each with fewer tags to publish and/or decrease Max Tags per Publish.")
                                                                            End If
                                                                        End If

                                                                    Catch ex As Exception
                                                                        ' A failed send of a full batch keeps the file for a
                                                                        ' later pass, which replays it from its first
                                                                        ' message.
                                                                        UpdateCommState(False)
                                                                        If Not m_SystemErrorComm09 Then
                                                                            OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Send", 1, "SendAsync Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                                            m_SystemErrorComm09 = True
                                                                        End If
                                                                        dataBack = True
                                                                        If LogTransactions Then
                                                                            LogString.AppendLine("  Exception: " & ex.Message)
                                                                        End If
                                                                    End Try
                                                                Else
                                                                    ' Rejection by an empty batch means this message
                                                                    ' alone exceeds the batch size limit. It is skipped
                                                                    ' rather than blocking the file.
                                                                    If Not m_SystemErrorComm10 Then
                                                                        OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Event Size", 1, "Event was not added, message size too large for Event Hub account. Number of bytes: " & ByteMessage.Length.ToString, False, False, "", New StackFrame(0, True))
                                                                        m_SystemErrorComm10 = True
                                                                    End If
                                                                    If LogTransactions Then
                                                                        LogString.AppendLine("  *** Event was not added, message size too large for Event Hub account. Number of bytes: " & ByteMessage.Length.ToString)
                                                                        LogString.AppendLine("  See https://learn.microsoft.com/en-us/azure/event-hubs/event-hubs-quotas")
                                                                        LogString.AppendLine("  Suggest to set publish frequency to 1 second and use multiple drivers each with fewer tags to publish and/or decrease Max Tags per Publish.")
                                                                    End If
                                                                End If

                                                            Else
                                                                ' The producer disappeared during replay, so the
                                                                ' file is kept and replay stops for this pass.
                                                                dataBack = True
                                                                Exit For
                                                            End If
                                                        End If

                                                    Else

                                                        ' Azure - StoreAndForward
                                                        If Not m_Simulate Then
                                                            If m_deviceClient IsNot Nothing Then

                                                                ' prepare a message.
                                                                Dim message As New Microsoft.Azure.Devices.Client.Message(ByteMessage)
                                                                ' Send the message.
                                                                Await m_deviceClient.SendEventAsync(message)
                                                                ' IoT Hub messages are sent one at a time, and each
                                                                ' success reports the connection as good.
                                                                UpdateCommState(True)
                                                            Else
                                                                UpdateCommState(False)
                                                                dataBack = True
                                                                Exit For
                                                            End If
                                                        End If

                                                    End If
                                                Catch ex As Exception
                                                    ' Any send error keeps the file, drops the clients
                                                    ' and schedules a reconnect.
                                                    dataBack = True
                                                    ForceReconnectAfterSendFailure()
                                                    Exit For
                                                End Try
                                            Next

                                            ' Sends the last, partly filled batch of this file.
                                            ' The file is deleted only if this send also succeeds.
                                            If AddedToBatch Then
                                                If LogTransactions Then
                                                    LogString.AppendLine("  Number of events: " & msgCount.ToString)
                                                    LogString.AppendLine("  Number of total bytes: " & msgBytes.ToString)
                                                End If
                                                If Not m_Simulate Then
                                                    Try
                                                        Await m_eventHubClient.SendAsync(EventDataBatch)

                                                        'Return Quality Good Output.
                                                        UpdateCommState(True)

                                                        If LogTransactions Then
                                                            LogString.AppendLine("  Send Success")
                                                        End If

                                                        If m_SystemErrorComm07 Then
                                                            m_SystemErrorComm07 = False
                                                            OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Message Size", 1, "New message sent that was within size limitation.", False, False, "")
                                                        End If

                                                        If m_SystemErrorComm09 Then
                                                            m_SystemErrorComm09 = False
                                                            OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Send", 1, "Success", False, False, "")
                                                        End If
                                                    Catch ex As Exception
                                                        'Return Quality Bad Output.
                                                        UpdateCommState(False)
                                                        dataBack = True
                                                        ForceReconnectAfterSendFailure()
                                                        If LogTransactions Then
                                                            LogString.AppendLine("  Exception: " & ex.Message)
                                                        End If
                                                        If Not m_SystemErrorComm09 Then
                                                            OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Send", 1, "SendAsync Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                            m_SystemErrorComm09 = True
                                                        End If
                                                    End Try
                                                End If
                                            End If

                                        Catch ex As Exception
                                            ' A batch that cannot be created keeps the file for a
                                            ' later tick. A file that cannot be decoded is dropped,
                                            ' since it would block every later file.
                                            If CreatingBatch Then dataBack = True
                                            UpdateCommState(False)
                                            If LogTransactions Then
                                                If CreatingBatch Then
                                                    LogString.AppendLine("  Creating Batch Exception: " & ex.Message)
                                                    If Not m_SystemErrorComm11 Then
                                                        OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Create Batch", 1, "Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                        m_SystemErrorComm11 = True
                                                    End If
                                                Else
                                                    LogString.AppendLine("  Exception: " & ex.Message)
                                                End If
                                            End If
                                        End Try
                                    End If
                                Catch ex As Exception
                                End Try

                                ''Remove from the list and close the file
                                If dataBack Then Exit While

                                'we finished sending messages in the file, delete it and remove it from the list
                                Try
                                    ' Reached only when dataBack is False: the file was fully
                                    ' sent, was already missing, or could not be decoded.
                                    File.Delete(FileName)
                                Catch
                                End Try

                                BufferredFileNames.RemoveAt(0)

                                ' Clears the buffering tag once the last listed file is done.
                                If BufferredFileNames.Count < 1 Then UpdateBufferingState(False)

                                'Do not hold up the queue if there are errors on the Azure System for too long
                                Dim TimeSpan As TimeSpan = Date.UtcNow.Subtract(BeginTime)

                                ' Replay stops after 60 seconds, or when the clock moved back more
                                ' than 60 seconds. The remaining files wait for the next pass.
                                If TimeSpan.TotalSeconds > 60 Or TimeSpan.TotalSeconds < -60 Then Exit While ' Taking too long or clock reset
                            End While
                        End If
                    End If

                    ' ....Check if more of the data to publish....
                    If BufferredFileNames.Count < 1 Then
                        ' After the list has emptied, the folder is rescanned once for files
                        ' written in the meantime. Finding none ends file checking.
                        GetAllBufferedFileNames(m_Name)
                        If BufferredFileNames.Count < 1 Then
                            m_checkForBufferFiles = False
                        End If
                    End If
                End If

#Region "Send messages in Data Queue to Files if Store and Forward"

                ''....If there is any data in the store and forward queue and no file to read from then...

                If m_StoreAndForwardQueue.Count > 0 Then

                    ' The memory queue is sent directly only when no files are pending, so data
                    ' held in older files always goes first.
                    If Not m_checkForBufferFiles Then

                        If Not m_Simulate AndAlso (((m_Azure_Type = ClassOASProperties.AzureTypes.Event_x_Hubs) And m_eventHubClient Is Nothing) Or
                       ((m_Azure_Type = ClassOASProperties.AzureTypes.IoT_x_Hub) And m_deviceClient Is Nothing)) Then

                            If Not (m_ConnectedCalledAtLeastOnce) Then
                                SetUpDevice()
                            Else
                                'only reconnect after a timeout or if losing the connection
                                m_NeedsReconnect = True
                            End If
                        End If

                        Dim NextMessageBytes() As Byte

                        ' In simulation, the queued messages are discarded one at a time without
                        ' being sent.
                        If m_Simulate Then
                            'write out all the data in the buffer
                            While m_StoreAndForwardQueue.Count > 0

                                SyncLock m_StoreAndForwardQueue
                                    Dim NextEntry As Object = Nothing
                                    m_StoreAndForwardQueue.TryPeek(NextEntry)

                                    NextMessageBytes = CType(NextEntry, Byte())
                                End SyncLock

                                Try
                                    Dim VoidNextEntry As Object
                                    SyncLock m_StoreAndForwardQueue
                                        m_StoreAndForwardQueue.TryDequeue(VoidNextEntry)
                                    End SyncLock
                                Catch ex As Exception
                                    Exit While
                                End Try
                                ' next...
                            End While
                        ElseIf (m_Azure_Type = ClassOASProperties.AzureTypes.IoT_x_Hub) And m_deviceClient IsNot Nothing Then

                            'write out all the data in the buffer
                            While m_StoreAndForwardQueue.Count > 0

                                ' IoT Hub only: each message is peeked, sent, and dequeued only
                                ' after the send, so a failed send leaves it at the head for the
                                ' next pass. Event Hubs messages in this queue are not sent here;
                                ' they reach the hub through a buffer file.
                                SyncLock m_StoreAndForwardQueue
                                    Dim NextEntry As Object = Nothing
                                    m_StoreAndForwardQueue.TryPeek(NextEntry)

                                    NextMessageBytes = CType(NextEntry, Byte())
                                End SyncLock

                                Try
                                    ' A reconnect started elsewhere may have cleared the client,
                                    ' so the loop stops without losing the message at the head.
                                    If m_deviceClient Is Nothing Then Exit While

                                    Dim message As New Microsoft.Azure.Devices.Client.Message(NextMessageBytes)
                                    ' Send the message.
                                    Await m_deviceClient.SendEventAsync(message)
                                    UpdateCommState(True)
                                    Dim VoidNextEntry As Object
                                    SyncLock m_StoreAndForwardQueue
                                        m_StoreAndForwardQueue.TryDequeue(VoidNextEntry)
                                    End SyncLock
                                Catch ex As Exception
                                    ForceReconnectAfterSendFailure()
                                    Exit While
                                End Try
                                ' next...
                            End While

                        End If
                    End If

                    '' Push to a file if the time has elapsed.
                    If OASStoreAndForward.StoreDataLogBufferToDisk AndAlso (m_StoreAndForwardQueue.Count > 0) AndAlso OASStoreAndForward.StoreDataLogBufferPathToUse <> "" Then
                        ' The queue goes to disk when more than 60 seconds have passed since the
                        ' window started, or when the clock moved back by more than 60 seconds.
                        ' For example, messages queued after an empty tick at 10:00:04 are written
                        ' on the first pass after 10:01:04.
                        Dim TimeSpan As TimeSpan = Date.UtcNow.Subtract(m_LastWriteToBufferTime)
                        If TimeSpan.TotalSeconds > 60 Or TimeSpan.TotalSeconds < -60 Then 'already checked if empty so write data to file...
                            'publish buffer to disk 
                            Dim NewFileName As String = "AzureIoT_" & m_Name & "_AzureIoT" & Date.UtcNow.ToString("yyyyMMddHHmmss") & ".azb"

                            ''Write buffer to disk here...
                            'Transfer the data from the m_StoreAndForwardQueue to a standard collection:
                            Dim MessageList As New List(Of Object)
                            ' The whole queue is drained under its lock into one list, which
                            ' becomes one file. m_checkForBufferFiles is set first, so the file is
                            ' replayed before any newer message is sent.
                            SyncLock m_StoreAndForwardQueue
                                Try
                                    m_checkForBufferFiles = True
                                    While m_StoreAndForwardQueue.Count > 0
                                        Dim DataRead() As Byte = Nothing
                                        Dim NewValue As Object = Nothing
                                        m_StoreAndForwardQueue.TryDequeue(NewValue)
                                        DataRead = DirectCast(NewValue, Byte())
                                        MessageList.Add(DataRead)
                                    End While
                                Catch ex As Exception

                                End Try
                            End SyncLock

                            If MessageList.Count > 0 Then

                                Try
                                ' Creates the folder part of the setting, which is everything up
                                ' to its last separator, if it does not exist yet. If the setting
                                ' has no separator, no folder is created.
                                If OASStoreAndForward.StoreDataLogBufferPathToUse.Contains(Path.DirectorySeparatorChar) Then
                                    Dim lastIndex As Integer = OASStoreAndForward.StoreDataLogBufferPathToUse.LastIndexOf(Path.DirectorySeparatorChar)
                                    Dim directory As String = OASStoreAndForward.StoreDataLogBufferPathToUse.Substring(0, lastIndex + 1)
                                    Dim localDirectory As New System.IO.DirectoryInfo(directory)
                                    If Not localDirectory.Exists Then
                                        localDirectory.Create()
                                    End If
                                End If

                                ' The path setting and the file name are joined as plain text, so
                                ' the setting needs its trailing separator for the file to land
                                ' inside the folder.
                                File.WriteAllBytes(OASStoreAndForward.StoreDataLogBufferPathToUse & NewFileName, ClassByteConvert.ToByte(MessageList.ToArray))

                                'We have to reread the file to process it
                                m_CheckBufferedState = True

                                ' LIFO puts the new file at the head, so it is replayed first. In
                                ' FIFO order, the next rescan picks the file up at its sorted
                                ' place.
                                If m_LastInFirstOut Then
                                    BufferredFileNames.Insert(0, OASStoreAndForward.StoreDataLogBufferPathToUse & NewFileName) ' since we are going LIFO, put the file at the beginning of the list
                                    UpdateBufferingState(True)
                                End If
                                Catch
                                    ' The file was not written, so the messages go back to the queue.
                                    For Each QueuedMessage As Object In MessageList
                                        m_StoreAndForwardQueue.Enqueue(QueuedMessage)
                                    Next
                                End Try
                            End If
                            ' Restarts the 60 second window whether or not the write succeeded.
                            m_LastWriteToBufferTime = DateTime.UtcNow

                        End If
                    End If

                Else
                    'no data to store, reset timer
                    m_LastWriteToBufferTime = DateTime.UtcNow
                End If

#End Region
            Else

                ' we aren't storing and forwarding data, then empty the buffer file list if full
                If (BufferredFileNames.Count <= 0) AndAlso m_checkForBufferFiles Then 'only read buffer if it is to reduce file each time it is scanned
                    GetAllBufferedFileNames(m_Name)
                    If BufferredFileNames.Count < 1 Then
                        m_checkForBufferFiles = False
                    End If
                End If

                ' With store and forward off, any buffer files found are deleted rather than sent,
                ' and the folder is rescanned once afterwards.
                If BufferredFileNames.Count > 0 Then
                    m_checkForBufferFiles = True 'since we are writing a file, we will be checking if we should read it
                    'clean up file
                    For Each BufferFilePath As String In BufferredFileNames

                        Try
                            File.Delete(BufferFilePath)
                        Catch
                        End Try
                    Next
                    BufferredFileNames.Clear() 'reset list
                    'clean up buffer file List
                    If BufferredFileNames.Count < 1 Then
                        GetAllBufferedFileNames(m_Name)
                        If BufferredFileNames.Count < 1 Then
                            m_checkForBufferFiles = False
                        End If
                    End If
                End If

                If m_StoreAndForwardQueue.Count > 0 Then
                    'clean up the store and forward queue, only would have values if switched while connected, or have buffer reset error 
                    SyncLock m_StoreAndForwardQueue
                        m_StoreAndForwardQueue = New ConcurrentQueue(Of Object)
                    End SyncLock
                End If
            End If
#End Region

#Region "Write"
            ' Sends the snapshot of rows taken above. Rows are serialized one by one. For Event
            ' Hubs they go into batches, which are sent when full and once more at the end; for
            ' IoT Hub each row is sent as it comes. A row that cannot be sent is stored when store
            ' and forward is on.
            If TempWriteValuesQueue.GetLength(0) > 0 Then

                'prepare batch
                Dim EventDataBatch As EventDataBatch
                Dim TimeNow As Long
                Dim messageBytes As Byte()
                Dim JSONString As String
                Dim DriverSpecificInfo() As Object

                Dim BroadcastBatchingStarted As Boolean = False
                Dim AddedToBatch As Boolean = False
                Dim msgCount As Integer = 0
                Dim skippedMsgCount As Integer = 0
                Dim msgBytes As Integer = 0
                ' Every serialized row of this pass, kept so the whole pass can be queued again if
                ' the final batch send fails.
                Dim SerializedMessages As New List(Of Byte())

                ' A batch is prepared only when nothing buffered is waiting. Otherwise each row
                ' below is stored behind the buffered data.
                If (m_Azure_Type = ClassOASProperties.AzureTypes.Event_x_Hubs) AndAlso Not m_Simulate AndAlso
                        m_eventHubClient IsNot Nothing AndAlso
                        ((Not m_checkForBufferFiles) And (m_StoreAndForwardQueue.Count <= 0)) Then

                    If LogTransactions Then
                        LogString.AppendLine("  Event Hub Publish:")
                        TimeNow = Routine.ElapsedMilliseconds
                    End If

                    Try

                        'Preparing batch
                        Dim szPartitionKey As String = ""
                        If m_UseFailoverSettings Then
                            szPartitionKey = m_Failover_AzurePartitionKey
                        Else
                            szPartitionKey = m_AzurePartitionKey
                        End If

                        ' Uses the same partition key rule as the replay path, read from the
                        ' active settings.
                        If szPartitionKey <> "" Then
                            EventDataBatch = Await m_eventHubClient.CreateBatchAsync(New CreateBatchOptions With {
                                                                                          .PartitionKey = szPartitionKey
                                                                                        })
                        Else
                            EventDataBatch = Await m_eventHubClient.CreateBatchAsync()
                        End If

                        If LogTransactions Then
                            LogString.AppendLine("  Time to create batch: " & (Routine.ElapsedMilliseconds - TimeNow).ToString & " ms")
                        End If

                        'preparing batch flag
                        BroadcastBatchingStarted = True

                        If m_SystemErrorComm11 Then
                            OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Create Batch", 1, "Success", False, False, "")
                            m_SystemErrorComm11 = False
                        End If

                    Catch ex As Exception

                        UpdateCommState(False)

                        If LogTransactions Then
                            LogString.AppendLine("  Creating Batch Exception: " & ex.Message)
                        End If

                        If Not ExecuteBrowseAndPoll Then
                            'the message failed to send, so remove the previous value
                            SyncLock m_PreviousValuesSent
                                If (m_PreviousValuesSent.ContainsKey(UseTopicName)) Then
                                    m_PreviousValuesSent.Remove(UseTopicName)
                                End If
                            End SyncLock
                        End If

                        If Not m_SystemErrorComm11 Then
                            OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Create Batch", 1, "Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                            m_SystemErrorComm11 = True
                        End If
                    End Try
                End If


                ' Row layout: 0 is the topic name sent as TagName, 1 the topic, 2 the value, 3 the
                ' quality, 4 the value status sent as DataType, 5 the timestamp, 6 the runtime-tag
                ' flag, 7 the value-is-JSON flag, and 8 the browse-and-poll flag. Index 9, the
                ' structure flag, is optional; rows with nine fields count as non-structure.
                For Each DriverSpecificInfo In TempWriteValuesQueue

                    Try
                        Dim Topic As String
                        Dim IsRuntimeTag As Boolean
                        Dim IsStructure As Boolean

                        ' Parse out the driver specific info
                        UseTopicName = CStr(DriverSpecificInfo(0))
                        If LogTransactions Then
                            LogString.AppendLine("  Topic: " & UseTopicName)
                        End If

                        Topic = CStr(DriverSpecificInfo(1))
                        Value = DriverSpecificInfo(2)
                        If LogTransactions Then
                            LogString.AppendLine("  Value: " & Convert.ToString(Value))
                        End If
                        Quality = CBool(DriverSpecificInfo(3))
                        ValueStatus = CStr(DriverSpecificInfo(4))
                        Timestamp = CDate(DriverSpecificInfo(5))
                        IsRuntimeTag = CBool(DriverSpecificInfo(6))
                        ValueIsJSONString = CBool(DriverSpecificInfo(7))
                        ExecuteBrowseAndPoll = CBool(DriverSpecificInfo(8))

                        If DriverSpecificInfo.Length > 9 Then
                            IsStructure = CBool(DriverSpecificInfo(9))
                        Else
                            IsStructure = False
                        End If

#Region "Write Value to the respective topic and device."

                        Dim UnbufferedMessageSuccess As Boolean = False
                        Dim SendMessage As Boolean

                        'serialize data
                        If IsStructure Then ' avro

                            ' generate AVRO format here based on the schema.
                            Dim avroRecord As New GenericRecord(m_recordSchemaAvro)
                            ' A structure value must be a List(Of ClassTagAndValue), and each
                            ' member's TagName names a field of the record.
                            Dim structureOfData As List(Of ClassTagAndValue) = CType(Value, List(Of ClassTagAndValue))

                            ' Any error while filling or encoding the record is logged as an Avro
                            ' error. The row is then not sent and not stored.
                            Try
                                For Each member In structureOfData
                                    avroRecord.Add(member.TagName, member.Value)
                                Next

                                ' serialize the avro object
                                Dim avroStream As New MemoryStream()
                                ' The bytes are the plain Avro binary encoding of the record,
                                ' written by GenericDatumWriter against m_recordSchemaAvro.
                                Dim avroEncoder As New BinaryEncoder(avroStream)
                                Dim avroWriter As New GenericDatumWriter(Of GenericRecord)(m_recordSchemaAvro)
                                avroWriter.Write(avroRecord, avroEncoder)
                                messageBytes = avroStream.ToArray()
                                UnbufferedMessageSuccess = True
                                If m_SystemErrorAzureAvro01 Then
                                    m_SystemErrorAzureAvro01 = False
                                    OASLogs.LogSystemError(0, False, "Azure Event Hubs", m_Name, "Avro", 1, "AzureEventHubs: Data serialization success", False, False, "")
                                End If
                            Catch ex As Exception
                                UpdateCommState(False)
                                OASLogs.LogSystemErrorWithStack(0, True, "Azure Event Hubs", m_Name, "Avro", 1, "AzureEventHubs: Data serialization failure Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                m_SystemErrorAzureAvro01 = True
                            End Try
                        Else
                            ' The caller determines if the value is already a JSON string to be published or a data object to be serialized.
                            If ValueIsJSONString Then
                                JSONString = CStr(Value)
                            Else
                                'We send our own as a JSON string for all other cases
                                JSONString = Newtonsoft.Json.JsonConvert.SerializeObject(New With {.deviceId = localDeviceId, .TagName = UseTopicName, .Value = Value, .DataType = ValueStatus, .Quality = Quality, .TimeStamp = Timestamp})
                            End If
                            ' Generated messages have the fields deviceId, TagName, Value,
                            ' DataType (the value status), Quality and TimeStamp, for example with
                            ' deviceId Pump1 and TagName Pump1.Speed. Passed-through and generated
                            ' JSON are both sent as UTF-8 bytes.
                            messageBytes = System.Text.Encoding.UTF8.GetBytes(JSONString)

                            UnbufferedMessageSuccess = True
                        End If

                        SendMessage = False

                        ' Rows that serialized are recorded for re-queueing even if the change
                        ' check below then skips them.
                        If UnbufferedMessageSuccess Then
                            SerializedMessages.Add(messageBytes)
                            If ExecuteBrowseAndPoll OrElse IsRuntimeTag Then 'always send
                                SendMessage = True
                            Else
                                ' The change check compares with the last sent value. A change of
                                ' quality always sends; while the value is good, a change in its
                                ' text form sends; two bad values in a row do not. For example,
                                ' after 5 good: 6 good sends, 5 good skips, 5 bad sends, and a
                                ' following 7 bad skips.
                                SyncLock m_PreviousValuesSent
                                    If m_PreviousValuesSent.ContainsKey(UseTopicName) Then
                                        Dim PreviousValue As ClassMQTTValue_45 = CType(m_PreviousValuesSent(UseTopicName), ClassMQTTValue_45)
                                        Try
                                            If PreviousValue.Quality <> Quality Then
                                                SendMessage = True 'Different Quality
                                            ElseIf Quality AndAlso CStr(PreviousValue.Value) <> CStr(Value) Then
                                                SendMessage = True 'Different Data
                                            End If
                                        Catch ex As Exception
                                            UpdateCommState(False)
                                            SendMessage = True 'New Data
                                        End Try
                                    Else
                                        SendMessage = True
                                    End If
                                End SyncLock
                            End If
                        End If


                        If SendMessage Then

                            Dim StoreMessage As Boolean = False

                            Try
                                'Azure - Publishing from the data queue
                                If m_Azure_Type = ClassOASProperties.AzureTypes.Event_x_Hubs Then

                                    ' No producer yet: forget the last value so it is sent again
                                    ' after reconnecting, log once, and store the row.
                                    If Not m_Simulate AndAlso m_eventHubClient Is Nothing Then
                                        SyncLock m_PreviousValuesSent
                                            If m_PreviousValuesSent.ContainsKey(UseTopicName) Then
                                                m_PreviousValuesSent.Remove(UseTopicName)
                                            End If
                                        End SyncLock
                                        If Not m_SystemErrorComm04 Then
                                            OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Communications - 001", 1, "AzureEventHubs: TimerRoutine: Error Sending message: Producer is not yet created.", False, False, "", New StackFrame(0, True))
                                            m_SystemErrorComm04 = True
                                        End If
                                        StoreMessage = True

                                    ElseIf (Not m_checkForBufferFiles) And (m_StoreAndForwardQueue.Count <= 0) Then

                                        ' In simulation without a batch the row is stored;
                                        ' otherwise it goes into the current batch.
                                        If m_Simulate AndAlso Not BroadcastBatchingStarted Then
                                            StoreMessage = True
                                            AddedToBatch = False
                                        Else
                                            If LogTransactions Then
                                                TimeNow = Routine.ElapsedMilliseconds
                                            End If

                                            ' If batch creation above failed, EventDataBatch is
                                            ' Nothing here and this call raises. The outer Catch
                                            ' then stores the row and forces a reconnect.
                                            If EventDataBatch.TryAdd(New EventData(messageBytes)) Then
                                                AddedToBatch = True
                                                msgCount += 1
                                                msgBytes += messageBytes.Length
                                                If m_SystemErrorComm10 Then
                                                    OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Event Size", 1, "Event added", False, False, "")
                                                    m_SystemErrorComm10 = False
                                                End If
                                                If LogTransactions Then
                                                    LogString.AppendLine("  Time to add event: " & (Routine.ElapsedMilliseconds - TimeNow).ToString & " ms")
                                                End If

                                            ElseIf AddedToBatch Then
                                                'batch has reached the size limit of the account tier, send it and start a new one
                                                If LogTransactions Then
                                                    LogString.AppendLine("  *** Had to break up batch due to size limitation in Azure tier, 256 KB for basic, 1 MB for Standard and Premium")
                                                    LogString.AppendLine("  Suggest to set publish frequency to 1 second and use multiple drivers each with fewer tags to publish and/or decrease Max Tags per Publish.")
                                                    LogString.AppendLine("  Number of events: " & msgCount.ToString)
                                                    LogString.AppendLine("  Number of total bytes: " & msgBytes.ToString)
                                                    TimeNow = Routine.ElapsedMilliseconds
                                                End If

                                                ' The full batch is sent and a new one created, then
                                                ' the rejected row is added to it. If even the new
                                                ' empty batch rejects the row, it is too large and
                                                ' is dropped.
                                                Try
                                                    If Not m_Simulate Then
                                                        Await m_eventHubClient.SendAsync(EventDataBatch)
                                                    End If

                                                    ' In simulation nothing is sent, but the connection
                                                    ' is still reported as good.
                                                    UpdateCommState(True)

                                                    If LogTransactions Then
                                                        LogString.AppendLine("  Send Success")
                                                        LogString.AppendLine("  Time to send message: " & (Routine.ElapsedMilliseconds - TimeNow).ToString & " ms")
                                                        TimeNow = Routine.ElapsedMilliseconds
                                                    End If

                                                    If m_SystemErrorComm09 Then
                                                        m_SystemErrorComm09 = False
                                                        OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Send", 1, "Success", False, False, "")
                                                    End If

                                                    Try
                                                        If Not m_Simulate Then
                                                            Dim NextPartitionKey As String = ""
                                                            If m_UseFailoverSettings Then
                                                                NextPartitionKey = m_Failover_AzurePartitionKey
                                                            Else
                                                                NextPartitionKey = m_AzurePartitionKey
                                                            End If

                                                            If NextPartitionKey <> "" Then
                                                                EventDataBatch = Await m_eventHubClient.CreateBatchAsync(New CreateBatchOptions With {
                                                                                                                              .PartitionKey = NextPartitionKey
                                                                                                                            })
                                                            Else
                                                                EventDataBatch = Await m_eventHubClient.CreateBatchAsync()
                                                            End If
                                                        End If

                                                        If LogTransactions Then
                                                            LogString.AppendLine("  Time to create batch: " & (Routine.ElapsedMilliseconds - TimeNow).ToString & " ms")
                                                            TimeNow = Routine.ElapsedMilliseconds
                                                        End If
                                                    Catch ex As Exception
                                                        UpdateCommState(False)
                                                        If Not m_SystemErrorComm11 Then
                                                            OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Create Batch", 1, "Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                            m_SystemErrorComm11 = True
                                                        End If
                                                    End Try

                                                    msgCount = 0
                                                    msgBytes = 0
                                                    AddedToBatch = False

                                                    If Not m_Simulate Then
                                                        If EventDataBatch.TryAdd(New EventData(messageBytes)) Then
                                                            AddedToBatch = True
                                                            msgCount += 1
                                                            msgBytes += messageBytes.Length
                                                            If m_SystemErrorComm10 Then
                                                                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Event Size", 1, "Event added", False, False, "")
                                                                m_SystemErrorComm10 = False
                                                            End If
                                                            If LogTransactions Then
                                                                LogString.AppendLine("  Time to add event: " & (Routine.ElapsedMilliseconds - TimeNow).ToString & " ms")
                                                            End If
                                                        Else
                                                            If Not m_SystemErrorComm10 Then
                                                                OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Event Size", 1, "Event was not added, message size too large for Event Hub account. Number of bytes: " & messageBytes.Length.ToString, False, False, "", New StackFrame(0, True))
                                                                m_SystemErrorComm10 = True
                                                            End If
                                                            If LogTransactions Then
                                                                LogString.AppendLine("  *** Event was not added, message size too large for Event Hub account. Number of bytes: " & messageBytes.Length.ToString)
                                                                LogString.AppendLine("  See https://learn.microsoft.com/en-us/azure/event-hubs/event-hubs-quotas")
                                                                LogString.AppendLine("  Suggest to set publish frequency to 1 second and use multiple drivers each with fewer tags to publish and/or decrease Max Tags per Publish.")
                                                            End If
                                                        End If
                                                    End If

                                                Catch ex As Exception
                                                    UpdateCommState(False)
                                                    StoreMessage = True
                                                    If Not m_SystemErrorComm09 Then
                                                        OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Send", 1, "SendAsync Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                        m_SystemErrorComm09 = True
                                                    End If
                                                    If LogTransactions Then
                                                        LogString.AppendLine("  Exception: " & ex.Message)
                                                    End If
                                                End Try

                                            Else
                                                ' Rejection by an empty batch means this row alone
                                                ' exceeds the batch size limit, so it is dropped.
                                                ' skippedMsgCount counts such rows only while
                                                ' transaction logging is on.
                                                If Not m_SystemErrorComm10 Then
                                                    OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Event Size", 1, "Event was not added, message size too large for Event Hub account. Number of bytes: " & messageBytes.Length.ToString, False, False, "", New StackFrame(0, True))
                                                    m_SystemErrorComm10 = True
                                                End If
                                                If LogTransactions Then
                                                    skippedMsgCount += 1
                                                    LogString.AppendLine("  *** Event was not added, message size too large for Event Hub account. Number of bytes: " & messageBytes.Length.ToString)
                                                End If
                                            End If
                                        End If

                                        ' The last value is recorded as soon as the row is in a
                                        ' batch, which is before the batch is actually sent.
                                        If Not ExecuteBrowseAndPoll Then 'don't update for browse and poll tags
                                            Dim TopicUpdate As ClassMQTTValue_45 = New ClassMQTTValue_45(UseTopicName, Value, Timestamp, Quality)
                                            SyncLock m_PreviousValuesSent
                                                If (m_PreviousValuesSent.ContainsKey(UseTopicName)) Then
                                                    m_PreviousValuesSent(UseTopicName) = TopicUpdate
                                                Else
                                                    m_PreviousValuesSent.Add(UseTopicName, TopicUpdate)
                                                End If
                                            End SyncLock
                                        End If

                                        If m_SystemErrorComm04 Then
                                            m_SystemErrorComm04 = False
                                            OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 001", 1, "AzureEventHubs: TimerRoutine: Sending message", False, False, "")
                                        End If

                                    Else
                                        ' Buffered data is still waiting to be sent, keep the order by storing this message too.
                                        StoreMessage = True
                                        AddedToBatch = False
                                    End If

                                Else

                                    ' Simulation records the value as sent without any network
                                    ' call, unless buffered data is still waiting.
                                    If m_Simulate Then
                                        If (Not m_checkForBufferFiles) And (m_StoreAndForwardQueue.Count <= 0) Then
                                            Dim TopicUpdate As ClassMQTTValue_45 = New ClassMQTTValue_45(UseTopicName, Value, Timestamp, Quality)
                                            If Not ExecuteBrowseAndPoll Then 'don't update for browse and poll tags
                                                SyncLock m_PreviousValuesSent
                                                    If (m_PreviousValuesSent.ContainsKey(UseTopicName)) Then
                                                        m_PreviousValuesSent(UseTopicName) = TopicUpdate
                                                    Else
                                                        m_PreviousValuesSent.Add(UseTopicName, TopicUpdate)
                                                    End If
                                                End SyncLock
                                            End If
                                            If m_SystemErrorComm04 Then
                                                m_SystemErrorComm04 = False
                                                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 001", 1, "AzureIoT: TimerRoutine: Sending message:", False, False, "")
                                            End If
                                        Else
                                            StoreMessage = True
                                        End If

                                    ElseIf m_deviceClient Is Nothing Then
                                        ' No device client: forget the last value so it is sent
                                        ' again later, log once, and store the row.
                                        SyncLock m_PreviousValuesSent
                                            If m_PreviousValuesSent.ContainsKey(UseTopicName) Then
                                                m_PreviousValuesSent.Remove(UseTopicName)
                                            End If
                                        End SyncLock
                                        If Not m_SystemErrorComm04 Then
                                            OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Communications - 001", 1, "AzureIoT: TimerRoutine: Error Sending message: Device is not yet created.", False, False, "", New StackFrame(0, True))
                                            m_SystemErrorComm04 = True
                                        End If
                                        StoreMessage = True

                                    ElseIf (Not m_checkForBufferFiles) And (m_StoreAndForwardQueue.Count <= 0) Then
                                        ' prepare a message.
                                        Dim message As New Microsoft.Azure.Devices.Client.Message(messageBytes)
                                        ' Send the message.
                                        Await m_deviceClient.SendEventAsync(message)

                                        ' IoT Hub sends each row as its own message, and records
                                        ' it as sent only after SendEventAsync completes.
                                        UpdateCommState(True)

                                        Dim TopicUpdate As ClassMQTTValue_45 = New ClassMQTTValue_45(UseTopicName, Value, Timestamp, Quality)
                                        If Not ExecuteBrowseAndPoll Then 'don't update for browse and poll tags
                                            SyncLock m_PreviousValuesSent
                                                If (m_PreviousValuesSent.ContainsKey(UseTopicName)) Then
                                                    m_PreviousValuesSent(UseTopicName) = TopicUpdate
                                                Else
                                                    m_PreviousValuesSent.Add(UseTopicName, TopicUpdate)
                                                End If
                                            End SyncLock
                                        End If
                                        If m_SystemErrorComm04 Then
                                            m_SystemErrorComm04 = False
                                            OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 001", 1, "AzureIoT: TimerRoutine: Sending message:", False, False, "")
                                        End If

                                    Else
                                        ' Buffered data is still waiting to be sent, keep the order by storing this message too.
                                        StoreMessage = True
                                    End If

                                End If

                            Catch ex As Exception
                                ' On any failure while sending this row: forget its last value,
                                ' log once, store the row, and drop the clients so the next pass
                                ' reconnects. Later rows in this pass then find no client and are
                                ' stored too.
                                If Not ExecuteBrowseAndPoll Then
                                    'the message failed to send, so remove the previous value
                                    SyncLock m_PreviousValuesSent
                                        If m_PreviousValuesSent.ContainsKey(UseTopicName) Then
                                            m_PreviousValuesSent.Remove(UseTopicName)
                                        End If
                                    End SyncLock
                                End If
                                If Not m_SystemErrorComm04 Then
                                    OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Communications - 001", 1, "AzureIoT: TimerRoutine: Error Sending message: " & ex.Message, False, False, "", New StackFrame(0, True))
                                    m_SystemErrorComm04 = True
                                End If
                                StoreMessage = True
                                AddedToBatch = False
                                ForceReconnectAfterSendFailure()
                                If LogTransactions Then
                                    LogString.AppendLine("  Exception: " & ex.Message)
                                End If
                            End Try

                            '.... Store in Store and Forward Queue ....
                            If m_EnableStoreAndForward AndAlso StoreMessage Then
                                ' The queued bytes are the serialized message itself, so a replay
                                ' sends exactly what would have been sent now.
                                SyncLock m_StoreAndForwardQueue
                                    m_StoreAndForwardQueue.Enqueue(messageBytes)
                                End SyncLock
                            End If

                            If m_SystemErrorComm08 Then
                                m_SystemErrorComm08 = False
                                OASLogs.LogSystemError(0, False, "AzureIoT", m_Name, "Writing Value", 1, "OK", False, False, "")
                            End If
                        End If

#End Region

                    Catch ex As Exception

                        If Not m_SystemErrorComm08 Then
                            m_SystemErrorComm08 = True
                            OASLogs.LogSystemErrorWithStack(0, True, "AzureIoT", m_Name, "Writing Value", 1, "Error Writing Value Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                        End If

                        If LogTransactions Then
                            LogString.AppendLine("  Writing Value Exception: " & ex.Message)
                        End If

                    End Try

                Next

                ' Sends the last batch of this tick. If that send fails and store and forward is
                ' on, every serialized row of this tick's snapshot is queued again, so rows in batches
                ' already sent during this tick can be delivered twice.
                If AddedToBatch Then
                    If LogTransactions Then
                        If skippedMsgCount > 0 Then
                            LogString.AppendLine("  Number of events skipped that were too large: " & skippedMsgCount.ToString)
                        End If
                        LogString.AppendLine("  Number of events: " & msgCount.ToString)
                        LogString.AppendLine("  Number of total bytes: " & msgBytes.ToString)
                    End If

                    Try
                        ' Finally make sure to send the final batch
                        If LogTransactions Then
                            TimeNow = Routine.ElapsedMilliseconds
                        End If

                        If Not m_Simulate Then
                            Await m_eventHubClient.SendAsync(EventDataBatch)
                        End If

                        'Return Quality Good Output.
                        UpdateCommState(True)

                        If LogTransactions Then
                            LogString.AppendLine("  Send Success")
                            LogString.AppendLine("  Time to send message: " & (Routine.ElapsedMilliseconds - TimeNow).ToString & " ms")
                        End If

                    Catch ex As Exception

                        If LogTransactions Then
                            LogString.AppendLine("  Exception: " & ex.Message)
                        End If

                        If Not ExecuteBrowseAndPoll Then
                            'the message failed to send, so remove the previous value
                            SyncLock m_PreviousValuesSent
                                If (m_PreviousValuesSent.ContainsKey(UseTopicName)) Then
                                    m_PreviousValuesSent.Remove(UseTopicName)
                                End If
                            End SyncLock
                        End If

                        If Not m_SystemErrorComm04 Then
                            OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Communications - 001", 1, "AzureIoT: TimerRoutine: Error Sending message: " & ex.Message, False, False, "", New StackFrame(0, True))
                            m_SystemErrorComm04 = True
                        End If

                        ForceReconnectAfterSendFailure()

                        If m_EnableStoreAndForward Then
                            SyncLock m_StoreAndForwardQueue
                                For Each BufferedMessageBytes As Byte() In SerializedMessages
                                    m_StoreAndForwardQueue.Enqueue(BufferedMessageBytes)
                                Next
                            End SyncLock
                        End If

                    End Try
                End If
            End If
#End Region

#Region "Update Item Values and Set All Bad Quality Once"
            ' Collect the values received and update the items
            Dim TempDataQueue() As Object = {}

            ' Uses the same swap as the write queue: every received value is taken under the lock,
            ' leaving an empty queue for producers.
            SyncLock m_DataQueue
                ' Pass m_DataQueue into TempDataQueue for internal processing in this routine and then reset for filling by other processes
                If m_DataQueue.Count > 0 Then
                    ReDim TempDataQueue(m_DataQueue.Count - 1)
                    m_DataQueue.CopyTo(TempDataQueue, 0)
                    m_DataQueue = New ConcurrentQueue(Of Object) ' clear the queue
                End If
            End SyncLock

            ' Without a license, the received values have already been taken off the queue, so
            ' they are discarded.
            If OASLicense.Azure_License Then

                'Updating tag values
                If TempDataQueue.GetLength(0) > 0 Then

                    ' Protect access from the OPC Server read and write value routine
                    SyncLock m_AddressesAndDelegates

                        Dim CurrentTime As DateTime

                        CurrentTime = Date.UtcNow

                        Dim references As List(Of Object)
                        Dim Reference As ClassDriverInterfaceAzureIoTRuntimeUpdate
                        Dim returnTopicValue As ClassMQTTValue_45
                        ' Each value updates every reference registered for its topic. Topics
                        ' missing from m_AddressesAndDelegates are ignored.
                        For Each element In TempDataQueue
                            returnTopicValue = CType(element, ClassMQTTValue_45)
                            ' First confirm we are back online if still offline and the data is good
                            If returnTopicValue.Quality AndAlso m_SystemErrorItem01List.Count > 0 AndAlso m_SystemErrorItem01List.ContainsKey(returnTopicValue.Topic) Then
                                ' A good value for a topic with a raised item error logs the
                                ' recovery.
                                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Item - 001", 1, returnTopicValue.Topic & ": Good Quality", False, True, returnTopicValue.Topic)
                            End If

                            ' use the stored item information in the main array...
                            If (m_AddressesAndDelegates.ContainsKey(returnTopicValue.Topic)) Then
                                references = CType(m_AddressesAndDelegates(returnTopicValue.Topic), List(Of Object))

                                For Each Reference In references

                                    ' In UTC mode, a timestamp of local kind is converted to UTC
                                    ' before the item update.
                                    If ModuleCommon.TimeStampIsUTC AndAlso (returnTopicValue.Timestamp.Kind = DateTimeKind.Local) Then
                                        'they convert to local time
                                        returnTopicValue.Timestamp = returnTopicValue.Timestamp.ToUniversalTime()
                                    End If

                                    If returnTopicValue.Quality Then 'Good Quality
                                        Dim GoodValue As Object = returnTopicValue.Value
                                        Reference.UpdateValue(GoodValue, returnTopicValue.Timestamp, True)
                                    Else 'Bad Quality
                                        ' Updates for bad quality carry no value, only the
                                        ' timestamp.
                                        Reference.UpdateValue(Nothing, returnTopicValue.Timestamp, False)
                                    End If
                                Next
                            End If
                        Next
                    End SyncLock

                End If


                If m_SystemErrorLicense01 Then
                    m_SystemErrorLicense01 = False
                    OASLogs.LogSystemError(0, False, "AzureIoT", m_Name, "License - 001", 1, "AzureIoT Licensed", False, False, "")
                End If
            Else
                If Not m_SystemErrorLicense01 Then
                    m_SystemErrorLicense01 = True
                    OASLogs.LogSystemErrorWithStack(0, True, "AzureIoT", m_Name, "License - 001", 1, "AzureIoT Not Licensed", False, False, "", New StackFrame(0, True))
                End If
            End If

            ' Applied after the received values, so after a failed setup the items end this pass
            ' as bad, even if values arrived in it.
            If m_SetAllAsBadQuality Then
                m_SetAllAsBadQuality = False
                SetAllAsBadQuality()
            End If

#End Region

            'No Errors

            If m_SystemErrorComm01 Then
                ' A pass that ends without an exception clears a raised TimerRoutine error.
                m_SystemErrorComm01 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 001", 1, "AzureIoT: TimerRoutine: OK", False, False, "")
            End If

        Catch ex As Exception

            If LogTransactions Then
                LogString.AppendLine("  *** Driver Interface: " & m_Name & " TimerRoutine: " & "Exception: " & ex.Message)
            End If

            If Not m_SystemErrorComm01 Then
                m_SystemErrorComm01 = True
                OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Communications - 001", 1, "AzureIoT: TimerRoutine: Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            End If

        End Try

        ' The log entry is written only when something was recorded, and it includes the total
        ' time of the pass.
        If LogTransactions Then
            If LogString.Length > 0 Then
                OASLogs.LogCustom("Azure-" & m_Name, "Driver Interface: " & m_Name & vbCrLf &
                                  LogString.ToString &
                                    "  Routine Total Elapsed Time: " & Routine.ElapsedMilliseconds.ToString & " ms" & vbCrLf)
            End If
        End If
        ' Cleared on both the normal and the exception path, since the Catch above does not leave
        ' the method.
        m_InTimerRoutine = False

    End Sub

#End Region ' Timer Routine that handles reading, writing and status updates

#Region "Special Functions"

    ''' <summary>
    ''' Builds the client for the configured Azure type from either the primary or the failover
    ''' settings. For IoT Hub, it first registers the device to get its key, then creates or keeps
    ''' the device client. For Event Hubs, it creates or keeps the producer and, with Avro, the
    ''' schema registry client and record schema. Failures clear the clients, mark items bad and set
    ''' m_NeedsReconnect, leaving the retry schedule to TimerRoutine.
    ''' </summary>
    Private Async Function SetUpDevice() As Task

        ' Simulation connects nothing and releases TimerRoutine at once.
        If m_Simulate Then
            ' Azure - SetupDevice - Simulate
            m_ConnectedCalledAtLeastOnce = True
            m_WaitingForSetupDevice = False
            Exit Function
        End If

        ' Marks that setup has been attempted, so the store-and-forward code only requests
        ' reconnects from now on.
        m_ConnectedCalledAtLeastOnce = True

        ' Set before any await, so TimerRoutine sees it even though it did not await this call.
        m_WaitingForSetupDevice = True

        'Azure - Determine which ID to use
        Dim LocalDeviceId As String
        Dim LocalConnectionString As String
        Dim LocalIoTHubURL As String
        Dim LocalIoTTransport As AzureIoTTransportTypes_45
        Dim LocalEventHostName As String
        Dim LocalTenantId As String
        Dim LocalClientId As String
        Dim LocalClientSecret As String
        Dim LocalSchemaGroup As String
        Dim LocalSchemaGUID As String


        ' The same flag chooses the deviceId in TimerRoutine's JSON, so the messages and the
        ' connection use the same settings set.
        If m_UseFailoverSettings Then
            LocalDeviceId = m_Failover_AzureIoTDeviceID
            LocalConnectionString = m_Failover_AzureIoTConnectionString
            LocalIoTHubURL = m_Failover_AzureIoTHubURL
            LocalIoTTransport = m_Failover_AzureIoTTransport

            LocalEventHostName = m_Failover_AzureEventHubHost
            LocalTenantId = m_Failover_AzureTenantId
            LocalClientId = m_Failover_AzureClientId
            LocalClientSecret = m_Failover_AzureClientSecret
            LocalSchemaGroup = m_Failover_AzureSchemaGroup
            LocalSchemaGUID = m_Failover_AzureSchemaGUID

        Else
            LocalDeviceId = m_AzureIoTDeviceID
            LocalConnectionString = m_AzureIoTConnectionString
            LocalIoTHubURL = m_AzureIoTHubURL
            LocalIoTTransport = m_AzureIoTTransport

            LocalEventHostName = m_AzureEventHubHost
            LocalTenantId = m_AzureTenantId
            LocalClientId = m_AzureClientId
            LocalClientSecret = m_AzureClientSecret
            LocalSchemaGroup = m_AzureSchemaGroup
            LocalSchemaGUID = m_AzureSchemaGUID

        End If

        ' A shutdown that happened before this point cancels the connection and releases
        ' TimerRoutine.
        If m_HasBeenShutdown Then
            'we shutdown the driver, don't try to initialize a connection
            m_WaitingForSetupDevice = False
            Exit Function
        End If

        Try
            ' Event Hubs needs no device registration, so the registry step only clears its error
            ' entry.
            If m_Azure_Type = ClassOASProperties.AzureTypes.Event_x_Hubs Then
                'Azure - Skipping setting up device
                If m_SystemErrorComm06 Then
                    m_SystemErrorComm06 = False
                    OASLogs.LogSystemError(0, False, "DriverInterface - Registry Manager", m_Name, "Communications - 001", 1, "AzureIoT: SetupDevice: OK", False, False, "")
                End If
            Else

                'Azure - Setup Device and assign Connection string for IoT Hub
                If RegistryManager IsNot Nothing Then RegistryManager.Dispose()
                ' A new registry manager is created on every IoT Hub setup, from the connection
                ' string of the active settings.
                RegistryManager = Microsoft.Azure.Devices.RegistryManager.CreateFromConnectionString(LocalConnectionString)
                Dim deviceKey As String = Await AddDeviceAsync(LocalDeviceId)

                If deviceKey = "Fail" Then
                    ' Key values are masked before logging. For example, SharedAccessKey=abc
                    ' becomes SharedAccessKey=***REDACTED***, while SharedAccessKeyName keeps its
                    ' value because no equals sign follows the key word directly.
                    Dim sanitizedConnectionString As String = Regex.Replace(LocalConnectionString, "(SharedAccessKey|SharedAccessSignature)=[^;]*", "$1=***REDACTED***", RegexOptions.IgnoreCase)
                    OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Communications - 001", 1, "AzureIoT: SetupDevice: Exception: Failed to Register. Connection String: " & sanitizedConnectionString & " Device ID: " & LocalDeviceId, False, False, "", New StackFrame(0, True))
                    ' A registration failure ends setup without creating or changing a client. The
                    ' reconnect schedule retries later.
                    m_SystemErrorComm05 = True
                    m_NeedsReconnect = True
                    m_WaitingForSetupDevice = False
                    Exit Function
                Else

                    m_deviceKey = deviceKey
                    If m_SystemErrorComm05 Then
                        m_SystemErrorComm05 = False
                        OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 001", 1, "AzureIoT: SetupDevice: Registered Device ID " & LocalDeviceId, False, False, "")
                    End If

                End If

                If m_SystemErrorComm06 Then
                    m_SystemErrorComm06 = False
                    OASLogs.LogSystemError(0, False, "DriverInterface - Registry Manager", m_Name, "Communications - 001", 1, "AzureIoT: SetupDevice: OK", False, False, "")
                End If

            End If

        Catch e As Exception
            ' A registry error is logged but does not stop setup. The client step below still
            ' runs, using the previous device key.
            RegistryManager = Nothing
            m_SetAllAsBadQuality = True ' need to inform the points their quality has gone bad
            m_NeedsReconnect = True

            If Not m_SystemErrorComm06 Then
                m_SystemErrorComm06 = True
                OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface - Registry Manager", m_Name, "Communications - 001", 1, "AzureIoT: SetupDevice: Exception: " & e.Message, False, False, "", New StackFrame(0, True))
            End If
        End Try


        Try
            If m_Simulate Then
                ' Azure - SetupDevice - Simulate
            Else
                'Azure - Decide if to use the Event Hub or IoT Hub
                Select Case m_Azure_Type
                    Case ClassOASProperties.AzureTypes.Event_x_Hubs
                        'Azure - SetupDevice - Event Hub
                        'Setup Event Hub Client
                        If (Not m_eventHubClient Is Nothing AndAlso
                                    prevSchemaType = m_Schema_Type AndAlso
                                    prevIoTTransport = LocalIoTTransport AndAlso
                                    Not ((m_Schema_Type = ClassOASProperties.SchemaTypes.None) And ((prevConnectionString <> LocalConnectionString) Or (prevIoTHubURL <> LocalIoTHubURL))) AndAlso
                                    Not ((m_Schema_Type <> ClassOASProperties.SchemaTypes.None) And ((prevAzureEventHubHost <> LocalEventHostName) Or
                                     (prevAzureTenantId <> LocalTenantId) Or
                                     (prevAzureClientId <> LocalClientId) Or
                                     (prevAzureClientSecret <> LocalClientSecret) Or
                                     (prevAzureSchemaGroup <> LocalSchemaGroup) Or
                                     (prevAzureSchemaGUID <> LocalSchemaGUID)))
                                    ) Then
                            ' do nothing
                        Else
                            ' The producer is kept only if it exists and nothing it depends on has
                            ' changed. The schema type and transport always count; without a
                            ' schema, so do the connection string and hub name; with Avro, so do
                            ' the host, tenant, client, secret, schema group and GUID. Otherwise
                            ' the old producer is closed in the background and a new one is built.
                            DisposeClientsInBackground(Nothing, m_eventHubClient)
                            m_eventHubClient = Nothing
                            If m_Schema_Type = ClassOASProperties.SchemaTypes.None Then
                                Select Case LocalIoTTransport

                                    Case ClassAzureIoT_45.AzureIoTTransportTypes_45.AMQP
                                        ' Without a schema, the producer uses the connection
                                        ' string, with the hub URL setting as the event hub name.
                                        m_eventHubClient = New EventHubProducerClient(LocalConnectionString, LocalIoTHubURL)
                                    Case ClassAzureIoT_45.AzureIoTTransportTypes_45.AMQPWebSocketsOnly
                                        ' https://docs.microsoft.com/en-us/azure/event-hubs/event-hubs-amqp-troubleshoot

                                        Dim connectionOptions As New EventHubConnectionOptions()
                                        ' AmqpWebSockets carries AMQP inside WebSockets, for
                                        ' networks that block the plain AMQP port.
                                        connectionOptions.TransportType = EventHubsTransportType.AmqpWebSockets

                                        ' Create a BuildOptions object and set TransportType to AmqpWebSockets.
                                        Dim clientOptions As New EventHubProducerClientOptions()
                                        clientOptions.ConnectionOptions = connectionOptions

                                        'connectionString
                                        m_eventHubClient = New EventHubProducerClient(LocalConnectionString, LocalIoTHubURL, clientOptions)
                                End Select
                            Else
                                'use azure tenant to get access to the event hub
                                Dim clientCredentialsToAccessEvents As New Azure.Identity.ClientSecretCredential(LocalTenantId,
                                                                                                    LocalClientId,
                                                                                                    LocalClientSecret)
                                ' event hub connection
                                m_schemaRegistryClient = New SchemaRegistryClient(LocalEventHostName, clientCredentialsToAccessEvents)

                                Select Case LocalIoTTransport

                                    Case ClassAzureIoT_45.AzureIoTTransportTypes_45.AMQP
                                        ' With a schema, the producer authenticates with the
                                        ' tenant client credential against the host as its
                                        ' namespace, instead of using a connection string.
                                        m_eventHubClient = New EventHubProducerClient(LocalEventHostName, LocalIoTHubURL, clientCredentialsToAccessEvents)
                                    Case ClassAzureIoT_45.AzureIoTTransportTypes_45.AMQPWebSocketsOnly
                                        ' https://docs.microsoft.com/en-us/azure/event-hubs/event-hubs-amqp-troubleshoot

                                        Dim connectionOptions As New EventHubConnectionOptions()
                                        connectionOptions.TransportType = EventHubsTransportType.AmqpWebSockets

                                        ' Create a BuildOptions object and set TransportType to AmqpWebSockets.
                                        Dim clientOptions As New EventHubProducerClientOptions()
                                        clientOptions.ConnectionOptions = connectionOptions

                                        m_eventHubClient = New EventHubProducerClient(LocalEventHostName, LocalIoTHubURL, clientCredentialsToAccessEvents, clientOptions)
                                End Select

                                'Setup the serializer and schema object
                                m_SchemaSerializerAvro =
                                                    New SchemaRegistryAvroSerializer(m_schemaRegistryClient,
                                                                                     LocalSchemaGroup,
                                                                                     New SchemaRegistryAvroSerializerOptions() With {.AutoRegisterSchemas = True})
                                ' The schema is loaded by its GUID from the registry and parsed as
                                ' an Avro record. A definition that is not a record schema raises
                                ' on the cast, and setup then fails.
                                Dim localSchema As SchemaRegistrySchema = Await m_schemaRegistryClient.GetSchemaAsync(LocalSchemaGUID)
                                m_recordSchemaAvro =
                                                    CType(RecordSchema.Parse(localSchema.Definition), RecordSchema)
                            End If

                            'save previous configuration to skip resetting client objects when we don't really need to
                            prevSchemaType = m_Schema_Type
                            prevAzureEventHubHost = LocalEventHostName
                            prevAzureTenantId = LocalTenantId
                            prevAzureClientId = LocalClientId
                            prevAzureClientSecret = LocalClientSecret
                            prevAzureSchemaGroup = LocalSchemaGroup
                            prevAzureSchemaGUID = LocalSchemaGUID
                            prevConnectionString = LocalConnectionString
                            prevIoTHubURL = LocalIoTHubURL
                            prevIoTTransport = LocalIoTTransport
                        End If

                    Case Else
                        ' Default is ClassOASProperties.AzureTypes.IoT_x_Hub
                        'Azure - SetupDevice - IoT = Setup Device client
                        If (m_deviceClient Is Nothing) Or (Not prevIoTHubURL = LocalIoTHubURL) Or (Not prevDeviceId = LocalDeviceId) Or (Not prevIoTTransport = LocalIoTTransport) Then
                            ' The device client is rebuilt when it is missing, or when the hub
                            ' URL, device ID or transport has changed. A changed key alone does
                            ' not rebuild it.
                            DisposeClientsInBackground(m_deviceClient, Nothing)
                            ' The device authenticates with the registry key that AddDeviceAsync
                            ' returned, in this call or an earlier one.
                            m_deviceClient = DeviceClient.Create(LocalIoTHubURL, New Microsoft.Azure.Devices.Client.DeviceAuthenticationWithRegistrySymmetricKey(LocalDeviceId, m_deviceKey), LocalIoTTransport)

                            prevIoTHubURL = LocalIoTHubURL
                            prevDeviceId = LocalDeviceId
                            prevIoTTransport = LocalIoTTransport
                        End If
                End Select
            End If
        Catch e As Exception
            ' Clearing the clients forces a full rebuild next time, since both reuse tests require
            ' an existing client. The saved settings are blanked as well.
            m_eventHubClient = Nothing
            m_schemaRegistryClient = Nothing
            m_SchemaSerializerAvro = Nothing
            m_deviceClient = Nothing

            prevAzureEventHubHost = ""
            prevAzureTenantId = ""
            prevAzureClientId = ""
            prevAzureClientSecret = ""
            prevAzureSchemaGroup = ""
            prevAzureSchemaGUID = ""
            prevIoTHubURL = ""
            prevDeviceId = ""
            prevConnectionString = ""

            m_NeedsReconnect = True
            m_SetAllAsBadQuality = True ' need to inform the points their quality has gone bad
            OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Communications - 001", 1, "AzureIoT: SetupDevice: Exception: " & e.Message, False, False, "", New StackFrame(0, True))

        End Try

        ' Releases TimerRoutine whether setup succeeded or not.
        m_WaitingForSetupDevice = False

    End Function
#End Region ' Special Functions

#Region "Register Device"

    ''' <summary>
    ''' Registers DeviceID in the IoT Hub registry, or looks it up if it already exists, and returns
    ''' the device's primary symmetric key. Every failure returns the text Fail, which SetUpDevice
    ''' checks for. Simulation also returns Fail.
    ''' </summary>
    Private Async Function AddDeviceAsync(ByVal DeviceID As String) As Task(Of String)
        If m_Simulate Then Return "Fail"

        Dim device As Device = New Device()
        Dim IdAlreadyExists As Boolean = False

        Try
            Try
                device = Await RegistryManager.AddDeviceAsync(New Device(DeviceID))
            Catch ex As DeviceAlreadyExistsException
                IdAlreadyExists = True
            Catch ex As AggregateException
                ' An AggregateException returns Fail without setting m_NeedsReconnect; SetUpDevice
                ' sets that flag on Fail anyway.
                OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", "AddDeviceAsync", "Communications - 001", 1, "AzureIoT: AddDeviceAsync: AggregateException: " & ex.Message, False, False, "", New StackFrame(0, True))
                Return "Fail"
            End Try

            If IdAlreadyExists = True Then
                ' An existing device keeps its key, so the driver reuses the registered identity
                ' instead of failing.
                device = Await RegistryManager.GetDeviceAsync(DeviceID)
                OASLogs.LogSystemError(0, False, "DriverInterface", "AddDeviceAsync", "Communications - 001", 1, "AzureIoT: AddDeviceAsync: Device Already Exists: " & DeviceID, False, False, "")

            Else
                OASLogs.LogSystemError(0, False, "DriverInterface", "AddDeviceAsync", "Communications - 001", 1, "AzureIoT: AddDeviceAsync: Generated device key for: " & DeviceID, False, False, "")

            End If
        Catch ex As Exception
            m_NeedsReconnect = True
            OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", "AddDeviceAsync", "Communications - 001", 1, "AzureIoT: AddDeviceAsync: Generated device key: " & ex.Message, False, False, "", New StackFrame(0, True))
            Return "Fail"
        End Try

        ' Both the new and the existing path end here, with the key of the device object they
        ' obtained.
        Return device.Authentication.SymmetricKey.PrimaryKey
    End Function 'AddDeviceAsync


#End Region 'Register Device

#Region "Modifiable Property List Interface Definition"

    ''' <summary>
    ''' Transport choice, set from the strings AMQP and AMQPWebSocketsOnly. For Event Hubs,
    ''' AMQPWebSocketsOnly selects AmqpWebSockets; for IoT Hub, the value is passed to
    ''' DeviceClient.Create.
    ''' </summary>
    Public Enum AzureIoTTransportTypes_45

        AMQP = 0

        AMQPWebSocketsOnly = 1

    End Enum

#End Region ' Modifiable Property List Interface Definition

End Class
#End Region ' Classes
