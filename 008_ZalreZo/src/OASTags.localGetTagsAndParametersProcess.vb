' Answers a request for chosen settings of every tag under an optional dotted path and returns
' them as one flat Object array. The request is decoded first. Each requested name is split into a
' source and a property name: the source is the tag name itself, its value parameter or one of six
' alarm-limit parameters, and the property name is cut from the rest. Then m_Tags is locked and
' the matching keys are collected and sorted. Each tag is walked slot by slot, reading one
' property from the chosen parameter object, or a fixed default when a limit is not in use. The
' tag count is written into the reply only after that pass.
Option Explicit On
Imports System.Threading
Imports BrateRa

Partial Class OASTags

#Region "Get Tags And Parameters"

    ''' <summary>
    ''' Builds one reply for every tag under an optional path. The reply is either a two-element
    ''' error array or "Success" followed by a flat list of per-tag values; the layout note sits
    ''' where the reply list is started.
    ''' </summary>
    Private Shared Function localGetTagsAndParametersProcess(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ValuesArray() As Object) As Object()

        ' The upper bound of 1 makes this the two-element error reply: status text, then message.
        Dim locReturnObject(1) As Object

        ' One Try wraps the decoding, the mapping pass and the whole locked tag pass. A bad cast
        ' of a request element lands in the Catch at the end, and so does a name too short for its
        ' prefix cut. So do a property read on a Nothing parameter object and any failure while
        ' enumerating m_Tags. Only the choice of the parameter object for a single entry has a
        ' handler of its own, further down, so only that step can fail without ending the call.
        Try

            ' Extract the values from the array
            Dim locCurrentVersion As Integer
            ' Expected layout of ValuesArray: 0 is a version number, 1 is the path, 2 is the array
            ' of parameter names. A shorter array or an element of another type throws and goes to
            ' the outer Catch.
            locCurrentVersion = ValuesArray(0)
            ' The path goes through Visual Basic's implicit conversion from Object to String. It
            ' acts only as a prefix filter on the dictionary keys further down and never changes
            ' what an entry contains, since the Tag column is built from each tag's own
            ' ReferencePath and Name.
            Dim locPath As String = ValuesArray(1)

            ' The names in this array are read in order in the mapping pass, and their count fixes
            ' the size of the two mapped arrays. Position is what ties a reply entry to the name
            ' that asked for it: slot n of each tag's row answers request name n, so a client must
            ' keep its own copy of the order it sent.
            Dim locRequestParameters() As String
            ' The element must be an actual String array. An Object array holding strings cannot
            ' be converted, and the cast exception ends in the outer error reply.
            locRequestParameters = ValuesArray(2)

            ' Only Nothing is rejected here. An empty array passes, and each matching tag then
            ' contributes no entries.
            If locRequestParameters Is Nothing Then
                ' This reply is returned before m_Tags is locked, so a request with no parameter
                ' array never waits on the tag lock and never reads the tag dictionary.
                locReturnObject(0) = "Error"
                locReturnObject(1) = "No parameters were specified to obtain"
                Return locReturnObject
            End If

            ' locParameter is used only in the mapping pass. The per-tag pass never looks at the
            ' raw names again and reads the two mapped arrays by index instead. All prefix parsing
            ' therefore happens once per call rather than once per tag, and a parsing failure
            ' stops the call before any tag is visited.
            Dim locParameter As String
            ' The list holds mixed types (strings, numbers, booleans, dates and Nothing). The
            ' reply is therefore an Object array whose entries a client must cast by position.
            Dim locReturnList As New List(Of Object)
            ' locCount has no initializer and so starts at 0. Its final value replaces the
            ' placeholder in slot 1 of the reply, and it stays 0 when no key matches the path.
            Dim locCount As Integer

            Dim locName As String
            ' locTag is declared outside the tag loop, so it keeps the previous tag until it is
            ' assigned again. The lookup further down therefore sets it to Nothing explicitly when
            ' a name is not found, rather than leaving it untouched.
            Dim locTag As ClassTag
            ' locError has no initializer and starts False. It turns True only in the Case Else of
            ' the source select and in the inner Catch. A True value makes the current slot
            ' Nothing without reading any property, and it is cleared again before the next
            ' parameter.
            Dim locError As Boolean
            Dim locTimeOnAfterQuality As Boolean = False

            ' Mapped Request Parameters used to obtain values
            Dim locMappedRequestParameters(locRequestParameters.GetLength(0) - 1) As String
            ' The property slot holds the text left after the prefix cut. It must equal one of the
            ' Case labels of the property selects exactly, spaces included, such as "High Range"
            ' or "Out Of Range". Any other text matches no label and that slot gets Nothing for
            ' every tag.
            Dim locPropertyRequestParameters(locRequestParameters.GetLength(0) - 1) As String
            Dim locCurrentIndex As Integer = 0
            ' The total is kept apart from locCurrentIndex because that variable is reused as the
            ' counter of the per-tag loop. With three request names this is 3, and each tag's loop
            ' runs the index from 0 to 2. With an empty array it is 0, the loop body never runs
            ' and each matching tag adds no entries but is still counted.
            Dim locTotalParameterCount As Integer = locRequestParameters.GetLength(0)

            'first loop through all passed in parameters and determine what should be returned from that parameter
            For Each locParameter In locRequestParameters
                ' "Tag" must match exactly; "Tags" is treated as unknown. A Nothing entry fails
                ' this test and then throws at StartsWith, which fails the whole call.
                If locParameter = "Tag" Then
                    ' Both arrays get "Tag" here. The per-tag pass tests only the mapped array for
                    ' it and builds the entry from the tag's path and name, so the property slot
                    ' of a Tag column is never read.
                    locMappedRequestParameters(locCurrentIndex) = "Tag"
                    locPropertyRequestParameters(locCurrentIndex) = "Tag"
                ElseIf locParameter.StartsWith("Value") = True Then
                    ' StartsWith with a single String argument compares case-sensitively, so a
                    ' name starting "value" in lower case matches no prefix and ends in the Else
                    ' branch, giving Nothing for every tag. Worked example for the cut below:
                    ' "Value - Offset" is 5 + 3 + 6 characters, and removing 8 leaves "Offset".
                    ' The three skipped characters are never checked, so "ValueXYZOffset" gives
                    ' the same property.
                    locMappedRequestParameters(locCurrentIndex) = "Value"
                    ' The prefix length plus three characters is cut off, leaving the property
                    ' name. "Value" is 5 characters, so 8 are removed: "Value" plus any three
                    ' characters plus "Gain" leaves "Gain". A parameter shorter than the cut
                    ' throws ArgumentOutOfRangeException, and the outer Catch turns that into an
                    ' error reply for the whole call.
                    locPropertyRequestParameters(locCurrentIndex) = locParameter.Remove(0, 8)
                ElseIf locParameter.StartsWith("HighHighAlarmLimit") = True Then
                    ' HighHighAlarmLimit is tested before HighAlarmLimit, but neither name is a
                    ' prefix of the other, because their fifth letters are H and A. Swapping these
                    ' two branches would not change any mapping, and the Value test above cannot
                    ' claim either name.
                    locMappedRequestParameters(locCurrentIndex) = "HighHighAlarmLimit"
                    ' Same rule as for Value: the 18 characters of "HighHighAlarmLimit" plus 3
                    ' gives 21.
                    locPropertyRequestParameters(locCurrentIndex) = locParameter.Remove(0, 21)
                ElseIf locParameter.StartsWith("HighAlarmLimit") = True Then
                    ' Worked example: "HighAlarmLimit - Desc" is 14 + 3 + 4 = 21 characters, and
                    ' removing the first 17 leaves "Desc", one of the labels the property selects
                    ' know.
                    locMappedRequestParameters(locCurrentIndex) = "HighAlarmLimit"
                    ' 14 characters plus 3 gives 17.
                    locPropertyRequestParameters(locCurrentIndex) = locParameter.Remove(0, 17)
                ElseIf locParameter.StartsWith("LowAlarmLimit") = True Then
                    ' The cut counts characters and does not look for a separator. With a
                    ' one-character separator, "LowAlarmLimit.Units" loses 16 characters: the
                    ' prefix, the dot and "Un". That leaves "its", which matches no property
                    ' label, so that slot is Nothing for every tag instead of failing the call.
                    locMappedRequestParameters(locCurrentIndex) = "LowAlarmLimit"
                    ' 13 characters plus 3 gives 16.
                    locPropertyRequestParameters(locCurrentIndex) = locParameter.Remove(0, 16)
                ElseIf locParameter.StartsWith("LowLowAlarmLimit") = True Then
                    locMappedRequestParameters(locCurrentIndex) = "LowLowAlarmLimit"
                    ' 16 characters plus 3 gives 19. "LowLowAlarmLimit" does not start with
                    ' "LowAlarmLimit", so the branch order does not decide between the two.
                    locPropertyRequestParameters(locCurrentIndex) = locParameter.Remove(0, 19)
                ElseIf locParameter.StartsWith("DigitalAlarmLimit") = True Then
                    ' A digital limit is handled as a Boolean later. When it is not in use its
                    ' default value is True, and in both the default and the in-use branch its
                    ' Data Type is reported as "Boolean".
                    locMappedRequestParameters(locCurrentIndex) = "DigitalAlarmLimit"
                    ' 17 characters plus 3 gives 20.
                    locPropertyRequestParameters(locCurrentIndex) = locParameter.Remove(0, 20)
                ElseIf locParameter.StartsWith("ROCAlarmLimit") = True Then
                    ' The rate-of-change limit shares the default value 100.0 with the high-high
                    ' limit. For Out Of Range it falls to the same Double.MaxValue the high limits
                    ' use.
                    locMappedRequestParameters(locCurrentIndex) = "ROCAlarmLimit"
                    ' 13 characters plus 3 gives 16.
                    locPropertyRequestParameters(locCurrentIndex) = locParameter.Remove(0, 16)
                Else
                    ' Unrecognised names still take a slot, so every request column yields exactly
                    ' one output entry per tag. The empty mapping falls to Case Else below and
                    ' yields Nothing.
                    locMappedRequestParameters(locCurrentIndex) = ""
                    ' The property slot is set as well, though it is never consulted for these
                    ' columns. The empty mapping sets locError before any property select runs, so
                    ' the entry becomes Nothing without looking at this slot.
                    locPropertyRequestParameters(locCurrentIndex) = ""
                End If
                ' The increment sits after the whole If chain and outside every branch. Each
                ' request name therefore advances the index exactly once, whichever branch handled
                ' it, and a new branch added above cannot skip it.
                locCurrentIndex += 1
            Next

            ' Reply layout is two header entries followed by the tag data as one flat list. Each
            ' tag contributes one entry per requested parameter, in request order, and tags follow
            ' the sorted order below. A client splits the data into rows by the number of
            ' parameters it asked for.
            locReturnList.Add("Success")
            ' The 1 is a placeholder. Slot 1 is overwritten with locCount after the tag pass, so a
            ' client never receives this literal as such. "Success" in slot 0 is what separates
            ' this reply from the two-element replies that start with "Error".
            locReturnList.Add(1)

            Dim locPathToCheck As String
            ' The trailing dot stops a path from matching a sibling that only shares its start.
            ' With path "Area1", "Area1.Pump" matches but "Area10.Pump" does not.
            If locPath <> "" Then
                ' The filter is a plain prefix test on the key, so it takes every tag below the
                ' path, not only direct children. With path "Area1", both "Area1.Pump" and
                ' "Area1.Sub.Valve" are included, while a key equal to "Area1" itself is not,
                ' since it lacks the trailing dot.
                locPathToCheck = locPath & "."
            End If

            ' The lock is held across the whole collect, sort and read pass. That keeps the
            ' dictionary from being enumerated or read while another thread that also locks m_Tags
            ' changes it. A long parameter list or many tags keeps the lock held longer.
            SyncLock m_Tags

                'Before ordering, get a list of tags to order
                Dim locListToSort As New List(Of String)
                ' Only keys are gathered in this pass. The tag objects are fetched again by name
                ' after sorting, still inside the same SyncLock, so the sorted list and the
                ' dictionary describe the same state.
                For Each locName In m_Tags.Keys
                    ' A Nothing path compares equal to "" in Visual Basic, so it behaves like no
                    ' path and locPathToCheck is never read.
                    If locPath = "" Then
                        'a. no path
                        locListToSort.Add(locName)
                    Else
                        'b. with path
                        If locName.StartsWith(locPathToCheck) = True Then
                            ' StartsWith here is case-sensitive as well, so a path of "area1" does
                            ' not match a key of "Area1.Pump".
                            locListToSort.Add(locName)
                        End If
                    End If
                Next

                'sort  list of tags in ascending order and then go thru sorted list
                locListToSort.Sort()
                ' Sort with no comparer uses the default string comparer, so names sort as text
                ' and not by embedded numbers: "Tank10" comes before "Tank2". This order becomes
                ' the row order of the reply, and a client that needs numeric order must sort
                ' again.
                For Each locName In locListToSort

                    ' The key was just read from m_Tags under the same lock, so it is expected to
                    ' be present. The check still keeps a missing key from throwing; such a name
                    ' is skipped and not counted.
                    If m_Tags.ContainsKey(locName) Then
                        ' Item is read with the key that ContainsKey just confirmed. Both calls
                        ' run under the lock, so no other code that locks m_Tags can remove the
                        ' key between them.
                        locTag = m_Tags.Item(locName)
                    Else
                        ' Because locTag lives outside the loop, this assignment is what stops a
                        ' missing name from reusing the previous tag. Without it, that tag would
                        ' be written a second time and counted twice.
                        locTag = Nothing
                    End If

                    ' Only tags found here append entries and raise locCount, so the count matches
                    ' the number of rows appended.
                    If Not locTag Is Nothing Then

                        ' locCurrentIndex is reused from the mapping pass. It indexes both mapped
                        ' arrays, which share the request order.
                        For locCurrentIndex = 0 To (locTotalParameterCount - 1)

                            ' The Tag column needs no parameter object, so it skips the flags and
                            ' the inner Try. If a ReferencePath or Name getter throws here, the
                            ' whole call fails rather than blanking one entry.
                            If locMappedRequestParameters(locCurrentIndex) = "Tag" Then
                                ' The Tag column returns the full dotted name built from the tag's
                                ' own path and name, not the dictionary key. With ReferencePath
                                ' "Area1" and Name "Pump" it sends "Area1.Pump"; a tag with no
                                ' path gets no leading dot.
                                If locTag.ReferencePath = "" Then
                                    ' Visual Basic string equality treats Nothing as equal to "",
                                    ' so a tag whose ReferencePath is Nothing also gets just its
                                    ' Name, with no leading dot.
                                    locReturnList.Add(locTag.Name)
                                Else
                                    locReturnList.Add(locTag.ReferencePath & "." & locTag.Name)
                                End If
                            Else
                                ' Both flags are reset for every parameter. Without this, the
                                ' state of the previous column would carry over into this one.
                                locError = False
                                ' True means the requested alarm limit is not in use on this tag.
                                ' locValue is then left unset, and the fixed defaults below are
                                ' returned instead of the tag's settings.
                                locTimeOnAfterQuality = False
                                ' A local declared inside a loop without an initializer keeps its
                                ' last value between iterations in Visual Basic. The flags above,
                                ' not locValue itself, decide whether it is read.
                                Dim locValue As ClassParameter
                                ' The inner Try covers only choosing locValue: reading
                                ' locTag.Value, the IsHighHighAlarmLimit-style flags and the limit
                                ' objects. A getter that throws here costs just this one entry,
                                ' which becomes Nothing, and the rest of the row and the remaining
                                ' tags go on normally.
                                Try
                                    ' The mapped name picks only the source object. Which property
                                    ' is read is decided afterwards from the property slot, so the
                                    ' same property label can be asked of the value and of any
                                    ' limit.
                                    Select Case locMappedRequestParameters(locCurrentIndex)
                                        ' Value has no in-use test and always reads locTag.Value.
                                        ' Only the alarm limits can fall back to defaults.
                                        Case "Value"
                                            locValue = locTag.Value
                                        Case "HighHighAlarmLimit"
                                            ' When a limit is in use, its own parameter object
                                            ' supplies every property. So "Gain" requested on an
                                            ' alarm limit reads the limit's Gain, not the value's.
                                            If locTag.IsHighHighAlarmLimit = True Then
                                                locValue = locTag.HighHighAlarmLimit
                                            Else
                                                locTimeOnAfterQuality = True
                                            End If
                                        Case "HighAlarmLimit"
                                            If locTag.IsHighAlarmLimit = True Then
                                                locValue = locTag.HighAlarmLimit
                                            Else
                                                locTimeOnAfterQuality = True
                                            End If
                                        Case "LowAlarmLimit"
                                            If locTag.IsLowAlarmLimit = True Then
                                                locValue = locTag.LowAlarmLimit
                                            Else
                                                locTimeOnAfterQuality = True
                                            End If
                                        Case "LowLowAlarmLimit"
                                            If locTag.IsLowLowAlarmLimit = True Then
                                                locValue = locTag.LowLowAlarmLimit
                                            Else
                                                locTimeOnAfterQuality = True
                                            End If
                                        Case "DigitalAlarmLimit"
                                            If locTag.IsDigitalAlarmLimit = True Then
                                                locValue = locTag.DigitalAlarmLimit
                                            Else
                                                locTimeOnAfterQuality = True
                                            End If
                                        Case "ROCAlarmLimit"
                                            If locTag.IsROCAlarmLimit = True Then
                                                locValue = locTag.ROCAlarmLimit
                                            Else
                                                locTimeOnAfterQuality = True
                                            End If
                                        ' Reached for names mapped to "" in the first pass.
                                        Case Else
                                            locError = True
                                            locValue = Nothing
                                    End Select
                                Catch ex As Exception
                                    ' The exception is dropped without logging. Unlike the outer
                                    ' Catch, nothing is written to OASLogs here, and the only
                                    ' trace in the reply is Nothing in this slot.
                                    locError = True
                                    locValue = Nothing
                                End Try

                                ' Property reads below are outside the inner Try. An exception
                                ' here, including one from a Nothing locValue, ends the whole call
                                ' with the outer error reply instead of blanking a single entry.
                                If locError = False Then
                                    ' This branch is reached only for the six alarm-limit sources,
                                    ' because only their arms set the flag. That is why the nested
                                    ' selects on the mapped name below list exactly those six.
                                    ' Only Out Of Range, which groups them differently, has a Case
                                    ' Else.
                                    If locTimeOnAfterQuality = True Then
                                        ' Defaults for an alarm limit that is not in use, so the
                                        ' row still has an entry for each requested property.
                                        Select Case locPropertyRequestParameters(locCurrentIndex)
                                            ' The in-use branch sends Value as text through CStr,
                                            ' but these defaults are boxed Double or Boolean
                                            ' values. A client reading a limit's Value column must
                                            ' therefore accept either form, depending on whether
                                            ' the limit is in use.
                                            Case "Value"
                                                Select Case locMappedRequestParameters(locCurrentIndex)
                                                    ' The default limits sit inside the default 0 to 100
                                                    ' range returned below: high-high 100, high 80, low
                                                    ' 20, low-low 0.
                                                    Case "HighHighAlarmLimit" : locReturnList.Add(100.0)
                                                    Case "HighAlarmLimit" : locReturnList.Add(80.0)
                                                    Case "LowAlarmLimit" : locReturnList.Add(20.0)
                                                    Case "LowLowAlarmLimit" : locReturnList.Add(0.0)
                                                    ' The digital limit's default is a Boolean True, the
                                                    ' only value among these six that is not a Double.
                                                    Case "DigitalAlarmLimit" : locReturnList.Add(True)
                                                    Case "ROCAlarmLimit" : locReturnList.Add(100.0)
                                                End Select
                                            ' These names are the same ones the in-use branch
                                            ' reports for limits, so a limit column's Data Type
                                            ' does not depend on whether the limit is in use.
                                            Case "Data Type"
                                                Select Case locMappedRequestParameters(locCurrentIndex)
                                                    Case "HighHighAlarmLimit" : locReturnList.Add("Float")
                                                    Case "HighAlarmLimit" : locReturnList.Add("Float")
                                                    Case "LowAlarmLimit" : locReturnList.Add("Float")
                                                    Case "LowLowAlarmLimit" : locReturnList.Add("Float")
                                                    Case "DigitalAlarmLimit" : locReturnList.Add("Boolean")
                                                    Case "ROCAlarmLimit" : locReturnList.Add("Float")
                                                End Select
                                            ' Properties without a default here, such as
                                            ' "SimulationType" or "Array Length", fall to Case
                                            ' Else and return Nothing.
                                            Case "SimulationRate" : locReturnList.Add(1.0)
                                            Case "Gain" : locReturnList.Add(1.0)
                                            Case "Offset" : locReturnList.Add(0.0)
                                            Case "High Range" : locReturnList.Add(100.0)
                                            Case "Low Range" : locReturnList.Add(0.0)
                                            Case "Limit Writes" : locReturnList.Add(False)
                                            Case "Out Of Range"
                                                Select Case locMappedRequestParameters(locCurrentIndex)
                                                    ' High limits default to Double.MaxValue and low
                                                    ' limits to Double.MinValue. The digital and
                                                    ' rate-of-change limits take the Case Else value.
                                                    Case "HighHighAlarmLimit" : locReturnList.Add(Double.MaxValue)
                                                    Case "HighAlarmLimit" : locReturnList.Add(Double.MaxValue)
                                                    Case "LowAlarmLimit" : locReturnList.Add(Double.MinValue)
                                                    Case "LowLowAlarmLimit" : locReturnList.Add(Double.MinValue)
                                                    Case Else : locReturnList.Add(Double.MaxValue)
                                                End Select
                                            ' Both access flags default to False, so a limit not
                                            ' in use is reported as neither read-only nor
                                            ' write-only.
                                            Case "Read Only Value" : locReturnList.Add(False)
                                            Case "Write Only Value" : locReturnList.Add(False)
                                            Case "Source" : locReturnList.Add("Value")
                                            Case "OPC Item" : locReturnList.Add("")
                                            Case "Tag Client Item" : locReturnList.Add("")
                                            Case "UDP Client Item" : locReturnList.Add("")
                                            Case "Source Values On Bad Quality" : locReturnList.Add("NormalBadQuality")
                                            Case "Override OPC Quality On Bad Quality" : locReturnList.Add(True)
                                            Case "Default Value Type On Bad Quality" : locReturnList.Add("Float")
                                            Case "Default Value On Bad Quality" : locReturnList.Add(0.0)
                                            Case "Tag For Source On Bad Quality" : locReturnList.Add("")
                                            Case "Is Trend Point" : locReturnList.Add(False)
                                            ' Time Stamp Offset Hours defaults to an Integer 0,
                                            ' while neighbouring numeric defaults such as Offset
                                            ' use Doubles. Each slot must be cast by its own type.
                                            Case "Time Stamp Offset Hours" : locReturnList.Add(0)
                                            Case "Desc" : locReturnList.Add("")
                                            Case "Set Alarm Text" : locReturnList.Add("None")
                                            Case "Set Alarm Text Tag" : locReturnList.Add("")
                                            Case "Set Alarm Text Calculation" : locReturnList.Add("")
                                            Case "Text Append True" : locReturnList.Add("")
                                            Case "Text Append False" : locReturnList.Add("")
                                            Case "Units" : locReturnList.Add("")
                                            Case "Document" : locReturnList.Add("")
                                            Case "TagID" : locReturnList.Add("")
                                            Case "OPC Update Rate" : locReturnList.Add(1.0)
                                            Case "OPC Access Path" : locReturnList.Add("")
                                            Case "Enable Device Read" : locReturnList.Add(False)
                                            Case "Device Read Tag" : locReturnList.Add("")
                                            Case "OPC Enable Comm" : locReturnList.Add(False)
                                            Case "OPC Enable Comm Tag" : locReturnList.Add("")
                                            Case "Driver Interface" : locReturnList.Add("")
                                            Case "Driver Interface Polling Rate" : locReturnList.Add(1.0)
                                            Case "Driver Interface Keep Item On Scan" : locReturnList.Add(True)
                                            Case "Driver Interface Enable Device Read" : locReturnList.Add(False)
                                            Case "Driver Interface Device Read Tag" : locReturnList.Add("")
                                            Case "Driver Interface Enable Comm" : locReturnList.Add(False)
                                            Case "Driver Interface Enable Comm Tag" : locReturnList.Add("")
                                            Case "Quality Stats Reset By Tag" : locReturnList.Add(False)
                                            Case "Quality Stats Reset Tag" : locReturnList.Add("")
                                            ' Defaults that name an enum member call ToString on
                                            ' it, as the in-use branch does on the stored enum.
                                            ' Renaming a member therefore changes the text clients
                                            ' see in both branches.
                                            Case "MTConnect Data Type" : locReturnList.Add(ClassParameterMTConnectTag.MTConnectDataTypes.DataItem.ToString)
                                            Case "MTConnect Id" : locReturnList.Add("")
                                            Case "MTConnect Name" : locReturnList.Add("")
                                            Case "MTConnect Type" : locReturnList.Add("")
                                            Case "MTConnect Sub Type" : locReturnList.Add("")
                                            Case "MTConnect Category" : locReturnList.Add("")
                                            Case "MTConnect Statistic" : locReturnList.Add("")
                                            Case "MTConnect Representation" : locReturnList.Add("")
                                            Case "MTConnect Native Units" : locReturnList.Add("")
                                            Case "MTConnect Units" : locReturnList.Add("")
                                            Case "MTConnect Native Scale" : locReturnList.Add("")
                                            Case "MTConnect Significant Digits" : locReturnList.Add(0)
                                            Case "MTConnect Sample Rate" : locReturnList.Add(0)
                                            Case "MTConnect Coordinate System" : locReturnList.Add("")
                                            Case "BACnet Device Instance" : locReturnList.Add(0UI)
                                            Case "BACnet Object Type" : locReturnList.Add(ClassOASProperties.BACnetObjectTypes.AnalogInput.ToString)
                                            Case "BACnet Object Instance" : locReturnList.Add(0UI)
                                            Case "BACnet Property" : locReturnList.Add(ClassOASProperties.BACnetPropertyTypes.PresentValue.ToString)
                                            Case "BACnet Property Number" : locReturnList.Add(0)
                                            Case "BACnet Array Index" : locReturnList.Add(-1)
                                            ' BACnet write priorities run from 1 to 16, with 16
                                            ' the lowest.
                                            Case "BACnet Write Priority" : locReturnList.Add(16)
                                            Case "BACnet Use COV" : locReturnList.Add(False)
                                            Case "BACnet Release After" : locReturnList.Add(0.0)
                                            Case "BCMPin" : locReturnList.Add(BCMPins.GPIO5.ToString)
                                            Case "PinMode" : locReturnList.Add(PinModes.Input.ToString)
                                            Case "Table Name" : locReturnList.Add("")
                                            Case "Use Tag Value For Table Name" : locReturnList.Add(False)
                                            Case "Tag For Table Name" : locReturnList.Add("")
                                            Case "Field Name" : locReturnList.Add("")
                                            ' The brackets escape Double, a Visual Basic keyword,
                                            ' so it can be used as a member name of DBFieldTypes.
                                            Case "Field Data Type" : locReturnList.Add(ClassOASProperties.DBFieldTypes.[Double].ToString)
                                            Case "Where String" : locReturnList.Add("")
                                            Case "Use Tag Value For Where String" : locReturnList.Add(False)
                                            Case "Tag For Where String" : locReturnList.Add("")
                                            Case "Order By String" : locReturnList.Add("")
                                            Case "Use Tag Value For Order By String" : locReturnList.Add(False)
                                            Case "Tag For Order By String" : locReturnList.Add("")
                                            Case "Modbus Memory Type" : locReturnList.Add(ClassParameterModbusTag.ModbusMemoryTypes.HoldingRegister.ToString)
                                            Case "Modbus Device Address" : locReturnList.Add(1)
                                            Case "Modbus Data Type" : locReturnList.Add(ClassParameterModbusTag.ModbusDataTypes.SignedInteger16Bit.ToString)
                                            Case "Modbus Address" : locReturnList.Add(1)
                                            Case "Modbus Bit Position" : locReturnList.Add(0)
                                            Case "Modbus Number Of Words For String" : locReturnList.Add(2)
                                            ' 125 registers and 2000 coils are the largest counts
                                            ' one Modbus read request can carry.
                                            Case "Modbus Max Words Per Packet" : locReturnList.Add(125)
                                            Case "Modbus Max Bits Per Packet" : locReturnList.Add(2000)
                                            Case "Modbus Little-Endian" : locReturnList.Add(False)
                                            Case "Modbus Word Swap" : locReturnList.Add(False)
                                            Case "Modbus Byte Swap" : locReturnList.Add(False)
                                            Case "Modbus Zero Based Addressing" : locReturnList.Add(True)
                                            Case "CANBus Block Number" : locReturnList.Add(0)
                                            Case "CANBus Index" : locReturnList.Add(1)
                                            Case "CANBus Block Type" : locReturnList.Add(ClassParameterCANBusTag.CANBusBlockTypes.Binary.ToString)
                                            Case "AB Logix Data Type" : locReturnList.Add(ClassOASProperties.ABLogixDataTypes.AUTO.ToString)
                                            Case "AB Address" : locReturnList.Add("")
                                            Case "Siemens Address" : locReturnList.Add("")
                                            ' This default is a literal, whereas the in-use branch
                                            ' builds the text by cutting the first 16 characters
                                            ' from the enum name.
                                            Case "Siemens Data Type" : locReturnList.Add("Int16")
                                            Case "Siemens String Length" : locReturnList.Add(254)
                                            Case "Kafka Topic" : locReturnList.Add("")
                                            Case "MQTT Topic" : locReturnList.Add("")
                                            ' The QoS default is fixed text, while the in-use
                                            ' branch sends whatever MQTTQoS.ToString returns. Both
                                            ' arrive as strings.
                                            Case "MQTT QoS" : locReturnList.Add("AtMostOnce")
                                            Case "MQTT Topic Timeout" : locReturnList.Add(0)
                                            Case "MQTT Include TimeStamp" : locReturnList.Add(False)
                                            Case "MQTT Include Quality" : locReturnList.Add(False)
                                            Case "SpB Client Group ID" : locReturnList.Add("")
                                            Case "SpB Client Edge Node ID" : locReturnList.Add("")
                                            Case "SpB Client Device ID" : locReturnList.Add("")
                                            Case "SpB Client Metric Name" : locReturnList.Add("")
                                            Case "AWS IoT Gateway Topic" : locReturnList.Add("")
                                            Case "AWS IoT Gateway Topic Timeout" : locReturnList.Add(0)
                                            Case "AWS IoT Gateway Include TimeStamp" : locReturnList.Add(False)
                                            Case "AWS IoT Gateway Include Quality" : locReturnList.Add(False)
                                            Case "OPCUA NodeID" : locReturnList.Add("")
                                            Case "OPCUA Namespace" : locReturnList.Add("")
                                            ' "String" is one of the four short names the in-use
                                            ' branch maps IdTypes members to, so the default and
                                            ' real entries use the same words.
                                            Case "OPCUA IdType" : locReturnList.Add("String")
                                            Case "OPCUA Register NodeID" : locReturnList.Add(False)
                                            Case "OPCUA Queue Size" : locReturnList.Add(1)
                                            Case "OPCUA Discard Oldest" : locReturnList.Add(True)
                                            Case "OPCUA Sampling Interval" : locReturnList.Add(-1)
                                            Case "OPCUA Data Change Trigger" : locReturnList.Add("StatusValue")
                                            Case "OPCUA Deadband Type" : locReturnList.Add("None")
                                            Case "OPCUA Deadband" : locReturnList.Add(0)
                                            ' "JSON" likewise matches the text the in-use branch
                                            ' sends for StructureConversionTypes.JSON.
                                            Case "OPCUA Structure Conversion" : locReturnList.Add("JSON")
                                            Case "Alarm Enable" : locReturnList.Add(False)
                                            Case "Alarm Enable With Tag" : locReturnList.Add(False)
                                            Case "Alarm Enable Tag" : locReturnList.Add("")
                                            Case "Alarm Enable With Tag On False" : locReturnList.Add(False)
                                            Case "Latch Enable" : locReturnList.Add(False)
                                            Case "Daily Time Range Disable" : locReturnList.Add(False)
                                            Case "Daily Time Range Disable Start Hour" : locReturnList.Add(0)
                                            Case "Daily Time Range Disable Start Minute" : locReturnList.Add(0)
                                            Case "Daily Time Range Disable End Hour" : locReturnList.Add(0)
                                            Case "Daily Time Range Disable End Minute" : locReturnList.Add(0)
                                            Case "Date Range Disable" : locReturnList.Add(False)
                                            ' Both date defaults are DateTime.MinValue boxed as a
                                            ' DateTime, so these slots carry a date object and not
                                            ' text.
                                            Case "Date Range Disable Start" : locReturnList.Add(DateTime.MinValue)
                                            Case "Date Range Disable End" : locReturnList.Add(DateTime.MinValue)
                                            Case "Log As Event" : locReturnList.Add(False)
                                            Case "Alarm Priority" : locReturnList.Add(0)
                                            Case "Alarm Group" : locReturnList.Add("")
                                            Case "Sample Rate" : locReturnList.Add(3600)
                                            Case "Alarm Delay Time" : locReturnList.Add(0)
                                            Case "Alarm Deadband" : locReturnList.Add(0.0)
                                            Case "Calculation" : locReturnList.Add("")
                                            Case "JSONStructure" : locReturnList.Add("")
                                            Case "JSONStructureFromTag" : locReturnList.Add(False)
                                            Case "JSONStructureTag" : locReturnList.Add("")
                                            ' The default is Nothing, so in the reply this entry
                                            ' cannot be told apart from an unknown property.
                                            Case "KeysAndTags" : locReturnList.Add(Nothing)
                                            Case "Time On And Count Enable" : locReturnList.Add(False)
                                            Case "Time On And Count Current Day Reset Hour" : locReturnList.Add(0)
                                            Case "Time On And Count Current Day Reset Minute" : locReturnList.Add(0)
                                            Case "Time On Units" : locReturnList.Add(ClassTimeOnAndCountParameter.TimeOnTypes.Minutes.ToString)
                                            Case "Time On And Count Period 1 Minutes" : locReturnList.Add(0)
                                            Case "Time On And Count Period 2 Minutes" : locReturnList.Add(0)
                                            Case "Reset Time On And Count" : locReturnList.Add(False)
                                            Case "Reset Time On And Count Tag" : locReturnList.Add(False)
                                            Case "ROC Alarm Type" : locReturnList.Add(0)
                                            Case "Total Enable" : locReturnList.Add(False)
                                            Case "Total Active" : locReturnList.Add(True)
                                            Case "Total Active By Tag" : locReturnList.Add(False)
                                            Case "Total Active Tag" : locReturnList.Add("")
                                            Case "Total Sample Rate" : locReturnList.Add(1)
                                            Case "Total Gain" : locReturnList.Add(1)
                                            Case "Total Gain By Tag" : locReturnList.Add(False)
                                            Case "Total Gain Tag" : locReturnList.Add("")
                                            Case "Total Initial" : locReturnList.Add(0)
                                            Case "Total Reset Daily" : locReturnList.Add(False)
                                            Case "Total Reset Monthly" : locReturnList.Add(False)
                                            Case "Total Reset Hour" : locReturnList.Add(0)
                                            Case "Total Reset Minute" : locReturnList.Add(0)
                                            Case "Total Reset By Tag" : locReturnList.Add(False)
                                            Case "Total Reset Tag" : locReturnList.Add("")
                                            ' In this branch every arm, including this one,
                                            ' appends exactly one entry, so a limit that is not in
                                            ' use always fills its slot and later columns stay
                                            ' aligned.
                                            Case Else
                                                locReturnList.Add(Nothing)
                                        End Select
                                    Else
                                        ' Here locValue is the object chosen above: the tag's
                                        ' Value for Value columns, or the in-use limit's own
                                        ' parameter for limit columns. Most arms pass one of its
                                        ' properties straight into the list, so the boxed type a
                                        ' client receives is the type of that property.
                                        Select Case locPropertyRequestParameters(locCurrentIndex)
                                            ' The value is sent as text, and the separate "Data
                                            ' Type" entry carries its type. CStr of an array or
                                            ' other object value throws, and because this is
                                            ' outside the inner Try, the whole call fails.
                                            Case "Value" : locReturnList.Add(CStr(locValue.Value))
                                            ' Type names sent to clients differ from the enum
                                            ' names. For example, DoubleFloat is reported as
                                            ' "Float" and IntegerNumber as "Integer".
                                            Case "Data Type"
                                                Select Case locMappedRequestParameters(locCurrentIndex)
                                                    Case "Value"
                                                        ' Scalar types get short names, while ObjectType and
                                                        ' the array types go out under their enum names
                                                        ' unchanged, such as "ArrayDouble".
                                                        Select Case locValue.DataType
                                                            Case ClassOASProperties.DataTypeTypes.DoubleFloat : locReturnList.Add("Float")
                                                            Case ClassOASProperties.DataTypeTypes.IntegerNumber : locReturnList.Add("Integer")
                                                            Case ClassOASProperties.DataTypeTypes.LogicalDiscrete : locReturnList.Add("Boolean")
                                                            Case ClassOASProperties.DataTypeTypes.TextString : locReturnList.Add("String")
                                                            Case ClassOASProperties.DataTypeTypes.JSON : locReturnList.Add("JSON")
                                                            Case ClassOASProperties.DataTypeTypes.SingleFloat : locReturnList.Add("Single")
                                                            Case ClassOASProperties.DataTypeTypes.SByteInteger : locReturnList.Add("SByte")
                                                            Case ClassOASProperties.DataTypeTypes.ByteInteger : locReturnList.Add("Byte")
                                                            Case ClassOASProperties.DataTypeTypes.ShortInteger : locReturnList.Add("Short")
                                                            Case ClassOASProperties.DataTypeTypes.UShortInteger : locReturnList.Add("UShort")
                                                            Case ClassOASProperties.DataTypeTypes.UIntegerNumber : locReturnList.Add("UInteger")
                                                            Case ClassOASProperties.DataTypeTypes.LongInteger : locReturnList.Add("Long")
                                                            Case ClassOASProperties.DataTypeTypes.ULongInteger : locReturnList.Add("ULong")
                                                            Case ClassOASProperties.DataTypeTypes.ArrayDouble : locReturnList.Add("ArrayDouble")
                                                            Case ClassOASProperties.DataTypeTypes.ArrayInteger : locReturnList.Add("ArrayInteger")
                                                            Case ClassOASProperties.DataTypeTypes.ArrayString : locReturnList.Add("ArrayString")
                                                            Case ClassOASProperties.DataTypeTypes.ArraySingle : locReturnList.Add("ArraySingle")
                                                            Case ClassOASProperties.DataTypeTypes.ArrayByte : locReturnList.Add("ArrayByte")
                                                            Case ClassOASProperties.DataTypeTypes.ArrayBool : locReturnList.Add("ArrayBool")
                                                            Case ClassOASProperties.DataTypeTypes.ObjectType : locReturnList.Add("ObjectType")
                                                            Case Else
                                                        End Select
                                                    ' Alarm limits always report Float, or Boolean for
                                                    ' the digital limit, whatever the tag's own data
                                                    ' type.
                                                    Case "HighHighAlarmLimit" : locReturnList.Add("Float")
                                                    Case "HighAlarmLimit" : locReturnList.Add("Float")
                                                    Case "LowAlarmLimit" : locReturnList.Add("Float")
                                                    Case "LowLowAlarmLimit" : locReturnList.Add("Float")
                                                    Case "DigitalAlarmLimit" : locReturnList.Add("Boolean")
                                                    Case "ROCAlarmLimit" : locReturnList.Add("Float")
                                                End Select
                                            Case "SimulationRate" : locReturnList.Add(locValue.SimulationRate)
                                            Case "SimulationType" : locReturnList.Add(locValue.SimulationType.ToString)
                                            ' EnableBitmask, Bitmask and BitmaskCompress have no
                                            ' arm in the default branch, so for a limit that is
                                            ' not in use these labels come back as Nothing.
                                            Case "EnableBitmask" : locReturnList.Add(locValue.EnableBitmask)
                                            Case "Bitmask" : locReturnList.Add(locValue.Bitmask)
                                            Case "BitmaskCompress" : locReturnList.Add(locValue.BitmaskCompress)
                                            Case "Gain" : locReturnList.Add(locValue.Gain)
                                            Case "Offset" : locReturnList.Add(locValue.Offset)
                                            Case "High Range" : locReturnList.Add(locValue.HighRange)
                                            Case "Low Range" : locReturnList.Add(locValue.LowRange)
                                            Case "Limit Writes" : locReturnList.Add(locValue.LimitWrites)
                                            Case "Out Of Range" : locReturnList.Add(locValue.OutOfRange)
                                            Case "Read Only Value" : locReturnList.Add(locValue.ReadOnlyValue)
                                            Case "Write Only Value" : locReturnList.Add(locValue.WriteOnlyValue)
                                            ' Enum-typed properties are sent as their names via
                                            ' ToString, not as numbers. The defaults above use the
                                            ' same form so both branches look alike to a client.
                                            Case "Source" : locReturnList.Add(locValue.ParameterSource.ToString)
                                            Case "OPC Item" : locReturnList.Add(locValue.OPCItem)
                                            Case "Tag Client Item" : locReturnList.Add(locValue.TagClientItem)
                                            Case "UDP Client Item" : locReturnList.Add(locValue.UDPClientItem)
                                            Case "Source Values On Bad Quality" : locReturnList.Add(locValue.SourceValuesOnBadQuality.ToString)
                                            Case "Override OPC Quality On Bad Quality" : locReturnList.Add(locValue.OverrideOPCQualityOnBadQuality)
                                            Case "Default Value Type On Bad Quality"
                                                ' Each member mapped here gets the same text as in
                                                ' the Data Type mapping above, so a client can
                                                ' compare a value's type with its bad-quality
                                                ' default type directly.
                                                Select Case locValue.DefaultValueType
                                                    Case ClassOASProperties.DataTypeTypes.DoubleFloat : locReturnList.Add("Float")
                                                    Case ClassOASProperties.DataTypeTypes.IntegerNumber : locReturnList.Add("Integer")
                                                    Case ClassOASProperties.DataTypeTypes.LogicalDiscrete : locReturnList.Add("Boolean")
                                                    Case ClassOASProperties.DataTypeTypes.TextString : locReturnList.Add("String")
                                                    Case ClassOASProperties.DataTypeTypes.SingleFloat : locReturnList.Add("Single")
                                                    Case ClassOASProperties.DataTypeTypes.SByteInteger : locReturnList.Add("SByte")
                                                    Case ClassOASProperties.DataTypeTypes.ByteInteger : locReturnList.Add("Byte")
                                                    Case ClassOASProperties.DataTypeTypes.ShortInteger : locReturnList.Add("Short")
                                                    Case ClassOASProperties.DataTypeTypes.UShortInteger : locReturnList.Add("UShort")
                                                    Case ClassOASProperties.DataTypeTypes.UIntegerNumber : locReturnList.Add("UInteger")
                                                    Case ClassOASProperties.DataTypeTypes.LongInteger : locReturnList.Add("Long")
                                                    Case ClassOASProperties.DataTypeTypes.ULongInteger : locReturnList.Add("ULong")
                                                    Case ClassOASProperties.DataTypeTypes.ObjectType : locReturnList.Add("ObjectType")
                                                    Case Else
                                                End Select
                                            ' Unlike Value, DefaultValue goes into the list as its
                                            ' own object rather than through CStr.
                                            Case "Default Value On Bad Quality" : locReturnList.Add(locValue.DefaultValue)
                                            Case "Tag For Source On Bad Quality" : locReturnList.Add(locValue.TagForSourceOnBadQuality)
                                            Case "Is Trend Point" : locReturnList.Add(locValue.IsTrendPoint)
                                            Case "Time Stamp Offset Hours" : locReturnList.Add(locValue.TimeStampOffsetHours)
                                            Case "Desc" : locReturnList.Add(locValue.Desc)
                                            Case "Set Alarm Text" : locReturnList.Add(locValue.SetAlarmText)
                                            Case "Set Alarm Text Tag" : locReturnList.Add(locValue.SetAlarmTextTag)
                                            Case "Set Alarm Text Calculation" : locReturnList.Add(locValue.SetAlarmTextCalculation)
                                            ' Labels and property names do not always match. "Text
                                            ' Append True" reads DigitalAlarmTextAppendTrue,
                                            ' "Source" reads ParameterSource and "MTConnect Id"
                                            ' reads MTConnect_Id, so search by label when tracing
                                            ' a column.
                                            Case "Text Append True" : locReturnList.Add(locValue.DigitalAlarmTextAppendTrue)
                                            Case "Text Append False" : locReturnList.Add(locValue.DigitalAlarmTextAppendFalse)
                                            Case "Units" : locReturnList.Add(locValue.Units)
                                            Case "Document" : locReturnList.Add(locValue.Document)
                                            Case "TagID" : locReturnList.Add(locValue.TagID)
                                            Case "OPC Update Rate" : locReturnList.Add(locValue.OPCUpdateRate)
                                            Case "OPC Access Path" : locReturnList.Add(locValue.OPCAccessPath)
                                            ' OPC Enumerated, OPC Enumerated Values and Keep OPC
                                            ' Item On Scan exist only in this branch, so the
                                            ' default branch returns Nothing for them.
                                            Case "OPC Enumerated" : locReturnList.Add(locValue.OPCEnumerated)
                                            Case "OPC Enumerated Values" : locReturnList.Add(locValue.OPCEnumeratedValues)
                                            Case "Keep OPC Item On Scan" : locReturnList.Add(locValue.KeepOPCItemOnScan)
                                            Case "Enable Device Read" : locReturnList.Add(locValue.EnableDeviceRead)
                                            Case "Device Read Tag" : locReturnList.Add(locValue.DeviceReadTag)
                                            Case "OPC Enable Comm" : locReturnList.Add(locValue.OPCEnableComm)
                                            Case "OPC Enable Comm Tag" : locReturnList.Add(locValue.OPCEnableCommTag)
                                            Case "Driver Interface" : locReturnList.Add(locValue.DriverInterface)
                                            Case "Driver Interface Polling Rate" : locReturnList.Add(locValue.DriverInterfacePollingRate)
                                            Case "Driver Interface Keep Item On Scan" : locReturnList.Add(locValue.DriverInterfaceKeepItemOnScan)
                                            Case "Driver Interface Enable Device Read" : locReturnList.Add(locValue.DriverInterfaceEnableDeviceRead)
                                            Case "Driver Interface Device Read Tag" : locReturnList.Add(locValue.DriverInterfaceDeviceReadTag)
                                            Case "Driver Interface Enable Comm" : locReturnList.Add(locValue.DriverInterfaceEnableComm)
                                            Case "Driver Interface Enable Comm Tag" : locReturnList.Add(locValue.DriverInterfaceEnableCommTag)
                                            Case "Quality Stats Reset By Tag" : locReturnList.Add(locValue.QualityStatsResetByTag)
                                            Case "Quality Stats Reset Tag" : locReturnList.Add(locValue.QualityStatsResetTag)
                                            Case "MTConnect Data Type" : locReturnList.Add(locValue.MTConnectDataType.ToString)
                                            Case "MTConnect Id" : locReturnList.Add(locValue.MTConnect_Id)
                                            Case "MTConnect Name" : locReturnList.Add(locValue.MTConnect_Name)
                                            Case "MTConnect Type" : locReturnList.Add(locValue.MTConnect_Type)
                                            Case "MTConnect Sub Type" : locReturnList.Add(locValue.MTConnect_SubType)
                                            Case "MTConnect Category" : locReturnList.Add(locValue.MTConnect_Category)
                                            Case "MTConnect Statistic" : locReturnList.Add(locValue.MTConnect_Statistic)
                                            Case "MTConnect Representation" : locReturnList.Add(locValue.MTConnect_Representation)
                                            Case "MTConnect Native Units" : locReturnList.Add(locValue.MTConnect_NativeUnits)
                                            Case "MTConnect Units" : locReturnList.Add(locValue.MTConnect_Units)
                                            Case "MTConnect Native Scale" : locReturnList.Add(locValue.MTConnect_NativeScale)
                                            Case "MTConnect Significant Digits" : locReturnList.Add(locValue.MTConnect_SignificantDigits)
                                            Case "MTConnect Sample Rate" : locReturnList.Add(locValue.MTConnect_SampleRate)
                                            Case "MTConnect Coordinate System" : locReturnList.Add(locValue.MTConnect_CoordinateSystem)
                                            Case "BACnet Device Instance" : locReturnList.Add(locValue.BACnet_DeviceInstance)
                                            ' The BACnet object type and property go out as text
                                            ' through ToString, while the instance numbers and the
                                            ' property number are added as their own values.
                                            Case "BACnet Object Type" : locReturnList.Add(locValue.BACnet_ObjectType.ToString)
                                            Case "BACnet Object Instance" : locReturnList.Add(locValue.BACnet_ObjectInstance)
                                            Case "BACnet Property" : locReturnList.Add(locValue.BACnet_Property.ToString)
                                            Case "BACnet Property Number" : locReturnList.Add(locValue.BACnet_PropertyNumber)
                                            Case "BACnet Array Index" : locReturnList.Add(locValue.BACnet_ArrayIndex)
                                            Case "BACnet Write Priority" : locReturnList.Add(locValue.BACnet_WritePriority)
                                            Case "BACnet Use COV" : locReturnList.Add(locValue.BACnet_UseCOV)
                                            Case "BACnet Release After" : locReturnList.Add(locValue.BACnet_ReleaseAfter)
                                            Case "BCMPin" : locReturnList.Add(locValue.BCMPin.ToString)
                                            Case "PinMode" : locReturnList.Add(locValue.PinMode.ToString)
                                            Case "Table Name" : locReturnList.Add(locValue.TableName)
                                            Case "Use Tag Value For Table Name" : locReturnList.Add(locValue.UseTagValueForTableName)
                                            Case "Tag For Table Name" : locReturnList.Add(locValue.TagForTableName)
                                            Case "Field Name" : locReturnList.Add(locValue.FieldName)
                                            Case "Field Data Type" : locReturnList.Add(locValue.FieldDataType.ToString)
                                            Case "Where String" : locReturnList.Add(locValue.WhereString)
                                            Case "Use Tag Value For Where String" : locReturnList.Add(locValue.UseTagValueForWhereString)
                                            Case "Tag For Where String" : locReturnList.Add(locValue.TagForWhereString)
                                            Case "Order By String" : locReturnList.Add(locValue.OrderByString)
                                            Case "Use Tag Value For Order By String" : locReturnList.Add(locValue.UseTagValueForOrderByString)
                                            Case "Tag For Order By String" : locReturnList.Add(locValue.TagForOrderByString)
                                            ' Modbus memory and data types are sent as names,
                                            ' while addresses, bit position and packet sizes are
                                            ' sent as numbers in whatever type the parameter
                                            ' stores them.
                                            Case "Modbus Memory Type" : locReturnList.Add(locValue.ModbusMemoryType.ToString)
                                            Case "Modbus Device Address" : locReturnList.Add(locValue.ModbusDeviceAddress)
                                            Case "Modbus Data Type" : locReturnList.Add(locValue.ModbusDataType.ToString)
                                            Case "Modbus Address" : locReturnList.Add(locValue.ModbusAddress)
                                            Case "Modbus Bit Position" : locReturnList.Add(locValue.ModbusBitPosition)
                                            Case "Modbus Number Of Words For String" : locReturnList.Add(locValue.ModbusNumberOfWordsForString)
                                            Case "Modbus Max Words Per Packet" : locReturnList.Add(locValue.ModbusMaxWordsPerPacket)
                                            Case "Modbus Max Bits Per Packet" : locReturnList.Add(locValue.ModbusMaxBitsPerPacket)
                                            Case "Modbus Little-Endian" : locReturnList.Add(locValue.ModbusLittleEndian)
                                            Case "Modbus Word Swap" : locReturnList.Add(locValue.ModbusWordSwap)
                                            Case "Modbus Byte Swap" : locReturnList.Add(locValue.ModbusByteSwap)
                                            Case "Modbus Zero Based Addressing" : locReturnList.Add(locValue.ModbusZeroBasedAddressing)
                                            Case "CANBus Block Number" : locReturnList.Add(locValue.CANBusBlockNumber)
                                            Case "CANBus Index" : locReturnList.Add(locValue.CANBusIndex)
                                            Case "CANBus Block Type" : locReturnList.Add(locValue.CANBusBlockType.ToString)
                                            Case "AB Logix Data Type" : locReturnList.Add(locValue.ABLogixDataType.ToString)
                                            Case "AB Address" : locReturnList.Add(locValue.ABLogixAddress)
                                            Case "Siemens Address" : locReturnList.Add(locValue.SiemensAddress)
                                            ' The first 16 characters of the enum name are cut off
                                            ' before sending. An enum name shorter than that
                                            ' throws and fails the whole call.
                                            Case "Siemens Data Type" : locReturnList.Add(locValue.SiemensDataType.ToString.Remove(0, 16))
                                            Case "Siemens String Length" : locReturnList.Add(locValue.SiemensStringLength)
                                            Case "Array Length" : locReturnList.Add(locValue.ArrayLength)
                                            Case "Kafka Topic" : locReturnList.Add(locValue.KafkaTopic)
                                            Case "MQTT Topic" : locReturnList.Add(locValue.MQTTTopic)
                                            Case "MQTT QoS" : locReturnList.Add(locValue.MQTTQoS.ToString)
                                            Case "MQTT Topic Timeout" : locReturnList.Add(locValue.MQTTTopicTimeout)
                                            Case "MQTT Include TimeStamp" : locReturnList.Add(locValue.MQTTIncludeTimeStamp)
                                            Case "MQTT Include Quality" : locReturnList.Add(locValue.MQTTIncludeQuality)
                                            Case "SpB Client Group ID" : locReturnList.Add(locValue.SpBClientGroupID)
                                            Case "SpB Client Edge Node ID" : locReturnList.Add(locValue.SpBClientEdgeNodeID)
                                            Case "SpB Client Device ID" : locReturnList.Add(locValue.SpBClientDeviceID)
                                            Case "SpB Client Metric Name" : locReturnList.Add(locValue.SpBClientMetricName)
                                            ' The four SpB Host labels have no default arm, so
                                            ' they give Nothing for a limit not in use, while the
                                            ' four SpB Client labels do have defaults.
                                            Case "SpB Host Group ID" : locReturnList.Add(locValue.SpBHostGroupID)
                                            Case "SpB Host Edge Node ID" : locReturnList.Add(locValue.SpBHostEdgeNodeID)
                                            Case "SpB Host Device ID" : locReturnList.Add(locValue.SpBHostDeviceID)
                                            Case "SpB Host Metric Name" : locReturnList.Add(locValue.SpBHostMetricName)
                                            Case "AWS IoT Gateway Topic" : locReturnList.Add(locValue.AWSIoTGatewayTopic)
                                            Case "AWS IoT Gateway Topic Timeout" : locReturnList.Add(locValue.AWSIoTGatewayTopicTimeout)
                                            Case "AWS IoT Gateway Include TimeStamp" : locReturnList.Add(locValue.AWSIoTGatewayIncludeTimeStamp)
                                            Case "AWS IoT Gateway Include Quality" : locReturnList.Add(locValue.AWSIoTGatewayIncludeQuality)
                                            Case "OPCUA NodeID" : locReturnList.Add(locValue.OPCUANodeID)
                                            Case "OPCUA Namespace" : locReturnList.Add(locValue.OPCUANamespace)
                                            Case "OPCUA IdType"
                                                ' IdTypes members are mapped by hand rather than
                                                ' through ToString, which drops the IdType prefix:
                                                ' IdTypeGuid becomes "Guid" and IdTypeNumeric
                                                ' becomes "Numeric".
                                                Select Case locValue.OPCUAIdType
                                                    Case ClassParameterOPCUATag.IdTypes.IdTypeGuid : locReturnList.Add("Guid")
                                                    Case ClassParameterOPCUATag.IdTypes.IdTypeNumeric : locReturnList.Add("Numeric")
                                                    Case ClassParameterOPCUATag.IdTypes.IdTypeOpaque : locReturnList.Add("Opaque")
                                                    Case ClassParameterOPCUATag.IdTypes.IdTypeString : locReturnList.Add("String")
                                                    Case Else
                                                End Select
                                            Case "OPCUA Register NodeID" : locReturnList.Add(locValue.OPCUARegisterNodeID)
                                            Case "OPCUA Queue Size" : locReturnList.Add(locValue.OPCUAQueueSize)
                                            Case "OPCUA Discard Oldest" : locReturnList.Add(locValue.OPCUADiscardOldest)
                                            Case "OPCUA Sampling Interval" : locReturnList.Add(locValue.OPCUASamplingInterval)
                                            Case "OPCUA Data Change Trigger" : locReturnList.Add(locValue.OPCUADataChangeTrigger.ToString)
                                            Case "OPCUA Deadband Type" : locReturnList.Add(locValue.OPCUADeadbandType.ToString)
                                            Case "OPCUA Deadband" : locReturnList.Add(locValue.OPCUADeadband)
                                            Case "OPCUA Structure Conversion"
                                                Select Case locValue.OPCUAStructureConversion
                                                    Case ClassParameterOPCUATag.StructureConversionTypes.JSON : locReturnList.Add("JSON")
                                                    Case ClassParameterOPCUATag.StructureConversionTypes.None : locReturnList.Add("None")
                                                    Case Else
                                                End Select
                                            ' Trim At First Null, Reset Value and Reset Time Delay
                                            ' also exist only in this branch.
                                            Case "Trim At First Null" : locReturnList.Add(locValue.TrimAtFirstNull)
                                            Case "Reset Value" : locReturnList.Add(locValue.ResetValue)
                                            Case "Reset Time Delay" : locReturnList.Add(locValue.ResetTimeDelay)
                                            Case "Alarm Enable" : locReturnList.Add(locValue.AlarmEnable)
                                            Case "Alarm Enable With Tag" : locReturnList.Add(locValue.AlarmEnableWithTag)
                                            Case "Alarm Enable Tag" : locReturnList.Add(locValue.AlarmEnableTag)
                                            Case "Alarm Enable With Tag On False" : locReturnList.Add(locValue.AlarmEnableWithTagOnFalse)
                                            Case "Latch Enable" : locReturnList.Add(locValue.LatchEnable)
                                            Case "Daily Time Range Disable" : locReturnList.Add(locValue.DailyTimeRangeDisable)
                                            Case "Daily Time Range Disable Start Hour" : locReturnList.Add(locValue.DailyTimeRangeDisableStartHour)
                                            Case "Daily Time Range Disable Start Minute" : locReturnList.Add(locValue.DailyTimeRangeDisableStartMinute)
                                            Case "Daily Time Range Disable End Hour" : locReturnList.Add(locValue.DailyTimeRangeDisableEndHour)
                                            Case "Daily Time Range Disable End Minute" : locReturnList.Add(locValue.DailyTimeRangeDisableEndMinute)
                                            Case "Date Range Disable" : locReturnList.Add(locValue.DateRangeDisable)
                                            ' Date range values go out as the stored objects,
                                            ' without conversion to text.
                                            Case "Date Range Disable Start" : locReturnList.Add(locValue.DateRangeDisableStart)
                                            Case "Date Range Disable End" : locReturnList.Add(locValue.DateRangeDisableEnd)
                                            Case "Log As Event" : locReturnList.Add(locValue.LogAsEvent)
                                            Case "Alarm Priority" : locReturnList.Add(locValue.AlarmPriority)
                                            Case "Alarm Group" : locReturnList.Add(locValue.AlarmGroup)
                                            Case "Sample Rate" : locReturnList.Add(locValue.AlarmDelayTime)
                                            Case "Alarm Delay Time" : locReturnList.Add(locValue.AlarmDelayTime)
                                            Case "Alarm Deadband" : locReturnList.Add(locValue.AlarmDeadband)
                                            Case "Calculation" : locReturnList.Add(locValue.Calculation)
                                            Case "JSONStructure" : locReturnList.Add(locValue.JSONStructure)
                                            Case "JSONStructureFromTag" : locReturnList.Add(locValue.JSONStructureFromTag)
                                            Case "JSONStructureTag" : locReturnList.Add(locValue.JSONStructureTag)
                                            Case "KeysAndTags" : locReturnList.Add(locValue.KeysAndTags)
                                            ' The Target labels, Enable Alarm Ack and Alarm Ack
                                            ' Groups have no default arm either, so a limit that
                                            ' is not in use returns Nothing for each of them.
                                            Case "Target Enable" : locReturnList.Add(locValue.TargetEnable)
                                            Case "Target OPC Item" : locReturnList.Add(locValue.TargetOPCItem)
                                            Case "Target OPC Access Path" : locReturnList.Add(locValue.TargetOPCAccessPath)
                                            Case "Target OPC Update Rate" : locReturnList.Add(locValue.TargetOPCUpdateRate)
                                            Case "Target Deadband" : locReturnList.Add(locValue.TargetDeadband)
                                            Case "Target Write Continuously" : locReturnList.Add(locValue.TargetWriteContinuously)
                                            Case "Target Write Continuously Frequency" : locReturnList.Add(locValue.TargetWriteContinuouslyFrequency)
                                            Case "Target Destination Type" : locReturnList.Add(locValue.TargetDestinationType.ToString)
                                            Case "Target Tag" : locReturnList.Add(locValue.TargetTag)
                                            Case "Target Azure IoT Driver Interface" : locReturnList.Add(locValue.TargetAzureIoTDriverInterface)
                                            Case "Target MQTT Driver Interface" : locReturnList.Add(locValue.TargetMQTTDriverInterface)
                                            Case "Target MQTT Topic" : locReturnList.Add(locValue.TargetMQTTTopic)
                                            Case "Target MQTT QoS" : locReturnList.Add(locValue.TargetMQTTQoS)
                                            Case "Target MQTT Include TimeStamp" : locReturnList.Add(locValue.TargetMQTTIncludeTimeStamp)
                                            Case "Target MQTT Include Quality" : locReturnList.Add(locValue.TargetMQTTIncludeQuality)
                                            Case "Enable Alarm Ack" : locReturnList.Add(locValue.EnableAlarmAck)
                                            Case "Alarm Ack Groups" : locReturnList.Add(locValue.AlarmAckGroups)
                                            Case "Time On And Count Enable" : locReturnList.Add(locValue.TimeOnAndCountEnable)
                                            Case "Time On And Count Current Day Reset Hour" : locReturnList.Add(locValue.TimeOnAndCountCurrentDayResetHour)
                                            Case "Time On And Count Current Day Reset Minute" : locReturnList.Add(locValue.TimeOnAndCountCurrentDayResetMinute)
                                            Case "Time On Units" : locReturnList.Add(locValue.TimeOnUnits.ToString)
                                            Case "Time On And Count Period 1 Minutes" : locReturnList.Add(locValue.TimeOnAndCountPeriod1Minutes)
                                            Case "Time On And Count Period 2 Minutes" : locReturnList.Add(locValue.TimeOnAndCountPeriod2Minutes)
                                            Case "Reset Time On And Count" : locReturnList.Add(locValue.ResetTimeOnAndCount)
                                            Case "Reset Time On And Count Tag" : locReturnList.Add(locValue.ResetTimeOnAndCountTag)
                                            ' Use Enumerated Index and Enumerated Index are
                                            ' likewise answered only from a real parameter object.
                                            Case "Use Enumerated Index" : locReturnList.Add(locValue.UseEnumeratedIndex)
                                            Case "Enumerated Index" : locReturnList.Add(locValue.EnumeratedIndex)
                                            Case "ROC Alarm Type" : locReturnList.Add(locValue.ROCAlarmType)
                                            ' Total labels use spaces where the properties use
                                            ' underscores, so "Total Reset Hour" reads
                                            ' Total_Reset_Hour. A new property needs its label
                                            ' here and, if limits should answer it when not in
                                            ' use, a default arm above.
                                            Case "Total Enable" : locReturnList.Add(locValue.Total_Enable)
                                            Case "Total Active" : locReturnList.Add(locValue.Total_Active)
                                            Case "Total Active By Tag" : locReturnList.Add(locValue.Total_Active_By_Tag)
                                            Case "Total Active Tag" : locReturnList.Add(locValue.Total_Active_Tag)
                                            Case "Total Sample Rate" : locReturnList.Add(locValue.Total_Sample_Rate)
                                            Case "Total Gain" : locReturnList.Add(locValue.Total_Gain)
                                            Case "Total Gain By Tag" : locReturnList.Add(locValue.Total_Gain_By_Tag)
                                            Case "Total Gain Tag" : locReturnList.Add(locValue.Total_Gain_Tag)
                                            Case "Total Initial" : locReturnList.Add(locValue.Total_Initial)
                                            Case "Total Reset Daily" : locReturnList.Add(locValue.Total_Reset_Daily)
                                            Case "Total Reset Monthly" : locReturnList.Add(locValue.Total_Reset_Monthly)
                                            Case "Total Reset Hour" : locReturnList.Add(locValue.Total_Reset_Hour)
                                            Case "Total Reset Minute" : locReturnList.Add(locValue.Total_Reset_Minute)
                                            Case "Total Reset By Tag" : locReturnList.Add(locValue.Total_Reset_By_Tag)
                                            Case "Total Reset Tag" : locReturnList.Add(locValue.Total_Reset_Tag)
                                            ' An unknown property label adds Nothing here, as in
                                            ' the default branch, so a misspelt label blanks only
                                            ' its own column.
                                            Case Else
                                                locReturnList.Add(Nothing)
                                        End Select
                                    End If
                                Else
                                    ' Entries that failed to resolve still take their slot, so the
                                    ' columns of later parameters stay aligned.
                                    locReturnList.Add(Nothing)
                                End If
                            End If
                        Next

                        ' Counted once per tag, however many parameters were requested.
                        locCount += 1

                    End If

                Next

                ' This is written while the lock is still held. When no key matches the path, or
                ' m_Tags is empty, the count is 0 and the reply holds only "Success" and 0.
                locReturnList(1) = locCount

            End SyncLock

            ' ToArray builds a new Object array from the list. It runs after End SyncLock, so the
            ' lock is not held while the reply is handed back.
            Return locReturnList.ToArray

        Catch ex As Exception

            ' Any exception not handled per entry lands here. It replaces the whole reply with the
            ' same two-element error shape as the missing-parameters case, so a client never
            ' receives a partial list.
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("Tags: localGetTagsAndParameters: Main Exception: " & ex.Message)
            ' Leaving a SyncLock block through an exception releases the lock before this handler
            ' runs, so a failed call does not leave m_Tags locked. The log line depends on
            ' OASLogs.m_LogErrors, but the error reply is returned either way.
            locReturnObject(0) = "Error"
            ' Every failure caught here gets the same fixed text with ex.Message appended. Slot 0
            ' is "Error", just as in the missing-parameters reply, so a client tells the two apart
            ' only by this text.
            locReturnObject(1) = "Error performing CSV Export for Tags Exception: " & ex.Message
            Return locReturnObject

        End Try

    End Function

#End Region

End Class
