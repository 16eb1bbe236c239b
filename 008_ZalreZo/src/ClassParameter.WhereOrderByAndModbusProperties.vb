' Exposes a parameter's database query settings (the where and order-by clauses and their
' tag-driven variants) and its Modbus and ABLogix addressing settings as properties. Each property
' reads through to an optional holder object and falls back to a fixed default when the holder has
' not been created. Each setter creates its holder only when the new value differs from the
' default its getter reports. It then forwards the value to client tag data under a name chosen by
' the first parameter-kind flag that is set. m_ParameterDatabaseTag, m_ParameterModbusTag and
' m_ParameterABLogixTag are shared by all these members, so a getter's default and its setter's
' creation test have to stay in step. UpdateOrderByString and OrderByStringToUse work as a pair:
' the first caches a tag-supplied order-by string and queues this parameter's path for the driver
' lists when that string differs from the last one recorded, and the second picks the effective
' string and can record it as the last one.
Imports System.Runtime.Serialization
Imports System.Security.Cryptography
Imports System.Collections.Concurrent
Imports Confluent.Kafka
Imports Azure.Messaging.EventHubs.Producer
Imports Azure.Messaging.EventHubs

Partial Class ClassParameter
    Implements ISerializable

    ' Define Members related to the class

    '========================================================
    '--------------------------------------------------------
    ' Parameter Source Information
    '--------------------------------------------------------
    '-------------------------------------------------------
    '  Database Storage location.  This is needed in case the value
    ' is sent from a client.  We will need to know where to store
    ' the value that is sent.  We store it here so when updating the
    ' value in the database we have all the information.
    '-------------------------------------------------------
    '-------------------------------------------------------
    '  Modbus Network Information associated with this tag
    '-------------------------------------------------------
    '-------------------------------------------------------
    '  Allen Bradley ABLogix Tag information
    '-------------------------------------------------------
    '========================================================


    Friend Sub UpdateOrderByString(Value As Object, TimeStamp As DateTime, TagQuality As Boolean)
        ' Caches the order-by string carried by a source tag's value and, for database-sourced
        ' parameters, queues this parameter's full tag path on the driver lists so the change is
        ' picked up. It does nothing unless a database holder exists, the tag-driven order-by flag
        ' is on and a source tag name is set. These are the same three conditions
        ' OrderByStringToUse checks, so a string is cached only when it could actually be used.
        Try
            '========================================================
            ' Add new code to support retreiving order by string from
            ' a tag value.
            '========================================================
            If (m_ParameterDatabaseTag Is Nothing) Then
                ' Without a database holder there is no order-by configuration to follow, so the
                ' incoming value is ignored.
                Exit Sub
            End If
            ' The stored flag goes through CBool, so it must hold something convertible to
            ' Boolean; if it throws, the outer handler below catches it.
            If Not CBool(m_ParameterDatabaseTag.m_UseTagValueForOrderByString) Then
                Exit Sub
            End If
            ' An empty source tag name also ends the update, so switching the flag on without
            ' naming a tag never changes the cached string.
            If CStr(m_ParameterDatabaseTag.m_TagForOrderByString) = "" Then
                Exit Sub
            End If

            ' Failures inside this inner block are caught and dropped here, so they never reach
            ' the outer handler and are not logged even when m_LogErrors is set.
            Try
                ' Only good-quality readings replace the cached string; a bad-quality reading
                ' leaves the previous string in place, and OrderByStringToUse keeps returning it.
                ' Convert.ToString turns Nothing into an empty string, and an empty cache makes
                ' OrderByStringToUse fall back to the configured OrderByString.
                If CBool(TagQuality) Then
                    m_OrderByStringToUse = Convert.ToString(Value)

                    ' If this a client node and the order by is different
                    ' send an add command
                    '---------------------------------------------
                    ' Check the Order By String if it has changed
                    '---------------------------------------------
                    If (m_ParameterSource = ParameterSourceType.Database) Then
                        ' m_LastOrderByStringToUse changes only when OrderByStringToUse is called
                        ' with setAsLast True. Until then, every good-quality update that still
                        ' differs from it repeats the queuing below, and the duplicate checks make
                        ' those repeats harmless. Example: the last recorded string is "Name" and
                        ' the tag now supplies "Time DESC"; the strings differ, so the path is
                        ' queued.
                        If (m_OrderByStringToUse <> m_LastOrderByStringToUse) Then
                            ' Add Parameter Tag Child Nodes to Database Request
                            '-----------------------------------------------------------------------
                            ' Add new code to support retreiving order by string from a tag value.
                            '-----------------------------------------------------------------------
                            SyncLock ListOfTagsToRemoveDriverInterfaceItems
                                ' The three locks nest in a fixed order: the remove list, then the
                                ' add-interface list, then the dynamic-driver list. Other code
                                ' that holds more than one of them at once has to take them in
                                ' this same order, or it could deadlock against this block.
                                SyncLock ListOfTagsToAddDriverInterfaceItems
                                    SyncLock ListOfTagsToAddDynamicDriver
                                        ' Each list is keyed by the full path including the
                                        ' parameter. Checking ContainsKey before Add keeps a
                                        ' repeated call from adding the same path twice.
                                        If Not (ListOfTagsToAddDynamicDriver.ContainsKey(m_FullTagPathWithParameter)) Then
                                            ListOfTagsToAddDynamicDriver.Add(m_FullTagPathWithParameter, m_FullTagPathWithParameter)
                                        End If

                                        ' A pending removal of the same path is cancelled here so
                                        ' that the path is not removed again after being re-added.
                                        ' This happens while all three locks are held, so code
                                        ' that takes the same locks never sees the path queued for
                                        ' both adding and removal.
                                        If (ListOfTagsToRemoveDriverInterfaceItems.ContainsKey(m_FullTagPathWithParameter)) Then
                                            ListOfTagsToRemoveDriverInterfaceItems.Remove(m_FullTagPathWithParameter)
                                        End If
                                        '  Add Parameter Tag to List of Items to Add to OPC Server
                                        If Not (ListOfTagsToAddDriverInterfaceItems.ContainsKey(m_FullTagPathWithParameter)) Then
                                            ListOfTagsToAddDriverInterfaceItems.Add(m_FullTagPathWithParameter, m_FullTagPathWithParameter)
                                        End If
                                    End SyncLock
                                End SyncLock
                            End SyncLock
                        End If
                    End If

                End If
            Catch ex As Exception
            End Try

        Catch ex As Exception
            ' Only failures outside the inner Try reach here, such as a conversion failure in the
            ' guard checks. They are logged only when m_LogErrors is set, and the method then
            ' returns normally without rethrowing.
            If (m_LogErrors) Then
                LogError("ClassParameter: UpdateOrderByString: Main Exception: " + ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Chooses the effective order-by string. It returns the cached tag-supplied string when
    ''' tag-driven ordering is on, a source tag is named and a non-empty string has been cached;
    ''' otherwise it returns the configured m_OrderByString. With setAsLast True the result becomes
    ''' the baseline UpdateOrderByString compares against, so later tag values equal to it stop
    ''' re-queuing the path.
    ''' </summary>
    Friend Function OrderByStringToUse(setAsLast As Boolean) As String
        ' Assigning to the function name sets the return value. The method has no early exit, so
        ' the setAsLast step at the end runs on every path.
        OrderByStringToUse = ""

        If (m_ParameterDatabaseTag Is Nothing) Then
            OrderByStringToUse = ""
        Else
            ' Example: the flag is True, a source tag is named and "Time DESC" has been cached, so
            ' "Time DESC" is returned. If no good-quality reading has arrived yet, the cache is
            ' empty and the configured string, for instance "Name", is returned instead.
            If (CBool(m_ParameterDatabaseTag.m_UseTagValueForOrderByString) AndAlso (CStr(m_ParameterDatabaseTag.m_TagForOrderByString) <> "") AndAlso (CStr(m_OrderByStringToUse) <> "")) Then
                OrderByStringToUse = m_OrderByStringToUse
            Else
                OrderByStringToUse = CStr(m_ParameterDatabaseTag.m_OrderByString)
            End If
        End If

        ' The empty result from a missing holder is recorded too, so a later non-empty
        ' tag-supplied string compares as changed in UpdateOrderByString.
        If (setAsLast) Then
            m_LastOrderByStringToUse = OrderByStringToUse
        End If
    End Function

    ''' <summary>
    ''' Reads the where clause from the database holder and reports an empty string when there is
    ''' none. The setter follows the pattern every property below shares: store the value, creating
    ''' the holder only for a non-default value, then post it to client data under a name picked by
    ''' the parameter-kind flags.
    ''' </summary>
    Public Property WhereString As String
        Get
            If (m_ParameterDatabaseTag Is Nothing) Then
                Return ""
            End If
            Return CStr(m_ParameterDatabaseTag.m_WhereString)
        End Get
        Set(value As String)
            ' A holder is created only for a non-empty value, so assigning "" to a parameter
            ' without a holder allocates nothing and the getter keeps reporting "". The
            ' constructor receives empty or False defaults for every other field, with the where
            ' string as its sixth argument.
            If (m_ParameterDatabaseTag Is Nothing) Then
                If (CStr(value) <> "") Then
                    m_ParameterDatabaseTag = New ClassParameterDatabaseTag("", False, "", "", ClassFENREVELProperties.DBFieldTypes.Double, CStr(value), False, "", "", False, "")
                End If
            Else
                m_ParameterDatabaseTag.m_WhereString = CStr(value)
            End If

            ' The flags are tested in a fixed order: isValueParam, isHighHighParam, isHighParam,
            ' isLowParam, isLowLowParam, isDigitalParam, isROCParam. Only the first one that is
            ' true posts, each under its own prefixed name. Example: with m_FullTagPath "Tank1"
            ' and only isHighParam True, the value is posted as "Tank1.HighAlarmWhereString". When
            ' no flag is set nothing is posted, but the value stays stored.
            If (CBool(isValueParam)) Then
                ' CheckForNeedsPosting decides, by property name, whether to forward the value. No
                ' comparison with the old value is made here, so an unchanged value is posted
                ' again whenever that check passes.
                If (CheckForNeedsPosting("WhereString")) Then
                    Call UpdateClientTagData(m_FullTagPath + ".WhereString", CStr(value), m_CommonTime, True, 192)
                End If
            Else
                If (CBool(isHighHighParam)) Then
                    If (CheckForNeedsPosting("HighHighAlarmWhereString")) Then
                        Call UpdateClientTagData(m_FullTagPath + ".HighHighAlarmWhereString", CStr(value), m_CommonTime, True, 192)
                    End If
                Else
                    If (CBool(isHighParam)) Then
                        If (CheckForNeedsPosting("HighAlarmWhereString")) Then
                            Call UpdateClientTagData(m_FullTagPath + ".HighAlarmWhereString", CStr(value), m_CommonTime, True, 192)
                        End If
                    Else
                        If (CBool(isLowParam)) Then
                            If (CheckForNeedsPosting("LowAlarmWhereString")) Then
                                Call UpdateClientTagData(m_FullTagPath + ".LowAlarmWhereString", CStr(value), m_CommonTime, True, 192)
                            End If
                        Else
                            If (CBool(isLowLowParam)) Then
                                If (CheckForNeedsPosting("LowLowAlarmWhereString")) Then
                                    Call UpdateClientTagData(m_FullTagPath + ".LowLowAlarmWhereString", CStr(value), m_CommonTime, True, 192)
                                End If
                            Else
                                If (CBool(isDigitalParam)) Then
                                    If (CheckForNeedsPosting("DigitalAlarmWhereString")) Then
                                        Call UpdateClientTagData(m_FullTagPath + ".DigitalAlarmWhereString", CStr(value), m_CommonTime, True, 192)
                                    End If
                                Else
                                    If (CBool(isROCParam)) Then
                                        If (CheckForNeedsPosting("ROCAlarmWhereString")) Then
                                            Call UpdateClientTagData(m_FullTagPath + ".ROCAlarmWhereString", CStr(value), m_CommonTime, True, 192)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Boolean switch kept in the database holder. It reads False when there is no holder, and the
    ''' setter creates a holder only for True, so assigning False to a parameter without a holder
    ''' allocates nothing.
    ''' </summary>
    Public Property UseTagValueForWhereString As Boolean
        Get
            If (m_ParameterDatabaseTag Is Nothing) Then
                Return False
            End If
            Return CBool(m_ParameterDatabaseTag.m_UseTagValueForWhereString)
        End Get
        Set(value As Boolean)
            If (m_ParameterDatabaseTag Is Nothing) Then
                If (CBool(value)) Then
                    ' The flag goes in the seventh constructor argument; every other field takes
                    ' the same empty or False defaults used by the where-string setter.
                    m_ParameterDatabaseTag = New ClassParameterDatabaseTag("", False, "", "", ClassFENREVELProperties.DBFieldTypes.Double, "", CBool(value), "", "", False, "")
                End If
            Else
                m_ParameterDatabaseTag.m_UseTagValueForWhereString = CBool(value)
            End If

            ' The Boolean itself is posted rather than its text, unlike the Modbus enum setters
            ' further down, which post names.
            If (CBool(isValueParam)) Then
                If (CheckForNeedsPosting("UseTagValueForWhereString")) Then
                    Call UpdateClientTagData(m_FullTagPath + ".UseTagValueForWhereString", CBool(value), m_CommonTime, True, 192)
                End If
            Else
                If (CBool(isHighHighParam)) Then
                    If (CheckForNeedsPosting("HighHighAlarmUseTagValueForWhereString")) Then
                        Call UpdateClientTagData(m_FullTagPath + ".HighHighAlarmUseTagValueForWhereString", CBool(value), m_CommonTime, True, 192)
                    End If
                Else
                    If (CBool(isHighParam)) Then
                        If (CheckForNeedsPosting("HighAlarmUseTagValueForWhereString")) Then
                            Call UpdateClientTagData(m_FullTagPath + ".HighAlarmUseTagValueForWhereString", CBool(value), m_CommonTime, True, 192)
                        End If
                    Else
                        If (CBool(isLowParam)) Then
                            If (CheckForNeedsPosting("LowAlarmUseTagValueForWhereString")) Then
                                Call UpdateClientTagData(m_FullTagPath + ".LowAlarmUseTagValueForWhereString", CBool(value), m_CommonTime, True, 192)
                            End If
                        Else
                            If (CBool(isLowLowParam)) Then
                                If (CheckForNeedsPosting("LowLowAlarmUseTagValueForWhereString")) Then
                                    Call UpdateClientTagData(m_FullTagPath + ".LowLowAlarmUseTagValueForWhereString", CBool(value), m_CommonTime, True, 192)
                                End If
                            Else
                                If (CBool(isDigitalParam)) Then
                                    If (CheckForNeedsPosting("DigitalAlarmUseTagValueForWhereString")) Then
                                        Call UpdateClientTagData(m_FullTagPath + ".DigitalAlarmUseTagValueForWhereString", CBool(value), m_CommonTime, True, 192)
                                    End If
                                Else
                                    If (CBool(isROCParam)) Then
                                        If (CheckForNeedsPosting("ROCAlarmUseTagValueForWhereString")) Then
                                            Call UpdateClientTagData(m_FullTagPath + ".ROCAlarmUseTagValueForWhereString", CBool(value), m_CommonTime, True, 192)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds the name of the tag linked to the where clause; an empty string means no tag. These
    ''' members only store and post the name and do not read the named tag's value.
    ''' </summary>
    Public Property TagForWhereString As String
        Get
            If (m_ParameterDatabaseTag Is Nothing) Then
                Return ""
            End If
            Return CStr(m_ParameterDatabaseTag.m_TagForWhereString)
        End Get
        Set(value As String)
            If (m_ParameterDatabaseTag Is Nothing) Then
                If (CStr(value) <> "") Then
                    ' The tag name goes in the eighth constructor argument, and the holder is
                    ' created only for a non-empty name, which matches the getter's empty default.
                    m_ParameterDatabaseTag = New ClassParameterDatabaseTag("", False, "", "", ClassFENREVELProperties.DBFieldTypes.Double, "", False, CStr(value), "", False, "")
                End If
            Else
                m_ParameterDatabaseTag.m_TagForWhereString = CStr(value)
            End If

            If (CBool(isValueParam)) Then
                If (CheckForNeedsPosting("TagForWhereString")) Then
                    Call UpdateClientTagData(m_FullTagPath + ".TagForWhereString", CStr(value), m_CommonTime, True, 192)
                End If
            Else
                If (CBool(isHighHighParam)) Then
                    If (CheckForNeedsPosting("HighHighAlarmTagForWhereString")) Then
                        Call UpdateClientTagData(m_FullTagPath + ".HighHighAlarmTagForWhereString", CStr(value), m_CommonTime, True, 192)
                    End If
                Else
                    If (CBool(isHighParam)) Then
                        If (CheckForNeedsPosting("HighAlarmTagForWhereString")) Then
                            Call UpdateClientTagData(m_FullTagPath + ".HighAlarmTagForWhereString", CStr(value), m_CommonTime, True, 192)
                        End If
                    Else
                        If (CBool(isLowParam)) Then
                            If (CheckForNeedsPosting("LowAlarmTagForWhereString")) Then
                                Call UpdateClientTagData(m_FullTagPath + ".LowAlarmTagForWhereString", CStr(value), m_CommonTime, True, 192)
                            End If
                        Else
                            If (CBool(isLowLowParam)) Then
                                If (CheckForNeedsPosting("LowLowAlarmTagForWhereString")) Then
                                    Call UpdateClientTagData(m_FullTagPath + ".LowLowAlarmTagForWhereString", CStr(value), m_CommonTime, True, 192)
                                End If
                            Else
                                If (CBool(isDigitalParam)) Then
                                    If (CheckForNeedsPosting("DigitalAlarmTagForWhereString")) Then
                                        Call UpdateClientTagData(m_FullTagPath + ".DigitalAlarmTagForWhereString", CStr(value), m_CommonTime, True, 192)
                                    End If
                                Else
                                    If (CBool(isROCParam)) Then
                                        If (CheckForNeedsPosting("ROCAlarmTagForWhereString")) Then
                                            Call UpdateClientTagData(m_FullTagPath + ".ROCAlarmTagForWhereString", CStr(value), m_CommonTime, True, 192)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The configured order-by clause. OrderByStringToUse falls back to it whenever no usable
    ''' tag-supplied string is cached, so changing it takes effect for callers of that function at
    ''' once.
    ''' </summary>
    Public Property OrderByString As String
        Get
            If (m_ParameterDatabaseTag Is Nothing) Then
                Return ""
            End If
            Return CStr(m_ParameterDatabaseTag.m_OrderByString)
        End Get
        Set(value As String)
            If (m_ParameterDatabaseTag Is Nothing) Then
                If (CStr(value) <> "") Then
                    ' The order-by string goes in the ninth constructor argument; the other fields
                    ' take the empty or False defaults.
                    m_ParameterDatabaseTag = New ClassParameterDatabaseTag("", False, "", "", ClassFENREVELProperties.DBFieldTypes.Double, "", False, "", CStr(value), False, "")
                End If
            Else
                m_ParameterDatabaseTag.m_OrderByString = CStr(value)
            End If

            ' value is passed as is here, while the where-string setters pass CStr(value); for a
            ' String both give the same text.
            If (CBool(isValueParam)) Then
                If (CheckForNeedsPosting("OrderByString")) Then
                    Call UpdateClientTagData(m_FullTagPath + ".OrderByString", value, m_CommonTime, True, 192)
                End If
            Else
                If (CBool(isHighHighParam)) Then
                    If (CheckForNeedsPosting("HighHighAlarmOrderByString")) Then
                        Call UpdateClientTagData(m_FullTagPath + ".HighHighAlarmOrderByString", value, m_CommonTime, True, 192)
                    End If
                Else
                    If (CBool(isHighParam)) Then
                        If (CheckForNeedsPosting("HighAlarmOrderByString")) Then
                            Call UpdateClientTagData(m_FullTagPath + ".HighAlarmOrderByString", value, m_CommonTime, True, 192)
                        End If
                    Else
                        If (CBool(isLowParam)) Then
                            If (CheckForNeedsPosting("LowAlarmOrderByString")) Then
                                Call UpdateClientTagData(m_FullTagPath + ".LowAlarmOrderByString", value, m_CommonTime, True, 192)
                            End If
                        Else
                            If (CBool(isLowLowParam)) Then
                                If (CheckForNeedsPosting("LowLowAlarmOrderByString")) Then
                                    Call UpdateClientTagData(m_FullTagPath + ".LowLowAlarmOrderByString", value, m_CommonTime, True, 192)
                                End If
                            Else
                                If (CBool(isDigitalParam)) Then
                                    If (CheckForNeedsPosting("DigitalAlarmOrderByString")) Then
                                        Call UpdateClientTagData(m_FullTagPath + ".DigitalAlarmOrderByString", value, m_CommonTime, True, 192)
                                    End If
                                Else
                                    If (CBool(isROCParam)) Then
                                        If (CheckForNeedsPosting("ROCAlarmOrderByString")) Then
                                            Call UpdateClientTagData(m_FullTagPath + ".ROCAlarmOrderByString", value, m_CommonTime, True, 192)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Although this property is typed String, the holder stores a Boolean, so reading it back
    ''' yields "True" or "False". Example: assigning "1" gives CBool("1") = True, which is stored,
    ''' and the getter then returns "True".
    ''' </summary>
    Public Property UseTagValueForOrderByString As String
        Get
            If (m_ParameterDatabaseTag Is Nothing) Then
                ' CStr(False) gives "False", the same text the getter produces for a stored False,
                ' so callers see one form whether or not a holder exists.
                Return CStr(False)
            End If
            Return CStr(m_ParameterDatabaseTag.m_UseTagValueForOrderByString)
        End Get
        Set(value As String)
            ' The value goes through CBool, so it must be text CBool accepts, such as "True",
            ' "False" or a numeric string; other text raises InvalidCastException before anything
            ' is stored or posted.
            If (m_ParameterDatabaseTag Is Nothing) Then
                If (CBool(value)) Then
                    ' The flag goes in the tenth constructor argument, and a holder is created
                    ' only when it converts to True.
                    m_ParameterDatabaseTag = New ClassParameterDatabaseTag("", False, "", "", ClassFENREVELProperties.DBFieldTypes.Double, "", False, "", "", CBool(value), "")
                End If
            Else
                m_ParameterDatabaseTag.m_UseTagValueForOrderByString = CBool(value)
            End If

            ' Clients receive the string exactly as assigned, for instance "1", not the normalised
            ' "True" the getter reports.
            If (CBool(isValueParam)) Then
                If (CheckForNeedsPosting("UseTagValueForOrderByString")) Then
                    Call UpdateClientTagData(m_FullTagPath + ".UseTagValueForOrderByString", value, m_CommonTime, True, 192)
                End If
            Else
                If (CBool(isHighHighParam)) Then
                    If (CheckForNeedsPosting("HighHighAlarmUseTagValueForOrderByString")) Then
                        Call UpdateClientTagData(m_FullTagPath + ".HighHighAlarmUseTagValueForOrderByString", value, m_CommonTime, True, 192)
                    End If
                Else
                    If (CBool(isHighParam)) Then
                        If (CheckForNeedsPosting("HighAlarmUseTagValueForOrderByString")) Then
                            Call UpdateClientTagData(m_FullTagPath + ".HighAlarmUseTagValueForOrderByString", value, m_CommonTime, True, 192)
                        End If
                    Else
                        If (CBool(isLowParam)) Then
                            If (CheckForNeedsPosting("LowAlarmUseTagValueForOrderByString")) Then
                                Call UpdateClientTagData(m_FullTagPath + ".LowAlarmUseTagValueForOrderByString", value, m_CommonTime, True, 192)
                            End If
                        Else
                            If (CBool(isLowLowParam)) Then
                                If (CheckForNeedsPosting("LowLowAlarmUseTagValueForOrderByString")) Then
                                    Call UpdateClientTagData(m_FullTagPath + ".LowLowAlarmUseTagValueForOrderByString", value, m_CommonTime, True, 192)
                                End If
                            Else
                                If (CBool(isDigitalParam)) Then
                                    If (CheckForNeedsPosting("DigitalAlarmUseTagValueForOrderByString")) Then
                                        Call UpdateClientTagData(m_FullTagPath + ".DigitalAlarmUseTagValueForOrderByString", value, m_CommonTime, True, 192)
                                    End If
                                Else
                                    If (CBool(isROCParam)) Then
                                        If (CheckForNeedsPosting("ROCAlarmUseTagValueForOrderByString")) Then
                                            Call UpdateClientTagData(m_FullTagPath + ".ROCAlarmUseTagValueForOrderByString", value, m_CommonTime, True, 192)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Names the tag whose good-quality values UpdateOrderByString caches. An empty name turns
    ''' tag-driven ordering off in both UpdateOrderByString and OrderByStringToUse, even when
    ''' UseTagValueForOrderByString is on.
    ''' </summary>
    Public Property TagForOrderByString As String
        Get
            If (m_ParameterDatabaseTag Is Nothing) Then
                Return ""
            End If
            Return CStr(m_ParameterDatabaseTag.m_TagForOrderByString)
        End Get
        Set(value As String)
            If (m_ParameterDatabaseTag Is Nothing) Then
                If (CStr(value) <> "") Then
                    ' The tag name is the eleventh and last constructor argument; the holder is
                    ' created only for a non-empty name.
                    m_ParameterDatabaseTag = New ClassParameterDatabaseTag("", False, "", "", ClassFENREVELProperties.DBFieldTypes.Double, "", False, "", "", False, CStr(value))
                End If
            Else
                m_ParameterDatabaseTag.m_TagForOrderByString = CStr(value)
            End If

            If (CBool(isValueParam)) Then
                If (CheckForNeedsPosting("TagForOrderByString")) Then
                    Call UpdateClientTagData(m_FullTagPath + ".TagForOrderByString", value, m_CommonTime, True, 192)
                End If
            Else
                If (CBool(isHighHighParam)) Then
                    If (CheckForNeedsPosting("HighHighAlarmTagForOrderByString")) Then
                        Call UpdateClientTagData(m_FullTagPath + ".HighHighAlarmTagForOrderByString", value, m_CommonTime, True, 192)
                    End If
                Else
                    If (CBool(isHighParam)) Then
                        If (CheckForNeedsPosting("HighAlarmTagForOrderByString")) Then
                            Call UpdateClientTagData(m_FullTagPath + ".HighAlarmTagForOrderByString", value, m_CommonTime, True, 192)
                        End If
                    Else
                        If (CBool(isLowParam)) Then
                            If (CheckForNeedsPosting("LowAlarmTagForOrderByString")) Then
                                Call UpdateClientTagData(m_FullTagPath + ".LowAlarmTagForOrderByString", value, m_CommonTime, True, 192)
                            End If
                        Else
                            If (CBool(isLowLowParam)) Then
                                If (CheckForNeedsPosting("LowLowAlarmTagForOrderByString")) Then
                                    Call UpdateClientTagData(m_FullTagPath + ".LowLowAlarmTagForOrderByString", value, m_CommonTime, True, 192)
                                End If
                            Else
                                If (CBool(isDigitalParam)) Then
                                    If (CheckForNeedsPosting("DigitalAlarmTagForOrderByString")) Then
                                        Call UpdateClientTagData(m_FullTagPath + ".DigitalAlarmTagForOrderByString", value, m_CommonTime, True, 192)
                                    End If
                                Else
                                    If (CBool(isROCParam)) Then
                                        If (CheckForNeedsPosting("ROCAlarmTagForOrderByString")) Then
                                            Call UpdateClientTagData(m_FullTagPath + ".ROCAlarmTagForOrderByString", value, m_CommonTime, True, 192)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Modbus device address for this parameter; it reads 1 when there is no Modbus holder.
    ''' </summary>
    Public Property ModbusDeviceAddress As Integer
        Get
            If (m_ParameterModbusTag Is Nothing) Then
                Return 1
            End If
            Return CInt(m_ParameterModbusTag.m_DeviceAddress)
        End Get
        Set(value As Integer)
            ' The address is clamped to 0 through 255 before use. Example: 300 becomes 255 and -5
            ' becomes 0, and the clamped number is what gets stored and posted.
            If CInt(value) < 0 Then value = 0
            If CInt(value) > 255 Then value = 255
            If (m_ParameterModbusTag Is Nothing) Then
                ' Because 1 is the getter's default, only another address creates the holder. The
                ' new holder starts with HoldingRegister and SignedInteger16Bit, the same defaults
                ' the memory-type and data-type getters report, so reading those properties gives
                ' the same result before and after it exists.
                If (CInt(value) <> 1) Then
                    m_ParameterModbusTag = New ClassParameterModbusTag(CInt(value), ClassParameterModbusTag.ModbusMemoryTypes.HoldingRegister, ClassParameterModbusTag.ModbusDataTypes.SignedInteger16Bit, 2, 125, 1, 0, False, False, True, 2000, False)
                End If
            Else
                m_ParameterModbusTag.m_DeviceAddress = CInt(value)
            End If

            ' value has already been clamped at this point, so clients receive the stored address,
            ' for instance 255 rather than 300.
            If (CBool(isValueParam)) Then
                If (CheckForNeedsPosting("ModbusDeviceAddress")) Then
                    Call UpdateClientTagData(m_FullTagPath + ".ModbusDeviceAddress", CInt(value), m_CommonTime, True, 192)
                End If
            Else
                If (CBool(isHighHighParam)) Then
                    If (CheckForNeedsPosting("HighHighAlarmModbusDeviceAddress")) Then
                        Call UpdateClientTagData(m_FullTagPath + ".HighHighAlarmModbusDeviceAddress", CInt(value), m_CommonTime, True, 192)
                    End If
                Else
                    If (CBool(isHighParam)) Then
                        If (CheckForNeedsPosting("HighAlarmModbusDeviceAddress")) Then
                            Call UpdateClientTagData(m_FullTagPath + ".HighAlarmModbusDeviceAddress", CInt(value), m_CommonTime, True, 192)
                        End If
                    Else
                        If (CBool(isLowParam)) Then
                            If (CheckForNeedsPosting("LowAlarmModbusDeviceAddress")) Then
                                Call UpdateClientTagData(m_FullTagPath + ".LowAlarmModbusDeviceAddress", CInt(value), m_CommonTime, True, 192)
                            End If
                        Else
                            If (CBool(isLowLowParam)) Then
                                If (CheckForNeedsPosting("LowLowAlarmModbusDeviceAddress")) Then
                                    Call UpdateClientTagData(m_FullTagPath + ".LowLowAlarmModbusDeviceAddress", CInt(value), m_CommonTime, True, 192)
                                End If
                            Else
                                If (CBool(isDigitalParam)) Then
                                    If (CheckForNeedsPosting("DigitalAlarmModbusDeviceAddress")) Then
                                        Call UpdateClientTagData(m_FullTagPath + ".DigitalAlarmModbusDeviceAddress", CInt(value), m_CommonTime, True, 192)
                                    End If
                                Else
                                    If (CBool(isROCParam)) Then
                                        If (CheckForNeedsPosting("ROCAlarmModbusDeviceAddress")) Then
                                            Call UpdateClientTagData(m_FullTagPath + ".ROCAlarmModbusDeviceAddress", CInt(value), m_CommonTime, True, 192)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Modbus memory area for this parameter; it reads HoldingRegister when there is no Modbus
    ''' holder.
    ''' </summary>
    Public Property ModbusMemoryType As ClassParameterModbusTag.ModbusMemoryTypes
        Get
            If (m_ParameterModbusTag Is Nothing) Then
                Return ClassParameterModbusTag.ModbusMemoryTypes.HoldingRegister
            End If
            Return m_ParameterModbusTag.m_ModbusMemoryType
        End Get
        Set(value As ClassParameterModbusTag.ModbusMemoryTypes)
            If (m_ParameterModbusTag Is Nothing) Then
                ' A holder is created only for a memory type other than HoldingRegister. It starts
                ' at device address 1, which matches the address getter's default, so creating it
                ' does not change what ModbusDeviceAddress reports.
                If (value <> ClassParameterModbusTag.ModbusMemoryTypes.HoldingRegister) Then
                    m_ParameterModbusTag = New ClassParameterModbusTag(1, value, ClassParameterModbusTag.ModbusDataTypes.SignedInteger16Bit, 2, 125, 1, 0, False, False, True, 2000, False)
                End If
            Else
                m_ParameterModbusTag.m_ModbusMemoryType = value
            End If

            ' The enum is posted by name through ToString, not as a number, so client data sees
            ' text such as "HoldingRegister".
            If (CBool(isValueParam)) Then
                If (CheckForNeedsPosting("ModbusMemoryType")) Then
                    Call UpdateClientTagData(m_FullTagPath + ".ModbusMemoryType", value.ToString, m_CommonTime, True, 192)
                End If
            Else
                If (CBool(isHighHighParam)) Then
                    If (CheckForNeedsPosting("HighHighAlarmModbusMemoryType")) Then
                        Call UpdateClientTagData(m_FullTagPath + ".HighHighAlarmModbusMemoryType", value.ToString, m_CommonTime, True, 192)
                    End If
                Else
                    If (CBool(isHighParam)) Then
                        If (CheckForNeedsPosting("HighAlarmModbusMemoryType")) Then
                            Call UpdateClientTagData(m_FullTagPath + ".HighAlarmModbusMemoryType", value.ToString, m_CommonTime, True, 192)
                        End If
                    Else
                        If (CBool(isLowParam)) Then
                            If (CheckForNeedsPosting("LowAlarmModbusMemoryType")) Then
                                Call UpdateClientTagData(m_FullTagPath + ".LowAlarmModbusMemoryType", value.ToString, m_CommonTime, True, 192)
                            End If
                        Else
                            If (CBool(isLowLowParam)) Then
                                If (CheckForNeedsPosting("LowLowAlarmModbusMemoryType")) Then
                                    Call UpdateClientTagData(m_FullTagPath + ".LowLowAlarmModbusMemoryType", value.ToString, m_CommonTime, True, 192)
                                End If
                            Else
                                If (CBool(isDigitalParam)) Then
                                    If (CheckForNeedsPosting("DigitalAlarmModbusMemoryType")) Then
                                        Call UpdateClientTagData(m_FullTagPath + ".DigitalAlarmModbusMemoryType", value.ToString, m_CommonTime, True, 192)
                                    End If
                                Else
                                    If (CBool(isROCParam)) Then
                                        If (CheckForNeedsPosting("ROCAlarmModbusMemoryType")) Then
                                            Call UpdateClientTagData(m_FullTagPath + ".ROCAlarmModbusMemoryType", value.ToString, m_CommonTime, True, 192)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Modbus data type for this parameter; it reads SignedInteger16Bit when there is no Modbus
    ''' holder.
    ''' </summary>
    Public Property ModbusDataType As ClassParameterModbusTag.ModbusDataTypes
        Get
            If (m_ParameterModbusTag Is Nothing) Then
                Return ClassParameterModbusTag.ModbusDataTypes.SignedInteger16Bit
            End If
            Return m_ParameterModbusTag.m_ModbusDataType
        End Get
        Set(value As ClassParameterModbusTag.ModbusDataTypes)
            If (m_ParameterModbusTag Is Nothing) Then
                ' The creation test compares the enum's numeric value with 0 rather than with
                ' SignedInteger16Bit, so a holder is created for any data type whose underlying
                ' value is nonzero. The new holder starts at address 1 and HoldingRegister.
                If (CInt(value) <> 0) Then
                    m_ParameterModbusTag = New ClassParameterModbusTag(1, ClassParameterModbusTag.ModbusMemoryTypes.HoldingRegister, value, 2, 125, 1, 0, False, False, True, 2000, False)
                End If
            Else
                m_ParameterModbusTag.m_ModbusDataType = value
            End If

            ' As with the memory type, the data type is posted by name through ToString.
            If (CBool(isValueParam)) Then
                If (CheckForNeedsPosting("ModbusDataType")) Then
                    Call UpdateClientTagData(m_FullTagPath + ".ModbusDataType", value.ToString, m_CommonTime, True, 192)
                End If
            Else
                If (CBool(isHighHighParam)) Then
                    If (CheckForNeedsPosting("HighHighAlarmModbusDataType")) Then
                        Call UpdateClientTagData(m_FullTagPath + ".HighHighAlarmModbusDataType", value.ToString, m_CommonTime, True, 192)
                    End If
                Else
                    If (CBool(isHighParam)) Then
                        If (CheckForNeedsPosting("HighAlarmModbusDataType")) Then
                            Call UpdateClientTagData(m_FullTagPath + ".HighAlarmModbusDataType", value.ToString, m_CommonTime, True, 192)
                        End If
                    Else
                        If (CBool(isLowParam)) Then
                            If (CheckForNeedsPosting("LowAlarmModbusDataType")) Then
                                Call UpdateClientTagData(m_FullTagPath + ".LowAlarmModbusDataType", value.ToString, m_CommonTime, True, 192)
                            End If
                        Else
                            If (CBool(isLowLowParam)) Then
                                If (CheckForNeedsPosting("LowLowAlarmModbusDataType")) Then
                                    Call UpdateClientTagData(m_FullTagPath + ".LowLowAlarmModbusDataType", value.ToString, m_CommonTime, True, 192)
                                End If
                            Else
                                If (CBool(isDigitalParam)) Then
                                    If (CheckForNeedsPosting("DigitalAlarmModbusDataType")) Then
                                        Call UpdateClientTagData(m_FullTagPath + ".DigitalAlarmModbusDataType", value.ToString, m_CommonTime, True, 192)
                                    End If
                                Else
                                    If (CBool(isROCParam)) Then
                                        If (CheckForNeedsPosting("ROCAlarmModbusDataType")) Then
                                            Call UpdateClientTagData(m_FullTagPath + ".ROCAlarmModbusDataType", value.ToString, m_CommonTime, True, 192)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' AB Logix data type for this parameter; it reads AUTO when there is no ABLogix holder.
    ''' </summary>
    Public Property ABLogixDataType As ClassFENREVELProperties.ABLogixDataTypes
        Get
            If (m_ParameterABLogixTag Is Nothing) Then
                Return ClassFENREVELProperties.ABLogixDataTypes.AUTO
            End If
            Return m_ParameterABLogixTag.m_ABLogixDataType
        End Get
        Set(value As ClassFENREVELProperties.ABLogixDataTypes)
            If (m_ParameterABLogixTag Is Nothing) Then
                ' A holder is created only when the enum's numeric value is nonzero, and its
                ' second constructor argument is left empty. Once created, the holder is updated
                ' in place rather than replaced.
                If (CInt(value) <> 0) Then
                    m_ParameterABLogixTag = New ClassParameterABLogixTag(value, "")
                End If
            Else
                m_ParameterABLogixTag.m_ABLogixDataType = value
            End If

            ' Unlike the Modbus setters, this one passes the enum value itself rather than its
            ' name, so client data receives whatever UpdateClientTagData makes of an enum
            ' argument.
            If (CBool(isValueParam)) Then
                If (CheckForNeedsPosting("ABLogixDataType")) Then
                    Call UpdateClientTagData(m_FullTagPath + ".ABLogixDataType", value, m_CommonTime, True, 192)
                End If
            Else
                If (CBool(isHighHighParam)) Then
                    If (CheckForNeedsPosting("HighHighAlarmABLogixDataType")) Then
                        Call UpdateClientTagData(m_FullTagPath + ".HighHighAlarmABLogixDataType", value, m_CommonTime, True, 192)
                    End If
                Else
                    If (CBool(isHighParam)) Then
                        If (CheckForNeedsPosting("HighAlarmABLogixDataType")) Then
                            Call UpdateClientTagData(m_FullTagPath + ".HighAlarmABLogixDataType", value, m_CommonTime, True, 192)
                        End If
                    Else
                        If (CBool(isLowParam)) Then
                            If (CheckForNeedsPosting("LowAlarmABLogixDataType")) Then
                                Call UpdateClientTagData(m_FullTagPath + ".LowAlarmABLogixDataType", value, m_CommonTime, True, 192)
                            End If
                        Else
                            If (CBool(isLowLowParam)) Then
                                If (CheckForNeedsPosting("LowLowAlarmABLogixDataType")) Then
                                    Call UpdateClientTagData(m_FullTagPath + ".LowLowAlarmABLogixDataType", value, m_CommonTime, True, 192)
                                End If
                            Else
                                If (CBool(isDigitalParam)) Then
                                    If (CheckForNeedsPosting("DigitalAlarmABLogixDataType")) Then
                                        Call UpdateClientTagData(m_FullTagPath + ".DigitalAlarmABLogixDataType", value, m_CommonTime, True, 192)
                                    End If
                                Else
                                    If (CBool(isROCParam)) Then
                                        If (CheckForNeedsPosting("ROCAlarmABLogixDataType")) Then
                                            Call UpdateClientTagData(m_FullTagPath + ".ROCAlarmABLogixDataType", value, m_CommonTime, True, 192)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End Set
    End Property
End Class
