' Turns the header row of a driver import file into column positions, all kept on one
' ClassCSVImportState object that the caller passes in and reads back. A single pass visits each
' header text, advances the shared position counter, trims the text and tests it. A header that
' starts with "UDI " is split into a driver type and a property, and an encoded column name is
' built from the two. Its four parts go to four parallel lists. Then the same text is compared
' against each known setting name, and any match stores the current position in that setting's
' index field. The meaning of the stored numbers depends on values the caller puts on the state
' beforehand: the counter's starting value and the negative defaults that the alias checks rely
' on.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Xml.Serialization
Imports System.Text
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Text.RegularExpressions
Imports System.Collections
Imports System.Collections.Concurrent
Imports System.Reflection

Imports CIPLibrary

Imports Confluent.Kafka
Imports Confluent.SchemaRegistry
Imports Microsoft.Azure.Data.SchemaRegistry.ApacheAvro
Imports Azure.Data.SchemaRegistry
Imports Avro.IO
Imports Avro.Specific
Imports Avro
Imports Avro.Util
Imports Azure.Messaging.EventHubs
Imports Azure.Messaging.EventHubs.Producer
Imports Azure.Identity

Imports Microsoft.Azure.Devices.Client
Imports Microsoft.Azure.Devices


Imports ToolboxVB

Imports BrateRa

Imports UAClient = NormeTra.UaClient
Imports UaBase = NormeTra.UaBase
Imports UServer = NormeTra.UaServer

Imports M2Mqtt
Imports M2Mqtt.Exceptions
Imports M2Mqtt.Messages
Imports AutomatedSolutions.ASCommStd
Imports MongoDB.Bson
Imports MongoDB.Bson.Serialization
Imports MongoDB.Bson.Serialization.Conventions
Imports MongoDB.Driver
Imports Newtonsoft.Json

Imports System.Xml.XPath
Imports NormeTra.UaClient

Imports NormeTra.UaBase
Imports Google.Protobuf
Imports System.Net.Mail

Partial Class OASDrivers

#Region "add table to MDB file, import CSV"

    ''' <summary>
    ''' Scans the header row once and records the column position of every recognised setting, plus
    ''' the parsed parts of each custom driver property column. Only positions are stored here; no
    ''' cell values are read. Any field whose header is absent keeps the value it had before the
    ''' call, so the caller must set those fields to a "not present" value first. The prefixed-alias
    ''' checks further down test for a negative value, so that value has to be negative. With an
    ''' empty header list nothing changes. The state object is only mutated, never replaced.
    ''' </summary>
    Private Shared Sub DiscoverColumnIndexes(ByRef state As ClassCSVImportState)
        ' The loop variable is the state's own ColumnString member, so after the scan it still
        ' holds the last trimmed header. Every element of HeaderStrings must be non-null, because
        ' Trim is called on it.
        For Each State.ColumnString In state.HeaderStrings
            ' The counter advances before any matching and for every column, including blank and
            ' unrecognised ones, so positions stay aligned with the cells of each data row. The
            ' first header gets the incoming ColumnIndex plus one. Starting from -1 gives
            ' zero-based positions, for example Name, Driver and Enable give 0, 1 and 2.
            State.ColumnIndex += 1

            ' Only surrounding whitespace is removed. Every comparison below is exact and
            ' case-sensitive, so "name" or "Name " with an inner double space does not match
            ' "Name". A header that is blank after trimming matches nothing but still uses up its
            ' position.
            State.ColumnString = State.ColumnString.Trim
            ' Custom driver property headers have the form "UDI <driver type> - <property>". The
            ' prefix test is case-sensitive and needs the space after UDI. No fixed header below
            ' starts with "UDI ", so these columns run through the remaining checks without
            ' matching anything else.
            If State.ColumnString.StartsWith("UDI ") Then
                ' Drops the four characters of "UDI ", leaving "<driver type> - <property>".
                Dim ColumnString1 As String = State.ColumnString.Remove(0, 4)
                ' Only the first dash splits the text, so a driver type can never contain a dash,
                ' while any later dashes stay inside the property name. The header needs a dash
                ' with at least one character before it and at least one after it. Otherwise one
                ' of the two Remove calls below gets an out-of-range argument and throws
                ' ArgumentOutOfRangeException, which ends the whole scan part-way through.
                Dim index As Integer = ColumnString1.IndexOf("-")
                ' Remove(index - 1) keeps everything before the character just ahead of the dash,
                ' and that character is expected to be a space. Example: in "ABC - Rate" the dash
                ' is at position 4, so Remove(3) gives "ABC". The format therefore needs exactly
                ' one space on each side of the dash. With no space, "ABC-Rate" has its dash at 3,
                ' and Remove(2) gives "AB".
                Dim UDIDriverTypeString As String = ColumnString1.Remove(index - 1)
                ' Removes the dash and the single character after it. For "ABC - Rate", Remove(0,
                ' 6) gives "Rate". Extra spaces are not trimmed here: "ABC -  Rate" gives " Rate",
                ' which then carries a leading _x_ in the column name built below.
                Dim UDIPropertyString As String = ColumnString1.Remove(0, index + 2)
                ' A double underscore separates driver type from property. Example: "ABC" and
                ' "Rate" give "UDI ABC__Rate".
                Dim UDIColumnNameString As String = "UDI " & UDIDriverTypeString & "__" & UDIPropertyString
                ' Spaces become _x_ and dashes become _y_, so "UDI ABC__Rate" ends as
                ' "UDI_x_ABC__Rate", and a property "Max-Rate" ends as "Max_y_Rate". Neither
                ' replacement token holds a space or a dash, so the second Replace never alters
                ' text produced by the first.
                UDIColumnNameString = UDIColumnNameString.Replace(" ", "_x_").Replace("-", "_y_")
                ' The four UDI lists are appended together, so position i in each list describes
                ' the same header. Adding to or skipping one list alone would misalign every later
                ' UDI column. Repeated UDI headers are all kept, one entry per column, with no
                ' de-duplication.
                state.UDIColumnNames.Add(UDIColumnNameString)
                ' The driver type is stored as it was cut from the header, without the _x_ and _y_
                ' substitutions applied to the column name. For "UDI My Drv - Rate" this list
                ' receives "My Drv", while the column name list receives "UDI_x_My_x_Drv__Rate".
                state.UDIDriverTypeNames.Add(UDIDriverTypeString)
                ' The property text is also stored raw, so any dash after the first one stays a
                ' dash here. For "UDI ABC - Max-Rate" this list gets "Max-Rate", while the
                ' matching column name ends in "Max_y_Rate".
                state.UDIPropertyNames.Add(UDIPropertyString)
                ' The stored position comes from the same counter as the fixed columns, so UDI and
                ' fixed indexes share one numbering.
                state.UDIColumnIndexes.Add(State.ColumnIndex)
            End If

            ' Each block assigns unconditionally, so when a header appears twice in the row the
            ' later column's position is kept. The checks are independent Ifs and the names are
            ' distinct, so their order does not matter, apart from the prefixed-alias pairs
            ' further down.
            If String.Equals(State.ColumnString, "Name") = True Then
                ' Worked run: with ColumnIndex at -1 and the headers "Name", " Driver " and "UDI
                ' ABC - Rate", the scan sets NameIndex to 0 and DriverIndex to 1, and appends 2 to
                ' UDIColumnIndexes. It leaves ColumnIndex at 2 and ColumnString at "UDI ABC -
                ' Rate".
                state.NameIndex = State.ColumnIndex

            End If

            ' The comparisons read the trimmed text held on the state object. The HeaderStrings
            ' element keeps its original padding, because assigning the loop field only replaces
            ' the field's string reference and never writes back into the list.
            If String.Equals(State.ColumnString, "Driver") = True Then
                state.DriverIndex = State.ColumnIndex

            End If
            ' Whole-string matching is what keeps "Enable" apart from "Enable By Tag" and "Enable
            ' Tag". With StartsWith, "Enable" would also claim both of those longer headers.
            If String.Equals(State.ColumnString, "Enable") = True Then
                state.EnableIndex = State.ColumnIndex
            End If
            ' This header is separate from "Force Failover By Tag" further down. Both end in "By
            ' Tag", but whole-string comparison never links them.
            If String.Equals(State.ColumnString, "Enable By Tag") = True Then
                state.EnableByTagIndex = State.ColumnIndex
            End If
            ' Separate from "Force Failover Tag" and "Failover State Tag" near the end of the
            ' scan, even though all three end in "Tag".
            If String.Equals(State.ColumnString, "Enable Tag") = True Then
                state.EnableTagIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Good Quality When Disabled") = True Then
                state.GoodQualityWhenDisabledIndex = State.ColumnIndex
            End If
            ' Each Comm status has a value column and a companion column ending in " Tag". Exact
            ' matching stops "Comm Bad" from claiming "Comm Bad Tag" or "Comm Bad Count", and
            ' every pair down to the reset columns follows the same rule.
            If String.Equals(State.ColumnString, "Comm Bad") = True Then
                state.Comm_BadIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Comm Bad Tag") = True Then
                state.Comm_BadTagIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Comm Good") = True Then
                state.Comm_GoodIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Comm Good Tag") = True Then
                state.Comm_GoodTagIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Comm Buffering") = True Then
                ' The buffering status has only a value column and a tag column. It has no count
                ' or time companions, unlike the bad and good statuses.
                state.Comm_BufferingIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Comm Buffering Tag") = True Then
                state.Comm_BufferingTagIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Comm Bad Count") = True Then
                state.Comm_BadCountIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Comm Bad Count Tag") = True Then
                state.Comm_BadCountTagIndex = State.ColumnIndex
            End If

            ' Read and write counters are separate headers from the plain counters. "Comm Bad
            ' Count" never captures "Comm Bad Read Count" or "Comm Bad Write Count".
            If String.Equals(State.ColumnString, "Comm Bad Read Count") = True Then
                state.Comm_BadReadCountIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Comm Bad Read Count Tag") = True Then
                state.Comm_BadReadCountTagIndex = State.ColumnIndex
            End If
            ' The bad and good statuses have matching sets of five value headers: plain, count,
            ' read count, write count and time. Each one has a " Tag" companion, so every header
            ' in one set has a counterpart name in the other.
            If String.Equals(State.ColumnString, "Comm Bad Time") = True Then
                state.Comm_BadTimeIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Comm Bad Time Tag") = True Then
                state.Comm_BadTimeTagIndex = State.ColumnIndex
            End If

            If String.Equals(State.ColumnString, "Comm Bad Write Count") = True Then
                state.Comm_BadWriteCountIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Comm Bad Write Count Tag") = True Then
                state.Comm_BadWriteCountTagIndex = State.ColumnIndex
            End If

            If String.Equals(State.ColumnString, "Comm Good Count") = True Then
                state.Comm_GoodCountIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Comm Good Count Tag") = True Then
                state.Comm_GoodCountTagIndex = State.ColumnIndex
            End If

            If String.Equals(State.ColumnString, "Comm Good Read Count") = True Then
                state.Comm_GoodReadCountIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Comm Good Read Count Tag") = True Then
                state.Comm_GoodReadCountTagIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Comm Good Time") = True Then
                state.Comm_GoodTimeIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Comm Good Time Tag") = True Then
                state.Comm_GoodTimeTagIndex = State.ColumnIndex
            End If

            If String.Equals(State.ColumnString, "Comm Good Write Count") = True Then
                state.Comm_GoodWriteCountIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Comm Good Write Count Tag") = True Then
                state.Comm_GoodWriteCountTagIndex = State.ColumnIndex
            End If

            ' The reset pair carries neither "Bad" nor "Good" in its header. Its tag companion
            ' follows the same " Tag" suffix pattern as the rest of the Comm group.
            If String.Equals(State.ColumnString, "Comm Count Reset") = True Then
                state.Comm_CountResetIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Comm Count Reset Tag") = True Then
                state.Comm_CountResetTagIndex = State.ColumnIndex
            End If

            ' "Connection" matches only that exact header. "Connection Timeout" further down goes
            ' to its own field.
            If String.Equals(State.ColumnString, "Connection") = True Then
                state.ConnectionIndex = State.ColumnIndex
            End If
            ' "Simulation" and "Simulate", further down, are separate headers stored in separate
            ' fields; neither is accepted as the other.
            If String.Equals(State.ColumnString, "Simulation") = True Then
                state.SimulationIndex = State.ColumnIndex
            End If
            ' Only the bare header lands here. "Failover IP Address" and "BACnet Local Address"
            ' each have a field of their own.
            If String.Equals(State.ColumnString, "IP Address") = True Then
                state.IPAddressIndex = State.ColumnIndex
            End If
            ' Although this header ends in "Name", the whole-string test means it never overwrites
            ' NameIndex.
            If String.Equals(State.ColumnString, "Machine Name") = True Then
                state.MachineNameIndex = State.ColumnIndex
            End If
            ' Only the exact "TCP Port Number" lands here. The port headers with a prefix (AB CSP,
            ' AB EIP, MQTT, the database ports and the Failover ones) each have their own index.
            If String.Equals(State.ColumnString, "TCP Port Number") = True Then
                state.TCPPortNumberIndex = State.ColumnIndex
            End If
            ' Serial port number and name are recorded independently, so a file may carry either
            ' one or both.
            If String.Equals(State.ColumnString, "Serial Port Number") = True Then
                state.SerialPortNumberIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Serial Port Name") = True Then
                state.SerialPortNameIndex = State.ColumnIndex
            End If
            ' The serial type and "Modbus Ethernet Type" are independent columns. The scan records
            ' both positions and does not check that only one of them is present.
            If String.Equals(State.ColumnString, "Serial Type") = True Then
                state.SerialTypeIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Modbus Ethernet Type") = True Then
                state.ModbusEthernetTypeIndex = State.ColumnIndex
            End If
            ' Baud rate, data bits, parity and stop bits each have a "Failover " counterpart
            ' further down, stored in the matching Failover_ field.
            If String.Equals(State.ColumnString, "Baud Rate") = True Then
                state.BaudRateIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Data Bits") = True Then
                state.DataBitsIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Parity") = True Then
                state.ParityIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Stop Bits") = True Then
                state.StopBitsIndex = State.ColumnIndex
            End If
            ' This retries header is separate from the prefixed "Max Retries" header further down,
            ' which has its own field.
            If String.Equals(State.ColumnString, "Number Of Retries") = True Then
                state.NumberOfRetriesIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Number Of Bad Messages To Offline") = True Then
                state.NumberOfBadMessagesToOfflineIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Offline On Error") = True Then
                state.OfflineOnErrorIndex = State.ColumnIndex
            End If
            ' These offline headers need a capital "To", as in "Number Of Bad Messages To Offline"
            ' and "Check To Return To Online Rate". A file that writes "to" in lower case leaves
            ' these indexes as the caller set them.
            If String.Equals(State.ColumnString, "Check To Return To Online Rate") = True Then
                state.CheckToReturnToOnlineRateIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "AB Logix Processor Type") = True Then
                state.ABLogixProcessorTypeIndex = State.ColumnIndex
            End If
            'This statement has a typo in it and we could update this code to just have the properly spelled one but we need to keep the typo to allow old projects to open
            If String.Equals(State.ColumnString, "AB Classic Process Type") = True Or String.Equals(State.ColumnString, "AB Classic Processor Type") = True Then
                ' When both spellings are present, the later column wins, because both assign
                ' unconditionally. This differs from the output format and Avro pairs, where one
                ' spelling always has priority.
                state.ABClassicProcessorTypeIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Siemens Processor Type") = True Then
                state.SiemensProcessorTypeIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Siemens Link Type") = True Then
                state.SiemensLinkTypeIndex = State.ColumnIndex
            End If

            ' "Slot" is matched exactly, so "Siemens Slot", "Failover Slot" and "Failover Siemens
            ' Slot" never overwrite this index.
            If String.Equals(State.ColumnString, "Backplane") = True Then
                ' Backplane and Slot pair with "Failover Backplane" and "Failover Slot" further
                ' down. A file that carries only the primary pair leaves the Failover indexes at
                ' whatever values the caller gave them.
                state.BackplaneIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Slot") = True Then
                state.SlotIndex = State.ColumnIndex
            End If
            ' The rack and slot headers that carry a prefix are a separate pair from the bare
            ' "Backplane" and "Slot" columns. Each of them has its own "Failover " form near the
            ' end of the scan.
            If String.Equals(State.ColumnString, "Siemens Rack") = True Then
                state.SiemensRackIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Siemens Slot") = True Then
                state.SiemensSlotIndex = State.ColumnIndex
            End If

            If String.Equals(State.ColumnString, "Simulate") = True Then
                state.SimulateIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Gateway") = True Then
                state.GatewayIndex = State.ColumnIndex
            End If
            ' The header says "AB Classic Driver", but the field is ABDriverIndex, without
            ' "Classic".
            If String.Equals(State.ColumnString, "AB Classic Driver") = True Then
                state.ABDriverIndex = State.ColumnIndex
            End If

            ' "Transaction Timeout" is distinct from "Kafka Transaction Timeout Ms", and "Timeout"
            ' further down is distinct from both.
            If String.Equals(State.ColumnString, "Transaction Timeout") = True Then
                state.TransactionTimeoutIndex = State.ColumnIndex
            End If
            ' Separate from "DB Connect Timeout", which uses "Connect" rather than "Connection"
            ' and fills its own field.
            If String.Equals(State.ColumnString, "Connection Timeout") = True Then
                state.ConnectionTimeoutIndex = State.ColumnIndex
            End If
            ' The two protocol-specific port headers are kept apart from "TCP Port Number". A file
            ' may carry all three, and each column's position is recorded on its own.
            If String.Equals(State.ColumnString, "AB CSP TCP Port Number") = True Then
                state.AB_CSP_TCPPortNumberIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "AB EIP TCP Port Number") = True Then
                state.AB_EIP_TCPPortNumberIndex = State.ColumnIndex
            End If
            ' Only the bare "SSL" header matches. "DB Enable SSL" and the Kafka SSL headers have
            ' their own fields.
            If String.Equals(State.ColumnString, "SSL") = True Then
                state.SSLIndex = State.ColumnIndex
            End If
            ' Separate from the other version headers, such as "SpB Version", "SNMP Version",
            ' "oBIX Version" and both spellings of the MQTT protocol version, each of which has
            ' its own field.
            If String.Equals(State.ColumnString, "TLS Version") = True Then
                state.TLSVersionIndex = State.ColumnIndex
            End If
            ' Spelling is exact: "UserName" with a capital N is this column, while "OPCUA
            ' Username", "DB User Name" and "Kafka SASL Username" each go to a different field.
            If String.Equals(State.ColumnString, "UserName") = True Then
                state.UserNameIndex = State.ColumnIndex
            End If
            ' Only the bare header lands here. "Failover Password", "DB Password", "OPCUA
            ' Password" and the SASL and key password headers each fill another field.
            If String.Equals(State.ColumnString, "Password") = True Then
                state.PasswordIndex = State.ColumnIndex
            End If
            ' Separate from "OPCUA Max Keep Alive Time", and also from "Kafka Socket Keepalive
            ' Enable", which writes keepalive as one word.
            If String.Equals(State.ColumnString, "Keep Alive Time") = True Then
                state.KeepAliveTimeIndex = State.ColumnIndex
            End If
            ' Separate from "OPCUA Session Timeout" and from the bare "Interval". The shared word
            ' "Interval" never links them, because each test compares the whole string.
            If String.Equals(State.ColumnString, "Session Expiry Interval") = True Then
                state.SessionExpiryIntervalIndex = State.ColumnIndex
            End If
            ' Separate from "DB Reconnect Time", "OPCUA Reconnect Delay" and "OPCUA Reconnect
            ' Timeout", each of which has its own field.
            If String.Equals(State.ColumnString, "Reconnect Time") = True Then
                state.ReconnectTimeIndex = State.ColumnIndex
            End If
            ' The two MQTT buffering limits are a timeout and a message count. They are
            ' independent of "Comm Buffering", which belongs to the Comm group.
            If String.Equals(State.ColumnString, "MQTT Buffer Timeout") = True Then
                state.MQTTBufferTimeoutIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "MQTT Max Buffer Messages") = True Then
                state.MQTTMaxBufferMessagesIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Retain Messages") = True Then
                state.RetainMessagesIndex = State.ColumnIndex
            End If

            ' The Kafka settings come as a primary set and a "Kafka Failover" set with matching
            ' suffixes. A missing failover column leaves its own index untouched and does not
            ' borrow the primary position here.
            If String.Equals(State.ColumnString, "Kafka Bootstrap Servers") = True Then
                state.Kafka_BootstrapServersIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka Security Protocol") = True Then
                state.Kafka_SecurityProtocolIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka SASL Mechanism") = True Then
                state.Kafka_SaslMechanismIndex = State.ColumnIndex
            End If
            ' The SASL name header spells "Username" with a lower-case n, like "OPCUA Username".
            ' This is unlike "UserName" and "Failover UserName", which use a capital N.
            If String.Equals(State.ColumnString, "Kafka SASL Username") = True Then
                state.Kafka_SaslUsernameIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka SASL Password") = True Then
                state.Kafka_SaslPasswordIndex = State.ColumnIndex
            End If

            ' The CA, the certificate and the key each come as a Location header and a Pem header,
            ' six fields in all. A file may supply a path, inline text, or both for each one.
            If String.Equals(State.ColumnString, "Kafka SSL CA Location") = True Then
                state.Kafka_SslCaLocationIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka SSL CA Pem") = True Then
                state.Kafka_SslCaPemIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka SSL Certificate Location") = True Then
                state.Kafka_SslCertificateLocationIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka SSL Certificate Pem") = True Then
                state.Kafka_SslCertificatePemIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka SSL Key Location") = True Then
                state.Kafka_SslKeyLocationIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka SSL Key Password") = True Then
                state.Kafka_SslKeyPasswordIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka SSL Key Pem") = True Then
                state.Kafka_SslKeyPemIndex = State.ColumnIndex
            End If
            ' The keystore headers are separate from the key headers above. "Kafka SSL Key
            ' Location" and "Kafka SSL Keystore Location" differ right after "Key", so neither
            ' matches the other.
            If String.Equals(State.ColumnString, "Kafka SSL Keystore Location") = True Then
                state.Kafka_SslKeystoreLocationIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka SSL Keystore Password") = True Then
                state.Kafka_SslKeystorePasswordIndex = State.ColumnIndex
            End If
            ' The producer tuning headers, from here down to "Kafka Transaction Timeout Ms", have
            ' no "Kafka Failover " twin in this scan.
            If String.Equals(State.ColumnString, "Kafka Acks") = True Then
                state.Kafka_AcksIndex = State.ColumnIndex
            End If
            ' The two batching limits, a message count and a size, are separate headers. Both are
            ' also apart from "Batched Messages", which has no "Kafka " requirement.
            If String.Equals(State.ColumnString, "Kafka Batch Num Messages") = True Then
                state.Kafka_BatchNumMessagesIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka Batch Size") = True Then
                state.Kafka_BatchSizeIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka Client Id") = True Then
                state.Kafka_ClientIdIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka Compression Type") = True Then
                state.Kafka_CompressionTypeIndex = State.ColumnIndex
            End If
            ' The "Ms" suffix is part of the header text. "Kafka Linger" without it matches
            ' nothing.
            If String.Equals(State.ColumnString, "Kafka Linger Ms") = True Then
                state.Kafka_LingerMsIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka Max In Flight") = True Then
                state.Kafka_MaxInFlightIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka Message Max Bytes") = True Then
                state.Kafka_MessageMaxBytesIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka Message Timeout Ms") = True Then
                state.Kafka_MessageTimeoutMsIndex = State.ColumnIndex
            End If
            ' The two queue buffering headers differ only in their last word, Kbytes against
            ' Messages. The lower-case b in "Kbytes" must match exactly.
            If String.Equals(State.ColumnString, "Kafka Queue Buffering Max Kbytes") = True Then
                state.Kafka_QueueBufferingMaxKbytesIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka Queue Buffering Max Messages") = True Then
                state.Kafka_QueueBufferingMaxMessagesIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka Request Timeout Ms") = True Then
                state.Kafka_RequestTimeoutMsIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka Socket Connection Setup Timeout Ms") = True Then
                state.Kafka_SocketConnectionSetupTimeoutMsIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka Socket Keepalive Enable") = True Then
                state.Kafka_SocketKeepaliveEnableIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka Socket Timeout Ms") = True Then
                state.Kafka_SocketTimeoutMsIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka Transaction Timeout Ms") = True Then
                state.Kafka_TransactionTimeoutMsIndex = State.ColumnIndex
            End If

            ' The failover headers put "Failover" after "Kafka", which is the reverse of the
            ' "Failover ..." order used for the general and Azure headers.
            If String.Equals(State.ColumnString, "Kafka Failover Bootstrap Servers") = True Then
                state.Kafka_Failover_BootstrapServersIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka Failover Security Protocol") = True Then
                state.Kafka_Failover_SecurityProtocolIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka Failover SASL Mechanism") = True Then
                state.Kafka_Failover_SaslMechanismIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka Failover SASL Username") = True Then
                state.Kafka_Failover_SaslUsernameIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka Failover SASL Password") = True Then
                state.Kafka_Failover_SaslPasswordIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka Failover SSL CA Location") = True Then
                state.Kafka_Failover_SslCaLocationIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka Failover SSL CA Pem") = True Then
                state.Kafka_Failover_SslCaPemIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka Failover SSL Certificate Location") = True Then
                state.Kafka_Failover_SslCertificateLocationIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka Failover SSL Certificate Pem") = True Then
                state.Kafka_Failover_SslCertificatePemIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka Failover SSL Key Location") = True Then
                state.Kafka_Failover_SslKeyLocationIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka Failover SSL Key Password") = True Then
                state.Kafka_Failover_SslKeyPasswordIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka Failover SSL Key Pem") = True Then
                state.Kafka_Failover_SslKeyPemIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka Failover SSL Keystore Location") = True Then
                state.Kafka_Failover_SslKeystoreLocationIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka Failover SSL Keystore Password") = True Then
                state.Kafka_Failover_SslKeystorePasswordIndex = State.ColumnIndex
            End If

            ' These topic and schema registry headers have a failover counterpart only for the
            ' URL, username and API key.
            If String.Equals(State.ColumnString, "Kafka Automatically Create Topics") = True Then
                state.Kafka_AutomaticallyCreateTopicsIndex = State.ColumnIndex
            End If
            ' The two topic creation sizes are independent columns. "Number Partitions" has no
            ' "Of", unlike "Number Of Retries", and adding one would stop the match.
            If String.Equals(State.ColumnString, "Kafka Replication Factor") = True Then
                state.Kafka_ReplicationFactorIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka Number Partitions") = True Then
                state.Kafka_NumberPartitionsIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka Enable Schema Registry") = True Then
                state.Kafka_EnableSchemaRegistryIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka Schema Registry Url") = True Then
                state.Kafka_SchemaRegistryUrlIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka Schema Registry Username") = True Then
                state.Kafka_SchemaRegistryUsernameIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka Schema Registry Api Key") = True Then
                state.Kafka_SchemaRegistryApiKeyIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka Failover Schema Registry Url") = True Then
                state.Kafka_Failover_SchemaRegistryUrlIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka Failover Schema Registry Username") = True Then
                state.Kafka_Failover_SchemaRegistryUsernameIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Kafka Failover Schema Registry Api Key") = True Then
                state.Kafka_Failover_SchemaRegistryApiKeyIndex = State.ColumnIndex
            End If
            ' The subject name header has no failover twin. It is also distinct from "Azure Schema
            ' Group" and "Azure Schema GUID".
            If String.Equals(State.ColumnString, "Kafka Schema Subject Name") = True Then
                state.Kafka_SchemaSubjectNameIndex = State.ColumnIndex
            End If
            ' The unprefixed header is assigned unconditionally, while the "Kafka " spelling only
            ' fills the index when it is still negative. So the unprefixed one takes the index
            ' whatever the column order. Example: "Kafka Output Format" at 3 and "Output Format"
            ' at 7 give 7, and "Output Format" at 3 with "Kafka Output Format" at 7 keep 3. With
            ' two prefixed columns and no unprefixed one, the first is kept, the opposite of the
            ' last-wins rule used everywhere else.
            If String.Equals(State.ColumnString, "Output Format") = True Then
                state.OutputFormatIndex = State.ColumnIndex
            ElseIf String.Equals(State.ColumnString, "Kafka Output Format") = True Then
                If state.OutputFormatIndex < 0 Then 'do this to prioritize the new column name in front of the older for cases where both may occur in the same csv
                    state.OutputFormatIndex = State.ColumnIndex
                End If
            End If
            ' Same priority rule as the output format pair above. It only works if AvroSchemaIndex
            ' is negative before the scan. If it started at 0, the "Kafka Avro Schema" column
            ' would never be used, and column 0 would stand in for it.
            If String.Equals(State.ColumnString, "Avro Schema") = True Then
                state.AvroSchemaIndex = State.ColumnIndex
            ElseIf String.Equals(State.ColumnString, "Kafka Avro Schema") = True Then
                If state.AvroSchemaIndex < 0 Then
                    ' Example: with AvroSchemaIndex preset to -1 and only "Kafka Avro Schema" at
                    ' position 5, this branch stores 5. A second "Kafka Avro Schema" at 9 finds 5
                    ' already there and leaves it.
                    state.AvroSchemaIndex = State.ColumnIndex
                End If
            End If
            ' Matching is exact, so "Avro Schema Map" never overwrites the plain schema index, and
            ' the reverse holds too. The unprefixed spelling wins over the "Kafka " one in either
            ' order, as with the schema pair above.
            If String.Equals(State.ColumnString, "Avro Schema Map") = True Then
                state.AvroSchemaMapIndex = State.ColumnIndex
            ElseIf String.Equals(State.ColumnString, "Kafka Avro Schema Map") = True Then
                If state.AvroSchemaMapIndex < 0 Then
                    state.AvroSchemaMapIndex = State.ColumnIndex
                End If
            End If
            ' Same priority rule again. The unprefixed spelling always takes the index, and the
            ' prefixed one only fills an index that is still negative.
            If String.Equals(State.ColumnString, "Batched Messages") = True Then
                state.BatchedMessagesIndex = State.ColumnIndex
            ElseIf String.Equals(State.ColumnString, "Kafka Batched Messages") = True Then
                If state.BatchedMessagesIndex < 0 Then
                    state.BatchedMessagesIndex = State.ColumnIndex
                End If
            End If

            ' This header has no unprefixed alias, unlike the output format, Avro and batching
            ' headers above it.
            If String.Equals(State.ColumnString, "Kafka Force Avro Binary") = True Then
                state.Kafka_ForceAvroBinaryIndex = State.ColumnIndex
            End If
            ' This is a limit on tags per publish, kept apart from the Publish_ group below. The
            ' header does not start with "Publish".
            If String.Equals(State.ColumnString, "Max Tags Per Publish") = True Then
                state.MaxTagsPerPublishIndex = State.ColumnIndex
            End If

            ' "Schema Type" carries no prefix and is a different column from the Avro schema
            ' headers.
            If String.Equals(State.ColumnString, "Azure Type") = True Then
                state.Azure_TypeIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Schema Type") = True Then
                state.Schema_TypeIndex = State.ColumnIndex
            End If

            If String.Equals(State.ColumnString, "Azure Event Hub Host") = True Then
                state.AzureEventHubHostIndex = State.ColumnIndex
            End If
            ' The Azure identity headers spell "Id" with a lower-case d, while "Azure Schema GUID"
            ' and "Azure IoT Device ID" use upper case. A header written "Azure Client ID" matches
            ' nothing in this scan.
            If String.Equals(State.ColumnString, "Azure Tenant Id") = True Then
                state.AzureTenantIdIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Azure Client Id") = True Then
                state.AzureClientIdIndex = State.ColumnIndex
            End If
            ' Separate from the bare "Secret Key" header further down, and from "Failover Azure
            ' Client Secret".
            If String.Equals(State.ColumnString, "Azure Client Secret") = True Then
                state.AzureClientSecretIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Azure Schema Group") = True Then
                state.AzureSchemaGroupIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Azure Schema GUID") = True Then
                state.AzureSchemaGUIDIndex = State.ColumnIndex
            End If

            ' The Azure IoT headers are exact strings; "Azure IoT Hub URL" needs "URL" in upper
            ' case.
            If String.Equals(State.ColumnString, "Azure IoT Device ID") = True Then
                state.AzureIoTDeviceIDIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Azure IoT Connection String") = True Then
                state.AzureIoTConnectionStringIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Azure IoT Hub URL") = True Then
                state.AzureIoTHubURLIndex = State.ColumnIndex
            End If
            ' The partition key header carries no "IoT", even though it sits among the IoT
            ' headers. "Azure IoT Partition Key" matches nothing.
            If String.Equals(State.ColumnString, "Azure Partition Key") = True Then
                state.AzurePartitionKeyIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Azure IoT Transport") = True Then
                state.AzureIoTTransportIndex = State.ColumnIndex
            End If
            ' The certificate paths here are the general ones. The OPCUA and server certificate
            ' headers below use separate fields.
            If String.Equals(State.ColumnString, "Create Certificate") = True Then
                state.CreateCertificateIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Certificate File Path") = True Then
                state.CertificateFilePathIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Private Key File Path") = True Then
                state.PrivateKeyFilePathIndex = State.ColumnIndex
            End If
            ' Three PFX certificate paths exist: this one, the "Server " one and the "OPCUA " one.
            ' Each also has a "Failover " form, which makes six separate exact headers.
            If String.Equals(State.ColumnString, "PFX Certificate File Path") = True Then
                state.PFXCertificateFilePathIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "PFX Certificate Password") = True Then
                state.PFXCertificatePasswordIndex = State.ColumnIndex
            End If
            ' There is a server certificate path and a server PFX path, but no server private key
            ' path header in this scan.
            If String.Equals(State.ColumnString, "Server Certificate File Path") = True Then
                state.ServerCertificateFilePathIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Server PFX Certificate File Path") = True Then
                state.ServerPFXCertificateFilePathIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Server PFX Certificate Password") = True Then
                state.ServerPFXCertificatePasswordIndex = State.ColumnIndex
            End If

            ' This header is written with a space, "End Point", while the OPC UA header is "OPCUA
            ' EndPoint" with none. A file that uses the other spacing leaves the index unset.
            If String.Equals(State.ColumnString, "IoT End Point") = True Then
                state.IoTEndPointIndex = State.ColumnIndex
            End If
            ' The broker port, "MQTT Port", "TCP Port Number" and the database port headers are
            ' all separate fields. The broker port and the MQTT port each have a "Failover " form.
            If String.Equals(State.ColumnString, "AWS Broker Port") = True Then
                state.AWSBrokerPortIndex = State.ColumnIndex
            End If
            ' "MQTT Port" is separate from "TCP Port Number" and from "AWS Broker Port".
            If String.Equals(State.ColumnString, "MQTT Port") = True Then
                state.MQTTPortIndex = State.ColumnIndex
            End If
            ' This header has a "Failover RTS Enable" counterpart, unlike "Disable Nagle" and the
            ' two write options just below.
            If String.Equals(State.ColumnString, "RTS Enable") = True Then
                state.RTSEnableIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Disable Nagle") = True Then
                state.DisableNagleIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Enable Single Write") = True Then
                state.EnableSingleWriteIndex = State.ColumnIndex
            End If
            ' There is no bare "Multiple Write" header, unlike the single write pair.
            If String.Equals(State.ColumnString, "Enable Multiple Write") = True Then
                state.EnableMultipleWriteIndex = State.ColumnIndex
            End If
            ' Only the bare "Timeout" header lands here; every prefixed timeout header has its own
            ' field.
            If String.Equals(State.ColumnString, "Timeout") = True Then
                state.TimeoutIndex = State.ColumnIndex
            End If
            ' The OPC UA server, endpoint and use-security headers each have a "Failover OPCUA "
            ' form further down. The domain name override below has none.
            If String.Equals(State.ColumnString, "OPCUA Server") = True Then
                state.OPCUAServerIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "OPCUA EndPoint") = True Then
                state.OPCUAEndPointIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "OPCUA Use Security") = True Then
                state.OPCUAUseSecurityIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "OPCUA DomainName Security Override") = True Then
                state.OPCUADomainNameSecurityOverrideIndex = State.ColumnIndex
            End If
            ' The header carries the OPCUA prefix but the field does not. Search for
            ' AllowInvalidCertificateIndex when tracing this setting.
            If String.Equals(State.ColumnString, "OPCUA Allow Invalid Certificate") = True Then
                state.AllowInvalidCertificateIndex = State.ColumnIndex
            End If

            ' Of the three MTConnect headers, only the live data URL has a failover form. Both
            ' forms spell "Url" in mixed case.
            If String.Equals(State.ColumnString, "MTConnect Enable") = True Then
                state.MTConnect_EnableIndex = State.ColumnIndex
            End If
            ' Separate from the bare "Add Tags Automatically" header near the SpB group.
            If String.Equals(State.ColumnString, "MTConnect Add Tags Automatically") = True Then
                state.MTConnect_AddTagsAutomaticallyIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "MTConnect Live Data Url") = True Then
                state.MTConnect_LiveDataUrlIndex = State.ColumnIndex
            End If
            ' "Interval" matches only the bare header, so "Publish Interval" and the validation
            ' interval stay separate.
            If String.Equals(State.ColumnString, "Interval") = True Then
                state.IntervalIndex = State.ColumnIndex
            End If

            If String.Equals(State.ColumnString, "DB Provider") = True Then
                state.DBProviderIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "DB Server Name") = True Then
                state.DBServerNameIndex = State.ColumnIndex
            End If
            ' The three server name headers go to three fields: the plain one, the "Use Tag Value
            ' For" one and the "Tag For" one. The three database name headers further down follow
            ' the same layout.
            If String.Equals(State.ColumnString, "Use Tag Value For DB Server Name") = True Then
                state.UseTagValueForDBServerNameIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Tag For DB Server Name") = True Then
                state.TagForDBServerNameIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "DB Enable SSL") = True Then
                state.DBEnableSSLIndex = State.ColumnIndex
            End If
            ' The DB SSL certificate and key headers have no "File Path" ending, and they never
            ' match the general certificate headers.
            If String.Equals(State.ColumnString, "DB SSL Certificate") = True Then
                state.DBSSLCertificateIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "DB SSL Key") = True Then
                state.DBSSLKeyIndex = State.ColumnIndex
            End If

            ' This SSL mode header starts with an upper-case M, while the port header a few checks
            ' below needs a lower-case first letter. A file that fills both columns therefore has
            ' to use both capitalisations.
            If String.Equals(State.ColumnString, "MySQL SSL Mode") = True Then
                state.MySQLSSLModeIndex = State.ColumnIndex
            End If

            ' Each database port header names its engine and fills its own field. None of them is
            ' also stored in TCPPortNumberIndex.
            If String.Equals(State.ColumnString, "Cassandra Port") = True Then
                state.CassandraPortIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "PostgreSQL Port") = True Then
                state.PostgreSQLPortIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "SQL Server Port") = True Then
                state.SQLServerPortIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Oracle Port") = True Then
                state.OraclePortIndex = State.ColumnIndex
            End If
            ' The header must be "mySQL Port" with a lower-case m. A file that says "MySQL Port"
            ' leaves this index unset, because the comparison is case-sensitive.
            If String.Equals(State.ColumnString, "mySQL Port") = True Then
                state.mySQLPortIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "MariaDB Port") = True Then
                state.MariaDBPortIndex = State.ColumnIndex
            End If
            ' The TNS names file switch and the folder path are separate headers, told apart by
            ' File against Folder.
            If String.Equals(State.ColumnString, "Oracle Use TNS Names File") = True Then
                state.OracleUseTNSNamesFileIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Oracle TNS Names Folder") = True Then
                state.OracleTNSNamesFolderIndex = State.ColumnIndex
            End If
            ' "Database Name" is distinct from "Tag For Database Name" and from the Snowflake
            ' database header.
            If String.Equals(State.ColumnString, "Database Name") = True Then
                state.DatabaseNameIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Use Tag Value For Database Name") = True Then
                state.UseTagValueForDatabaseNameIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Tag For Database Name") = True Then
                state.TagForDatabaseNameIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Use WinNT Authentication") = True Then
                state.UseWinNTAuthenticationIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "DB User Name") = True Then
                state.DBUserNameIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "DB Password") = True Then
                state.DBPasswordIndex = State.ColumnIndex
            End If
            ' Separate from "Server Certificate File Path". The whole-string test keeps the shared
            ' words from linking the two.
            If String.Equals(State.ColumnString, "Trust Server Certificate") = True Then
                state.TrustServerCertificateIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "DB Connect Timeout") = True Then
                state.DBConnectTimeoutIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "DB Reconnect Time") = True Then
                state.DBReconnectTimeIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "DB Timeout") = True Then
                state.DBTimeoutIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Disable Writing Null Values") = True Then
                state.DisableWritingNullValuesIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Allow Writes") = True Then
                state.AllowWritesIndex = State.ColumnIndex
            End If
            'This statement has a typo in it and we could update this code to just have the properly spelled one but we need to keep the typo to allow old projects to open
            If String.Equals(State.ColumnString, "MQTT Protcol Version") = True Or String.Equals(State.ColumnString, "MQTT Protocol Version") = True Then
                ' The field keeps the misspelled name. Both header spellings write to it, and the
                ' later column wins.
                state.MQTTProtcolVersionIndex = State.ColumnIndex
            End If

            ' Only "Client ID" with upper-case ID matches. "Kafka Client Id" and "Azure Client Id"
            ' go elsewhere.
            If String.Equals(State.ColumnString, "Client ID") = True Then
                state.ClientIDIndex = State.ColumnIndex
            End If

            ' This header spells "Endpoint" with a lower-case p, while "OPCUA EndPoint" uses an
            ' upper-case P. Each header must appear exactly as written.
            If String.Equals(State.ColumnString, "OPCUA Disable Endpoint Validation") = True Then
                state.OPCUADisableEndpointValidationIndex = State.ColumnIndex
            End If

            ' "OPCUA Use Username" is the on/off column, and "OPCUA Username", two checks below,
            ' is the name itself.
            If String.Equals(State.ColumnString, "OPCUA Use Username") = True Then
                state.OPCUAUseUsernameIndex = State.ColumnIndex
            End If
            ' This header has a "Failover OPCUA " form, as do the use-username, username and
            ' password headers and the PFX path and password headers.
            If String.Equals(State.ColumnString, "OPCUA Authentication Type") = True Then
                state.OPCUAAuthenticationTypeIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "OPCUA Username") = True Then
                state.OPCUAUsernameIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "OPCUA Password") = True Then
                state.OPCUAPasswordIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "OPCUA PFX Certificate File Path") = True Then
                state.OPCUAPFXCertificateFilePathIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "OPCUA PFX Certificate Password") = True Then
                state.OPCUAPFXCertificatePasswordIndex = State.ColumnIndex
            End If
            ' Separate from "OPCUA Watchdog Cycle Time". The two watchdog headers differ after
            ' "Watchdog" and go to separate fields.
            If String.Equals(State.ColumnString, "OPCUA Watchdog Timeout") = True Then
                state.OPCUAWatchdogTimeoutIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "OPCUA Session Timeout") = True Then
                state.OPCUASessionTimeoutIndex = State.ColumnIndex
            End If
            ' The OPC UA timing headers, from the watchdog timeout down to the default namespace
            ' index, have no "Failover " forms in this scan.
            If String.Equals(State.ColumnString, "OPCUA Operation Timeout") = True Then
                state.OPCUAOperationTimeoutIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "OPCUA Publish Timeout") = True Then
                state.OPCUAPublishTimeoutIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "OPCUA Secure Channel Timeout") = True Then
                state.OPCUASecureChannelTimeoutIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "OPCUA Max Keep Alive Time") = True Then
                state.OPCUAMaxKeepAliveTimeIndex = State.ColumnIndex
            End If
            ' Separate from the two BACnet lifetime headers at the end of the scan.
            If String.Equals(State.ColumnString, "OPCUA Lifetime") = True Then
                state.OPCUALifetimeIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "OPCUA Max Notifications Per Publish") = True Then
                state.OPCUAMaxNotificationsPerPublishIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "OPCUA Priority") = True Then
                state.OPCUAPriorityIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "OPCUA Watchdog Cycle Time") = True Then
                state.OPCUAWatchdogCycleTimeIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "OPCUA Reconnect Delay") = True Then
                state.OPCUAReconnectDelayIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "OPCUA Reconnect Timeout") = True Then
                state.OPCUAReconnectTimeoutIndex = State.ColumnIndex
            End If
            ' The field name ends in "IndexIndex" because the setting's own name ends in "Index".
            If String.Equals(State.ColumnString, "OPCUA Default Namespace Index") = True Then
                state.OPCUADefaultNamespaceIndexIndex = State.ColumnIndex
            End If
            ' "Modbus Type" does not match "Modbus Ethernet Type", which has its own field above.
            If String.Equals(State.ColumnString, "Modbus Type") = True Then
                state.ModbusTypeIndex = State.ColumnIndex
            End If
            ' Separate from "IP Address" and "BACnet Local Address". Only this exact header fills
            ' the slave address field.
            If String.Equals(State.ColumnString, "Modbus Slave Device Address") = True Then
                state.ModbusSlaveDeviceAddressIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Modbus Delay Between Packets") = True Then
                state.ModbusDelayBetweenPacketsIndex = State.ColumnIndex
            End If
            ' "Write Latest Value Only" is distinct from "Publish Latest Value Only" below.
            If String.Equals(State.ColumnString, "Write Latest Value Only") = True Then
                state.WriteLatestValueOnlyIndex = State.ColumnIndex
            End If
            ' "Single Write" is distinct from "Enable Single Write" above.
            If String.Equals(State.ColumnString, "Single Write") = True Then
                state.SingleWriteIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Read After Write") = True Then
                state.ReadAfterWriteIndex = State.ColumnIndex
            End If
            ' The three "Publish SpB ... ID Filter" headers are separate from "SpB Filter Groups",
            ' "SpB Filter Edge Nodes" and "SpB Filter Devices" further down. The word order
            ' differs, so neither set matches the other.
            If String.Equals(State.ColumnString, "Publish SpB Group ID Filter") = True Then
                state.Publish_SpB_Group_ID_FilterIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Publish SpB Edge Node ID Filter") = True Then
                state.Publish_SpB_Edge_Node_ID_FilterIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Publish SpB Device ID Filter") = True Then
                state.Publish_SpB_Device_ID_FilterIndex = State.ColumnIndex
            End If
            ' "Publish Selected Tags" and "Tags To Publish" fill two fields. Nothing in this scan
            ' requires one of them when the other appears.
            If String.Equals(State.ColumnString, "Publish Selected Tags") = True Then
                state.Publish_Selected_TagsIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Tags To Publish") = True Then
                state.Tags_To_PublishIndex = State.ColumnIndex
            End If
            ' Separate from "Publish Payload Id Name", which has "Id" before "Name".
            If String.Equals(State.ColumnString, "Publish Payload Name") = True Then
                state.Publish_Payload_NameIndex = State.ColumnIndex
            End If
            ' "Publish Include Payload Timestamp", its "In Each Value" variant and the plain
            ' "Publish Include Timestamp" further down are three separate fields.
            If String.Equals(State.ColumnString, "Publish Include Payload Timestamp") = True Then
                state.Publish_Include_Payload_TimestampIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Publish Include Payload Timestamp In Each Value") = True Then
                state.Publish_Include_Payload_Timestamp_In_Each_ValueIndex = State.ColumnIndex
            End If
            ' The payload timestamp Id, Type and Format headers run parallel to the per-value
            ' "Publish Timestamp" Id, Type and Format headers further down. The word "Payload" is
            ' what separates each pair.
            If String.Equals(State.ColumnString, "Publish Payload Timestamp Id") = True Then
                state.Publish_Payload_Timestamp_IdIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Publish Payload Timestamp Type") = True Then
                state.Publish_Payload_Timestamp_TypeIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Publish Payload Timestamp Format") = True Then
                state.Publish_Payload_Timestamp_FormatIndex = State.ColumnIndex
            End If
            ' Three near-identical headers are kept apart only by exact matching: "Publish Include
            ' Payload Id", "Publish Payload Id Name" and "Publish Payload Id".
            If String.Equals(State.ColumnString, "Publish Include Payload Id") = True Then
                state.Publish_Include_Payload_IdIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Publish Payload Id Name") = True Then
                state.Publish_Payload_Id_NameIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Publish Payload Id") = True Then
                state.Publish_Payload_IdIndex = State.ColumnIndex
            End If

            ' "Publish Values Id" and "Publish Value Id" two checks below differ only by the final
            ' s, and they fill different fields.
            If String.Equals(State.ColumnString, "Publish Values Id") = True Then
                state.Publish_Values_IdIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Publish Tag Id") = True Then
                state.Publish_Tag_IdIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Publish Value Id") = True Then
                state.Publish_Value_IdIndex = State.ColumnIndex
            End If
            ' The quality pair is a switch header and an id header. Each is matched on its own, so
            ' either one may appear without the other.
            If String.Equals(State.ColumnString, "Publish Include Quality") = True Then
                state.Publish_Include_QualityIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Publish Quality Id") = True Then
                state.Publish_Quality_IdIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Publish Include Timestamp") = True Then
                state.Publish_Include_TimestampIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Publish Timestamp Id") = True Then
                state.Publish_Timestamp_IdIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Publish Timestamp Type") = True Then
                state.Publish_Timestamp_TypeIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Publish Timestamp Format") = True Then
                state.Publish_Timestamp_FormatIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Publish Interval") = True Then
                state.Publish_IntervalIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Publish On Startup") = True Then
                state.Publish_On_StartupIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Publish Latest Value Only") = True Then
                state.Publish_Latest_Value_OnlyIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Publish Boolean As Number") = True Then
                state.Publish_Boolean_As_NumberIndex = State.ColumnIndex
            End If
            ' "Value When Bad" is the tail of this header, yet it never claims this column,
            ' because the test compares whole strings. The "Type" variant just below is also kept
            ' apart in the same way.
            If String.Equals(State.ColumnString, "Override Value When Bad") = True Then
                state.Override_Value_When_BadIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Override Value When Bad Type") = True Then
                state.Override_Value_When_Bad_TypeIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Override Value Hold Time") = True Then
                state.Override_Value_Hold_TimeIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Value When Bad") = True Then
                state.Value_When_BadIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Publish All Tags As One Topic") = True Then
                state.Publish_All_Tags_As_One_TopicIndex = State.ColumnIndex
            End If
            ' Only upper-case "ID" is accepted here, while the include-topic check just below
            ' accepts both "Id" and "ID".
            If String.Equals(State.ColumnString, "Publish Topic ID") = True Then
                state.Publish_Topic_IDIndex = State.ColumnIndex
            End If
            ' Both spellings write the same index, so the later column wins when both are present.
            If String.Equals(State.ColumnString, "Publish Include Topic Id") = True Or String.Equals(State.ColumnString, "Publish Include Topic ID") = True Then
                ' Or evaluates both comparisons for every header, because it does not
                ' short-circuit. String.Equals has no side effects, so this costs only one extra
                ' comparison.
                state.Publish_Include_Topic_IdIndex = State.ColumnIndex
            End If
            ' "Include All Tags Each Publish", "Include Tags For Period" and "Include Tags Time"
            ' are three independent fields, and none of them starts with "Publish".
            If String.Equals(State.ColumnString, "Include All Tags Each Publish") = True Then
                state.Include_All_Tags_Each_PublishIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Include Tags For Period") = True Then
                state.Include_Tags_For_PeriodIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Include Tags Time") = True Then
                state.Include_Tags_TimeIndex = State.ColumnIndex
            End If
            ' Separate from "Publish Payload Timestamp Type", "Publish Timestamp Type" and
            ' "Publish Digital Trigger Type", which all end in "Type".
            If String.Equals(State.ColumnString, "Publish Type") = True Then
                state.Publish_TypeIndex = State.ColumnIndex
            End If

            If String.Equals(State.ColumnString, "Publish Trigger Tag") = True Then
                state.Publish_Trigger_TagIndex = State.ColumnIndex
            End If

            ' Separate from "Publish Trigger Tag" above. Only "Tag" against "Type" distinguishes
            ' the two trigger headers.
            If String.Equals(State.ColumnString, "Publish Digital Trigger Type") = True Then
                state.Publish_Digital_Trigger_TypeIndex = State.ColumnIndex
            End If


            ' Both capitalisations are accepted, and the later column wins.
            If String.Equals(State.ColumnString, "Publish Time of Day") = True Or String.Equals(State.ColumnString, "Publish Time Of Day") = True Then
                state.Publish_Time_of_DayIndex = State.ColumnIndex
            End If
            ' The header needs a lower-case "and".
            If String.Equals(State.ColumnString, "Enable Store and Forward") = True Then
                state.EnableStoreAndForwardIndex = State.ColumnIndex
            End If
            ' Capital letters on "In", "First" and "Out" are all required.
            If String.Equals(State.ColumnString, "Last In First Out") = True Then
                state.LastInFirstOutIndex = State.ColumnIndex
            End If
            ' Separate from "Monitor Failover State" and from the two "Force Failover" headers
            ' near the end. All of them are independent columns.
            If String.Equals(State.ColumnString, "Enable Failover") = True Then
                state.EnableFailoverIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover IP Address") = True Then
                state.Failover_IPAddressIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover TCP Port Number") = True Then
                state.Failover_TCPPortNumberIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover Serial Port Number") = True Then
                state.Failover_SerialPortNumberIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover Serial Port Name") = True Then
                state.Failover_SerialPortNameIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover Baud Rate") = True Then
                state.Failover_BaudRateIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover Data Bits") = True Then
                state.Failover_DataBitsIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover Parity") = True Then
                state.Failover_ParityIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover Stop Bits") = True Then
                state.Failover_StopBitsIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover Backplane") = True Then
                state.Failover_BackplaneIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover Slot") = True Then
                state.Failover_SlotIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover Siemens Rack") = True Then
                state.Failover_SiemensRackIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover Siemens Slot") = True Then
                state.Failover_SiemensSlotIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover AB CSP TCP Port Number") = True Then
                state.Failover_AB_CSP_TCPPortNumberIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover AB EIP TCP Port Number") = True Then
                state.Failover_AB_EIP_TCPPortNumberIndex = State.ColumnIndex
            End If
            ' This header keeps the capital N of "UserName". "Failover Username" matches nothing.
            If String.Equals(State.ColumnString, "Failover UserName") = True Then
                state.Failover_UserNameIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover Password") = True Then
                state.Failover_PasswordIndex = State.ColumnIndex
            End If
            ' Failover Azure headers put "Failover" first, unlike the Kafka and Snowflake failover
            ' headers.
            If String.Equals(State.ColumnString, "Failover Azure Event Hub Host") = True Then
                state.Failover_AzureEventHubHostIndex = State.ColumnIndex
            End If
            ' All six Azure event hub and identity headers have failover twins. "Azure Type" has
            ' none in this scan.
            If String.Equals(State.ColumnString, "Failover Azure Tenant Id") = True Then
                state.Failover_AzureTenantIdIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover Azure Client Id") = True Then
                state.Failover_AzureClientIdIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover Azure Client Secret") = True Then
                state.Failover_AzureClientSecretIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover Azure Schema Group") = True Then
                state.Failover_AzureSchemaGroupIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover Azure Schema GUID") = True Then
                state.Failover_AzureSchemaGUIDIndex = State.ColumnIndex
            End If

            ' Every primary Azure IoT header, and the partition key header too, has a "Failover "
            ' form with the same suffix.
            If String.Equals(State.ColumnString, "Failover Azure IoT Device ID") = True Then
                state.Failover_AzureIoTDeviceIDIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover Azure IoT Connection String") = True Then
                state.Failover_AzureIoTConnectionStringIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover Azure IoT Hub URL") = True Then
                state.Failover_AzureIoTHubURLIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover Azure Partition Key") = True Then
                state.Failover_AzurePartitionKeyIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover Azure IoT Transport") = True Then
                state.Failover_AzureIoTTransportIndex = State.ColumnIndex
            End If
            ' Every general and server certificate header above has a "Failover " form here. That
            ' covers create, certificate path, private key path, PFX path and password, server
            ' certificate path, and server PFX path and password.
            If String.Equals(State.ColumnString, "Failover Create Certificate") = True Then
                state.Failover_CreateCertificateIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover Certificate File Path") = True Then
                state.Failover_CertificateFilePathIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover Private Key File Path") = True Then
                state.Failover_PrivateKeyFilePathIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover PFX Certificate File Path") = True Then
                state.Failover_PFXCertificateFilePathIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover PFX Certificate Password") = True Then
                state.Failover_PFXCertificatePasswordIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover Server Certificate File Path") = True Then
                state.Failover_ServerCertificateFilePathIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover Server PFX Certificate File Path") = True Then
                state.Failover_ServerPFXCertificateFilePathIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover Server PFX Certificate Password") = True Then
                state.Failover_ServerPFXCertificatePasswordIndex = State.ColumnIndex
            End If

            ' This header keeps the spaced "End Point" of the primary header.
            If String.Equals(State.ColumnString, "Failover IoT End Point") = True Then
                state.Failover_IoTEndPointIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover AWS Broker Port") = True Then
                state.Failover_AWSBrokerPortIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover MQTT Port") = True Then
                state.Failover_MQTTPortIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover RTS Enable") = True Then
                state.Failover_RTSEnableIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover OPCUA Server") = True Then
                state.Failover_OPCUAServerIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover OPCUA EndPoint") = True Then
                state.Failover_OPCUAEndPointIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover OPCUA Use Security") = True Then
                state.Failover_OPCUAUseSecurityIndex = State.ColumnIndex
            End If

            If String.Equals(State.ColumnString, "Failover MTConnect Live Data Url") = True Then
                state.Failover_MTConnect_LiveDataUrlIndex = State.ColumnIndex
            End If

            If String.Equals(State.ColumnString, "Failover OPCUA Use Username") = True Then
                state.Failover_OPCUAUseUsernameIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover OPCUA Authentication Type") = True Then
                state.Failover_OPCUAAuthenticationTypeIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover OPCUA Username") = True Then
                state.Failover_OPCUAUsernameIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover OPCUA Password") = True Then
                state.Failover_OPCUAPasswordIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover OPCUA PFX Certificate File Path") = True Then
                state.Failover_OPCUAPFXCertificateFilePathIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover OPCUA PFX Certificate Password") = True Then
                state.Failover_OPCUAPFXCertificatePasswordIndex = State.ColumnIndex
            End If

            ' "Host" is exact, so "Failover Host" and "Azure Event Hub Host" never overwrite it.
            If String.Equals(State.ColumnString, "Host") = True Then
                state.HostIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover Host") = True Then
                state.Failover_HostIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "SpB Mode") = True Then
                state.SpBModeIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "SpB SCADA Host Mode") = True Then
                state.SpBSCADAHostModeIndex = State.ColumnIndex
            End If
            ' This header requires an upper-case "ID". It is also separate from the bare "Host",
            ' which only matches a header that is exactly that word.
            If String.Equals(State.ColumnString, "SpB SCADA Host ID") = True Then
                state.SpBSCADAHostIDIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "SpB Subscribe") = True Then
                state.SpBSubscribeIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "SpB Version") = True Then
                state.SpBVersionIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "SpB Reorder Timeout") = True Then
                state.SpBReorderTimeoutIndex = State.ColumnIndex
            End If
            ' This header carries no SpB prefix, even though it sits in this group. It is also
            ' separate from the MTConnect variant.
            If String.Equals(State.ColumnString, "Add Tags Automatically") = True Then
                state.AddTagsAutomaticallyIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "SpB Filter Groups") = True Then
                state.SpBFilterGroupsIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "SpB Filter Edge Nodes") = True Then
                state.SpBFilterEdgeNodesIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "SpB Filter Devices") = True Then
                state.SpBFilterDevicesIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "SpB Exclude Metrics") = True Then
                state.SpBExcludeMetricsIndex = State.ColumnIndex
            End If

            If String.Equals(State.ColumnString, "Snowflake Transport Type") = True Then
                state.Snowflake_TransportTypeIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Snowflake Account Identifier") = True Then
                state.Snowflake_AccountIdentifierIndex = State.ColumnIndex
            End If
            ' This group has two host override headers, one for the account and one for ingest,
            ' and they fill separate fields. Only the account one has a failover form.
            If String.Equals(State.ColumnString, "Snowflake Account Host Override") = True Then
                state.Snowflake_AccountHostOverrideIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Snowflake User") = True Then
                state.Snowflake_UserIndex = State.ColumnIndex
            End If
            ' This header has no failover form, unlike the user, key and token headers of the same
            ' group.
            If String.Equals(State.ColumnString, "Snowflake Auth Type") = True Then
                state.Snowflake_AuthTypeIndex = State.ColumnIndex
            End If
            ' The group's key comes as Pem text, a Path or a Passphrase, which are three fields.
            ' They are separate from the general "Private Key File Path".
            If String.Equals(State.ColumnString, "Snowflake Private Key Pem") = True Then
                state.Snowflake_PrivateKeyPemIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Snowflake Private Key Path") = True Then
                state.Snowflake_PrivateKeyPathIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Snowflake Private Key Passphrase") = True Then
                state.Snowflake_PrivateKeyPassphraseIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Snowflake Programmatic Access Token") = True Then
                state.Snowflake_ProgrammaticAccessTokenIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Snowflake Ingest Host Override") = True Then
                state.Snowflake_IngestHostOverrideIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Snowflake Database") = True Then
                state.Snowflake_DatabaseIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Snowflake Schema Name") = True Then
                state.Snowflake_SchemaNameIndex = State.ColumnIndex
            End If
            ' Table and Pipe have failover forms, but Channel Name does not.
            If String.Equals(State.ColumnString, "Snowflake Table") = True Then
                state.Snowflake_TableIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Snowflake Pipe") = True Then
                state.Snowflake_PipeIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Snowflake Channel Name") = True Then
                state.Snowflake_ChannelNameIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Snowflake Create Table If Missing") = True Then
                state.Snowflake_CreateTableIfMissingIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Snowflake Fail On Uncommitted Rows") = True Then
                state.Snowflake_FailOnUncommittedRowsIndex = State.ColumnIndex
            End If
            ' Separate from "Avro Schema Map" and its "Kafka " alias, which have their own field.
            If String.Equals(State.ColumnString, "Snowflake Column Map") = True Then
                state.Snowflake_ColumnMapIndex = State.ColumnIndex
            End If
            ' Separate from "Kafka Message Max Bytes". The word order and the prefix keep the two
            ' byte limits apart.
            If String.Equals(State.ColumnString, "Snowflake Max Request Bytes") = True Then
                state.Snowflake_MaxRequestBytesIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Snowflake Max Latency Ms") = True Then
                state.Snowflake_MaxLatencyMsIndex = State.ColumnIndex
            End If
            ' Separate from "Kafka Compression Type", which ends in "Type".
            If String.Equals(State.ColumnString, "Snowflake Compression") = True Then
                state.Snowflake_CompressionIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Snowflake Request Timeout Ms") = True Then
                state.Snowflake_RequestTimeoutMsIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Snowflake Max Retries") = True Then
                state.Snowflake_MaxRetriesIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Snowflake Retry Backoff Ms") = True Then
                state.Snowflake_RetryBackoffMsIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Snowflake Enable Validation") = True Then
                state.Snowflake_EnableValidationIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Snowflake Validation Interval") = True Then
                state.Snowflake_ValidationIntervalIndex = State.ColumnIndex
            End If
            ' Unlike the validation values below, the interval and error action headers have no "
            ' Tag" companion.
            If String.Equals(State.ColumnString, "Snowflake Validation Error Action") = True Then
                state.Snowflake_ValidationErrorActionIndex = State.ColumnIndex
            End If
            ' Each validation value has a companion column ending in " Tag", matched exactly as
            ' with the Comm columns.
            If String.Equals(State.ColumnString, "Snowflake Validation Rows Inserted") = True Then
                state.Snowflake_Validation_RowsInsertedIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Snowflake Validation Rows Inserted Tag") = True Then
                state.Snowflake_Validation_RowsInsertedTagIndex = State.ColumnIndex
            End If
            ' The validation headers differ after "Rows", Inserted against Error Count, so each
            ' one fills its own field.
            If String.Equals(State.ColumnString, "Snowflake Validation Rows Error Count") = True Then
                state.Snowflake_Validation_RowsErrorCountIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Snowflake Validation Rows Error Count Tag") = True Then
                state.Snowflake_Validation_RowsErrorCountTagIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Snowflake Validation Last Error Message") = True Then
                state.Snowflake_Validation_LastErrorMessageIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Snowflake Validation Last Error Message Tag") = True Then
                state.Snowflake_Validation_LastErrorMessageTagIndex = State.ColumnIndex
            End If
            ' Separate from the "Max Latency Ms" header above. The word "Validation" appears only
            ' in this one.
            If String.Equals(State.ColumnString, "Snowflake Validation Latency Ms") = True Then
                state.Snowflake_Validation_LatencyMsIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Snowflake Validation Latency Ms Tag") = True Then
                state.Snowflake_Validation_LatencyMsTagIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Snowflake Validation Last Committed Offset") = True Then
                state.Snowflake_Validation_LastCommittedOffsetIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Snowflake Validation Last Committed Offset Tag") = True Then
                state.Snowflake_Validation_LastCommittedOffsetTagIndex = State.ColumnIndex
            End If
            ' Here "Failover" follows the product word, so a header such as "Failover Snowflake
            ' User" matches nothing.
            If String.Equals(State.ColumnString, "Snowflake Failover Account Identifier") = True Then
                state.Snowflake_Failover_AccountIdentifierIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Snowflake Failover Account Host Override") = True Then
                state.Snowflake_Failover_AccountHostOverrideIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Snowflake Failover User") = True Then
                state.Snowflake_Failover_UserIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Snowflake Failover Private Key Pem") = True Then
                state.Snowflake_Failover_PrivateKeyPemIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Snowflake Failover Private Key Path") = True Then
                state.Snowflake_Failover_PrivateKeyPathIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Snowflake Failover Private Key Passphrase") = True Then
                state.Snowflake_Failover_PrivateKeyPassphraseIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Snowflake Failover Programmatic Access Token") = True Then
                state.Snowflake_Failover_ProgrammaticAccessTokenIndex = State.ColumnIndex
            End If
            ' The failover set covers the account, user, credential, database, schema name, table
            ' and pipe headers. Transport, auth type, ingest override, channel, and the tuning and
            ' validation headers have no failover form.
            If String.Equals(State.ColumnString, "Snowflake Failover Database") = True Then
                state.Snowflake_Failover_DatabaseIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Snowflake Failover Schema Name") = True Then
                state.Snowflake_Failover_SchemaNameIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Snowflake Failover Table") = True Then
                state.Snowflake_Failover_TableIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Snowflake Failover Pipe") = True Then
                state.Snowflake_Failover_PipeIndex = State.ColumnIndex
            End If

            ' The header is "Monitor Failover State", but the field is MonitorFailoverIndex.
            If String.Equals(State.ColumnString, "Monitor Failover State") = True Then
                state.MonitorFailoverIndex = State.ColumnIndex
            End If
            ' Separate from "Force Failover Tag" and "Enable Tag", even though all three end in
            ' "Tag".
            If String.Equals(State.ColumnString, "Failover State Tag") = True Then
                state.FailoverStateTagIndex = State.ColumnIndex
            End If
            ' "Force Failover By Tag" and "Force Failover Tag" differ only by "By". This is the
            ' same shape as the "Enable By Tag" and "Enable Tag" pair near the top.
            If String.Equals(State.ColumnString, "Force Failover By Tag") = True Then
                state.ForceFailoverByTagIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Force Failover Tag") = True Then
                state.ForceFailoverTagIndex = State.ColumnIndex
            End If
            ' Separate from "SNMP Trap Port" below, and from "TCP Port Number".
            If String.Equals(State.ColumnString, "SNMP Port") = True Then
                state.SNMP_PortIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "SNMP Version") = True Then
                state.SNMP_VersionIndex = State.ColumnIndex
            End If
            ' The read and write community headers fill two independent fields.
            If String.Equals(State.ColumnString, "SNMP Read Community") = True Then
                state.SNMP_ReadCommunityIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "SNMP Write Community") = True Then
                state.SNMP_WriteCommunityIndex = State.ColumnIndex
            End If
            ' The V3 headers need a space between "SNMP" and "V3". The authentication and privacy
            ' headers form two Protocol and Password pairs, which makes four separate fields.
            If String.Equals(State.ColumnString, "SNMP V3 User") = True Then
                state.SNMP_V3UserIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "SNMP V3 Auth Protocol") = True Then
                state.SNMP_V3AuthProtocolIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "SNMP V3 Auth Password") = True Then
                state.SNMP_V3AuthPasswordIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "SNMP V3 Priv Protocol") = True Then
                state.SNMP_V3PrivProtocolIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "SNMP V3 Priv Password") = True Then
                state.SNMP_V3PrivPasswordIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "SNMP V3 Context Name") = True Then
                state.SNMP_V3ContextNameIndex = State.ColumnIndex
            End If
            ' The header spells "OIDs" in upper case, while the field is
            ' SNMP_MaxOidsPerRequestIndex. Only the header's casing affects matching.
            If String.Equals(State.ColumnString, "SNMP Max OIDs Per Request") = True Then
                state.SNMP_MaxOidsPerRequestIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "SNMP Max Repetitions") = True Then
                state.SNMP_MaxRepetitionsIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "SNMP Timeout") = True Then
                state.SNMP_TimeoutIndex = State.ColumnIndex
            End If
            ' The trap switch and "SNMP Trap Port" are separate columns. Neither one requires the
            ' other in this scan.
            If String.Equals(State.ColumnString, "SNMP Receive Traps") = True Then
                state.SNMP_ReceiveTrapsIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "SNMP Trap Port") = True Then
                state.SNMP_TrapPortIndex = State.ColumnIndex
            End If
            ' This is another engine port header, separate from "TCP Port Number" and from the
            ' other database ports.
            If String.Equals(State.ColumnString, "MongoDB Port") = True Then
                state.MongoDBPortIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "InfluxDB Port") = True Then
                state.InfluxDBPortIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "InfluxDB Version") = True Then
                state.InfluxDBVersionIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "InfluxDB Url") = True Then
                state.InfluxDBUrlIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "InfluxDB Bucket") = True Then
                state.InfluxDBBucketIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "InfluxDB Org") = True Then
                state.InfluxDBOrgIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "InfluxDB Token") = True Then
                state.InfluxDBTokenIndex = State.ColumnIndex
            End If
            ' "Url" is matched only bare, so the URL headers with a prefix above do not land here.
            If String.Equals(State.ColumnString, "Url") = True Then
                state.UrlIndex = State.ColumnIndex
            End If
            ' The secret and access key headers sit a few checks apart, as two separate fields.
            ' Neither matches "Azure Client Secret" or the SSL key headers.
            If String.Equals(State.ColumnString, "Secret Key") = True Then
                state.SecretKeyIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Amazon Region") = True Then
                state.AmazonRegionIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Cluster") = True Then
                state.ClusterIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Access Key") = True Then
                state.AccessKeyIndex = State.ColumnIndex
            End If

            If String.Equals(State.ColumnString, "Redshift Port") = True Then
                state.RedshiftPortIndex = State.ColumnIndex
            End If

            ' These headers spell "URL" in upper case even though the fields use Url.
            If String.Equals(State.ColumnString, "oBIX Lobby URL") = True Then
                state.oBIX_LobbyUrlIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "Failover oBIX Lobby URL") = True Then
                state.Failover_oBIX_LobbyUrlIndex = State.ColumnIndex
            End If
            ' Among the oBIX headers, only the lobby URL has a failover form.
            If String.Equals(State.ColumnString, "oBIX Version") = True Then
                state.oBIX_VersionIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "oBIX Binding") = True Then
                state.oBIX_BindingIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "oBIX Encoding") = True Then
                state.oBIX_EncodingIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "oBIX Read Mode") = True Then
                state.oBIX_ReadModeIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "oBIX Watch Lease") = True Then
                state.oBIX_WatchLeaseIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "oBIX Max Items Per Request") = True Then
                state.oBIX_MaxItemsPerRequestIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "oBIX Import Alarms") = True Then
                state.oBIX_ImportAlarmsIndex = State.ColumnIndex
            End If
            ' "Href" is mixed case, and the header must use exactly that spelling.
            If String.Equals(State.ColumnString, "oBIX Alarm Subject Href") = True Then
                state.oBIX_AlarmSubjectHrefIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "oBIX Alarm Type") = True Then
                state.oBIX_AlarmTypeIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "oBIX Alarm Group Source") = True Then
                state.oBIX_AlarmGroupSourceIndex = State.ColumnIndex
            End If
            ' "oBIX Alarm Group" never captures its "Source" or "Child" variants.
            If String.Equals(State.ColumnString, "oBIX Alarm Group") = True Then
                state.oBIX_AlarmGroupIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "oBIX Alarm Group Child") = True Then
                state.oBIX_AlarmGroupChildIndex = State.ColumnIndex
            End If
            ' Separate from "oBIX Alarm Default Priority" and from "OPCUA Priority".
            If String.Equals(State.ColumnString, "oBIX Alarm Priority Child") = True Then
                state.oBIX_AlarmPriorityChildIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "oBIX Alarm Default Priority") = True Then
                state.oBIX_AlarmDefaultPriorityIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "oBIX Alarm Ack Remote") = True Then
                state.oBIX_AlarmAckRemoteIndex = State.ColumnIndex
            End If
            ' The BACnet local address and port are separate from "IP Address" and "TCP Port
            ' Number".
            If String.Equals(State.ColumnString, "BACnet Local Address") = True Then
                state.BACnet_LocalAddressIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "BACnet Local Port") = True Then
                state.BACnet_LocalPortIndex = State.ColumnIndex
            End If
            ' The three BBMD headers, the switch, the address and the time to live, fill three
            ' fields. They share no position with the general address headers.
            If String.Equals(State.ColumnString, "BACnet Use BBMD") = True Then
                state.BACnet_UseBBMDIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "BACnet BBMD Address") = True Then
                state.BACnet_BBMDAddressIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "BACnet BBMD Time To Live") = True Then
                state.BACnet_BBMDTimeToLiveIndex = State.ColumnIndex
            End If
            ' The discovery cache lifetime and "BACnet COV Lifetime" are separate fields, and both
            ' are apart from "OPCUA Lifetime".
            If String.Equals(State.ColumnString, "BACnet Discovery Cache Lifetime") = True Then
                state.BACnet_DiscoveryCacheLifetimeIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "BACnet Enable COV") = True Then
                state.BACnet_EnableCOVIndex = State.ColumnIndex
            End If
            If String.Equals(State.ColumnString, "BACnet COV Lifetime") = True Then
                state.BACnet_COVLifetimeIndex = State.ColumnIndex
            End If
            ' This is the last header test. A header that reaches this point without a match
            ' changes only ColumnIndex and ColumnString on the state, and the loop moves on to the
            ' next header.
            If String.Equals(State.ColumnString, "BACnet Max Objects Per Read") = True Then
                state.BACnet_MaxObjectsPerReadIndex = State.ColumnIndex
            End If

        Next

    End Sub


#End Region

End Class
