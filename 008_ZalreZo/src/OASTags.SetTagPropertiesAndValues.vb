' Reads and writes tag configuration and values held in the shared m_Tags collection, behind
' per-user permission checks made through OASUsers.ValidUserID. Setter requests are grouped into
' ClassParameterWithPropertiesAndValues entries, then either applied on the caller's thread or put
' on m_TagConfigQueue, with the caller polling m_TagConfigResponses for a reply under a GUID
' token. Browse requests queued in m_TagGetTagPropertiesQueue are drained in batches, and each
' result is handed back through a slot and a signal keyed by the request Id. Every public entry
' point returns a string array whose first element is "Success" or "Error", with any message in
' the second element.
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Globalization
Imports System.Text
Imports AutomatedSolutions.ASCommStd
Imports Newtonsoft.Json
Imports BrilaRel
Imports ZalreZo.OASLogs

Partial Friend Class OASTags

#Region "Tag Config"


#End Region

#Region "Retrieve Data"

    ''' <summary>
    ''' Builds a flat export array of "Success", name1, value1, name2, value2 and so on, for every
    ''' tag in m_Tags under ReferenceGroup, or for every tag when ReferenceGroup is empty. When no
    ''' tag could be exported, or anything throws, it returns a two-element "Error" array instead.
    ''' </summary>
    Friend Shared Function localGetTagValuesByGroup(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ReferenceGroup As String) As Object()
        Try

            Dim array As New List(Of String)
            array.Add("Success")
            Dim ReferenceGroupExt As String
            ' The trailing dot makes the prefix match whole group segments: group "Pumps" matches
            ' "Pumps.P1" and "Pumps.Sub.P2" but not "Pumps2.P1".
            If ReferenceGroup <> "" Then
                ReferenceGroupExt = ReferenceGroup & "."
            End If
            Dim CountTagForExport As Integer = 0
            ' The lock is held across both the key scan and the value reads, so tags cannot be
            ' added or removed while the export is built.
            SyncLock (m_Tags)
                Dim TagList As New List(Of String)
                Dim Tag As ClassTag
                Dim Value As ClassParameter
                Dim Skip As Boolean
                For Each check_TagName As String In m_Tags.Keys
                    If ReferenceGroup = "" Then
                        TagList.Add(check_TagName)
                    Else
                        If check_TagName.StartsWith(ReferenceGroupExt) Then
                            TagList.Add(check_TagName)
                        End If
                    End If
                Next
                ' Sorting the collected keys gives the export a stable, name-ordered layout no
                ' matter how m_Tags orders its keys.
                TagList.Sort()
                For Each NameTag As String In TagList
                    If m_Tags.ContainsKey(NameTag) Then
                        Tag = CType(m_Tags(NameTag), ClassTag)
                    Else
                        Tag = Nothing
                    End If
                    If Tag IsNot Nothing Then
                        Skip = False
                        ' A tag whose Value getter throws is left out entirely, name included, so
                        ' names and values stay paired in the output.
                        Try
                            Value = Tag.Value
                        Catch ex As Exception
                            Skip = True
                            Value = Nothing
                        End Try
                        If Not Skip Then
                            ' The exported name is rebuilt from the tag's own ReferencePath and
                            ' Name rather than taken from the dictionary key.
                            If Tag.ReferencePath = "" Then
                                array.Add(Tag.Name)
                            Else
                                array.Add(Tag.ReferencePath & "." & Tag.Name)
                            End If
                            ' A bad-quality value is exported as Nothing, while the tag name is
                            ' still written, so readers must expect null entries at value
                            ' positions.
                            If Value.Quality = False Then
                                array.Add(Nothing)
                            Else
                                array.Add(CStr(Value.Value))
                            End If
                            CountTagForExport += 1
                        End If
                    End If
                Next
            End SyncLock
            If CountTagForExport > 0 Then
                Return array.ToArray
            Else
                Dim ReturnArray(1) As Object
                ReturnArray(0) = "Error"
                ReturnArray(1) = "There are no Tags to Export"
                Return ReturnArray
            End If
        Catch ex As Exception
            If m_LogErrors Then LogError("Tags: localGetTagValuesByGroup: Main Exception: " & ex.Message)
            Dim ReturnArray(1) As Object
            ReturnArray(0) = "Error"
            ReturnArray(1) = "Error performing CSV Export for Tags by Group"
            Return ReturnArray
        End Try
    End Function

#End Region


#Region "GUI Master Process"

    ''' <summary>
    ''' Drains every queued browse request in one pass. Each "localGetTagsAndProperties" request is
    ''' run, its result is stored in the slot registered under the request Id, and that slot's
    ''' signal is set so the waiting caller can read it. Requests with any other name are dropped.
    ''' </summary>
    Friend Shared Sub ProcessTagGetTagProperties()
        Dim QueueCount As Integer
        Dim QueueItems() As ClassNameAndObject = System.Array.Empty(Of ClassNameAndObject)()
        ' The queue is copied and cleared under its lock, so producers are blocked only for the
        ' copy and can keep enqueuing while this batch runs outside the lock.
        SyncLock (m_TagGetTagPropertiesQueue)
            QueueCount = m_TagGetTagPropertiesQueue.Count
            If QueueCount < 1 Then
                Exit Sub
            End If
            QueueItems = New ClassNameAndObject(QueueCount - 1) {}
            m_TagGetTagPropertiesQueue.CopyTo(QueueItems, 0)
            m_TagGetTagPropertiesQueue.Clear()
        End SyncLock
        If m_LogTransactionsOPCUA Then
            LogTransaction("ProcessTagGetTagProperties: master cycle draining " & QueueCount.ToString & " queued browse request(s)")
        End If
        ' One try wraps the whole loop, so an exception in any request stops the rest of the
        ' batch; those requests were already removed from the queue above.
        Try
            Dim Request As ClassNameAndObject
            For CountRequest As Integer = 0 To QueueCount - 1
                Request = QueueItems(CountRequest)
                Select Case Request.Name
                    Case "localGetTagsAndProperties"
                        ' The payload is an untyped eight-element array unpacked by position:
                        ' three strings, a boolean, an integer, then three booleans. Producers
                        ' must build it in exactly this order and with these types.
                        Dim Args() As Object = CType(Request.Value, Object())
                        Dim Result As Object = localGetTagsAndPropertiesProcess(CStr(Args(0)), CStr(Args(1)), CStr(Args(2)), CBool(Args(3)), CInt(Args(4)), CBool(Args(5)), CBool(Args(6)), CBool(Args(7)))
                        Dim Slot As ClassTagGetTagPropertiesSlot = Nothing
                        ' If no slot is registered for the Id, the result is discarded.
                        If m_TagGetTagPropertiesSlots.TryGetValue(Request.Id, Slot) Then
                            Slot.Value = Result
                            ' A failure while signalling is swallowed, so one bad slot cannot stop
                            ' the other queued requests from completing.
                            Try
                                Slot.Signal.Set()
                            Catch ex As Exception
                            End Try
                        End If
                End Select
            Next
        Catch ex As Exception
            If m_LogErrors Then LogError("ProcessTagGetTagProperties Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Maps prefixed property names onto tag parameters and forwards them as one set. For example,
    ''' "HiHi_Enable" splits at the first underscore into parameter "HighHighAlarmLimit" and
    ''' property "Enable". "Foo_Bar" has an unknown prefix and becomes parameter "Value" with the
    ''' whole name "Foo_Bar" as property, and "Units" with no underscore becomes "Value"/"Units".
    ''' </summary>
    Friend Shared Function OrganizeSetTagProperties(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal PropertyNames As String(), ByVal Values() As Object, ByVal TagName As String, ByVal CommonTime As DateTime) As String()
        Dim Parameters(PropertyNames.GetLength(0) - 1) As String
        Dim Property_s(PropertyNames.GetLength(0) - 1) As String
        For CountPropertyName As Integer = 0 To PropertyNames.GetLength(0) - 1
            If PropertyNames(CountPropertyName).Contains("_") Then
                Dim StringArray As String() = PropertyNames(CountPropertyName).Split("_", StringSplitOptions.None)
                ' Only the text before the first underscore is removed, so later underscores stay
                ' in the property: "Lo_Limit_Max" gives property "Limit_Max".
                Property_s(CountPropertyName) = PropertyNames(CountPropertyName).Remove(0, StringArray(0).Length + 1)
                Select Case StringArray(0)
                    Case "Value"
                        Parameters(CountPropertyName) = "Value"
                    Case "HiHi"
                        Parameters(CountPropertyName) = "HighHighAlarmLimit"
                    Case "Hi"
                        Parameters(CountPropertyName) = "HighAlarmLimit"
                    Case "Lo"
                        Parameters(CountPropertyName) = "LowAlarmLimit"
                    Case "LoLo"
                        Parameters(CountPropertyName) = "LowLowAlarmLimit"
                    Case "Dig"
                        Parameters(CountPropertyName) = "DigitalAlarmLimit"
                    Case "ROC"
                        Parameters(CountPropertyName) = "ROCAlarmLimit"
                    Case Else
                        Parameters(CountPropertyName) = "Value"
                        Property_s(CountPropertyName) = PropertyNames(CountPropertyName)
                End Select
            Else
                Parameters(CountPropertyName) = "Value"
                Property_s(CountPropertyName) = PropertyNames(CountPropertyName)
            End If
        Next
        ' Passes Version 9 with an empty ReferenceGroup, so the process step uses TagName as the
        ' full dotted path; callers must pass the complete name. CallDirectly is False, so the
        ' work goes through the config queue unless the runtime is stopped.
        Return SecureSetTag_Parameter_Values(SecUserName, SecPasswordEncrypted, Parameters, Property_s, Values, TagName, "", 9, False, CommonTime, False)
    End Function

    ''' <summary>
    ''' Checks the SetTagParameter permission unless localMasterOverride is set, then groups the
    ''' parallel Parameters, PropertyNames and Values arrays by parameter before applying them. The
    ''' three arrays are read by the same index, so PropertyNames and Values need at least as many
    ''' entries as Parameters; a shorter one throws and yields the generic error array.
    ''' </summary>
    Friend Shared Function SecureSetTag_Parameter_Values(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String,
                                                         ByVal Parameters() As String, ByVal PropertyNames() As String, ByVal Values() As Object,
                                                         ByVal TagName As String, ByVal ReferenceGroup As String, ByVal Version As Integer,
                                                         ByVal CallDirectly As Boolean, ByVal CommonTime As DateTime, ByVal localMasterOverride As Boolean) As String()
        Try
            Dim ErrorReturnValue As String = ""
            If Not localMasterOverride Then
                If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetTagParameter", ErrorReturnValue, False) = False Then
                    m_LastIndexInProcessValuesMasterStep39 = 12
                    Dim DeniedReturnArray(1) As String
                    DeniedReturnArray(0) = "Error"
                    DeniedReturnArray(1) = "Invalid Security Access for Setting Tag Parameters" & vbNewLine & vbNewLine & ErrorReturnValue
                    Return DeniedReturnArray
                End If
            End If

            ' HT maps each parameter to its accumulated properties and values, and LD keeps the
            ' order in which parameters were first seen. For example, Parameters
            ' ["Value","HighAlarmLimit","Value"] produce two entries, Value with two properties
            ' and HighAlarmLimit with one, in that order.
            Dim HT As New Dictionary(Of String, Object)
            Dim HL As ClassHashtableAndList
            Dim LD As New List(Of Object)
            For Index As Integer = 0 To Parameters.GetLength(0) - 1
                If HT.ContainsKey(Parameters(Index)) Then
                    HL = CType(HT(Parameters(Index)), ClassHashtableAndList)
                Else
                    HL = New ClassHashtableAndList
                    HT.Add(Parameters(Index), HL)
                    LD.Add(Parameters(Index))
                End If
                HL.AddPropertyAndValue(PropertyNames(Index), Values(Index))
            Next
            ' With an empty Parameters array, HT.Count - 1 is -1 and this is a zero-length array,
            ' so no parameter is set and the result depends only on whether the tag exists.
            Dim PWPAVs(HT.Count - 1) As ClassParameterWithPropertiesAndValues
            Dim Index2 As Integer = 0
            Dim tempPar As String
            For Each tempPar In LD
                HL = CType(HT(tempPar), ClassHashtableAndList)
                ' Property names are turned into strings with ToString here, so a Nothing property
                ' name throws and ends up in the catch below.
                PWPAVs(Index2) = New ClassParameterWithPropertiesAndValues(tempPar, Array.ConvertAll(Of Object, String)(HL.ListOfPropertyNames.ToArray, Function(x) x.ToString), HL.ListOfPropertyValues.ToArray)
                Index2 += 1
            Next

            Dim ReturnArray() As String
            ReturnArray = localSetTag_Parameter_ValuesVersion2(TagName, ReferenceGroup, PWPAVs, Version, False, CallDirectly, CommonTime)

            ' The transaction log and the OPCUATracking log are written only on a non-null result
            ' whose first element is "Success"; failures are not logged here.
            If m_LogTransactionsConfig Then
                If ReturnArray IsNot Nothing Then
                    If ReturnArray(0) = "Success" Then
                        LogTransaction("Tag: " & TagName & " updated by User: " & SecUserName & " in Group: " & ReferenceGroup)
                    End If
                End If
            End If
            If OPCUATracking Then
                If ReturnArray IsNot Nothing Then
                    If ReturnArray(0) = "Success" Then
                        LogCustomString("OPCUATracking", "Tag: " & TagName & " updated by User: " & SecUserName & " in Group: " & ReferenceGroup)
                    End If
                End If
            End If
            Return ReturnArray
        Catch ex As Exception
            If m_LogErrors Then LogError("Tags: SecureSetTag_Parameter_Values: Main Exception: " & ex.Message)
            Dim ReturnArray(1) As String
            ReturnArray(0) = "Error"
            ReturnArray(1) = "Error Setting Tag Parameters"
            Return ReturnArray
        End Try
    End Function

    ''' <summary>
    ''' Single-parameter form of the setter: it wraps one parameter, one property (ParameterType)
    ''' and one value into a one-element array. Unlike the multi-value form it has no override flag,
    ''' so the SetTagParameter permission is always checked.
    ''' </summary>
    Friend Shared Function SecureSetTag_Parameter_Value(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String,
                                                        ByVal Parameter As String, ParameterType As String, Value As Object,
                                                        ByVal TagName As String, ByVal ReferenceGroup As String, ByVal Version As Integer,
                                                        ByVal CallDirectly As Boolean, ByVal CommonTime As DateTime) As String()
        Try
            Dim ErrorReturnValue As String = ""
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetTagParameter", ErrorReturnValue, False) = False Then
                Dim DeniedReturnArray(1) As String
                DeniedReturnArray(0) = "Error"
                DeniedReturnArray(1) = "Invalid Security Access for Setting Tag Parameter" & vbNewLine & vbNewLine & ErrorReturnValue
                Return DeniedReturnArray
            End If

            Dim ParameterPropertiesAndValues(0) As ClassParameterWithPropertiesAndValues
            Dim TempProperties(0) As String
            Dim TempValues(0) As Object
            TempProperties(0) = ParameterType
            TempValues(0) = Value
            ParameterPropertiesAndValues(0) = New ClassParameterWithPropertiesAndValues(Parameter, TempProperties, TempValues)

            Dim ReturnArray() As String
            ReturnArray = localSetTag_Parameter_ValuesVersion2(TagName, ReferenceGroup, ParameterPropertiesAndValues, Version, False, CallDirectly, CommonTime)

            If m_LogTransactionsConfig Then
                If ReturnArray IsNot Nothing Then
                    If ReturnArray(0) = "Success" Then
                        LogTransaction("Tag: " & TagName & " updated by User: " & SecUserName & " in Group: " & ReferenceGroup)
                    End If
                End If
            End If
            If OPCUATracking Then
                If ReturnArray IsNot Nothing Then
                    If ReturnArray(0) = "Success" Then
                        LogCustomString("OPCUATracking", "Tag: " & TagName & " updated by User: " & SecUserName & " in Group: " & ReferenceGroup)
                    End If
                End If
            End If
            Return ReturnArray
        Catch ex As Exception
            If m_LogErrors Then LogError("Tags: SecureSetTag_Parameter_Value: Main Exception: " & ex.Message)
            Dim ReturnArray(1) As String
            ReturnArray(0) = "Error"
            ReturnArray(1) = "Error Setting Tag Parameter"
            Return ReturnArray
        End Try
    End Function

    ''' <summary>
    ''' Runs the set on the caller's thread when CallDirectly is True or the runtime is stopped.
    ''' Otherwise it queues the request under a fresh GUID token and blocks until a reply carrying
    ''' that token appears.
    ''' </summary>
    Private Shared Function localSetTag_Parameter_ValuesVersion2(ByVal TagName As String, ByVal ReferenceGroup As String, ByVal ParameterWithProperites() As ClassParameterWithPropertiesAndValues, ByVal Version As Integer, ByVal FromCSVImport As Boolean, ByVal CallDirectly As Boolean, ByVal CommonTime As DateTime) As String()
        Try
            m_LastIndexInProcessValuesMasterStep39 = 13
            If CallDirectly Or OASRuntime.m_Stopped Then
                Return localSetTag_Parameter_ValuesProcessVersion2(TagName, ReferenceGroup, ParameterWithProperites, Version, FromCSVImport, CommonTime)
            Else
                ' The six-slot payload is positional: tag name, group, parameter array, version,
                ' CSV flag, then timestamp. Its order must match whatever reads
                ' "localSetTag_Parameter_Values" requests from the queue.
                Dim LD(5) As Object
                LD(0) = TagName
                LD(1) = ReferenceGroup
                LD(2) = ParameterWithProperites
                LD(3) = Version
                LD(4) = FromCSVImport
                LD(5) = CommonTime

                ' A new GUID per call keeps concurrent callers from taking each other's replies
                ' out of the shared response collection.
                Dim ReplyToken As String = Guid.NewGuid().ToString()

                SyncLock (m_TagConfigQueue)
                    m_TagConfigQueue.Enqueue(New ClassNameAndObject("localSetTag_Parameter_Values", LD, ReplyToken))
                End SyncLock
                Dim myArgs As ClassNameAndObject
                ' Polls every 50 ms with no timeout, so the caller stays blocked until a reply for
                ' this token is posted to m_TagConfigResponses.
                Do
                    Threading.Thread.Sleep(50)
                Loop While Not m_TagConfigResponses.ContainsKey(ReplyToken)
                myArgs = CType(m_TagConfigResponses(ReplyToken), ClassNameAndObject)
                ' The reply is removed once read, so the shared response collection does not keep
                ' entries for finished calls.
                m_TagConfigResponses.Remove(ReplyToken)
                Return CType(myArgs.Value, String())
            End If
        Catch ex As Exception
            If m_LogErrors Then LogError("Tags: localSetTag_Parameter_Values: Main Exception: " & ex.Message)
            Dim TempReturnArray(1) As String
            TempReturnArray(0) = "Error"
            TempReturnArray(1) = "Error setting tag paramters"
            Return TempReturnArray
        End Try
    End Function

    ''' <summary>
    ''' Applies a batch of tag definitions and properties through the CSV import path. Unless
    ''' localMasterOverride is set, the user must pass three permission checks in order,
    ''' AddTagGroup, AddTag and SetTagParameter, and the first one that fails decides the denial
    ''' message.
    ''' </summary>
    Friend Shared Function SecureSetTagProperties(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal Values() As Object, ByVal FromRESTAPI As Boolean, ByVal localMasterOverride As Boolean, ByVal guidString As String) As String()
        Try
            Dim ErrorReturnValue As String = ""
            If Not localMasterOverride Then
                If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddTagGroup", ErrorReturnValue, False) = False Then
                    Dim DeniedReturnArray(1) As String
                    DeniedReturnArray(0) = "Error"
                    DeniedReturnArray(1) = "Invalid Security Access for Adding Tag Groups" & vbNewLine & vbNewLine & ErrorReturnValue
                    Return DeniedReturnArray
                End If
                If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddTag", ErrorReturnValue, False) = False Then
                    Dim DeniedReturnArray(1) As String
                    DeniedReturnArray(0) = "Error"
                    DeniedReturnArray(1) = "Invalid Security Access for Adding Tags" & vbNewLine & vbNewLine & ErrorReturnValue
                    Return DeniedReturnArray
                End If
                If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetTagParameter", ErrorReturnValue, False) = False Then
                    Dim DeniedReturnArray(1) As String
                    DeniedReturnArray(0) = "Error"
                    DeniedReturnArray(1) = "Invalid Security Access for Setting Tag Parameters" & vbNewLine & vbNewLine & ErrorReturnValue
                    Return DeniedReturnArray
                End If
            End If

            Dim ReturnArray() As String
            ' The success log lines below use ReturnArray(1), so a "Success" result from this
            ' import path is expected to carry a second element.
            ReturnArray = localCSVImport(SecUserName, SecPasswordEncrypted, Nothing, Values, True, FromRESTAPI, localMasterOverride, guidString)

            If m_LogTransactionsConfig Then
                If ReturnArray IsNot Nothing Then
                    If ReturnArray(0) = "Success" Then
                        LogTransaction("Tags updated by User: " & SecUserName & " with programmatic interface: " & ReturnArray(1))
                    End If
                End If
            End If
            If OPCUATracking Then
                If ReturnArray IsNot Nothing Then
                    If ReturnArray(0) = "Success" Then
                        LogCustomString("OPCUATracking", "Tags updated by User: " & SecUserName & " with programmatic interface: " & ReturnArray(1))
                    End If
                End If
            End If
            Return ReturnArray
        Catch ex As Exception
            If m_LogErrors Then LogError("ModuleCommon: SecureCSVImport: Main Exception: " & ex.Message)
            Dim ReturnArray(1) As String
            ReturnArray(0) = "Error"
            ReturnArray(1) = "Error performing CSV Import"
            Return ReturnArray
        End Try
    End Function

    ''' <summary>
    ''' Creates missing groups and tags and applies their properties from rows of the form [full
    ''' dotted name, String() property names, Object() values]. Only property names found in
    ''' m_CSVImportTagPropertyNames are applied; any others are silently ignored. Log text is always
    ''' built, but it is written only when m_LogUDITransactions is on.
    ''' </summary>
    Private Shared Sub localSetMultipleTags(ByVal AllTagsArray() As Object)

        Dim LoggingString As New StringBuilder

        LoggingString.AppendLine("Add Tags to " & OEMSettings.OEM_Short_Product_Name & " Engine:")
        Dim TagName As String
        Dim propNames() As String
        Dim propValues() As Object
        Dim PropertyName As String
        Dim CSVParameterAndPropertyName As ClassCSVParameterAndPropertyName
        Dim TagNameSplit() As String
        Dim CSV_DriverID_and_TagName_ForNewTag As String
        Dim CSV_DriverID_ForNewTagTemp As StringBuilder
        Dim LocalTagsAndParameterForSet As List(Of Object)
        Try
            CSV_DriverID_ForNewTagTemp = New StringBuilder
            LocalTagsAndParameterForSet = New List(Of Object)
            ' The flag is set before the merge, so the driver property names are merged into
            ' m_CSVImportTagPropertyNames at most once per run. Keys already present keep their
            ' existing mapping.
            If Not OASUDI.m_UDIDriverSDK.CSVPropertyNamesChecked Then
                OASUDI.m_UDIDriverSDK.CSVPropertyNamesChecked = True
                SyncLock (OASUDI.m_UDIDriverSDK.m_AllDriversConfig)
                    For Each UDIKVP As KeyValuePair(Of String, Object) In OASUDI.m_UDIDriverSDK.AllTagUDICSVImportTagPropertyNamesHashtable
                        If Not m_CSVImportTagPropertyNames.ContainsKey(UDIKVP.Key) Then
                            m_CSVImportTagPropertyNames.Add(UDIKVP.Key, UDIKVP.Value)
                        End If
                    Next
                End SyncLock
            End If
            For Each TagArray() As Object In AllTagsArray
                TagName = CStr(TagArray(0))
                propNames = CType(TagArray(1), String())
                propValues = CType(TagArray(2), Object())
                If m_LogUDITransactions Then
                    LoggingString.Append(" Tag Name: ")
                    LoggingString.AppendLine(TagName)
                    For TagProperty As Integer = 0 To propNames.GetLength(0) - 1
                        ' Each property is logged in its own try, so a Nothing value records the
                        ' exception message in place of the value and logging moves on.
                        Try
                            LoggingString.Append("  ")
                            LoggingString.Append(propNames(TagProperty))
                            LoggingString.Append(": ")
                            LoggingString.AppendLine(propValues(TagProperty).ToString)
                        Catch ex As Exception
                            LoggingString.Append("Exception: ")
                            LoggingString.AppendLine(ex.Message)
                        End Try
                    Next
                End If
                TagNameSplit = TagName.Split(".", StringSplitOptions.None)
                ' Rows whose first name segment matches RemoteSCADAHostingStringUpperCase,
                ' compared in upper case, are skipped entirely.
                If TagNameSplit.GetLength(0) < 1 Or TagNameSplit(0).ToUpper = OASLDC.RemoteSCADAHostingStringUpperCase Then
                    Continue For
                End If
                If TagNameSplit.GetLength(0) > 1 Then
                    CSV_DriverID_ForNewTagTemp.Length = 0
                    CSV_DriverID_ForNewTagTemp.Append(TagName)
                    TagName = TagNameSplit(TagNameSplit.GetLength(0) - 1)
                    ' Strips the last segment and its dot to leave the group path. For "A.B.C" the
                    ' builder holds 5 characters, TagName becomes "C", and Remove(3, 2) leaves
                    ' "A.B". A name without dots gets an empty group path.
                    CSV_DriverID_ForNewTagTemp.Remove(CSV_DriverID_ForNewTagTemp.Length - TagName.Length - 1, TagName.Length + 1)
                    CSV_DriverID_and_TagName_ForNewTag = CSV_DriverID_ForNewTagTemp.ToString
                Else
                    CSV_DriverID_ForNewTagTemp.Length = 0
                    CSV_DriverID_and_TagName_ForNewTag = CSV_DriverID_ForNewTagTemp.ToString
                End If
                Dim NewTagsAndParameterForSet As New ClassTagAndParameterForSet(TagName, CSV_DriverID_and_TagName_ForNewTag, 0, TagNameSplit)
                Dim Parameters As New Dictionary(Of String, Object)
                Dim Property_s As New Dictionary(Of String, Object)
                ' Properties are bucketed by their mapped ParameterName, with property names and
                ' values kept in matching positions, so each parameter is set once with all of its
                ' properties.
                For CountTag As Integer = 0 To propNames.Count - 1
                    PropertyName = propNames(CountTag)

                    If m_CSVImportTagPropertyNames.ContainsKey(PropertyName) Then
                        CSVParameterAndPropertyName = CType(m_CSVImportTagPropertyNames(PropertyName), ClassCSVParameterAndPropertyName)
                        Dim ParameterArray As List(Of String)
                        Dim PropertyValueArray As List(Of Object)
                        If Parameters.ContainsKey(CSVParameterAndPropertyName.ParameterName) Then
                            ParameterArray = CType(Parameters(CSVParameterAndPropertyName.ParameterName), List(Of String))
                            PropertyValueArray = CType(Property_s(CSVParameterAndPropertyName.ParameterName), List(Of Object))
                        Else
                            ParameterArray = New List(Of String)
                            PropertyValueArray = New List(Of Object)
                            Parameters.Add(CSVParameterAndPropertyName.ParameterName, ParameterArray)
                            Property_s.Add(CSVParameterAndPropertyName.ParameterName, PropertyValueArray)
                        End If
                        ParameterArray.Add(CSVParameterAndPropertyName.PropertyName)
                        PropertyValueArray.Add(propValues(CountTag))
                    End If
                Next
                If Parameters.Count > 0 Then
                    For Each tempKVP As KeyValuePair(Of String, Object) In Parameters
                        NewTagsAndParameterForSet.SetValuesArray(tempKVP.Key, CType(tempKVP.Value, List(Of String)).ToArray, CType(Property_s(tempKVP.Key), List(Of Object)).ToArray)
                    Next
                End If
                LocalTagsAndParameterForSet.Add(NewTagsAndParameterForSet)
            Next
            ' One timestamp is taken for the whole batch, in UTC or local time according to
            ' TimeStampIsUTC, so every tag set here carries the same time.
            If LocalTagsAndParameterForSet.Count > 0 Then
                Dim TimeStamp As DateTime
                If TimeStampIsUTC Then
                    TimeStamp = DateTime.UtcNow
                Else
                    TimeStamp = DateTime.Now
                End If
                For Each NewTagsAndParameterForSet As ClassTagAndParameterForSet In LocalTagsAndParameterForSet
                    Dim fullTagName As String
                    If NewTagsAndParameterForSet.ReferenceGroup = "" Then
                        fullTagName = NewTagsAndParameterForSet.TagName
                    Else
                        fullTagName = NewTagsAndParameterForSet.ReferenceGroup & "." & NewTagsAndParameterForSet.TagName
                    End If
                    Dim localTag As ClassTag = Tags_GetTag(fullTagName)
                    If localTag Is Nothing Then
                        Dim localGroup As ClassGroup
                        If NewTagsAndParameterForSet.ReferenceGroup = "" Then
                            localGroup = BaseGroup
                        Else
                            ' When the group path cannot be resolved from the base, the loop below
                            ' walks from BaseGroup and creates each missing level. For "A.B.C" it
                            ' visits "A" then "B" and stops before "C", which is the tag name.
                            localGroup = OASTagGroups.GetGroupFromBase(NewTagsAndParameterForSet.ReferenceGroup)
                        End If
                        If localGroup Is Nothing Then
                            Dim WorkGroup As ClassGroup = BaseGroup
                            For CountGroup As Integer = 0 To NewTagsAndParameterForSet.GroupNamesParseArray.GetLength(0) - 2
                                localGroup = WorkGroup.GetGroup(NewTagsAndParameterForSet.GroupNamesParseArray(CountGroup))
                                If localGroup Is Nothing Then
                                    WorkGroup.AddGroup(NewTagsAndParameterForSet.GroupNamesParseArray(CountGroup))
                                    localGroup = WorkGroup.GetGroup(NewTagsAndParameterForSet.GroupNamesParseArray(CountGroup))
                                    ' If a level is still missing after AddGroup, the walk stops
                                    ' and localGroup stays Nothing.
                                    If localGroup Is Nothing Then
                                        Exit For
                                    End If
                                End If
                                WorkGroup = localGroup
                            Next
                        End If
                        localAddTag(NewTagsAndParameterForSet.TagName, NewTagsAndParameterForSet.ReferenceGroup, True)
                        ' The new tag is fetched back from its group so the parameter sets below
                        ' act on the created instance.
                        localTag = localGroup.GetTag(NewTagsAndParameterForSet.TagName)
                    End If
                    Dim fullArray() As ClassParameterWithPropertiesAndValues = NewTagsAndParameterForSet.GetParameterWithPropertiesAndValues
                    Dim Value As ClassParameterWithPropertiesAndValues
                    For Each Value In fullArray
                        ' Parameters are applied with version 9 and with the CSV-import flag
                        ' False; the per-parameter return text is not collected here.
                        SetTag_Parameter_Value(Value.Parameter, Value.Properties, Value.Values, localTag, 9, False, TimeStamp)
                    Next
                Next
            End If
        Catch ex As Exception
            LoggingString.Append(" Exception: ")
            LoggingString.AppendLine(ex.Message)
        End Try
        If m_LogUDITransactions Then
            LoggingString.AppendLine("")
            LogUDITransaction(LoggingString.ToString)
        End If
    End Sub
    ''' <summary>
    ''' Finds the tag and applies each parameter group to it in turn, concatenating any non-empty
    ''' per-parameter messages into a single error. The lookup alone is done under the m_Tags lock;
    ''' the sets run on the tag instance after the lock is released.
    ''' </summary>
    Friend Shared Function localSetTag_Parameter_ValuesProcessVersion2(ByVal TagName As String, ByVal ReferenceGroup As String, ByVal ParameterWithProperites() As ClassParameterWithPropertiesAndValues, ByVal Version As Integer, ByVal FromCSVImport As Boolean, ByVal CommonTime As DateTime) As String()
        Try
            m_LastIndexInProcessValuesMasterStep39 = 14
            Dim FullName As String 'Full Reference Name with Dots.
            Dim returnValue As String = ""
            ' From version 9 on, TagName is already the full dotted name and ReferenceGroup is
            ' ignored. Older versions join them, so "Pumps" and "P1" give "Pumps.P1".
            If Version >= 9 Then
                FullName = TagName
            Else
                If ReferenceGroup = "" Then
                    FullName = TagName
                Else
                    FullName = ReferenceGroup & "." & TagName
                End If
            End If
            Dim Tag As ClassTag
            SyncLock (m_Tags)
                If m_Tags.ContainsKey(FullName) Then 'check if the name exists
                    Tag = CType(m_Tags(FullName), ClassTag)  'return instance of tag
                Else
                    Dim TempReturnArray(1) As String
                    TempReturnArray(0) = "Error"
                    TempReturnArray(1) = "Cannot Set Tag Parameter, Tag does not exist"
                    Return TempReturnArray
                End If
            End SyncLock
            Dim PWPAV As ClassParameterWithPropertiesAndValues

            For Each PWPAV In ParameterWithProperites
                Dim individual_response As String = SetTag_Parameter_Value(PWPAV.Parameter, PWPAV.Properties, PWPAV.Values, Tag, Version, FromCSVImport, CommonTime)
                ' With IgnoreTagCSVImportErrors set, every per-parameter message is dropped, so
                ' the call reports "Success" whenever the tag exists.
                If individual_response <> "" And Not IgnoreTagCSVImportErrors Then
                    returnValue += individual_response
                End If
            Next
            ' Messages are joined with no separator, so the error text is the raw concatenation of
            ' each parameter's response.
            If returnValue <> "" Then
                Dim ErrorReturnArray(1) As String
                ErrorReturnArray(0) = "Error"
                ErrorReturnArray(1) = returnValue
                Return ErrorReturnArray
            End If
            Dim SuccessReturnArray(0) As String
            SuccessReturnArray(0) = "Success"
            Return SuccessReturnArray
        Catch ex As Exception
            If m_LogErrors Then LogError("Tags: localSetTag_Parameter_Values: Main Exception: " & ex.Message)
            Dim TempReturnArray(1) As String
            TempReturnArray(0) = "Error"
            TempReturnArray(1) = "Error setting tag parameters"
            Return TempReturnArray
        End Try
    End Function
    ''' <summary>
    ''' Only queues a single-property change for later processing and returns at once, so the caller
    ''' gets no result and no error from the set itself.
    ''' </summary>
    Friend Shared Sub SetTagParameterFromTagParameter(ByVal Parameter As String, ByVal ParameterType As String, ByVal Value As Object, ByVal Tagame As String, ByVal ReferenceGroup As String)
        SyncLock (m_SetTagParameterFromTagParameterConfigQueue)
            m_SetTagParameterFromTagParameterConfigQueue.Enqueue(New ClassTagSinglePropertyConfig(Tagame, ReferenceGroup, Parameter, ParameterType, Value))
        End SyncLock
    End Sub
    ''' <summary>
    ''' Turns a config value into a DateTime, returning DateTime.MinValue for Nothing or for text
    ''' that will not parse. Text is parsed with the invariant culture, so the result does not
    ''' depend on the machine's regional settings. A value such as "abc" gives MinValue.
    ''' </summary>
    Private Shared Function ParseConfigDate(localValue As Object) As DateTime
        If localValue Is Nothing Then
            Return DateTime.MinValue
        ElseIf TypeOf localValue Is DateTime Then
            Return CType(localValue, DateTime)
        Else
            Dim parsedValue As DateTime
            If DateTime.TryParse(CStr(localValue), CultureInfo.InvariantCulture, DateTimeStyles.None, parsedValue) Then
                Return parsedValue
            Else
                Return DateTime.MinValue
            End If
        End If
    End Function

#End Region

End Class
