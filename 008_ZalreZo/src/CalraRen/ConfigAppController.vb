' Serves the web configuration application's REST API: each endpoint turns a request into calls on
' the engine's config, tag, alarm, driver, user and CSV APIs under the session's credentials, and
' reshapes their positional Object() replies into JSON. Property reads and writes encode a version
' and a method name with ClassByteConvert. They go to FENREVELConfig.SecureConfigValues locally,
' or through RESTServiceModule.GetLDCData for a non-localhost network node or an LDC route.
' ToProps and the Parse* helpers convert between engine arrays and the GUI's wire forms. The
' configrename endpoints work in pairs: begin suspends the audit until commit, commitadd or cancel
' resumes it.
Imports Microsoft.AspNetCore.Mvc
Imports System.Net.Sockets
Imports System.Text.Json

Namespace CalraRen
''' <summary>
''' The generic Configuration Application (Designer/Config) API.
''' 
''' This exposes the same operations the .NET FENREVEL Configuration Application uses
''' (GetDefaultProperties / GetProperties / SetProperties, the tree / list-view names,
''' tag browsing, tag value) through the same FENREVELConfig / FENREVELTags / FENREVELTagGroups calls.
''' </summary>
Partial Public Class ConfigAppController
    Inherits RESTControllerBase

    ''' <summary>
    ''' Protocol version sent twice on every config call: as the first element of the encoded
    ''' request in CallConfig, and as a separate SecureConfigValues argument. The remote LDC route
    ''' carries it in both places too.
    ''' </summary>
    Private Const PROPS_VERSION As Integer = 3

    'Most tags a single Data Test may read.
    Private Const MaxSchemaPreviewTags As Integer = 500

#Region " Config value access (single place that calls the engine config API) "

    ''' <summary>
    ''' Makes the FENREVELConfig SecureConfigValues call for a config type. A remote network node
    ''' or an LDC route goes through GetLDCData; local calls FENREVELConfig directly.
    ''' </summary>
    Private Function CallConfig(method As String, configType As String, Optional item As String = Nothing,
                               Optional networknode As String = Nothing, Optional ldc As String = Nothing) As Object()
        Dim parms As Object()
        Dim encodedCB As Byte()
        ' The item is appended only when one is given. Default-property, tree and list requests
        ' therefore send the two-element {version, method} array, while GetProperties sends three
        ' elements. A Nothing item from the query string also falls into the two-element form.
        If item Is Nothing Then
            parms = New Object() {PROPS_VERSION, method}
        Else
            parms = New Object() {PROPS_VERSION, method, item}
        End If
        ' The whole parameter array is serialized into one byte buffer. The engine receives the
        ' method name inside the buffer, not as its own argument.
        encodedCB = ClassByteConvert.ToByte(parms)

        ' AndAlso binds tighter than OrElse, so the test is (node non-blank and not exactly
        ' "localhost") or ldc non-empty. For example, node "localhost" with ldc "" stays local,
        ' node "" with ldc "R1" goes remote, and node "PLANT2" with no ldc goes remote.
        If Not String.IsNullOrWhiteSpace(networknode) AndAlso networknode <> "localhost" OrElse Not String.IsNullOrEmpty(ldc) Then
            ' The remote call wraps the encoded buffer with the config type and the version in a
            ' fixed positional argument list. The remote reply is returned as is, so ToProps and
            ' the other callers parse local and remote replies the same way.
            Return RESTServiceModule.GetLDCData("SecureConfigValues",
                                                New Object() {1, "", LDCCred(), configType, encodedCB, PROPS_VERSION},
                                                networknode, ldc)
        Else
            ' The engine reply is cast to Object(). A reply of any other type throws here, and the
            ' calling endpoint's Catch turns that into a 500 with the exception message.
            Return CType(FENREVELConfig.SecureConfigValues(session.Username, session.CryptPassword,
                                                      configType, encodedCB, PROPS_VERSION, False, False), Object())
        End If
    End Function

    ''' <summary>
    ''' A 400 reply when an Options change turns a secure-only lockdown option on over plain HTTP;
    ''' Nothing otherwise.
    ''' </summary>
    Private Function SecureLockdownRefusal(configtype As String, names() As String, values() As Object) As IActionResult
        ' Refusal applies only to the Options config type and only when this request did not
        ' arrive over HTTPS. Over HTTPS, or for any other config type, the method falls through to
        ' Nothing.
        If String.Equals(configtype, "Options", StringComparison.OrdinalIgnoreCase) AndAlso
           Not Request.IsHttps Then
            ' The loop indexes values with the names index, so values must be at least as long as
            ' names. Both callers build values with exactly names.Length elements.
            For lockIdx = 0 To names.Length - 1
                Dim propKey = names(lockIdx)
                If String.Equals(propKey, "RequireSecureBinary", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(propKey, "RequireSecureREST", StringComparison.OrdinalIgnoreCase) Then
                    ' A Nothing value is read as "", so clearing or omitting the value never
                    ' triggers a refusal.
                    Dim lockVal As String = If(values(lockIdx) Is Nothing, "", values(lockIdx).ToString())
                    ' Only "1" or "true" (any case) count as turning the option on. For example,
                    ' "True" is refused over HTTP, while "0", "false" or "" pass through.
                    If lockVal = "1" OrElse String.Equals(lockVal, "true", StringComparison.OrdinalIgnoreCase) Then
                        Dim lockLabel = If(String.Equals(propKey, "RequireSecureREST", StringComparison.OrdinalIgnoreCase),
                                           "Require Secure REST", "Require Secure Binary")
                        ' The first lockdown option found switched on decides the reply. Its label
                        ' names the option in the 400 message.
                        Return BadRequest(New With {.status = "Error", .message =
                            lockLabel & " (secure-only lockdown) can only be enabled over a secure (HTTPS) connection. " &
                            "Open the secure config port (HTTPS) and try again."})
                    End If
                End If
            Next
        End If
        ' Nothing tells the callers to go on and send the change to the engine.
        Return Nothing
    End Function

    ''' <summary>
    ''' Unpacks a property-describing reply into the generic GUI contract.
    ''' </summary>
    Private Function ToProps(results As Object()) As IActionResult
        ' An absent or empty reply is treated as an engine fault (500). A reply whose first
        ' element is not "Success" is a configuration error (400), with the engine's text from
        ' element 1 when it is a string.
        If results Is Nothing OrElse results.Length = 0 Then
            Return StatusCode(500, New With {.status = "Error", .message = "No response from engine"})
        End If
        If CStr(results(0)) <> "Success" Then
            Dim err = If(results.Length > 1, TryCast(results(1), String), Nothing)
            Return StatusCode(400, New With {.status = "Error", .message = If(err, "Configuration error")})
        End If

        ' On success, element 1 holds eight parallel arrays, in order: names, descriptions, helps,
        ' types, values, input types, bindings and units. All are indexed by the same property
        ' index. A shorter outer array, or an inner array shorter than the names, throws, and the
        ' calling endpoint reports a 500.
        Dim arrs = CType(results(1), Object())
        Dim propNames = CType(arrs(0), String())
        Dim descriptions = CType(arrs(1), String())
        Dim helps = CType(arrs(2), String())
        Dim types = CType(arrs(3), String())
        Dim values = CType(arrs(4), Object())
        ' Input types are read through the untyped Array interface, so any numeric element type
        ' works. Each one goes through CInt.
        Dim inputs = CType(arrs(5), Array)
        Dim bindings = CType(arrs(6), String())
        Dim units = CType(arrs(7), String())

        Dim list As New List(Of ConfigProperty)
        ' A Nothing name array gives an empty property list rather than an error.
        If propNames IsNot Nothing Then
            For i = 0 To propNames.Length - 1
                Dim p As New ConfigProperty With {
                    .name = propNames(i),
                    .description = descriptions(i),
                    .help = helps(i),
                    .type = types(i),
                    .inputType = CInt(inputs.GetValue(i)),
                    .binding = bindings(i),
                    .units = units(i)
                }
                Dim v = values(i)
                Dim enumFlat = TryCast(v, String())
                ' An enum value arrives as flat [index, display, selected] triplets. For example,
                ' {"0","Off","0","1","On","1"} gives enumOptions ["Off","On"] and value "On". When
                ' no triplet is flagged "1", the value stays unset.
                If enumFlat IsNot Nothing AndAlso LooksLikeEnumTriplets(enumFlat) Then
                    p.enumOptions = New List(Of String)
                    For q = 0 To enumFlat.Length - 3 Step 3
                        p.enumOptions.Add(enumFlat(q + 1))
                        If enumFlat(q + 2) = "1" Then p.value = enumFlat(q + 1)
                    Next
                ElseIf enumFlat IsNot Nothing Then
                    p.value = enumFlat
                Else
                    p.value = v
                End If
                list.Add(p)
            Next
        End If
        ' The result is a JSON list of ConfigProperty objects in the engine's order.
        Return New OkObjectResult(list)
    End Function

    ''' <summary>A string[] from a property is an enum only when it is a flat
    ''' [index][display][0|1] run whose index column is integer and selector column 0/1.</summary>
    Private Shared Function LooksLikeEnumTriplets(arr As String()) As Boolean
        ' Triplets need a non-empty array whose length is a multiple of 3. For example, {"a","b"}
        ' or an empty array is not an enum.
        If arr Is Nothing OrElse arr.Length = 0 OrElse arr.Length Mod 3 <> 0 Then Return False
        Dim i = 0
        Do While i < arr.Length
            Dim z = 0
            ' Only the index column must parse as an integer and only the selector column must be
            ' "0" or "1". The display column can hold any text.
            If Not Integer.TryParse(arr(i), z) Then Return False
            Dim flag = arr(i + 2)
            If flag <> "0" AndAlso flag <> "1" Then Return False
            i += 3
        Loop
        Return True
    End Function

#End Region

#Region " Properties / Schema "

    ''' <summary>Default properties (empty item) for a config type, as a generic GUI schema.
    ''' GET configdefaults/{configtype}</summary>
    <Route("configdefaults/{configtype}"), HttpGet>
    Public Function GetDefaultProperties(<FromRoute> configtype As String,
                                         <FromQuery> Optional networknode As String = Nothing,
                                         <FromQuery> Optional ldc As String = Nothing) As IActionResult
        Try
            ' No item is passed, so the engine is asked with the two-element request that yields
            ' defaults for a new item.
            Return ToProps(CallConfig("GetDefaultProperties", configtype, networknode:=networknode, ldc:=ldc))
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

    ''' <summary>Properties for an existing item, as a generic GUI schema.
    ''' GET configprops/{configtype}?item={name}</summary>
    <Route("configprops/{configtype}"), HttpGet>
    Public Function GetProperties(<FromRoute> configtype As String,
                                  <FromQuery> item As String,
                                  <FromQuery> Optional networknode As String = Nothing,
                                  <FromQuery> Optional ldc As String = Nothing) As IActionResult
        Try
            ' The item is passed positionally. A missing item query value is Nothing and is sent
            ' as a default-property request under the GetProperties method name.
            Return ToProps(CallConfig("GetProperties", configtype, item, networknode, ldc))
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

    ''' <summary>The GUI schema for a config type, built by ConfigSchemaBuilder.
    ''' GET configschema/{configtype}?drivertype={name}</summary>
    <Route("configschema/{configtype}"), HttpGet>
    Public Function GetConfigSchema(<FromRoute> configtype As String,
                                    <FromQuery> Optional drivertype As String = Nothing) As IActionResult
        Try
            ' A missing drivertype becomes "". A Nothing schema means the builder knows no layout
            ' for this type, which is reported as 404.
            Dim schema = ConfigSchemaBuilder.Build(configtype, If(drivertype, ""))
            If schema Is Nothing Then
                Return StatusCode(404, New With {.status = "Error", .message = "No schema for config type '" & configtype & "'"})
            End If
            Return New OkObjectResult(schema)
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

    ''' <summary>
    ''' The browse tree for a configtype: the engine's GetTreeViewNames reply
    ''' (Arrays(0) = names, Arrays(1) = paths).
    ''' GET configtree/{configtype}?networknode=&amp;ldc=
    ''' </summary>
    <Route("configtree/{configtype}"), HttpGet>
    Public Function GetTreeViewNames(<FromRoute> configtype As String,
                                     <FromQuery> Optional networknode As String = Nothing,
                                     <FromQuery> Optional ldc As String = Nothing) As IActionResult
        Try
            Dim results = CallConfig("GetTreeViewNames", configtype, networknode:=networknode, ldc:=ldc)
            ' This folds an empty reply and an error reply into one 400, unlike ToProps, which
            ' answers 500 for an empty reply.
            If results Is Nothing OrElse results.Length = 0 OrElse CStr(results(0)) <> "Success" Then
                Dim err = If(results IsNot Nothing AndAlso results.Length > 1, TryCast(results(1), String), Nothing)
                Return StatusCode(400, New With {.status = "Error", .message = If(err, "Configuration error")})
            End If
            ' The reply's first array is returned as groups and the second as items. An outer
            ' array shorter than two elements throws and becomes a 500.
            Dim arrs = CType(results(1), Object())
            Dim names = CType(arrs(0), String())
            Dim pathStrings = CType(arrs(1), String())
            Return New OkObjectResult(New With {.groups = names, .items = pathStrings})
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

    ''' <summary>The configtype's list view: the engine's GetListViewNames reply, either a
    ''' plain name list or a {names, paths} pair.
    ''' GET configlist/{configtype}?networknode=&amp;ldc=
    ''' </summary>
    <Route("configlist/{configtype}"), HttpGet>
    Public Function GetListViewNames(<FromRoute> configtype As String,
                                     <FromQuery> Optional networknode As String = Nothing,
                                     <FromQuery> Optional ldc As String = Nothing) As IActionResult
        Try
            Dim results = CallConfig("GetListViewNames", configtype, networknode:=networknode, ldc:=ldc)
            If results Is Nothing OrElse results.Length = 0 OrElse CStr(results(0)) <> "Success" Then
                Dim err = If(results IsNot Nothing AndAlso results.Length > 1, TryCast(results(1), String), Nothing)
                Return StatusCode(400, New With {.status = "Error", .message = If(err, "Configuration error")})
            End If
            ' String() is tried first because array covariance would also let a String() pass the
            ' Object() cast below. Trying the pair first would misread a plain name list.
            Dim names = TryCast(results(1), String())
            If names IsNot Nothing Then Return New OkObjectResult(New With {.names = names, .types = Nothing})
            Dim pair = TryCast(results(1), Object())
            If pair IsNot Nothing AndAlso pair.Length >= 1 Then
                Dim pNames = TryCast(pair(0), String())
                ' The second element of the pair is optional. Without it the types come back as
                ' null.
                Dim pPaths = If(pair.Length > 1, TryCast(pair(1), String()), Nothing)
                Return New OkObjectResult(New With {.names = pNames, .types = pPaths})
            End If
            ' A reply element of any other shape yields an empty name list rather than an error.
            Return New OkObjectResult(New With {.names = Array.Empty(Of String)(), .types = Nothing})
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

    ''' <summary>Starts a rename: suspends the full config audit until the rename is
    ''' committed or cancelled. POST configrename/begin</summary>
    <Route("configrename/begin"), HttpPost>
    Public Function BeginRename() As IActionResult
        ' The audit stays suspended until the client calls commit, commitadd or cancel. This
        ' endpoint never resumes it by itself.
        FENREVELConfig.BeginAuditSuppression()
        Return New OkObjectResult(New With {.status = "OK"})
    End Function

    ''' <summary>Commits a rename: resumes the audit and logs the rename.
    ''' POST configrename/commit</summary>
    <Route("configrename/commit"), HttpPost>
    Public Function CommitRename(<FromQuery> configType As String,
                                 <FromQuery> oldName As String,
                                 <FromQuery> newName As String) As IActionResult
        'Resume the full audit even if the emit itself throws.
        FENREVELConfig.EndAuditSuppression()
        Try
            ' Any exception from logging the rename is discarded, so the client gets OK whether or
            ' not the rename was recorded.
            FENREVELConfig.EmitConfigRename(session.Username, configType, oldName, newName)
        Catch
        End Try
        Return New OkObjectResult(New With {.status = "OK"})
    End Function

    ''' <summary>Cancels a rename: resumes the audit. POST configrename/cancel</summary>
    <Route("configrename/cancel"), HttpPost>
    Public Function CancelRename() As IActionResult
        ' Cancel resumes the audit without logging anything for the abandoned rename.
        FENREVELConfig.EndAuditSuppression()
        Return New OkObjectResult(New With {.status = "OK"})
    End Function

    ''' <summary>Commits an add that followed a rename: resumes the audit and logs the
    ''' added item. POST configrename/commitadd</summary>
    <Route("configrename/commitadd"), HttpPost>
    Public Function CommitAdd(<FromQuery> configType As String,
                              <FromQuery> name As String) As IActionResult
        'Resume the full audit even if the emit itself throws.
        FENREVELConfig.EndAuditSuppression()
        Try
            ' As in CommitRename, a failed log entry is swallowed and OK is still returned.
            FENREVELConfig.EmitConfigAdd(session.Username, configType, name)
        Catch
        End Try
        Return New OkObjectResult(New With {.status = "OK"})
    End Function

    ''' <summary>Save set-property values. PUT configprops/{configtype}
    ''' body: { item, propertyNames, values, adding }.</summary>
    <Route("configprops/{configtype}"), HttpPut>
    Public Function SetProperties(<FromRoute> configtype As String,
                                  <FromBody> req As SetPropertiesRequest,
                                  <FromQuery> Optional networknode As String = Nothing,
                                  <FromQuery> Optional ldc As String = Nothing) As IActionResult
        Try
            ' A body without an item is rejected before any conversion or engine call. Missing
            ' property names become an empty list, which sends an empty change to the engine.
            If req Is Nothing OrElse req.item Is Nothing Then
                Return BadRequest(New With {.status = "Error", .message = "Missing 'item'"})
            End If
            Dim names As String() = If(req.propertyNames, Array.Empty(Of String)())

            'Repeated-row and list properties are converted from their wire form to the
            'form FENREVELConfig expects; everything else is passed as is.
            Dim values(names.Length - 1) As Object
            ' Values are matched to names by position. Extra values are ignored, and a name
            ' without a value gets Nothing. For example, three names with two values send Nothing
            ' for the third.
            For i = 0 To names.Length - 1
                If req.values IsNot Nothing AndAlso i <= req.values.Length - 1 Then
                    ' Exact-name conversions are checked before the suffix-based list rules. A
                    ' property matching an exact name never reaches the semicolon or row-list
                    ' splitting.
                    If names(i) = "DBFields" OrElse names(i) = "SPInputParameters" Then
                        values(i) = ParseDBFields(req.values(i))
                    ElseIf names(i) = "DataRouteTags" Then
                        values(i) = ParseDataRouteTags(req.values(i))
                    ElseIf names(i) = "OPCServerFailOver" Then
                        values(i) = ParseOPCServerFailOver(req.values(i))
                    ElseIf names(i) = "MQTTBrokerTopicAliases" OrElse
                           names(i) = "DataChangeTagsWithAlias" OrElse
                           names(i) = "Tags_To_Publish" Then
                        values(i) = ParseStringArray(req.values(i))
                    ElseIf IsSemicolonListProperty(names(i)) Then
                        'Operator-entered ';'-joined list.
                        values(i) = SplitSemicolonList(req.values(i))
                    ElseIf IsRowListProperty(names(i)) Then
                        'Multiline _KeysAndTags wire string: one row per line.
                        values(i) = SplitRowList(req.values(i))
                    Else
                        values(i) = req.values(i)
                    End If
                Else
                    values(i) = Nothing
                End If
            Next

            Dim parms As Object()
            ' The adding flag is appended as a fourth element only when the client sent it.
            ' Otherwise the engine gets the three-element {item, names, values} form.
            If req.adding.HasValue Then
                parms = New Object() {req.item, names, values, req.adding.Value}
            Else
                parms = New Object() {req.item, names, values}
            End If
            'The secure-only lockdown options may be turned on only over HTTPS.
            Dim lockdownRefusal As IActionResult = SecureLockdownRefusal(configtype, names, values)
            If lockdownRefusal IsNot Nothing Then Return lockdownRefusal
            ' Unlike CallConfig, the buffer here is {1, "SetProperties", parms}, with the
            ' parameter array nested as one element. PROPS_VERSION still travels as the separate
            ' argument.
            Dim encodedCB = ClassByteConvert.ToByte(New Object() {1, "SetProperties", parms})

            Dim results As Object()
            ' This is the same local-or-remote rule as CallConfig: a non-blank node other than
            ' "localhost", or any LDC route, goes through GetLDCData.
            If Not String.IsNullOrWhiteSpace(networknode) AndAlso networknode <> "localhost" OrElse Not String.IsNullOrEmpty(ldc) Then
                results = RESTServiceModule.GetLDCData("SecureConfigValues",
                                                       New Object() {1, "", LDCCred(), configtype, encodedCB, PROPS_VERSION},
                                                       networknode, ldc)
            Else
                results = CType(FENREVELConfig.SecureConfigValues(session.Username, session.CryptPassword,
                                                             configtype, encodedCB, PROPS_VERSION, False, False), Object())
            End If

            If results Is Nothing OrElse results.Length = 0 Then
                Return StatusCode(500, New With {.status = "Error", .message = "No response from engine"})
            End If
            ' Only the "Success" marker counts as saved. Any other first element is a 400 carrying
            ' the engine's message when element 1 is a string.
            If CStr(results(0)) = "Success" Then Return New OkObjectResult(New With {.status = "Success"})
            Dim err = If(results.Length > 1, TryCast(results(1), String), Nothing)
            Return StatusCode(400, New With {.status = "Error", .message = If(err, "Set failed")})
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

#End Region

#Region " Repeated-row parsing "

    'True for the multiline whole-row lists (*_KeysAndTags) the GUI passes as
    'one CR/LF-joined string.
    Private Shared Function IsRowListProperty(propName As String) As Boolean
        If String.IsNullOrEmpty(propName) Then Return False
        ' The suffix match is ordinal and case-sensitive. For example, "Alarm_KeysAndTags"
        ' matches, while "Alarm_keysandtags" does not.
        Return propName.EndsWith("_KeysAndTags", StringComparison.Ordinal)
    End Function

    'True for the operator-entered ';'-joined list properties.
    Private Shared Function IsSemicolonListProperty(propName As String) As Boolean
        If String.IsNullOrEmpty(propName) Then Return False
        ' Any property whose name ends in IncludeList or DisableList is a semicolon list, for
        ' example "TagIncludeList". The fixed names below are matched exactly.
        If propName.EndsWith("IncludeList", StringComparison.Ordinal) OrElse
           propName.EndsWith("DisableList", StringComparison.Ordinal) Then Return True
        Select Case propName
            Case "AlarmGroups", "NetworkNodes", "AttributesToLog", "BrowseNetworkNodes",
                 "RemoteServicesToAck", "AllowedRemoteSCADAHostingNames"
                Return True
        End Select
        Return False
    End Function

    'Split a ';'-joined operator list: split, Trim, drop empty elements. An array
    'passes through unchanged.
    Private Shared Function SplitSemicolonList(raw As Object) As String()
        ' An array value is taken as already split and is returned untrimmed.
        Dim direct = TryCast(raw, String())
        If direct IsNot Nothing Then Return direct
        ' A string is split on ';', each part trimmed and empty parts dropped. For example, " a;
        ' ;b " becomes ["a","b"], and Nothing or "" gives an empty array.
        Dim s = If(raw Is Nothing, "", CStr(raw))
        If String.IsNullOrEmpty(s) Then Return Array.Empty(Of String)()
        Dim outVals As New List(Of String)
        For Each part In s.Split(";"c)
            Dim t = part.Trim()
            If t.Length > 0 Then outVals.Add(t)
        Next
        Return outVals.ToArray()
    End Function

    'Wire JSON -> DBFields values array: version, count, then per DB its name, fields,
    'field types, lengths and enumerated flags.
    Private Shared Function ParseDBFields(json As String) As Object()
        ' The wire form is a JSON array [version, n, names×n, field lists×n, types×n, lengths×n,
        ' flags×n]. The incoming version is ignored and the output always carries 3. Blank input
        ' gives an empty array.
        If String.IsNullOrWhiteSpace(json) Then Return Array.Empty(Of Object)()
        Try
            Using doc = JsonDocument.Parse(json)
                Dim w = doc.RootElement
                If w.ValueKind <> JsonValueKind.Array OrElse w.GetArrayLength() < 2 Then Return Array.Empty(Of Object)()
                ' A non-numeric count throws here, and the Catch below turns it into an empty
                ' array.
                Dim n = w(1).GetInt32()
                ' The result holds the version, the count, then five columns of n entries. For n =
                ' 2 the length is 12: names at 2–3, field arrays at 4–5, types at 6–7, lengths at
                ' 8–9 and flags at 10–11.
                Dim vals As Object() = New Object(n * 5 + 1) {}
                vals(0) = 3
                vals(1) = n
                For i = 0 To n - 1
                    vals(2 + i) = w(2 + i).GetString()
                    ' A database's field list may arrive as a JSON array or as one string. Any
                    ' other JSON kind gives an empty list.
                    Dim dbFields = w(2 + n + i)
                    Dim dbFieldList As New List(Of String)
                    If dbFields.ValueKind = JsonValueKind.Array Then
                        For Each f In dbFields.EnumerateArray()
                            dbFieldList.Add(f.GetString())
                        Next
                    ElseIf dbFields.ValueKind = JsonValueKind.String Then
                        dbFieldList.Add(dbFields.GetString())
                    End If

                    ' Each database's fields are stored as a String() inside the flat Object()
                    ' array.
                    vals(2 + n + i) = dbFieldList.ToArray()
                    vals(2 + n * 2 + i) = w(2 + n * 2 + i).GetString()
                    vals(2 + n * 3 + i) = w(2 + n * 3 + i).GetInt32()
                    vals(2 + n * 4 + i) = w(2 + n * 4 + i).GetBoolean()
                Next
                Return vals
            End Using
        Catch
            ' Malformed JSON, a missing column or a wrong value kind all give an empty array.
            ' SetProperties then sends that empty array as the property value.
            Return Array.Empty(Of Object)()
        End Try
    End Function

    'Wire JSON -> DataRouteTags values array: version, count, then Tags, IncludeTypes,
    'FieldNames, NewFieldNames, URLs and Double values.
    Private Shared Function ParseDataRouteTags(json As String) As Object()
        If String.IsNullOrWhiteSpace(json) Then Return Array.Empty(Of Object)()
        Try
            Using doc = JsonDocument.Parse(json)
                Dim w = doc.RootElement
                If w.ValueKind <> JsonValueKind.Array OrElse w.GetArrayLength() < 2 Then Return Array.Empty(Of Object)()
                Dim n = w(1).GetInt32()
                ' Same layout idea as DBFields, with six columns of n entries: tags (string),
                ' include flags (bool), field names, new field names, URLs and doubles. The length
                ' is n*6+2, and the version is always written as 3.
                Dim vals As Object() = New Object(n * 6 + 1) {}
                vals(0) = 3
                vals(1) = n
                For i = 0 To n - 1
                    vals(2 + i) = w(2 + i).GetString()
                    vals(2 + n + i) = w(2 + n + i).GetBoolean()
                    vals(2 + n * 2 + i) = w(2 + n * 2 + i).GetString()
                    vals(2 + n * 3 + i) = w(2 + n * 3 + i).GetString()
                    vals(2 + n * 4 + i) = w(2 + n * 4 + i).GetString()
                    Dim dv = w(2 + n * 5 + i)
                    ' The last column accepts a JSON number or a numeric string. A string goes
                    ' through Val, which reads the leading number: "12.5abc" gives 12.5 and "abc"
                    ' gives 0.
                    vals(2 + n * 5 + i) = If(dv.ValueKind = JsonValueKind.Number, dv.GetDouble(), CDbl(Val(dv.GetString())))
                Next
                Return vals
            End Using
        Catch
            Return Array.Empty(Of Object)()
        End Try
    End Function

    'Wire JSON -> the {primaries, secondaries} buffer pair, passed through untrimmed.
    Private Shared Function ParseOPCServerFailOver(json As String) As Object()
        ' The default reply is a pair of empty primary and secondary lists, returned for blank,
        ' malformed or non-array input.
        Dim empty As Object() = New Object() {Array.Empty(Of String)(), Array.Empty(Of String)()}
        If String.IsNullOrWhiteSpace(json) Then Return empty
        Try
            Using doc = JsonDocument.Parse(json)
                Dim w = doc.RootElement
                If w.ValueKind <> JsonValueKind.Array OrElse w.GetArrayLength() < 2 Then Return empty
                Dim primaries As New List(Of String), secondaries As New List(Of String)
                ' Appending "" turns a JSON null entry into an empty string. A non-string entry
                ' throws, and the whole result falls back to the empty pair. Elements of the outer
                ' array past the second are ignored.
                For Each p In w(0).EnumerateArray() : primaries.Add(p.GetString() & "") : Next
                For Each s In w(1).EnumerateArray() : secondaries.Add(s.GetString() & "") : Next
                Return New Object() {primaries.ToArray(), secondaries.ToArray()}
            End Using
        Catch
            Return empty
        End Try
    End Function

    ''' <summary>
    ''' Converts a JSON string array into a String(). A non-array root or unparsable text gives an
    ''' empty array. Null entries become "", so '["a",null]' gives {"a",""}.
    ''' </summary>
    Private Shared Function ParseStringArray(json As String) As String()
        If String.IsNullOrWhiteSpace(json) Then Return Array.Empty(Of String)()
        Try
            Using doc = JsonDocument.Parse(json)
                Dim w = doc.RootElement
                If w.ValueKind <> JsonValueKind.Array Then Return Array.Empty(Of String)()
                Dim outVals As New List(Of String)
                For Each s In w.EnumerateArray() : outVals.Add(s.GetString() & "") : Next
                Return outVals.ToArray()
            End Using
        Catch
            Return Array.Empty(Of String)()
        End Try
    End Function

    'Multiline whole-row list -> one row per line. Blank lines drop.
    Private Shared Function SplitRowList(raw As Object) As String()
        ' Nothing gives an empty array, and an array passes through untrimmed.
        If raw Is Nothing Then Return Array.Empty(Of String)()
        Dim direct = TryCast(raw, String())
        If direct IsNot Nothing Then Return direct
        Dim s = CStr(raw)
        If String.IsNullOrEmpty(s) Then Return Array.Empty(Of String)()
        Dim outVals As New List(Of String)
        ' CRLF is listed before the lone LF and CR separators, so "a\r\nb" splits into two rows.
        ' Each row is trimmed and blank rows are dropped: "a\r\n\r\n b " gives ["a","b"].
        For Each ln In s.Split(New String() {ControlChars.CrLf, ControlChars.Lf, ControlChars.Cr}, StringSplitOptions.None)
            Dim t = ln.Trim()
            If t.Length > 0 Then outVals.Add(t)
        Next
        Return outVals.ToArray()
    End Function

#End Region

#Region " Bulk property set (multi-tag apply) "

    ''' <summary>Apply the same properties to many items (multi-tag selection) through the
    ''' same secure SetProperties path as a single apply. POST bulkset
    ''' body { configType, tags:[...], props:[{name,value}] }.</summary>
    <Route("bulkset"), HttpPost>
    Public Function BulkSet(<FromBody> req As BulkSetRequest) As IActionResult
        Try
            ' Tags must be present but may be empty, in which case the reply reports zero applied,
            ' zero failed and zero total. Props must hold at least one entry.
            If req Is Nothing OrElse req.tags Is Nothing OrElse req.props Is Nothing OrElse req.props.Length = 0 Then
                Return BadRequest(New With {.status = "Error", .message = "Missing 'tags'/'props'"})
            End If
            ' An empty config type defaults to Tags, the usual target of a multi-tag selection.
            Dim cfgType = If(String.IsNullOrEmpty(req.configType), "Tags", req.configType)

            Dim propNames(req.props.Length - 1) As String
            Dim propValues(req.props.Length - 1) As Object
            ' Only row-list properties are converted here. Semicolon lists and the JSON-encoded
            ' properties are passed exactly as received, unlike in SetProperties.
            For i = 0 To req.props.Length - 1
                propNames(i) = req.props(i).name
                'Multiline _KeysAndTags wire string: one row per line.
                If IsRowListProperty(propNames(i)) Then
                    propValues(i) = SplitRowList(req.props(i).value)
                Else
                    propValues(i) = req.props(i).value
                End If
            Next

            'The secure-only lockdown options may be turned on only over HTTPS.
            Dim lockdownRefusal As IActionResult = SecureLockdownRefusal(cfgType, propNames, propValues)
            ' The lockdown check runs once for the whole batch. A refusal stops every item before
            ' any is changed.
            If lockdownRefusal IsNot Nothing Then Return lockdownRefusal

            'One SetProperties call per item, sequentially on the server.
            Dim succeeded = 0, failed = 0
            ' Each item is sent to the local engine only, since this endpoint takes no network
            ' node or LDC route. No adding flag is sent, so each request is the three-element
            ' form.
            For Each t In req.tags
                Try
                    Dim parms = New Object() {t, propNames, propValues}
                    ' This is the same encoding as SetProperties. Each item's request carries
                    ' identical names and values, with only the item name changing.
                    Dim results = CType(FENREVELConfig.SecureConfigValues(session.Username, session.CryptPassword,
                                          cfgType, ClassByteConvert.ToByte(New Object() {1, "SetProperties", parms}),
                                          PROPS_VERSION, False, False), Object())
                    ' Any reply other than "Success", and any exception, counts the item as failed
                    ' and moves on. The engine's error texts are not returned.
                    If results IsNot Nothing AndAlso results.Length > 0 AndAlso CStr(results(0)) = "Success" Then
                        succeeded += 1
                    Else
                        failed += 1
                    End If
                Catch
                    failed += 1
                End Try
            Next

            ' The status is Success even when every item failed. Clients read applied and failed,
            ' which always add up to total.
            Return New OkObjectResult(New With {.status = "Success", .applied = succeeded, .failed = failed, .total = req.tags.Length})
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

#End Region

#Region " Operator / shared preferences (settings sync across browsers) "

    'Per-user preferences in one JSON file in the config-files directory.
    Private Shared ReadOnly s_prefsLock As New Object 'Read-modify-write serialized.

    ''' <summary>
    ''' All users share one file in the config-files directory, holding a map from user name to that
    ''' user's preference text.
    ''' </summary>
    Private Shared Function PrefsPath() As String
        Return IO.Path.Combine(FENREVELSystem.configFilesDir, "WebConfigPrefs.json")
    End Function

    ''' <summary>
    ''' A missing file, or one holding JSON null, gives an empty map. Unreadable or malformed JSON
    ''' throws to the caller.
    ''' </summary>
    Private Shared Function ReadAllPrefs() As Dictionary(Of String, String)
        Dim p = PrefsPath()
        If IO.File.Exists(p) Then
            Dim loaded = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(IO.File.ReadAllText(p))
            If loaded IsNot Nothing Then Return loaded
        End If
        Return New Dictionary(Of String, String)
    End Function

    ''' <summary>GET the logged-in user's saved web-config preferences (empty when none).
    ''' GET prefs</summary>
    <Route("prefs"), HttpGet>
    Public Function GetPrefs() As IActionResult
        ' Reading under the same lock as SetPrefs keeps a read in this process from overlapping a
        ' write.
        SyncLock s_prefsLock
            Dim data As Dictionary(Of String, String)
            Try
                ' An unreadable file is treated as no preferences, so the user gets "" rather than
                ' an error.
                data = ReadAllPrefs()
            Catch
                data = New Dictionary(Of String, String)
            End Try
            Dim v As String = Nothing
            data.TryGetValue(session.Username, v)
            Return New OkObjectResult(New With {.prefs = If(v, "")})
        End SyncLock
    End Function

    ''' <summary>Save the logged-in user's config preferences (opaque JSON).
    ''' PUT prefs body: { prefs: "{...}" }</summary>
    <Route("prefs"), HttpPut>
    Public Function SetPrefs(<FromBody> req As PrefsRequest) As IActionResult
        Try
            ' Read, modify and write all happen under one lock, so two users saving at once in
            ' this process cannot drop each other's entry.
            SyncLock s_prefsLock
                ' A corrupt file throws here before anything is written, so the endpoint answers
                ' 500 and leaves the file untouched.
                Dim data = ReadAllPrefs()
                ' A missing body or missing prefs stores "", replacing whatever the user had
                ' saved.
                data(session.Username) = If(req?.prefs, "")
                ' The whole map is rewritten on every save.
                IO.File.WriteAllText(PrefsPath(), Newtonsoft.Json.JsonConvert.SerializeObject(data))
            End SyncLock
            Return New OkObjectResult(New With {.status = "OK"})
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

#End Region

#Region " Tag browse (folder → qualified tag names) "

    Private Shared Function Leaf(path As String) As String
        ' Returns the text after the last '.'. For example, "Area.Tank.Level" gives "Level", a
        ' name without a dot is returned whole, and Nothing gives "".
        If path Is Nothing Then Return ""
        Dim i = path.LastIndexOf("."c)
        Return If(i >= 0, path.Substring(i + 1), path)
    End Function

    Private Shared Function FullPath([ref] As String, name As String) As String
        ' An empty ref leaves the name unchanged, and a name that already contains a dot is taken
        ' as fully qualified. Otherwise "Plant" and "Tank1" give "Plant.Tank1".
        If String.IsNullOrEmpty([ref]) Then Return name
        If name.Contains("."c) Then Return name
        Return [ref] & "." & name
    End Function

    'Browse a remote engine (network node or LDC route) for the groups and tags of a folder.
    Private Function RemoteTagBrowse([ref] As String, networknode As String, Optional ldc As String = "") As IActionResult
        ' Credentials for the remote engine come from the x-remote-user and x-remote-pass headers.
        ' If either one is non-empty they are combined with RemoteCred, otherwise the session's
        ' encrypted password is sent.
        Dim remoteUser As String = HeaderB64("x-remote-user")
        Dim remotePass As String = HeaderB64("x-remote-pass")
        Dim cred As String
        If remoteUser <> "" OrElse remotePass <> "" Then
            cred = RemoteCred(remoteUser, remotePass)
        Else
            cred = session.CryptPassword
        End If
        Dim groupErr As String = Nothing
        ' Groups are fetched first. An error there returns 400 before the tags are requested.
        Dim groupNames = RemoteNames(RESTServiceModule.GetLDCData("SecureGetGroupNames", New Object() {1, "", cred, [ref]}, networknode, ldc), groupErr)
        If groupErr IsNot Nothing Then
            Return StatusCode(400, New With {.status = "Error", .message = groupErr})
        End If
        Dim tagErr As String = Nothing
        Dim tagNames = RemoteNames(RESTServiceModule.GetLDCData("SecureGetTagNames", New Object() {1, "", cred, [ref]}, networknode, ldc), tagErr)
        If tagErr IsNot Nothing Then
            Return StatusCode(400, New With {.status = "Error", .message = tagErr})
        End If
        ' Remote replies carry names only, so no quality is attached and badCount is always 0
        ' here.
        Dim groups As New List(Of TagNode)
        For Each g In groupNames
            Dim full = FullPath([ref], g)
            groups.Add(New TagNode With {.path = full, .label = Leaf(full)})
        Next
        Dim tags As New List(Of TagNode)
        For Each t In tagNames
            Dim full = FullPath([ref], t)
            tags.Add(New TagNode With {.path = full, .label = Leaf(full)})
        Next
        Return New OkObjectResult(New With {.groups = groups, .tags = tags, .badCount = 0})
    End Function

    'Reads a remote engine's name reply. A leading "Error" becomes errOut; the "Success"
    'marker and empty entries are skipped.
    Private Shared Function RemoteNames(res As Object, ByRef errOut As String) As List(Of String)
        ' errOut is reset first, so a caller only has to test it for Nothing.
        errOut = Nothing
        Dim outVals As New List(Of String)
        ' A reply that is neither an Object() nor a String() gives an empty list with no error.
        Dim arr = CoerceArray(res)
        If arr Is Nothing Then Return outVals
        'Peel an extra wrapping layer down to the member list.
        If arr.Length = 1 Then
            Dim inner = CoerceArray(arr(0))
            If inner IsNot Nothing Then arr = inner
        End If
        For i = 0 To arr.Length - 1
            Dim s = If(arr(i) Is Nothing, "", arr(i).ToString())
            ' "Error" counts only in the first position. Element 1 becomes the message, so
            ' {"Error","denied"} sets errOut to "denied" and returns an empty list.
            If i = 0 AndAlso s = "Error" Then
                errOut = If(arr.Length > 1 AndAlso arr(1) IsNot Nothing, arr(1).ToString().Trim(), "Remote browse failed")
                Return outVals
            End If
            ' The "Success" marker and empty entries are dropped wherever they appear.
            If s <> "" AndAlso s <> "Success" Then outVals.Add(s)
        Next
        Return outVals
    End Function

    'object() or string() -> object() (or Nothing).
    Private Shared Function CoerceArray(res As Object) As Object()
        ' Returns Nothing for any reply that is not an array, which RemoteNames treats as an empty
        ' result.
        Dim o = TryCast(res, Object())
        If o IsNot Nothing Then Return o
        Dim s = TryCast(res, String())
        If s IsNot Nothing Then Return s.Cast(Of Object)().ToArray()
        Return Nothing
    End Function

    ''' <summary>The direct groups and tags of a folder, with their qualities and the
    ''' folder's bad-tag count. GET tagbrowse?ref=</summary>
    <Route("tagbrowse"), HttpGet>
    Public Function TagBrowse(<FromQuery> Optional [ref] As String = "",
                              <FromQuery> Optional networknode As String = Nothing,
                              <FromQuery> Optional ldc As String = Nothing) As IActionResult
        Try
            ' An LDC route takes precedence over a network node. A blank node or "localhost" is
            ' browsed on the local engine.
            If Not String.IsNullOrEmpty(ldc) Then
                Return RemoteTagBrowse([ref], networknode, ldc)
            ElseIf Not String.IsNullOrEmpty(networknode) AndAlso networknode <> "localhost" Then
                Return RemoteTagBrowse([ref], networknode, "")
            Else
                Dim count = 0
                Dim groups As New List(Of TagNode)
                ' A reply with Success false is a 400 with the engine's error text. A Nothing
                ' reply simply gives no groups.
                Dim gnq = FENREVELTagGroups.SecureGetGroupNamesAndQualities(session.Username, session.CryptPassword, [ref], False, "", False, False)
                If gnq IsNot Nothing AndAlso Not gnq.Success Then
                    Return StatusCode(400, New With {.status = "Error", .message = If(gnq.ErrorString, "Browse failed")})
                End If
                If gnq IsNot Nothing AndAlso gnq.GroupNQs IsNot Nothing Then
                    For Each t In gnq.GroupNQs
                        If Not String.IsNullOrEmpty(t.FullName) Then
                            groups.Add(New TagNode With {.path = t.FullName, .label = Leaf(t.FullName),
                                                         .quality = t.Quality, .badCount = t.NumberOfBadTags})
                            ' The folder's bad count adds each subgroup's NumberOfBadTags and,
                            ' below, one for each bad direct tag. For example, groups with 3 and 0
                            ' bad plus one bad tag gives 4.
                            count += t.NumberOfBadTags
                        End If
                    Next
                End If
                Dim tags As New List(Of TagNode)
                ' The tag reply is not checked for success; a Nothing reply or a Nothing tag list
                ' just gives no tags.
                Dim tnq = FENREVELTags.SecureGetTagNQs(session.Username, session.CryptPassword, [ref], False, False, "")
                If tnq IsNot Nothing AndAlso tnq.TagNQs IsNot Nothing Then
                    For Each t In tnq.TagNQs
                        If Not String.IsNullOrEmpty(t.FullName) Then
                            ' Entries without a full name are skipped in both loops and are not
                            ' counted.
                            tags.Add(New TagNode With {.path = t.FullName, .label = Leaf(t.FullName), .quality = t.Quality})
                            If Not t.Quality Then count += 1
                        End If
                    Next
                End If
                Return New OkObjectResult(New With {.groups = groups, .tags = tags, .badCount = count})
            End If
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

    ''' <summary>The first (limit-capped) bad tags with their reasons and driver status,
    ''' plus the total bad count. GET badtags?limit=</summary>
    <Route("badtags"), HttpGet>
    Public Function BadTags(<FromQuery> Optional limit As Integer = 25) As IActionResult
        Try
            ' A limit below 1 falls back to the default of 25, not to 1, and anything above 100 is
            ' capped. For example, 0 gives 25 and 500 gives 100.
            If limit < 1 Then limit = 25
            If limit > 100 Then limit = 100
            ' Total counts the whole root level, including the bad counts of its subgroups. The
            ' names list is capped at limit, so total can exceed shown.
            Dim total = CountBadTags("")
            Dim names As New List(Of String)
            CollectBadTags("", limit, names)
            Dim list As New List(Of Object)
            For Each full In names
                Dim reason As String = "", dIface As String = "", dStatus As String = ""
                Try
                    ' Each bad tag is looked up through its ".Value" parameter to build the
                    ' reason. A driver name and status are added only for driver-sourced tags with
                    ' a non-blank interface.
                    Dim p = FENREVELTags.GetTag_Parameter_ByFullTagPath(full & ".Value", False, True)
                    If p IsNot Nothing Then
                        reason = BuildBadQualityReason(p)
                        If s_DriverSourceTokens.Contains(p.ParameterSource.ToString()) Then
                            dIface = If(p.DriverInterface, "").Trim()
                            If dIface <> "" Then
                                ' A driver with no runtime entry leaves the status blank. Any
                                ' exception in this lookup leaves all three fields blank for that
                                ' tag, and the loop continues.
                                Dim dr = FENREVELDrivers.m_DriverInterfacesRuntimeAll.GetDriverRuntime(dIface)
                                If dr IsNot Nothing Then dStatus = dr.GetUIStatus()
                            End If
                        End If
                    End If
                Catch
                End Try
                list.Add(New With {.tag = full, .reason = reason, .driver = dIface, .driverStatus = dStatus})
            Next
            Return New OkObjectResult(New With {.total = total, .shown = list.Count, .tags = list})
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

    ''' <summary>Whether the tags read through a driver interface include good and/or bad
    ''' ones. GET drivertagscope?driver=</summary>
    <Route("drivertagscope"), HttpGet>
    Public Function DriverTagScope(<FromQuery> driver As String) As IActionResult
        Try
            Dim driverName = If(driver, "").Trim()
            ' A blank driver name answers both flags false without scanning any tags.
            If driverName = "" Then
                Return New OkObjectResult(New With {.driver = "", .someGood = False, .anyBad = False})
            End If
            Dim someGood = False
            Dim anyBad = False
            ' Every tag returned is checked through its ".Value" parameter, so the cost grows with
            ' the tag count. A tag whose lookup throws is skipped.
            Dim tagNames = FENREVELTags.SecureGetTagNames(session.Username, session.CryptPassword, "", True, False, True)
            If tagNames IsNot Nothing Then
                For Each tagName In tagNames
                    If Not String.IsNullOrEmpty(tagName) Then
                        Try
                            Dim p = FENREVELTags.GetTag_Parameter_ByFullTagPath(tagName & ".Value", False, True)
                            If p Is Nothing Then Continue For
                            If Not s_DriverSourceTokens.Contains(p.ParameterSource.ToString()) Then Continue For
                            ' The driver interface is matched trimmed and case-insensitively, and
                            ' only for tags whose source is one of the driver source tokens.
                            If Not String.Equals(If(p.DriverInterface, "").Trim(), driverName, StringComparison.OrdinalIgnoreCase) Then Continue For
                            If p.Quality Then
                                someGood = True
                            Else
                                anyBad = True
                            End If
                            ' The scan stops as soon as both a good and a bad tag are found.
                            ' Otherwise it visits every tag.
                            If someGood AndAlso anyBad Then Exit For
                        Catch
                        End Try
                    End If
                Next
            End If
            Return New OkObjectResult(New With {.driver = driverName, .someGood = someGood, .anyBad = anyBad})
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

    ''' <summary>Whether a TCP port on a host accepts a connection within 1.5 s.
    ''' GET tcpreachable?host=&amp;port=</summary>
    <Route("tcpreachable"), HttpGet>
    Public Function TcpReachable(<FromQuery> host As String,
                                 <FromQuery> Optional port As Integer = 502) As IActionResult
        Try
            Dim hostName = If(host, "").Trim()
            ' A blank host or a port outside 1–65535 answers reachable false with 200, not a 400.
            If hostName = "" OrElse port <= 0 OrElse port > 65535 Then
                Return New OkObjectResult(New With {.host = hostName, .port = port, .reachable = False})
            End If
            Dim reachable = False
            Dim sock As Socket = Nothing
            Try
                ' The socket is an IPv4 (InterNetwork) stream socket.
                sock = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                ' The wait handle also signals when the connect fails, so Connected is checked as
                ' well. A connect still pending after 1.5 s counts as unreachable.
                If sock.BeginConnect(hostName, port, Nothing, Nothing).AsyncWaitHandle.WaitOne(1500, True) AndAlso sock.Connected Then
                    reachable = True
                End If
            Catch
                reachable = False
            Finally
                Try
                    ' Closing in Finally releases the socket whether the connect succeeded, failed
                    ' or is still pending.
                    If sock IsNot Nothing Then sock.Close()
                Catch
                End Try
            End Try
            Return New OkObjectResult(New With {.host = hostName, .port = port, .reachable = reachable})
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

    ''' <summary>Tries Modbus TCP, RTU and ASCII framing over TCP and returns the framings
    ''' the device answers. GET modbusframingprobe?host=&amp;port=&amp;unit=</summary>
    <Route("modbusframingprobe"), HttpGet>
    Public Function ModbusFramingProbe(<FromQuery> host As String,
                                       <FromQuery> Optional port As Integer = 502,
                                       <FromQuery> Optional unit As Integer = 1) As IActionResult
        Try
            Dim hostName = If(host, "").Trim()
            Dim working As New List(Of String)
            ' A blank host or an invalid port returns an empty working list.
            If hostName <> "" AndAlso port > 0 AndAlso port <= 65535 Then
                ' Each framing gets its own fresh connection, so a framing that leaves the device
                ' in a bad state does not affect the next one.
                For Each framing In New String() {"TCP", "RTU", "ASCII"}
                    Dim client As TcpClient = Nothing
                    Try
                        client = New TcpClient()
                        ' A connect that takes more than 1.2 s or fails skips this framing.
                        ' Continue For still runs the Finally that closes the client.
                        If Not client.BeginConnect(hostName, port, Nothing, Nothing).AsyncWaitHandle.WaitOne(1200, True) OrElse Not client.Connected Then
                            Continue For
                        End If
                        Dim factory As New NModbus.ModbusFactory()
                        Dim master As NModbus.IModbusMaster
                        If framing = "RTU" Then
                            ' RTU and ASCII masters are run over the same TCP stream through
                            ' TcpClientAdapter. The TCP framing master takes the TcpClient
                            ' directly.
                            master = NModbus.FactoryExtensions.CreateRtuMaster(factory, New NModbus.IO.TcpClientAdapter(client))
                        ElseIf framing = "ASCII" Then
                            master = NModbus.FactoryExtensions.CreateAsciiMaster(factory, New NModbus.IO.TcpClientAdapter(client))
                        Else
                            master = factory.CreateMaster(client)
                        End If
                        ' One-second timeouts with no retries keep each framing attempt short. The
                        ' whole probe is bounded by roughly three rounds of connect plus one read.
                        master.Transport.ReadTimeout = 1000
                        master.Transport.WriteTimeout = 1000
                        master.Transport.Retries = 0
                        Try
                            ' One holding register at address 0 is read from the given unit. A
                            ' unit outside 0–255 makes CByte throw, which the catch-all below
                            ' treats as the framing not working.
                            master.ReadHoldingRegisters(CByte(unit), 0US, 1US)
                            working.Add(framing)
                        Catch ex As NModbus.SlaveException
                            'An exception reply still means the device understood the framing.
                            working.Add(framing)
                        Catch
                        End Try
                    Catch
                    Finally
                        Try
                            If client IsNot Nothing Then client.Close()
                        Catch
                        End Try
                    End Try
                Next
            End If
            Return New OkObjectResult(New With {.host = hostName, .port = port, .unit = unit, .working = working.ToArray()})
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

    ''' <summary>Identity of an Allen-Bradley device at an IP, optionally with the modules of
    ''' its backplane. GET abidentity?ip=&amp;backplane=&amp;slots=</summary>
    <Route("abidentity"), HttpGet>
    Public Function ABIdentity(<FromQuery> ip As String,
                               <FromQuery> Optional backplane As Boolean = False,
                               <FromQuery> Optional slots As Integer = 7) As IActionResult
        Try
            Dim addr = If(ip, "").Trim()
            ' A blank IP answers found false without any network traffic.
            If addr = "" Then
                Return New OkObjectResult(New With {.found = False, .ip = addr})
            End If
            ' Both discovery timeouts are 800 ms.
            Dim discovery As New CIPLibrary.PLCDiscovery() With {.UnicastTimeout = 800, .ReceiveTimeout = 800}
            Dim dev As CIPLibrary.PLCDevice = discovery.ScanSingleIP(addr)
            ' A device that answers without a product name is reported as not found.
            If dev Is Nothing OrElse String.IsNullOrEmpty(dev.ProductName) Then
                Return New OkObjectResult(New With {.found = False, .ip = addr})
            End If
            Dim standalone = False
            Try
                ' If the standalone check throws, the device is treated as not standalone, so a
                ' requested backplane scan still runs.
                standalone = CIPLibrary.PLCHelpers.IsStandaloneDevice(dev)
            Catch
            End Try
            Dim slotList As New List(Of Object)
            ' The backplane is scanned only when asked for, when the device is not standalone and
            ' when slots is positive. AbBackplaneScan probes slots 0 through maxSlots inclusive,
            ' so slots = 7 probes 8 slots and the cap of 17 allows 18.
            If backplane AndAlso Not standalone AndAlso slots > 0 Then
                slotList = AbBackplaneScan(addr, Math.Min(slots, 17))
            End If
            Return New OkObjectResult(New With {.found = True, .ip = addr, .productName = dev.ProductName,
                                                .deviceType = dev.DeviceType, .deviceTypeText = dev.DeviceTypeDescription,
                                                .productCode = dev.ProductCode, .revision = dev.Revision,
                                                .vendorId = dev.VendorID, .standalone = standalone, .slots = slotList.ToArray()})
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

    'Reads the identity of each backplane slot through an EtherNet/IP session
    '(RegisterSession, then an Unconnected Send of Get Attributes All per slot).
    Private Function AbBackplaneScan(ip As String, maxSlots As Integer) As List(Of Object)
        Dim found As New List(Of Object)
        Dim client As TcpClient = Nothing
        Try
            ' Nothing is returned if the fixed TCP port does not accept a connection within 1.2 s.
            client = New TcpClient()
            If Not client.BeginConnect(ip, 44818, Nothing, Nothing).AsyncWaitHandle.WaitOne(1200, True) OrElse Not client.Connected Then
                Return found
            End If
            ' A read or write that passes 1.5 s throws. Inside the slot loop this skips that slot;
            ' before the loop it ends the scan.
            client.ReceiveTimeout = 1500
            client.SendTimeout = 1500
            Dim stream = client.GetStream()
            ' The 28-byte registration request is all zeros apart from three set bytes.
            Dim register(27) As Byte
            register(0) = 101
            register(2) = 4
            register(24) = 1
            stream.Write(register, 0, register.Length)
            Dim reply(255) As Byte
            ' A reply shorter than 28 bytes, or a session handle of zero at offset 4, ends the
            ' scan with nothing found.
            If stream.Read(reply, 0, reply.Length) < 28 Then Return found
            Dim sessionHandle As UInteger = BitConverter.ToUInt32(reply, 4)
            If sessionHandle = 0UI Then Return found
            ' Each slot reuses the same session. The request body is identical for every slot
            ' except its last byte, which is the slot number.
            For slot = 0 To maxSlots
                Try
                    Dim request As Byte() = {82, 2, 32, 6, 36, 1, 4, 182, 6, 0, 1, 2, 32, 1, 36, 1, 1, 0, 1, CByte(slot)}
                    ' The payload is a run of fixed-width prefix fields followed by the request's
                    ' own length as a 16-bit value and then the request bytes.
                    Dim cpf As New List(Of Byte)
                    cpf.AddRange(BitConverter.GetBytes(0UI))
                    cpf.AddRange(BitConverter.GetBytes(CUShort(3)))
                    cpf.AddRange(BitConverter.GetBytes(CUShort(2)))
                    cpf.AddRange(BitConverter.GetBytes(CUShort(0)))
                    cpf.AddRange(BitConverter.GetBytes(CUShort(0)))
                    cpf.AddRange(BitConverter.GetBytes(CUShort(178)))
                    cpf.AddRange(BitConverter.GetBytes(CUShort(request.Length)))
                    cpf.AddRange(request)
                    ' The header is 24 bytes: a command word, the payload length, the session
                    ' handle from registration, 12 zero bytes and 4 more zero bytes.
                    Dim header As New List(Of Byte)
                    header.AddRange(BitConverter.GetBytes(CUShort(111)))
                    header.AddRange(BitConverter.GetBytes(CUShort(cpf.Count)))
                    header.AddRange(BitConverter.GetBytes(sessionHandle))
                    header.AddRange(New Byte(11) {})
                    header.AddRange(BitConverter.GetBytes(0UI))
                    Dim packet = header.Concat(cpf).ToArray()
                    stream.Write(packet, 0, packet.Length)
                    Dim resp(511) As Byte
                    Dim n = stream.Read(resp, 0, resp.Length)
                    ' A reply under 44 bytes, or one with a nonzero byte at offset 42, is skipped
                    ' for this slot.
                    If n < 44 Then Continue For
                    If resp(42) <> 0 Then Continue For
                    Dim pos = 44
                    ' The identity fields start at offset 44 and need at least 15 bytes there. A
                    ' shorter reply skips the slot.
                    If n < pos + 15 Then Continue For
                    Dim deviceType = BitConverter.ToUInt16(resp, pos + 2)
                    Dim productCode = BitConverter.ToUInt16(resp, pos + 4)
                    ' The revision is printed as major.minor with the minor padded to two digits.
                    ' For example, bytes 20 and 3 give "20.03".
                    Dim revision = resp(pos + 6).ToString() & "." & resp(pos + 7).ToString("D2")
                    pos += 14
                    Dim productName = ""
                    If n > pos Then
                        ' The product name is length-prefixed 14 bytes into the identity fields.
                        ' It is read only when the whole name fits in the bytes received.
                        Dim nameLength As Integer = resp(pos)
                        pos += 1
                        If nameLength > 0 AndAlso n >= pos + nameLength Then
                            productName = Text.Encoding.ASCII.GetString(resp, pos, nameLength).Trim()
                        End If
                    End If
                    ' Slots whose reply has no readable name are left out of the result.
                    If productName <> "" Then
                        found.Add(New With {.slot = slot, .productName = productName, .productCode = CInt(productCode),
                                            .deviceType = CInt(deviceType), .revision = revision})
                    End If
                Catch
                End Try
            Next
        Catch
        Finally
            Try
                If client IsNot Nothing Then client.Close()
            Catch
            End Try
        End Try
        Return found
    End Function

    'Bad-tag count of a folder: its groups' bad counts plus its own bad tags.
    Private Function CountBadTags([ref] As String) As Integer
        ' Only one level is counted: each subgroup's NumberOfBadTags plus the folder's own bad
        ' tags. For example, groups with 2 and 5 bad plus one bad tag gives 8.
        Dim count = 0
        Try
            Dim gnq = FENREVELTagGroups.SecureGetGroupNamesAndQualities(session.Username, session.CryptPassword, [ref], False, "", False, False)
            If gnq IsNot Nothing AndAlso gnq.GroupNQs IsNot Nothing Then
                For Each g In gnq.GroupNQs
                    count += g.NumberOfBadTags
                Next
            End If
            Dim tnq = FENREVELTags.SecureGetTagNQs(session.Username, session.CryptPassword, [ref], False, False, "")
            If tnq IsNot Nothing AndAlso tnq.TagNQs IsNot Nothing Then
                For Each t In tnq.TagNQs
                    If Not t.Quality Then count += 1
                Next
            End If
        Catch
        End Try
        ' An exception leaves whatever was counted before it, so the total can be low but the call
        ' never fails.
        Return count
    End Function

    'Collects up to limit bad tag names, depth-first through groups that hold bad tags.
    Private Sub CollectBadTags([ref] As String, limit As Integer, names As List(Of String))
        ' The names list is shared across the recursion and checked before each addition, so
        ' collection stops everywhere once limit is reached.
        If names.Count < limit Then
            Try
                Dim tnq = FENREVELTags.SecureGetTagNQs(session.Username, session.CryptPassword, [ref], False, False, "")
                If tnq IsNot Nothing AndAlso tnq.TagNQs IsNot Nothing Then
                    ' Direct tags are taken before descending into groups. With limit 2, a folder
                    ' holding one bad tag and a group with three bad tags yields that tag, then
                    ' the group's first bad tag.
                    For Each t In tnq.TagNQs
                        If names.Count >= limit Then Return
                        If Not t.Quality AndAlso Not String.IsNullOrEmpty(t.FullName) Then names.Add(t.FullName)
                    Next
                End If
                Dim gnq = FENREVELTagGroups.SecureGetGroupNamesAndQualities(session.Username, session.CryptPassword, [ref], False, "", False, False)
                If gnq IsNot Nothing AndAlso gnq.GroupNQs IsNot Nothing Then
                    For Each g In gnq.GroupNQs
                        If names.Count >= limit Then Return
                        ' Only groups reporting at least one bad tag are descended into, so clean
                        ' branches are never listed.
                        If g.NumberOfBadTags > 0 AndAlso Not String.IsNullOrEmpty(g.FullName) Then
                            CollectBadTags(g.FullName, limit, names)
                        End If
                    Next
                End If
            Catch
            End Try
        End If
    End Sub

    ''' <summary>Tag names matching a search text. GET tagsearch?q=&amp;limit=</summary>
    <Route("tagsearch"), HttpGet>
    Public Function TagSearch(<FromQuery> q As String,
                              <FromQuery> Optional limit As Integer = 200) As IActionResult
        Try
            ' A blank query returns an empty result rather than an error.
            If String.IsNullOrWhiteSpace(q) Then
                Return New OkObjectResult(New With {.tags = New List(Of TagNode)(), .truncated = False})
            End If
            ' The limit is passed to the engine unclamped.
            Dim found = FENREVELTags.SearchTagNames(session.Username, session.CryptPassword, q, limit)
            Dim tags As New List(Of TagNode)
            If found IsNot Nothing Then
                For Each f In found
                    If Not String.IsNullOrEmpty(f) Then
                        tags.Add(New TagNode With {.path = f, .label = f})
                    End If
                Next
            End If
            ' Truncated is true when the engine returned at least limit names, counted before
            ' empty names are dropped. Exactly 200 matches with limit 200 therefore reports
            ' truncated.
            Return New OkObjectResult(New With {.tags = tags, .truncated = found IsNot Nothing AndAlso Not found.Length < limit})
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

    ''' <summary>All alarm groups, sorted. GET alarmgroups</summary>
    <Route("alarmgroups"), HttpGet>
    Public Function AlarmGroups() As IActionResult
        Try
            Dim res = FENREVELAlarms.SecureGetAllAlarmGroups(session.Username, session.CryptPassword, False)
            ' An absent or empty reply is shown as no alarm groups, with 200.
            If res Is Nothing OrElse res.Length = 0 Then
                Return New OkObjectResult(New With {.groups = Array.Empty(Of String)()})
            End If
            ' A first element other than "Success" is a 400 with element 1 as the message, or a
            ' fixed text when there is none.
            If res(0) <> "Success" Then
                Dim err = If(res.Length > 1, res(1), "Cannot obtain alarm groups")
                Return StatusCode(400, New With {.status = "Error", .message = err})
            End If
            ' The ordinal sorted set both orders and de-duplicates the names. For example,
            ' {"Success","b","A","b"} gives ["A","b"], since uppercase sorts before lowercase.
            Dim sorted As New SortedSet(Of String)(StringComparer.Ordinal)
            For i = 1 To res.Length - 1
                If Not String.IsNullOrEmpty(res(i)) Then sorted.Add(res(i))
            Next
            Return New OkObjectResult(New With {.groups = sorted.ToList()})
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

    ''' <summary>GET alarmgroups/inventory</summary>
    <Route("alarmgroups/inventory"), HttpGet>
    Public Function AlarmGroupInventory() As IActionResult
        ' All work is delegated to AlarmAnalyticsControllerCore with the current session.
        Return AlarmAnalyticsControllerCore.GetAlarmGroupInventory(session)
    End Function

    ''' <summary>A tag's current value, quality, bad-quality reason and timestamp.
    ''' GET tagvalue?tag=&amp;ldc=</summary>
    <Route("tagvalue"), HttpGet>
    Public Function TagValue(<FromQuery> tag As String,
                             <FromQuery> Optional ldc As String = Nothing) As IActionResult
        Try
            ' A blank tag name is a 400 before any lookup.
            If String.IsNullOrWhiteSpace(tag) Then
                Return BadRequest(New With {.status = "Error", .message = "Missing 'tag'"})
            End If
            ' With an LDC route the read is handed to LdcTagValue, which sends LDCCred() with its
            ' request. The browse check below is made for local reads.
            If Not String.IsNullOrEmpty(ldc) Then
                Return LdcTagValue(tag, ldc)
            End If
            ' A tag the user may not browse gets 403 with no body.
            If Not FENREVELSecurity.Securities.CheckIfOKToBrowse(session.Username, session.CryptPassword, tag, False) Then
                Return New ForbidResult()
            End If
            ' Values are read through the tag's ".Value" parameter. A tag that does not exist gets
            ' a bare 404.
            Dim p = FENREVELTags.GetTag_Parameter_ByFullTagPath(tag & ".Value", False, True)
            If p Is Nothing Then
                Return New NotFoundResult()
            End If
            ' The kind decides both how the value is serialized and which editor the GUI shows.
            Dim kind = ValueKind(p.DataType.ToString())
            ' A timestamp equal to DateTime.MinValue means the tag was never updated and is sent
            ' as "". Otherwise it is formatted to milliseconds.
            Return New OkObjectResult(New With {
                .value = SerializeTagValue(p.Value, kind),
                .kind = kind,
                .quality = p.Quality,
                .qualityText = If(p.Quality, "Good Quality", "Bad Quality"),
                .badQualityReason = BuildBadQualityReason(p),
                .timestamp = If(p.LastTimeStamp = DateTime.MinValue, "", p.LastTimeStamp.ToString("yyyy-MM-dd HH:mm:ss.fff"))})
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

    'A tag's value read through an LDC route.
    Private Function LdcTagValue(tag As String, ldc As String) As IActionResult
        Try
            ' The tag is split at its last dot. For example, "Area.Tank.Level" gives folder
            ' "Area.Tank" and leaf "Level", while a name without a dot has folder "".
            Dim leafName = tag
            Dim folder = ""
            Dim dot = tag.LastIndexOf("."c)
            If dot >= 0 Then
                leafName = tag.Substring(dot + 1)
                folder = tag.Substring(0, dot)
            End If
            ' The remote engine is asked for the "Value" parameter of the leaf in that folder. The
            ' reply must start with "Success" and carry the values array at element 1.
            Dim res = RESTServiceModule.GetLDCData("SecureGetTag_Parameter_Values",
                                                   New Object() {2, "", LDCCred(), "Value", leafName, folder, 3, False}, "", ldc)
            ' A failed or malformed remote reply is answered as a Bad-quality empty value with
            ' 200, not as an error.
            Dim empty = New With {.value = "", .kind = "scalar", .quality = False, .qualityText = "Bad Quality",
                                  .badQualityReason = "", .timestamp = ""}
            If res Is Nothing OrElse res.Length < 2 OrElse CStr(res(0)) <> "Success" Then
                Return New OkObjectResult(empty)
            End If
            Dim vals = TryCast(res(1), Object())
            If vals Is Nothing Then
                Return New OkObjectResult(empty)
            End If
            ' Values are positioned by paramList: a field found at index k in paramList is read
            ' from vals(k + 1).
            Dim paramNames = Messages.TagParameter.paramList
            Dim getValue As Func(Of String, Object) = Function(f As String)
                                                          Dim idx = Array.IndexOf(paramNames, f)
                                                          If idx < 0 Then Return Nothing
                                                          Dim pos = idx + 1
                                                          ' A field absent from paramList, or beyond the
                                                          ' reply's length, reads as Nothing.
                                                          If pos < 0 OrElse pos >= vals.Length Then Return Nothing
                                                          Return vals(pos)
                                                      End Function
            Dim quality = False
            Try
                ' Each field is read in its own Try, so one unreadable field leaves only that
                ' field at its default. CBool(Nothing) is False.
                quality = CBool(getValue("Quality"))
            Catch
            End Try
            Dim kind = "scalar"
            Try
                Dim dt = getValue("DataType")
                If dt IsNot Nothing Then kind = ValueKind(dt.ToString())
            Catch
            End Try
            Dim stamp = ""
            Try
                Dim ts = getValue("TimeStamp")
                ' Only a DateTime stamp is used; a stamp of any other type, or MinValue, gives "".
                If TypeOf ts Is DateTime Then
                    Dim tsValue = CDate(ts)
                    If tsValue <> DateTime.MinValue Then stamp = tsValue.ToString("yyyy-MM-dd HH:mm:ss.fff")
                End If
            Catch
            End Try
            ' Remote reads always report an empty bad-quality reason, since BuildBadQualityReason
            ' needs the local parameter object.
            Return New OkObjectResult(New With {
                .value = SerializeTagValue(getValue("Value"), kind),
                .kind = kind,
                .quality = quality,
                .qualityText = If(quality, "Good Quality", "Bad Quality"),
                .badQualityReason = "",
                .timestamp = stamp})
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

    'The driver-source names: a tag whose ParameterSource is one of these reads its value
    'through a driver interface.
    Private Shared ReadOnly s_DriverSourceTokens As HashSet(Of String) = New HashSet(Of String)(
        {"Modbus", "ABLogix", "ABSmart", "ABClassic", "Siemens", "MQTT", "OPCUA",
         "SparkplugB", "Kafka", "AzureIoT", "AWSIoTGateway", "CANBus", "OPTO",
         "DNP", "Beckhoff", "MTConnect", "GPIO", "Database", "SNMP", "oBIX", "BACnet"},
        StringComparer.OrdinalIgnoreCase)

    'True when the tag's data type can carry text.
    Private Shared Function IsTextCapableType(dt As ClassParameter.DataTypeTypes) As Boolean
        ' Only TextString and ArrayString count as text-capable. Every other data type is treated
        ' as numeric by the bad-quality messages.
        Select Case dt
            Case ClassParameter.DataTypeTypes.TextString, ClassParameter.DataTypeTypes.ArrayString
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Shared Function FriendlyDataType(dt As ClassParameter.DataTypeTypes) As String
        ' Floating and integer types collapse into two readable phrases, and Boolean is named
        ' plainly. Any other type shows its enum name.
        Select Case dt
            Case ClassParameter.DataTypeTypes.DoubleFloat, ClassParameter.DataTypeTypes.SingleFloat : Return "a numeric (floating-point) type"
            Case ClassParameter.DataTypeTypes.SByteInteger, ClassParameter.DataTypeTypes.ByteInteger, ClassParameter.DataTypeTypes.ShortInteger,
                 ClassParameter.DataTypeTypes.UShortInteger, ClassParameter.DataTypeTypes.IntegerNumber, ClassParameter.DataTypeTypes.UIntegerNumber,
                 ClassParameter.DataTypeTypes.LongInteger, ClassParameter.DataTypeTypes.ULongInteger : Return "an integer type"
            Case ClassParameter.DataTypeTypes.LogicalDiscrete : Return "Boolean"
            Case Else : Return dt.ToString()
        End Select
    End Function

    'A user-facing explanation of why a tag has bad quality ("" when none applies).
    Private Shared Function BuildBadQualityReason(p As ClassParameter) As String
        Try
            ' A Nothing parameter or a Good tag has no reason to give.
            If p Is Nothing OrElse p.Quality Then Return ""
            Dim src = p.ParameterSource.ToString()
            Dim ifName = If(p.DriverInterface, "").Trim()

            ' For driver-sourced tags the checks run in order: no interface chosen, interface not
            ' configured, interface of the wrong driver type, and finally the runtime status.
            If s_DriverSourceTokens.Contains(src) Then
                If ifName = "" Then Return "No Driver Interface is selected for this " & FriendlyDriverType(src) & " tag — choose the driver that provides its value."
                Dim di As IDriverInterface = Nothing
                ' The interface name is matched case-insensitively against the configured
                ' interfaces. The first match wins.
                For Each kvp As KeyValuePair(Of String, IDriverInterface) In DriverInterfaceManager.Instance.m_DriverInterfaces
                    If String.Equals(kvp.Key, ifName, StringComparison.OrdinalIgnoreCase) Then
                        di = kvp.Value
                        Exit For
                    End If
                Next
                If di Is Nothing Then Return "Referenced driver """ & ifName & """ is not configured."
                Dim actualSrc = If(di.DriverTypeAsString, "")
                ' Source and driver type must match. For example, a Modbus tag pointing at an
                ' ABLogix interface named "PLC1" gets a message naming both types.
                If Not String.Equals(src, actualSrc, StringComparison.OrdinalIgnoreCase) Then
                    Return "Driver """ & ifName & """ is a " & FriendlyDriverType(actualSrc) & " driver, but this tag's Data Source is " & FriendlyDriverType(src) & " — choose a " & FriendlyDriverType(src) & " driver, or change the Data Source."
                End If
                Try
                    Dim drt = FENREVELDrivers.m_DriverInterfacesRuntimeAll.GetDriverRuntime(ifName)
                    If drt IsNot Nothing Then
                        ' Status strings are compared exactly as GetUIStatus returns them. An
                        ' unrecognized status falls out of the Select and on to the Calc and
                        ' timestamp checks below.
                        Select Case drt.GetUIStatus()
                            Case "disabled" : Return "Referenced driver """ & ifName & """ is disabled — enable it for this tag to receive data."
                            Case "error"
                                'An enabled BACnet driver without its license cannot communicate.
                                If String.Equals(src, "BACnet", StringComparison.OrdinalIgnoreCase) AndAlso
                                   FENREVELLicense.LicenseScanned AndAlso Not FENREVELLicense.BACnet_License Then
                                    Return "Driver """ & ifName & """ does not communicate because BACnet is not licensed on this engine, so every BACnet tag is Bad (System Errors: License - 001). Check that the license includes the BACnet driver."
                                End If
                                'A driver-specific hint for the connect error.
                                Dim tlsHint As String = ""
                                Try
                                    ' The source is upper-cased so the driver hints match
                                    ' regardless of how the source name is cased.
                                    Select Case src.ToUpperInvariant()
                                        Case "MQTT", "SPARKPLUGB"
                                            'SSL is a setting of the MQTT driver interface.
                                            Dim maq = TryCast(di, ClassDriverInterface)
                                            If maq IsNot Nothing Then
                                                Dim snap = maq.GetTransportSecuritySnapshot()
                                                ' The TLS hint is added only when the interface's
                                                ' transport snapshot has mqttSsl set true. Otherwise
                                                ' the plain connect-error message is returned.
                                                If snap IsNot Nothing AndAlso snap.ContainsKey("mqttSsl") AndAlso CBool(snap("mqttSsl")) Then
                                                    tlsHint = " TLS is on, so this is often a TLS handshake issue — open this driver and use ""Test TLS connection"" to see whether it's the TLS version, an untrusted broker certificate, or a required client certificate."
                                                End If
                                            End If
                                        Case "OPCUA"
                                            tlsHint = " For OPC UA, a connect error is most often the server's certificate not being trusted, or a Security Profile / endpoint mismatch. Trust the server on the Certificates page (Trust this server), confirm the Security Profile matches an endpoint the server actually offers (use Discover), and check the credentials — see the OPC UA Security guide."
                                        Case "AWSIOTGATEWAY"
                                            tlsHint = " For AWS IoT, a connect error is usually the endpoint, the device certificate/private key, or the thing/policy not permitting this connection — verify the endpoint and that the client certificate + private key are set and active in AWS IoT."
                                        Case "AZUREIOT"
                                            tlsHint = " For Azure IoT, a connect error is usually the connection string (host / device ID / SAS key) or the device being disabled in the IoT Hub — verify the connection string and the device's status."
                                        Case "MTCONNECT"
                                            tlsHint = " For MTConnect, a connect error is usually the agent URL — confirm the agent is reachable at that http(s):// address (open it in a browser) and that it isn't the Mazak public demo URL."
                                        Case "SNMP" : tlsHint = " For SNMP, no reply almost always means credentials or access: a wrong community (v1/v2c) or user/passwords (v3) - agents silently ignore requests they cannot authenticate - or the agent's allowed-address list does not include this engine. Also confirm UDP 161 is reachable and the agent is enabled."
                                        Case "BACNET"
                                            tlsHint = " For BACnet, check System Errors first: Configuration - 002 means the endpoint could not open — on a computer with several network adapters set Local IP Address to the adapter on the BACnet network (it cannot be left empty there), and make sure no other BACnet application on this computer already uses the same address and Local UDP Port (default 47808). Otherwise a device that answered WhoIs is timing out or rejecting reads: check that it is powered and that UDP 47808 is open between this computer and the device, and lower Max Objects Per Read for a device with a small APDU size."
                                        Case "MODBUS", "ABLOGIX", "ABSMART", "ABCLASSIC", "SIEMENS"
                                            tlsHint = " Open the Overview and run this driver's guided troubleshooter — it walks the connectivity checks (reachability, framing / CPU slot, addressing) and pinpoints the cause."
                                    End Select
                                Catch
                                End Try
                                Return "Driver """ & ifName & """ cannot connect to its device (communication error)." & tlsHint
                            Case "connecting"
                                'BACnet: no device has answered WhoIs yet.
                                If String.Equals(src, "BACnet", StringComparison.OrdinalIgnoreCase) Then
                                    Return "Driver """ & ifName & """ is still connecting: no BACnet device has answered it yet. If this lasts, the device has not answered WhoIs — check the Device Instance (the Object Instance browse button lists the devices that answer), that UDP 47808 is open between this computer and the device, and, for a device on another IP subnet, Register with BBMD on the driver."
                                End If
                                Return "Driver """ & ifName & """ is still connecting."
                            ' Only BACnet gets an offline message. Other drivers reporting offline
                            ' fall through to the Calc and timestamp checks.
                            Case "offline"
                                'BACnet devices that stop answering go offline and are retried
                                'every Return to Online seconds; their tags stay Bad meanwhile.
                                If String.Equals(src, "BACnet", StringComparison.OrdinalIgnoreCase) Then
                                    Return "Every BACnet device of driver """ & ifName & """ is offline: each failed Bad Msgs to Offline requests in a row. The driver tries each one again every Return to Online seconds — check that the devices are powered and reachable over UDP 47808 from this computer."
                                End If
                            Case "ok", "connected", "simulating"
                                'The driver is connected but this tag gets no good value: either
                                'the tag's Data Type cannot hold the incoming data, or its
                                'address does not match anything on the device.
                                Dim isNumericType As Boolean = Not IsTextCapableType(p.DataType)
                                If String.Equals(src, "SparkplugB", StringComparison.OrdinalIgnoreCase) Then
                                    'A String or complex metric can't be stored in a numeric tag.
                                    If isNumericType Then Return "Driver """ & ifName & """ is connected to the broker. If the metric is arriving but this tag stays Bad, its Data Type (" & FriendlyDataType(p.DataType) & ") may not match the metric — a String or complex (dataset/template) metric can't be stored in a numeric tag; set the Data Type to match it (String or JSON for text). Otherwise, Sparkplug B data is published by an Edge Node — check that the Edge Node publishing this metric is enabled and online, and that the Group / Node / metric names match."
                                    Return "Driver """ & ifName & """ is connected to the broker, but no data has arrived for this tag. Sparkplug B data is published by an Edge Node — check that the Edge Node publishing this metric is enabled and online, and that the Group / Node / metric names match."
                                End If
                                If String.Equals(src, "SNMP", StringComparison.OrdinalIgnoreCase) Then
                                    ' The SNMP runtime is asked for a tag-specific diagnostic
                                    ' using the tag's OID and data type. An empty answer gives the
                                    ' generic OID message.
                                    Dim sdiag As String = If(drt Is Nothing, "", drt.GetSNMPTagDiagnostic(p.SNMPOid, p.DataType))
                                    If sdiag <> "" Then Return "Driver """ & ifName & """ is answering, but " & sdiag
                                    Return "Driver """ & ifName & """ is answering, but this tag is not receiving valid data - check the OID with Browse... (the agent may not have it)."
                                End If
                                If String.Equals(src, "MQTT", StringComparison.OrdinalIgnoreCase) Then
                                    'A JSON or text payload can't be stored in a numeric tag.
                                    If isNumericType Then Return "Driver """ & ifName & """ is connected to the broker, but this tag isn't getting a Good value. Its Data Type is " & FriendlyDataType(p.DataType) & ", and MQTT payloads are often JSON or text — the FENREVEL MQTT Broker, for example, publishes JSON. A JSON or text payload can't be stored in a numeric tag, so it's rejected as Bad. If this topic publishes JSON/text, set this tag's Data Type to JSON or String (or use a payload path to the specific numeric field). If instead nothing is publishing, check the publisher and that the topic / payload path matches."
                                    Return "Driver """ & ifName & """ is connected to the broker, but no data has arrived for this tag — check that something is publishing this topic and that the topic / payload path matches."
                                End If
                                If String.Equals(src, "MTConnect", StringComparison.OrdinalIgnoreCase) Then
                                    'MTConnect Event and Condition data items are text.
                                    If isNumericType Then Return "Driver """ & ifName & """ is connected to the MTConnect agent, but this tag isn't getting a Good value. Its Data Type is " & FriendlyDataType(p.DataType) & ". MTConnect Events and Condition data items are TEXT (e.g. execution state, program name) — a numeric tag can't hold them. Point this tag at a numeric Sample data item, or set its Data Type to String. If the data item is right and still empty, check the agent URL and that the device / data-item names match."
                                    Return "Driver """ & ifName & """ is connected to the MTConnect agent, but no data has arrived for this tag — check the agent URL and that the device / data-item names match."
                                End If
                                If String.Equals(src, "BACnet", StringComparison.OrdinalIgnoreCase) Then
                                    ' The device instance is formatted with the invariant culture
                                    ' so the number reads the same on any server locale.
                                    Return "Driver """ & ifName & """ is running, but this tag has no Good value. Check that device " & p.BACnet_DeviceInstance.ToString(Globalization.CultureInfo.InvariantCulture) & " answers WhoIs (use the Object Instance browse button), that the Object Type, Object Instance and Property exist on the device, and that the tag's Data Type can hold the property — text properties such as Object Name or Description, and a whole array (Array Index -1), need a String tag."
                                End If
                                ' Any other driver that is connected gets the generic address
                                ' message, so every connected status returns a reason.
                                Return "Driver """ & ifName & """ is connected, but this tag is not receiving valid data — verify the tag's address/item is valid on the device."
                            ' For "na" only MTConnect tags get a message. Other sources fall
                            ' through to the checks below.
                            Case "na"
                                If String.Equals(src, "MTConnect", StringComparison.OrdinalIgnoreCase) Then
                                    If Not IsTextCapableType(p.DataType) Then Return "This MTConnect tag's Data Type is " & FriendlyDataType(p.DataType) & ". MTConnect Events and Condition data items are TEXT (e.g. execution state, program name) — a numeric tag can't hold them, so the value is rejected as Bad. Point this tag at a numeric Sample data item, or set its Data Type to String. If the data item is a Sample and still empty, confirm the agent URL is reachable (open the http(s):// address in a browser) and that the device / data-item names match."
                                    Return "No data has arrived for this MTConnect tag — confirm the agent URL is reachable (open the http(s):// address in a browser) and that the device / data-item names match."
                                End If
                        End Select
                    End If
                Catch
                End Try
            End If

            ' Calc tags are reached either directly or after a driver branch that did not return.
            ' They report their Bad source tags when the parameter can name them.
            If String.Equals(src, "Calc", StringComparison.OrdinalIgnoreCase) Then
                'A Bad calculation reports its Bad source tags.
                Dim sources As List(Of String) = p.GetBadCalcSourceTagNames()
                If sources IsNot Nothing AndAlso sources.Count > 0 Then
                    ' The wording changes with the count. One source is quoted alone; several are
                    ' listed comma-separated with their count.
                    If sources.Count = 1 Then Return "This calculation is Bad because its source tag """ & sources(0) & """ is Bad quality — fix that tag first."
                    Return "This calculation is Bad because " & sources.Count.ToString() & " of its source tags are Bad quality (" & String.Join(", ", sources) & ") — fix those tags first."
                End If
                Return "The calculation is not producing a valid value — check the formula and the tags it references (see Calculation Health on the tag)."
            End If

            ' A tag that was never stamped gets the "no value yet" reason. Any other Bad tag
            ' without a matching case gets "".
            If p.LastTimeStamp = DateTime.MinValue Then Return "No value has been received from the source yet."
            Return ""
        Catch
            ' Any exception yields "", so callers such as BadTags and TagValue never fail on
            ' building the reason.
            Return ""
        End Try
    End Function

    Private Shared Function FriendlyDriverType(t As String) As String
        ' Maps source tokens to display names for messages. Tokens not listed are shown unchanged.
        Select Case t
            Case "ABLogix" : Return "AB Logix"
            Case "ABSmart" : Return "AB Smart"
            Case "ABClassic" : Return "AB Classic"
            Case "OPCUA" : Return "OPC UA"
            Case "SparkplugB" : Return "Sparkplug B"
            Case "AWSIoTGateway" : Return "AWS IoT"
            Case "AzureIoT" : Return "Azure IoT"
            Case Else : Return t
        End Select
    End Function

    'Value kind for the GUI's editor: array / json / object / string / scalar.
    Private Shared Function ValueKind(dataTypeName As String) As String
        ' The order of the checks matters: "Array" is tested first, so "ArrayString" gives "array"
        ' rather than "string". JSON is tested before Object and String.
        Dim d = If(dataTypeName, "")
        If d.IndexOf("Array", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "array"
        If d.IndexOf("JSON", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "json"
        If d.IndexOf("Object", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "object"
        If d.IndexOf("String", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "string"
        Return "scalar"
    End Function

    'array / object -> JSON text, else a culture-invariant string.
    Private Shared Function SerializeTagValue(v As Object, kind As String) As String
        ' A Nothing value is sent as "".
        If v Is Nothing Then Return ""
        Try
            ' Array and object values become JSON text. If serialization throws, they fall back to
            ' the plain string form below.
            If kind = "array" OrElse kind = "object" Then Return Newtonsoft.Json.JsonConvert.SerializeObject(v)
        Catch
        End Try
        ' Scalars use the invariant culture, so 3.5 is sent as "3.5" on any server locale.
        Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
    End Function

#End Region

#Region " Message schema preview / library "

    ''' <summary>Data Test: the messages a schema would produce for the current values of
    ''' up to MaxSchemaPreviewTags tags. POST kafkaschemapreview</summary>
    <Route("kafkaschemapreview"), HttpPost>
    Public Function KafkaSchemaPreview(<FromBody> req As KafkaSchemaPreviewRequest) As IActionResult
        Try
            Dim requested As New List(Of String)
            ' The tags list is preferred. The single tag field is used only when the list yields
            ' no non-blank names.
            If req IsNot Nothing AndAlso req.tags IsNot Nothing Then
                For Each t In req.tags
                    If Not String.IsNullOrWhiteSpace(t) Then requested.Add(t)
                Next
            End If
            If requested.Count = 0 AndAlso req IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(req.tag) Then
                requested.Add(req.tag)
            End If
            ' A missing body also ends here, since requested stays empty, so the later uses of req
            ' always have a body.
            If requested.Count = 0 Then
                Return BadRequest(New With {.status = "Error", .message = "Missing 'tag'"})
            End If
            ' More than MaxSchemaPreviewTags tags is refused before any tag is read.
            If requested.Count > MaxSchemaPreviewTags Then
                Return BadRequest(New With {.status = "Error", .message = "A Data Test takes at most " & MaxSchemaPreviewTags.ToString() & " tags."})
            End If
            Dim tagNames As New List(Of String)
            Dim tagData As New List(Of ClassClientTagData)
            Dim firstParam As ClassParameter = Nothing
            For Each requestedName In requested
                Dim tagName As String = Nothing
                Dim param As ClassParameter = Nothing
                Dim data As ClassClientTagData = Nothing
                ' Each tag is read and permission-checked in turn. The first failure (403 or 404)
                ' aborts the whole preview.
                Dim failure = ReadPreviewTag(requestedName, tagName, param, data)
                If failure IsNot Nothing Then Return failure
                If firstParam Is Nothing Then firstParam = param
                tagNames.Add(tagName)
                tagData.Add(data)
            Next
            ' Batching defaults to on when more than one tag is given. A negative
            ' maxTagsPerMessage is clamped to 0.
            Dim options As New ClassDriverInterfaceRuntime.SchemaMessageOptions With {
                .Batched = If(req.batched.HasValue, req.batched.Value, tagNames.Count > 1),
                .MaxTagsPerMessage = Math.Max(0, req.maxTagsPerMessage),
                .Topic = If(req.topic, ""),
                .SchemaName = If(req.schemaName, ""),
                .DriverName = If(req.driverName, "")
            }
            Dim notes As New List(Of String)
            Dim errorText As String = ""
            Dim previews As List(Of ClassDriverInterfaceRuntime.SchemaMessage)
            ' The per-topic preview is used when publishTopic is present (even if empty) or
            ' topicPerTag is set. The Kafka flag is passed only on that path.
            If req.publishTopic IsNot Nothing OrElse req.topicPerTag Then
                previews = ClassDriverInterfaceRuntime.PreviewSchemaMessagesByTopic(req.schema, req.mappings, tagData, req.tagsToPublish, options,
                                                                                    req.publishTopic, req.topicPerTag, notes, errorText, IsKafkaDriverType(req.driverType))
            Else
                previews = ClassDriverInterfaceRuntime.PreviewSchemaMessages(req.schema, req.mappings, tagData, req.tagsToPublish, options, notes, errorText)
            End If
            ' A Nothing preview list means the schema could not be applied; errorText explains
            ' why, as a 400.
            If previews Is Nothing Then
                Return BadRequest(New With {.status = "Error", .message = errorText})
            End If
            Dim records As New List(Of Object)
            For Each msg In previews
                Dim msgTags As New List(Of String)
                ' TagIndexes refer to positions in the requested tag list, so each message is
                ' mapped back to tag names in request order.
                For Each idx In msg.TagIndexes
                    msgTags.Add(tagNames(idx))
                Next
                records.Add(New With {.record = msg.Json, .tags = msgTags, .topic = msg.Topic})
            Next
            ' The top-level record, tag, quality and timestamp describe previews(0) and the first
            ' requested tag. The full set of messages is in messages.
            Return New OkObjectResult(New With {
                .record = previews(0).Json,
                .tag = tagNames(0),
                .quality = firstParam.Quality,
                .timestamp = If(firstParam.LastTimeStamp = DateTime.MinValue, "", firstParam.LastTimeStamp.ToString("yyyy-MM-dd HH:mm:ss.fff")),
                .messages = records,
                .notes = notes})
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

    ''' <summary>The topic a publish would use for a tag. POST publishtopicpreview</summary>
    <Route("publishtopicpreview"), HttpPost>
    Public Function PublishTopicPreview(<FromBody> req As PublishTopicPreviewRequest) As IActionResult
        ' Declared outside the Try so it can be passed ByRef to PreviewPublishTopic and read back
        ' for the reply.
        Dim isPattern As Boolean
        Try
            If req Is Nothing Then
                Return BadRequest(New With {.status = "Error", .message = "Missing request"})
            End If
            Dim data As ClassClientTagData = Nothing
            ' The tag is optional. Without one the topic is previewed with no tag data.
            If If(req.tag, "").Trim() <> "" Then
                Dim tagName As String = Nothing
                Dim param As ClassParameter = Nothing
                Dim failure = ReadPreviewTag(req.tag, tagName, param, data)
                If failure IsNot Nothing Then Return failure
            End If
            Dim notVariables As New List(Of String)
            Dim problem As String = ""
            Dim hint As String = ""
            ' PreviewPublishTopic fills isPattern, notVariables, problem and hint through its
            ' ByRef arguments. The topic itself is its return value.
            Dim topic = ClassDriverInterfaceRuntime.PreviewPublishTopic(req.topic, data, req.tagsToPublish, req.driverName, req.schemaFormat,
                                                                       req.schema, req.mappings, isPattern, notVariables, problem,
                                                                       IsKafkaDriverType(req.driverType), hint)
            Return New OkObjectResult(New With {.isPattern = isPattern, .topic = topic, .notVariables = notVariables,
                                                .problem = problem, .hint = hint})
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

    'Reads a tag for a preview; returns an error result, or Nothing on success.
    Private Function ReadPreviewTag(name As String, ByRef tagName As String, ByRef parameter As ClassParameter,
                                    ByRef tagData As ClassClientTagData) As IActionResult
        ' The name is trimmed and a trailing ".Value" of any case is removed. For example,
        ' "Plant.Tank1.value" becomes "Plant.Tank1".
        tagName = name.Trim()
        If tagName.EndsWith(".Value", StringComparison.OrdinalIgnoreCase) Then
            tagName = tagName.Substring(0, tagName.Length - 6)
        End If
        ' Browse permission is checked on the bare tag name before anything is read.
        If Not FENREVELSecurity.Securities.CheckIfOKToBrowse(session.Username, session.CryptPassword, tagName, False) Then
            Return New ForbidResult()
        End If
        parameter = FENREVELTags.GetTag_Parameter_ByFullTagPath(tagName & ".Value", False, True)
        If parameter Is Nothing Then
            Return NotFound(New With {.status = "Error", .message = "Tag '" & tagName & "' was not found on this engine."})
        End If
        ' The snapshot carries the full ".Value" path, the current value, quality, timestamp and
        ' OPC quality as a Short. A Nothing return tells the caller the ByRef outputs are filled.
        tagData = New ClassClientTagData(tagName & ".Value", parameter.Value, parameter.Quality, parameter.LastTimeStamp, CShort(parameter.OPCQuality))
        Return Nothing
    End Function

    Private Shared Function IsKafkaDriverType(driverType As String) As Boolean
        ' The driver type is matched trimmed and case-insensitively against "Kafka".
        Return String.Equals(If(driverType, "").Trim(), "Kafka", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Structure, batching and save findings for a message schema.
    ''' POST messageschemacheck</summary>
    <Route("messageschemacheck"), HttpPost>
    Public Function MessageSchemaCheck(<FromBody> req As MessageSchemaCheckRequest) As IActionResult
        Try
            ' A blank schema is a 400. Missing mappings are analysed as "".
            If req Is Nothing OrElse String.IsNullOrWhiteSpace(req.schema) Then
                Return BadRequest(New With {.status = "Error", .message = "Missing 'schema'"})
            End If
            Dim analysis = MessageSchemaAnalysis.[Get](req.schema, If(req.mappings, ""))
            Dim findings As New List(Of Object)
            ' All three finding lists are flattened into one list, in the order structure,
            ' batched, save. Each entry is tagged with its kind.
            For Each f In analysis.StructureErrors
                findings.Add(New With {.field = f.Field, .message = f.Message, .kind = "structure"})
            Next
            For Each f In analysis.BatchedErrors
                findings.Add(New With {.field = f.Field, .message = f.Message, .kind = "batched"})
            Next
            For Each f In analysis.SaveErrors
                findings.Add(New With {.field = f.Field, .message = f.Message, .kind = "save"})
            Next
            Return New OkObjectResult(New With {.manyTags = analysis.HasTagCollections, .perGroup = analysis.OuterUsesGroup, .findings = findings})
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

    ''' <summary>The AVRO schema a Kafka or MQTT driver interface publishes with, and its
    ''' fingerprint. GET kafkaschema?driver=</summary>
    <Route("kafkaschema"), HttpGet>
    Public Function KafkaSchema(<FromQuery> driver As String) As IActionResult
        Try
            ' An empty session user name is refused with 401 before any driver lookup.
            If session.Username = "" Then
                Return New UnauthorizedResult()
            End If
            Dim driverName = If(driver, "").Trim()
            If driverName = "" Then
                Return BadRequest(New With {.status = "Error", .message = "Missing 'driver'"})
            End If
            Dim iface As ClassDriverInterface = Nothing
            ' The driver dictionary is locked while searching so the enumeration does not run
            ' alongside a change to the collection that also locks it.
            SyncLock DriverInterfaceManager.Instance.m_DriverInterfaces
                For Each kvp As KeyValuePair(Of String, IDriverInterface) In DriverInterfaceManager.Instance.m_DriverInterfaces
                    If String.Equals(kvp.Key, driverName, StringComparison.OrdinalIgnoreCase) Then
                        iface = TryCast(kvp.Value, ClassDriverInterface)
                        Exit For
                    End If
                Next
            End SyncLock
            If iface Is Nothing Then
                Return NotFound(New With {.status = "Error", .message = "Driver Interface '" & driverName & "' was not found on this engine."})
            End If
            ' Only MQTT and Kafka interfaces have an AVRO schema; any other type is a 400.
            Dim isMqtt = String.Equals(If(iface.DriverTypeAsString, ""), "MQTT", StringComparison.OrdinalIgnoreCase)
            If Not isMqtt AndAlso Not String.Equals(If(iface.DriverTypeAsString, ""), "Kafka", StringComparison.OrdinalIgnoreCase) Then
                Return BadRequest(New With {.status = "Error", .message = "Driver Interface '" & driverName & "' is not a Kafka or MQTT driver."})
            End If
            Dim outputFormat = iface.OutputFormat
            ' An MQTT interface saved with the Default format has no schema. This is answered with
            ' 200 and an explanatory message rather than an error.
            If isMqtt AndAlso outputFormat <> ClassFENREVELProperties.KafkaOutputFormats.ISA_y_95_x_Lite AndAlso
               outputFormat <> ClassFENREVELProperties.KafkaOutputFormats.Custom_x_AVRO_x_Schema Then
                Return New OkObjectResult(New With {.format = "Default", .fileName = "", .schema = "", .fingerprint = "",
                    .message = "This driver is saved with Output Format Default, which has no AVRO schema on an MQTT driver. Set Output Format to ISA-95 Lite or Custom AVRO Schema and apply the change."})
            End If
            Dim schema As String
            Dim formatName As String
            Dim fileName As String
            Dim whyNot As String = ""
            ' The schema source depends on the output format: the built-in ISA-95 text, the
            ' interface's custom schema, or the Default format's schema for this interface.
            Select Case outputFormat
                Case ClassFENREVELProperties.KafkaOutputFormats.ISA_y_95_x_Lite
                    schema = If(KafkaSchemaManager.Instance.ISA95SchemaRaw, "")
                    formatName = "ISA-95 Lite"
                    fileName = "isa-95-lite.avsc"
                Case ClassFENREVELProperties.KafkaOutputFormats.Custom_x_AVRO_x_Schema
                    schema = If(iface.AvroSchema, "")
                    formatName = "Custom AVRO Schema"
                    fileName = SafeSchemaFileName(driverName)
                Case Else
                    schema = If(iface.DefaultFormatAvroSchema(whyNot), "")
                    formatName = "Default"
                    ' A Default schema that differs from the built-in default text is named after
                    ' the driver. Otherwise the shared default file name is used.
                    If schema <> "" AndAlso schema <> If(KafkaSchemaManager.Instance.DefaultSchemaRaw, "") Then
                        fileName = SafeSchemaFileName(driverName)
                    Else
                        fileName = "default.avsc"
                    End If
            End Select
            ' An empty schema picks its message in this order: the Default format's stated reason,
            ' a missing custom schema, then a missing built-in schema.
            If String.IsNullOrWhiteSpace(schema) Then
                Dim msg As String
                If whyNot <> "" Then
                    msg = "The Default format cannot be given an AVRO schema for this driver: " & whyNot
                ElseIf outputFormat = ClassFENREVELProperties.KafkaOutputFormats.Custom_x_AVRO_x_Schema Then
                    msg = "No custom AVRO schema has been saved for this driver."
                Else
                    msg = "The built-in " & formatName & " schema is not available in this engine build."
                End If
                Return New OkObjectResult(New With {.format = formatName, .fileName = fileName, .schema = "", .fingerprint = "", .message = msg})
            End If
            Dim fingerprint = ""
            Dim note = ""
            Try
                ' A fingerprint failure is reported in the message while the schema text is still
                ' returned.
                fingerprint = ClassKafkaChannel_45.SchemaFingerprintHex(schema)
            Catch ex As Exception
                note = "The saved AVRO schema could not be fingerprinted: " & ex.Message
            End Try
            Return New OkObjectResult(New With {.format = formatName, .fileName = fileName, .schema = schema, .fingerprint = fingerprint, .message = note})
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

    'A file name from a driver name: letters, digits, '-' and '_' kept, anything else '_'.
    Private Shared Function SafeSchemaFileName(localName As String) As String
        ' Letters (any script), digits, '-' and '_' are kept and every other character becomes
        ' '_'. For example, "My Driver#1" gives "My_Driver_1.avsc".
        Dim sb As New Text.StringBuilder()
        For Each ch In localName
            If Char.IsLetterOrDigit(ch) OrElse ch = "-"c OrElse ch = "_"c Then
                sb.Append(ch)
            Else
                sb.Append("_"c)
            End If
        Next
        Dim baseName = sb.ToString().Trim("_"c)
        ' A name that is empty after trimming underscores, such as "#", falls back to
        ' "schema.avsc".
        If baseName = "" Then baseName = "schema"
        Return baseName & ".avsc"
    End Function

    ''' <summary>The message schema library. GET messageschemas</summary>
    <Route("messageschemas"), HttpGet>
    Public Function MessageSchemas() As IActionResult
        Try
            ' An empty session user name gets 401. Listing needs no further permission.
            If session.Username = "" Then
                Return New UnauthorizedResult()
            End If
            Dim entries As New List(Of Object)
            For Each entry In MessageSchemaLibrary.List()
                ' A Modified of DateTime.MinValue is sent as "". Any load error for an entry
                ' travels in its error field rather than failing the list.
                entries.Add(New With {.name = entry.Name, .builtIn = entry.BuiltIn, .recordName = entry.RecordName,
                                      .fieldCount = entry.FieldCount, .manyTags = entry.ManyTags,
                                      .modified = If(entry.Modified = DateTime.MinValue, "", entry.Modified.ToString("yyyy-MM-ddTHH:mm:ssZ")),
                                      .[error] = entry.ErrorText})
            Next
            Return New OkObjectResult(New With {.folder = MessageSchemaLibrary.Folder(), .schemas = entries})
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

    ''' <summary>One schema of the library. GET messageschema?name=</summary>
    <Route("messageschema"), HttpGet>
    Public Function MessageSchemaGet(<FromQuery> name As String) As IActionResult
        Try
            If session.Username = "" Then
                Return New UnauthorizedResult()
            End If
            If String.IsNullOrWhiteSpace(name) Then
                Return BadRequest(New With {.status = "Error", .message = "Missing 'name'"})
            End If
            ' A name not in the library is a 404, with the trimmed name quoted in the message.
            Dim entry = MessageSchemaLibrary.GetEntry(name)
            If entry Is Nothing Then
                Return NotFound(New With {.status = "Error", .message = "Schema '" & name.Trim() & "' is not in the library."})
            End If
            Return New OkObjectResult(New With {.name = entry.Name, .builtIn = entry.BuiltIn, .schema = entry.Schema,
                                                .mappings = entry.Mappings, .[error] = entry.ErrorText})
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

    ''' <summary>Saves a schema to the library. POST messageschema</summary>
    <Route("messageschema"), HttpPost>
    Public Function MessageSchemaSave(<FromBody> req As MessageSchemaSaveRequest) As IActionResult
        Try
            If session.Username = "" Then
                Return New UnauthorizedResult()
            End If
            Dim reason As String = ""
            ' Saving needs the SetOptions right. The reason text from the check is not returned,
            ' just 403.
            If Not FENREVELUsers.ValidUserID(session.Username, session.CryptPassword, "SetOptions", reason, True) Then
                Return New ForbidResult()
            End If
            If req Is Nothing Then
                Return BadRequest(New With {.status = "Error", .message = "Missing request body"})
            End If
            Dim err As String = ""
            ' originalName is passed along with the new name, and the library's error text becomes
            ' the 400 message on failure.
            If Not MessageSchemaLibrary.Save(req.name, req.schema, req.mappings, req.originalName, err) Then
                Return BadRequest(New With {.status = "Error", .message = err})
            End If
            ' The reply echoes the trimmed name the schema was saved under.
            Return New OkObjectResult(New With {.status = "OK", .name = If(req.name, "").Trim()})
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

    ''' <summary>Deletes a schema from the library. DELETE messageschema?name=</summary>
    <Route("messageschema"), HttpDelete>
    Public Function MessageSchemaDelete(<FromQuery> name As String) As IActionResult
        Try
            If session.Username = "" Then
                Return New UnauthorizedResult()
            End If
            Dim reason As String = ""
            ' Deleting needs the same SetOptions right as saving.
            If Not FENREVELUsers.ValidUserID(session.Username, session.CryptPassword, "SetOptions", reason, True) Then
                Return New ForbidResult()
            End If
            Dim err As String = ""
            If Not MessageSchemaLibrary.Delete(name, err) Then
                Return BadRequest(New With {.status = "Error", .message = err})
            End If
            Return New OkObjectResult(New With {.status = "OK"})
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

    ''' <summary>The functions available in calculations. GET calcfunctions</summary>
    <Route("calcfunctions"), HttpGet>
    Public Function CalcFunctions() As IActionResult
        Try
            If session.Username = "" Then
                Return New UnauthorizedResult()
            End If
            ' A new parser instance is created on each call, and a Nothing function list is
            ' returned as empty.
            Dim parser As New Bestcode.MathParser.MathParser()
            Dim funcs As String() = parser.GetFunctions()
            If funcs Is Nothing Then
                funcs = Array.Empty(Of String)()
            End If
            Return New OkObjectResult(New With {.functions = funcs})
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

#End Region

#Region " Config file browsing / read / write (dialog file pickers) "

    ''' <summary>Lists the server's directories and files for the web file picker. At the
    ''' root (dir empty) it offers the drives (or "/" on Linux), otherwise the subdirectories
    ''' of dir and its files matching ext ("" or "*" = all files).
    ''' GET filebrowse?dir=…&amp;ext=…</summary>
    <Route("filebrowse"), HttpGet>
    Public Function FileBrowse(<FromQuery> Optional dir As String = "",
                               <FromQuery> Optional ext As String = "") As IActionResult
        Try
            Dim reason As String = ""
            ' Browsing needs the BrowseFiles right; without it the request gets 403.
            If Not FENREVELUsers.ValidUserID(session.Username, session.CryptPassword,
                "BrowseFiles", reason, True) Then
                Return New ForbidResult()
            End If

            Dim sep As String = IO.Path.DirectorySeparatorChar.ToString()
            ' An empty dir is the root. On Windows it lists the ready drives; elsewhere it lists
            ' "/". The empty parent tells the client there is nothing above.
            If String.IsNullOrEmpty(dir) Then
                Dim rootDrives As New List(Of Object)
                If FENREVELSystem.WinOS Then
                    For Each drv In IO.DriveInfo.GetDrives()
                        Try
                            If drv.IsReady Then rootDrives.Add(New With {.name = drv.Name, .path = drv.RootDirectory.FullName})
                        Catch
                        End Try
                    Next
                Else
                    rootDrives.Add(New With {.name = "/", .path = "/"})
                End If
                Return New OkObjectResult(New With {.sep = sep, .parent = "", .dirs = rootDrives, .files = Array.Empty(Of Object)()})
            End If

            ' A directory that does not exist is a 404.
            If Not IO.Directory.Exists(dir) Then Return StatusCode(404, New With {.status = "Error", .message = "Directory not found"})

            Dim dirs As New List(Of Object)
            Try
                ' Entries that cannot be read are skipped one by one. If the whole listing throws,
                ' the result is simply an empty list.
                For Each d In IO.Directory.GetDirectories(dir)
                    Try
                        dirs.Add(New With {.name = New IO.DirectoryInfo(d).Name, .path = d})
                    Catch
                    End Try
                Next
            Catch
            End Try

            Dim files As New List(Of Object)
            ' The extension is appended to "*". For example, ".csv" gives "*.csv", while "csv"
            ' without a dot gives "*csv", which also matches names such as "mycsv".
            Dim pattern As String = If(String.IsNullOrEmpty(ext) OrElse ext = "*", "*", "*" & ext)
            Try
                For Each f In IO.Directory.GetFiles(dir, pattern)
                    Try
                        Dim fi = New IO.FileInfo(f)
                        files.Add(New With {.name = fi.Name, .path = f, .size = fi.Length, .modified = fi.LastWriteTime.ToString("yyyy-MM-dd HH:mm")})
                    Catch
                    End Try
                Next
            Catch
            End Try

            Dim parent As String = ""
            Try
                ' A drive root has no parent, which leaves parent as "".
                Dim p = IO.Directory.GetParent(dir)
                If p IsNot Nothing Then parent = p.FullName
            Catch
            End Try

            Return New OkObjectResult(New With {.sep = sep, .parent = parent, .dirs = dirs, .files = files})
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

    ''' <summary>Read a server-side file as text for view/edit in the web file picker.
    ''' GET serverfile?path=…</summary>
    <Route("serverfile"), HttpGet>
    Public Function ReadServerFile(<FromQuery> Optional path As String = "") As IActionResult
        Try
            Dim reason As String = ""
            ' Reading a file needs the same BrowseFiles right as listing.
            If Not FENREVELUsers.ValidUserID(session.Username, session.CryptPassword,
                "BrowseFiles", reason, True) Then
                Return New ForbidResult()
            End If

            ' A blank or non-existent path gives 404. The whole file is read into one string.
            If String.IsNullOrWhiteSpace(path) OrElse Not IO.File.Exists(path) Then Return StatusCode(404, New With {.status = "Error", .message = "File not found"})
            HttpContext.Response.ContentType = "text/plain"
            Return New ObjectResult(IO.File.ReadAllText(path))
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

    ''' <summary>Save a server-side file; the request body is the text. POST serverfile?path=…</summary>
    <Route("serverfile"), HttpPost>
    Public Function WriteServerFile(<FromQuery> Optional path As String = "") As IActionResult
        Try
            Dim reason As String = ""
            ' Writing uses the same BrowseFiles right check as reading.
            If Not FENREVELUsers.ValidUserID(session.Username, session.CryptPassword,
                "BrowseFiles", reason, True) Then
                Return New ForbidResult()
            End If

            ' A blank path is a 400 before the body is read.
            If String.IsNullOrWhiteSpace(path) Then Return StatusCode(400, New With {.status = "Error", .message = "No path specified"})
            Dim text As String
            Using sr = New IO.StreamReader(Request.Body)
                text = sr.ReadToEnd()
            End Using
            ' The body text is written to the path, creating the file or replacing its contents.
            IO.File.WriteAllText(path, text)
            Return New OkObjectResult(New With {.status = "OK", .path = path})
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

    ''' <summary>The tag CSV columns. GET csvcolumns</summary>
    <Route("csvcolumns"), HttpGet>
    Public Function CsvColumns() As IActionResult
        Try
            ' Element 0 is the comma-joined column names and element 1 the array of folders.
            ' Either part may be missing.
            Dim header = FENREVELTags.CSVHeaderString(False)
            Dim headerLine As String = If(header IsNot Nothing AndAlso header.Length > 0, Convert.ToString(header(0)), "")
            Dim folders As String() = If(header IsNot Nothing AndAlso header.Length > 1, CType(header(1), String()), New String() {})
            Dim columnNames = headerLine.Split(","c)
            Dim columns As New List(Of Object)
            ' The folder array decides how many columns there are. A column without a name falls
            ' back to its folder, so names "A,B" with three folders give A, B and the third
            ' folder.
            For i = 0 To folders.Length - 1
                Dim colName = If(i < columnNames.Length, columnNames(i), folders(i))
                columns.Add(New With {.name = colName, .folder = folders(i)})
            Next
            Return New OkObjectResult(New With {.columns = columns})
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

    'The file extension of a configuration type ("" when unknown).
    Private Shared Function ConfigFileExt(configType As String) As String
        ' The type is lower-cased and spaces are removed. For example, "Data Log" becomes
        ' "datalog" and maps to ".datalog". Unknown types give "", which lists every file.
        Dim key = If(configType, "").ToLower().Replace(" ", "")
        Select Case key
            Case "tags", "tag" : Return ".tags"
            Case "datalog", "datalogging" : Return ".datalog"
            Case "alarmlog", "alarmlogging" : Return ".alarmlog"
            Case "alarmnotification" : Return ".alarmnotification"
            Case "recipe", "recipes" : Return ".recipes"
            Case "dataroute" : Return ".dataroute"
            Case "report", "reports" : Return ".reports"
            Case "security", "users" : Return ".security"
            Case "aeopcservers", "alarmandeventopcservers" : Return ".aeopcservers"
            Case "udpbroadcast" : Return ".udpbroadcast"
            Case "udpreceive" : Return ".udpreceive"
            Case "ldc" : Return ".remotescadahosting"
        End Select
        Return ""
    End Function

    ''' <summary>List the config files in the config-files directory, filtered by
    ''' configuration type, newest first. GET configfiles?type=</summary>
    <Route("configfiles"), HttpGet>
    Public Function ConfigFilesList(<FromQuery> Optional type As String = "") As IActionResult
        Try
            Dim dir = FENREVELSystem.configFilesDir
            Dim ext = ConfigFileExt(type)
            Dim files As New List(Of IO.FileInfo)
            If Not String.IsNullOrEmpty(dir) AndAlso IO.Directory.Exists(dir) Then
                ' Only the top level of the directory is listed. Names are lower-cased before
                ' matching, so the extension match ignores case.
                For Each f In IO.Directory.GetFiles(dir)
                    Dim nm = IO.Path.GetFileName(f).ToLower()
                    ' Backup copies whose names end in "_backup" are always left out.
                    If nm.EndsWith("_backup") Then Continue For
                    If String.IsNullOrEmpty(ext) OrElse nm.EndsWith(ext) Then files.Add(New IO.FileInfo(f))
                Next
            End If
            ' Sorted by last write time, newest first.
            files.Sort(Function(a, b) b.LastWriteTime.CompareTo(a.LastWriteTime))
            Dim rows As New List(Of Object)
            For Each fi In files
                rows.Add(New With {.name = fi.Name, .path = fi.FullName, .size = fi.Length, .modified = fi.LastWriteTime.ToString("yyyy-MM-dd HH:mm")})
            Next
            Return New OkObjectResult(New With {.files = rows, .dir = dir})
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

#End Region

#Region " CSV data-log export / import (native; text over REST) "

    'Splits CSV text into lines, keeping cell values raw; trailing blank lines drop.
    Private Shared Function SplitCsvLines(text As String) As String()
        If String.IsNullOrEmpty(text) Then Return Array.Empty(Of String)()
        ' CRLF is matched before lone LF or CR. Blank lines inside the text are kept; only
        ' trailing blank lines are removed below. For example, "a\r\n\r\nb\r\n" gives
        ' ["a","","b"].
        Dim a = New List(Of String)(text.Split(New String() {vbCrLf, vbLf, vbCr}, StringSplitOptions.None))
        'a trailing newline must not round-trip into a phantom blank config line
        Do While a.Count > 0 AndAlso a(a.Count - 1).Length = 0
            a.RemoveAt(a.Count - 1)
        Loop
        Return a.ToArray()
    End Function

    ''' <summary>Native data-log export: the main CSV plus each database's field sheet.
    ''' GET csvdatalog</summary>
    <Route("csvdatalog"), HttpGet>
    Public Function CsvDataLogExport() As IActionResult
        Try
            ' A reply that is not the expected export object is a 500. A non-empty ErrorString is
            ' a 400 with that text.
            Dim res = TryCast(FENREVELDataLog.SecureGetCSVDBStringsWithFields(session.Username, session.CryptPassword, False, True), BrilaRel.CSV_DB_With_Fields_Export)
            If res Is Nothing Then Return StatusCode(500, New With {.status = "Error", .message = "Unexpected export response"})
            If Not String.IsNullOrEmpty(res.ErrorString) Then Return StatusCode(400, New With {.status = "Error", .message = res.ErrorString})
            Dim mainLines As New List(Of String)
            ' The header comes from FENREVELDataLog, not from the reply. A "Success" marker in the
            ' reply's first row is skipped so it never appears as data.
            mainLines.Add(FENREVELDataLog.CSVDBHeaderString())
            If res.CSVDBStrings IsNot Nothing Then
                For i = 0 To res.CSVDBStrings.Length - 1
                    If i = 0 AndAlso res.CSVDBStrings(i) = "Success" Then Continue For
                    mainLines.Add(res.CSVDBStrings(i))
                Next
            End If
            Dim main = String.Join(vbCrLf, mainLines)
            Dim fields As New Dictionary(Of String, String)
            If res.CSVDBFields IsNot Nothing Then
                For Each f In res.CSVDBFields
                    ' Field sheets are keyed by database name. Entries without a name are dropped,
                    ' and a repeated name keeps the last sheet.
                    If f Is Nothing OrElse String.IsNullOrEmpty(f.DBName) Then Continue For
                    fields(f.DBName) = If(f.CSVStrings IsNot Nothing, String.Join(vbCrLf, f.CSVStrings), "")
                Next
            End If
            ' The delimiter is sent along so the client can split the cells the same way the
            ' engine joined them.
            Return New OkObjectResult(New With {.mainCsv = main, .fields = fields, .delimiter = ModuleCommon.CSVDelimiter})
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

    ''' <summary>Native data-log import. Body: { mainCsv, fields: { dbName: csvText, … } }.
    ''' POST csvdatalog</summary>
    <Route("csvdatalog"), HttpPost>
    Public Function CsvDataLogImport(<FromBody> req As CsvDataLogRequest) As IActionResult
        Try
            ' The main CSV is required. The field sheets are optional.
            If req Is Nothing OrElse String.IsNullOrEmpty(req.mainCsv) Then Return BadRequest(New With {.status = "Error", .message = "Missing 'mainCsv'"})
            Dim imp As New BrilaRel.CSV_DB_With_Fields
            imp.Version = 1
            imp.UserName = session.Username
            imp.EncryptedPassword = session.CryptPassword
            ' The import object carries version 1 and the session's credentials. Every sheet goes
            ' through SplitCsvLines, so a trailing newline adds no empty row.
            imp.CSVDBStrings = SplitCsvLines(req.mainCsv)
            Dim fl As New List(Of BrilaRel.CSV_DB_Fields)
            If req.fields IsNot Nothing Then
                For Each kvp In req.fields
                    ' A sheet with an empty database name is skipped.
                    If String.IsNullOrEmpty(kvp.Key) Then Continue For
                    fl.Add(New BrilaRel.CSV_DB_Fields With {.DBName = kvp.Key, .CSVStrings = SplitCsvLines(kvp.Value)})
                Next
            End If
            imp.CSVDBFields = fl.ToArray()
            Dim r = FENREVELDataLog.SecureCSVImportDBsWithFields(session.Username, session.CryptPassword, Nothing, False, imp, True)
            If r Is Nothing OrElse r.Length = 0 Then Return StatusCode(500, New With {.status = "Error", .message = "No response from engine"})
            ' The engine's optional message in element 1 is passed back on success and on failure.
            If CStr(r(0)) = "Success" Then Return New OkObjectResult(New With {.status = "Success", .message = If(r.Length > 1, CStr(r(1)), "")})
            Return StatusCode(400, New With {.status = "Error", .message = If(r.Length > 1, CStr(r(1)), "Import failed")})
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

#End Region

#Region " CSV recipe set export / import (native; text over REST) "

    ''' <summary>Native recipe export: the main CSV plus each recipe's field sheet.
    ''' GET csvrecipes</summary>
    <Route("csvrecipes"), HttpGet>
    Public Function CsvRecipesExport() As IActionResult
        Try
            ' The same export shape as the data-log export, using the recipe API and the recipe
            ' header line.
            Dim res = TryCast(FENREVELRecipes.SecureGetCSVRecipeStringsWithFields(session.Username, session.CryptPassword, False, True), BrilaRel.CSV_DB_With_Fields_Export)
            If res Is Nothing Then Return StatusCode(500, New With {.status = "Error", .message = "Unexpected export response"})
            If Not String.IsNullOrEmpty(res.ErrorString) Then Return StatusCode(400, New With {.status = "Error", .message = res.ErrorString})
            Dim mainLines As New List(Of String)
            mainLines.Add(FENREVELRecipes.CSVRecipeHeaderString())
            If res.CSVDBStrings IsNot Nothing Then
                For i = 0 To res.CSVDBStrings.Length - 1
                    ' A "Success" marker in the first row is dropped before the rows are joined
                    ' with CRLF.
                    If i = 0 AndAlso res.CSVDBStrings(i) = "Success" Then Continue For
                    mainLines.Add(res.CSVDBStrings(i))
                Next
            End If
            Dim main = String.Join(vbCrLf, mainLines)
            Dim fields As New Dictionary(Of String, String)
            If res.CSVDBFields IsNot Nothing Then
                For Each f In res.CSVDBFields
                    If f Is Nothing OrElse String.IsNullOrEmpty(f.DBName) Then Continue For
                    fields(f.DBName) = If(f.CSVStrings IsNot Nothing, String.Join(vbCrLf, f.CSVStrings), "")
                Next
            End If
            Return New OkObjectResult(New With {.mainCsv = main, .fields = fields, .delimiter = ModuleCommon.CSVDelimiter})
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

    ''' <summary>Native recipe import. Body: { mainCsv, fields: { dbName: csvText, … } }.
    ''' POST csvrecipes</summary>
    <Route("csvrecipes"), HttpPost>
    Public Function CsvRecipesImport(<FromBody> req As CsvDataLogRequest) As IActionResult
        Try
            ' Recipes reuse the data-log request shape; the field-sheet keys name the recipes.
            If req Is Nothing OrElse String.IsNullOrEmpty(req.mainCsv) Then Return BadRequest(New With {.status = "Error", .message = "Missing 'mainCsv'"})
            Dim imp As New BrilaRel.CSV_DB_With_Fields
            imp.Version = 1
            imp.UserName = session.Username
            imp.EncryptedPassword = session.CryptPassword
            imp.CSVDBStrings = SplitCsvLines(req.mainCsv)
            Dim fl As New List(Of BrilaRel.CSV_DB_Fields)
            If req.fields IsNot Nothing Then
                For Each kvp In req.fields
                    If String.IsNullOrEmpty(kvp.Key) Then Continue For
                    fl.Add(New BrilaRel.CSV_DB_Fields With {.DBName = kvp.Key, .CSVStrings = SplitCsvLines(kvp.Value)})
                Next
            End If
            imp.CSVDBFields = fl.ToArray()
            ' A first reply element of "Success" is 200, anything else 400, with element 1 as the
            ' message when present.
            Dim r = FENREVELRecipes.SecureCSVImportRecipesWithFields(session.Username, session.CryptPassword, Nothing, False, imp, True)
            If r Is Nothing OrElse r.Length = 0 Then Return StatusCode(500, New With {.status = "Error", .message = "No response from engine"})
            If CStr(r(0)) = "Success" Then Return New OkObjectResult(New With {.status = "Success", .message = If(r.Length > 1, CStr(r(1)), "")})
            Return StatusCode(400, New With {.status = "Error", .message = If(r.Length > 1, CStr(r(1)), "Import failed")})
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

#End Region

#Region " CsvDataRoute set export / import (native; text over REST, like recipes) "

    ''' <summary>Native data route export: the main CSV plus each route's field sheet.
    ''' GET csvdataroute</summary>
    <Route("csvdataroute"), HttpGet>
    Public Function CsvDataRouteExport() As IActionResult
        Try
            ' The same export shape again, for data routes, with the header line from
            ' FENREVELDataRoute.
            Dim res = TryCast(FENREVELDataRoute.SecureGetCSVDataRouteStringsWithFields(session.Username, session.CryptPassword, False, True), BrilaRel.CSV_DB_With_Fields_Export)
            If res Is Nothing Then Return StatusCode(500, New With {.status = "Error", .message = "Unexpected export response"})
            If Not String.IsNullOrEmpty(res.ErrorString) Then Return StatusCode(400, New With {.status = "Error", .message = res.ErrorString})
            Dim mainLines As New List(Of String)
            mainLines.Add(FENREVELDataRoute.CSVDataRouteHeaderString())
            If res.CSVDBStrings IsNot Nothing Then
                For i = 0 To res.CSVDBStrings.Length - 1
                    ' A leading "Success" marker is skipped here as in the other exports.
                    If i = 0 AndAlso res.CSVDBStrings(i) = "Success" Then Continue For
                    mainLines.Add(res.CSVDBStrings(i))
                Next
            End If
            Dim main = String.Join(vbCrLf, mainLines)
            Dim fields As New Dictionary(Of String, String)
            If res.CSVDBFields IsNot Nothing Then
                For Each f In res.CSVDBFields
                    If f Is Nothing OrElse String.IsNullOrEmpty(f.DBName) Then Continue For
                    fields(f.DBName) = If(f.CSVStrings IsNot Nothing, String.Join(vbCrLf, f.CSVStrings), "")
                Next
            End If
            Return New OkObjectResult(New With {.mainCsv = main, .fields = fields, .delimiter = ModuleCommon.CSVDelimiter})
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

    ''' <summary>Native data route import. Body: { mainCsv, fields: { dbName: csvText, … } }.
    ''' POST csvdataroute</summary>
    <Route("csvdataroute"), HttpPost>
    Public Function CsvDataRouteImport(<FromBody> req As CsvDataLogRequest) As IActionResult
        Try
            ' Data routes also reuse the data-log request shape, with one field sheet per route.
            If req Is Nothing OrElse String.IsNullOrEmpty(req.mainCsv) Then Return BadRequest(New With {.status = "Error", .message = "Missing 'mainCsv'"})
            Dim imp As New BrilaRel.CSV_DB_With_Fields
            imp.Version = 1
            imp.UserName = session.Username
            imp.EncryptedPassword = session.CryptPassword
            imp.CSVDBStrings = SplitCsvLines(req.mainCsv)
            Dim fl As New List(Of BrilaRel.CSV_DB_Fields)
            If req.fields IsNot Nothing Then
                For Each kvp In req.fields
                    If String.IsNullOrEmpty(kvp.Key) Then Continue For
                    fl.Add(New BrilaRel.CSV_DB_Fields With {.DBName = kvp.Key, .CSVStrings = SplitCsvLines(kvp.Value)})
                Next
            End If
            imp.CSVDBFields = fl.ToArray()
            ' The reply is read the same way as the other CSV imports.
            Dim r = FENREVELDataRoute.SecureCSVImportDataRoutesWithFields(session.Username, session.CryptPassword, Nothing, False, imp, True)
            If r Is Nothing OrElse r.Length = 0 Then Return StatusCode(500, New With {.status = "Error", .message = "No response from engine"})
            If CStr(r(0)) = "Success" Then Return New OkObjectResult(New With {.status = "Success", .message = If(r.Length > 1, CStr(r(1)), "")})
            Return StatusCode(400, New With {.status = "Error", .message = If(r.Length > 1, CStr(r(1)), "Import failed")})
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

#End Region

#Region " CSV options export / import (native; text over REST, like recipes) "

    ''' <summary>Native Options export: header row + value row as plain CSV text.
    ''' GET csvoptions</summary>
    <Route("csvoptions"), HttpGet>
    Public Function CsvOptionsExport() As IActionResult
        Try
            ' The reply must hold at least a marker, a header row and a values row. Because the
            ' length test comes first, a failure reply with fewer than three elements is reported
            ' as 500.
            Dim res = FENREVELOptions.SecureCSVExportOptions(session.Username, session.CryptPassword, 2)
            If res Is Nothing OrElse res.Length < 3 Then Return StatusCode(500, New With {.status = "Error", .message = "Unexpected export response"})
            If CStr(res(0)) <> "Success" Then Return StatusCode(400, New With {.status = "Error", .message = If(res.Length > 1, TryCast(res(1), String), "Export failed")})
            Dim headerRow = TryCast(res(1), String)
            Dim valuesRow = TryCast(res(2), String)
            ' The export is sent as plain text with CRLF between the header and values rows, not
            ' as JSON.
            Dim csv = headerRow & vbCrLf & valuesRow
            Return Content(csv, "text/plain")
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

    ''' <summary>Native Options import. Raw CSV (2 rows: header + values) in the request body.
    ''' POST csvoptions</summary>
    <Route("csvoptions"), HttpPost>
    Public Function CsvOptionsImport() As IActionResult
        Try
            Dim body As String
            Using reader As New IO.StreamReader(Request.Body)
                body = reader.ReadToEnd()
            End Using
            ' Trailing blank lines are removed first, so "header\r\nvalues\r\n" counts as exactly
            ' two rows. Any other count is a 400.
            Dim lines = SplitCsvLines(body)
            If lines Is Nothing OrElse lines.Length <> 2 Then Return StatusCode(400, New With {.status = "Error", .message = "Options CSV must have exactly 2 rows: a header row and a values row."})

            Dim r = FENREVELOptions.SecureCSVImportOptions(session.Username, session.CryptPassword, lines)
            If r Is Nothing OrElse r.Length = 0 Then Return StatusCode(500, New With {.status = "Error", .message = "No response from engine"})
            If CStr(r(0)) = "Success" Then Return New OkObjectResult(New With {.status = "Success", .message = If(r.Length > 1, CStr(r(1)), "Options imported.")})
            Return StatusCode(400, New With {.status = "Error", .message = If(r.Length > 1, CStr(r(1)), "Import failed")})
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

#End Region

#Region " CSV USERS export/import (one row per user account, full-key replace) "

    ''' <summary>GET csvusers — a header row and one row per user account.</summary>
    <Route("csvusers"), HttpGet>
    Public Function CsvUsersExport() As IActionResult
        Try
            Dim res = FENREVELUsers.SecureGetCSVUserStrings(session.Username, session.CryptPassword)
            ' The header is built here with the configured delimiter, not taken from the engine.
            Dim header As String = String.Join(ModuleCommon.CSVDelimiter,
                New String() {"UserName", "Password", "Security Group", "Field 1", "Field 2", "Field 3", "Field 4", "Last Column"})
            ' A failed or empty reply still returns 200 with only the header row.
            If res Is Nothing OrElse res.Length = 0 OrElse CStr(res(0)) <> "Success" Then
                Return Content(header, "text/plain")
            End If
            Dim csv As New Text.StringBuilder()
            csv.Append(header)
            ' Rows start at index 1, skipping the "Success" marker, and each is preceded by CRLF.
            For i = 1 To res.Length - 1
                csv.Append(vbCrLf)
                csv.Append(res(i))
            Next
            Return Content(csv.ToString(), "text/plain")
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

    ''' <summary>POST csvusers — every user in the CSV is added or redefined.</summary>
    <Route("csvusers"), HttpPost>
    Public Function CsvUsersImport() As IActionResult
        Try
            Dim body As String
            Using reader As New IO.StreamReader(Request.Body)
                body = reader.ReadToEnd()
            End Using
            Dim lines = SplitCsvLines(body)
            ' At least a header and one user row are needed after trailing blank lines are
            ' removed.
            If lines Is Nothing OrElse lines.Length < 2 Then Return StatusCode(400, New With {.status = "Error", .message = "Users CSV must have a header row and at least one user row."})

            ' The engine receives every line, header included. The reply is read the same way as
            ' the other CSV imports.
            Dim r = FENREVELUsers.SecureCSVImportUsers(session.Username, session.CryptPassword, lines)
            If r Is Nothing OrElse r.Length = 0 Then Return StatusCode(500, New With {.status = "Error", .message = "No response from engine"})
            If CStr(r(0)) = "Success" Then Return New OkObjectResult(New With {.status = "Success", .message = If(r.Length > 1, CStr(r(1)), "Users imported.")})
            Return StatusCode(400, New With {.status = "Error", .message = If(r.Length > 1, CStr(r(1)), "Import failed")})
        Catch ex As Exception
            Return StatusCode(500, New With {.status = "Error", .message = ex.Message})
        End Try
    End Function

#End Region

#Region " AB tag validation (streamed) "

    ''' <summary>Reads each AB tag of a driver (or each listed address) from the controller and
    ''' streams one NDJSON line per tag: start, one result per tag, done.
    ''' GET findbadtags?ip=&amp;backplane=&amp;slot=&amp;model=&amp;addresses=&amp;driver=</summary>
    <Route("findbadtags"), HttpGet>
    Public Async Function FindBadTags(<FromQuery> ip As String,
                                      <FromQuery> Optional backplane As Integer = 1,
                                      <FromQuery> Optional slot As Integer = 0,
                                      <FromQuery> Optional model As String = "ControlLogix",
                                      <FromQuery> Optional addresses As String = "",
                                      <FromQuery> Optional driver As String = "") As Task
        ' The method writes straight to the response as NDJSON. Every line is a JSON object
        ' followed by LF and is flushed at once, so the client sees progress tag by tag.
        Dim host = If(ip, "").Trim()
        Response.ContentType = "application/x-ndjson"
        Dim aborted = HttpContext.RequestAborted
        Dim writeLine As Func(Of Object, Task) = Async Function(o As Object)
                                                     Dim bytes = Text.Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(o) & vbLf)
                                                     Await Response.Body.WriteAsync(bytes, 0, bytes.Length)
                                                     Await Response.Body.FlushAsync()
                                                 End Function
        ' A missing IP is reported as a single error line. The HTTP status is still 200, since the
        ' stream has already been started.
        If host = "" Then
            Await writeLine(New With {.type = "error", .message = "ip is required"})
            Return
        End If

        Dim targets As New List(Of Tuple(Of String, String, String))
        Dim driverName = If(driver, "").Trim()
        ' In driver mode the targets are tags with an ABLogix or ABSmart source on this interface
        ' that have a non-blank address. Each target holds the ".Value" path, the address and the
        ' configured data type.
        If driverName <> "" Then
            Dim tagNames = FENREVELTags.SecureGetTagNames(session.Username, session.CryptPassword, "", True, False, True)
            If tagNames IsNot Nothing Then
                For Each tagName In tagNames
                    If Not String.IsNullOrEmpty(tagName) Then
                        Try
                            Dim p = FENREVELTags.GetTag_Parameter_ByFullTagPath(tagName & ".Value", False, True)
                            If p Is Nothing Then Continue For
                            Dim src = p.ParameterSource.ToString()
                            If Not String.Equals(src, "ABLogix", StringComparison.OrdinalIgnoreCase) AndAlso
                               Not String.Equals(src, "ABSmart", StringComparison.OrdinalIgnoreCase) Then Continue For
                            If Not String.Equals(If(p.DriverInterface, "").Trim(), driverName, StringComparison.OrdinalIgnoreCase) Then Continue For
                            Dim address = If(p.ABLogixAddress, "").Trim()
                            If address <> "" Then
                                targets.Add(Tuple.Create(tagName & ".Value", address, p.ABLogixDataType.ToString()))
                            End If
                        Catch
                        End Try
                    End If
                Next
            End If
        Else
            ' Without a driver, the comma-separated addresses are used as both name and address.
            ' Their configured type is "", so no type check is made.
            For Each part In If(addresses, "").Split(","c)
                Dim address = part.Trim()
                If address <> "" Then targets.Add(Tuple.Create(address, address, ""))
            Next
        End If

        ' The start line reports the target count before anything is read. With no targets a done
        ' line follows at once.
        Await writeLine(New With {.type = "start", .total = targets.Count, .ip = host})
        If targets.Count = 0 Then
            Await writeLine(New With {.type = "done", .tested = 0, .good = 0, .mismatches = 0, .aborted = False})
            Return
        End If

        Dim openError As String = ""
        ' One channel is opened for all reads. If it cannot be opened, an error line is the last
        ' line sent.
        Dim ctx = ClassABTagValidator.OpenChannel(host, backplane, slot, model, openError)
        If ctx Is Nothing Then
            Await writeLine(New With {.type = "error", .message = If(openError <> "", openError, "Could not open a connection to the controller.")})
            Return
        End If

        Dim tested = 0, good = 0, mismatches = 0
        Dim wasAborted = False
        Try
            Dim index = 0
            For Each target As Tuple(Of String, String, String) In targets
                ' Client disconnect is checked before each read, so an abandoned request stops at
                ' the next tag.
                If aborted.IsCancellationRequested Then
                    wasAborted = True
                    Exit For
                End If
                index += 1
                Dim result = ClassABTagValidator.ReadOne(ctx, target.Item1, target.Item2)
                tested += 1
                If result.Good Then good += 1
                Dim configured = target.Item3
                Dim mismatch = False
                ' A mismatch is flagged only for a good read with a configured type other than
                ' AUTO and a known native type.
                If result.Good AndAlso configured <> "" AndAlso Not String.Equals(configured, "AUTO", StringComparison.OrdinalIgnoreCase) AndAlso
                   result.NativeType <> "" Then
                    mismatch = ClassABTagValidator.IsTypeIncompatible(result.NativeType, configured)
                End If
                If mismatch Then mismatches += 1
                ' A failed write means the client is gone; the loop stops and the run is marked
                ' aborted.
                Try
                    Await writeLine(New With {.i = index, .good = result.Good, .tag = result.Tag, .address = result.Address,
                                              .[error] = result.[Error], .native = result.NativeType, .configured = configured, .mismatch = mismatch})
                Catch
                    'The client went away.
                    wasAborted = True
                    Exit For
                End Try
            Next
        Finally
            ' The channel is closed in Finally, whether the loop ended, was aborted or threw.
            ClassABTagValidator.CloseChannel(ctx)
        End Try

        Try
            ' The done line is always attempted with the final counts. A write failure here is
            ' ignored because the client has already left.
            Await writeLine(New With {.type = "done", .tested = tested, .good = good, .mismatches = mismatches, .aborted = wasAborted})
        Catch
        End Try
    End Function

#End Region

End Class
End Namespace
