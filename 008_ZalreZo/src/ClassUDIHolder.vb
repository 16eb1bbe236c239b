''' <summary>
''' Holds what is still to be sent to one driver, keyed by DriverType and MachineName. This covers
''' driver properties, connect state, tag adds and removals, sync reads and writes. It also keeps
''' what was sent, so that data can be resent if the driver does not confirm it.
''' </summary>
Public Class ClassUDIHolder
    Friend DriverType As String
    Friend MachineName As String

    Private m_UDIDriverProperties() As Object
    Private m_UDIDriverPropertiesConvertedForType() As Object 'Same as the m_UDIDriverProperties except Type is converted from string to enum value
    Private m_UDIDriverPropertiesProtobuf() As BrilaRel.UDI_Property
    ''' <summary>
    ''' This Queue is used only as a lock object. It keeps the three property arrays and the send
    ''' flag consistent between SetUDIDriverProperties and GetValuesForDriver.
    ''' </summary>
    Private m_SyncLockForUDIDriverProperties As New Queue
    Private m_LastSendIncludedUDIDriverProperties As Boolean = False
    Private m_LastSendAll As Boolean = False 'When we send the entire array, there is no need to send the same array to the driver again
    Private m_LastSendNewTags As Boolean = False
    Private m_LastSendRemoveTags As Boolean = False
    Private m_LastSendConnectState As Boolean = False
    Private m_SendUDIDriverProperties As Boolean = False
    Private m_UDIDriverPropertiesHaveBeenSent As Boolean = False 'UDI properties or Connect State need to be sent to driver after a new GUID is received from Driver. 
    Private m_ConnectState As Boolean = False
    Private m_SendConnectState As Boolean = False
    Private m_WriteValuesQueue As New Concurrent.ConcurrentQueue(Of Object) 'The stored object is an object array {TagNames as String array, Values() as Object array, Properties() as object array)
    Private m_SyncReadQueue As New Concurrent.ConcurrentQueue(Of Object) 'The stored object is an object array {PropertyValue(0)() as Object array,PropertyValue(1)() as Object array}
    Private m_AllTagsToAdd As New Generic.Dictionary(Of String, Object)  'Dictionary with key=TagName, Value = Array of Object arrays, one Object array for each property value 
    Private m_NewTagsToAdd As New Generic.Dictionary(Of String, Object)  'New tags to add, dictionary with key=TagName, Value = Array of Object arrays, one Object array for each property value 
    Private m_NewTagsSent As New Generic.Dictionary(Of String, Object) 'Dictionary with key=TagName, Value = Array of Object arrays, one Object array for each property value 
    Private m_TagsToRemove As New Generic.Dictionary(Of String, Object)  'Dictionary with key=TagName, Value = Not used
    Private m_TagsToRemoveSent As New Generic.Dictionary(Of String, Object)  'Dictionary with key=TagName, Value = Not used
    ''' <summary>
    ''' This is only compared when one of the Last-send flags is set. All of them start False, so
    ''' the first call never tests against this starting value.
    ''' </summary>
    Private m_CommCount As Long = -2
    Private m_LastGUIDFromDriver As String = ""

    Private m_RawValuesDelegate As ModuleCommon_Utils.DelegateUDIDriverRawValuesUpdate

    Public Sub New(NewDriverType As String, NewMachineName As String)
        DriverType = NewDriverType
        MachineName = NewMachineName
    End Sub

    ''' <summary>
    ''' All three formats are rebuilt under the same lock that GetValuesForDriver takes. A send
    ''' therefore never mixes arrays from two different calls.
    ''' </summary>
    Friend Sub SetUDIDriverProperties(NewValues As Generic.List(Of BrateRa.ClassProperty))
        SyncLock m_SyncLockForUDIDriverProperties
            m_UDIDriverProperties = ModuleCommon_Utils.ConvertPropertyListToArray(NewValues, False) 'This array is sent in Object array format to the driver. Format is defined in spec "Property Object Arrays".
            m_UDIDriverPropertiesConvertedForType = ModuleCommon_Utils.ConvertPropertyListToArray(NewValues, True) 'Same as m_UDIDriverProperties Except "Type" is a string converted to an enum value for the Type
            m_UDIDriverPropertiesProtobuf = ModuleCommon_Utils.ConvertPropertyListToProtobuf(NewValues)
            m_SendUDIDriverProperties = True
        End SyncLock
    End Sub
    Friend Sub SetConnectState(NewState As Boolean)
        If NewState = False Then
            'When "not connected" the interface should clear the channel's tags from the driver's "Tags to add" list tags on the interface and move all 
            'the "AddTag" values from the driver's "Tags Added" list to the driver's "Remove Tags" list. This means all the tags that do not get "Add Tag" written the
            '"Add Tags" list will get "deleted' from the driver.
            SyncLock m_AllTagsToAdd
                For Each TagName As String In m_AllTagsToAdd.Keys
                    If m_TagsToRemove.ContainsKey(TagName) = False Then
                        m_TagsToRemove.Add(TagName, TagName)
                    End If
                Next
                ' Pending and unacknowledged adds are dropped, but m_AllTagsToAdd is left as is. A
                ' later GUID change still sends these tags in AddAllTags.
                m_NewTagsToAdd.Clear()
                m_NewTagsSent.Clear()
            End SyncLock
        End If
        m_ConnectState = NewState
        m_SendConnectState = True
    End Sub

    ''' <summary>
    ''' The queues are replaced, not drained, so writes and sync reads still pending are discarded.
    ''' </summary>
    Friend Sub ResetQueues()
        SyncLock m_WriteValuesQueue
            m_WriteValuesQueue = New Concurrent.ConcurrentQueue(Of Object)
        End SyncLock
        SyncLock m_SyncReadQueue
            m_SyncReadQueue = New Concurrent.ConcurrentQueue(Of Object) 'The stored object is an object array {PropertyValue(0)() as Object array,PropertyValue(1)() as Object array}
        End SyncLock
    End Sub
    ''' <summary>
    ''' Returns the count the driver is expected to report on its next call. It stays at its
    ''' starting value until the first GetValuesForDriver call.
    ''' </summary>
    Friend Function CommCount() As Long
        Return m_CommCount
    End Function

    ''' <summary>
    ''' The array holds tag names, values and an Array_of_UDI_Property array with one entry per tag.
    ''' The object-array log indexes all three by tag position, so their lengths must match.
    ''' </summary>
    Friend Sub WriteValues(WriteObjects() As Object)

        m_WriteValuesQueue.Enqueue(WriteObjects)

    End Sub

    ''' <summary>
    ''' Element 0 is the tag names and element 1 the matching property lists, indexed the same way.
    ''' GetValuesForDriver casts each list to a UDI_Property array, so entries of any other type
    ''' make that call return Nothing. A name seen twice keeps the value given last.
    ''' </summary>
    Friend Sub AddTags(TagNamesAndTagList() As Object)
        Dim TagNames As String() = TagNamesAndTagList(0)
        Dim TagList() As Object = TagNamesAndTagList(1)

        'Add the tag(s) to be added on the next communication with the driver (m_NewTagsToAdd).
        '  Also update the total list of tags on the client device(m_AllTagsToAdd).
        For i As Integer = 0 To TagNames.GetLength(0) - 1
            ' Adding a tag cancels its pending removal and any removal already sent but not yet
            ' acknowledged.
            If m_TagsToRemove.ContainsKey(TagNames(i)) Then m_TagsToRemove.Remove(TagNames(i)) 'Remove from RemoveTags list. The new value passed on this call takes precedence. 
            If m_TagsToRemoveSent.ContainsKey(TagNames(i)) Then m_TagsToRemoveSent.Remove(TagNames(i)) 'Remove from the sent list if it is there. 
            If Not m_AllTagsToAdd.ContainsKey(TagNames(i)) Then 'Add to the AllTagsToAdd dictionary list (if it is not already there, else update it)
                m_AllTagsToAdd.Add(TagNames(i), TagList(i))
            Else
                m_AllTagsToAdd(TagNames(i)) = TagList(i)
            End If
            If Not m_NewTagsToAdd.ContainsKey(TagNames(i)) Then 'Add to the NewTagsToAdd dictionary list (if it is not already there, else update it)
                m_NewTagsToAdd.Add(TagNames(i), TagList(i))
            Else
                m_NewTagsToAdd(TagNames(i)) = TagList(i)
            End If
        Next

    End Sub
    ''' <summary>
    ''' After this call, a tag that was sent as an add but not acknowledged is no longer re-added if
    ''' the driver restarts.
    ''' </summary>
    Friend Sub RemoveTags(TagsToRemove() As String)

        'Update the Invoke and Tag lists for tags that are to be removed
        For Each TagName As String In TagsToRemove

            If m_AllTagsToAdd.ContainsKey(TagName) Then
                m_AllTagsToAdd.Remove(TagName)
            End If

            If m_NewTagsToAdd.ContainsKey(TagName) Then
                m_NewTagsToAdd.Remove(TagName)
            End If
            If m_NewTagsSent.ContainsKey(TagName) Then
                m_NewTagsSent.Remove(TagName)
            End If
            If Not m_TagsToRemove.ContainsKey(TagName) Then
                m_TagsToRemove.Add(TagName, TagName)
            End If

        Next

    End Sub
    ''' <summary>
    ''' Each list must be a UDI_Property array. GetValuesForDriver casts every queued entry to that
    ''' type.
    ''' </summary>
    Friend Sub SyncRead(SyncReadLists() As Object)
        For Each ReadList As Object() In SyncReadLists
            m_SyncReadQueue.Enqueue(ReadList)
        Next
    End Sub
    Friend Sub SetUpdateDelegate(ByRef UpdateValueDel As ModuleCommon_Utils.DelegateUDIDriverRawValuesUpdate)
        m_RawValuesDelegate = UpdateValueDel
    End Sub
    ''' <summary>
    ''' If no delegate has been set, the values from the driver are dropped.
    ''' </summary>
    Friend Sub UpdateTagValuesFromDriver(TagValueRows() As Object)
        If m_RawValuesDelegate IsNot Nothing Then
            m_RawValuesDelegate.Invoke(DriverType, MachineName, TagValueRows)
        End If
    End Sub
    ''' <summary>
    ''' Each section sent here stays tracked by a Last-send flag, and for tags by a Sent dictionary,
    ''' until the next call. If the driver then reports the CommCount stored by this call, the
    ''' section counts as accepted. A different count puts the section back in line for sending.
    ''' </summary>
    Friend Function GetValuesForDriver(CommCountFromDriver As Long, GUIDFromDriver As String, VersionFromDriverComm As Integer, UseProtobuf As Boolean) As Object
        'Returns a UDI_Values object (protobuf) or an object array starting with the version and the start instance GUID,
        '   followed by pairs of item name and item value. Returns nothing on an exception.
        '
        '   If the Driver restarts a different GUID is sent by the driver, on the next comm with the driver, after the GUID changes,
        '       the "Connect State" and the full "Add Tags" list are sent to the driver.
        '
        Dim LogTransaction As Boolean = False
        Dim TransactionLoggingMessage As System.Text.StringBuilder
        Dim AtLeastOneItem As Boolean = False
        Try
            Dim GUIDChanged As Boolean = False 'Set to true if the driver's GUID differs from the last GUID received from the driver
            ' Any GUID different from the one stored last counts as a driver restart.
            If GUIDFromDriver <> m_LastGUIDFromDriver Then
                GUIDChanged = True
                m_LastGUIDFromDriver = GUIDFromDriver
                'If the GUID Changes, the the driver sends all it's variables, including the UDI Properties for the communication device so 
                'rather than send the UDI Properties list and then have the driver send them back, the Interface only sends them once the GUID changes
                If m_UDIDriverPropertiesHaveBeenSent Then m_SendUDIDriverProperties = True
            End If

            If m_LastSendIncludedUDIDriverProperties Then
                m_LastSendIncludedUDIDriverProperties = False
                If m_CommCount <> CommCountFromDriver Then
                    'If the driver has accpepted the communication containing the UDI Driver Properties then no need to send again
                    'else if the driver has restarted, then the properties need to be sent to the Driver again (we assume the driver has cleared out its memory)
                    m_SendUDIDriverProperties = True
                End If
            End If

            If m_LastSendAll Then
                m_LastSendAll = False
                ' Forcing GUIDChanged makes this call resend the full AddAllTags list and the
                ' ConnectState.
                If m_CommCount <> CommCountFromDriver Then
                    'If the driver has accpepted a communication containing a full "Add tags" list 
                    'then no need to send again, just correct the CommCount to what the data has been accepted up to
                    'else if the driver has restarted, then the full "Add Tags" list needs to be sent to the Driver again (we assume the driver has cleared out its memory)
                    GUIDChanged = True
                End If
            End If

            If m_LastSendConnectState Then
                m_LastSendConnectState = False
                If m_CommCount <> CommCountFromDriver Then
                    'If the driver has accpepted a communication containing a "Connect State" tag 
                    'then no need to send again, just correct the CommCount to what the data has been accepted up to
                    'else if the driver has restarted, then the "Connect State" tag needs to be sent to the Driver again (we assume the driver has cleared out its memory)
                    m_SendConnectState = True
                End If
            End If

            If m_LastSendNewTags Then
                m_LastSendNewTags = False
                If m_CommCount <> CommCountFromDriver Then
                    'If the driver has accpepted the communication containing the Tags by specifying "add tag" and "sending a new tag value" 
                    'then no need to send again, just correct the CommCount to what the data has been accepted up to
                    'else if the driver has restarted, then the Invoke and Tags to add need to be sent to the driver again (we assume the 
                    'driver has lost all it's data)
                    For Each NewTagsSentEntry As Generic.KeyValuePair(Of String, Object) In m_NewTagsSent
                        If Not m_NewTagsToAdd.ContainsKey(NewTagsSentEntry.Key) Then
                            m_NewTagsToAdd.Add(NewTagsSentEntry.Key, NewTagsSentEntry.Value)
                        End If
                    Next
                Else
                    m_NewTagsSent.Clear()
                End If
            End If
            If m_LastSendRemoveTags Then
                m_LastSendRemoveTags = False
                If m_CommCount <> CommCountFromDriver Then
                    'If the driver has accpepted the communication containing the Tags to remove 
                    'then no need to send again, just correct the CommCount to what the data has been accepted up to
                    'else if the driver has restarted, then the Invoke and Tags to add need to be sent to the driver again (we assume the driver has lost all it's data)
                    For Each TagToRemoveEntry As Generic.KeyValuePair(Of String, Object) In m_TagsToRemoveSent
                        ' A tag re-added after its removal was sent has already been taken out of
                        ' m_TagsToRemoveSent by AddTags. Only removals still wanted are put back
                        ' here.
                        If Not m_TagsToRemove.ContainsKey(TagToRemoveEntry.Key) Then
                            m_TagsToRemove.Add(TagToRemoveEntry.Key, TagToRemoveEntry.Value)
                        End If
                    Next
                Else
                    m_TagsToRemoveSent.Clear()
                End If
            End If

            ' The acknowledgement checks above compare the driver's count against the value stored
            ' on the previous call, so this assignment must come after them. For example, if the
            ' driver reports 5, then 6 is stored. On the next call a report of 6 means the
            ' sections sent now were accepted. Any other number makes them queue again.
            m_CommCount = CommCountFromDriver + 1

            Dim GetValueList As New Generic.List(Of Object)
            Dim BytesList As New Generic.List(Of BrilaRel.GUID_And_Bytes)
            Dim UDIValuesProtobuf As New BrilaRel.UDI_Values

            If UseProtobuf Then
                ' In protobuf form, the version and instance GUID go in header fields instead of
                ' the first two list entries.
                UDIValuesProtobuf.Version = 1
                UDIValuesProtobuf.StartInstanceGUID = ModuleCommon.NewStartInstanceGUID
            Else
                'First values in the array are the version and the New GUID for this running of the interface
                GetValueList.Add(1)
                GetValueList.Add(ModuleCommon.NewStartInstanceGUID)
            End If


            If ModuleCommon.m_LogUDITransactions Then
                LogTransaction = True
                TransactionLoggingMessage = New System.Text.StringBuilder
                TransactionLoggingMessage.AppendLine("Sending Driver:")
                TransactionLoggingMessage.Append(" Driver:")
                TransactionLoggingMessage.AppendLine(DriverType)
                TransactionLoggingMessage.Append(" MachineName:")
                TransactionLoggingMessage.AppendLine(MachineName)
            End If

            ' This must be read before the properties block clears m_SendUDIDriverProperties.
            ' Otherwise a properties send would go out without the ConnectState that accompanies
            ' it.
            Dim SendConnectStateNow As Boolean = m_SendUDIDriverProperties Or GUIDChanged

            If m_SendUDIDriverProperties Then
                SyncLock m_SyncLockForUDIDriverProperties
                    'Load the device's UDI Properties into the communication stream
                    m_SendUDIDriverProperties = False
                    m_UDIDriverPropertiesHaveBeenSent = True
                    m_LastSendIncludedUDIDriverProperties = True
                    If UseProtobuf Then
                        Dim GUIDAndBytes As New BrilaRel.GUID_And_Bytes
                        ' Each section is serialized separately, with its name carried in the GUID
                        ' field. The order is DriverConfig, ConnectState, AddAllTags or AddTags,
                        ' RemoveTags, SyncRead, WriteValues.
                        GUIDAndBytes.GUID = "DriverConfig"
                        Dim ms As New IO.MemoryStream
                        ProtoBuf.Serializer.Serialize(Of BrilaRel.UDI_Property())(ms, m_UDIDriverPropertiesProtobuf)
                        GUIDAndBytes.DataAsBytes = ms.ToArray
                        BytesList.Add(GUIDAndBytes)
                    Else
                        ' In object-array form, each section is a name entry followed by its value
                        ' entry.
                        GetValueList.Add("DriverConfig")
                        If VersionFromDriverComm >= 2 Then
                            GetValueList.Add(m_UDIDriverPropertiesConvertedForType)
                        Else
                            GetValueList.Add(m_UDIDriverProperties)
                        End If
                    End If
                    If LogTransaction AndAlso m_UDIDriverProperties IsNot Nothing Then
                        AtLeastOneItem = True
                        Dim PropertyValue() As Object
                        TransactionLoggingMessage.AppendLine(" DriverConfig:")
                        For Each PropertyValue In m_UDIDriverProperties
                            TransactionLoggingMessage.Append("  Name: ")
                            TransactionLoggingMessage.AppendLine(CType(PropertyValue(0), String))
                            TransactionLoggingMessage.Append("  Desc: ")
                            TransactionLoggingMessage.AppendLine(CType(PropertyValue(1), String))
                            TransactionLoggingMessage.Append("  Units: ")
                            TransactionLoggingMessage.AppendLine(PropertyValue(7)) 'Update for new "Unit" Entry
                            TransactionLoggingMessage.Append("  Value: ")
                            ' The value may be Nothing. The catch keeps a failing ToString from
                            ' aborting the send just to write a log line.
                            Try
                                TransactionLoggingMessage.AppendLine(PropertyValue(4).ToString)
                            Catch ex As Exception
                                TransactionLoggingMessage.AppendLine("Exception: " & ex.Message)
                            End Try
                            TransactionLoggingMessage.AppendLine("")
                        Next
                    End If
                End SyncLock
            End If

            If SendConnectStateNow Then
                'Send the Connect State
                m_SendConnectState = False
                If UseProtobuf Then
                    Dim GUIDAndBytes As New BrilaRel.GUID_And_Bytes
                    GUIDAndBytes.GUID = "ConnectState"
                    Dim ms As New IO.MemoryStream
                    ProtoBuf.Serializer.Serialize(Of Boolean)(ms, m_ConnectState)
                    GUIDAndBytes.DataAsBytes = ms.ToArray
                    BytesList.Add(GUIDAndBytes)
                Else
                    GetValueList.Add("ConnectState")
                    GetValueList.Add(m_ConnectState)
                End If
                If LogTransaction Then
                    AtLeastOneItem = True
                    TransactionLoggingMessage.Append(" Connect State: ")
                    TransactionLoggingMessage.AppendLine(m_ConnectState.ToString)
                End If
            End If

            If GUIDChanged Then

                'Send the AllTags List has been sent then there is no need to send the NewTagsList
                m_NewTagsToAdd.Clear()

                ' The Count check guards the array below. A Count of zero would otherwise make the
                ' upper bound -1.
                If m_AllTagsToAdd.Count > 0 Then
                    m_LastSendAll = True

                    If LogTransaction Then
                        AtLeastOneItem = True
                        TransactionLoggingMessage.AppendLine(" AddAllTags:")
                    End If

                    If UseProtobuf Then
                        Dim ToAddProtobuf(m_AllTagsToAdd.Count - 1) As BrilaRel.Array_of_UDI_Property
                        Dim i As Integer = 0
                        For Each NewTagsEntry As Generic.KeyValuePair(Of String, Object) In m_AllTagsToAdd
                            Dim NewTag As New BrilaRel.Array_of_UDI_Property
                            ' The stored value must be a UDI_Property array, or the cast throws
                            ' and the whole call returns Nothing.
                            Dim Properties() As BrilaRel.UDI_Property = NewTagsEntry.Value
                            NewTag.Properties = Properties
                            ToAddProtobuf(i) = NewTag
                            i = i + 1
                            If LogTransaction Then
                                For Each Property_ As BrilaRel.UDI_Property In Properties
                                    TransactionLoggingMessage.Append("  Name: ")
                                    TransactionLoggingMessage.AppendLine(Property_.Name)
                                    TransactionLoggingMessage.Append("  Desc: ")
                                    TransactionLoggingMessage.AppendLine(Property_.Description)
                                    TransactionLoggingMessage.Append("  Value: ")
                                    Try
                                        TransactionLoggingMessage.AppendLine(Property_.OASValue.GetValue.ToString)
                                    Catch ex As Exception
                                        TransactionLoggingMessage.AppendLine("Exception: " & ex.Message)
                                    End Try
                                    TransactionLoggingMessage.AppendLine("")
                                Next
                            End If
                        Next
                        Dim GUIDAndBytes As New BrilaRel.GUID_And_Bytes
                        GUIDAndBytes.GUID = "AddAllTags"
                        Dim ms As New IO.MemoryStream
                        ProtoBuf.Serializer.Serialize(Of BrilaRel.Array_of_UDI_Property())(ms, ToAddProtobuf)
                        GUIDAndBytes.DataAsBytes = ms.ToArray
                        BytesList.Add(GUIDAndBytes)
                    Else

                        Dim ToAdd(m_AllTagsToAdd.Count - 1) As Object
                        Dim i As Integer = 0
                        For Each NewTagsEntry As Generic.KeyValuePair(Of String, Object) In m_AllTagsToAdd
                            Dim Properties() As BrilaRel.UDI_Property = NewTagsEntry.Value
                            ' A tag with no properties gives an upper bound of -1, which in Visual
                            ' Basic is an empty array.
                            Dim PropertiesToAdd(Properties.Length - 1) As Object
                            For j As Integer = 0 To Properties.Length - 1
                                Dim OneProperty(7) As Object '8 values per property
                                ' The entry order is Name, Description, Help, Type, Value,
                                ' InputType, Binding, Units. The DriverConfig log reads Units at
                                ' index 7.
                                OneProperty(0) = Properties(j).Name
                                OneProperty(1) = Properties(j).Description
                                OneProperty(2) = Properties(j).Help
                                If VersionFromDriverComm >= 2 Then
                                    OneProperty(3) = Properties(j).PropertyType
                                Else
                                    ' Drivers below version 2 get the type converted from its
                                    ' string name.
                                    OneProperty(3) = ModuleCommon_Utils.ConvertStringToType(Properties(j).PropertyType)
                                End If
                                OneProperty(4) = Properties(j).OASValue.GetValue
                                OneProperty(5) = Properties(j).InputType
                                OneProperty(6) = Properties(j).Binding
                                OneProperty(7) = Properties(j).Units
                                PropertiesToAdd(j) = OneProperty
                                If LogTransaction Then
                                    AtLeastOneItem = True
                                    TransactionLoggingMessage.Append("  Name: ")
                                    TransactionLoggingMessage.AppendLine(Properties(j).Name)
                                    TransactionLoggingMessage.Append("  Desc: ")
                                    TransactionLoggingMessage.AppendLine(Properties(j).Description)
                                    TransactionLoggingMessage.Append("  Value: ")
                                    Try
                                        TransactionLoggingMessage.AppendLine(Properties(j).OASValue.GetValue.ToString)
                                    Catch ex As Exception
                                        TransactionLoggingMessage.AppendLine("Exception: " & ex.Message)
                                    End Try
                                    TransactionLoggingMessage.AppendLine("")
                                End If
                            Next
                            ToAdd(i) = PropertiesToAdd
                            i = i + 1
                        Next
                        GetValueList.Add("AddAllTags")
                        If VersionFromDriverComm < 2 Then
                            For Each Instance() As Object In ToAdd
                                For Each Property_() As Object In Instance
                                    If Property_(3).GetType Is GetType(String) Then
                                        Property_(3) = ModuleCommon_Utils.ConvertStringToType(CStr(Property_(3)))
                                    End If
                                Next
                            Next
                        End If
                        GetValueList.Add(ToAdd)
                    End If
                End If

            Else

                'If ALL TagsAdd were NOT SENT, then send the NewTagsList (if there still is a list to send)

                If m_SendConnectState Then
                    'Send the Connect State
                    m_SendConnectState = False
                    m_LastSendConnectState = True
                    If UseProtobuf Then
                        Dim GUIDAndBytes As New BrilaRel.GUID_And_Bytes
                        GUIDAndBytes.GUID = "ConnectState"
                        Dim ms As New IO.MemoryStream
                        ProtoBuf.Serializer.Serialize(Of Boolean)(ms, m_ConnectState)
                        GUIDAndBytes.DataAsBytes = ms.ToArray
                        BytesList.Add(GUIDAndBytes)
                    Else
                        GetValueList.Add("ConnectState")
                        GetValueList.Add(m_ConnectState)
                    End If
                    If LogTransaction Then
                        AtLeastOneItem = True
                        TransactionLoggingMessage.Append(" Connect State: ")
                        TransactionLoggingMessage.AppendLine(m_ConnectState.ToString)
                    End If
                End If

                If m_NewTagsToAdd.Count > 0 Then
                    'Send the TagsToAdd list
                    'Add to NewTagsToSend list
                    For Each NewTagsEntry As Generic.KeyValuePair(Of String, Object) In m_NewTagsToAdd
                        If Not m_NewTagsSent.ContainsKey(NewTagsEntry.Key) Then
                            m_NewTagsSent.Add(NewTagsEntry.Key, NewTagsEntry.Value)
                        Else
                            m_NewTagsSent(NewTagsEntry.Key) = NewTagsEntry.Value
                        End If
                    Next
                    ' The pending list is cleared only after its entries were merged into
                    ' m_NewTagsSent, so they stay tracked until acknowledged.
                    m_NewTagsToAdd.Clear()
                    If LogTransaction Then
                        AtLeastOneItem = True
                        TransactionLoggingMessage.AppendLine(" AddTags:")
                    End If

                    If UseProtobuf Then
                        ' The array is built from m_NewTagsSent, not from the just-cleared pending
                        ' list. Every AddTags message therefore repeats all adds not yet
                        ' acknowledged, along with the new ones.
                        Dim ToAddProtobuf(m_NewTagsSent.Count - 1) As BrilaRel.Array_of_UDI_Property
                        Dim i As Integer = 0
                        For Each NewTagsEntry As Generic.KeyValuePair(Of String, Object) In m_NewTagsSent
                            Dim NewTag As New BrilaRel.Array_of_UDI_Property
                            Dim Properties() As BrilaRel.UDI_Property = NewTagsEntry.Value
                            NewTag.Properties = Properties
                            ToAddProtobuf(i) = NewTag
                            i = i + 1
                            If LogTransaction Then
                                For Each Property_ As BrilaRel.UDI_Property In Properties
                                    TransactionLoggingMessage.Append("  Name: ")
                                    TransactionLoggingMessage.AppendLine(Property_.Name)
                                    TransactionLoggingMessage.Append("  Desc: ")
                                    TransactionLoggingMessage.AppendLine(Property_.Description)
                                    TransactionLoggingMessage.Append("  Value: ")
                                    Try
                                        TransactionLoggingMessage.AppendLine(Property_.OASValue.GetValue.ToString)
                                    Catch ex As Exception
                                        TransactionLoggingMessage.AppendLine("Exception: " & ex.Message)
                                    End Try
                                    TransactionLoggingMessage.AppendLine("")
                                Next
                            End If
                        Next
                        Dim GUIDAndBytes As New BrilaRel.GUID_And_Bytes
                        GUIDAndBytes.GUID = "AddTags"
                        Dim ms As New IO.MemoryStream
                        ProtoBuf.Serializer.Serialize(Of BrilaRel.Array_of_UDI_Property())(ms, ToAddProtobuf)
                        GUIDAndBytes.DataAsBytes = ms.ToArray
                        BytesList.Add(GUIDAndBytes)
                    Else

                        Dim ToAdd(m_NewTagsSent.Count - 1) As Object
                        Dim i As Integer = 0
                        For Each NewTagsEntry As Generic.KeyValuePair(Of String, Object) In m_NewTagsSent
                            Dim Properties() As BrilaRel.UDI_Property = NewTagsEntry.Value
                            Dim PropertiesToAdd(Properties.Length - 1) As Object
                            For j As Integer = 0 To Properties.Length - 1
                                Dim OneProperty(7) As Object '8 values per property
                                OneProperty(0) = Properties(j).Name
                                OneProperty(1) = Properties(j).Description
                                OneProperty(2) = Properties(j).Help
                                If VersionFromDriverComm >= 2 Then
                                    OneProperty(3) = Properties(j).PropertyType
                                Else
                                    OneProperty(3) = ModuleCommon_Utils.ConvertStringToType(Properties(j).PropertyType)
                                End If
                                OneProperty(4) = Properties(j).OASValue.GetValue
                                OneProperty(5) = Properties(j).InputType
                                OneProperty(6) = Properties(j).Binding
                                OneProperty(7) = Properties(j).Units
                                PropertiesToAdd(j) = OneProperty
                                If LogTransaction Then
                                    AtLeastOneItem = True
                                    TransactionLoggingMessage.Append("  Name: ")
                                    TransactionLoggingMessage.AppendLine(Properties(j).Name)
                                    TransactionLoggingMessage.Append("  Desc: ")
                                    TransactionLoggingMessage.AppendLine(Properties(j).Description)
                                    TransactionLoggingMessage.Append("  Value: ")
                                    Try
                                        TransactionLoggingMessage.AppendLine(Properties(j).OASValue.GetValue.ToString)
                                    Catch ex As Exception
                                        TransactionLoggingMessage.AppendLine("Exception: " & ex.Message)
                                    End Try
                                    TransactionLoggingMessage.AppendLine("")
                                End If
                            Next
                            ToAdd(i) = PropertiesToAdd
                            i = i + 1
                        Next
                        GetValueList.Add("AddTags")
                        If VersionFromDriverComm < 2 Then
                            For Each Instance() As Object In ToAdd
                                For Each Property_() As Object In Instance
                                    If Property_(3).GetType Is GetType(String) Then
                                        Property_(3) = ModuleCommon_Utils.ConvertStringToType(CStr(Property_(3)))
                                    End If
                                Next
                            Next
                        End If
                        GetValueList.Add(ToAdd)
                    End If
                    ' Set last, so the next call checks acknowledgement only when an AddTags
                    ' section actually went out.
                    m_LastSendNewTags = True
                End If
            End If

            ' Removals go out in both the GUID-change branch and the normal branch.
            If m_TagsToRemove.Count > 0 Then
                'Send the TagsToRemove list
                For Each TagsToRemoveEntry As Generic.KeyValuePair(Of String, Object) In m_TagsToRemove
                    If Not m_TagsToRemoveSent.ContainsKey(TagsToRemoveEntry.Key) Then
                        m_TagsToRemoveSent.Add(TagsToRemoveEntry.Key, TagsToRemoveEntry.Value)
                    Else
                        m_TagsToRemoveSent(TagsToRemoveEntry.Key) = TagsToRemoveEntry.Value
                    End If
                Next
                m_TagsToRemove.Clear()
                ' The keys come from m_TagsToRemoveSent, so each RemoveTags message carries every
                ' removal not yet acknowledged, plus the new ones.
                Dim ToRemove(m_TagsToRemoveSent.Count - 1) As String
                m_TagsToRemoveSent.Keys.CopyTo(ToRemove, 0)

                If UseProtobuf Then
                    Dim GUIDAndBytes As New BrilaRel.GUID_And_Bytes
                    GUIDAndBytes.GUID = "RemoveTags"
                    Dim ms As New IO.MemoryStream
                    ProtoBuf.Serializer.Serialize(Of String())(ms, ToRemove)
                    GUIDAndBytes.DataAsBytes = ms.ToArray
                    BytesList.Add(GUIDAndBytes)
                Else
                    GetValueList.Add("RemoveTags")
                    GetValueList.Add(ToRemove)
                End If

                If LogTransaction AndAlso ToRemove IsNot Nothing Then
                    AtLeastOneItem = True
                    TransactionLoggingMessage.AppendLine(" RemoveTags:")
                    For Each Tag As String In ToRemove
                        TransactionLoggingMessage.Append("  Tag: ")
                        TransactionLoggingMessage.AppendLine(Tag)
                    Next
                End If

                ' This makes the next call either clear m_TagsToRemoveSent or put its entries back
                ' into m_TagsToRemove.
                m_LastSendRemoveTags = True
            End If

            If m_SyncReadQueue.Count > 0 Then
                'Send the SyncRead Properties

                If LogTransaction Then
                    AtLeastOneItem = True
                    TransactionLoggingMessage.AppendLine(" SyncRead:")
                End If

                Dim SyncReadDrained As New Generic.List(Of Object)
                Dim SyncReadItem As Object = Nothing
                While m_SyncReadQueue.TryDequeue(SyncReadItem) 'Note, all adds to the queue that happen after the queue is emptied are kept in the queue for the next time
                    SyncReadDrained.Add(SyncReadItem)
                End While
                Dim SyncReadValues() As Object = SyncReadDrained.ToArray

                If UseProtobuf Then
                    Dim SyncReadProtobuf(SyncReadValues.Length - 1) As BrilaRel.Array_of_UDI_Property
                    For i As Integer = 0 To SyncReadValues.Length - 1
                        Dim NewTag As New BrilaRel.Array_of_UDI_Property
                        ' Every queued sync read must be a UDI_Property array, as required by
                        ' SyncRead.
                        Dim Properties() As BrilaRel.UDI_Property = SyncReadValues(i)
                        NewTag.Properties = Properties
                        SyncReadProtobuf(i) = NewTag
                        If LogTransaction Then
                            For Each Property_ As BrilaRel.UDI_Property In Properties
                                TransactionLoggingMessage.Append("  Name: ")
                                TransactionLoggingMessage.AppendLine(Property_.Name)
                                TransactionLoggingMessage.Append("  Desc: ")
                                TransactionLoggingMessage.AppendLine(Property_.Description)
                                TransactionLoggingMessage.Append("  Value: ")
                                Try
                                    TransactionLoggingMessage.AppendLine(Property_.OASValue.GetValue.ToString)
                                Catch ex As Exception
                                    TransactionLoggingMessage.AppendLine("Exception: " & ex.Message)
                                End Try
                                TransactionLoggingMessage.AppendLine("")
                            Next
                        End If
                    Next
                    Dim GUIDAndBytes As New BrilaRel.GUID_And_Bytes
                    GUIDAndBytes.GUID = "SyncRead"
                    Dim ms As New IO.MemoryStream
                    ProtoBuf.Serializer.Serialize(Of BrilaRel.Array_of_UDI_Property())(ms, SyncReadProtobuf)
                    GUIDAndBytes.DataAsBytes = ms.ToArray
                    BytesList.Add(GUIDAndBytes)
                    If LogTransaction Then 'Write out new Tags added
                        For Each NewTagsEntry As Generic.KeyValuePair(Of String, Object) In m_NewTagsSent
                            For Each Property_ As BrilaRel.UDI_Property In CType(NewTagsEntry.Value, BrilaRel.UDI_Property())
                                TransactionLoggingMessage.Append("  Name: ")
                                TransactionLoggingMessage.AppendLine(Property_.Name)
                                TransactionLoggingMessage.Append("  Desc: ")
                                TransactionLoggingMessage.AppendLine(Property_.Description)
                                TransactionLoggingMessage.Append("  Value: ")
                                Try
                                    TransactionLoggingMessage.AppendLine(Property_.OASValue.GetValue.ToString)
                                Catch ex As Exception
                                    TransactionLoggingMessage.AppendLine("Exception: " & ex.Message)
                                End Try
                                TransactionLoggingMessage.AppendLine("")
                            Next
                        Next
                    End If
                Else

                    Dim SyncReadList(SyncReadValues.Length - 1) As Object
                    For i As Integer = 0 To SyncReadValues.Length - 1
                        Dim Properties() As BrilaRel.UDI_Property = SyncReadValues(i)
                        Dim PropertiesToAdd(Properties.Length - 1) As Object
                        For j As Integer = 0 To Properties.Length - 1
                            Dim OneProperty(7) As Object '8 values per property
                            OneProperty(0) = Properties(j).Name
                            OneProperty(1) = Properties(j).Description
                            OneProperty(2) = Properties(j).Help
                            If VersionFromDriverComm >= 2 Then
                                OneProperty(3) = Properties(j).PropertyType
                            Else
                                OneProperty(3) = ModuleCommon_Utils.ConvertStringToType(Properties(j).PropertyType)
                            End If
                            OneProperty(4) = Properties(j).OASValue.GetValue
                            OneProperty(5) = Properties(j).InputType
                            OneProperty(6) = Properties(j).Binding
                            OneProperty(7) = Properties(j).Units
                            PropertiesToAdd(j) = OneProperty
                            If LogTransaction Then
                                AtLeastOneItem = True
                                TransactionLoggingMessage.Append("  Name: ")
                                TransactionLoggingMessage.AppendLine(Properties(j).Name)
                                TransactionLoggingMessage.Append("  Desc: ")
                                TransactionLoggingMessage.AppendLine(Properties(j).Description)
                                TransactionLoggingMessage.Append("  Value: ")
                                Try
                                    TransactionLoggingMessage.AppendLine(Properties(j).OASValue.GetValue.ToString)
                                Catch ex As Exception
                                    TransactionLoggingMessage.AppendLine("Exception: " & ex.Message)
                                End Try
                                TransactionLoggingMessage.AppendLine("")
                            End If
                        Next
                        SyncReadList(i) = PropertiesToAdd
                    Next
                    GetValueList.Add("SyncRead")
                    GetValueList.Add(SyncReadList)
                End If
            End If

            If m_WriteValuesQueue.Count > 0 Then
                'Send WriteValues
                If LogTransaction Then
                    AtLeastOneItem = True
                    TransactionLoggingMessage.AppendLine(" WriteValues:")
                End If

                'Copy the queue into the object array

                Dim WriteValuesDrained As New Generic.List(Of Object)
                Dim WriteValuesItem As Object = Nothing
                While m_WriteValuesQueue.TryDequeue(WriteValuesItem) 'Note, all adds to the queue that happen after the queue is emptied are kept in the queue for the next time
                    WriteValuesDrained.Add(WriteValuesItem)
                End While
                Dim ValuesToWrite() As Object = WriteValuesDrained.ToArray

                If UseProtobuf Then

                    Dim WriteValuesProtobuf(ValuesToWrite.Length - 1) As BrilaRel.UDI_WriteValues
                    For i As Integer = 0 To ValuesToWrite.Length - 1
                        Dim ShortWriteValue As Object() = ValuesToWrite(i)
                        Dim NewUDIWriteValues As New BrilaRel.UDI_WriteValues
                        Dim TagNames() As String = ShortWriteValue(0)
                        Dim VToSend() As Object = ShortWriteValue(1)
                        Dim Properties() As BrilaRel.Array_of_UDI_Property = ShortWriteValue(2)
                        NewUDIWriteValues.TagNames = TagNames
                        ' There is one OAS_Value per value. Index k also reads TagNames, so a
                        ' shorter name array throws when logging is on.
                        Dim OASvals(VToSend.Length - 1) As BrilaRel.OAS_Value
                        For k As Integer = 0 To VToSend.Length - 1
                            OASvals(k) = New BrilaRel.OAS_Value(VToSend(k))
                            If LogTransaction Then
                                TransactionLoggingMessage.Append("  Tag: ")
                                TransactionLoggingMessage.AppendLine(TagNames(k))
                                TransactionLoggingMessage.Append("  Value: ")
                                Try
                                    TransactionLoggingMessage.AppendLine(VToSend(k).ToString)
                                Catch ex As Exception
                                    TransactionLoggingMessage.AppendLine("Exception: " & ex.Message)
                                End Try
                                TransactionLoggingMessage.AppendLine("")
                            End If
                        Next
                        NewUDIWriteValues.OASValues = OASvals
                        NewUDIWriteValues.ArrayOfUDIProperties = Properties
                        WriteValuesProtobuf(i) = NewUDIWriteValues
                    Next
                    Dim GUIDAndBytes As New BrilaRel.GUID_And_Bytes
                    GUIDAndBytes.GUID = "WriteValues"
                    Dim ms As New IO.MemoryStream
                    ProtoBuf.Serializer.Serialize(Of BrilaRel.UDI_WriteValues())(ms, WriteValuesProtobuf)
                    GUIDAndBytes.DataAsBytes = ms.ToArray
                    BytesList.Add(GUIDAndBytes)
                Else

                    'Convert the .NET property into a array of property values, but do not convert the values then send 
                    For i As Integer = 0 To ValuesToWrite.Length - 1
                        Dim ShortWriteValue As Object() = ValuesToWrite(i)
                        Dim Properties() As BrilaRel.Array_of_UDI_Property = ShortWriteValue(2)
                        Dim PArray(Properties.Length - 1) As Object
                        For k As Integer = 0 To Properties.Length - 1
                            Dim OneInstance() As BrilaRel.UDI_Property = Properties(k).Properties
                            Dim OneArray(OneInstance.Length - 1) As Object
                            For m As Integer = 0 To OneInstance.Length - 1
                                ' Write-value properties use six entries (Name, Description, Help,
                                ' Type, Value, InputType). They have no Binding or Units, unlike
                                ' the eight-entry form used for tag adds.
                                Dim OneProperty(5) As Object
                                OneProperty(0) = OneInstance(m).Name ''Property Name
                                OneProperty(1) = OneInstance(m).Description 'Property Description
                                OneProperty(2) = OneInstance(m).Help 'Property Help
                                If VersionFromDriverComm >= 2 Then
                                    OneProperty(3) = OneInstance(m).PropertyType() 'Property Type 
                                Else
                                    OneProperty(3) = ModuleCommon_Utils.ConvertStringToType(OneInstance(m).PropertyType())
                                End If
                                OneProperty(4) = OneInstance(m).OASValue.GetValue() 'Property Value
                                OneProperty(5) = OneInstance(m).InputType() 'Property Input Type
                                OneArray(m) = OneProperty
                            Next
                            PArray(k) = OneArray
                        Next
                        ' Element 2 of the queued array is replaced in place, so the array passed
                        ' to WriteValues now holds object arrays instead of Array_of_UDI_Property.
                        ShortWriteValue(2) = PArray
                        ValuesToWrite(i) = ShortWriteValue
                    Next
                    GetValueList.Add("WriteValues")
                    GetValueList.Add(ValuesToWrite)

                    If LogTransaction AndAlso ValuesToWrite IsNot Nothing Then
                        AtLeastOneItem = True
                        For Each ShortWriteValue As Object() In ValuesToWrite
                            Dim TagNames() As String = ShortWriteValue(0)
                            Dim VToSend() As Object = ShortWriteValue(1)
                            Dim Properties() As Object = ShortWriteValue(2)
                            For j As Integer = 0 To TagNames.GetLength(0) - 1
                                TransactionLoggingMessage.Append("  Tag: ")
                                TransactionLoggingMessage.AppendLine(TagNames(j))
                                TransactionLoggingMessage.Append("  Value: ")
                                Try
                                    TransactionLoggingMessage.AppendLine(VToSend(j).ToString)
                                Catch ex As Exception
                                    TransactionLoggingMessage.AppendLine("Exception: " & ex.Message)
                                End Try
                                TransactionLoggingMessage.AppendLine("  Properties:")
                                Dim Proper() As Object = Properties(j)
                                For Each Propert As Object In Proper
                                    Dim PropertyValue() As Object = Propert
                                    TransactionLoggingMessage.Append("   Name: ")
                                    TransactionLoggingMessage.AppendLine(CType(PropertyValue(0), String))
                                    TransactionLoggingMessage.Append("   Desc: ")
                                    TransactionLoggingMessage.AppendLine(CType(PropertyValue(1), String))
                                    TransactionLoggingMessage.Append("   Value: ")
                                    Try
                                        TransactionLoggingMessage.AppendLine(PropertyValue(4).ToString)
                                    Catch ex As Exception
                                        TransactionLoggingMessage.AppendLine("Exception: " & ex.Message)
                                    End Try
                                    TransactionLoggingMessage.AppendLine("")
                                Next
                            Next
                        Next
                    End If
                End If
            End If

            ' Nothing is logged for a call that sent no section, even though the header was built.
            If LogTransaction And AtLeastOneItem Then
                TransactionLoggingMessage.AppendLine("")
                OASLogs.LogUDITransaction(TransactionLoggingMessage.ToString)
            End If

            If UseProtobuf Then
                UDIValuesProtobuf.GUIDAndBytes = BytesList.ToArray
                Return UDIValuesProtobuf
            Else
                Return GetValueList.ToArray
            End If
        Catch ex As Exception
            ' When the call fails, the part of the log built before the failure is still written.
            If LogTransaction And AtLeastOneItem AndAlso TransactionLoggingMessage IsNot Nothing Then
                TransactionLoggingMessage.AppendLine("")
                OASLogs.LogUDITransaction(TransactionLoggingMessage.ToString)
            End If
            ' Nothing is returned, but changes already made in this call stay in place. These
            ' include flags cleared, pending lists merged into the Sent lists and queues swapped
            ' out. Items drained before the failure are not put back.
            Return Nothing
        End Try

    End Function

End Class
