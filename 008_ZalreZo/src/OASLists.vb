Option Explicit On

Partial Friend Class OASLists

#Region "GLOBAL INSTANTIATIONS"

    ''' <summary>
    ''' Adding a name already present is ignored; matching is case-sensitive.
    ''' </summary>
    Friend Shared AddClientItemsList As New HashSet(Of String)

    Friend Shared SyncReadTagsValueList As New HashSet(Of String)

    Friend Shared SyncReadTagsValueHashtable As New Dictionary(Of String, Object)

    Friend Shared SyncReadTagsHighHighHashtable As New Dictionary(Of String, Object)

    Friend Shared SyncReadTagsHighHashtable As New Dictionary(Of String, Object)

    Friend Shared SyncReadTagsLowHashtable As New Dictionary(Of String, Object)

    Friend Shared SyncReadTagsLowLowHashtable As New Dictionary(Of String, Object)

    Friend Shared SyncReadTagsDigitalHashtable As New Dictionary(Of String, Object)

    Friend Shared SyncReadTagsROCHashtable As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Fills the shared name lists once per process. RESTNames_To_CSVNames maps each tag
    ''' property's REST name (parameter and property joined by "_", as in "Value_DataType",
    ''' the names of the tag property definitions) to the CSV column heading the engine reads
    ''' and writes ("Value - Data Type"); "TagName" maps to the "Tag" column. Where two
    ''' headings set one property ("- Desc" and "- Alarm Text") the first listed is kept.
    ''' </summary>
    Friend Shared Sub SetupLists()

        OASTags.SetupCSVParameterLists()

        ' The connection settings the Value parameter posts to clients (driver interface, Modbus,
        ' OPC UA, database and enumeration items). ClassTag.AddClientItems hands these names to
        ' Value, since no prefix and no name in ClassTag.RefreshValues routes them there.
        SyncLock AddClientItemsList
            For Each ConnectionParameter As String In {"ABLogixDataType", "AcknowledgeAlarmsEnable", "AcknowledgeAlarmsGroups",
                    "DriverInterface", "DriverInterfaceDeviceReadTag", "DriverInterfaceEnableComm", "DriverInterfaceEnableCommTag", "DriverInterfaceEnableDeviceRead",
                    "DriverInterfaceKeepItemOnScan", "DriverInterfacePollingRate", "EnumeratedIndex", "FieldDataType", "FieldName", "IsWriteOnly",
                    "ModbusAddress", "ModbusBitPosition", "ModbusByteSwap", "ModbusDataType", "ModbusDeviceAddress", "ModbusLittleEndian", "ModbusMaxBitsPerPacket",
                    "ModbusMaxWordsPerPacket", "ModbusMemoryType", "ModbusNumberOfWordsForString", "ModbusWordSwap", "ModbusZeroBasedAddressing",
                    "OPCEnableComm", "OPCEnableCommTag", "OPCUADiscardOldest", "OPCUAIdType", "OPCUANamespace", "OPCUANodeID", "OPCUAQueueSize",
                    "OPCUARegisterNodeID", "OPCUASamplingInterval", "OPCUAStructureConversion", "OrderByString", "QualityStatsResetByTag", "QualityStatsResetTag",
                    "TableName", "TagForOrderByString", "TagForTableName", "TagForWhereString", "UseEnumeratedIndex", "UseTagValueForOrderByString",
                    "UseTagValueForTableName", "UseTagValueForWhereString", "WhereString"}
                AddClientItemsList.Add(ConnectionParameter)
            Next
        End SyncLock

        SyncLock ModuleCommon.RESTNames_To_CSVNames
            If ModuleCommon.RESTNames_To_CSVNames.Count > 0 Then Exit Sub
            ModuleCommon.RESTNames_To_CSVNames.Add("TagName", "Tag")
            SyncLock OASTags.m_CSVImportTagPropertyNames
                For Each heading As KeyValuePair(Of String, Object) In OASTags.m_CSVImportTagPropertyNames
                    Dim names As ClassCSVParameterAndPropertyName = CType(heading.Value, ClassCSVParameterAndPropertyName)
                    If names.ParameterName = "Tag" Then Continue For
                    Dim restName As String = names.ParameterName & "_" & names.PropertyName
                    If Not ModuleCommon.RESTNames_To_CSVNames.ContainsKey(restName) Then
                        ModuleCommon.RESTNames_To_CSVNames.Add(restName, heading.Key)
                    End If
                Next
            End SyncLock
        End SyncLock

    End Sub

    Friend Shared Function RESTNamesToCSVNamesForTests() As Dictionary(Of String, Object)

        ' SetupLists runs only while the map is empty, so a filled map is never rebuilt.
        If ModuleCommon.RESTNames_To_CSVNames.Count = 0 Then
            Call SetupLists()
        End If

        ' Callers get the shared instance, so a test that changes it changes it for all users.
        Return ModuleCommon.RESTNames_To_CSVNames

    End Function

#End Region

End Class
