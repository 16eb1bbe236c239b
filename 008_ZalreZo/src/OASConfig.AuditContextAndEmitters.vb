' Turns configuration changes into audit rows, and answers Audit Options requests. AuditContext
' keeps per-thread facts about where the current request came from, such as REST or web
' configuration, the configuration application, LDC and the client address. Setters that REST
' marking makes inert keep a REST request's data once SetRest has run on a thread. Each Emit
' method fills in a fixed config type, operation, category and description, with null names made
' printable, and hands one row to BuildAndRecord. HandleAuditOptionsRequest lists, reads or writes
' the audit options in either protobuf or object-array form, and writes its own audit row after
' saving.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports BrateRa.ClassProperty

Partial Class OASConfig

#Region "Audit configuration methods"

    ''' <summary>
    ''' Plain holder for one add row: user, source hint, config type, name and description. Unlike
    ''' the three record classes below, its string fields start as Nothing.
    ''' </summary>
    Private Class DeferredAddRow
        Public User As String
        Public Hint As AuditSource
        Public ConfigType As String
        Public Name As String
        Public Description As String
    End Class

    ''' <summary>
    ''' Every field starts as an empty string, so a record whose field was never assigned reads back
    ''' "" rather than Nothing.
    ''' </summary>
    Private Class DBFieldRecord
        Public FieldName As String = ""
        Public Tag As String = ""
        Public DataType As String = ""
        Public TextLength As String = ""
        Public InsertOnly As String = ""
    End Class

    ''' <summary>
    ''' Route fields are all strings defaulting to "", including the numeric-looking DelayTime and
    ''' the source value.
    ''' </summary>
    Private Class DataRouteRecord
        Public DestTag As String = ""
        Public UseSrc As String = ""
        Public SrcTag As String = ""
        Public DataType As String = ""
        Public SrcValue As String = ""
        Public DelayTime As String = ""
    End Class

    ''' <summary>
    ''' A tag name paired with its alias; both default to "".
    ''' </summary>
    Private Class TagsToPublishRecord
        Public TagName As String = ""
        Public AliasName As String = ""
    End Class

    ''' <summary>
    ''' Static per-thread audit context. Because every field is ThreadStatic, a value set on one
    ''' thread is invisible to others, and a thread that never ran Clear sees False or Nothing. The
    ''' string getters turn Nothing into "" for that reason. Once s_isRest is True, SetConfigApp,
    ''' SetTcp, SetLDC, ClearIfNotRest and ConfigAppScope change nothing until Clear runs.
    ''' </summary>
    Friend Class AuditContext
        ' Thread-local.
        <ThreadStatic> Private Shared s_isRest As Boolean
        ''' <summary>
        ''' Written only by SetRest and reset only by Clear; the config-app and TCP paths never
        ''' touch it.
        ''' </summary>
        <ThreadStatic> Private Shared s_isWebConfig As Boolean
        <ThreadStatic> Private Shared s_isConfigApp As Boolean
        <ThreadStatic> Private Shared s_isLDC As Boolean
        ''' <summary>
        ''' Holds the raw host passed to SetLDC, not normalized, while s_clientIp may hold the
        ''' normalized form of the same value.
        ''' </summary>
        <ThreadStatic> Private Shared s_remoteScadaHost As String
        <ThreadStatic> Private Shared s_clientIp As String
        ''' <summary>
        ''' Raised by MarkCredentialDecodeFailed and lowered by Clear, ClearCredentialDecodeFailed
        ''' or a non-REST ClearIfNotRest.
        ''' </summary>
        <ThreadStatic> Private Shared s_credentialDecodeFailed As Boolean

        ''' <summary>
        ''' Marks the thread as a REST request and always overwrites the client IP, even one set
        ''' earlier by SetTcp or SetLDC. The config-app flag is left as it was.
        ''' </summary>
        Friend Shared Sub SetRest(ByVal clientIpAddress As String, Optional ByVal fromWebConfig As Boolean = False)
            s_isRest = True
            s_isWebConfig = fromWebConfig
            s_clientIp = NormalizeIp(clientIpAddress)
        End Sub

        Friend Shared ReadOnly Property IsWebConfig() As Boolean
            Get
                Return s_isWebConfig
            End Get
        End Property

        ''' <summary>
        ''' Ignored on a REST thread, so a REST request is never reported as coming from the
        ''' configuration application.
        ''' </summary>
        Friend Shared Sub SetConfigApp()
            If Not s_isRest Then
                s_isConfigApp = True
            End If
        End Sub

        Friend Shared ReadOnly Property IsConfigApp() As Boolean
            Get
                Return s_isConfigApp
            End Get
        End Property

        ''' <summary>
        ''' Unconditional, unlike SetConfigApp: it lowers the flag even on a REST thread.
        ''' </summary>
        Friend Shared Sub ClearConfigApp()
            s_isConfigApp = False
        End Sub

        ''' <summary>
        ''' Intended for a Using block: the flag is raised for the block and put back on Dispose.
        ''' Both must happen on the same thread, because the flag is per-thread.
        ''' </summary>
        Friend Shared Function ConfigAppScope(ByVal enable As Boolean) As IDisposable
            Return New ConfigAppScopeImpl(enable)
        End Function

        ''' <summary>
        ''' A REST request's IP wins. Once SetRest ran, a later TCP address on the same thread is
        ''' ignored.
        ''' </summary>
        Friend Shared Sub SetTcp(ByVal clientIpAddress As String)
            If Not s_isRest Then
                s_clientIp = NormalizeIp(clientIpAddress)
            End If
        End Sub

        Private Shared Function NormalizeIp(ByVal raw As String) As String
            If String.IsNullOrEmpty(raw) Then Return ""
            Try
                Dim addr As IPAddress = Nothing
                ' Unparseable input is kept verbatim rather than dropped, so the row still shows
                ' what the caller supplied.
                If Not IPAddress.TryParse(raw, addr) Then Return raw
                If addr.AddressFamily = AddressFamily.InterNetworkV6 Then
                    If IPAddress.IsLoopback(addr) Then Return "127.0.0.1"
                    ' A mapped address loses its IPv6 wrapper, so the same client logs one form
                    ' whether it came in over IPv4 or dual-stack.
                    If addr.IsIPv4MappedToIPv6 Then Return addr.MapToIPv4().ToString()
                End If
                Return addr.ToString()
            Catch
                Return raw
            End Try
        End Function

        ''' <summary>
        ''' Full reset of every per-thread field, including the REST flag. This is the only way to
        ''' leave REST mode on a thread.
        ''' </summary>
        Friend Shared Sub Clear()
            s_isRest = False
            s_isWebConfig = False
            s_isConfigApp = False
            s_isLDC = False
            s_remoteScadaHost = ""
            s_clientIp = ""
            s_credentialDecodeFailed = False
        End Sub

        ''' <summary>
        ''' Only sets the flag; CredentialDecodeFailed reads it back for the same thread until a
        ''' clear runs.
        ''' </summary>
        Friend Shared Sub MarkCredentialDecodeFailed()
            s_credentialDecodeFailed = True
        End Sub

        'Returns True if the current audit row's credential (SecUser/SecPwd) failed to decode.
        Friend Shared ReadOnly Property CredentialDecodeFailed() As Boolean
            Get
                Return s_credentialDecodeFailed
            End Get
        End Property

        Friend Shared Sub ClearCredentialDecodeFailed()
            s_credentialDecodeFailed = False
        End Sub

        ''' <summary>
        ''' Resets per-connection values between non-REST requests. On a REST thread it does
        ''' nothing, and the config-app and web-config flags are never touched here.
        ''' </summary>
        Friend Shared Sub ClearIfNotRest()
            If Not s_isRest Then
                s_clientIp = ""
                s_isLDC = False
                s_remoteScadaHost = ""
                s_credentialDecodeFailed = False
            End If
        End Sub

        ''' <summary>
        ''' Records an LDC request and its host on a non-REST thread; a null host is stored as "".
        ''' </summary>
        Friend Shared Sub SetLDC(ByVal remoteHost As String)
            If Not s_isRest Then
                s_isLDC = True
                s_remoteScadaHost = If(remoteHost, "")
                ' An IP already set by SetTcp is kept. The host becomes the client IP only when
                ' none is set, so calling SetTcp then SetLDC logs the TCP address.
                If String.IsNullOrEmpty(s_clientIp) Then
                    s_clientIp = NormalizeIp(If(remoteHost, ""))
                End If
            End If
        End Sub

        Friend Shared ReadOnly Property IsLDC() As Boolean
            Get
                Return s_isLDC
            End Get
        End Property

        ''' <summary>
        ''' Coalesced because a thread that never called SetLDC or Clear still holds Nothing.
        ''' </summary>
        Friend Shared ReadOnly Property RemoteSCADAHost() As String
            Get
                Return If(s_remoteScadaHost, "")
            End Get
        End Property

        Friend Shared ReadOnly Property IsRest() As Boolean
            Get
                Return s_isRest
            End Get
        End Property

        ''' <summary>
        ''' Always a string: "" when no setter has run on this thread, otherwise the normalized
        ''' address or the unparsed raw text.
        ''' </summary>
        Friend Shared ReadOnly Property ClientIp() As String
            Get
                Return If(s_clientIp, "")
            End Get
        End Property

        ''' <summary>
        ''' Remembers the flag value seen at construction and restores it only if this scope changed
        ''' it. Nested scopes therefore unwind in order: outer raises False→True, inner keeps True,
        ''' inner Dispose restores True, outer restores False.
        ''' </summary>
        Private NotInheritable Class ConfigAppScopeImpl
            Implements IDisposable

            Private ReadOnly _previousIsConfigApp As Boolean
            Private ReadOnly _activated As Boolean

            Public Sub New(ByVal enable As Boolean)
                ' Captured before any change, so Dispose puts back exactly what the enclosing code
                ' had.
                _previousIsConfigApp = AuditContext.s_isConfigApp
                If enable AndAlso Not AuditContext.s_isRest Then
                    AuditContext.s_isConfigApp = True
                    _activated = True
                End If
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                ' A scope that was disabled, or created on a REST thread, leaves the flag alone on
                ' Dispose, because it never changed it.
                If _activated Then
                    AuditContext.s_isConfigApp = _previousIsConfigApp
                End If
            End Sub
        End Class
    End Class

    ''' <summary>
    ''' The name column gets "" for a null name while the description shows "&lt;blank&gt;". This is
    ''' the only emitter here that passes True as the last BuildAndRecord argument; every other one
    ''' passes False.
    ''' </summary>
    Friend Shared Sub EmitConfigAdd(ByVal secUser As String, ByVal configType As String, ByVal name As String)
        Dim op = AuditOp.Add
        Dim target = SafeConfigType(configType)
        BuildAndRecord(secUser, AuditSource.DotNetAPI, op, configType, If(name, ""), $"Add {target}: " & If(name Is Nothing, "<blank>", name), "", "", AuditCategory.ConfigCrud, True)
    End Sub
    ''' <summary>
    ''' Bulk removals write one summary row, not one per tag. The first name is the target and
    ''' SampleNames fills the parenthesis. A null or empty array gives target "" and the text
    ''' "Remove 0 tags" with no parenthesis.
    ''' </summary>
    Friend Shared Sub EmitTagsRemove(ByVal secUser As String, ByVal tagNames As String())
        Dim names = If(tagNames, Array.Empty(Of String))
        Dim op = AuditOp.Bulk
        BuildAndRecord(secUser, AuditSource.DotNetAPI, op, "Tag", If(names.Length > 0, names(0), ""), $"Remove {names.Length} tags" & If(names.Length > 0, $" ({SampleNames(names)})", ""), "", "", AuditCategory.ConfigCrud, False)
    End Sub
    ''' <summary>
    ''' Target "*" stands for every tag, since no individual names are passed.
    ''' </summary>
    Friend Shared Sub EmitDeleteAllTags(ByVal secUser As String)
        Dim op = AuditOp.Bulk
        BuildAndRecord(secUser, AuditSource.DotNetAPI, op, "Tag", "*", $"Delete ALL tags (SecureDeleteAllTags)", "", "", AuditCategory.ConfigCrud, False)
    End Sub
    ''' <summary>
    ''' The new value is logged as the "after" value with no "before" value. A null becomes
    ''' "&lt;null&gt;". If ToString throws, the exception is swallowed and "after" stays "", so
    ''' auditing never breaks the write.
    ''' </summary>
    Friend Shared Sub EmitTagParameterValue(ByVal secUser As String, ByVal tagName As String, ByVal paramName As String, ByVal newValue As Object)
        Dim after As String = ""
        Try
            after = If(newValue Is Nothing, "<null>", newValue.ToString())
        Catch
        End Try
        Dim op = AuditOp.Update
        BuildAndRecord(secUser, AuditSource.DotNetAPI, op, "Tag", If(tagName, ""), $"Set {If(paramName Is Nothing, "<param>", paramName)} on tag {If(tagName Is Nothing, "<blank>", tagName)}", "", after, AuditCategory.ConfigCrud, False)
    End Sub
    ''' <summary>
    ''' Logs only the count of values written, with no names or values, so this row cannot show what
    ''' changed.
    ''' </summary>
    Friend Shared Sub EmitTagParameterValues(ByVal secUser As String, ByVal tagName As String, ByVal paramCount As Integer)
        Dim op = AuditOp.Update
        BuildAndRecord(secUser, AuditSource.DotNetAPI, op, "Tag", If(tagName, ""), $"Set {paramCount} parameter value(s) on tag {If(tagName Is Nothing, "<blank>", tagName)}", "", "", AuditCategory.ConfigCrud, False)
    End Sub
    Friend Shared Sub EmitTagPropertiesSet(ByVal secUser As String, ByVal tagName As String, ByVal paramCount As Integer)
        Dim op = AuditOp.Update
        BuildAndRecord(secUser, AuditSource.DotNetAPI, op, "Tag", If(tagName, ""), $"Set {paramCount} tag property(s) on {If(tagName Is Nothing, "<blank>", tagName)}", "", "", AuditCategory.ConfigCrud, False)
    End Sub
    ''' <summary>
    ''' Single add and remove of groups, security groups, users and the other config types below
    ''' follow the same pattern: one row, "" as target for a null name and "&lt;blank&gt;" in the
    ''' text.
    ''' </summary>
    Friend Shared Sub EmitGroupAdd(ByVal secUser As String, ByVal groupName As String)
        Dim op = AuditOp.Add
        BuildAndRecord(secUser, AuditSource.DotNetAPI, op, "Group", If(groupName, ""), "Add Group: " & If(groupName Is Nothing, "<blank>", groupName), "", "", AuditCategory.ConfigCrud, False)
    End Sub
    Friend Shared Sub EmitGroupRemove(ByVal secUser As String, ByVal groupName As String)
        Dim op = AuditOp.Delete
        BuildAndRecord(secUser, AuditSource.DotNetAPI, op, "Group", If(groupName, ""), "Remove Group: " & If(groupName Is Nothing, "<blank>", groupName), "", "", AuditCategory.ConfigCrud, False)
    End Sub
    Friend Shared Sub EmitGroupsRemove(ByVal secUser As String, ByVal groupNames As String())
        Dim names = If(groupNames, Array.Empty(Of String))
        Dim op = AuditOp.Bulk
        BuildAndRecord(secUser, AuditSource.DotNetAPI, op, "Group", If(names.Length > 0, names(0), ""), $"Remove {names.Length} groups" & If(names.Length > 0, $" ({SampleNames(names)})", ""), "", "", AuditCategory.ConfigCrud, False)
    End Sub
    ''' <summary>
    ''' The target is the new name, so the row can be found under the group's current name. The old
    ''' and new names are also passed as before and after values.
    ''' </summary>
    Friend Shared Sub EmitGroupRename(ByVal secUser As String, ByVal oldName As String, ByVal newName As String)
        Dim op = AuditOp.Update
        BuildAndRecord(secUser, AuditSource.DotNetAPI, op, "Group", If(newName, ""), $"Rename Group: {If(oldName Is Nothing, "<blank>", oldName)} → {If(newName Is Nothing, "<blank>", newName)}", If(oldName, ""), If(newName, ""), AuditCategory.ConfigCrud, False)
    End Sub
    Friend Shared Sub EmitSecurityAdd(ByVal secUser As String, ByVal secName As String)
        Dim op = AuditOp.Add
        BuildAndRecord(secUser, AuditSource.DotNetAPI, op, "Security", If(secName, ""), "Add Security group: " & If(secName Is Nothing, "<blank>", secName), "", "", AuditCategory.ConfigCrud, False)
    End Sub
    Friend Shared Sub EmitSecurityRemove(ByVal secUser As String, ByVal secName As String)
        Dim op = AuditOp.Delete
        BuildAndRecord(secUser, AuditSource.DotNetAPI, op, "Security", If(secName, ""), "Remove Security group: " & If(secName Is Nothing, "<blank>", secName), "", "", AuditCategory.ConfigCrud, False)
    End Sub
    Friend Shared Sub EmitSecuritiesRemove(ByVal secUser As String, ByVal secNames As String())
        Dim names = If(secNames, Array.Empty(Of String))
        Dim op = AuditOp.Bulk
        BuildAndRecord(secUser, AuditSource.DotNetAPI, op, "Security", If(names.Length > 0, names(0), ""), $"Remove {names.Length} Security groups" & If(names.Length > 0, $" ({SampleNames(names)})", ""), "", "", AuditCategory.ConfigCrud, False)
    End Sub
    Friend Shared Sub EmitUserAdd(ByVal secUser As String, ByVal userName As String)
        Dim op = AuditOp.Add
        BuildAndRecord(secUser, AuditSource.DotNetAPI, op, "User", If(userName, ""), "Add User: " & If(userName Is Nothing, "<blank>", userName), "", "", AuditCategory.ConfigCrud, False)
    End Sub
    Friend Shared Sub EmitUserRemove(ByVal secUser As String, ByVal userName As String)
        Dim op = AuditOp.Delete
        BuildAndRecord(secUser, AuditSource.DotNetAPI, op, "User", If(userName, ""), "Remove User: " & If(userName Is Nothing, "<blank>", userName), "", "", AuditCategory.ConfigCrud, False)
    End Sub
    Friend Shared Sub EmitUsersRemove(ByVal secUser As String, ByVal userNames As String())
        Dim names = If(userNames, Array.Empty(Of String))
        Dim op = AuditOp.Bulk
        BuildAndRecord(secUser, AuditSource.DotNetAPI, op, "User", If(names.Length > 0, names(0), ""), $"Remove {names.Length} Users" & If(names.Length > 0, $" ({SampleNames(names)})", ""), "", "", AuditCategory.ConfigCrud, False)
    End Sub

    Friend Shared Sub EmitDataLogGroupAdd(ByVal secUser As String, ByVal groupName As String)
        BuildAndRecord(secUser, AuditSource.DotNetAPI, AuditOp.Add, "Data Logging", If(groupName, ""), "Add Data Logging group: " & If(groupName Is Nothing, "<blank>", groupName), "", "", AuditCategory.ConfigCrud, False)
    End Sub
    Friend Shared Sub EmitDataLogGroupRemove(ByVal secUser As String, ByVal groupName As String)
        BuildAndRecord(secUser, AuditSource.DotNetAPI, AuditOp.Delete, "Data Logging", If(groupName, ""), "Remove Data Logging group: " & If(groupName Is Nothing, "<blank>", groupName), "", "", AuditCategory.ConfigCrud, False)
    End Sub
    Friend Shared Sub EmitDataLogGroupsRemove(ByVal secUser As String, ByVal groupNames As String())
        Dim names = If(groupNames, Array.Empty(Of String))
        BuildAndRecord(secUser, AuditSource.DotNetAPI, AuditOp.Bulk, "Data Logging", If(names.Length > 0, names(0), ""), $"Remove {names.Length} Data Logging groups" & If(names.Length > 0, $" ({SampleNames(names)})", ""), "", "", AuditCategory.ConfigCrud, False)
    End Sub
    ''' <summary>
    ''' Audit-log a DB field add. <paramref name="groupName"/> is the Data Logging
    ''' group; <paramref name="fieldName"/> is the DB column being added.
    ''' </summary>
    Friend Shared Sub EmitDataLogFieldAdd(ByVal secUser As String, ByVal groupName As String,
                                           ByVal fieldName As String)
        ' The target is the field name, not the group; the group appears only in the description
        ' text.
        BuildAndRecord(secUser, AuditSource.DotNetAPI, AuditOp.Add, "Data Logging Field", If(fieldName, ""),
                       "Add field '" & If(fieldName Is Nothing, "<blank>", fieldName) &
                       "' to Data Logging group: " & If(groupName Is Nothing, "<blank>", groupName),
                       "", "", AuditCategory.ConfigCrud, False)
    End Sub
    ''' <summary>
    ''' Audit-log one summary row for a bulk DB field add.
    ''' </summary>
    Friend Shared Sub EmitDataLogFieldsAdd(ByVal secUser As String, ByVal groupName As String,
                                            ByVal fieldNames As String())
        ' One summary row for a batch of fields: the first field name is the target, and the count
        ' and sample names go into the description.
        Dim names = If(fieldNames, Array.Empty(Of String))
        BuildAndRecord(secUser, AuditSource.DotNetAPI, AuditOp.Bulk, "Data Logging Field",
                       If(names.Length > 0, names(0), ""),
                       "Add " & names.Length.ToString() & " field(s) to Data Logging group: " &
                       If(groupName Is Nothing, "<blank>", groupName) &
                       If(names.Length > 0, $" ({SampleNames(names)})", ""),
                       "", "", AuditCategory.ConfigCrud, False)
    End Sub
    ''' <summary>
    ''' Audit-log a DB tag alias add. <paramref name="groupName"/> is the Data
    ''' Logging group; <paramref name="tagName"/> is the source tag.
    ''' </summary>
    Friend Shared Sub EmitDataLogTagAliasAdd(ByVal secUser As String, ByVal groupName As String,
                                               ByVal tagName As String, ByVal alias_ As String)
        ' The alias is appended only when it is non-empty. For example, tag "T1" in group "G" with
        ' alias "A" reads "Add tag 'T1' to Data Logging group: G (alias: A)".
        Dim desc As String = "Add tag '" & If(tagName Is Nothing, "<blank>", tagName) &
                             "' to Data Logging group: " & If(groupName Is Nothing, "<blank>", groupName)
        If Not String.IsNullOrEmpty(alias_) Then desc &= " (alias: " & alias_ & ")"
        BuildAndRecord(secUser, AuditSource.DotNetAPI, AuditOp.Add, "Data Logging Tag", If(tagName, ""), desc,
                       "", "", AuditCategory.ConfigCrud, False)
    End Sub
    ''' <summary>
    ''' Audit-log one summary row for a bulk DB tag alias add.
    ''' </summary>
    Friend Shared Sub EmitDataLogTagAliasesAdd(ByVal secUser As String, ByVal groupName As String,
                                                ByVal tagNames As String())
        Dim names = If(tagNames, Array.Empty(Of String))
        BuildAndRecord(secUser, AuditSource.DotNetAPI, AuditOp.Bulk, "Data Logging Tag",
                       If(names.Length > 0, names(0), ""),
                       "Add " & names.Length.ToString() & " tag(s) to Data Logging group: " &
                       If(groupName Is Nothing, "<blank>", groupName) &
                       If(names.Length > 0, $" ({SampleNames(names)})", ""),
                       "", "", AuditCategory.ConfigCrud, False)
    End Sub
    ''' <summary>
    ''' Saves are Bulk rows in the SaveLoad category. The description shows "&lt;default path&gt;"
    ''' when the path is null or empty, while the target column stays "".
    ''' </summary>
    Friend Shared Sub EmitConfigSave(ByVal secUser As String, ByVal configType As String, ByVal filePath As String)
        Dim target = SafeConfigType(configType)
        BuildAndRecord(secUser, AuditSource.DotNetAPI, AuditOp.Bulk, configType, If(filePath, ""),
                       "Save " & target & " configuration to " & If(String.IsNullOrEmpty(filePath), "<default path>", filePath),
                       "", "", AuditCategory.SaveLoad, False)
    End Sub
    Friend Shared Sub EmitConfigLoad(ByVal secUser As String, ByVal configType As String, ByVal filePath As String)
        Dim target = SafeConfigType(configType)
        BuildAndRecord(secUser, AuditSource.DotNetAPI, AuditOp.Bulk, configType, If(filePath, ""),
                       "Load " & target & " configuration from " & If(String.IsNullOrEmpty(filePath), "<default path>", filePath),
                       "", "", AuditCategory.SaveLoad, False)
    End Sub
    ''' <summary>
    ''' The target is always "" because no single item is named. The plural follows the count: 1
    ''' gives "1 row", 0 or 2 gives "0 rows" and "2 rows".
    ''' </summary>
    Friend Shared Sub EmitCsvImport(ByVal secUser As String, ByVal configType As String, ByVal rowCount As Integer)
        BuildAndRecord(secUser, AuditSource.DotNetAPI, AuditOp.Bulk, configType, "",
                       "CSV Import: " & rowCount.ToString() & " row" & If(rowCount = 1, "", "s") & " into " & SafeConfigType(configType),
                       "", "", AuditCategory.CsvImport, False)
    End Sub
    ''' <summary>
    ''' Same shape as the import row but in the CsvExport category and reading "from" instead of
    ''' "into".
    ''' </summary>
    Friend Shared Sub EmitCsvExport(ByVal secUser As String, ByVal configType As String, ByVal rowCount As Integer)
        BuildAndRecord(secUser, AuditSource.DotNetAPI, AuditOp.Bulk, configType, "",
                       "CSV Export: " & rowCount.ToString() & " row" & If(rowCount = 1, "", "s") & " from " & SafeConfigType(configType),
                       "", "", AuditCategory.CsvExport, False)
    End Sub
    Friend Shared Sub EmitRecipeAdd(ByVal secUser As String, ByVal recipeName As String)
        BuildAndRecord(secUser, AuditSource.DotNetAPI, AuditOp.Add, "Recipe", If(recipeName, ""), "Add Recipe: " & If(recipeName Is Nothing, "<blank>", recipeName), "", "", AuditCategory.ConfigCrud, False)
    End Sub
    Friend Shared Sub EmitRecipeRemove(ByVal secUser As String, ByVal recipeName As String)
        BuildAndRecord(secUser, AuditSource.DotNetAPI, AuditOp.Delete, "Recipe", If(recipeName, ""), "Remove Recipe: " & If(recipeName Is Nothing, "<blank>", recipeName), "", "", AuditCategory.ConfigCrud, False)
    End Sub
    Friend Shared Sub EmitRecipesRemove(ByVal secUser As String, ByVal recipeNames As String())
        Dim names = If(recipeNames, Array.Empty(Of String))
        BuildAndRecord(secUser, AuditSource.DotNetAPI, AuditOp.Bulk, "Recipe", If(names.Length > 0, names(0), ""), $"Remove {names.Length} Recipes" & If(names.Length > 0, $" ({SampleNames(names)})", ""), "", "", AuditCategory.ConfigCrud, False)
    End Sub
    Friend Shared Sub EmitAlarmDbAdd(ByVal secUser As String, ByVal alarmDbName As String)
        BuildAndRecord(secUser, AuditSource.DotNetAPI, AuditOp.Add, "Alarm Logging", If(alarmDbName, ""), "Add Alarm Logging group: " & If(alarmDbName Is Nothing, "<blank>", alarmDbName), "", "", AuditCategory.ConfigCrud, False)
    End Sub
    Friend Shared Sub EmitAlarmDbRemove(ByVal secUser As String, ByVal alarmDbName As String)
        BuildAndRecord(secUser, AuditSource.DotNetAPI, AuditOp.Delete, "Alarm Logging", If(alarmDbName, ""), "Remove Alarm Logging group: " & If(alarmDbName Is Nothing, "<blank>", alarmDbName), "", "", AuditCategory.ConfigCrud, False)
    End Sub
    Friend Shared Sub EmitAlarmDbsRemove(ByVal secUser As String, ByVal alarmDbNames As String())
        Dim names = If(alarmDbNames, Array.Empty(Of String))
        BuildAndRecord(secUser, AuditSource.DotNetAPI, AuditOp.Bulk, "Alarm Logging", If(names.Length > 0, names(0), ""), $"Remove {names.Length} Alarm Logging groups" & If(names.Length > 0, $" ({SampleNames(names)})", ""), "", "", AuditCategory.ConfigCrud, False)
    End Sub
    Friend Shared Sub EmitAlarmNotificationAdd(ByVal secUser As String, ByVal notifName As String)
        BuildAndRecord(secUser, AuditSource.DotNetAPI, AuditOp.Add, "Alarm Notification", If(notifName, ""), "Add Alarm Notification: " & If(notifName Is Nothing, "<blank>", notifName), "", "", AuditCategory.ConfigCrud, False)
    End Sub
    Friend Shared Sub EmitAlarmNotificationRemove(ByVal secUser As String, ByVal notifName As String)
        BuildAndRecord(secUser, AuditSource.DotNetAPI, AuditOp.Delete, "Alarm Notification", If(notifName, ""), "Remove Alarm Notification: " & If(notifName Is Nothing, "<blank>", notifName), "", "", AuditCategory.ConfigCrud, False)
    End Sub
    Friend Shared Sub EmitAlarmNotificationsRemove(ByVal secUser As String, ByVal notifNames As String())
        Dim names = If(notifNames, Array.Empty(Of String))
        BuildAndRecord(secUser, AuditSource.DotNetAPI, AuditOp.Bulk, "Alarm Notification", If(names.Length > 0, names(0), ""), $"Remove {names.Length} Alarm Notifications" & If(names.Length > 0, $" ({SampleNames(names)})", ""), "", "", AuditCategory.ConfigCrud, False)
    End Sub
    Friend Shared Sub EmitReportAdd(ByVal secUser As String, ByVal reportName As String)
        BuildAndRecord(secUser, AuditSource.DotNetAPI, AuditOp.Add, "Report", If(reportName, ""), "Add Report: " & If(reportName Is Nothing, "<blank>", reportName), "", "", AuditCategory.ConfigCrud, False)
    End Sub
    Friend Shared Sub EmitReportRemove(ByVal secUser As String, ByVal reportName As String)
        BuildAndRecord(secUser, AuditSource.DotNetAPI, AuditOp.Delete, "Report", If(reportName, ""), "Remove Report: " & If(reportName Is Nothing, "<blank>", reportName), "", "", AuditCategory.ConfigCrud, False)
    End Sub
    Friend Shared Sub EmitReportsRemove(ByVal secUser As String, ByVal reportNames As String())
        Dim names = If(reportNames, Array.Empty(Of String))
        BuildAndRecord(secUser, AuditSource.DotNetAPI, AuditOp.Bulk, "Report", If(names.Length > 0, names(0), ""), $"Remove {names.Length} Reports" & If(names.Length > 0, $" ({SampleNames(names)})", ""), "", "", AuditCategory.ConfigCrud, False)
    End Sub
    ''' <summary>
    ''' Audit-log a Set Parameter Values batch on a config item identified by
    ''' <paramref name="itemName"/> of <paramref name="configType"/>.
    ''' </summary>
    Friend Shared Sub EmitParameterValuesSet(ByVal secUser As String, ByVal secPwd As String,
                                              ByVal configType As String, ByVal itemName As String,
                                              ByVal paramNames As String(), ByVal newValues As Object())
        ' Hands the work to EmitSetAttempt with paramNames supplied in two argument slots and both
        ' flags False; the rows it writes are decided there.
        EmitSetAttempt(secUser, secPwd, False, configType, itemName, paramNames, newValues, paramNames, False)
    End Sub
    ''' <summary>
    ''' Audit-log a single-parameter Set Parameter Values on a config item identified by
    ''' <paramref name="itemName"/> of <paramref name="configType"/>. Convenience overload
    ''' of the plural API.
    ''' </summary>
    Friend Shared Sub EmitParameterValueSet(ByVal secUser As String, ByVal secPwd As String,
                                             ByVal configType As String, ByVal itemName As String,
                                             ByVal paramName As String, ByVal newValue As Object)
        ' Wraps one name and value into one-element arrays for the plural form; a null name is
        ' sent as "".
        EmitParameterValuesSet(secUser, secPwd, configType, itemName, New String() {If(paramName, "")}, New Object() {newValue})
    End Sub
    ''' <summary>
    ''' Audit-log an engine Options write.
    ''' </summary>
    ''' <param name="secUser">Username from the request.</param>
    Friend Shared Sub EmitOptionsSet(ByVal secUser As String)
        ' No target or values are recorded; the row says only that Options were written.
        BuildAndRecord(secUser, AuditSource.DotNetAPI, AuditOp.Update, "Options", "", "Update engine Options", "", "", AuditCategory.ConfigCrud, False)
    End Sub
    ''' <summary>
    ''' Audit-log a secure-communications change made from the Web Configuration.
    ''' </summary>
    Friend Shared Sub EmitSecureCommsAction(ByVal secUser As String, ByVal description As String,
                                            Optional ByVal beforeValue As String = "",
                                            Optional ByVal afterValue As String = "")
        ' Unlike the DotNetAPI emitters, the source here is fixed to WebConfig. The description is
        ' passed through as given, without the null substitution the other emitters apply.
        BuildAndRecord(secUser, AuditSource.WebConfig, AuditOp.Update, "Secure Comms", "", description, beforeValue, afterValue, AuditCategory.ConfigCrud, False)
    End Sub
    ''' <summary>
    ''' Audit-log a certificate-store operation made from the Web Configuration.
    ''' Caller passes one of AuditOp.* for <paramref name="op"/>.
    ''' </summary>
    Friend Shared Sub EmitCertificateAction(ByVal secUser As String, ByVal op As AuditOp, ByVal targetName As String,
                                            ByVal description As String,
                                            Optional ByVal beforeValue As String = "",
                                            Optional ByVal afterValue As String = "")
        ' The caller chooses the operation, so one method covers every certificate action. Only
        ' the target name is coalesced to "".
        BuildAndRecord(secUser, AuditSource.WebConfig, op, "Certificate", If(targetName, ""), description, beforeValue, afterValue, AuditCategory.ConfigCrud, False)
    End Sub

    ''' <summary>
    ''' Only the number of properties written is logged, not their names or values.
    ''' </summary>
    Friend Shared Sub EmitUDPBroadcastSet(ByVal secUser As String, ByVal propCount As Integer)
        Dim op = AuditOp.Update
        BuildAndRecord(secUser, AuditSource.DotNetAPI, op, "UDP Broadcast", "", "Update UDP Broadcast properties (" & propCount.ToString() & " written)", "", "", AuditCategory.ConfigCrud, False)
    End Sub
    Friend Shared Sub EmitUDPReceiveSet(ByVal secUser As String, ByVal propCount As Integer)
        Dim op = AuditOp.Update
        BuildAndRecord(secUser, AuditSource.DotNetAPI, op, "UDP Receive", "", "Update UDP Receive properties (" & propCount.ToString() & " written)", "", "", AuditCategory.ConfigCrud, False)
    End Sub
    ''' <summary>
    ''' Data route add and remove use the same single-row pattern as groups and users.
    ''' </summary>
    Friend Shared Sub EmitDataRouteAdd(ByVal secUser As String, ByVal routeName As String)
        Dim op = AuditOp.Add
        BuildAndRecord(secUser, AuditSource.DotNetAPI, op, "Data Route", If(routeName, ""), "Add Data Route: " & If(routeName Is Nothing, "<blank>", routeName), "", "", AuditCategory.ConfigCrud, False)
    End Sub
    Friend Shared Sub EmitDataRouteRemove(ByVal secUser As String, ByVal routeName As String)
        Dim op = AuditOp.Delete
        BuildAndRecord(secUser, AuditSource.DotNetAPI, op, "Data Route", If(routeName, ""), "Remove Data Route: " & If(routeName Is Nothing, "<blank>", routeName), "", "", AuditCategory.ConfigCrud, False)
    End Sub

    ''' <summary>
    ''' Handle a GetParameterStrings/GetProperties/SetProperties request for the
    ''' Audit Options ConfigType. Returns the configValues object[] (non-protobuf) or
    ''' BrilaRel.Config_Values_Result (protobuf) matching the caller's
    ''' <paramref name="useProtobuf"/> mode.
    ''' <para>
    ''' GetParameterStrings: lists the option names.
    ''' GetProperties: returns current values.
    ''' SetProperties: applies names/values via AuditOptions.ApplyOne, saves them,
    ''' and records an audit row whose source is derived from <paramref name="fromConfigApp"/>
    ''' via <see cref="HintFromConfigAppFlag"/>. Other methods are unsupported for this
    ''' ConfigType and return an "Unsupported method" message.
    ''' </para>
    ''' </summary>
    Friend Shared Function HandleAuditOptionsRequest(ByVal methodName As String,
                                                      ByVal secUser As String,
                                                      ByVal secPwd As String,
                                                      ByVal convertPropertiesVersion As Integer,
                                                      ByVal useProtobuf As Boolean,
                                                      ByVal sub_ As BrilaRel.Config_Sub_Values,
                                                      ByVal objectArray() As Object,
                                                      ByVal fromConfigApp As Boolean) As Object
        ' Any exception in any branch, including deserializing, applying or saving, is caught
        ' below and returned as an error result in the caller's format, never thrown.
        Try
            Select Case methodName

                ' Types are chosen by name: "RetentionDays" is listed as Integer and every other
                ' option as Boolean.
                Case "GetParameterStrings"
                    Dim props As New List(Of BrateRa.ClassProperty)
                    For Each name In AuditOptions.PropertyNames
                        Dim propType As Type = If(name = "RetentionDays", GetType(Integer), GetType(Boolean))
                        props.Add(New BrateRa.ClassProperty(name, "", "", propType, "", BrateRa.ClassProperty.ePropInputType.Manual))
                    Next
                    Return BuildPropsResponse(props, convertPropertiesVersion, useProtobuf)

                Case "GetProperties"
                    Dim props As New List(Of BrateRa.ClassProperty)
                    For Each kvp In AuditOptions.Snapshot()
                        ' Here the type follows the current value: a Boolean value is typed
                        ' Boolean and any other value, whatever its runtime type, is typed
                        ' Integer.
                        Dim propType As Type = If(TypeOf kvp.Value Is Boolean, GetType(Boolean), GetType(Integer))
                        Dim p = New BrateRa.ClassProperty(kvp.Key, "", "", propType, "", BrateRa.ClassProperty.ePropInputType.Manual)
                        p.PropValue = kvp.Value
                        props.Add(p)
                    Next
                    Return BuildPropsResponse(props, convertPropertiesVersion, useProtobuf)

                Case "SetProperties"
                    ' Extract names/values from the request.
                    Dim names() As String = Nothing
                    Dim values() As Object = Nothing
                    If useProtobuf Then
                        ' Protobuf requests carry a packed Config_SetProperties. Names come from
                        ' ItemNames, and each value is unwrapped with GetValue.
                        Using ms As New MemoryStream(sub_.PackedValueFromRequest)
                            Dim paddedNames = ProtoBuf.Serializer.Deserialize(Of BrilaRel.Config_SetProperties)(ms)
                            names = paddedNames.ItemNames
                            If paddedNames.OASValues IsNot Nothing Then
                                ' With no OASValues, values stays Nothing, nothing is applied, and
                                ' the request still saves and logs "no fields changed".
                                ReDim values(paddedNames.OASValues.Length - 1)
                                For v As Integer = 0 To paddedNames.OASValues.Length - 1
                                    values(v) = paddedNames.OASValues(v).GetValue()
                                Next
                            End If
                        End Using
                    Else
                        ' The object-array form expects element 2 of the request to be an inner
                        ' array holding names at index 1 and values at index 2. Any other shape
                        ' leaves names Nothing. A request array with fewer than three elements
                        ' throws here and becomes an error result.
                        Dim paddedNames = TryCast(objectArray(2), Object())
                        ' Requires at least three inner elements so that index 2 exists.
                        If paddedNames IsNot Nothing AndAlso paddedNames.Length >= 3 Then
                            names = TryCast(paddedNames(1), String())
                            values = TryCast(paddedNames(2), Object())
                        End If
                    End If

                    ' Snapshot prior values + build description tail for changed fields.
                    Dim prior = AuditOptions.Snapshot()
                    ' The change list is built before the audit row so each changed field appears
                    ' as "name: old → new", joined by "; ".
                    Dim sb = New StringBuilder()
                    If names IsNot Nothing AndAlso values IsNot Nothing Then
                        ' Names and values are paired by index up to the shorter array: three
                        ' names with two values applies only the first two.
                        For i = 0 To Math.Min(names.Length, values.Length) - 1
                            Dim fld = names(i)
                            Dim newVal As Object = values(i)
                            Dim oldVal As Object = Nothing
                            ' The old value comes from the snapshot taken before any ApplyOne
                            ' call, so a later field in the same batch never sees an earlier
                            ' field's new value as its old one. A name missing from the snapshot
                            ' leaves oldVal Nothing.
                            prior.TryGetValue(fld, oldVal)
                            ' ApplyOne always receives a string; a null value is sent as "".
                            AuditOptions.ApplyOne(fld, If(newVal Is Nothing, "", newVal.ToString()))
                            ' Compares the raw request object with the snapshot value. A value of
                            ' another type, such as the string "30" against an Integer 30, counts
                            ' as changed, even though the applied value is the same.
                            If Not Object.Equals(oldVal, newVal) Then
                                If sb.Length > 0 Then sb.Append("; ")
                                sb.Append(fld & ": " & FormatPropertyValue(oldVal) & " → " & FormatPropertyValue(newVal))
                            End If
                        Next
                    End If
                    ' Save runs even when nothing changed or nothing was applied. If it throws,
                    ' the catch returns an error and no audit row is written, although options
                    ' already applied stay applied.
                    AuditOptions.Save()

                    ' The source comes from the caller's flag, not from AuditContext.
                    Dim src = HintFromConfigAppFlag(fromConfigApp)
                    Dim op = AuditOp.Update
                    Dim target = "Audit Options"
                    Dim detail = If(sb.Length > 0,
                        "Audit configuration changed: " & sb.ToString(),
                        "Audit configuration save (no fields changed)")
                    ' Recorded in the AlwaysOn category with no target or before and after values;
                    ' the change list is carried in the description only.
                    BuildAndRecord(secUser, src, op, target, "", detail, "", "", AuditCategory.AlwaysOn, False)

                    ' Success is returned after both the save and the audit row; the protobuf
                    ' result carries no payload.
                    If useProtobuf Then
                        Return New BrilaRel.Config_Values_Result With {.Success = True}
                    Else
                        Return New Object() {"Success", ""}
                    End If

                ' Any other method name produces an error result naming the method and this config
                ' type, in the same shape the caller asked for.
                Case Else
                    If useProtobuf Then
                        Return New BrilaRel.Config_Values_Result With {.Success = False, .ErrorString = "Unsupported method '" & methodName & "' for ConfigType 'Audit Options'"}
                    Else
                        Return New Object() {"Error", "Unsupported method '" & methodName & "' for ConfigType 'Audit Options'"}
                    End If

            End Select
        Catch ex As Exception
            ' Only the exception message reaches the caller, prefixed so the failure is tied to
            ' Audit Options.
            If useProtobuf Then
                Return New BrilaRel.Config_Values_Result With {.Success = False, .ErrorString = "Audit Options request failed: " & ex.Message}
            Else
                Return New Object() {"Error", "Audit Options request failed: " & ex.Message}
            End If
        End Try
    End Function

    ''' <summary>
    ''' Both branches convert the same property list, differing only in the final conversion flag.
    ''' Protobuf mode packs the converted array into PackedValueFromResponse; object mode returns
    ''' the array directly after "Success".
    ''' </summary>
    Private Shared Function BuildPropsResponse(ByVal props As List(Of BrateRa.ClassProperty),
                                               ByVal convertPropertiesVersion As Integer,
                                               ByVal useProtobuf As Boolean) As Object
        If useProtobuf Then
            ' The True flag produces OAS_Property items that can then be serialized as one
            ' protobuf array.
            Dim outArray() As BrilaRel.OAS_Property = New ClassOASProperties().ConvertPropertiesToArray(props, convertPropertiesVersion, True)
            Dim result As New BrilaRel.Config_Values_Result
            Using ms As New MemoryStream()
                ProtoBuf.Serializer.Serialize(Of BrilaRel.OAS_Property())(ms, outArray)
                result.PackedValueFromResponse = ms.ToArray()
                result.Success = True
            End Using
            Return result
        Else
            ' Object mode uses the False flag and returns a pair: the status text "Success" and
            ' the converted properties.
            Return New Object() {"Success", New ClassOASProperties().ConvertPropertiesToArray(props, convertPropertiesVersion, False)}
        End If
    End Function

#End Region

End Class
