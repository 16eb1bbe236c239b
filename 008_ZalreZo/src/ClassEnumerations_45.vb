''' <summary>
''' Holds four enumerations and a lazily built list of column definitions for alarm records.
''' LoggingTypeTypes_45, DBProviderTypes_45 and ConnectionStateTypes_45 are plain sets with implicit
''' numbering. FieldNames1_45 numbers the alarm columns, so subtracting one from a member gives that
''' column's index in the list returned by GetAlarmFieldNames. That method fills the AlarmFieldNames
''' field on its first call and returns the same list object on later calls. Whatever the first call
''' puts in the list is therefore what this instance reports from then on.
''' </summary>
Public Class ClassEnumerations_45

    ''' <summary>
    ''' Members take implicit values from 0 in declaration order. Inserting or reordering members
    ''' changes the number of every later one, so add new members at the end wherever values are
    ''' stored or compared as numbers.
    ''' </summary>
    Public Enum LoggingTypeTypes_45

        ''' <summary>
        ''' Continuous is 0, so it is also the value of any unassigned variable of this type.
        ''' </summary>
        Continuous
        EventDriven
        SpecificTimeOfDay
        DataChangeNarrow
        Merlin
        DataChangeRow
        Snapshot
        ContinuousNarrow
        ''' <summary>
        ''' EventDrivenNarrow is 8. A member appended after it would take 9 and leave every stored
        ''' value unchanged.
        ''' </summary>
        EventDrivenNarrow

    End Enum

    ''' <summary>
    ''' Values are implicit from 0, so SQLServerDesktop_MDSE is also the default value of an
    ''' unassigned variable of this type.
    ''' </summary>
    Public Enum DBProviderTypes_45
        SQLServerDesktop_MDSE
        SQLServer
        MSAccess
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
        ''' <summary>
        ''' InfluxDBv2 is a separate member with value 13, one after InfluxDB at 12, so a check that
        ''' compares only against InfluxDB will not match it.
        ''' </summary>
        InfluxDBv2
        Redshift
        ''' <summary>
        ''' Firebase is 15, the highest value, because sixteen members are counted from 0.
        ''' </summary>
        Firebase
    End Enum

    ''' <summary>
    ''' NotIntialized is 0, so it is the state of any variable of this type that has not been
    ''' assigned.
    ''' </summary>
    Public Enum ConnectionStateTypes_45
        NotIntialized
        Closed
        Open
        Pending
        ''' <summary>
        ''' The error states form one block, from ErrorCreatingDB = 4 through ErrorWritingValues =
        ''' 9. A numeric test such as "value &gt;= 4" finds every error only while all of them stay
        ''' last and together.
        ''' </summary>
        ErrorCreatingDB
        ErrorOpeningDB
        ErrorCreatingTable
        ErrorCreatingFields
        ErrorCreatingStoredProcedure
        ''' <summary>
        ''' ErrorWritingValues is 9, so a state stored as a number ranges from 0 to 9.
        ''' </summary>
        ErrorWritingValues
    End Enum

    ''' <summary>
    ''' Numbered from 1, so no member equals the default value 0. Each value is the 1-based position
    ''' of its column in GetAlarmFieldNames. For example, Priority = 4 is list index 3.
    ''' </summary>
    Public Enum FieldNames1_45
        ''' <summary>
        ''' Both branches of GetAlarmFieldNames add AlarmID first, at list index 0. Its value of 1
        ''' therefore maps to index 0.
        ''' </summary>
        AlarmID = 1
        AlarmType = 2
        AlarmGroup = 3
        Priority = 4
        AlarmText = 5
        Active = 6
        Acked = 7
        TimeDelay = 8
        AlarmValue = 9
        ClearedValue = 10
        AlarmDateTime = 11
        ClearedDateTime = 12
        AckedDateTime = 13
        AckedUser = 14
        Units = 15
        AlarmLimit = 16
        Document = 17
        Comment = 18
        EquipmentType = 19
        BuildingNumber = 20
        ''' <summary>
        ''' Zone_Column matches the identifier "Zone_Column", or "zone_column" in lower case, used
        ''' for this column in the list, including the suffix.
        ''' </summary>
        Zone_Column = 21
        Level = 22
        ID = 23
        ClassName = 24
        Category = 25
        Manufacturer = 26
        ''' <summary>
        ''' AlarmGUID = 27 equals the number of Add calls in each branch. A new column needs a
        ''' member here and an Add call at the same position in both branches.
        ''' </summary>
        AlarmGUID = 27
    End Enum

    ''' <summary>
    ''' Cached per instance of this class, and public, so any caller can replace or change the
    ''' shared list.
    ''' </summary>
    Public AlarmFieldNames As List(Of TableColumn)
    ''' <summary>
    ''' The list is built only on the first call. Later calls return the cached list whatever
    ''' idsToLower is, so the casing chosen by the first caller sticks for this instance.
    ''' </summary>
    Public Function GetAlarmFieldNames(idsToLower As Boolean) As List(Of TableColumn)
        ' This Nothing test is the only rebuild condition. Setting AlarmFieldNames back to Nothing
        ' makes the next call build the list again, using that call's idsToLower.
        If AlarmFieldNames Is Nothing Then
            ' The empty list is stored in the field before any column is added. If an AddColumn
            ' call throws partway, the field keeps the partial list, and later calls return it
            ' without rebuilding.
            AlarmFieldNames = New List(Of TableColumn)
            ' The two branches differ only in the first argument, all lower case here. Both
            ' branches must keep the same 27 columns in the same order as FieldNames1_45.
            If idsToLower Then
                ' Every AddColumn call passes Nothing as the fourth argument. Only the identifier,
                ' the second name and the data type vary from one column to the next.
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("alarmid", "AlarmID", ClassFENREVELProperties.DataTypeDBTypes.StringData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("alarmtype", "AlarmType", ClassFENREVELProperties.DataTypeDBTypes.StringData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("alarmgroup", "AlarmGroup", ClassFENREVELProperties.DataTypeDBTypes.StringData, Nothing))
                ' Priority and TimeDelay are the only columns typed IntegerData. Active and Acked,
                ' just after, are BooleanData.
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("priority", "Priority", ClassFENREVELProperties.DataTypeDBTypes.IntegerData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("alarmtext", "AlarmText", ClassFENREVELProperties.DataTypeDBTypes.StringData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("active", "Active", ClassFENREVELProperties.DataTypeDBTypes.BooleanData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("acked", "Acked", ClassFENREVELProperties.DataTypeDBTypes.BooleanData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("timedelay", "TimeDelay", ClassFENREVELProperties.DataTypeDBTypes.IntegerData, Nothing))
                ' AlarmValue, ClearedValue and AlarmLimit are the three columns typed
                ' DoubleFloatData.
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("alarmvalue", "AlarmValue", ClassFENREVELProperties.DataTypeDBTypes.DoubleFloatData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("clearedvalue", "ClearedValue", ClassFENREVELProperties.DataTypeDBTypes.DoubleFloatData, Nothing))
                ' AlarmDateTime, ClearedDateTime and AckedDateTime are the three DateTimeData
                ' columns, at indexes 10 to 12, matching FieldNames1_45 values 11 to 13.
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("alarmdatetime", "AlarmDateTime", ClassFENREVELProperties.DataTypeDBTypes.DateTimeData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("cleareddatetime", "ClearedDateTime", ClassFENREVELProperties.DataTypeDBTypes.DateTimeData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("ackeddatetime", "AckedDateTime", ClassFENREVELProperties.DataTypeDBTypes.DateTimeData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("ackeduser", "AckedUser", ClassFENREVELProperties.DataTypeDBTypes.StringData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("units", "Units", ClassFENREVELProperties.DataTypeDBTypes.StringData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("alarmlimit", "AlarmLimit", ClassFENREVELProperties.DataTypeDBTypes.DoubleFloatData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("document", "Document", ClassFENREVELProperties.DataTypeDBTypes.StringData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("comment", "Comment", ClassFENREVELProperties.DataTypeDBTypes.StringData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("equipmenttype", "EquipmentType", ClassFENREVELProperties.DataTypeDBTypes.StringData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("buildingnumber", "BuildingNumber", ClassFENREVELProperties.DataTypeDBTypes.StringData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("zone_column", "Zone_Column", ClassFENREVELProperties.DataTypeDBTypes.StringData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("level", "Level", ClassFENREVELProperties.DataTypeDBTypes.StringData, Nothing))
                ' "id" is its own column at index 22 (FieldNames1_45.ID = 23), apart from
                ' "alarmid" at index 0 and "alarmguid" at index 26.
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("id", "ID", ClassFENREVELProperties.DataTypeDBTypes.StringData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("classname", "ClassName", ClassFENREVELProperties.DataTypeDBTypes.StringData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("category", "Category", ClassFENREVELProperties.DataTypeDBTypes.StringData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("manufacturer", "Manufacturer", ClassFENREVELProperties.DataTypeDBTypes.StringData, Nothing))
                ' This is the last entry, at index 26, and it is the only column given the Guid
                ' data type.
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("alarmguid", "AlarmGUID", ClassFENREVELProperties.DataTypeDBTypes.Guid, Nothing))
            Else
                ' In this branch the first and second arguments are the same string for every one
                ' of the 27 columns.
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("AlarmID", "AlarmID", ClassFENREVELProperties.DataTypeDBTypes.StringData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("AlarmType", "AlarmType", ClassFENREVELProperties.DataTypeDBTypes.StringData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("AlarmGroup", "AlarmGroup", ClassFENREVELProperties.DataTypeDBTypes.StringData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("Priority", "Priority", ClassFENREVELProperties.DataTypeDBTypes.IntegerData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("AlarmText", "AlarmText", ClassFENREVELProperties.DataTypeDBTypes.StringData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("Active", "Active", ClassFENREVELProperties.DataTypeDBTypes.BooleanData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("Acked", "Acked", ClassFENREVELProperties.DataTypeDBTypes.BooleanData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("TimeDelay", "TimeDelay", ClassFENREVELProperties.DataTypeDBTypes.IntegerData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("AlarmValue", "AlarmValue", ClassFENREVELProperties.DataTypeDBTypes.DoubleFloatData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("ClearedValue", "ClearedValue", ClassFENREVELProperties.DataTypeDBTypes.DoubleFloatData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("AlarmDateTime", "AlarmDateTime", ClassFENREVELProperties.DataTypeDBTypes.DateTimeData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("ClearedDateTime", "ClearedDateTime", ClassFENREVELProperties.DataTypeDBTypes.DateTimeData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("AckedDateTime", "AckedDateTime", ClassFENREVELProperties.DataTypeDBTypes.DateTimeData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("AckedUser", "AckedUser", ClassFENREVELProperties.DataTypeDBTypes.StringData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("Units", "Units", ClassFENREVELProperties.DataTypeDBTypes.StringData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("AlarmLimit", "AlarmLimit", ClassFENREVELProperties.DataTypeDBTypes.DoubleFloatData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("Document", "Document", ClassFENREVELProperties.DataTypeDBTypes.StringData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("Comment", "Comment", ClassFENREVELProperties.DataTypeDBTypes.StringData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("EquipmentType", "EquipmentType", ClassFENREVELProperties.DataTypeDBTypes.StringData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("BuildingNumber", "BuildingNumber", ClassFENREVELProperties.DataTypeDBTypes.StringData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("Zone_Column", "Zone_Column", ClassFENREVELProperties.DataTypeDBTypes.StringData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("Level", "Level", ClassFENREVELProperties.DataTypeDBTypes.StringData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("ID", "ID", ClassFENREVELProperties.DataTypeDBTypes.StringData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("ClassName", "ClassName", ClassFENREVELProperties.DataTypeDBTypes.StringData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("Category", "Category", ClassFENREVELProperties.DataTypeDBTypes.StringData, Nothing))
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("Manufacturer", "Manufacturer", ClassFENREVELProperties.DataTypeDBTypes.StringData, Nothing))
                ' This mirrors the last lower-case entry: index 26, typed Guid, matching
                ' FieldNames1_45.AlarmGUID = 27.
                AlarmFieldNames.Add(StaticTableColumn.AddColumn("AlarmGUID", "AlarmGUID", ClassFENREVELProperties.DataTypeDBTypes.Guid, Nothing))
            End If
        End If
        ' The field itself is returned. Inserting or removing entries through the returned
        ' reference shifts the indexes that FieldNames1_45 values point to, for this caller and
        ' for every later caller on this instance.
        Return AlarmFieldNames
    End Function

End Class
