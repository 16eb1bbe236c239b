' Builds status replies for remote callers: the service's runtime flag, license string and two
' system-error flags, optionally joined by tag and group NQ arrays or by one tag's value, quality
' and timestamp. UseProtobuf chooses the reply shape: either a BrilaRel message object or a plain
' Object array whose slot 0 is "Success" or "Error". GetServiceStatusAndTagValue also varies the
' shape by localVersion. Its tag read first tries the shared OASTags.m_TagReferencesForValues
' cache under that dictionary's lock. If that fails, it falls back to OASTags.m_Tags and stores
' the found value reference in the cache, so later reads for the same path take the quick route.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices

Friend Class OASSystem
    Friend Shared baseDir As String
    Friend Shared configFilesDir As String
    ''' <summary>
    ''' These fields describe a Windows x64 host by default. They are shared, writable Friend
    ''' fields, so any code in the assembly can replace them, and nothing in this class reads them.
    ''' </summary>
    Friend Shared LinuxOS As Boolean = False
    Friend Shared WinOS As Boolean = True
    Friend Shared NETCoreProcessType As String = "x64"

#Region "Get Status and Value by NetworkID"


    ''' <summary>
    ''' GetTagNQs is checked only on the protobuf path; the array reply never carries NQ data.
    ''' </summary>
    Friend Shared Function GetServiceStatusAndErrorStatus(ByVal UseProtobuf As Boolean, ByVal ClientID As String, ByVal GetTagNQs As Boolean) As Object
        ' The array starts with two slots so the catch block can always write "Error" and a
        ' message into slots 0 and 1, even if the exception happens before any resize.
        Dim ReturnObject(1) As Object
        Try
            If UseProtobuf Then
                If GetTagNQs Then
                    Dim SystemStatusAndTagNQs As New BrilaRel.Status_Error_And_TagNQs
                    SystemStatusAndTagNQs.Runtime = OASRuntime.m_InRuntime
                    SystemStatusAndTagNQs.LicenseString = OASLicense.GetLicenseString
                    SystemStatusAndTagNQs.SystemErrorHasOccurredAndNotRead = ModuleCommon.SystemErrorHasOccurredAndNotRead
                    SystemStatusAndTagNQs.SystemErrorExists = ModuleCommon.SystemErrorExists
                    ' Tags_NewGetTagNQsAndGroupNQs returns a two-slot array for this client: slot
                    ' 0 holds the TagNQ array and slot 1 the GroupNQ array. Each DirectCast throws
                    ' unless its slot holds exactly that array type, which sends control to the
                    ' catch block.
                    Dim TagValuesArray() As Object = OASTags.Tags_NewGetTagNQsAndGroupNQs(ClientID)
                    Dim TagNQArray() As BrilaRel.TagNQ = DirectCast(TagValuesArray(0), BrilaRel.TagNQ())
                    Dim GroupNQArray() As BrilaRel.GroupNQ = DirectCast(TagValuesArray(1), BrilaRel.GroupNQ())
                    SystemStatusAndTagNQs.TagNQs = TagNQArray
                    SystemStatusAndTagNQs.GroupNQs = GroupNQArray
                    Return SystemStatusAndTagNQs
                Else
                    Dim SystemStatus As New BrilaRel.Service_Status_And_Error_Status
                    SystemStatus.Runtime = OASRuntime.m_InRuntime
                    SystemStatus.LicenseString = OASLicense.GetLicenseString
                    SystemStatus.SystemErrorHasOccurredAndNotRead = ModuleCommon.SystemErrorHasOccurredAndNotRead
                    SystemStatus.SystemErrorExists = ModuleCommon.SystemErrorExists
                    Return SystemStatus
                End If
            Else
                ' Array layout for non-protobuf callers: 0 status word, 1 runtime flag, 2 license
                ' string, 3 error-occurred-and-not-read flag, 4 error-exists flag.
                ReDim ReturnObject(4)
                ReturnObject(0) = "Success"
                ReturnObject(1) = OASRuntime.m_InRuntime
                ReturnObject(2) = OASLicense.GetLicenseString
                ReturnObject(3) = ModuleCommon.SystemErrorHasOccurredAndNotRead
                ReturnObject(4) = ModuleCommon.SystemErrorExists
                Return ReturnObject

            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("GetServiceStatusAndErrorStatus: Main Exception: " & ex.Message)
            ' A protobuf caller that hits an exception gets an empty status message with default
            ' field values, not an error text.
            If UseProtobuf Then
                Return New BrilaRel.Service_Status_And_Error_Status
            End If
            ReturnObject(0) = "Error"
            ReturnObject(1) = "Error Getting System Status and Error Status"
            Return ReturnObject
        End Try
    End Function


    ''' <summary>
    ''' Reads one tag's current value for a caller whose credentials pass the "GetTagParameter"
    ''' check. localVersion picks the reply format: protobuf callers at 3 or above get a message
    ''' with a Timestamp field. Array callers at 2 or above get seven slots including the error
    ''' flags, and at 3 or above the value is sent as bytes.
    ''' </summary>
    Friend Shared Function GetServiceStatusAndTagValue(ByVal SecUserName As String, _
                                                ByVal SecPasswordEncrypted As String, _
                                                ByVal ReferenceGroup As String, _
                                                ByVal TagName As String, _
                                                ByVal localVersion As Integer,
                                                ByVal UseProtobuf As Boolean) As Object

        Dim ReturnObject(1) As Object
        Dim ErrorString As String
        Dim TagValue As Object
        Dim TagQualityGood As Boolean
        Dim TagTimeStamp As String
        ' hasValue is set True whenever ErrorString is filled, so here it means an error reply is
        ' due. Each later lookup step checks it and is skipped, and the error text is sent in the
        ' value slot.
        Dim hasValue As Boolean = False

        Try
            Dim InternalErrorString As String = ""
            ' ValidUserID fills InternalErrorString with the reason for a refusal, and that reason
            ' is appended after two line breaks.
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagParameter", InternalErrorString, False) Then
                hasValue = True
                ErrorString = "Invalid Security Access for Getting Tag Parameters" & vbCrLf & vbCrLf & InternalErrorString
            End If

            If Not hasValue Then
                Dim fullPathTagName As String
                ' The lookup key is the full dotted path. For example, ReferenceGroup "Area1" with
                ' TagName "Pump.Value" gives "Area1.Pump.Value", while an empty ReferenceGroup
                ' uses TagName unchanged.
                If ReferenceGroup = "" Then
                    fullPathTagName = TagName
                Else
                    fullPathTagName = ReferenceGroup & "." & TagName
                End If

                ' Get value directly from tag value reference
                Try
                    ' Any exception thrown during this cache probe is swallowed by the empty catch
                    ' below, so a failed probe simply falls through to the m_Tags lookup.
                    SyncLock OASTags.m_TagReferencesForValues
                    If OASTags.m_TagReferencesForValues.ContainsKey(fullPathTagName) Then
                        Dim TagParam As ClassParameter = CType(OASTags.m_TagReferencesForValues.Item(fullPathTagName), ClassParameter)
                        ' Check for "alternate" name being in here
                        If TagParam.FullTagPath = fullPathTagName Then
                            TagValue = TagParam.ValueForStringConvert
                            TagQualityGood = TagParam.Quality
                            ' The format keeps seven fractional-second digits, which is
                            ' 100-nanosecond resolution.
                            TagTimeStamp = TagParam.TimeStamp.ToString("yyyy-MM-dd HH:mm:ss.fffffff")
                        End If
                    End If
                    End SyncLock
                Catch
                End Try

                ' Obtain value normally from tags
                If TagValue Is Nothing Then
                    'Add lock for thread safety
                    Dim objtag As ClassTag
                    If Not hasValue Then
                        ' Check for tag existence
                        SyncLock OASTags.m_Tags
                            ' Only the existence check and fetch happen under m_Tags' lock; the
                            ' ClassTag's value is read after the lock is released.
                            If OASTags.m_Tags.ContainsKey(fullPathTagName) Then
                                objtag = CType(OASTags.m_Tags.Item(fullPathTagName), ClassTag)
                            Else
                                hasValue = True
                                ErrorString = "Cannot Obtain Tag Parameter, Tag does not exist"
                            End If
                        End SyncLock
                        If Not hasValue Then
                            If objtag Is Nothing Then
                                hasValue = True
                                ErrorString = "Cannot Obtain Tag Parameter, Tag does not exist"
                                Return ReturnObject
                            End If
                            ' Now add the tag value reference to the dictionary and get the value from it
                            If Not hasValue Then
                                ' Stores objtag.Value under the key, replacing any existing entry,
                                ' so the next call for the same path is answered by the cache
                                ' probe above.
                                SyncLock OASTags.m_TagReferencesForValues
                                    If OASTags.m_TagReferencesForValues.ContainsKey(fullPathTagName) Then
                                        OASTags.m_TagReferencesForValues(fullPathTagName) = objtag.Value
                                    Else
                                        OASTags.m_TagReferencesForValues.Add(fullPathTagName, objtag.Value)
                                    End If
                                End SyncLock
                                TagValue = objtag.Value.ValueForStringConvert
                                TagQualityGood = objtag.Value.Quality
                                TagTimeStamp = objtag.Value.TimeStamp.ToString("yyyy-MM-dd HH:mm:ss.fffffff")
                            End If
                        End If
                    End If
                End If
            End If

            ' For protobuf, localVersion 3 and above uses the message type with a Timestamp field;
            ' lower versions use the type without one.
            If UseProtobuf Then
                'New Object and build return by Version
                If localVersion >= 3 Then
                    Dim StatusAndTagValue_v3 As New BrilaRel.Service_Status_And_Tag_Value_Timestamp

                    If Not hasValue Then
                        ' A tag that exists but has no value still gets a normal reply: an empty
                        ' ValueAsString and an OAS_Value built from Nothing.
                        If TagValue Is Nothing Then
                            StatusAndTagValue_v3.ValueAsString = ""
                            StatusAndTagValue_v3.ValueAsOASValue = New BrilaRel.OAS_Value(TagValue)

                        Else
                            ' Each conversion has its own try block. A value that cannot become a
                            ' string still gets ValueAsOASValue, and one that OAS_Value rejects
                            ' still gets its string.
                            Try
                                StatusAndTagValue_v3.ValueAsString = Convert.ToString(TagValue)
                            Catch
                                StatusAndTagValue_v3.ValueAsString = ""
                            End Try
                            Try
                                StatusAndTagValue_v3.ValueAsOASValue = New BrilaRel.OAS_Value(TagValue)
                            Catch
                            End Try
                        End If
                        StatusAndTagValue_v3.Quality = TagQualityGood
                        StatusAndTagValue_v3.Timestamp = TagTimeStamp
                        StatusAndTagValue_v3.Runtime = OASRuntime.m_InRuntime
                        StatusAndTagValue_v3.LicenseString = OASLicense.GetLicenseString
                        StatusAndTagValue_v3.SystemErrorHasOccurredAndNotRead = ModuleCommon.SystemErrorHasOccurredAndNotRead
                        StatusAndTagValue_v3.SystemErrorExists = ModuleCommon.SystemErrorExists

                    Else
                        ' In the error reply, the error text fills both value fields, Quality is
                        ' False and Timestamp is the literal "?".
                        StatusAndTagValue_v3.ValueAsString = ErrorString
                        StatusAndTagValue_v3.ValueAsOASValue = New BrilaRel.OAS_Value(ErrorString)
                        StatusAndTagValue_v3.Quality = False
                        StatusAndTagValue_v3.Timestamp = "?"
                        StatusAndTagValue_v3.Runtime = OASRuntime.m_InRuntime
                        StatusAndTagValue_v3.LicenseString = OASLicense.GetLicenseString
                        StatusAndTagValue_v3.SystemErrorHasOccurredAndNotRead = ModuleCommon.SystemErrorHasOccurredAndNotRead
                        StatusAndTagValue_v3.SystemErrorExists = ModuleCommon.SystemErrorExists
                    End If
                    ' Success is True on both branches. An error reply is told apart from a good
                    ' read only by Quality False and the error text in the value fields.
                    StatusAndTagValue_v3.Success = True
                    Return StatusAndTagValue_v3

                Else
                    Dim StatusAndTagValue As New BrilaRel.Service_Status_And_Tag_Value
                    If Not hasValue Then
                        If TagValue Is Nothing Then
                            StatusAndTagValue.ValueAsString = ""
                            StatusAndTagValue.ValueAsOASValue = New BrilaRel.OAS_Value(TagValue)
                        Else
                            Try
                                StatusAndTagValue.ValueAsString = Convert.ToString(TagValue)
                            Catch
                                StatusAndTagValue.ValueAsString = ""
                            End Try
                            Try
                                StatusAndTagValue.ValueAsOASValue = New BrilaRel.OAS_Value(TagValue)
                            Catch
                            End Try
                        End If
                        StatusAndTagValue.Quality = TagQualityGood
                        StatusAndTagValue.Runtime = OASRuntime.m_InRuntime
                        StatusAndTagValue.LicenseString = OASLicense.GetLicenseString
                        StatusAndTagValue.SystemErrorHasOccurredAndNotRead = ModuleCommon.SystemErrorHasOccurredAndNotRead
                        StatusAndTagValue.SystemErrorExists = ModuleCommon.SystemErrorExists

                    Else
                        StatusAndTagValue.ValueAsString = ErrorString
                        StatusAndTagValue.ValueAsOASValue = New BrilaRel.OAS_Value(ErrorString)
                        StatusAndTagValue.Quality = False
                        StatusAndTagValue.Runtime = OASRuntime.m_InRuntime
                        StatusAndTagValue.LicenseString = OASLicense.GetLicenseString
                        StatusAndTagValue.SystemErrorHasOccurredAndNotRead = ModuleCommon.SystemErrorHasOccurredAndNotRead
                        StatusAndTagValue.SystemErrorExists = ModuleCommon.SystemErrorExists

                    End If
                    StatusAndTagValue.Success = True
                    Return StatusAndTagValue
                End If
            Else
                ' Array shape: version 2 and up has seven slots (0 status, 1 value, 2 quality, 3
                ' runtime, 4 license, 5 error-not-read, 6 error-exists); earlier versions stop at
                ' slot 4.
                Dim RemoteValueString As Object = Nothing
                If localVersion >= 2 Then
                    ReDim ReturnObject(6)
                Else
                    ReDim ReturnObject(4)
                End If
                If Not hasValue Then
                    If TagValue Is Nothing Then
                        RemoteValueString = ""
                    Else
                        Try
                            ' Version 3 and up sends the value through ClassByteConvert.ToByte,
                            ' which requires TagValue to be an Object array. If the cast or the
                            ' conversion throws, the value goes out as an empty string. Earlier
                            ' versions get ToString.
                            If localVersion >= 3 Then
                                RemoteValueString = ClassByteConvert.ToByte(CType(TagValue, Object()))
                            Else
                                RemoteValueString = TagValue.ToString
                            End If
                        Catch
                            RemoteValueString = ""
                        End Try
                    End If
                    If localVersion >= 2 Then
                        ReDim ReturnObject(6)
                        ReturnObject(0) = "Success"
                        ReturnObject(1) = RemoteValueString
                        ReturnObject(2) = TagQualityGood
                        ReturnObject(3) = OASRuntime.m_InRuntime
                        ReturnObject(4) = OASLicense.GetLicenseString
                        ReturnObject(5) = ModuleCommon.SystemErrorHasOccurredAndNotRead
                        ReturnObject(6) = ModuleCommon.SystemErrorExists
                    Else
                        ReDim ReturnObject(4)
                        ReturnObject(0) = "Success"
                        ReturnObject(1) = RemoteValueString
                        ReturnObject(2) = TagQualityGood
                        ReturnObject(3) = OASRuntime.m_InRuntime
                        ReturnObject(4) = OASLicense.GetLicenseString
                    End If
                Else
                    ' The error array puts "Error" in slot 0, the error text in slot 1 and False
                    ' quality in slot 2, with the same trailing status slots as a success reply.
                    If localVersion >= 2 Then
                        ReDim ReturnObject(6)
                        ReturnObject(0) = "Error"
                        ReturnObject(1) = ErrorString
                        ReturnObject(2) = False
                        ReturnObject(3) = OASRuntime.m_InRuntime
                        ReturnObject(4) = OASLicense.GetLicenseString
                        ReturnObject(5) = ModuleCommon.SystemErrorHasOccurredAndNotRead
                        ReturnObject(6) = ModuleCommon.SystemErrorExists
                    Else
                        ReDim ReturnObject(4)
                        ReturnObject(0) = "Error"
                        ReturnObject(1) = ErrorString
                        ReturnObject(2) = False
                        ReturnObject(3) = OASRuntime.m_InRuntime
                        ReturnObject(4) = OASLicense.GetLicenseString
                    End If
                End If
                Return ReturnObject
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: GetServiceStatusAndTagValue: Main Exception: " & ex.Message)
            ' After an unexpected exception, a protobuf caller gets the older
            ' Service_Status_And_Tag_Value with only ErrorString set, whatever localVersion was.
            If UseProtobuf Then
                Dim StatusAndTagValue As New BrilaRel.Service_Status_And_Tag_Value
                StatusAndTagValue.ErrorString = "Error Getting Tag Value Exception: " & ex.Message
                Return StatusAndTagValue
            End If
            ' The array keeps whatever size it had when the exception occurred, so any slots after
            ' 1 stay Nothing.
            ReturnObject(0) = "Error"
            ReturnObject(1) = "Error Getting Tag Value Exception: " & ex.Message
            Return ReturnObject
        End Try
    End Function


#End Region

End Class
