Imports System.Globalization
Imports Lextm.SharpSnmpLib

' ================================================================================
' OASSNMP — engine backend for browsing an SNMP agent.
'
' The browse is DRIVER-bound: the driver's configured agent settings (address /
' community / timeout / v3) are reused. The GUI hands down the driver name; the
' engine looks the settings up from the driver's DriverPropertySet and builds an
' SNMPAgentClient.
'
' The walk itself is budgeted (wall-clock budget) and the whole result is capped
' (MaxResults). The wire call returns the walked rows flattened, each with its
' dictionary resolution, plus every distinct OID's Kind / Access / Units /
' Enums / Description as a side table.
' ================================================================================
Friend Class OASSNMP

    ' Wire shape of one walked row: dotted OID, dictionary Oid, Module, Name,
    ' InstanceRoot, Syntax (the type-code name), Value.
    Friend Const RowFields As Integer = 7
    ' Wire shape of one distinct OID's object data: Oid, Kind, Access, Units, Enums, Description.
    Friend Const ObjectFields As Integer = 6

    Friend Const DefaultMaxResults As Integer = 2000
    Friend Const MaxMaxResults As Integer = 20000
    Private Const WalkBudgetSeconds As Integer = 60

    ''' <summary>Secure wrapper. Returns Object() {Result, Flat rows, Flat object data, Truncated, Message}.</summary>
    Friend Shared Function SecureSNMPBrowse(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal Values() As Object, ByVal CallDirectly As Boolean, ByVal UseProtobuf As Boolean) As Object
        Try
            Dim tempstring As String = ""
            ' The user is checked before the driver or agent is touched. A failure returns the
            ' two-element error form.
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "BrowseOPCServers", tempstring, False) = False Then
                Return New Object() {"Error", "Invalid Security Access for browsing SNMP agents" & vbCrLf & vbCrLf & tempstring}
            End If
            Return localSNMPBrowse(Values)
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("OASSNMP: SecureSNMPBrowse: Main Exception: " & ex.Message)
            Return New Object() {"Error", "Error returning SNMP browse values"}
        End Try
    End Function

    ''' <summary>Actual browse. Values(0)=action, (1)=driver name, (2)=root OID (dotted), (3)=MaxResults (optional).</summary>
    Private Shared Function localSNMPBrowse(ByVal Values() As Object) As Object()
        Dim driverName As String = CStr(Values(1))
        ' Appending "" turns Nothing into "" before Trim. A leading dot is dropped, so
        ' ".1.3.6.1" is accepted.
        Dim rootText As String = (CStr(Values(2)) & "").Trim().TrimStart("."c)
        If rootText = "" Then rootText = "1.3.6.1.2.1" ' walk the MIB-2 subtree if no root given.
        Dim maxResults As Integer = DefaultMaxResults
        ' A non-numeric or out-of-range value makes CInt throw. Like a Values array that is
        ' too short, this reaches the generic error in SecureSNMPBrowse.
        If Values.Length > 3 AndAlso Values(3) IsNot Nothing Then maxResults = CInt(Values(3))
        ' Clamped to 1..MaxMaxResults, so 0 becomes 1 and 50000 becomes 20000.
        maxResults = Math.Max(1, Math.Min(MaxMaxResults, maxResults))

        Dim rootOid As ObjectIdentifier
        Try
            ' Only dotted numbers parse here. Object names are not resolved.
            rootOid = New ObjectIdentifier(rootText)
        Catch
            Return New Object() {"Error", """" & rootText & """ is not a numeric OID."}
        End Try

        Dim found As New List(Of Variable)()
        Dim message As String = ""
        Dim truncated As Boolean = False
        Dim walkErr As String = WalkDriverAgent(driverName, rootOid, maxResults, found, message, truncated)
        If walkErr <> "" Then Return New Object() {"Error", walkErr}

        ' Flatten to wire arrays. Per row: dotted OID, the dictionary resolution
        ' (Oid, Module, Name, InstanceRoot), syntax and value. Per distinct OID:
        ' its object data, each OID once.
        Dim flat As New List(Of String)(found.Count * RowFields)
        Dim objData As New List(Of String)()
        Dim seenOids As New HashSet(Of String)(StringComparer.Ordinal)
        For Each v As Variable In found
            Dim dotted As String = v.Id.ToString()
            Dim instanceRoot As String = ""
            Dim entry As SNMPMibDictionary.Entry = SNMPMibDictionary.Resolve(dotted, instanceRoot)
            Dim valueText As String = FormatValue(v.Data, entry)
            flat.Add(dotted)
            flat.Add(If(entry Is Nothing, "", entry.Oid))
            flat.Add(If(entry Is Nothing, "", entry.ModuleName))
            flat.Add(If(entry Is Nothing, "", entry.Name))
            flat.Add(instanceRoot)
            flat.Add(v.Data.TypeCode.ToString())
            flat.Add(valueText)

            ' Instances of one object, such as several table rows, share a dictionary Oid, so
            ' its object data is sent only once.
            If entry IsNot Nothing AndAlso seenOids.Add(entry.Oid) Then
                objData.Add(entry.Oid)
                objData.Add(entry.Kind)
                objData.Add(entry.Access)
                objData.Add(entry.Units)
                ' Each pair is rendered name(number), for example "up(1), down(2)".
                objData.Add(If(entry.Enums Is Nothing, "", String.Join(", ", entry.Enums.Select(Function(kv) kv.Value & "(" & kv.Key & ")"))))
                objData.Add(entry.Description)
            End If
        Next
        ' A dictionary load problem is reported alongside a successful result rather than
        ' failing the browse.
        If SNMPMibDictionary.LoadError <> "" Then message = (message & " " & SNMPMibDictionary.LoadError).Trim()

        ' Success returns five elements and errors return two, so callers must check element 0
        ' first.
        Return New Object() {"Success", flat.ToArray(), objData.ToArray(), truncated, message}
    End Function

    ''' <summary>Resolve the driver's agent settings into a DriverPropertySet.</summary>
    ''' <summary>Walks the named SNMP driver's agent from root into found with the driver's settings; "" or the error text.</summary>
    Friend Shared Function WalkDriverAgent(ByVal driverName As String, ByVal root As ObjectIdentifier, ByVal maxResults As Integer, ByVal found As List(Of Variable), ByRef message As String, ByRef truncated As Boolean) As String
        Dim ps As DriverPropertySet = Nothing
        Dim perr As String = DriverSettings(driverName, ps)
        If perr <> "" Then Return perr

        Dim client As SNMPAgentClient
        Try
            client = ClientFor(ps)
        Catch ex2 As Exception
            Return "Cannot use the driver's agent settings: " & ex2.Message
        End Try
        Return WalkSubtree(client, root, maxResults, ps.SNMP_MaxRepetitions, WalkBudgetSeconds, found, message, truncated)
    End Function

    Friend Shared Function DriverSettings(ByVal driverName As String, ByRef ps As DriverPropertySet) As String
        ' Returning from inside SyncLock still releases the lock. The property set is read
        ' while the collection is locked.
        SyncLock DriverInterfaceManager.Instance.m_DriverInterfaces
            If Not DriverInterfaceManager.Instance.m_DriverInterfaces.ContainsKey(driverName) Then Return "Driver Interface does not exist."
            Dim di As ClassDriverInterface = TryCast(DriverInterfaceManager.Instance.m_DriverInterfaces.Item(driverName), ClassDriverInterface)
            ' A value of another class fails TryCast and is reported as not SNMP.
            If di Is Nothing OrElse di.DriverTypeAsString <> "SNMP" Then Return "Driver type is not SNMP."
            ps = di.GetPropertySet()
        End SyncLock
        Return ""
    End Function

    ''' <summary>Build an SNMPAgentClient from a driver's DriverPropertySet.</summary>
    Friend Shared Function ClientFor(ByVal ps As DriverPropertySet) As SNMPAgentClient
        ' Missing or unrecognised persisted protocol text falls back to v2c, SHA1 and AES128.
        Return New SNMPAgentClient( _
            SNMPAgentClient.ResolveEndPoint(ps.IPAddress, ps.SNMP_Port), _
            ParseEnum(ps.SNMP_Version, ClassOASProperties.SNMPVersions.v2c), _
            ps.SNMP_ReadCommunity, ps.SNMP_WriteCommunity, _
            ps.SNMP_V3User, _
            ParseEnum(ps.SNMP_V3AuthProtocol, ClassOASProperties.SNMPAuthProtocols.SHA1), ps.SNMP_V3AuthPassword, _
            ParseEnum(ps.SNMP_V3PrivProtocol, ClassOASProperties.SNMPPrivProtocols.AES128), ps.SNMP_V3PrivPassword, _
            ps.SNMP_V3ContextName, ps.SNMP_Timeout, ps.NumberOfRetries)
    End Function

    ''' <summary>
    ''' Walk a subtree with GETNEXT (v1) or GETBULK (v2c/v3), stopping at the first
    ''' OID outside the root subtree, endOfMibView, the MaxResults cap, or the
    ''' wall-clock budget.
    ''' </summary>
    ''' <returns>  "" on completion (possibly truncated), else an error message.</returns>
    Friend Shared Function WalkSubtree(ByVal client As SNMPAgentClient, ByVal root As ObjectIdentifier, ByVal maxResults As Integer, ByVal maxRepetitions As Integer, ByVal budgetSeconds As Integer, ByVal found As List(Of Variable), ByRef message As String, ByRef truncated As Boolean) As String
        ' SNMP v1 has no GETBULK, so v1 walks one GETNEXT per request.
        Dim useBulk As Boolean = (client.Version <> VersionCode.V1)
        ' Clamped to 1..50 whatever the driver stores, so 0 becomes 1 and 200 becomes 50.
        Dim repetitions As Integer = Math.Max(1, Math.Min(50, maxRepetitions))
        ' The deadline is checked only between requests, so a request already started is not
        ' cut short by it.
        Dim deadline As DateTime = DateTime.UtcNow.AddSeconds(budgetSeconds)
        Dim nextOid As ObjectIdentifier = root
        Do
            If found.Count >= maxResults Then
                truncated = True
                message = "Stopped after " & maxResults.ToString() & " values - browse a smaller branch to see the rest."
                Exit Do
            End If
            If DateTime.UtcNow > deadline Then
                truncated = True
                message = "Stopped after " & budgetSeconds.ToString() & " seconds (" & found.Count.ToString() & " values) - the agent is slow; browse a smaller branch."
                Exit Do
            End If

            Dim r As SNMPAgentClient.Result
            If useBulk Then
                ' No non-repeaters: the single OID repeats up to the clamped repetition count.
                r = client.GetBulk(New ObjectIdentifier() {nextOid}, 0, repetitions)
            Else
                r = client.GetNext(New ObjectIdentifier() {nextOid})
            End If
            If Not r.Answered Then
                ' A silent agent with nothing collected yet is a connection or credential
                ' problem. After some values it ends as a truncated partial result.
                If found.Count = 0 Then
                    Return r.Message & ". Check the driver's address, community / v3 credentials, and that the agent allows this engine."
                End If
                truncated = True
                message = "The agent stopped answering after " & found.Count.ToString() & " values: " & r.Message
                Exit Do
            End If
            If r.ErrorStatus <> 0 Then
                ' v1: noSuchName just means the walk ran off the end of the tree.
                If client.Version = VersionCode.V1 AndAlso r.ErrorStatus = 2 Then Exit Do
                ' Otherwise it is a real error. If we already collected values, end
                ' gracefully with what we have rather than throwing it all away.
                If found.Count <> 0 Then
                    truncated = True
                    message = "The agent answered " & r.Message & " after " & found.Count.ToString() & " values; the walk was stopped."
                    Exit Do
                End If
                Return "The agent answered " & r.Message & "."
            End If

            ' An empty variable list ends the walk normally, without marking it truncated.
            Dim stop_ As Boolean = (r.Variables.Count = 0)
            For Each v As Variable In r.Variables
                ' endOfMibView marks the end of the walk.
                If v.Data.TypeCode = SnmpType.EndOfMibView Then
                    stop_ = True
                    Exit For
                End If
                ' Past the requested subtree: stop without including it (not an error).
                If Not IsUnder(root, v.Id) Then
                    stop_ = True
                    Exit For
                End If
                ' The agent must walk strictly increasing OIDs. A non-increasing one
                ' (duplicate / backward) would make the walk loop on the same subtree
                ' forever, so reject it explicitly.
                If CompareOid(v.Id, nextOid) <= 0 Then
                    truncated = True
                    message = "The agent returned OIDs out of order at " & v.Id.ToString() & "; the walk was stopped."
                    stop_ = True
                    Exit For
                End If
                found.Add(v)
                nextOid = v.Id
                ' Reaching the cap mid-batch drops the rest of that batch, and the next loop
                ' pass then sets truncated and the message.
                If found.Count >= maxResults Then Exit For
            Next
            If stop_ Then Exit Do
        Loop
        Return ""
    End Function

    ''' <summary>Presentation text for the wire: the enumeration name when an Integer32 value resolves to one, a readable duration for TimeTicks, else the raw value.</summary>
    Friend Shared Function FormatValue(ByVal data As ISnmpData, ByVal e As SNMPMibDictionary.Entry) As String
        Dim o As Object = ClassSNMPChannel.ToOASValue(data)
        ' Invariant culture keeps number text, and so the enum key lookup, independent of the
        ' server locale.
        Dim raw As String = Convert.ToString(o, CultureInfo.InvariantCulture)

        If data.TypeCode = SnmpType.Integer32 AndAlso e IsNot Nothing AndAlso e.Enums IsNot Nothing Then
            Dim name As String = Nothing
            ' Enum keys are the number as text, so the lookup uses the invariant-culture
            ' string of the value.
            If e.Enums.TryGetValue(raw, name) Then Return name & " (" & raw & ")"
        End If

        ' TimeTicks (centiseconds): append a readable duration.
        If data.TypeCode = SnmpType.TimeTicks Then
            ' Centiseconds to milliseconds: 123456 ticks is 1234.56 s, shown as "123456
            ' (0.00:20:34)".
            Return raw & " (" & TimeSpan.FromMilliseconds(CDbl(o) * 10).ToString("d\.hh\:mm\:ss", CultureInfo.InvariantCulture) & ")"
        End If

        Return raw
    End Function

    ''' <summary>Parse a persisted enum name into T, falling back to the supplied default.</summary>
    Friend Shared Function ParseEnum(Of T As Structure)(ByVal text As String, ByVal fallback As T) As T
        Dim v As T
        ' Matching is case-insensitive. Numeric text is also accepted by Enum.TryParse.
        If Not String.IsNullOrEmpty(text) AndAlso System.Enum.TryParse(text, True, v) Then Return v
        Return fallback
    End Function

    ''' <summary>True when <paramref name="oid"/> is deeper in the tree than <paramref name="root"/> and begins with it.</summary>
    Friend Shared Function IsUnder(ByVal root As ObjectIdentifier, ByVal oid As ObjectIdentifier) As Boolean
        Dim r() As UInteger = root.ToNumerical()
        Dim o() As UInteger = oid.ToNumerical()
        ' Strictly deeper, so the root itself is not under itself. Under 1.3.6.1.2.1,
        ' 1.3.6.1.2.1.1.1.0 is true and 1.3.6.1.2.2.1 is false at index 5.
        If o.Length <= r.Length Then Return False
        For i As Integer = 0 To r.Length - 1
            If r(i) <> o(i) Then Return False
        Next
        Return True
    End Function

    ''' <summary>Numeric OID ordering (-1 / 0 / 1). Used to detect an agent that does not walk in increasing order.</summary>
    Private Shared Function CompareOid(ByVal a As ObjectIdentifier, ByVal b As ObjectIdentifier) As Integer
        Dim an() As UInteger = a.ToNumerical()
        Dim bn() As UInteger = b.ToNumerical()
        Dim n As Integer = Math.Min(an.Length, bn.Length)
        For i As Integer = 0 To n - 1
            If an(i) <> bn(i) Then Return If(an(i) < bn(i), -1, 1)
        Next
        ' Numeric, not textual, ordering: 1.3.10 sorts after 1.3.9. On a shared prefix the
        ' shorter OID sorts first, so 1.3.6 comes before 1.3.6.1.
        Return an.Length.CompareTo(bn.Length)
    End Function

End Class
