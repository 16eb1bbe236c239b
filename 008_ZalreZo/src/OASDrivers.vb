' Receives messages from remote driver interfaces and returns the values to send back to them, and
' also forwards requests to import driver interfaces from CSV. ReturnValuesForOASDriver decodes
' one message, which is either protobuf GUID/byte pairs or a flat name/value object array. It
' hands configuration, new drivers and new tags to m_UDIDriverSDK and records active system
' errors. It then routes tag values through a per-driver, per-machine ClassUDIHolder, which
' produces the reply. The CSV import checks the user's rights and queues the request on
' DriverInterfaceManager under a transaction ID, then blocks until a matching response arrives or
' the timeout passes.
Imports System.Collections.Concurrent
Imports System.IO
Imports BrilaRel
Imports ProtoBuf

Partial Class OASDrivers

#Region "Variables"

    ''' <summary>
    ''' Set to True when ReturnValuesForOASDriver catches an exception; nothing in this file clears
    ''' it.
    ''' </summary>
    Private Shared m_SystemErrorReturnValues As Boolean
    ''' <summary>
    ''' Maximum wait, in milliseconds, for the engine to answer a queued driver interface
    ''' configuration request: 30000 ms is 30 seconds.
    ''' </summary>
    Friend Const DriverInterfaceConfigResponseTimeoutMs As Integer = 30000
    ''' <summary>
    ''' Shared runtime collection of all driver interfaces; CheckDriverDisabledAndQualityOverride
    ''' delegates to it.
    ''' </summary>
    Friend Shared m_DriverInterfacesRuntimeAll As New ClassDriverInterfacesAll
    ''' <summary>
    ''' Thread-safe queue of driver interface names filled by DriverInterfaceDone, so any thread can
    ''' add without taking a lock.
    ''' </summary>
    Friend Shared DriverInterfacesDoneQueue As New ConcurrentQueue(Of String)

#End Region 'Variables

    'Used to extract returns for driver tags
    Friend Shared Function ReturnValuesForOASDriver(ArrayOfValuesFromDriver As Object(), from_UDI_Ver_GUID_And_Bytes As Ver_GUID_And_Bytes, UseProtoBuf As Boolean) As Object
        ' Any exception in decoding or dispatching is caught at the end, logged with its stack
        ' frame, and makes the function return Nothing instead of driver values.
        Try


            ' DriverName and MachineName stay empty when the message omits them, and the holder
            ' lookup below still uses the empty strings as keys.
            Dim DriverName As String = ""
            Dim MachineName As String = ""
            Dim GUID As String = ""
            ' Filled from the "CommCount" entry and passed unchanged to GetValuesForDriver.
            Dim TimeNow As Long
            ' Stays 0 unless a "Version" entry arrives; in the array path it must come before the
            ' config entries for the version 2 type conversion to apply.
            Dim MostRecentVersion As Integer
            Dim DriverInterfaceConfigBuilt As Boolean = False
            ' Ten-slot layout shared with the tag defaults: names, IsEnum flags, descriptions,
            ' help, values, property types, units, input types, bindings, raw values.
            Dim ReceivedDriverDefaultProperties(9) As Object
            Dim ReceivedTagDefaultProperties(9) As Object
            Dim DriverTagValuesReceived As Boolean = False
            Dim ReceivedTagValues As Object() = Nothing
            Dim ReceivedUserName As String = ""
            Dim ReceivedEncryptPassword As String = ""
            ' Slot 0 holds the property names and slot 1 the matching values of the driver
            ' interface to add.
            Dim ReceivedAddDriverInterface(1) As Object
            Dim ReceivedDriverInterfaceAdded As Boolean = False
            Dim ReceivedAddTags As Object() = Nothing
            Dim ReceivedAddTagsAdded As Boolean = False


            ' Looked up or created under the m_UDIHolders lock near the end, once all message
            ' entries have been decoded.
            Dim m_UDIHolder As ClassUDIHolder
            ' Protobuf path: each entry carries a key string in GUID and a serialized payload in
            ' DataAsBytes, and the key picks the type to deserialize.
            If UseProtoBuf Then
                If from_UDI_Ver_GUID_And_Bytes.GUIDAndBytes IsNot Nothing Then
                    Dim NumberOfGUIDsAndBytes As Integer = from_UDI_Ver_GUID_And_Bytes.GUIDAndBytes.Length
                    If NumberOfGUIDsAndBytes > 0 Then
                        ' Entries are handled in arrival order, so a repeated key overwrites what
                        ' the earlier entry set.
                        For i = 0 To NumberOfGUIDsAndBytes - 1
                            Dim GType As String = from_UDI_Ver_GUID_And_Bytes.GUIDAndBytes(i).GUID
                            Dim memStream As New MemoryStream(from_UDI_Ver_GUID_And_Bytes.GUIDAndBytes(i).DataAsBytes)
                            Select Case GType
                                Case "Version" : MostRecentVersion = Serializer.Deserialize(Of Integer)(memStream)
                                Case "DriverName" : DriverName = Serializer.Deserialize(Of String)(memStream)
                                Case "MachineName" : MachineName = Serializer.Deserialize(Of String)(memStream)
                                ' Rebuilds the ten-slot property array from the deserialized
                                ' UDI_Properties, unwrapping each typed value with GetValue so
                                ' later code sees plain objects.
                                Case "DriverDefaultConfig"
                                    Dim UDI_Properties As UDI_Properties = Serializer.Deserialize(Of BrilaRel.UDI_Properties)(memStream)
                                    ReceivedDriverDefaultProperties(0) = UDI_Properties.Names
                                    ReceivedDriverDefaultProperties(1) = UDI_Properties.IsEnum
                                    ReceivedDriverDefaultProperties(2) = UDI_Properties.Descriptions
                                    ReceivedDriverDefaultProperties(3) = UDI_Properties.Help
                                    Dim TValues(UDI_Properties.OASValues.Length - 1) As Object
                                    For j As Integer = 0 To UDI_Properties.OASValues.Length - 1
                                        TValues(j) = UDI_Properties.OASValues(j).GetValue
                                    Next
                                    ReceivedDriverDefaultProperties(4) = TValues
                                    ' Property types arrive as type name strings and are turned
                                    ' into Type objects before being stored in slot 5.
                                    Dim PropertyTypes As Type() = ConvertStringToTypeArray(UDI_Properties.PropertyTypes)
                                    ReceivedDriverDefaultProperties(5) = PropertyTypes
                                    ReceivedDriverDefaultProperties(6) = UDI_Properties.Units
                                    ReceivedDriverDefaultProperties(7) = UDI_Properties.InputTypes
                                    ReceivedDriverDefaultProperties(8) = UDI_Properties.Bindings
                                    ' Sized by OASValues but filled only up to the shorter of the
                                    ' two lists, so with 5 values and 3 raw values entries 3 and 4
                                    ' remain Nothing.
                                    Dim TRawValues(UDI_Properties.OASValues.Length - 1) As Object
                                    For j As Integer = 0 To Math.Min(UDI_Properties.OASValues.Length, UDI_Properties.RawOASValues.Length) - 1
                                        TRawValues(j) = UDI_Properties.RawOASValues(j).GetValue
                                    Next
                                    ReceivedDriverDefaultProperties(9) = TRawValues
                                    DriverInterfaceConfigBuilt = True
                                ' Same ten-slot rebuild as the driver defaults, but for the
                                ' default tag properties; either case sets the same config flag.
                                Case "TagDefaultConfig"
                                    Dim UDI_Properties As UDI_Properties = Serializer.Deserialize(Of BrilaRel.UDI_Properties)(memStream)
                                    ReceivedTagDefaultProperties(0) = UDI_Properties.Names
                                    ReceivedTagDefaultProperties(1) = UDI_Properties.IsEnum
                                    ReceivedTagDefaultProperties(2) = UDI_Properties.Descriptions
                                    ReceivedTagDefaultProperties(3) = UDI_Properties.Help
                                    Dim TValues(UDI_Properties.OASValues.Length - 1) As Object
                                    For j As Integer = 0 To UDI_Properties.OASValues.Length - 1
                                        TValues(j) = UDI_Properties.OASValues(j).GetValue
                                    Next
                                    ReceivedTagDefaultProperties(4) = TValues
                                    Dim PropertyTypes As Type() = ConvertStringToTypeArray(UDI_Properties.PropertyTypes)
                                    ReceivedTagDefaultProperties(5) = PropertyTypes
                                    ReceivedTagDefaultProperties(6) = UDI_Properties.Units
                                    ReceivedTagDefaultProperties(7) = UDI_Properties.InputTypes
                                    ReceivedTagDefaultProperties(8) = UDI_Properties.Bindings
                                    Dim TRawValues(UDI_Properties.OASValues.Length - 1) As Object
                                    For j As Integer = 0 To Math.Min(UDI_Properties.OASValues.Length, UDI_Properties.RawOASValues.Length) - 1
                                        TRawValues(j) = UDI_Properties.RawOASValues(j).GetValue
                                    Next
                                    ReceivedTagDefaultProperties(9) = TRawValues
                                    DriverInterfaceConfigBuilt = True
                                Case "CommCount" : TimeNow = Serializer.Deserialize(Of Long)(memStream)
                                Case "GUID" : GUID = Serializer.Deserialize(Of String)(memStream)
                                Case "UserName" : ReceivedUserName = Serializer.Deserialize(Of String)(memStream)
                                Case "EncryptPassword" : ReceivedEncryptPassword = Serializer.Deserialize(Of String)(memStream)
                                ' Produces the two-slot names/values pair that the add-driver step
                                ' below scans for the "Name" property.
                                Case "AddDriver"
                                    Dim DriverValues As Names_OASValues = Serializer.Deserialize(Of BrilaRel.Names_OASValues)(memStream)
                                    ReceivedAddDriverInterface(0) = DriverValues.Names
                                    Dim TValues(DriverValues.OASValues.Length - 1) As Object
                                    For j As Integer = 0 To DriverValues.OASValues.Length - 1
                                        TValues(j) = DriverValues.OASValues(j).GetValue
                                    Next
                                    ReceivedAddDriverInterface(1) = TValues
                                    ReceivedDriverInterfaceAdded = True
                                ' Each tag becomes a three-slot array: tag name, property names,
                                ' and the unwrapped property values.
                                Case "AddTags"
                                    Dim TagsValues As Name_Names_OASValues() = Serializer.Deserialize(Of BrilaRel.Name_Names_OASValues())(memStream)
                                    ReceivedAddTags = New Object(TagsValues.Length - 1) {}
                                    For j As Integer = 0 To TagsValues.Length - 1
                                        Dim TagProperties(2) As Object
                                        TagProperties(0) = TagsValues(j).Name
                                        TagProperties(1) = TagsValues(j).Names
                                        Dim TValues(TagsValues(j).OASValues.Length - 1) As Object
                                        For k As Integer = 0 To TagsValues(j).OASValues.Length - 1
                                            TValues(k) = TagsValues(j).OASValues(k).GetValue
                                        Next
                                        TagProperties(2) = TValues
                                        ReceivedAddTags(j) = TagProperties
                                    Next
                                    ReceivedAddTagsAdded = True
                                ' Each tag value becomes a four-slot array: tag name, a
                                ' one-element array holding the value, timestamp, and quality,
                                ' which is the shape UpdateTagValuesFromDriver receives.
                                Case "TagValues"
                                    Dim TagValues As OAS_Tag_Value() = Serializer.Deserialize(Of OAS_Tag_Value())(memStream)
                                    ReceivedTagValues = New Object(TagValues.Length - 1) {}
                                    For j As Integer = 0 To TagValues.Length - 1
                                        Dim DriverTagTransactions2(3) As Object
                                        DriverTagTransactions2(0) = TagValues(j).TagName
                                        Dim x(0) As Object
                                        x(0) = TagValues(j).OASValue.GetValue
                                        DriverTagTransactions2(1) = x
                                        DriverTagTransactions2(2) = TagValues(j).Timestamp
                                        DriverTagTransactions2(3) = TagValues(j).Quality
                                        ReceivedTagValues(j) = DriverTagTransactions2
                                    Next
                                    DriverTagValuesReceived = True
                                ' Each system error is logged whether it is active or not, but
                                ' only active ones are recorded in m_PrevUDISystemErrors.
                                Case "SystemErrors"
                                    Dim UDI_System_Errors = Serializer.Deserialize(Of UDI_System_Error())(memStream)
                                    ' Locks the shared error map so concurrent driver messages do
                                    ' not interleave their lookups and inserts.
                                    SyncLock m_PrevUDISystemErrors
                                        For Each UDI_Sys_Error As UDI_System_Error In UDI_System_Errors
                                            Dim Activated As Boolean = UDI_Sys_Error.Active
                                            Dim Name As String = UDI_Sys_Error.Name
                                            Dim Category As String = UDI_Sys_Error.Category
                                            Dim MessageID As String = CStr(UDI_Sys_Error.MessageID)
                                            Dim MessageText As String = UDI_Sys_Error.Message
                                            LogSystemError(0, Activated, "DriverInterface", Name, Category, CInt(MessageID), MessageText, False, False, "")
                                            If Activated Then
                                                Dim m_PrevSystemErrors As Dictionary(Of String, Object)
                                                ' The map is two levels deep: error name, then a
                                                ' dictionary keyed by category and message ID.
                                                If m_PrevUDISystemErrors.ContainsKey(Name) Then
                                                    m_PrevSystemErrors = CType(m_PrevUDISystemErrors(Name), Dictionary(Of String, Object))
                                                Else
                                                    m_PrevSystemErrors = New Dictionary(Of String, Object)
                                                    m_PrevUDISystemErrors.Add(Name, m_PrevSystemErrors)
                                                End If
                                                ' Key joins category and message ID with a double
                                                ' underscore, so category "Comm" and ID 5 give
                                                ' "Comm__5"; a repeat of the same active error adds
                                                ' nothing.
                                                If Not m_PrevSystemErrors.ContainsKey(Category & "__" & MessageID.ToString) Then
                                                    m_PrevSystemErrors.Add(Category & "__" & MessageID.ToString, MessageID)
                                                End If
                                            End If
                                        Next
                                    End SyncLock
                            End Select
                        Next
                    End If
                End If
            Else
                ' Array path: the array alternates key and value, so 6 elements give 3 pairs and
                ' ArrayNum moves forward by 2 on each pass.
                If ArrayOfValuesFromDriver IsNot Nothing Then
                    Dim NumberOfGUIDsAndBytes As Integer = ArrayOfValuesFromDriver.GetLength(0) / 2
                    If NumberOfGUIDsAndBytes > 0 Then
                        Dim ArrayNum As Integer = 0
                        For i = 0 To NumberOfGUIDsAndBytes - 1
                            Dim GType As String = ArrayOfValuesFromDriver(ArrayNum)
                            ArrayNum += 1 '<----Index
                            Dim TheObject As Object = ArrayOfValuesFromDriver(ArrayNum)
                            ArrayNum += 1 '<----Index
                            Select Case GType
                                Case "Version" : MostRecentVersion = CType(TheObject, Integer)
                                Case "DriverName" : DriverName = CType(TheObject, String)
                                Case "MachineName" : MachineName = CType(TheObject, String)
                                Case "DriverDefaultConfig"
                                    ' The incoming object array is used as the ten-slot property
                                    ' array directly, without copying slot by slot.
                                    ReceivedDriverDefaultProperties = CType(TheObject, Object())
                                    ' From version 2 on, slot 5 arrives as a string array of type
                                    ' names and is converted to Type objects; earlier versions
                                    ' keep slot 5 as received.
                                    If MostRecentVersion >= 2 Then
                                        Dim PropertyTypes As Type() = ConvertStringToTypeArray(CType(ReceivedDriverDefaultProperties(5), String()))
                                        ReceivedDriverDefaultProperties(5) = PropertyTypes
                                    End If
                                    DriverInterfaceConfigBuilt = True
                                Case "TagDefaultConfig"
                                    ReceivedTagDefaultProperties = CType(TheObject, Object())
                                    If MostRecentVersion >= 2 Then
                                        Dim PropertyTypes As Type() = ConvertStringToTypeArray(CType(ReceivedTagDefaultProperties(5), String()))
                                        ReceivedTagDefaultProperties(5) = PropertyTypes
                                    End If
                                    DriverInterfaceConfigBuilt = True
                                Case "CommCount" : TimeNow = CType(TheObject, Long)
                                Case "GUID" : GUID = CType(TheObject, String)
                                Case "UserName" : ReceivedUserName = CType(TheObject, String)
                                Case "EncryptPassword" : ReceivedEncryptPassword = CType(TheObject, String)
                                Case "AddDriver"
                                    ReceivedAddDriverInterface = CType(TheObject, Object())
                                    ReceivedDriverInterfaceAdded = True
                                Case "AddTags"
                                    ReceivedAddTags = CType(TheObject, Object())
                                    ReceivedAddTagsAdded = True
                                Case "TagValues"
                                    ReceivedTagValues = CType(TheObject, Object())
                                    DriverTagValuesReceived = True
                                Case "SystemErrors"
                                    ' Each error entry is an object array of active flag, name,
                                    ' category, message ID and message text, in that order.
                                    Dim UDI_System_Errors As Object() = CType(TheObject, Object())
                                    SyncLock m_PrevUDISystemErrors
                                        For Each UDI_Sys_Error As Object() In UDI_System_Errors
                                            Dim Activated = CType(UDI_Sys_Error(0), Boolean)
                                            Dim Name = CType(UDI_Sys_Error(1), String)
                                            Dim Category = CType(UDI_Sys_Error(2), String)
                                            Dim MessageID = CType(UDI_Sys_Error(3), String)
                                            Dim MessageText = CType(UDI_Sys_Error(4), String)
                                            LogSystemError(0, Activated, "DriverInterface", Name, Category, CInt(MessageID), MessageText, False, False, "")
                                            If Activated Then
                                                Dim m_PrevSystemErrors As Dictionary(Of String, Object)
                                                If m_PrevUDISystemErrors.ContainsKey(Name) Then
                                                    m_PrevSystemErrors = CType(m_PrevUDISystemErrors(Name), Dictionary(Of String, Object))
                                                Else
                                                    m_PrevSystemErrors = New Dictionary(Of String, Object)
                                                    m_PrevUDISystemErrors.Add(Name, m_PrevSystemErrors)
                                                End If
                                                If Not m_PrevSystemErrors.ContainsKey(Category & "__" & MessageID.ToString) Then
                                                    m_PrevSystemErrors.Add(Category & "__" & MessageID.ToString, MessageID)
                                                End If
                                            End If
                                        Next
                                    End SyncLock
                            End Select
                        Next
                    End If
                End If
            End If

            ' A transaction summary is logged only when the message carried configuration, a new
            ' driver or new tags; plain value traffic is not logged here.
            If m_LogUDITransactions AndAlso (DriverInterfaceConfigBuilt Or ReceivedDriverInterfaceAdded Or ReceivedAddTagsAdded) Then
                Dim Res As New Text.StringBuilder
                Res.AppendLine("UDI Driver Communications:")
                Res.Append(" Driver Name: ")
                Res.AppendLine(DriverName)
                Res.Append(" Machine Name: ")
                Res.AppendLine(MachineName)
                ' Either kind of default config sets the same flag, so both lines are written even
                ' when only one kind arrived.
                If DriverInterfaceConfigBuilt Then
                    Res.AppendLine(" Driver Default Properties Received")
                    Res.AppendLine(" Tag Default Properties Received")
                End If
                If ReceivedDriverInterfaceAdded Then Res.AppendLine(" Add Driver Interface Received")
                If ReceivedAddTagsAdded Then Res.AppendLine(" Add Tags Received")
                Res.AppendLine("")
                LogUDITransaction(Res.ToString)
            End If

            ' Defaults are stored under the driver name only when the same message also named the
            ' driver.
            If DriverInterfaceConfigBuilt Then
                If DriverName <> "" Then
                    m_UDIDriverSDK.AddDefaults(DriverName, New ClassUDIConfigValues(DriverName, ReceivedDriverDefaultProperties, ReceivedTagDefaultProperties, True))
                End If
            End If
            ' The interface name is the value paired with the property "Name"; if several match
            ' the last one wins, and with no match AddDriver is not called.
            If ReceivedDriverInterfaceAdded Then
                If DriverName <> "" Then
                    Dim DriverInterfaceName As String = ""
                    Dim DriverNames As String() = CType(ReceivedAddDriverInterface(0), String())
                    Dim NamesAndValues As Object() = CType(ReceivedAddDriverInterface(1), Object())
                    For j As Integer = 0 To DriverNames.GetLength(0) - 1
                        If DriverNames(j) = "Name" Then
                            DriverInterfaceName = CType(NamesAndValues(j), String)
                        End If
                    Next
                    If DriverInterfaceName <> "" Then m_UDIDriverSDK.AddDriver(DriverInterfaceName, ReceivedUserName, ReceivedEncryptPassword, ReceivedAddDriverInterface)
                End If
            End If
            ' New tags are passed on with the user name and encrypted password from this message,
            ' which stay empty if those entries were absent.
            If ReceivedAddTagsAdded Then
                m_UDIDriverSDK.AddTags(ReceivedUserName, ReceivedEncryptPassword, ReceivedAddTags)
            End If

            ' Holders are kept as DriverName to MachineName to ClassUDIHolder; the first message
            ' from a driver/machine pair creates its holder.
            SyncLock m_UDIHolders
                Dim DriverSelect As Dictionary(Of String, Object)
                If m_UDIHolders.ContainsKey(DriverName) Then
                    DriverSelect = CType(m_UDIHolders(DriverName), Dictionary(Of String, Object))
                Else
                    DriverSelect = New Dictionary(Of String, Object)
                    m_UDIHolders.Add(DriverName, DriverSelect)
                End If
                If DriverSelect.ContainsKey(MachineName) Then
                    m_UDIHolder = CType(DriverSelect(MachineName), ClassUDIHolder)
                Else
                    m_UDIHolder = New ClassUDIHolder(DriverName, MachineName)
                    DriverSelect.Add(MachineName, m_UDIHolder)
                End If
                ' Incoming tag values go into the holder before its reply is built, and both steps
                ' run under the same lock.
                If DriverTagValuesReceived Then m_UDIHolder.UpdateTagValuesFromDriver(ReceivedTagValues)
                ReturnValuesForOASDriver = m_UDIHolder.GetValuesForDriver(TimeNow, GUID, MostRecentVersion, UseProtoBuf)
            End SyncLock

        Catch ex As Exception
            'Log error
            m_SystemErrorReturnValues = True
            ' Logged as an active error in the Drivers/Communications category with the exception
            ' message and the current stack frame.
            LogSystemErrorWithStack(0, True, "Drivers", "Communications", "Return Values", 1, "ReturnValuesForOASDriver: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            ' A Nothing return is how the caller learns the message could not be processed.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Hands the name to DriverInterfacesDoneQueue; the call returns without waiting for anything
    ''' to read it.
    ''' </summary>
    Friend Shared Sub DriverInterfaceDone(Name As String)
        DriverInterfacesDoneQueue.Enqueue(Name)
    End Sub

    ''' <summary>
    ''' Pass-through to the shared runtime collection, so the answer reflects that object's current
    ''' state.
    ''' </summary>
    Friend Shared Function CheckDriverDisabledAndQualityOverride(DriverName As String) As Boolean
        Return m_DriverInterfacesRuntimeAll.CheckDriverDisabledAndQualityOverride(DriverName)
    End Function


    ''' <summary>
    ''' Returns a two-slot array, status then message; the user must hold "SetDriverParameter"
    ''' rights before anything is queued.
    ''' </summary>
    Friend Shared Function SecureCSVImportDriverInterfaces(SecUserName As String, SecPasswordEncrypted As String, DBStrings As String(), CallDirectly As Boolean) As String()
        Dim ReturnValues(1) As String
        Try
            ' On a failed check the import is refused and no request reaches the engine.
            If Not ValidateUser(SecUserName, SecPasswordEncrypted, "SetDriverParameter") Then
                ReturnValues(0) = "Error"
                ReturnValues(1) = "Invalid Security Access for Setting Driver Parameters"
                Return ReturnValues
            End If
            Return localSecureCSVImportDriverInterfaces(DBStrings)
        Catch ex As Exception
            ' Exceptions become an "Error" result; the message is logged only when error logging
            ' is enabled.
            If m_LogErrors Then LogError("ModuleCommon: SecureCSVImportDriverInterfaces: Main Exception: " & ex.Message)
            ReturnValues(0) = "Error"
            ReturnValues(1) = "Error Importing CSV Driver Interfaces"
            Return ReturnValues
        End Try
    End Function

    ''' <summary>
    ''' Queues the import for the engine and waits for the result instead of changing driver
    ''' interfaces on this thread.
    ''' </summary>
    Private Shared Function localSecureCSVImportDriverInterfaces(DriverInterfaceStrings As String()) As String()
        Dim ReturnValues(1) As String
        Try
            ' A fresh GUID makes the transaction ID unique, so the wait can pick out this
            ' request's response from others in progress.
            Dim TransactionID As String = Guid.NewGuid.ToString
            ' The request is tagged with this method's name and carries the raw CSV lines.
            DriverInterfaceManager.Instance.m_DriverInterfaceConfigQueue.Enqueue(New ClassNameAndObject(NameOf(localSecureCSVImportDriverInterfaces), DriverInterfaceStrings, TransactionID))
            ' Blocks the caller up to 30 seconds; a Nothing result is reported as a timeout.
            Dim Result As ClassNameAndObject = WaitForDriverInterfaceConfigResponse(TransactionID, DriverInterfaceConfigResponseTimeoutMs)
            If Result Is Nothing Then
                ReturnValues(0) = "Error"
                ReturnValues(1) = "Timeout waiting for engine response to CSVImportDriverInterfaces"
                Return ReturnValues
            End If
            ' The engine's response value is expected to already be the status/message string
            ' array and is returned as it is.
            Dim ReturnStrings As String() = CType(Result.Value, String())

            Return ReturnStrings

        Catch ex As Exception
            If m_LogErrors Then LogError("ModuleCommon: localSecureCSVImportDriverInterfaces: Main Exception: " & ex.Message)
            ReturnValues(0) = "Error"
            ReturnValues(1) = "Error importing driver interface"
            Return ReturnValues
        End Try
    End Function

    ''' <summary>
    ''' Parses CSV lines into driver interfaces: the first line is the header that fixes the
    ''' delimiter and column positions, and each later line is a data row.
    ''' </summary>
    Private Shared Function localSecureCSVImportDriverInterfacesProcess(DriverInterfaceStrings As String()) As String()
        Dim ReturnValues(1) As String
        Try
            ' Holds header, column indexes, counters, error text and refusals across the whole
            ' loop, so each row sees what the header set up.
            Dim DriverInterfaceCountVariableBlock As New ClassCSVImportState

            ' Counts data rows, not counting the header; an array with only a header gives 0, and
            ' the loop is skipped.
            DriverInterfaceCountVariableBlock.NumberOfDBs = DriverInterfaceStrings.GetLength(0) - 1

            If DriverInterfaceCountVariableBlock.NumberOfDBs > 0 Then
                ' Comma is the default delimiter and is replaced only if the header contains
                ' "Name" followed by at least one more character.
                Dim ColumnSplitString As String = ","
                ' The driver interface collection stays locked for the whole import, so no other
                ' code holding that lock sees a partly applied file.
                SyncLock DriverInterfaceManager.Instance.m_DriverInterfaces
                    For Each DBString As String In DriverInterfaceStrings
                        DriverInterfaceCountVariableBlock.DBString = DBString
                        ' Until a header has been recorded, the current line is treated as the
                        ' header.
                        If DriverInterfaceCountVariableBlock.HeaderString = "" Then
                            DriverInterfaceCountVariableBlock.HeaderString = DriverInterfaceCountVariableBlock.DBString
                            ' The delimiter is the character right after the first "Name": header
                            ' "Name;Enabled" gives ";", and when "Name" ends the header the comma
                            ' is kept.
                            Dim FoundIndex As Integer = DriverInterfaceCountVariableBlock.HeaderString.IndexOf("Name")
                            If FoundIndex >= 0 Then
                                If DriverInterfaceCountVariableBlock.HeaderString.Length > FoundIndex + 4 Then
                                    ColumnSplitString = DriverInterfaceCountVariableBlock.HeaderString.Substring(FoundIndex + 4, 1)
                                End If
                            End If
                            DriverInterfaceCountVariableBlock.HeaderStrings = DriverInterfaceCountVariableBlock.DBString.Split(ColumnSplitString, StringSplitOptions.None)
                            DriverInterfaceCountVariableBlock.NumberOfHeaderColumns = DriverInterfaceCountVariableBlock.HeaderStrings.GetLength(0)
                            ' Column positions must be found before slot mapping, which reads them
                            ' from the state object.
                            DiscoverColumnIndexes(DriverInterfaceCountVariableBlock)
                            Dim DIReturnValues As String() = MapColumnIndexesToSendSlots(DriverInterfaceCountVariableBlock)
                            ' A non-Nothing result from the mapping ends the import at once,
                            ' before any data row is handled.
                            If DIReturnValues IsNot Nothing Then
                                Return DIReturnValues
                            End If
                        Else
                            ' Data rows are split with the delimiter found in the header.
                            ProcessDataRow(DriverInterfaceCountVariableBlock, ColumnSplitString)
                        End If
                    Next
                End SyncLock
            End If

            ' With 3 added and 1 updated this reads "3 Driver Interfaces Added" and then "1 Driver
            ' Interfaces Updated" on a new line.
            DriverInterfaceCountVariableBlock.ResultString = DriverInterfaceCountVariableBlock.NumberOfDBsAdd.ToString & " Driver Interfaces Added " & vbNewLine &
                                    DriverInterfaceCountVariableBlock.NumberOfDBsUpdated.ToString & " Driver Interfaces Updated"

            ' An empty error string means every row was accepted, so only the counts are returned
            ' with "Success".
            If DriverInterfaceCountVariableBlock.ErrorString = "" Then
                ReturnValues(0) = "Success"
                ReturnValues(1) = DriverInterfaceCountVariableBlock.ResultString
                Return ReturnValues
            End If
            ReturnValues(0) = "Error"
            ' Row errors come first, then the counts, so the caller sees what was applied despite
            ' the errors.
            ReturnValues(1) = "Errors in Rows:" & DriverInterfaceCountVariableBlock.ErrorString & vbNewLine & DriverInterfaceCountVariableBlock.ResultString

            ' Each refusal message is appended on its own line after the counts.
            If DriverInterfaceCountVariableBlock.Refusals.Count > 0 Then
                ReturnValues(1) &= vbNewLine & String.Join(vbNewLine, DriverInterfaceCountVariableBlock.Refusals)

            End If
            Return ReturnValues


        Catch ex As Exception
            If m_LogErrors Then LogError("ModuleCommon: localSecureCSVImportDriverInterfacesProcess: Main Exception: " & ex.Message)
            ' Replaces the array with a fresh two-slot array before filling in the generic import
            ' error.
            ReDim ReturnValues(1)
            ReturnValues(0) = "Error"
            ReturnValues(1) = "Error importing driver interface"
            Return ReturnValues
        End Try
    End Function


End Class
