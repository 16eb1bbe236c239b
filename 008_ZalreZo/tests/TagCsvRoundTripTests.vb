' Creates three tags in a new group by CSV import. It gives them a system counter, a Siemens
' source and an OPC UA source on two new drivers, then exports the group through the admin-secured
' CSV call. The tags are then removed and the export is imported back, and the sources and type
' fields must come back unchanged. For export and import, the security store is swapped for a
' fresh one holding a single admin. The Finally block restores the old store and removes the tags
' and drivers.
Imports Xunit
Imports ZalreZo

''' <summary>
''' The tag CSV export read back by the CSV import, both as the REST export and import call them,
''' on the engine started in this process (EngineFixture).
''' </summary>
<Collection("Engine")>
Public Class TagCsvRoundTripTests
    Implements IClassFixture(Of EngineFixture)

    ''' <summary>
    ''' Property names and values are parallel arrays, and only Name and Driver are set. Element 0
    ''' of the result is the status string.
    ''' </summary>
    Private Shared Function AddDriver(name As String, driver As String) As String
        Return OASDrivers.localSetDriverInterfaceProperties(New Object() {True, New String() {"Name", "Driver"}, New Object() {name, driver}}, 2, name)(0)
    End Function

    Private Shared Function Tag(name As String) As ClassParameter
        SyncLock OASTags.m_Tags
            ' Returns Nothing when no tag has the name, so a later member access on it fails the
            ' test.
            Return If(OASTags.m_Tags.ContainsKey(name), CType(OASTags.m_Tags(name), ClassTag).Value, Nothing)
        End SyncLock
    End Function

    ' A system counter, a Siemens and an OPC UA tag, exported and removed, come back from the CSV
    ' with their source, counter, data types and IdType.
    <Fact>
    Public Sub SystemSiemensAndOpcUaTagsComeBackFromTheirCsv()
        ' Eight hex characters of a new Guid keep group and driver names apart from other tests on
        ' the shared engine.
        Dim group = "CsvRt" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim names = {group & ".Counter", group & ".S7", group & ".UA"}
        Assert.Equal("Success", AddDriver(group & "S7", "Siemens"))
        Assert.Equal("Success", AddDriver(group & "UA", "OPCUA"))
        Dim oldSecurities = OASSecurity.Securities
        Try
            ' The header "Tag,Value - Source" with "Value" on each row creates the three tags
            ' before their sources are set below.
            Assert.Equal("Success", OASTags.localProcessCSVImport("", "", {"Tag,Value - Source", names(0) & ",Value", names(1) & ",Value", names(2) & ",Value"}, Nothing, False, False, True, "")(0))
            Tag(names(0)).ParameterSource = ClassParameter.ParameterSourceType.SysWorkingSetMB
            With Tag(names(1))
                .ParameterSource = ClassParameter.ParameterSourceType.Siemens
                .DriverInterface = group & "S7"
                .SiemensDataType = ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_Int32
                .DataType = ClassParameter.DataTypeTypes.IntegerNumber
            End With
            With Tag(names(2))
                .ParameterSource = ClassParameter.ParameterSourceType.OPCUA
                .DriverInterface = group & "UA"
                .OPCUAIdType = ClassParameterOPCUATag.IdTypes.IdTypeString
                .DataType = ClassParameter.DataTypeTypes.TextString
            End With

            ' Export and import ask for an admin.
            OASSecurity.Securities = New ClassSecurities
            OASSecurity.Securities.SetAdminUser("csvadmin", "Csv-Admin-1")
            ' The secured calls take the stored encrypted password, not the plain one.
            Dim password = OASSecurity.Securities.GetEncryptedPasswordForUser("csvadmin")
            Dim rows = OASTags.SecureGetCSVTagStringsByGroup("csvadmin", password, group, Nothing, True)
            Assert.Equal("Success", rows(0))
            For Each name In names
                ' The tags are removed before import, so the import must add all three and update
                ' none.
                Assert.Equal("Success", OASTags.SecureRemoveTag("", "", name, "", True, True)(0))
            Next

            ' Skip(1) drops the status element of the export, and the engine's own CSV header is
            ' put in front of the data rows.
            Dim lines = {CStr(OASTags.CSVHeaderString()(0))}.Concat(rows.Skip(1)).ToArray()
            Assert.Equal({"Success", "3 Tags Added 0 Tags Updated"}, OASTags.SecureCSVImport("csvadmin", password, lines))
            Assert.Equal(ClassParameter.ParameterSourceType.SysWorkingSetMB, Tag(names(0)).ParameterSource)
            ' CObj makes both arrays Object arrays, so enum values of different types are compared
            ' element by element.
            Assert.Equal({ClassParameter.ParameterSourceType.Siemens, ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_Int32, ClassParameter.DataTypeTypes.IntegerNumber},
                         {CObj(Tag(names(1)).ParameterSource), Tag(names(1)).SiemensDataType, Tag(names(1)).DataType})
            Assert.Equal({ClassParameter.ParameterSourceType.OPCUA, ClassParameterOPCUATag.IdTypes.IdTypeString, ClassParameter.DataTypeTypes.TextString},
                         {CObj(Tag(names(2)).ParameterSource), Tag(names(2)).OPCUAIdType, Tag(names(2)).DataType})
        Finally
            OASSecurity.Securities = oldSecurities
            ' Cleanup ignores results, so one failed removal does not stop the rest. It also
            ' covers a run that failed before the import.
            For Each name In names
                OASTags.SecureRemoveTag("", "", name, "", True, True)
            Next
            OASDrivers.localRemoveDriverInterface(group & "S7")
            OASDrivers.localRemoveDriverInterface(group & "UA")
        End Try
    End Sub
End Class
