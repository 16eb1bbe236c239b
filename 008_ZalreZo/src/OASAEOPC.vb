' Keeps the shared AEOPCServers table of alarm and event server objects, keyed by upper-case name,
' and serves the commands that read, change, add, delete, export, import, save and load them. The
' get, set, add and delete commands first pass CheckAccess, then take the lock on AEOPCServers.
' Every edit ends in SetServer, which resolves the target name, handles a rename by shutting the
' old object down and copying it, applies each named value through ApplyProperty, and starts the
' timer of any server it adds. Reads, copies and CSV export all index into PropertyValues by the
' position of a name in PropertyNames, so those two lists must stay in step.
Imports BrateRa

''' <summary>
''' The alarm and event servers (ModuleCommon.AEOPCServers, ClassAEOPCServer keyed by the upper-case
''' server name): reading and setting their properties, adding and deleting them, CSV export and
''' import, and saving and loading the .AEOPCServers configuration file. Every change is checked
''' against the BrowseOPCServers right, as the other alarm and event server commands are.
''' </summary>
Friend Class OASAEOPC

    Friend Shared m_LoadDefaultAEOPCServersConfiguration As Boolean
    Friend Shared m_AEOPCServersConfigurationFilePath As String = ""
    ''' <summary>
    ''' Set to the resolved path only after a save or load has fully succeeded, so a failed attempt
    ''' leaves the previous path in place.
    ''' </summary>
    Friend Shared m_LastUsedAEOPCServersConfigurationFilePath As String = ""

    ''' <summary>The property names, in the order the property reads return them.</summary>
    Friend Shared AEOPCServerParameterTypesArray As String()

    ''' <summary>
    ''' The positional record of AddAEOPCServer (format 13): slot 0 is the format, slot n the
    ''' property at n. The "AEOPCServer" update record has AttributesToLog in slot 2 and the rest
    ''' one slot further on. Slot 14 is the old Username flag.
    ''' </summary>
    Private Shared ReadOnly AddRecordNames As String() = {"", "OPCClassicServer", "ClassicIncludeBlankConditions", "ClassicOPC", "OPCUAServerURL", "OPCUAUseSecurity", "OPCUADomainNameSecurityOverride", "AlarmGroupStaticName", "AlarmGroupSource", "AlarmType", "IncludeSourceNameInAlarmText", "IncludeConditionNameInAlarmText", "IncludeMessageInAlarmText", "IncludeCurrentStateInAlarmText", "OPCUAUseUsername", "OPCUAUsername", "OPCUAPassword", "OPCUAIncludeEvents", "OPCUAEndPoint", "AllowInvalidCertificate", "IncludeSourceNameInDocument", "IncludeConditionNameInDocument", "OPCUAAuthenticationType", "OPCUAPFXCertificateFilePath", "OPCUAPFXCertificatePassword", "ConditionRefresh", "IdType", "NodeId", "NamespaceIndex"}

    ''' <summary>
    ''' ResolveConfigurationFilePath appends this when a path does not already end with it, compared
    ''' without regard to case.
    ''' </summary>
    Private Const FileExtension As String = ".AEOPCServers"

    ''' <summary>
    ''' The order here must match PropertyValues slot for slot, because callers look up a value by
    ''' the index of its name here. Slot 0, "OPCClassicServer", carries the server name.
    ''' PropertyNames fills the array lazily if this has not run yet.
    ''' </summary>
    Friend Shared Sub SetParameterStrings()
        AEOPCServerParameterTypesArray = {"OPCClassicServer", "ClassicOPC", "ClassicIncludeBlankConditions", "AttributesToLog", "OPCUAServerURL", "OPCUAEndPoint", "OPCUAUseSecurity", "OPCUADomainNameSecurityOverride", "AllowInvalidCertificate", "OPCUAAuthenticationType", "OPCUAUsername", "OPCUAPassword", "OPCUAPFXCertificateFilePath", "OPCUAPFXCertificatePassword", "OPCUAIncludeEvents", "ConditionRefresh", "IdType", "NodeId", "NamespaceIndex", "AlarmGroupSource", "AlarmGroupStaticName", "AlarmType", "IncludeSourceNameInAlarmText", "IncludeConditionNameInAlarmText", "IncludeMessageInAlarmText", "IncludeCurrentStateInAlarmText", "IncludeSourceNameInDocument", "IncludeConditionNameInDocument"}
    End Sub

    ''' <summary>
    ''' Makes sure every configured server's timer runs, so a server added or loaded while the
    ''' runtime was off is serviced. Each timer follows RuntimeStarted itself: it connects while
    ''' the runtime runs and shuts its client down when it stops.
    ''' </summary>
    Friend Shared Sub UpdateAEOPCServerListToSend()
        Try
            ' The lock is held while each timer is turned on, so no add, delete or load can change
            ' the table during the walk.
            SyncLock AEOPCServers
                For Each Server As ClassAEOPCServer In AEOPCServers.Values
                    If Server IsNot Nothing Then Server.TurnOnTimer()
                Next
            End SyncLock
        Catch ex As Exception
            ' A failure is only logged; the caller gets no result, and servers after the failing
            ' one may be left without a started timer.
            If OASLogs.m_LogErrors Then OASLogs.LogError("OASAEOPC: UpdateAEOPCServerListToSend: Main Exception: " & ex.Message)
        End Try
    End Sub

#Region "Server objects and property values"

    ''' <summary>
    ''' Default values for a fresh server. They are used for added servers, for the
    ''' "return_defaults" request, and as the starting point of every copy. Only the first argument,
    ''' the name, varies.
    ''' </summary>
    Private Shared Function NewServer(ByVal Name As String) As ClassAEOPCServer
        Return New ClassAEOPCServer(Name, Nothing, True, False, "", False, "", ClassOASProperties.OPCUAAuthenticationTypes.Anonymous, "", "", "", "", "OPC Alarm And Event", 0, 0, True, True, True, True, False, "", False, False, False, False, ClassOASProperties.OPCUAIDTypes.Numeric, "2253", 0)
    End Function

    ''' <summary>
    ''' Builds a default server under NewName and replays every property of Source onto it through
    ''' ApplyProperty. Enums travel as their names and ToEnum parses them back. A value that comes
    ''' out as Nothing leaves the default in place.
    ''' </summary>
    Private Shared Function CopyServer(ByVal Source As ClassAEOPCServer, ByVal NewName As String) As ClassAEOPCServer
        Dim Copy As ClassAEOPCServer = NewServer(NewName)
        Dim Names As String() = PropertyNames()
        Dim Values As Object() = PropertyValues(Source)
        ' The loop starts at 1 so that slot 0, the source's name, is never applied and NewName
        ' stays.
        For Index As Integer = 1 To Names.Length - 1
            ApplyProperty(Copy, Names(Index), Values(Index))
        Next
        Return Copy
    End Function

    Private Shared Function PropertyNames() As String()
        ' Lazy fill, so a caller that runs before SetParameterStrings still gets the names.
        If AEOPCServerParameterTypesArray Is Nothing Then SetParameterStrings()
        Return AEOPCServerParameterTypesArray
    End Function

    ''' <summary>The values in PropertyNames order; enums as their names.</summary>
    Private Shared Function PropertyValues(ByVal Server As ClassAEOPCServer) As Object()
        ' Position n here is the value of name n in AEOPCServerParameterTypesArray; adding a
        ' property means adding it at the same place in both. A missing AttributesToLog becomes an
        ' empty array, so export and copy never see Nothing for that entry.
        Return New Object() {Server.ServerName, Server.ClassicOPC, Server.IncludeBlankConditionsAndSubConditionsInAlarmID, If(Server.AttributesToLog, Array.Empty(Of String)()),
            Server.OPCUAServerURL, Server.OPCUAEndPoint, Server.OPCUAUseSecurity, Server.OPCUADomainNameSecurityOverride, Server.AllowInvalidCertificate,
            Server.OPCUAAuthenticationType.ToString, Server.OPCUAUsername, Server.OPCUAPassword, Server.OPCUAPFXCertificateFilePath, Server.OPCUAPFXCertificatePassword,
            Server.OPCUAIncludeEvents, Server.ConditionRefresh, Server.IdType.ToString, Server.OPCUANodeId, Server.NamespaceIndex,
            Server.AlarmGroupSource.ToString, Server.AlarmGroupStaticName, Server.AlarmType.ToString,
            Server.IncludeSourceNameInAlarmText, Server.IncludeConditionNameInAlarmText, Server.IncludeMessageInAlarmText, Server.IncludeCurrentStateInAlarmText,
            Server.IncludeSourceNameInDocument, Server.IncludeConditionNameInDocument}
    End Function

    ''' <summary>A JSON element from the REST body becomes the plain value it holds.</summary>
    Private Shared Function PlainValue(ByVal Value As Object) As Object
        ' A REST body parsed into objects delivers JsonElement values. They are unwrapped here so
        ' that the Nothing check and the CBool/CStr/CUShort conversions in ApplyProperty work on
        ' ordinary values. Any other value is returned as it came.
        If TypeOf Value Is System.Text.Json.JsonElement Then
            Dim Element As System.Text.Json.JsonElement = CType(Value, System.Text.Json.JsonElement)
            Select Case Element.ValueKind
                Case System.Text.Json.JsonValueKind.True : Return True
                Case System.Text.Json.JsonValueKind.False : Return False
                ' Every JSON number becomes a Double. A whole number such as 2 then reaches ToEnum
                ' as the text "2" through CStr, and CUShort for NamespaceIndex.
                Case System.Text.Json.JsonValueKind.Number : Return Element.GetDouble()
                Case System.Text.Json.JsonValueKind.String : Return Element.GetString()
                Case System.Text.Json.JsonValueKind.Array
                    Dim Items As New List(Of String)
                    For Each Item As System.Text.Json.JsonElement In Element.EnumerateArray()
                        ' Each array item is turned into text, so a JSON array of attribute names
                        ' arrives as a String() that ToStrings passes straight through.
                        Items.Add(Item.ToString())
                    Next
                    Return Items.ToArray()
                ' JSON null, objects and undefined values become Nothing, which ApplyProperty
                ' treats as "leave this property unchanged".
                Case Else : Return Nothing
            End Select
        End If
        Return Value
    End Function

    ''' <summary>An enum value given as its number or its name (any case); anything else keeps Current.</summary>
    Private Shared Function ToEnum(Of T As Structure)(ByVal Value As Object, ByVal Current As T) As T
        ' Accepts the number of a defined member first. Otherwise the text, with spaces removed,
        ' is parsed as a member name ignoring case. For example, "user name" becomes "username"
        ' and parses to OPCUAAuthenticationTypes.Username.
        Dim Text As String = CStr(Value).Trim
        Dim Number As Integer
        If Integer.TryParse(Text, Number) AndAlso [Enum].IsDefined(GetType(T), Number) Then Return CType([Enum].ToObject(GetType(T), Number), T)
        Dim Result As T
        If [Enum].TryParse(Of T)(Text.Replace(" ", ""), True, Result) Then Return Result
        Return Current
    End Function

    Private Shared Function ToStrings(ByVal Value As Object) As String()
        ' A String is itself IEnumerable, so this test and the String test below must come before
        ' the IEnumerable branch, or text would be split into single characters.
        If TypeOf Value Is String() Then Return CType(Value, String())
        If TypeOf Value Is String Then
            ' The inverse of the "|" join used by CSV export, with ";" also accepted; for example
            ' "a| b;;c" gives {"a", "b", "c"}, because empty pieces are dropped and each piece is
            ' trimmed.
            Return CStr(Value).Split(New Char() {"|"c, ";"c}, StringSplitOptions.RemoveEmptyEntries Or StringSplitOptions.TrimEntries)
        End If
        If TypeOf Value Is System.Collections.IEnumerable Then
            Dim Items As New List(Of String)
            For Each Item As Object In CType(Value, System.Collections.IEnumerable)
                Items.Add(CStr(Item))
            Next
            Return Items.ToArray()
        End If
        ' Any other value, such as a Boolean, yields no attributes rather than an error.
        Return Array.Empty(Of String)()
    End Function

    ''' <summary>Sets one named property; a Nothing value or an unknown name changes nothing.</summary>
    Private Shared Sub ApplyProperty(ByVal Server As ClassAEOPCServer, ByVal Name As String, ByVal Value As Object)
        ' Unwrapping comes before the Nothing check so that a JSON null is skipped like a missing
        ' value. CBool, CStr and CUShort throw on text they cannot convert, and that exception
        ' reaches the caller. CBool does accept "1" and "0", which is how CSV booleans round-trip.
        Value = PlainValue(Value)
        If Value Is Nothing Then Exit Sub
        ' "OPCClassicServer" is not matched here, so the name can change only through SetServer,
        ' which builds a new object.
        Select Case Name
            Case "ClassicOPC" : Server.ClassicOPC = CBool(Value)
            ' Both the record name and the property name are accepted, so positional records and
            ' named calls reach the same property.
            Case "ClassicIncludeBlankConditions", "IncludeBlankConditionsAndSubConditionsInAlarmID" : Server.IncludeBlankConditionsAndSubConditionsInAlarmID = CBool(Value)
            Case "AttributesToLog" : Server.AttributesToLog = ToStrings(Value)
            Case "OPCUAServerURL" : Server.OPCUAServerURL = CStr(Value)
            Case "OPCUAEndPoint" : Server.OPCUAEndPoint = CStr(Value)
            Case "OPCUAUseSecurity" : Server.OPCUAUseSecurity = CBool(Value)
            Case "OPCUADomainNameSecurityOverride" : Server.OPCUADomainNameSecurityOverride = CStr(Value)
            Case "AllowInvalidCertificate" : Server.AllowInvalidCertificate = CBool(Value)
            ' Only a true value has an effect: false leaves the authentication type as it is. In
            ' the positional record this slot comes before OPCUAAuthenticationType, so an explicit
            ' type later in the same record wins.
            Case "OPCUAUseUsername" : If CBool(Value) Then Server.OPCUAAuthenticationType = ClassOASProperties.OPCUAAuthenticationTypes.Username
            Case "OPCUAAuthenticationType" : Server.OPCUAAuthenticationType = ToEnum(Value, Server.OPCUAAuthenticationType)
            Case "OPCUAUsername" : Server.OPCUAUsername = CStr(Value)
            Case "OPCUAPassword" : Server.OPCUAPassword = CStr(Value)
            Case "OPCUAPFXCertificateFilePath" : Server.OPCUAPFXCertificateFilePath = CStr(Value)
            Case "OPCUAPFXCertificatePassword" : Server.OPCUAPFXCertificatePassword = CStr(Value)
            Case "OPCUAIncludeEvents" : Server.OPCUAIncludeEvents = CBool(Value)
            Case "ConditionRefresh" : Server.ConditionRefresh = CBool(Value)
            Case "IdType" : Server.IdType = ToEnum(Value, Server.IdType)
            Case "NodeId", "OPCUANodeId" : Server.OPCUANodeId = CStr(Value)
            ' CUShort throws for anything outside 0 to 65535, or for text that is not a number.
            Case "NamespaceIndex" : Server.NamespaceIndex = CUShort(Value)
            Case "AlarmGroupSource" : Server.AlarmGroupSource = ToEnum(Value, Server.AlarmGroupSource)
            Case "AlarmGroupStaticName" : Server.AlarmGroupStaticName = CStr(Value)
            Case "AlarmType" : Server.AlarmType = ToEnum(Value, Server.AlarmType)
            Case "IncludeSourceNameInAlarmText" : Server.IncludeSourceNameInAlarmText = CBool(Value)
            Case "IncludeConditionNameInAlarmText" : Server.IncludeConditionNameInAlarmText = CBool(Value)
            Case "IncludeMessageInAlarmText" : Server.IncludeMessageInAlarmText = CBool(Value)
            Case "IncludeCurrentStateInAlarmText" : Server.IncludeCurrentStateInAlarmText = CBool(Value)
            Case "IncludeSourceNameInDocument" : Server.IncludeSourceNameInDocument = CBool(Value)
            Case "IncludeConditionNameInDocument" : Server.IncludeConditionNameInDocument = CBool(Value)
        End Select
    End Sub

    ''' <summary>Turns a positional record into names and values (see AddRecordNames).</summary>
    Private Shared Sub PositionalToNamed(ByVal Record As Object(), ByVal AttributesInSlot2 As Boolean, ByRef Names As String(), ByRef Values As Object())
        ' Slot 0, the record format, is never read. With AttributesInSlot2, slot 2 is
        ' AttributesToLog and every later slot n maps to AddRecordNames(n - 1). For example, slot
        ' 3 becomes ClassicIncludeBlankConditions and slot 29 becomes NamespaceIndex.
        Dim NameList As New List(Of String)
        Dim ValueList As New List(Of Object)
        Dim Shift As Integer = 0
        For Slot As Integer = 1 To Record.Length - 1
            Dim Name As String
            If AttributesInSlot2 AndAlso Slot = 2 Then
                Name = "AttributesToLog"
                Shift = 1
            ElseIf Slot - Shift < AddRecordNames.Length Then
                Name = AddRecordNames(Slot - Shift)
            Else
                ' Slots past the end of AddRecordNames are dropped. A record shorter than the
                ' table simply yields fewer names, and the missing properties are left unchanged.
                Exit For
            End If
            NameList.Add(Name)
            ValueList.Add(Record(Slot))
        Next
        Names = NameList.ToArray()
        Values = ValueList.ToArray()
    End Sub

    ''' <summary>
    ''' Every command reports failure in this two-element shape, and callers test element 0 against
    ''' "Error" or "Success".
    ''' </summary>
    Private Shared Function ErrorPair(ByVal Message As String) As String()
        Return New String() {"Error", Message}
    End Function

    Private Shared Function CheckAccess(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal What As String, ByRef Refused As String()) As Boolean
        Dim ErrorString As String = ""
        ' The access check always asks for the BrowseOPCServers right. What only changes the
        ' wording of the refusal, which also carries the reason text that ValidUserID fills in.
        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "BrowseOPCServers", ErrorString, False) Then Return True
        Refused = ErrorPair("Invalid Security Access for " & What & " AE OPC Servers" & vbCrLf & vbCrLf & ErrorString)
        Return False
    End Function

#End Region

#Region "Get and set properties"

    ''' <summary>
    ''' One server's properties: from Version 2 converted by ConvertPropertiesToArray, before it
    ''' the positional AddAEOPCServer record.
    ''' </summary>
    Friend Shared Function SecureGetAEOPCServerProperties(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ServerName As String, ByVal Version As Integer, ByVal ConvertPropertiesVersion As Integer, ByVal UseProtobuf As Boolean) As Object()
        Try
            Dim Refused As String() = Nothing
            If Not CheckAccess(SecUserName, SecPasswordEncrypted, "Getting", Refused) Then Return Refused
            Dim Server As ClassAEOPCServer = Nothing
            SyncLock AEOPCServers
                ' A Nothing name counts as not found rather than failing on ToUpper. The lock
                ' covers only the lookup; values are read after it is released.
                If ServerName IsNot Nothing AndAlso AEOPCServers.ContainsKey(ServerName.ToUpper) Then Server = CType(AEOPCServers(ServerName.ToUpper), ClassAEOPCServer)
            End SyncLock
            If Server Is Nothing Then Return ErrorPair("The AE OPC Server Does Not Exist")

            Dim Names As String() = PropertyNames()
            Dim Values As Object() = PropertyValues(Server)
            If Version >= 2 Then
                Dim Properties As New List(Of ClassProperty)
                ' Each name is paired with the value at the same index, in PropertyNames order.
                For Index As Integer = 0 To Names.Length - 1
                    Dim Prop As New ClassProperty
                    Prop.PropName = Names(Index)
                    Prop.PropValue = Values(Index)
                    Properties.Add(Prop)
                Next
                Return New Object() {"Success", New ClassOASProperties().ConvertPropertiesToArray(Properties, ConvertPropertiesVersion, UseProtobuf)}
            End If
            ' AddRecordNames has 29 entries, so the record spans slots 0 to 28 with the format in
            ' slot 0. AttributesToLog has no slot in this format and is left out.
            Dim Record(AddRecordNames.Length - 1) As Object
            Record(0) = 13
            For Slot As Integer = 1 To AddRecordNames.Length - 1
                ' Every slot name except OPCUAUseUsername appears in PropertyNames, so the lookup
                ' fills all other slots. Enum slots hold their member names as text.
                Dim Index As Integer = Array.IndexOf(Names, AddRecordNames(Slot))
                If Index >= 0 Then
                    Record(Slot) = Values(Index)
                ElseIf AddRecordNames(Slot) = "OPCUAUseUsername" Then
                    ' The old flag is derived: true exactly when the authentication type is
                    ' Username.
                    Record(Slot) = (Server.OPCUAAuthenticationType = ClassOASProperties.OPCUAAuthenticationTypes.Username)
                End If
            Next
            Return New Object() {"Success", Record}
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("OASAEOPC: SecureGetAEOPCServerProperties: Main Exception: " & ex.Message)
            Return ErrorPair("Error obtaining AE OPC Server properties")
        End Try
    End Function

    ''' <summary>
    ''' {"Success", property names, {"Success", values}} for one server, or with ReturnAllGroups
    ''' {"Success", server names, property names, one {"Success", values} per server}.
    ''' "return_defaults" gives a new server's values.
    ''' </summary>
    Friend Shared Function SecureGetAEOPCServersProperties(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal GroupName As String, ByVal Version As Integer, ByVal CallDirectly As Boolean, ByVal ConvertPropertiesVersion As Integer, ByVal ReturnAllGroups As Boolean) As Object()
        Try
            Dim Refused As String() = Nothing
            If Not CheckAccess(SecUserName, SecPasswordEncrypted, "Getting", Refused) Then Return Refused
            Dim Names As String() = PropertyNames()
            If ReturnAllGroups Then
                ' Sorting by the stored ServerName gives a stable order, and the server-name array
                ' and the per-server value arrays returned below line up by index. The lock is
                ' held only while the references are collected.
                Dim Servers As New SortedList(Of String, ClassAEOPCServer)
                SyncLock AEOPCServers
                    For Each Server As ClassAEOPCServer In AEOPCServers.Values
                        Servers(Server.ServerName) = Server
                    Next
                End SyncLock
                Dim Results As New List(Of Object)
                For Each Server As ClassAEOPCServer In Servers.Values
                    Results.Add(New Object() {"Success", PropertyValues(Server)})
                Next
                Return New Object() {"Success", Servers.Keys.ToArray(), Names, Results.ToArray()}
            End If
            Dim Found As ClassAEOPCServer = Nothing
            ' The match is exact and case-sensitive. The defaults come from NewServer(""), so
            ' their name value is "".
            If GroupName = "return_defaults" Then
                Found = NewServer("")
            Else
                SyncLock AEOPCServers
                    If GroupName IsNot Nothing AndAlso AEOPCServers.ContainsKey(GroupName.ToUpper) Then Found = CType(AEOPCServers(GroupName.ToUpper), ClassAEOPCServer)
                End SyncLock
            End If
            If Found Is Nothing Then Return ErrorPair("Group Does Not Exist")
            Return New Object() {"Success", Names, New Object() {"Success", PropertyValues(Found)}}
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("OASAEOPC: SecureGetAEOPCServersProperties: Main Exception: " & ex.Message)
            Return ErrorPair("Error obtaining AE OPC Servers properties")
        End Try
    End Function

    ''' <summary>
    ''' Sets the named properties of ServerName, or adds it with them when Adding. Without names,
    ''' Values is the positional "AEOPCServer" record (AttributesToLog in slot 2). A new
    ''' OPCClassicServer value renames the server.
    ''' </summary>
    Friend Shared Function SecureSetAEOPCServer(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal PropertyNames() As String, ByVal Values() As Object, ByVal ServerName As String, ByVal Adding As Boolean, ByVal RecordFormat As Integer) As String()
        Try
            Dim Refused As String() = Nothing
            If Not CheckAccess(SecUserName, SecPasswordEncrypted, "Setting", Refused) Then Return Refused
            ' This is checked before the positional conversion because PositionalToNamed reads
            ' Values.Length.
            If Values Is Nothing Then Return ErrorPair("Object Array is null")
            ' For a positional record, both parameters are replaced by the named form. Slot 0 is
            ' dropped, and AttributesToLog is taken from slot 2.
            If PropertyNames Is Nothing Then PositionalToNamed(Values, True, PropertyNames, Values)
            Return SetServer(PropertyNames, Values, ServerName, Adding)
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("OASAEOPC: SecureSetAEOPCServer: Main Exception: " & ex.Message)
            Return ErrorPair("Error setting AE OPC Server: " & ex.Message)
        End Try
    End Function

    Private Shared Function SetServer(ByVal Names() As String, ByVal Values() As Object, ByVal ServerName As String, ByVal Adding As Boolean) As String()
        Dim NewName As String = ServerName
        Dim NameIndex As Integer = Array.IndexOf(Names, "OPCClassicServer")
        ' The name in the values takes precedence over ServerName; for example, ServerName
        ' "Plant1" with OPCClassicServer "Plant2" renames Plant1 to Plant2. A missing or blank
        ' name value falls back to ServerName.
        If NameIndex >= 0 AndAlso NameIndex < Values.Length AndAlso PlainValue(Values(NameIndex)) IsNot Nothing Then NewName = CStr(PlainValue(Values(NameIndex)))
        If String.IsNullOrWhiteSpace(NewName) Then NewName = ServerName
        If String.IsNullOrWhiteSpace(NewName) Then Return ErrorPair("Server Name is blank")

        SyncLock AEOPCServers
            Dim Server As ClassAEOPCServer
            If Adding Then
                ' Keys are upper-case, so "plant1" clashes with an existing "Plant1".
                If AEOPCServers.ContainsKey(NewName.ToUpper) Then Return ErrorPair("Server " & NewName & " already exists")
                Server = NewServer(NewName)
            Else
                If ServerName Is Nothing OrElse Not AEOPCServers.ContainsKey(ServerName.ToUpper) Then Return ErrorPair("Server " & ServerName & " Does Not Exist")
                Server = CType(AEOPCServers(ServerName.ToUpper), ClassAEOPCServer)
                ' A rename to a different key first checks that the new key is free, shuts the
                ' running object down, removes it, and copies its settings under the new name.
                ' Adding is then set to True, so the copy is inserted and its timer started below,
                ' after the incoming values are applied.
                If NewName.ToUpper <> ServerName.ToUpper Then
                    If AEOPCServers.ContainsKey(NewName.ToUpper) Then Return ErrorPair("Server " & NewName & " already exists")
                    Server.Shutdown()
                    AEOPCServers.Remove(ServerName.ToUpper)
                    Server = CopyServer(Server, NewName)
                    Adding = True
                ElseIf NewName <> Server.ServerName Then
                    Server.Shutdown()
                    Server = CopyServer(Server, NewName)
                    AEOPCServers(NewName.ToUpper) = Server
                    Server.TurnOnTimer()
                End If
            End If
            ' Only positions present in both arrays are applied, and the name entry is skipped
            ' since it was handled above. Values are applied before the Add, so a new server
            ' enters the table already configured.
            For Index As Integer = 0 To Math.Min(Names.Length, Values.Length) - 1
                If Names(Index) <> "OPCClassicServer" Then ApplyProperty(Server, Names(Index), Values(Index))
            Next
            If Adding Then
                AEOPCServers.Add(NewName.ToUpper, Server)
                Server.TurnOnTimer()
            End If
        End SyncLock
        Return New String() {"Success"}
    End Function

#End Region

#Region "Add and delete"

    ''' <summary>Adds a server from the positional AddAEOPCServer record (format 13).</summary>
    Friend Shared Function localAddAEOPCServer(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal localArray() As Object) As String()
        Try
            Dim Refused As String() = Nothing
            If Not CheckAccess(SecUserName, SecPasswordEncrypted, "Adding", Refused) Then Return Refused
            ' A record needs at least the format slot and the name slot.
            If localArray Is Nothing OrElse localArray.Length < 2 Then Return ErrorPair("Object Array is null")
            Dim Names As String() = Nothing
            Dim Values As Object() = Nothing
            ' Without the slot-2 shift, slot n maps straight to AddRecordNames(n).
            PositionalToNamed(localArray, False, Names, Values)
            ' Slot 1 is both the target name and the OPCClassicServer value, so no rename happens.
            ' Adding is True, so an existing name is refused, and a blank or missing name is
            ' refused as blank.
            Return SetServer(Names, Values, CStr(PlainValue(localArray(1))), True)
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("OASAEOPC: localAddAEOPCServer: Main Exception: " & ex.Message)
            Return ErrorPair("Error adding AE OPC Server: " & ex.Message)
        End Try
    End Function

    Friend Shared Function localDeleteAEOPCServer(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ServerName As String) As String()
        Try
            Dim Refused As String() = Nothing
            If Not CheckAccess(SecUserName, SecPasswordEncrypted, "Deleting", Refused) Then Return Refused
            SyncLock AEOPCServers
                If ServerName Is Nothing OrElse Not AEOPCServers.ContainsKey(ServerName.ToUpper) Then Return ErrorPair("Server " & ServerName & " Does Not Exist")
                ' Shutdown runs before removal and under the same lock, so no other command can
                ' find a server that is being stopped.
                CType(AEOPCServers(ServerName.ToUpper), ClassAEOPCServer).Shutdown()
                AEOPCServers.Remove(ServerName.ToUpper)
            End SyncLock
            Return New String() {"Success"}
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("OASAEOPC: localDeleteAEOPCServer: Main Exception: " & ex.Message)
            Return ErrorPair("Error deleting AE OPC Server: " & ex.Message)
        End Try
    End Function

#End Region

#Region "CSV"

    ''' <summary>
    ''' Each pair is the header text and the property name. The order sets the export column order.
    ''' Every property name here must appear in AEOPCServerParameterTypesArray, because export looks
    ''' its value up by that name.
    ''' </summary>
    Private Shared ReadOnly CSVColumns As String()() = {
        New String() {"Server Name", "OPCClassicServer"}, New String() {"Classic OPC", "ClassicOPC"}, New String() {"Include Blank Conditions", "ClassicIncludeBlankConditions"},
        New String() {"Attributes To Log", "AttributesToLog"}, New String() {"OPC UA Server URL", "OPCUAServerURL"}, New String() {"OPC UA End Point", "OPCUAEndPoint"},
        New String() {"OPC UA Use Security", "OPCUAUseSecurity"}, New String() {"OPC UA Domain Name Security Override", "OPCUADomainNameSecurityOverride"},
        New String() {"Allow Invalid Certificate", "AllowInvalidCertificate"}, New String() {"OPC UA Authentication Type", "OPCUAAuthenticationType"},
        New String() {"OPC UA Username", "OPCUAUsername"}, New String() {"OPC UA Password", "OPCUAPassword"},
        New String() {"OPC UA PFX Certificate File Path", "OPCUAPFXCertificateFilePath"}, New String() {"OPC UA PFX Certificate Password", "OPCUAPFXCertificatePassword"},
        New String() {"OPC UA Include Events", "OPCUAIncludeEvents"}, New String() {"Condition Refresh", "ConditionRefresh"}, New String() {"Id Type", "IdType"},
        New String() {"Node Id", "NodeId"}, New String() {"Namespace Index", "NamespaceIndex"}, New String() {"Alarm Group Source", "AlarmGroupSource"},
        New String() {"Alarm Group Static Name", "AlarmGroupStaticName"}, New String() {"Alarm Type", "AlarmType"},
        New String() {"Include Source Name In Alarm Text", "IncludeSourceNameInAlarmText"}, New String() {"Include Condition Name In Alarm Text", "IncludeConditionNameInAlarmText"},
        New String() {"Include Message In Alarm Text", "IncludeMessageInAlarmText"}, New String() {"Include Current State In Alarm Text", "IncludeCurrentStateInAlarmText"},
        New String() {"Include Source Name In Document", "IncludeSourceNameInDocument"}, New String() {"Include Condition Name In Document", "IncludeConditionNameInDocument"}}

    Friend Shared Function localAEOPCServerCSVHeaderString() As String
        ' "Server Name" is first, so import can read the delimiter as the character right after
        ' it.
        Return String.Join(ModuleCommon.CSVDelimiter, CSVColumns.Select(Function(c) c(0)))
    End Function

    ''' <summary>One row per server in name order, without the header; {"Error", message} when there is none.</summary>
    Friend Shared Function localGetCSVAEOPCServers() As String()
        Try
            Dim Servers As New SortedList(Of String, ClassAEOPCServer)
            SyncLock AEOPCServers
                For Each Server As ClassAEOPCServer In AEOPCServers.Values
                    Servers(Server.ServerName) = Server
                Next
            End SyncLock
            ' An empty table is reported as an error rather than as an empty list of rows.
            If Servers.Count = 0 Then Return ErrorPair("There are no AE OPC Servers to Export")
            Dim Names As String() = PropertyNames()
            Dim Rows As New List(Of String)
            For Each Server As ClassAEOPCServer In Servers.Values
                Dim Values As Object() = PropertyValues(Server)
                Dim Cells As New List(Of String)
                For Each Column As String() In CSVColumns
                    Dim Value As Object = Values(Array.IndexOf(Names, Column(1)))
                    Dim Text As String
                    ' Arrays are joined with "|" and Booleans written as "1" or "0", both forms
                    ' that ToStrings and CBool read back on import. Enums appear by member name.
                    If TypeOf Value Is String() Then
                        Text = String.Join("|", CType(Value, String()))
                    ElseIf TypeOf Value Is Boolean Then
                        Text = If(CBool(Value), "1", "0")
                    Else
                        Text = If(Value Is Nothing, "", Value.ToString)
                    End If
                    Cells.Add(ModuleCommon_Status.FullConvertForExcel(Text))
                Next
                Rows.Add(String.Join(ModuleCommon.CSVDelimiter, Cells))
            Next
            Return Rows.ToArray()
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("OASAEOPC: localGetCSVAEOPCServers: Main Exception: " & ex.Message)
            Return ErrorPair("Errors performing CSV Export of AE OPC Servers")
        End Try
    End Function

    ''' <summary>Splits one CSV line; a quoted field may hold the delimiter and doubled quotes.</summary>
    Private Shared Function SplitCSVLine(ByVal Line As String, ByVal Delimiter As Char) As List(Of String)
        ' Fields are trimmed. A quote opens a quoted part anywhere in a field, and an unclosed
        ' quote takes the rest of the line. For example, a,"b,c","d""e" splits into a / b,c / d"e.
        ' An empty line gives a single empty field.
        Dim Fields As New List(Of String)
        Dim Field As New System.Text.StringBuilder
        Dim InQuotes As Boolean = False
        Dim Index As Integer = 0
        Do While Index < Line.Length
            Dim C As Char = Line(Index)
            If InQuotes Then
                If C = """"c Then
                    If Index + 1 < Line.Length AndAlso Line(Index + 1) = """"c Then
                        Field.Append(""""c)
                        Index += 1
                    Else
                        InQuotes = False
                    End If
                Else
                    Field.Append(C)
                End If
            ElseIf C = """"c Then
                InQuotes = True
            ElseIf C = Delimiter Then
                Fields.Add(Field.ToString.Trim)
                Field.Clear()
            Else
                Field.Append(C)
            End If
            Index += 1
        Loop
        Fields.Add(Field.ToString.Trim)
        Return Fields
    End Function

    ''' <summary>
    ''' The first line is the header (a "Server Name" column is required, the others optional, the
    ''' delimiter the character after it). Each row adds its server or updates it.
    ''' </summary>
    Friend Shared Function localCSVImportAEOPCServers(ByVal CSVStrings() As String) As String()
        Try
            If CSVStrings Is Nothing OrElse CSVStrings.Length < 1 Then Return ErrorPair("Invalid CSV Array Size for Adding AE OPC Servers")
            Dim Header As String = CSVStrings(0)
            Dim Delimiter As Char = ","c
            Dim At As Integer = Header.IndexOf("Server Name")
            ' "Server Name" is 11 characters long, so the character after it is taken as the
            ' delimiter. For example, "Server Name;Classic OPC" uses ';'. If the column is missing
            ' or last, the comma is used.
            If At >= 0 AndAlso Header.Length > At + 11 Then Delimiter = Header(At + 11)
            Dim Columns As List(Of String) = SplitCSVLine(Header, Delimiter)
            Dim ColumnNames As New List(Of String)
            For Each Column As String In Columns
                ' A header cell matches either the display text or the property name, ignoring
                ' case. An unknown column maps to "" so that later cell positions still line up,
                ' and it is skipped in every row.
                Dim Match As String() = CSVColumns.FirstOrDefault(Function(c) String.Equals(c(0), Column, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(c(1), Column, StringComparison.OrdinalIgnoreCase))
                ColumnNames.Add(If(Match Is Nothing, "", Match(1)))
            Next
            If Not ColumnNames.Contains("OPCClassicServer") Then Return ErrorPair("No AE OPC Servers were imported.  Server Name column is required")

            Dim Added As Integer = 0
            Dim Updated As Integer = 0
            Dim ErrorRows As New List(Of String)
            For Row As Integer = 1 To CSVStrings.Length - 1
                ' Blank rows are skipped without counting as added, updated or failed.
                If String.IsNullOrWhiteSpace(CSVStrings(Row)) Then Continue For
                Dim Cells As List(Of String) = SplitCSVLine(CSVStrings(Row), Delimiter)
                Dim Names As New List(Of String)
                Dim Values As New List(Of Object)
                Dim Name As String = ""
                ' Cells beyond the header are ignored, and a short row leaves its missing columns
                ' unchanged.
                For Index As Integer = 0 To Math.Min(Cells.Count, ColumnNames.Count) - 1
                    If ColumnNames(Index) = "" Then Continue For
                    If ColumnNames(Index) = "OPCClassicServer" Then Name = Cells(Index)
                    Names.Add(ColumnNames(Index))
                    Values.Add(Cells(Index))
                Next
                Dim Exists As Boolean
                SyncLock AEOPCServers
                    ' Existence is checked here to choose between add and update. The lock is
                    ' released before SetServer takes it again.
                    Exists = AEOPCServers.ContainsKey(Name.ToUpper)
                End SyncLock
                Dim Result As String()
                Try
                    ' The row's name is passed both as ServerName and as OPCClassicServer, so an
                    ' import never renames. A name that differs only in case from an existing one
                    ' replaces that entry with a copy under the new casing.
                    Result = If(Name = "", ErrorPair("Server Name is blank"), SetServer(Names.ToArray(), Values.ToArray(), Name, Not Exists))
                Catch ex As Exception
                    ' Exceptions are caught per row, so a bad value fails only its own row.
                    Result = ErrorPair(ex.Message)
                End Try
                If Result(0) <> "Success" Then
                    ' Row is the index into CSVStrings, with the header at 0, so the first data
                    ' row is reported as 1.
                    ErrorRows.Add(Row.ToString)
                ElseIf Exists Then
                    Updated += 1
                Else
                    Added += 1
                End If
            Next
            Dim Counts As String = Added.ToString & " AE OPC Servers Added " & vbCrLf & Updated.ToString & " AE OPC Servers Updated"
            If ErrorRows.Count = 0 Then Return New String() {"Success", Counts}
            ' The counts are included even when rows failed, because the successful rows have
            ' already been applied.
            Return ErrorPair("Errors in Rows:" & String.Join(", ", ErrorRows) & vbCrLf & Counts)
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("OASAEOPC: localCSVImportAEOPCServers: Main Exception: " & ex.Message)
            Return ErrorPair("Main Exception Error: " & ex.Message)
        End Try
    End Function

#End Region

#Region "Configuration file"

    ''' <summary>
    ''' "ConfigFiles\x" is under configFilesDir, a single leading "\" under baseDir, a bare name
    ''' under configFilesDir; the extension is added when missing.
    ''' </summary>
    Private Shared Function ResolveConfigurationFilePath(ByVal ConfigurationFilePath As String) As String
        ' "ConfigFiles\" is 12 characters long. For example, "ConfigFiles\Plant" becomes
        ' configFilesDir, a separator and "Plant", and then gets the extension.
        If ConfigurationFilePath.StartsWith("ConfigFiles\") Or ConfigurationFilePath.StartsWith("ConfigFiles/") Then
            ConfigurationFilePath = OASSystem.configFilesDir & System.IO.Path.DirectorySeparatorChar & ConfigurationFilePath.Remove(0, 12)
        End If
        ' A single leading "\" is made relative to baseDir, while a "\\" network path is left
        ' alone.
        If ConfigurationFilePath.StartsWith("\") AndAlso Not ConfigurationFilePath.StartsWith("\\") Then
            ConfigurationFilePath = OASSystem.baseDir & ConfigurationFilePath.Remove(0, 1)
        End If
        ' A bare name such as "Plant" is placed in configFilesDir, giving
        ' configFilesDir\Plant.AEOPCServers.
        If ConfigurationFilePath.IndexOf(IO.Path.DirectorySeparatorChar) < 0 AndAlso ConfigurationFilePath.IndexOf("\"c) < 0 Then
            ConfigurationFilePath = IO.Path.Combine(OASSystem.configFilesDir, ConfigurationFilePath)
        End If
        If Not ConfigurationFilePath.ToLower.EndsWith(FileExtension.ToLower) Then ConfigurationFilePath &= FileExtension
        Return ConfigurationFilePath
    End Function

    ''' <summary>File layout: Integer format version, Integer count, then each ClassAEOPCServer.</summary>
    Friend Shared Function localSaveAEOPCServersConfiguration(ByVal ConfigurationFilePath As String) As String()
        Try
            If ConfigurationFilePath = "" Then Return ErrorPair("Cannot Save AE OPC Servers Configuration, File Name is Blank")
            ' The bare folder name is refused before resolving, because it would otherwise turn
            ' into a file literally named ConfigFiles.AEOPCServers.
            If ConfigurationFilePath = "ConfigFiles" Then Return ErrorPair("Cannot Save AE OPC Servers Configuration, File Name is not specified")
            ConfigurationFilePath = ResolveConfigurationFilePath(ConfigurationFilePath)
            ' FileMode.Create replaces any existing file of that name.
            Using FileNumber As New IO.FileStream(ConfigurationFilePath, IO.FileMode.Create)
                Dim Formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                Formatter.Binder = TypeOnlyBinder.Default
                ' 1 is the format version, which the loader checks before reading a count.
                Formatter.Serialize(FileNumber, 1)
                SyncLock AEOPCServers
                    ' The count and the objects are written under one lock, so the count always
                    ' equals the number of servers that follow it.
                    Formatter.Serialize(FileNumber, AEOPCServers.Count)
                    For Each Server As ClassAEOPCServer In AEOPCServers.Values
                        Formatter.Serialize(FileNumber, Server)
                    Next
                End SyncLock
            End Using
            m_LastUsedAEOPCServersConfigurationFilePath = ConfigurationFilePath
            Return New String() {"Success"}
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("OASAEOPC: localSaveAEOPCServersConfiguration: Exception: " & ex.Message)
            Return ErrorPair("Error Saving AE OPC Servers Configuration")
        End Try
    End Function

    ''' <summary>
    ''' Reads the whole file first; on success the servers in it replace the configured ones (the
    ''' old ones are shut down) and their timers start.
    ''' </summary>
    Friend Shared Function localLoadAEOPCServersConfiguration(ByVal ConfigurationFilePath As String) As String()
        Try
            If ConfigurationFilePath = "" Then Return ErrorPair("Cannot Load AE OPC Servers Configuration, File Name is Blank")
            If ConfigurationFilePath = "ConfigFiles" Then Return ErrorPair("Cannot Load AE OPC Servers Configuration, File Name is not specified")
            ConfigurationFilePath = ResolveConfigurationFilePath(ConfigurationFilePath)
            Dim Loaded As New Dictionary(Of String, Object)
            Using FileNumber As New IO.FileStream(ConfigurationFilePath, IO.FileMode.Open, IO.FileAccess.Read)
                Dim Formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                Formatter.Binder = TypeOnlyBinder.Default
                ' A version below 1 leaves Loaded empty, and the table is then cleared.
                Dim Version As Integer = CInt(Formatter.Deserialize(FileNumber))
                If Version >= 1 Then
                    Dim Count As Integer = CInt(Formatter.Deserialize(FileNumber))
                    For Index As Integer = 0 To Count - 1
                        Dim Server As ClassAEOPCServer = CType(Formatter.Deserialize(FileNumber), ClassAEOPCServer)
                        ' Entries without a name are skipped, and when two entries share an
                        ' upper-case name the later one wins.
                        If Server IsNot Nothing AndAlso Not String.IsNullOrEmpty(Server.ServerName) Then Loaded(Server.ServerName.ToUpper) = Server
                    Next
                End If
            End Using
            ' Nothing is touched until the whole file has been read, so an error while reading
            ' leaves the current servers running. Each old server is shut down before the table is
            ' cleared.
            SyncLock AEOPCServers
                For Each Server As ClassAEOPCServer In AEOPCServers.Values
                    Server.Shutdown()
                Next
                AEOPCServers.Clear()
                For Each Entry As KeyValuePair(Of String, Object) In Loaded
                    AEOPCServers.Add(Entry.Key, Entry.Value)
                Next
            End SyncLock
            ' Timers start after the lock is released, and UpdateAEOPCServerListToSend takes the
            ' lock again itself.
            UpdateAEOPCServerListToSend()
            m_LastUsedAEOPCServersConfigurationFilePath = ConfigurationFilePath
            Return New String() {"Success"}
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("OASAEOPC: localLoadAEOPCServersConfiguration: Exception: " & ex.Message)
            Return ErrorPair("Error Loading AE OPC Servers Configuration")
        End Try
    End Function

#End Region

End Class
