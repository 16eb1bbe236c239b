' Exposes the UDP broadcast settings to callers and builds the packets that carry broadcast data.
' OASUDPBroadcast holds one shared ClassUDPBroadcast: its Add, Delete, Set and Get methods check
' credentials before reading or changing it, and its save and load methods write it to, or replace
' it from, a BinaryFormatter file. ClassUDPTransmitMessage takes payloads through SendNewMessage,
' which keeps only the newest one. Each call to GetMessageToTransmit returns one headed fragment
' carrying at most 60000 data bytes. A new payload is taken only between fragment sequences, so
' every fragment of one broadcast comes from one payload.
Imports System.Data
Imports System.Text
Imports System.Configuration
Imports System.Timers ' 22.4
Imports System.Threading.Timer
Imports System.Security.Cryptography
Imports System.Net
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.Net.Security
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.Json
Imports System.Collections.Concurrent
Imports System.IO.Ports
Imports System.Diagnostics.Process
Imports System.ServiceProcess
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports System.Drawing.Design ' 22.3
Imports System.ComponentModel ' 22.3
Imports System.Text.RegularExpressions
Imports System.Math
Imports BrateRa


''' <summary>
''' Shared entry points for the UDP broadcast settings. Every change or read of live settings
''' first passes FENREVELUsers.ValidUserID; the results are string arrays led by "Success" or
''' "Error".
''' </summary>
Friend Class OASUDPBroadcast
    ''' <summary>
    ''' This is the one settings instance that the methods here read or write, and a successful load
    ''' replaces it outright. It must be assigned before any credential-checked method runs, because
    ''' they dereference it without a Nothing check.
    ''' </summary>
    Friend Shared m_UDPBroadcast As ClassUDPBroadcast ' 22.3 Module Level Items
    Friend Shared m_UDPBroadcastRuntime As ClassUDPBroadcastRuntime ' 22.3 Module Level Items

    Friend Shared UDPBroadcastEnableBroadcast As Boolean = False
    Friend Shared UDPBroadcastBroadcastRate As Double = 0.5
    Friend Shared BindToNetworkAdapter As Boolean = False
    Friend Shared NetworkAdapterIPAddress As String = ""
    Friend Shared UDPBroadcastTempListOfClients As New Dictionary(Of String, Object)
    Friend Shared UDPBroadcastPropertyChanged As Boolean = False ' 22.3

    Friend Shared UDPSendAllTags As Boolean = True ' 22.4
    Friend Shared PrevUDPSendAllTags As Boolean = True ' 22.4  ' used to capture changes
    Friend Shared UDPTagsToSend() As String = {} ' 22.4
    Friend Shared UDPTagsToSendChanged As Boolean = False ' 22.4
    Friend Shared m_UDPBroadcastConfigurationFilePath As String = "" ' 22.3 
    Friend Shared m_LoadDefaultUDPBroadcastConfiguration As Boolean ' 22.3
    Friend Shared m_LastUsedUDPBroadcastConfigurationFilePath As String ' 22.3

    ' New IP Address
    ' Success or Error
    ' Invalid Address Format...
    ' Overwrote an old one, Overwrote new one...
    Friend Shared Function localAddUDPBroadcastIPAddress(SecUserName As String, SecPasswordEncrypted As String, localIPAddress As String, localPortNumber As Integer) As String() ' 22.3

        Dim ErrorMessage As String = ""

        Dim ReturnVal(1) As String
        ' The permission name here is the same one the Secure add variant uses, so both routes
        ' need the same right. A refusal returns the two-element error array without touching
        ' m_UDPBroadcast.
        If FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddUDPBroadcastIPAddress", ErrorMessage, False) = False Then
            ReturnVal(0) = "Error"
            ReturnVal(1) = "Invalid Security Access for Adding UDP Broadcast IP Address and Port Number" & vbCrLf & vbCrLf & ErrorMessage
            Return ReturnVal
        End If

        ' The result array comes straight from AddIPAddress and is passed back unchanged.
        Return m_UDPBroadcast.AddIPAddress(localIPAddress, localPortNumber)


    End Function


    Friend Shared Function SecureAddUDPBroadcastIPAddress(SecUserName As String, SecPasswordEncrypted As String, PropertyNames() As String, Values() As Object) As String() ' 22.3

        Dim ErrorMessage As String = ""

        Dim ReturnVal(1) As String
        If FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddUDPBroadcastIPAddress", ErrorMessage, False) = False Then
            ReturnVal(0) = "Error"
            ReturnVal(1) = "Invalid Security Access for Adding UDP Broadcast IP Address and Port Number" & vbCrLf & vbCrLf & ErrorMessage
            Return ReturnVal
        End If

        Dim localIPAddress As String = ""
        Dim localPortNumber As Integer

        ' Names and values are parallel arrays matched by index. Unknown names are skipped, a
        ' repeated name keeps its last value, and a missing IPAddress or Port leaves "" or 0 for
        ' AddIPAddress. A Values array shorter than PropertyNames, or a value that CStr or CInt
        ' cannot convert, throws out of this method.
        For i As Integer = 0 To PropertyNames.GetLength(0) - 1
            Select Case PropertyNames(i)
                Case "IPAddress"
                    localIPAddress = CStr(Values(i))
                Case "Port"
                    ' CInt rounds a fractional value to the nearest integer with ties to even, so
                    ' 5000.5 becomes 5000.
                    localPortNumber = CInt(Values(i))
            End Select
        Next

        Return m_UDPBroadcast.AddIPAddress(localIPAddress, localPortNumber)


    End Function

    Friend Shared Function SecureDeleteUDPBroadcastIPAddress(SecUserName As String, SecPasswordEncrypted As String, PropertyNames() As String, Values() As Object) As String() ' 22.3

        Dim ErrorMessage As String = ""

        Dim ReturnVal(1) As String
        ' Deleting is checked under its own permission name, separate from adding.
        If FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "DeleteUDPBroadcastIPAddress", ErrorMessage, False) = False Then
            ReturnVal(0) = "Error"
            ReturnVal(1) = "Invalid Security Access for Deleting UDP Broadcast IP Address and Port Number" & vbCrLf & vbCrLf & ErrorMessage
            Return ReturnVal
        End If

        Dim localIPAddress As String = ""
        Dim localPortNumber As Integer

        ' Parsing is the same as in the add variant; with no Port entry, the delete asks
        ' RemoveIPAddress for port 0.
        For i As Integer = 0 To PropertyNames.GetLength(0) - 1
            Select Case PropertyNames(i)
                Case "IPAddress"
                    localIPAddress = CStr(Values(i))
                Case "Port"
                    localPortNumber = CInt(Values(i))
            End Select
        Next

        ' The result array comes from RemoveIPAddress unchanged.
        Return m_UDPBroadcast.RemoveIPAddress(localIPAddress, localPortNumber)


    End Function

    Friend Shared Function SecureSetUDPBroadcastProperties(SecUserName As String, SecPasswordEncrypted As String, PropertyNames() As String, Values() As Object) As String() ' 22.3

        Dim ErrorMessage As String = ""
        ' A refusal is returned as a fresh two-element array literal, and no setting is changed.
        If FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetUDPBroadcastParameters", ErrorMessage, False) = False Then
            Return {"Error", "Invalid Security Access for setting UDP Broadcast Parameters" & vbCrLf & vbCrLf & ErrorMessage}
        End If

        ' Only element 0 is ever set, so a successful call returns {"Success", Nothing}.
        Dim SuccessErrorMessage(1) As String
        SuccessErrorMessage(0) = "Success"


        ' Properties are applied one by one in array order and take effect immediately. If a later
        ' conversion throws, the ones already applied stay applied and the exception leaves this
        ' method.
        For i As Integer = 0 To PropertyNames.GetLength(0) - 1
            Select Case PropertyNames(i)

                Case "EnableUDPBroadcast"
                    m_UDPBroadcast.EnableBroadcast = CBool(Values(i))

                Case "UDPServerRemotingPort"
                    ' not used in case for UDP Broadcast

                Case "UDPBroadcastRate"
                    m_UDPBroadcast.BroadcastRate = CDbl(Values(i))

                Case "BindToNetworkAdapter"
                    m_UDPBroadcast.BindToNetworkAdapter = CBool(Values(i))

                Case "NetworkAdapterIPAddress"
                    m_UDPBroadcast.NetworkAdapterIPAddress = CStr(Values(i))

                Case "ClientIPsAndPorts"
                    ' first remove all Addresses
                    m_UDPBroadcast.RemoveAllIPAddresses()
                    ' next add all IP Addresses in Values
                    Dim TempArray() As Object = Values(i)
                    ' Values(i) must be an Object array whose element 0 is a String() of addresses
                    ' and element 1 an Integer() of ports, paired by index. Any other shape throws
                    ' after the client list has already been cleared.
                    Dim Addresses() As String = TempArray(0)
                    Dim PortNumbers() As Integer = TempArray(1)
                    m_UDPBroadcast.AddIPAddresses(Addresses, PortNumbers)

                Case "UDPSendAllTags" ' 22.4
                    m_UDPBroadcast.SendAllTags = CBool(Values(i))

                Case "UDPTagsToSend" ' 22.4
                    ' CType needs a real String() here; an Object() holding strings cannot be cast
                    ' to String() and throws.
                    m_UDPBroadcast.TagsToSend = CType(Values(i), String())

            End Select
        Next


        Return SuccessErrorMessage


    End Function


    Friend Shared Function SecureGetUDPBroadcastProperties(SecUserName As String, SecPasswordEncrypted As String, ConvertPropertiesVersion As Integer, return_defaults As Boolean, UseProtobuf As Boolean) As Object ' 22.3

        Dim ReturnVal(1) As Object

        ' With return_defaults set, the answer is built from a new ClassFENREVELProperties default
        ' config and never reads m_UDPBroadcast. It always has the three-element {"Success",
        ' names, values} form, whatever ConvertPropertiesVersion says.
        If return_defaults = True Then
            Dim convertProperties As New ClassFENREVELProperties
            Dim defaultConfig As List(Of ClassProperty) = convertProperties.GetDefaultUDPBroadcastConfig()
            Dim defaultPropNamesAndValues() = convertProperties.ConvertPropertiesToNamesAndValues(defaultConfig, False)
            Dim defaultPropNames = CType(defaultPropNamesAndValues(0), String())
            Dim defaultPropValues = CType(defaultPropNamesAndValues(1), Object())
            ' return as a list
            ReturnVal = {"Success", defaultPropNames, defaultPropValues}
            Return ReturnVal
        End If

        Dim ErrorMessage As String = ""
        If FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetUDPBroadcastParameters", ErrorMessage, False) = False Then
            ReturnVal(0) = "Error"
            ReturnVal(1) = "Invalid Security Access for obtaining UDP Broadcast Parameters" & vbCrLf & vbCrLf & ErrorMessage
            Return ReturnVal
        End If

        ReturnVal(0) = "Success"

        ' Names and values are built as parallel lists in a fixed order. Every name matches a Case
        ' label that SecureSetUDPBroadcastProperties handles.
        Dim ValueNames As New List(Of String)
        Dim Values As New List(Of Object)


        ValueNames.Add("EnableUDPBroadcast")
        Values.Add(m_UDPBroadcast.EnableBroadcast)

        ValueNames.Add("UDPBroadcastRate")
        Values.Add(m_UDPBroadcast.BroadcastRate)

        ValueNames.Add("BindToNetworkAdapter")
        Values.Add(m_UDPBroadcast.BindToNetworkAdapter)

        ValueNames.Add("NetworkAdapterIPAddress")
        Values.Add(m_UDPBroadcast.NetworkAdapterIPAddress)

        ValueNames.Add("ClientIPsAndPorts")
        Values.Add(m_UDPBroadcast.GetIPAddressesAndPorts)


        ValueNames.Add("UDPSendAllTags") ' 22.4
        Values.Add(m_UDPBroadcast.SendAllTags)

        ValueNames.Add("UDPTagsToSend") '22.4
        Values.Add(m_UDPBroadcast.TagsToSend)

        ' Version 2 and above wraps each pair in a ClassProperty and returns two elements,
        ' {"Success", converted array}. Lower versions return three elements, {"Success", names,
        ' values}, so callers must branch on the version they asked for.
        If ConvertPropertiesVersion >= 2 Then
            Dim convertProperties As New ClassFENREVELProperties
            Dim localPropertiesList As New List(Of ClassProperty)
            For i As Integer = 0 To ValueNames.Count - 1
                Dim localclassproperty As New ClassProperty
                localclassproperty.PropName = ValueNames(i)
                localclassproperty.PropValue = Values(i)
                localPropertiesList.Add(localclassproperty)
            Next
            ReturnVal(1) = convertProperties.ConvertPropertiesToArray(localPropertiesList, ConvertPropertiesVersion, UseProtobuf)
        Else
            ReturnVal = New Object() {"Success", ValueNames.ToArray, Values.ToArray}
        End If

        Return ReturnVal


    End Function

    Friend Shared Function localSaveUDPBroadcastConfiguration(ConfigurationFilePath As String) As String() ' 22.3

        ' success or error
        ' invalid path file
        ' error saving file...

        Dim ReturnVal(1) As String
        Try

            ' A blank path is refused before any path handling, and so is the bare folder name
            ' "ConfigFiles" just below.
            If ConfigurationFilePath = "" Then
                ReturnVal(0) = "Error"
                ReturnVal(1) = "UDP Broadcast File Name is Blank"
                Return ReturnVal
            End If
            If ConfigurationFilePath = "ConfigFiles" Then
                ReturnVal(0) = "Error"
                ReturnVal(1) = "Cannot Save UDP Broadcast Configuration, File Name is not specified"
                Return ReturnVal
            End If
            ' Remove(0, 12) drops the folder name and its separator.
            ' For example "ConfigFiles\A.UDPBroadcast" becomes configFilesDir &
            ' the system's separator & "A.UDPBroadcast".
            If ConfigurationFilePath.StartsWith("ConfigFiles\") = True Or ConfigurationFilePath.StartsWith("ConfigFiles/") = True Then
                ConfigurationFilePath = ConfigurationFilePath.Remove(0, 12)
                ConfigurationFilePath = FENREVELSystem.configFilesDir & System.IO.Path.DirectorySeparatorChar & ConfigurationFilePath
            End If


            ' A single leading backslash means a path relative to baseDir, so "\X.UDPBroadcast"
            ' becomes baseDir & "X.UDPBroadcast" with no separator added. A path starting with
            ' "\\" is left alone.
            If ConfigurationFilePath.StartsWith("\") = True AndAlso ConfigurationFilePath.StartsWith("\\") = False Then
                ConfigurationFilePath = FENREVELSystem.baseDir & ConfigurationFilePath.Remove(0, 1)
            End If

            Dim InitialFileName As String
            InitialFileName = ConfigurationFilePath
            ' The path is accepted only if SetConfigFilePath gives back the same string, ignoring
            ' case. Any change it would make counts as a refusal rather than being applied.
            ConfigurationFilePath = FENREVELConvert.SetConfigFilePath(ConfigurationFilePath, ".UDPBroadcast")
            If InitialFileName.ToLower <> ConfigurationFilePath.ToLower Then
                ReturnVal(0) = "Error"
                ReturnVal(1) = "File must be saved to " & FENREVELSystem.configFilesDir & " directory with file extension .UDPBroadcast"
                Return ReturnVal
            End If


            Try
                ' FileMode.Create overwrites an existing file, and the whole m_UDPBroadcast
                ' instance is serialized.
                Using m_UDPBroadcastFile As New FileStream(ConfigurationFilePath, FileMode.Create)
                    Dim formatter As BinaryFormatter = New BinaryFormatter()
                    formatter.Binder = TypeOnlyBinder.Default
                    formatter.Serialize(m_UDPBroadcastFile, m_UDPBroadcast)
                End Using
                ' The path is recorded only after a successful write, so a failed save leaves the
                ' previous last-used path.
                m_LastUsedUDPBroadcastConfigurationFilePath = ConfigurationFilePath
            Catch UDPBroadcastFileException As Exception
                If FENREVELLogs.m_LogErrors = True Then FENREVELLogs.LogError("SaveUDPBroadcastConfiguration: Exception")
                ReturnVal(0) = "Error"
                ReturnVal(1) = "Error Saving UDP Broadcast File " & ConfigurationFilePath
                Return ReturnVal
            End Try
            ' Success is a one-element array, unlike the two-element error results.
            ReturnVal = New String() {"Success"}
            Return ReturnVal

        Catch ex As Exception
            ' The outer handler covers the path steps, such as an exception from
            ' SetConfigFilePath, and returns a generic message without the path.
            If FENREVELLogs.m_LogErrors = True Then FENREVELLogs.LogError("ModuleCommon: localSaveUDPBroadcastConfiguration: Main Exception")
            ReturnVal = New String() {"Error", "Error saving UDP Broadcast configuration"}
            Return ReturnVal
        End Try


    End Function

    ' 6000-141
    ' returns string() - "Success" or "Error", error/Success message
    Friend Shared Function localLoadUDPBroadcastConfiguration(ConfigurationFilePath As String) As String() ' 22.3


        ' Success or Error
        ' File Path or filename doesn't exist
        ' Error loading file..
        ' Exception

        Dim ReturnVal(1) As String
        Try

            If ConfigurationFilePath = "" Then
                ReturnVal(0) = "Error"
                ReturnVal(1) = "UDP Broadcast File Name is Blank"
                Return ReturnVal
            End If
            If ConfigurationFilePath = "ConfigFiles" Then
                ReturnVal(0) = "Error"
                ReturnVal(1) = "Cannot Load UDP Broadcast Configuration, File Name is not specified"
                Return ReturnVal
            End If

            If ConfigurationFilePath.StartsWith("ConfigFiles\") = True Or ConfigurationFilePath.StartsWith("ConfigFiles/") = True Then
                ConfigurationFilePath = ConfigurationFilePath.Remove(0, 12)
                ConfigurationFilePath = FENREVELSystem.configFilesDir & System.IO.Path.DirectorySeparatorChar & ConfigurationFilePath
            End If

            If ConfigurationFilePath.StartsWith("\") = True AndAlso ConfigurationFilePath.StartsWith("\\") = False Then
                ConfigurationFilePath = FENREVELSystem.baseDir & ConfigurationFilePath.Remove(0, 1)
            End If

            ' Unlike save, load also accepts a bare file name. With no directory separator it is
            ' placed under configFilesDir and the extension is added if missing, so "A" becomes
            ' configFilesDir & separator & "A.UDPBroadcast".
            If ConfigurationFilePath.LastIndexOf(System.IO.Path.DirectorySeparatorChar) < 0 Then
                ConfigurationFilePath = FENREVELSystem.configFilesDir & System.IO.Path.DirectorySeparatorChar & ConfigurationFilePath
            End If
            ' The check ignores case, so "A.udpbroadcast" is kept as is, while "A.cfg" becomes
            ' "A.cfg.UDPBroadcast".
            If ConfigurationFilePath.ToLower.EndsWith(".udpbroadcast") = False Then
                ConfigurationFilePath = ConfigurationFilePath & ".UDPBroadcast"
            End If

            Dim ExpectedFileName As String = FENREVELConvert.SetConfigFilePath(ConfigurationFilePath, ".UDPBroadcast")
            ' Both sides go through GetFullPath and are compared ordinally, ignoring case.
            ' Differences that GetFullPath resolves, such as relative segments, or letter case
            ' alone do not cause a refusal.
            If String.Compare(System.IO.Path.GetFullPath(ConfigurationFilePath), System.IO.Path.GetFullPath(ExpectedFileName), StringComparison.OrdinalIgnoreCase) <> 0 Then
                ReturnVal(0) = "Error"
                ReturnVal(1) = "File must be loaded from " & FENREVELSystem.configFilesDir & " directory with file extension .UDPBroadcast"
                Return ReturnVal
            End If

            Dim UDPBroadcastFile As FileStream = Nothing
            Try
                ' The file is opened read-only; a missing file throws here and ends in the error
                ' result below.
                UDPBroadcastFile = New FileStream(ConfigurationFilePath, FileMode.Open, IO.FileAccess.Read)
                Dim formatter As BinaryFormatter = New BinaryFormatter()
                formatter.Binder = TypeOnlyBinder.Default
                ' m_UDPBroadcast is replaced only after Deserialize and the cast both succeed, so
                ' on any failure the current instance stays in place.
                m_UDPBroadcast = CType(formatter.Deserialize(UDPBroadcastFile), ClassUDPBroadcast)
                UDPBroadcastFile.Close()
                m_LastUsedUDPBroadcastConfigurationFilePath = ConfigurationFilePath
            Catch UDPBroadcastFileException As Exception
                If FENREVELLogs.m_LogErrors = True Then FENREVELLogs.LogError("LoadUDPBroadcastConfiguration: Exception")
                ReturnVal(0) = "Error"
                ReturnVal(1) = "Error Loading UDP Broadcast File " & ConfigurationFilePath
                ' The stream is closed here as well, because the success path closes it explicitly
                ' rather than through Using. A failure while closing is ignored so that the error
                ' result is still returned.
                Try
                    If UDPBroadcastFile IsNot Nothing Then
                        UDPBroadcastFile.Close()
                    End If
                Catch
                End Try
                Return ReturnVal
            End Try
            ReturnVal = New String() {"Success"}
            Return ReturnVal

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors = True Then FENREVELLogs.LogError("ModuleCommon: localLoadUDPBroadcastConfiguration: Main Exception")
            ReturnVal = New String() {"Error", "Error loading UDP Broadcast configuration"}
            Return ReturnVal
        End Try

    End Function

    ''' <summary>
    ''' Builds the two-column header row, address first and port second, joined by CSVDelimiter.
    ''' </summary>
    Friend Shared Function localUDPBroadcastCSVHeaderString() As String

        Dim retstr As String = "IP Address" & CSVDelimiter & "Port Number"

        Return retstr

    End Function

End Class

' 22.4
Public Class ClassUDPTransmitMessage
    Dim m_DataReady As Boolean ' true if we have assembled a Message to transmit
    Dim m_IndividualMessageSize As Integer = 60000 ' this is the max byte size allowed for sending a single UDP message
    ''' <summary>
    ''' Eight 4-byte fields make up the 32 header bytes written in GetMessageToTransmit, and this
    ''' value is also the offset where fragment data starts.
    ''' </summary>
    Dim m_HeaderSize As Integer = 32 ' size in bytes of the header data in bytes
    Dim m_data As Byte() ' holds {Header,Data}
    ''' <summary>
    ''' The value is set from the length of m_data alone, so it counts payload bytes; the header is
    ''' not included.
    ''' </summary>
    Dim m_totalDataLength As Integer 'The data length of the total message. datalength = header + m_data
    ''' <summary>
    ''' Holds the ceiling of the payload length divided by m_IndividualMessageSize, which is at
    ''' least 1 whenever a payload was taken.
    ''' </summary>
    Dim m_numberOfIndividualMessages As Integer 'number of messages with each max length
    ''' <summary>
    ''' 0 means no fragment sequence is in progress and a new payload may be taken. A value from 1
    ''' to m_numberOfIndividualMessages is the fragment built by the latest call.
    ''' </summary>
    Dim m_LastMessageSent As Integer = 0
    ''' <summary>
    ''' Stamped into every fragment of one payload and advanced once the sequence ends, wrapping
    ''' from Int32.MaxValue back to 0.
    ''' </summary>
    Dim m_OveralBroadcastNumber As Integer = 0
    ''' <summary>
    ''' Used here only as the SyncLock object that guards m_NextMessage between SendNewMessage and
    ''' GetMessageToTransmit.
    ''' </summary>
    Dim m_NextMessageQueue As New ConcurrentQueue(Of Object) ' holds the next message coming in from the data collection sources
    Dim m_WorkingMessage() As Byte = New Byte() {} ' once assembling of a message is started, the data below cannot be changed, storage variable
    Dim m_NextMessage() As Byte = New Byte() {} ' lets us take the data one time from the source class, new data received is returned to this variable
    Dim m_BroadcastRate As Double = 0.5 ' time to wait between new messages, need to first wait 1.2x this rate before starting to send

    Friend Sub SendNewMessage(MessageToSend As Byte(), BroadcastRate As Double)

        ' MessageToSend could be Nothing, if there is not new data available.

        Try

            ' Nothing is ignored and leaves any pending payload in place. An empty array replaces
            ' a pending payload with an empty one, which GetMessageToTransmit never takes.
            If MessageToSend Is Nothing Then
                Exit Sub
            End If

            SyncLock m_NextMessageQueue
                ' A copy is stored, so the caller may reuse its buffer. A newer call overwrites a
                ' payload not yet taken, so only the latest one survives.
                ReDim m_NextMessage(MessageToSend.GetLength(0) - 1)
                MessageToSend.CopyTo(m_NextMessage, 0)
            End SyncLock

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors = True Then FENREVELLogs.LogError("ClassUDPTransmitMessage: SendNewMessage: Main Exception: " & ex.Message)
        End Try

    End Sub

    Friend Function GetMessageToTransmit(m_LastTransmitTime As DateTime) As Byte()

        ' part 1 broadcast header and data at m_broadcast_rate
        ' part 2 Broadcast multi-part message, send all packets every m_broadcast_rate

        Dim dataIndexOffset As Integer ' start of data to put in this message (offsets into m_data)
        Dim localIndividualDataLength As Integer

        Try

            ' New data is picked up only here, between sequences, so m_data stays fixed while its
            ' fragments are being sent.
            If m_LastMessageSent = 0 Then ' get a new message

                Dim CurrentTime As DateTime = System.DateTime.UtcNow

                ' The flag is reset first so that, with no fresh payload, the call returns Nothing
                ' rather than resending the last m_data.
                m_DataReady = False

                SyncLock m_NextMessageQueue
                    If m_NextMessage.Length > 0 Then
                        ReDim m_data(m_NextMessage.Length - 1) : m_NextMessage.CopyTo(m_data, 0) : m_DataReady = True
                        ' Clearing m_NextMessage means each payload is fragmented and sent only
                        ' once.
                        m_NextMessage = New Byte() {}
                    End If
                End SyncLock

#Region "determine fragmentation"
                ' determine fragmentation
                If m_data IsNot Nothing Then
                    ' For example, 130000 bytes gives Ceiling(130000 / 60000) = 3 fragments, and
                    ' the Double result is converted to Integer on assignment.
                    m_totalDataLength = m_data.GetLength(0)
                    ' number of Individual messages
                    m_numberOfIndividualMessages = Math.Ceiling(m_totalDataLength / m_IndividualMessageSize)

                End If
#End Region

            End If

            ' Next Assemble the Byte array to send
            ' Build the message to transmit
            If m_DataReady = False Then Return Nothing

            If m_data Is Nothing Then Return Nothing

            ' increment sent message number
            m_LastMessageSent += 1
            ' Guards against a count out of step with the fragment plan: it logs, abandons the
            ' sequence, advances the broadcast number and returns Nothing for this call.
            If m_LastMessageSent > m_numberOfIndividualMessages Or m_LastMessageSent < 1 Then
                If FENREVELLogs.m_LogErrors = True Then FENREVELLogs.LogError("ClassUDPTransmitMessage: GetMessageToTransmit: LastMessageSent > numberOfIndivualMessages or less than 1" & vbCrLf & " LastMessageSent: " & m_LastMessageSent.ToString & " m_numberOfIndividualMessages: " & m_numberOfIndividualMessages.ToString)

                m_LastMessageSent = 0
                m_OveralBroadcastNumber += 1
                If m_OveralBroadcastNumber >= Int32.MaxValue Then m_OveralBroadcastNumber = 0
                Return Nothing
            End If

            ' find local message length
            If m_LastMessageSent >= m_numberOfIndividualMessages Then ' this is the last message
                ' The last fragment takes the remainder: for 130000 bytes, fragment 3 carries
                ' 130000 - 2 * 60000 = 10000 bytes, giving a 10032-byte packet. Earlier fragments
                ' carry the full 60000 bytes.
                localIndividualDataLength = m_totalDataLength - ((m_LastMessageSent - 1) * m_IndividualMessageSize)
            Else
                localIndividualDataLength = m_IndividualMessageSize
            End If
            ' end find local message length
            Dim localUDPBroadcast(m_HeaderSize + localIndividualDataLength - 1) As Byte

            ' start assemble header
            ' uint - header type
            Dim buffer1 As Byte() = BitConverter.GetBytes(1) : localUDPBroadcast(0) = buffer1(0) : localUDPBroadcast(1) = buffer1(1) : localUDPBroadcast(2) = buffer1(2) : localUDPBroadcast(3) = buffer1(3)
            ' uint - header length
            buffer1 = BitConverter.GetBytes(m_HeaderSize) : localUDPBroadcast(4) = buffer1(0) : localUDPBroadcast(5) = buffer1(1) : localUDPBroadcast(6) = buffer1(2) : localUDPBroadcast(7) = buffer1(3)
            ' uint - individual message number
            buffer1 = BitConverter.GetBytes(m_LastMessageSent) : localUDPBroadcast(8) = buffer1(0) : localUDPBroadcast(9) = buffer1(1) : localUDPBroadcast(10) = buffer1(2) : localUDPBroadcast(11) = buffer1(3)
            ' uint - number of individual messages
            buffer1 = BitConverter.GetBytes(m_numberOfIndividualMessages) : localUDPBroadcast(12) = buffer1(0) : localUDPBroadcast(13) = buffer1(1) : localUDPBroadcast(14) = buffer1(2) : localUDPBroadcast(15) = buffer1(3)
            ' UINT - message number of this broadcast
            buffer1 = BitConverter.GetBytes(m_OveralBroadcastNumber) : localUDPBroadcast(16) = buffer1(0) : localUDPBroadcast(17) = buffer1(1) : localUDPBroadcast(18) = buffer1(2) : localUDPBroadcast(19) = buffer1(3)
            ' uint - message data length
            buffer1 = BitConverter.GetBytes(localIndividualDataLength) : localUDPBroadcast(20) = buffer1(0) : localUDPBroadcast(21) = buffer1(1) : localUDPBroadcast(22) = buffer1(2) : localUDPBroadcast(23) = buffer1(3)
            ' uint - total data length
            buffer1 = BitConverter.GetBytes(m_totalDataLength) : localUDPBroadcast(24) = buffer1(0) : localUDPBroadcast(25) = buffer1(1) : localUDPBroadcast(26) = buffer1(2) : localUDPBroadcast(27) = buffer1(3)
            ' uint - max data length
            buffer1 = BitConverter.GetBytes(m_IndividualMessageSize) : localUDPBroadcast(28) = buffer1(0) : localUDPBroadcast(29) = buffer1(1) : localUDPBroadcast(30) = buffer1(2) : localUDPBroadcast(31) = buffer1(3)
            ' end assemble header

            dataIndexOffset = (m_LastMessageSent - 1) * m_IndividualMessageSize

            ' start assemble data
            Array.Copy(m_data, dataIndexOffset, localUDPBroadcast, m_HeaderSize, localIndividualDataLength)
            ' end assemble data

            If m_LastMessageSent >= m_numberOfIndividualMessages Then ' this is the last message
                ' After the last fragment the sequence resets, so the next call looks for a new
                ' payload. The broadcast number moves on, so that payload's fragments carry a
                ' different number.
                m_LastMessageSent = 0
                m_OveralBroadcastNumber += 1
                If m_OveralBroadcastNumber >= Int32.MaxValue Then m_OveralBroadcastNumber = 0
            End If

            ' Each packet is the 32-byte header, then its data copied from offset (fragment number
            ' - 1) * 60000. The header holds eight Int32 values in the machine's byte order from
            ' BitConverter: type 1, header size, 1-based fragment number, fragment count,
            ' broadcast number, this fragment's data length, total payload length and maximum
            ' fragment size.
            Return localUDPBroadcast

        Catch ex As Exception

            ' The log lists the sizes and counters in play. Each value is wrapped in its own Try,
            ' so a Nothing m_data cannot stop the rest from being written.
            Dim stringBuilder As New System.Text.StringBuilder()
            stringBuilder.AppendLine("ClassUDPTransmitMessage: GetMessageToTransmit: Main Exception: " & ex.Message)
            stringBuilder.Append(" m_data Length: ")
            Try
                stringBuilder.AppendLine(m_data.GetLength(0).ToString)
            Catch exportDataException As Exception
                stringBuilder.AppendLine("Exception: " & exportDataException.Message)
            End Try
            stringBuilder.Append(" m_HeaderSize: ")
            Try
                stringBuilder.AppendLine(m_HeaderSize.ToString)
            Catch exportDataException As Exception
                stringBuilder.AppendLine("Exception: " & exportDataException.Message)
            End Try
            stringBuilder.Append(" localIndividualDataLength: ")
            Try
                stringBuilder.AppendLine(localIndividualDataLength.ToString)
            Catch exportDataException As Exception
                stringBuilder.AppendLine("Exception: " & exportDataException.Message)
            End Try
            stringBuilder.Append(" m_totalDataLength: ")
            Try
                stringBuilder.AppendLine(m_totalDataLength.ToString)
            Catch exportDataException As Exception
                stringBuilder.AppendLine("Exception: " & exportDataException.Message)
            End Try
            stringBuilder.Append(" m_numberOfIndividualMessages: ")
            Try
                stringBuilder.AppendLine(m_numberOfIndividualMessages.ToString)
            Catch exportDataException As Exception
                stringBuilder.AppendLine("Exception: " & exportDataException.Message)
            End Try
            stringBuilder.Append(" m_totalDataLength: ")
            Try
                stringBuilder.AppendLine(m_totalDataLength.ToString)
            Catch exportDataException As Exception
                stringBuilder.AppendLine("Exception: " & exportDataException.Message)
            End Try
            stringBuilder.Append(" m_LastMessageSent: ")
            Try
                stringBuilder.AppendLine(m_LastMessageSent.ToString)
            Catch exportDataException As Exception
                stringBuilder.AppendLine("Exception: " & exportDataException.Message)
            End Try
            stringBuilder.Append(" dataIndexOffset: ")
            Try
                stringBuilder.AppendLine(dataIndexOffset.ToString)
            Catch exportDataException As Exception
                stringBuilder.AppendLine("Exception: " & exportDataException.Message)
            End Try

            If FENREVELLogs.m_LogErrors = True Then FENREVELLogs.LogError(stringBuilder.ToString)

            ' A failure abandons the current payload's remaining fragments and advances the
            ' broadcast number, so the next call starts fresh.
            m_LastMessageSent = 0
            m_OveralBroadcastNumber += 1
            If m_OveralBroadcastNumber >= Int32.MaxValue Then m_OveralBroadcastNumber = 0

            Return Nothing

        End Try

    End Function

End Class
