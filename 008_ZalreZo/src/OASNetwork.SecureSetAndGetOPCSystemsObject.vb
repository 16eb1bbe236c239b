' Routes a request named by a string to the matching options, tag, driver, data log, recipe,
' trend, OPC, log or system call, and queues batches of history results.
' SecureSetAndGetOPCSystemsObject picks a branch by ObjectName, unpacks Value by casting it, and
' forwards the credentials along with the unpacked values. In most branches Value is an Object
' array with fixed slot positions. Several branches take the user name and password from slots 1
' and 2 of that array instead of the parameters, and rebuild them through GetAB or
' ComputeABAsString before forwarding. Exceptions are logged and become Nothing, and an unlisted
' name also returns Nothing.
Imports System.Net.Sockets
Imports ZalreZo.BrilaRel.OPCCommunications
Imports ZalreZo.OPCCentralSettings
Imports ZalreZo.OPCCommon
Imports System.Net.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Newtonsoft.Json
Imports ZalreZo.BrilaRel
Imports ZalreZo.OASDriver

Partial Friend Class OASNetwork

    ''' <summary>
    ''' Casts each element of the incoming array to Object() and appends it, in order, to the shared
    ''' ModuleCommon.m_HistoryDataResultsQueue. If an element is not an Object array, the cast
    ''' throws, the loop stops and the error is logged, but elements already enqueued stay queued. A
    ''' Nothing array throws on GetLength and is logged the same way, so this method never throws to
    ''' its caller.
    ''' </summary>
    Private Shared Sub ProcessHistoryDataResults(ByVal localArrayOfResults As Object())

        Try

            ' GetLength(0) is the element count of the one-dimensional array, so an empty array
            ' gives 0 and the loop "0 To -1" runs no times.
            Dim numNewResults As Integer = localArrayOfResults.GetLength(0)

            If numNewResults >= 0 Then

                For i As Integer = 0 To numNewResults - 1
                    ' A Nothing element casts to Nothing and is enqueued as Nothing.
                    ModuleCommon.m_HistoryDataResultsQueue.Enqueue(CType(localArrayOfResults(i), Object()))
                Next
            End If

        Catch ex As Exception

            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ModuleCommon: ProcessHistoryDataResults: Main Exception: " + ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the callee's result for most branches. The branches that build their own result
    ''' return a two-element array with "Error" or "Success" in slot 0 and a message or payload in
    ''' slot 1. A failed cast or a short argument array throws to the outer Catch and yields Nothing
    ''' rather than an "Error" pair. Only the SecureGetAllDataForATag and
    ''' SecureGetDriverInterfaceProperties branches use ConvertPropertiesVersion.
    ''' </summary>
    Private Shared Function SecureSetAndGetOPCSystemsObject(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ObjectName As String, ByVal Value As Object, ByVal ConvertPropertiesVersion As Integer) As Object()

        Try

            ' ObjectName is matched against the literal names below, and a name that is not listed
            ' falls through to the final Return Nothing.
            Select Case ObjectName

                Case "SetOptions"
                    ' localReturn(1) declares two elements, indices 0 and 1.
                    Dim localReturn(1) As Object
                    Dim ErrorString As String = ""
                    ' The check runs under the action name "SetOptions" with True as its last
                    ' argument, while GetOptions passes False. Whatever ErrorString holds after
                    ' the check is appended to the denial message.
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptions", ErrorString, True) = False Then
                        localReturn(0) = "Error"
                        localReturn(1) = "Invalid Security Access for Setting Options" & vbCrLf & vbCrLf & ErrorString
                        Return localReturn
                    Else
                        localReturn(0) = "Success"
                        ' Value must be an Object array, or the outer handler returns Nothing.
                        localReturn(1) = OASOptions.SetOptions(CType(Value, Object()))
                        Return localReturn
                    End If
                Case "GetOptions"
                    Dim localReturn(1) As Object
                    Dim ErrorString As String = ""
                    If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptions", ErrorString, False) = False Then
                        localReturn(0) = "Error"
                        localReturn(1) = "Invalid Security Access for Getting Options" & vbCrLf & vbCrLf & ErrorString
                        Return localReturn
                    Else
                        localReturn(0) = "Success"
                        localReturn(1) = OASOptions.GetOptions(CType(Value, Object()))
                        Return localReturn
                    End If

                Case "SecureGetAllDataForATag"

                    ' Slot 0 holds the driver instance, slot 1 the tag name and slot 2 the control
                    ' property name, so the array needs at least three elements.
                    Dim ArrayofArguments As Object() = CType(Value, Object())

                    Dim localTagDriverInstance As Integer = CType(ArrayofArguments(0), Integer)
                    Dim localTagName As String = CType(ArrayofArguments(1), String)
                    Dim localControlPropertyName As String = CType(ArrayofArguments(2), String)

                    Return CType(OASTags.SecureGetAllDataForATag(SecUserName, SecPasswordEncrypted, localTagName, localControlPropertyName, localTagDriverInstance, False, ConvertPropertiesVersion, False), Object())

                Case "SecureGetDriverInterfaceNamesAndTypes"
                    Return CType(OASDrivers.SecureGetDriverInterfaceNamesAndTypes(SecUserName, SecPasswordEncrypted, 1, False, False), Object())

                Case "SecureCSVImportDriverInterfaces"

                    ' Value must already be a String array of CSV lines, or the cast throws and
                    ' Nothing is returned.
                    Dim localArrayOfStrings As String() = CType(Value, String())

                    Return OASDrivers.SecureCSVImportDriverInterfaces(SecUserName, SecPasswordEncrypted, localArrayOfStrings, False)

                Case "SecureResetTrendXSamples"

                    ' The payload starts at slot 3, so the array needs at least four elements.
                    ' Slots 1 and 2 are not read here.
                    Dim ArrayOfArguments As Object() = CType(Value, Object())

                    Dim localTagSourceIndex As Integer = CType(ArrayOfArguments(0), Integer)
                    Dim localTagNames() As String = CType(ArrayOfArguments(3), String())

                    Return OASTrends.SecureResetTrendXSamples(SecUserName, SecPasswordEncrypted, localTagNames, False)

                Case "SecureGetTagNamesByGroup"

                    ' Same layout as the trend reset: slot 0 an integer and slot 3 the group name.
                    Dim ArrayOfArguments As Object() = CType(Value, Object())
                    Dim localTagSourceIndex As Integer = CType(ArrayOfArguments(0), Integer)
                    Dim localGroup As String = CType(ArrayOfArguments(3), String)

                    Return OASTags.SecureGetTagNamesByGroup(SecUserName, SecPasswordEncrypted, localGroup, False)

                Case "SecureGetTagNamesAndDataTypesByGroup"

                    Dim ArrayOfArguments As Object() = CType(Value, Object())
                    Dim localTagSourceIndex As Integer = CType(ArrayOfArguments(0), Integer)
                    Dim localGroup As String = CType(ArrayOfArguments(3), String)

                    Return OASTags.SecureGetTagNamesAndDataTypesByGroup(SecUserName, SecPasswordEncrypted, localGroup, False)

                Case "OneClickDatabase"
                    Dim ArrayOfArguments As Object() = CType(Value, Object())
                    Dim localTagSourceIndex As Integer = CType(ArrayOfArguments(0), Integer)
                    ' Slot 3 holds the tag names and slot 4 the names with their rates, so the
                    ' array needs five elements. The literal 1 is passed through unchanged.
                    Dim localArrayOfTagNames As String() = CType(ArrayOfArguments(3), String())
                    Dim localArrayOfTagNamesAndRates As Object() = CType(ArrayOfArguments(4), Object())
                    Return OASDataLog.OneClickDatabase(SecUserName, SecPasswordEncrypted, localArrayOfTagNames, localArrayOfTagNamesAndRates, 1, False)

                Case "SyncReadTags"
                    Dim ArrayOfArguments As Object() = CType(Value, Object())
                    Dim localTagSourceIndex As Integer = CType(ArrayOfArguments(0), Integer)
                    ' Unlike most array branches, the tag names come from slot 1, not slot 3.
                    Dim localArrayOfTagNames As String() = CType(ArrayOfArguments(1), String())
                    Return OASTags.SyncReadTags(SecUserName, SecPasswordEncrypted, localArrayOfTagNames, False, False)

                Case "SecureCSVImportDBsWithFields"
                    ' The whole Value array goes to the import, with Nothing passed in the
                    ' optional slot.
                    Return OASDataLog.SecureCSVImportDBsWithFields(SecUserName, SecPasswordEncrypted, CType(Value, Object()), False, Nothing, False)

                Case "SecureCSVImportRecipesWithFields"
                    Return OASRecipes.SecureCSVImportRecipesWithFields(SecUserName, SecPasswordEncrypted, CType(Value, Object()), False, Nothing, False)

                Case "SecureGetCSVDBStringsWithFields"
                    Return CType(OASDataLog.SecureGetCSVDBStringsWithFields(SecUserName, SecPasswordEncrypted, False, False), Object())

                Case "SecureGetCSVRecipeStringsWithFields"
                    Return CType(OASRecipes.SecureGetCSVRecipeStringsWithFields(SecUserName, SecPasswordEncrypted, False, False), Object())

                Case "SecureGetCSVDriverInterfaces"
                    Return OASDrivers.SecureGetCSVDriverInterfaces(SecUserName, SecPasswordEncrypted, False)

                Case "SecureGetDriverInterfaceProperties"
                    ' Here Value is a single String, not an array.
                    Return OASDrivers.SecureGetDriverInterfaceProperties(SecUserName, SecPasswordEncrypted, CType(Value, String), 1, False, ConvertPropertiesVersion, False, False)

                Case "SecureGetTrend_Parameters"

                    Dim ArrayOfArguments As Object() = CType(Value, Object())
                    Dim localTagSourceIndex As Integer = CType(ArrayOfArguments(0), Integer)
                    ' Three strings come from slots 3 to 5, so the array needs six elements.
                    Dim localParam1 As String = CType(ArrayOfArguments(3), String)
                    Dim localParam2 As String = CType(ArrayOfArguments(4), String)
                    Dim localParam3 As String = CType(ArrayOfArguments(5), String)

                    Return OASTags.SecureGetTrend_Parameters(SecUserName, SecPasswordEncrypted, localParam1, localParam2, localParam3, False)

                Case "SecureGetBrowseOPCItemsAll"

                    Dim ArrayOfArguments As Object() = CType(Value, Object())
                    Dim localTagSourceIndex As Integer = CType(ArrayOfArguments(0), Integer)
                    ' The credentials in slots 1 and 2 replace the method parameters for the rest
                    ' of this branch.
                    SecUserName = CType(ArrayOfArguments(1), String)
                    SecPasswordEncrypted = CType(ArrayOfArguments(2), String)

                    ' With an empty user name and a non-empty password, GetAB supplies both the
                    ' user name (A) and the password form (B). Otherwise ComputeABAsString builds
                    ' the password form from the name and password. Example: user "" with password
                    ' "x" takes the GetAB path, while user "op" with any password, or both empty,
                    ' takes the ComputeABAsString path. A Nothing slot compares equal to "", so it
                    ' counts as empty.
                    If SecUserName = "" AndAlso SecPasswordEncrypted <> "" Then
                        Dim localStringArray As ABHashed = OASSecurity.Securities.GetAB(SecPasswordEncrypted)
                        SecUserName = localStringArray.A
                        SecPasswordEncrypted = localStringArray.B
                    Else
                        SecPasswordEncrypted = BrilaRel.ABFunctions.ComputeABAsString(SecUserName, SecPasswordEncrypted)
                    End If

                    Dim localdata1 As String = CType(ArrayOfArguments(3), String)
                    Dim localdata2 As String = CType(ArrayOfArguments(4), String)
                    Dim localdata3 As String = CType(ArrayOfArguments(5), String)
                    ' Slots 3 to 6 are strings, so the array needs seven elements.
                    Dim localdata4 As String = CType(ArrayOfArguments(6), String)

                    Return OASOPCDA.SecureGetBrowseOPCItemsAll(SecUserName, SecPasswordEncrypted, localdata1, localdata2, localdata3, localdata4)

                Case "SecureGetPropertiesForOPCItems"

                    ' Declared outside the inner Try so the Catch below can fill and return it.
                    Dim localReturn(1) As Object

                    Try

                        Dim ErrorString As String = ""
                        ' This branch checks the parameter credentials under the
                        ' "BrowseOPCServers" action before reading the argument array, and returns
                        ' an "Error" pair on refusal.
                        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "BrowseOPCServers", ErrorString, False) = False Then
                            localReturn(0) = "Error"
                            localReturn(1) = "Invalid Security Access for Browsing OPC Servers" & vbCrLf & vbCrLf & ErrorString
                            Return localReturn
                        End If

                        Dim ArrayOfArguments As Object() = CType(Value, Object())
                        Dim localTagSourceIndex As Integer = CType(ArrayOfArguments(0), Integer)
                        ' Same credential rebuild as the browse branch: GetAB for an empty name
                        ' with a non-empty password, ComputeABAsString otherwise.
                        SecUserName = CType(ArrayOfArguments(1), String)
                        SecPasswordEncrypted = CType(ArrayOfArguments(2), String)

                        If SecUserName = "" AndAlso SecPasswordEncrypted <> "" Then
                            Dim localStringArray As ABHashed = OASSecurity.Securities.GetAB(SecPasswordEncrypted)
                            SecUserName = localStringArray.A
                            SecPasswordEncrypted = localStringArray.B
                        Else
                            SecPasswordEncrypted = BrilaRel.ABFunctions.ComputeABAsString(SecUserName, SecPasswordEncrypted)
                        End If

                        Dim localData1 As String = CType(ArrayOfArguments(3), String)
                        Dim localData2 As String = CType(ArrayOfArguments(4), String)
                        Dim localData3 As String = CType(ArrayOfArguments(5), String)
                        Dim localData4 As String() = CType(ArrayOfArguments(6), String())
                        ' Slot 6 must be a String array and slot 7 a Boolean array, so eight
                        ' elements are required.
                        Dim localData5 As Boolean() = CType(ArrayOfArguments(7), Boolean())

                        Return OASOPCDA.localGetPropertiesForOPCItems(localData1, localData2, localData3, localData4, localData5)

                    Catch ex As Exception
                        ' This inner handler returns a generic "Error" pair instead of the Nothing
                        ' the outer handler would give.
                        If OASLogs.m_LogErrors = True Then OASLogs.LogError("ModuleCommon: SecureSetAndGetOPCSystemsObject: SecureGetPropertiesForOPCItems: Exception: " + ex.Message)
                        localReturn(0) = "Error"
                        localReturn(1) = "Error obtaining OPC Properties"
                        Return localReturn
                    End Try

                Case "OPCUAFindServers"

                    ' Value is a single String here.
                    Dim localData1 As String = CType(Value, String)
                    Return CType(OASOPCUA.OPCUAFindServers(SecUserName, SecPasswordEncrypted, localData1, False), Object())


                Case "AddTagsWithParameters"

                    Dim localArray As Object() = CType(Value, Object())
                    ' Credentials come from slots 1 and 2 of Value, and ComputeABAsString is
                    ' always applied. There is no GetAB path here, even when the name is empty.
                    Dim Username As String = CType(localArray(1), String)
                    Dim Password As String = CType(localArray(2), String)

                    Password = BrilaRel.ABFunctions.ComputeABAsString(Username, Password)

                    ' Writes the rebuilt password back into slot 2 of the caller's own array, so
                    ' the whole modified array is what localAddTagsWithParameters receives.
                    localArray(2) = Password

                    Return OASTags.localAddTagsWithParameters(localArray)

                Case "GetTagsAndParameters"

                    Dim localArray As Object() = CType(Value, Object())

                    ' The entire array is forwarded, together with the parameter credentials.
                    Return OASTags.localGetTagsAndParameters(SecUserName, SecPasswordEncrypted, localArray, False)

                Case "SecureGetServiceStatusAndErrorStatus"

                    Dim localArray As Object() = CType(Value, Object())
                    ' Slot 0 must convert to Integer, or the outer handler returns Nothing.
                    Dim index As Integer = CType(localArray(0), Integer)

                    Return CType(OASSystem.GetServiceStatusAndErrorStatus(False, "", False), Object())


                Case "SecureGetErrorLogFileList"

                    Dim localReturn(1) As Object
                    Dim localArray As Object() = CType(Value, Object())
                    ' Slot 0 must convert to Integer before the listing is requested with the
                    ' parameter credentials.
                    Dim index As Integer = CType(localArray(0), Integer)

                    Return OASLogs.GetErrorLogFileList(SecUserName, SecPasswordEncrypted)


                Case "SecureGetErrorLogFileContents"

                    Dim localReturn(1) As Object
                    Dim localArray As Object() = CType(Value, Object())
                    Dim index As Integer = CType(localArray(0), Integer)
                    ' The log file name is taken from slot 3.
                    Dim FileName As String = CType(localArray(3), String)

                    Return OASLogs.GetErrorLogFileContents(SecUserName, SecPasswordEncrypted, FileName)

                Case "GetWebToken"

                    Dim localArray As Object() = CType(Value, Object())

                    Dim index As Integer = CType(localArray(0), Integer)
                    ' The user name and password from slots 1 and 2 go to GetWebToken as given,
                    ' without the GetAB or ComputeABAsString rebuild.
                    Dim localUsername As String = CType(localArray(1), String)
                    Dim localPassword As String = CType(localArray(2), String)

                    Dim localToken As String = WebRESTSession.GetWebToken(localUsername, localPassword)

                    ' Slot 0 is always "Success", whatever token string comes back. A failure
                    ' inside GetWebToken that throws ends up as Nothing instead.
                    Return New Object() {"Success", localToken}

                Case "SecureGetServiceErrors"

                    Dim localArray As Object() = CType(Value, Object())

                    Dim index As Integer = CType(localArray(0), Integer)
                    SecUserName = CType(localArray(1), String)
                    ' Credentials are rebuilt as in the browse branch before the error query.
                    SecPasswordEncrypted = CType(localArray(2), String)

                    If SecUserName = "" AndAlso SecPasswordEncrypted <> "" Then
                        Dim localStringArray As ABHashed = OASSecurity.Securities.GetAB(SecPasswordEncrypted)
                        SecUserName = localStringArray.A
                        SecPasswordEncrypted = localStringArray.B
                    Else
                        SecPasswordEncrypted = BrilaRel.ABFunctions.ComputeABAsString(SecUserName, SecPasswordEncrypted)
                    End If


                    Dim errorlevel As String = CType(localArray(3), String)
                    Dim starttimestring As String = CType(localArray(4), String)
                    ' Slots 3 to 5 give the error level and the start and end time strings, and
                    ' index from slot 0 is forwarded as well.
                    Dim endtimestring As String = CType(localArray(5), String)

                    Return CType(OASLogs.GetServiceErrors(SecUserName, SecPasswordEncrypted, errorlevel, starttimestring, endtimestring, index, False), Object())

                Case "SecureGetClientUsers"

                    Dim localArray As Object() = CType(Value, Object())

                    Dim index As Integer = CType(localArray(0), Integer)
                    SecUserName = CType(localArray(1), String)
                    ' Same credential rebuild, then the client user list is requested.
                    SecPasswordEncrypted = CType(localArray(2), String)

                    If SecUserName = "" AndAlso SecPasswordEncrypted <> "" Then
                        Dim localStringArray As ABHashed = OASSecurity.Securities.GetAB(SecPasswordEncrypted)
                        SecUserName = localStringArray.A
                        SecPasswordEncrypted = localStringArray.B
                    Else
                        SecPasswordEncrypted = BrilaRel.ABFunctions.ComputeABAsString(SecUserName, SecPasswordEncrypted)
                    End If

                    Return CType(OASClientTags.GetClientUsers(SecUserName, SecPasswordEncrypted, False), Object())

                Case "SecureGetServiceStatusAndTagValue"

                    Dim localArray As Object() = CType(Value, Object())
                    Dim index As Integer = CType(localArray(0), Integer)

                    SecUserName = CType(localArray(1), String)
                    ' Same credential rebuild, then slots 3 and 4 and index are forwarded.
                    SecPasswordEncrypted = CType(localArray(2), String)

                    If SecUserName = "" AndAlso SecPasswordEncrypted <> "" Then
                        Dim localStringArray As ABHashed = OASSecurity.Securities.GetAB(SecPasswordEncrypted)
                        SecUserName = localStringArray.A
                        SecPasswordEncrypted = localStringArray.B
                    Else
                        SecPasswordEncrypted = BrilaRel.ABFunctions.ComputeABAsString(SecUserName, SecPasswordEncrypted)
                    End If


                    Dim param1 As String = CType(localArray(3), String)
                    Dim param2 As String = CType(localArray(4), String)

                    Return CType(OASSystem.GetServiceStatusAndTagValue(SecUserName, SecPasswordEncrypted, param1, param2, index, False), Object())


                Case "SecureGetHistoryTagNamesFromTagName"

                    ' Value is a single tag name String.
                    Dim tagname As String = CType(Value, String)
                    Return OASTrends.SecureGetHistoryTagNamesFromTagName(SecUserName, SecPasswordEncrypted, tagname, False)


            End Select
        Catch ex As Exception
            ' The log line includes ObjectName so the failing branch can be identified. Callers
            ' get Nothing here, distinct from an "Error" pair.
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ModuleCommon: SecureSetAndGetOPCSystemsObject: " + ObjectName + ": Exception: " + ex.Message)
            Return Nothing
        End Try

        ' Reached only when ObjectName matches none of the listed names.
        Return Nothing

    End Function

End Class
