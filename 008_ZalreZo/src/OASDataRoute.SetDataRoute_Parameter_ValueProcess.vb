' Applies one named parameter value at a time to a ClassDataRoute, and reads data route properties
' through a request queue. The "DataRouteTags" path unpacks a flat object array into six parallel
' per-tag arrays. It then merges them with the route's existing fields and swaps in a new field
' array. The property read checks two permissions, then enqueues a request tagged with a fresh
' GUID on m_DataRouteConfigQueue. It polls m_DataRouteConfigResponses until an entry with that
' GUID appears; this code never adds that entry itself.
Imports System.Collections.Concurrent
Imports System.Threading

Partial Friend Class OASDataRoute

    ''' <summary>
    ''' Dispatches on ParameterType and writes the converted Value into DataRoute. The returned flag
    ''' is set only by the "Name" case, so every other case returns False even when it changed the
    ''' route. Version picks which spellings and formats are accepted for time-of-day and event-type
    ''' values. Unknown ParameterType strings fall through with no effect and return False.
    ''' </summary>
    Private Shared Function SetDataRoute_Parameter_ValueProcess(ByVal ParameterType As String, ByVal Value As Object, ByRef DataRoute As ClassDataRoute, ByVal Version As Integer) As Boolean
        Try
            Dim changed As Boolean = False

            Try

                Select Case ParameterType
                    Case "Name"
                        ' The change test runs before the assignment, so it compares against the
                        ' old name.
                        If CStr(Value) <> DataRoute.Name Then changed = True
                        DataRoute.Name = Value
                    Case "DataRouteTags"
                        ' Nothing leaves the existing fields untouched, because the rebuild below
                        ' is skipped entirely.
                        If Value Is Nothing Then Exit Select
                        Dim DestinationTags As String() = {}
                        Dim UseSourceTag As Boolean() = {}
                        Dim SourceTag As String() = {}
                        Dim SourceTagType As ClassOASProperties.RouteDataTypes() = {}
                        Dim SourceValue As String() = {}
                        Dim DelayTime As Double() = {}
                        Dim TagCount As Integer
                        Dim Index As Integer
                        Dim index1 As Integer
                        ' Layout: element 0 is a count, element 1 is TagCount, then six blocks of
                        ' TagCount items each: destination tags, use-source flags, source tags,
                        ' source type names, source values, delay times. For TagCount = 2 the
                        ' blocks sit at indices 2-3, 4-5, 6-7, 8-9, 10-11 and 12-13, so at least
                        ' 14 elements are needed.
                        Dim arraydata = CType(Value, Object())
                        Dim count = CType(arraydata(0), Integer)
                        TagCount = CType(arraydata(1), Integer)
                        ' When count is below 1 no tag data is read and the six arrays stay empty.
                        If count >= 1 Then
                            ' Long arithmetic keeps 2 + 6 * TagCount from overflowing Integer for
                            ' very large counts. The exception is caught by the inner Catch and
                            ' logged, and DataRoute keeps its old fields because nothing has been
                            ' assigned yet.
                            If TagCount < 0 OrElse 2L + 6L * CLng(TagCount) > CLng(arraydata.Length) Then
                                Throw New ArgumentOutOfRangeException(NameOf(Value), "Tag count does not match the supplied data route tag data.")
                            End If
                            ' A TagCount of 0 gives upper bound -1, which ReDim turns into empty
                            ' arrays.
                            ReDim DestinationTags(TagCount - 1)
                            ReDim UseSourceTag(TagCount - 1)
                            ReDim SourceTag(TagCount - 1)
                            ReDim SourceTagType(TagCount - 1)
                            ReDim SourceValue(TagCount - 1)
                            ReDim DelayTime(TagCount - 1)
                            Index = 2
                            ' Index keeps advancing across all six loops, so their order must
                            ' match the block order of the packed array.
                            For index1 = 0 To TagCount - 1
                                DestinationTags(index1) = CType(arraydata(Index), String)
                                Index += 1
                            Next
                            For index1 = 0 To TagCount - 1
                                UseSourceTag(index1) = CType(arraydata(Index), Boolean)
                                Index += 1
                            Next
                            For index1 = 0 To TagCount - 1
                                SourceTag(index1) = CType(arraydata(Index), String)
                                Index += 1
                            Next
                            For index1 = 0 To TagCount - 1
                                ' Any type name not matched below keeps this Double default.
                                SourceTagType(index1) = ClassOASProperties.RouteDataTypes.Double_x_Float
                                Dim sourceTagtypeText = CType(arraydata(Index), String)
                                ' Both the compact and the spaced spellings are accepted for
                                ' multi-word type names.
                                Select Case sourceTagtypeText
                                    Case "Double"
                                        SourceTagType(index1) = ClassOASProperties.RouteDataTypes.Double_x_Float
                                    Case "Single"
                                        SourceTagType(index1) = ClassOASProperties.RouteDataTypes.Single_x_Float
                                    Case "SByte"
                                        SourceTagType(index1) = ClassOASProperties.RouteDataTypes.SByte
                                    Case "Byte"
                                        SourceTagType(index1) = ClassOASProperties.RouteDataTypes.Byte
                                    Case "ShortInteger", "Short Integer"
                                        SourceTagType(index1) = ClassOASProperties.RouteDataTypes.Short_x_Integer
                                    Case "UnsignedShortInteger", "Unsigned Short Integer"
                                        SourceTagType(index1) = ClassOASProperties.RouteDataTypes.Unsigned_x_Short_x_Integer
                                    Case "Integer"
                                        SourceTagType(index1) = ClassOASProperties.RouteDataTypes.Integer
                                    Case "UnsignedInteger", "Unsigned Integer"
                                        SourceTagType(index1) = ClassOASProperties.RouteDataTypes.Unsigned_x_Integer
                                    Case "LongInteger", "Long Integer"
                                        SourceTagType(index1) = ClassOASProperties.RouteDataTypes.Long_x_Integer
                                    Case "UnsignedLongInteger", "Unsigned Long Integer"
                                        SourceTagType(index1) = ClassOASProperties.RouteDataTypes.Unsigned_x_Long_x_Integer
                                    Case "Boolean"
                                        SourceTagType(index1) = ClassOASProperties.RouteDataTypes.Boolean
                                    Case "String"
                                        SourceTagType(index1) = ClassOASProperties.RouteDataTypes.String
                                End Select

                                Index += 1

                            Next
                            For index1 = 0 To TagCount - 1
                                SourceValue(index1) = CType(arraydata(Index), String)
                                Index += 1
                            Next
                            For index1 = 0 To TagCount - 1
                                DelayTime(index1) = CType(arraydata(Index), Double)
                                Index += 1
                            Next
                        End If

                        ' Fields are matched by a composite key of destination tag, "_|_" and
                        ' delay time. A field whose destination and delay both survive is reused
                        ' as the same object and updated in place.
                        Dim dict As New Dictionary(Of String, Object)
                        Dim DRFKey As New List(Of Object)
                        Dim OldKeysToRemove As New List(Of Object)
                        Dim DFR As ClassDataRouteField
                        Dim drfk As String
                        Dim t As String
                        Dim DRFRemove As String
                        Dim i As Integer
                        Dim matchFound As Boolean
                        Dim j As Integer
                        Dim DRFName As String
                        For Each DFR In DataRoute.GetCopyOfExistingFields
                            ' For example, tag "T1" with delay 0.5 gives key "T1_|_0.5".
                            ' Double.ToString follows the current culture, so the decimal
                            ' separator can differ between machines. When two existing fields
                            ' share a key, only the first is kept.
                            If Not dict.ContainsKey(DFR.DestinationTag & "_|_" & DFR.DelayTime.ToString) Then
                                dict.Add(DFR.DestinationTag & "_|_" & DFR.DelayTime.ToString, DFR)
                                DRFKey.Add(DFR.DestinationTag & "_|_" & DFR.DelayTime.ToString)
                            End If
                        Next
                        ' Each existing key not produced by any incoming destination/delay pair is
                        ' marked for removal.
                        For Each drfk In DRFKey
                            matchFound = False
                            For i = 0 To DestinationTags.GetLength(0) - 1
                                If drfk = DestinationTags(i) & "_|_" & DelayTime(i).ToString Then
                                    matchFound = True
                                    Exit For
                                End If
                            Next
                            If Not matchFound Then OldKeysToRemove.Add(drfk)
                        Next
                        For Each DRFRemove In OldKeysToRemove
                            If dict.ContainsKey(DRFRemove) Then
                                dict.Remove(DRFRemove)
                            End If
                        Next
                        ' DRFKey is cleared and reused to record the new field order.
                        DRFKey.Clear()

                        ' Each incoming tag either updates the matching existing field or creates
                        ' a new one. If the input repeats a destination/delay pair, the second
                        ' pass updates the object created by the first. The key is then listed
                        ' twice, so that object appears twice in the result.
                        For j = 0 To TagCount - 1
                            DRFName = DestinationTags(j) & "_|_" & DelayTime(j).ToString
                            If dict.ContainsKey(DRFName) Then
                                DFR = CType(dict.Item(DRFName), ClassDataRouteField)
                                DFR.DestinationTag = DestinationTags(j)
                                DFR.UseSourceTag = UseSourceTag(j)

                                DFR.SourceTag = SourceTag(j)
                                DFR.SourceDataType = SourceTagType(j)
                                DFR.SourceValue = SourceValue(j)
                                ' Reassigning the same delay keeps the field's key unchanged.
                                DFR.DelayTime = DelayTime(j)
                            Else
                                DFR = New ClassDataRouteField(DestinationTags(j), UseSourceTag(j), SourceTag(j), SourceTagType(j), SourceValue(j), DelayTime(j))
                                dict.Add(DFR.DestinationTag & "_|_" & DFR.DelayTime.ToString, DFR)
                            End If
                            DRFKey.Add(DFR.DestinationTag & "_|_" & DFR.DelayTime.ToString)
                        Next

                        Dim FieldIndex As Integer = 0
                        ' The new array follows the incoming tag order rather than the old field
                        ' order. An empty DRFKey gives bound -1 and therefore an empty array.
                        Dim newDatFields(DRFKey.Count - 1) As ClassDataRouteField
                        For Each t In DRFKey
                            DFR = CType(dict.Item(t), ClassDataRouteField)
                            newDatFields(FieldIndex) = DFR
                            FieldIndex += 1
                        Next

                        ' The whole array is replaced, so fields dropped from the dictionary
                        ' disappear from the route.
                        DataRoute.DataRouteFields = newDatFields
                    Case "RouteType"
                        ' Both spellings map to the same enum value. An unrecognised string leaves
                        ' RouteType unchanged, and a Nothing Value throws here and is logged by
                        ' the inner Catch.
                        Select Case Value.ToString
                            Case "EventDriven", "Event Driven"
                                DataRoute.RouteType = ClassOASProperties.RouteTypes.Event_x_Driven
                            Case "Continuous"
                                DataRoute.RouteType = ClassOASProperties.RouteTypes.Continuous
                            Case "SpecificTimeOfDay", "Specific Time of Day"
                                DataRoute.RouteType = ClassOASProperties.RouteTypes.Specific_x_Time_x_of_x_Day
                            Case "DestinationChange", "Destination Change"
                                DataRoute.RouteType = ClassOASProperties.RouteTypes.Destination_x_Change
                            Case "SourceChange", "Source Change"
                                DataRoute.RouteType = ClassOASProperties.RouteTypes.Source_x_Change
                        End Select
                    Case "RouteRate"
                        ' Each simple property uses CType. A value that cannot convert throws, is
                        ' logged below, and the property keeps its old value.
                        DataRoute.RouteRate = CType(Value, Double)
                    Case "UseTagValueForRouteRate"
                        DataRoute.UseTagValueForRouteRate = CType(Value, Boolean)
                    Case "TagForRouteRate"
                        DataRoute.TagForRouteRate = CType(Value, String)
                    Case "RouteActive"
                        DataRoute.RouteActive = CType(Value, Boolean)
                    Case "UseTagValueToActivateRoute"
                        DataRoute.UseTagValueToActivateRoute = CType(Value, Boolean)
                    Case "TagForActivateRoute"
                        DataRoute.TagForActivateRoute = CType(Value, String)
                    Case "TagForEventDrivenRoute"
                        DataRoute.TagForEventDrivenRoute = CType(Value, String)
                    Case "TimeOfDayToRouteData"
                        ' From version 2 on, Value must be a DateTime. Only its time of day is
                        ' kept, and the date part is discarded.
                        If Version >= 2 Then
                            Dim DateAndTime As Date = CType(Value, DateTime)
                            Value = DateAndTime.TimeOfDay
                        Else
                            ' Before version 2, a string "h:m:s" is parsed, with missing trailing
                            ' parts counting as zero. For example, "7:30" becomes 7 h 30 m 0 s,
                            ' and "25:00" becomes one day and one hour. Non-string values go
                            ' straight to the TimeSpan conversion below.
                            If Value.GetType Is GetType(String) Then
                                Dim NewDateAndTime As TimeSpan
                                Try
                                    Dim TimeParts As String() = CType(Value, String).Split(":", StringSplitOptions.None)
                                    Dim hours As Integer = 0
                                    Dim minutes As Integer = 0
                                    Dim seconds As Integer = 0
                                    If TimeParts.GetLength(0) > 0 Then hours = Convert.ToInt32(TimeParts(0))
                                    If TimeParts.GetLength(0) > 1 Then minutes = Convert.ToInt32(TimeParts(1))
                                    If TimeParts.GetLength(0) > 2 Then seconds = Convert.ToInt32(TimeParts(2))
                                    NewDateAndTime = TimeSpan.FromHours(hours)
                                    NewDateAndTime = NewDateAndTime.Add(TimeSpan.FromMinutes(minutes))
                                    NewDateAndTime = NewDateAndTime.Add(TimeSpan.FromSeconds(seconds))
                                Catch ex As Exception
                                    ' Any unparsable part resets the whole time to midnight rather
                                    ' than keeping the parts that did parse.
                                    NewDateAndTime = TimeSpan.FromHours(0)
                                End Try
                                Value = NewDateAndTime
                            End If
                        End If
                        DataRoute.TimeOfDayToRouteData = CType(Value, TimeSpan)
                    Case "EventDrivenDigitalRouteType"
                        ' Version 2 and later expects the spaced spellings, and earlier versions
                        ' expect the compact ones. A spelling from the wrong version matches no
                        ' case and leaves the value unchanged.
                        If Version >= 2 Then
                            Select Case Value.ToString
                                Case "False to True"
                                    DataRoute.EventDrivenDigitalRouteType = ClassOASProperties.EventRouteTypes.False_x_to_x_True
                                Case "True to False"
                                    DataRoute.EventDrivenDigitalRouteType = ClassOASProperties.EventRouteTypes.True_x_to_x_False
                                Case "Both"
                                    DataRoute.EventDrivenDigitalRouteType = ClassOASProperties.EventRouteTypes.Both
                            End Select
                        Else
                            Select Case Value.ToString
                                Case "FalseToTrue"
                                    DataRoute.EventDrivenDigitalRouteType = ClassOASProperties.EventRouteTypes.False_x_to_x_True
                                Case "TrueToFalse"
                                    DataRoute.EventDrivenDigitalRouteType = ClassOASProperties.EventRouteTypes.True_x_to_x_False
                                Case "Both"
                                    DataRoute.EventDrivenDigitalRouteType = ClassOASProperties.EventRouteTypes.Both
                            End Select
                        End If
                End Select

            Catch ex As Exception
                ' After logging, execution continues to the Return, so a late failure still
                ' reports any name change already detected.
                If m_LogErrors Then LogError("SetDataRoute_Parameter_Value: ParameterType: " & ParameterType & " Exception: " & ex.Message)
            End Try

            Return changed

        Catch ex As Exception
            ' Reached only if something outside the inner Try fails; it reports no change.
            If m_LogErrors Then LogError("ModuleCommon: SetDataRoute_Parameter_Value: Main Exception: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Handles only "Name", with the same change test as above. DBFieldName appears only in the log
    ''' message, and any other ParameterType returns False.
    ''' </summary>
    Private Shared Function SetDataRoute_DBField_Value(ByVal ParameterType As String, ByVal Value As Object, ByRef DataRoute As ClassDataRoute, ByVal DBFieldName As String) As Boolean

        Try
            Dim changed As Boolean = False

            Try

                Select Case ParameterType
                    Case "Name"
                        If CStr(Value) <> DataRoute.Name Then changed = True
                        DataRoute.Name = Value

                End Select

            Catch ex As Exception
                If m_LogErrors Then LogError("SetDataRoute_DBField_Value: ParameterType: " & ParameterType & " DBFieldName: " & DBFieldName & " Exception: " & ex.Message)
            End Try

            Return changed

        Catch ex As Exception
            If m_LogErrors Then LogError("ModuleCommon: SetDataRoute_DBField_Value: Main Exception: " & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns a two-element array {"Error", message} on failure. Otherwise it returns whatever the
    ''' queued request produces. The caller must pass both permission checks, group names first and
    ''' then parameters, each reported with its own message.
    ''' </summary>
    Friend Shared Function SecureGetDataRouteProperties(
                ByVal SecUserName As String, ByVal SecPasswordEncrypted As String,
                    ByVal GroupName As String, ByVal Version As Integer, ByVal CallDirectly As Boolean,
                    ByVal ConvertPropertiesVersion As Integer, ByVal ReturnAllGroups As Boolean) As Object()
        Try
            Dim results(1) As Object
            Dim errormessage As String = ""
            If Not ValidUserID(SecUserName, SecPasswordEncrypted, "GetDataRouteGroupNames", errormessage, False) Then
                results(0) = "Error"
                results(1) = "Invalid Security Access for Obtaining Data Route Group Names" & vbCrLf & vbCrLf & errormessage
                Return results
            End If
            ' The same errormessage variable is passed to both checks, so its contents after the
            ' first check carry into this call.
            If Not ValidUserID(SecUserName, SecPasswordEncrypted, "GetDataRouteParameter", errormessage, False) Then
                results(0) = "Error"
                results(1) = "Invalid Security Access for Obtaining Data Route Parameters" & vbCrLf & vbCrLf & errormessage
                Return results
            End If
            ' Version and ConvertPropertiesVersion are forwarded unchanged inside the request.
            Return localGetDataRouteProperties(GroupName, Version, ConvertPropertiesVersion, ReturnAllGroups)
        Catch ex As Exception
            ' Any unexpected failure is reported in the same two-element error shape as the
            ' permission failures, so callers need only one check.
            If m_LogErrors Then LogError("ModuleCommon: SecureGetDataRouteProperties: Main Exception: " & ex.Message)
            Dim results(1) As Object
            results(0) = "Error"
            results(1) = "Error obtaining data route groups"
            Return results
        End Try
    End Function

    ''' <summary>
    ''' Turns an asynchronous request/response exchange into a blocking call. It enqueues a request
    ''' object and then waits until a response keyed by the same ID shows up.
    ''' </summary>
    Private Shared Function localGetDataRouteProperties(ByVal Name As String, ByVal Version As Integer,
            ByVal ConvertPropertiesVersion As Integer, ByVal ReturnAllGroups As Boolean) As Object()

        Try

            ' A new GUID per call lets concurrent callers pick out their own response.
            Dim myID As String = Guid.NewGuid().ToString()

            ' Enqueueing happens under a lock on the queue object, which serialises it with any
            ' other code that locks the same object.
            SyncLock m_DataRouteConfigQueue
                m_DataRouteConfigQueue.Enqueue(New ClassNameAndObject("localGetDataRouteProperties",
                                                                   New Object() {Name, Version, ConvertPropertiesVersion, ReturnAllGroups}, myID))
            End SyncLock

            ' Polls every 50 ms with no time limit, so the calling thread stays blocked for as
            ' long as no response with myID is present.
            Do
                Thread.Sleep(50)
            Loop While Not m_DataRouteConfigResponses.ContainsKey(myID)

            ' The response is read and then removed, so each ID is consumed once and the response
            ' dictionary does not keep growing.
            Dim obj As ClassNameAndObject = m_DataRouteConfigResponses.Item(myID)
            m_DataRouteConfigResponses.Remove(myID)

            ' A response value that is not an Object() makes the cast throw, and the caller gets
            ' the generic error array below.
            Return CType(obj.Value, Object())

        Catch ex As Exception
            ' Errors come back in the same {"Error", message} shape used by the secured entry
            ' point.
            If m_LogErrors Then LogError("ModuleCommon: localGetDataRouteProperties: Main Exception: " & ex.Message)
            Dim results(1) As Object
            results(0) = "Error"
            results(1) = "Error obtaining data route properties"
            Return results
        End Try

    End Function

End Class
