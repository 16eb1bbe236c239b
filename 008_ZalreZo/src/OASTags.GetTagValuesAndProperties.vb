' Reads tag data for callers and returns it in one of two shapes: a loosely typed Object array
' whose first element is "Success" or "Error", or a BrilaRel result object when UseProtobuf is
' set. GetTagValues checks the license and the user's rights, filters the requested names through
' read permissions, then looks each tag up first in the shared m_TagReferencesForValues cache and
' falls back to m_Tags, caching whatever it finds there. The other functions check user rights or
' wrap a process routine, turning its result or any exception into the chosen response shape.
' m_TagReferencesForValues is shared between calls, so every read and write of it here happens
' under SyncLock.
Imports System.Security.Cryptography
Imports ZalreZo.OASLogs
Imports ZalreZo.OASSystem
Imports ZalreZo.OASDriverTree
Imports ZalreZo.OASDrivers
Imports ZalreZo.OASSecurity
Imports ZalreZo.OASUsers
Imports ZalreZo.OEMSettings
Imports ZalreZo.OPCClient_OASP
Imports ZalreZo.OASUDI
Imports BrilaRel

Partial Friend Class OASTags

    ''' <summary>
    ''' Cache from full tag path to the tag's value object (Tag.Value), read back as ClassParameter
    ''' in GetTagValues. Entries are added or replaced only inside SyncLock on this dictionary, and
    ''' any new access must lock it the same way.
    ''' </summary>
    Friend Shared m_TagReferencesForValues As New Dictionary(Of String, Object)

    ''' <summary>
    ''' CallDirectly is not used. VersionNumber is fixed at 1 and UseProtobuf at False, so the
    ''' result is always the array form. On an exception it returns {"Error", message}.
    ''' </summary>
    Private Shared Function localGetAllTag_Parameter_Values(ByVal TagName As String, ByVal ReferenceGroup As String, ByVal CallDirectly As Boolean, ByVal ConvertPropertiesVersion As Integer) As Object()

        Dim ResultsArray As Object()
        Dim ExceptionArray(1) As Object

        Try

            'Parameter Name, Value As String, DataTypeName As String, TimestampAsString As String
            ResultsArray = localGetAllTag_Parameter_ValuesProcess(TagName, ReferenceGroup, 1, ConvertPropertiesVersion, False)
            Return ResultsArray

        Catch ex As Exception

            If (m_LogErrors = True) Then
                LogError("Tags: localGetAllTag_Parameter_Values: Main Exception: " & ex.Message)
            End If
            ExceptionArray(0) = "Error"
            ExceptionArray(1) = "Error obtaining all parameter values"
            Return ExceptionArray

        End Try

    End Function

    ''' <summary>
    ''' Builds on the same parameter routine and adds the alarm group names, driver names and types,
    ''' and the UDI tag configuration change count. VersionNumber goes to both the parameter routine
    ''' and the driver lookup, so both parts come back in the same version's layout.
    ''' </summary>
    Private Shared Function localGetAllDataForATag(ByVal TagName As String, ByVal ReferenceGroup As String, ByVal VersionNumber As Integer, ByVal CallDirectly As Boolean, ByVal ConvertPropertiesVersion As Integer, ByVal UseProtobuf As Boolean) As Object

        Dim ResultsArray As Object()
        Dim ExceptionArray(1) As Object
        Dim AlarmGroups() As String
        Dim DriverArray() As Object


        Try

            'Parameter Name, Value As String, DataTypeName As String, TimestampAsString As String
            ResultsArray = localGetAllTag_Parameter_ValuesProcess(TagName, ReferenceGroup, VersionNumber, ConvertPropertiesVersion, UseProtobuf)
            ' A Nothing result is reported as an error in whichever response shape the caller
            ' asked for.
            If (ResultsArray Is Nothing = True) Then
                If UseProtobuf Then
                    Dim Get_All_Data_For_A_Tag_Result As New Get_All_Data_For_A_Tag_Result()
                    Get_All_Data_For_A_Tag_Result.ErrorString = "Tag Parameters Cannot be obtained"
                    Return Get_All_Data_For_A_Tag_Result
                Else
                    ExceptionArray(0) = "Error"
                    ExceptionArray(1) = "Tag Parameters Cannot be obtained"
                    Return ExceptionArray
                End If
            End If

            ' Any status other than "Success" is passed on. In protobuf mode, element 1 is taken
            ' as the error text.
            If CStr(ResultsArray(0)) <> "Success" Then
                If UseProtobuf Then
                    Dim Get_All_Data_For_A_Tag_Result As New Get_All_Data_For_A_Tag_Result()
                    Dim ErrorString As String = ResultsArray(1)
                    Get_All_Data_For_A_Tag_Result.ErrorString = ErrorString
                    Return Get_All_Data_For_A_Tag_Result
                Else
                    Return ResultsArray
                End If
            End If

            AlarmGroups = OASAlarms.localGetAlarmAlarmGroups(CallDirectly)

            ' Replaced by an empty array so the response never carries Nothing for the alarm
            ' groups.
            If (AlarmGroups Is Nothing = True) Then

                AlarmGroups = New String() {}

            End If

            ' The result is read as element 0 holding the driver names and element 1 holding the
            ' driver types.
            DriverArray = localGetDriverInterfaceNamesAndTypes(VersionNumber, False, False)
            If UseProtobuf Then
                Dim Get_All_Data_For_A_Tag_Result As New Get_All_Data_For_A_Tag_Result()
                ' In protobuf mode, element 1 of the parameter result must be an OAS_Property
                ' array. Any other type throws on this conversion and ends in the Catch below.
                Dim OASTags As OAS_Property() = ResultsArray(1)
                Get_All_Data_For_A_Tag_Result.OASProperties = OASTags
                Get_All_Data_For_A_Tag_Result.AlarmGroups = AlarmGroups
                Dim DriverNames As String() = DriverArray(0)
                Dim DriverTypes As String() = DriverArray(1)
                Get_All_Data_For_A_Tag_Result.DriverNames = DriverNames
                Get_All_Data_For_A_Tag_Result.DriverTypes = DriverTypes
                Get_All_Data_For_A_Tag_Result.UDITagConfigChangeCount = m_UDIDriverSDK.TagConfigChangeCount
                Get_All_Data_For_A_Tag_Result.Success = True
                Return Get_All_Data_For_A_Tag_Result
            End If
            ' Array layout: 0 status, 1 parameters, 2 alarm groups, 3 the whole driver array
            ' (names and types), 4 the UDI change count.
            Return New Object() {"Success", ResultsArray(1), AlarmGroups, DriverArray, m_UDIDriverSDK.TagConfigChangeCount}

        Catch ex As Exception

            If (m_LogErrors = True) Then
                LogError("Tags: localGetAllTag_Parameter_Values: Main Exception: " & ex.Message)
            End If
            If UseProtobuf Then
                Dim Get_All_Data_For_A_Tag_Result As New Get_All_Data_For_A_Tag_Result()
                Get_All_Data_For_A_Tag_Result.ErrorString = "Error obtaining all parameter values"
                Return Get_All_Data_For_A_Tag_Result
            Else
                ExceptionArray(0) = "Error"
                ExceptionArray(1) = "Error obtaining all parameter values"
                Return ExceptionArray
            End If

        End Try

    End Function

    ''' <summary>
    ''' Returns one string value, one quality flag and one timestamp string per readable tag. The
    ''' three output arrays are index-aligned with the name list left after read-permission
    ''' filtering, not with the caller's original list.
    ''' </summary>
    Friend Shared Function GetTagValues(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal TagNames() As String, ByVal localVersion As Integer, ByVal UseProtobuf As Boolean) As Object 'Status, ValuesArray, QualitiesArray, TimestampsAsStrings

        Dim ExceptionArray(1) As Object
        Dim ErrorOccured As Boolean
        Dim ErrorString As String
        Dim TestAccessLevel As String
        Dim TagNamesLength As Integer
        Dim iCtr As Integer
        Dim TagName As String
        Dim Tag As ClassTag
        Dim RealTime As Boolean
        Dim ValuesArray() As String
        Dim QualitiesArray() As Boolean
        Dim TimestampsArray() As String
        Dim TagParameter As ClassParameter

        Dim Value As Object
        Dim Quality As Boolean
        Dim TimeStamp As String
        Dim ValueAsString As String
        Dim UseCacheID As Boolean


        ' A failed license check does not return at once; the user check still runs. If both fail,
        ' the security message overwrites the license message, so the security message is the one
        ' reported.
        ErrorOccured = False
        Try

            If OASLicense.AtLeastOneProductLicensed = False Then

                ErrorOccured = True
                ErrorString = OEM_Product_Name & " license does not permit this call." & vbNewLine & "Please contact " & OEM_Support_Email & " to update the license."

            End If

            TestAccessLevel = ""

            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagParameter", TestAccessLevel, False) = False Then

                ErrorOccured = True
                ErrorString = "Invalid Security Access for Getting Tag Parameters" & vbNewLine & vbNewLine & TestAccessLevel

            End If

            ' Nothing becomes an empty array, so TagNamesLength is 0 and the ReDim calls below
            ' produce zero-length arrays. A non-empty list is replaced by the names CheckReadTags
            ' returns.
            If TagNames Is Nothing = True Then

                TagNames = {}

            ElseIf TagNames.GetLength(0) <> 0 Then

                TagNames = OASSecurity.Securities.CheckReadTags(SecUserName, SecPasswordEncrypted, TagNames, Nothing, "", True, False, UseCacheID)

            End If

            TagNamesLength = TagNames.GetLength(0)

            ' ReDim to -1 gives an empty array, so an empty list still returns valid, empty arrays
            ' on success.
            ReDim ValuesArray(TagNamesLength - 1)
            ReDim QualitiesArray(TagNamesLength - 1)
            ReDim TimestampsArray(TagNamesLength - 1)

            ' Tags are read only when neither check failed. On failure the arrays stay unfilled
            ' and only the error text is returned.
            If ErrorOccured = False Then

                For iCtr = 0 To TagNamesLength - 1

                    TagName = TagNames(iCtr)

                    ' Reset for each tag so a value found for an earlier tag cannot carry over to
                    ' a tag that is not found.
                    Value = Nothing
                    Quality = False
                    TimeStamp = ""
                    RealTime = False

                    Try

                        ' Fast path through the cache. The FullTagPath comparison skips an entry
                        ' that does not belong to this name. Any exception here, such as a failed
                        ' cast, is swallowed and the tag falls through to the m_Tags lookup.
                        SyncLock m_TagReferencesForValues
                        If (m_TagReferencesForValues.ContainsKey(TagName) = True) Then

                            TagParameter = m_TagReferencesForValues.Item(TagName)

                            If (TagParameter.FullTagPath = TagName) Then

                                Value = TagParameter.ValueForStringConvert
                                Quality = TagParameter.Quality
                                ' Culture-dependent short date followed by the time to seven
                                ' fractional digits, for example "<short date> 14:03:07.1234567".
                                TimeStamp = TagParameter.TimeStamp.ToShortDateString & " " & TagParameter.TimeStamp.ToString("HH:mm:ss.fffffff")

                            End If

                        End If
                        End SyncLock

                    Catch

                    End Try

                    ' Also reached when a cached entry exists but its ValueForStringConvert is
                    ' Nothing.
                    If Value Is Nothing = True Then 'Didn't find in Dynamics

                        ' m_Tags is locked only for the lookup; the ClassTag is read after the
                        ' lock is released.
                        SyncLock m_Tags

                            If (m_Tags.ContainsKey(TagName) = True) Then

                                Tag = m_Tags.Item(TagName)

                            Else

                                ' A name not present in m_Tags keeps Value Nothing, so its output
                                ' is "", False and "".
                                RealTime = True

                            End If

                        End SyncLock

                        If RealTime = False Then

                            If Tag Is Nothing = True Then

                                RealTime = True

                            End If

                            If RealTime = False Then

                                ' Stores Tag.Value so the next request for this name takes the
                                ' cache path above.
                                SyncLock m_TagReferencesForValues

                                    If (m_TagReferencesForValues.ContainsKey(TagName) = True) Then

                                        m_TagReferencesForValues.Item(TagName) = Tag.Value

                                    Else

                                        m_TagReferencesForValues.Add(TagName, Tag.Value)

                                    End If

                                End SyncLock

                                Value = Tag.Value.ValueForStringConvert
                                Quality = Tag.Value.Quality
                                TimeStamp = Tag.Value.TimeStamp.ToShortDateString & " " & Tag.Value.TimeStamp.ToString("HH:mm:ss.fffffff")

                            End If

                        End If

                    End If


                    ' Nothing, or a ToString that throws, both give an empty string, so one bad
                    ' value does not fail the whole call.
                    If Value Is Nothing = True Then

                        ValueAsString = ""

                    Else

                        Try
                            ValueAsString = Value.ToString
                        Catch

                            ValueAsString = ""

                        End Try

                    End If

                    ValuesArray(iCtr) = ValueAsString
                    QualitiesArray(iCtr) = Quality
                    TimestampsArray(iCtr) = TimeStamp

                Next

            End If

            ' In protobuf mode on error, only ErrorString is set and Success is left at its
            ' default.
            If UseProtobuf Then


                Dim Get_Tag_Values_Result As New BrilaRel.Get_Tag_Values_Result()
                If ErrorOccured = False Then
                    Get_Tag_Values_Result.ValuesAsStrings = ValuesArray
                    Get_Tag_Values_Result.Qualities = QualitiesArray
                    Get_Tag_Values_Result.TimestampsAsStrings = TimestampsArray
                    Get_Tag_Values_Result.Success = True
                Else
                    Get_Tag_Values_Result.ErrorString = ErrorString
                End If
                Return Get_Tag_Values_Result
            End If

            If ErrorOccured = False Then

                ' Six slots, with elements 4 and 5 left Nothing. Callers read 0 status, 1 values,
                ' 2 qualities, 3 timestamps.
                ReDim ExceptionArray(5)
                ExceptionArray(0) = "Success"
                ExceptionArray(1) = ValuesArray
                ExceptionArray(2) = QualitiesArray
                ExceptionArray(3) = TimestampsArray

            Else

                ' Three slots: status, message and an unused Nothing.
                ReDim ExceptionArray(2)
                ExceptionArray(0) = "Error"
                ExceptionArray(1) = ErrorString

            End If

            Return ExceptionArray


        Catch ex As Exception

            If (m_LogErrors = True) Then
                LogError("Tags: GetTagValues: Main Exception: " & ex.Message)
            End If
            If UseProtobuf Then
                Dim Get_Tag_Values_Result As New BrilaRel.Get_Tag_Values_Result()
                Get_Tag_Values_Result.ErrorString = "Error Getting Tag Values " & ex.Message
                Return Get_Tag_Values_Result
            End If
            ' Unlike the protobuf branch, this reuses whatever array ExceptionArray holds at the
            ' time of the exception, and the message includes the exception text.
            ExceptionArray(0) = "Error"
            ExceptionArray(1) = "Error Getting Tag Values " & ex.Message
            Return ExceptionArray

        End Try

    End Function

    ''' <summary>
    ''' Requires the GetTagGroupNames, GetTagNames and GetTagParameter rights, checked in that
    ''' order. The first failure returns its message with the access level text. These errors come
    ''' back as arrays even when UseProtobuf is set.
    ''' </summary>
    Friend Shared Function SecureGetTagProperties(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ReferenceGroups() As String, ByVal DesiredColumns() As String, ByVal TagNames() As String, ByVal ReturnAsValues As Boolean, ByVal CallDirectly As Boolean, ByVal UseProtobuf As Boolean) As Object

        Dim ExceptionArray(1) As Object
        Dim TestAccessLevel As String

        Try

            TestAccessLevel = ""

            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagGroupNames", TestAccessLevel, False) = False Then

                ExceptionArray(0) = "Error"
                ExceptionArray(1) = "Invalid Security Access for Obtaining Tag Group Names" & vbNewLine & vbNewLine & TestAccessLevel
                Return ExceptionArray
            End If

            TestAccessLevel = ""

            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagNames", TestAccessLevel, False) = False Then

                ExceptionArray(0) = "Error"
                ExceptionArray(1) = "Invalid Security Access for Obtaining Tag Names" & vbNewLine & vbNewLine & TestAccessLevel
                Return ExceptionArray

            End If

            TestAccessLevel = ""

            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagParameter", TestAccessLevel, False) = False Then

                ExceptionArray(0) = "Error"
                ExceptionArray(1) = "Invalid Security Access for Obtaining Tag Parameters" & vbNewLine & vbNewLine & TestAccessLevel
                Return ExceptionArray

            End If

            ' All result shaping, including the protobuf form, is left to
            ' localReturnCSVTagStrings. The literal 2 and the final False are fixed for this entry
            ' point.
            Return localReturnCSVTagStrings(SecUserName, SecPasswordEncrypted, ReferenceGroups, DesiredColumns, TagNames, ReturnAsValues, 2, CallDirectly, UseProtobuf, False)

        Catch ex As Exception

            If (m_LogErrors = True) Then
                LogError("Tags: SecureGetCSVTagStringsByGroup: Main Exception: " & ex.Message)
            End If
            ExceptionArray(0) = "Error"
            ExceptionArray(1) = "Error Obtaining Tag Group Names"
            Return ExceptionArray

        End Try

    End Function

    ''' <summary>
    ''' Makes the same three rights checks in the same order, but before the Try, so an exception
    ''' from ValidUserID or from the array checks reaches the caller instead of becoming an error
    ''' array.
    ''' </summary>
    Friend Shared Function localGetTagsAndParameters(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ValuesArray() As Object, ByVal CallDirectly As Boolean) As Object()

        Dim ExceptionArray(1) As Object
        Dim TestAccessLevel As String

        TestAccessLevel = ""

        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagGroupNames", TestAccessLevel, False) = False Then

            ExceptionArray(0) = "Error"
            ExceptionArray(1) = "Invalid Security Access for Obtaining Tag Group Names" & vbNewLine & vbNewLine & TestAccessLevel
            Return ExceptionArray

        End If

        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagNames", TestAccessLevel, False) = False Then

            ExceptionArray(0) = "Error"
            ExceptionArray(1) = "Invalid Security Access for Obtaining Tag Names" & vbNewLine & vbNewLine & TestAccessLevel
            Return ExceptionArray

        End If

        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagParameter", TestAccessLevel, False) = False Then

            ExceptionArray(0) = "Error"
            ExceptionArray(1) = "Invalid Security Access for Obtaining Tag Parameters" & vbNewLine & vbNewLine & TestAccessLevel
            Return ExceptionArray

        End If

        ' ValuesArray is expected to hold the group name and parameters and needs at least two
        ' elements; Nothing and shorter arrays are rejected before processing.
        If (ValuesArray Is Nothing = True) Then

            ExceptionArray(0) = "Error"
            ExceptionArray(1) = "Array for group name and parameters was null"
            Return ExceptionArray

        End If

        If (ValuesArray.GetLength(0) < 2) Then

            ExceptionArray(0) = "Error"
            ExceptionArray(1) = "Length of array for group name and parameters was invalid"
            Return ExceptionArray

        End If

        Try

            ' Only exceptions thrown inside localGetTagsAndParametersProcess are turned into an
            ' error array with the exception text.
            Return localGetTagsAndParametersProcess(SecUserName, SecPasswordEncrypted, ValuesArray)

        Catch ex As Exception

            If (m_LogErrors = True) Then
                LogError("Tags: localGetTagsAndParameters: Main Exception: " & ex.Message)
            End If
            ExceptionArray(0) = "Error"
            ExceptionArray(1) = "Error performing CSV Export for Tags Exception: " & ex.Message
            Return ExceptionArray

        End Try

    End Function

End Class
