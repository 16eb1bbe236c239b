' Handles AB Logix and AB Smart browse requests for a named driver, returning either the list of
' PLC programs in a controller or the tags in one program. SecureABBrowse checks the user's right
' to browse, then localABBrowse copies the driver's IP address, backplane, slot and processor
' type, builds a connection string and runs the request on a ClassLogixBrowse instance. Instances
' are cached per driver name in a shared dictionary. A program browse always replaces the cached
' instance, and a tag browse reuses it only after a successful program browse on the same
' connection. ClearBrowseCache closes and drops every cached instance. Depending on UseProtobuf,
' errors come back either as a BrilaRel.AB_Browse_Result with ErrorString set or as a two-element
' array whose first item is "Error".
#If TARGET_OS_WINDOWS = 1 Then

Imports System.Text
Imports ASCommStd
Imports BrateRa

Friend Class OASAB
    ' Cache browse instances by driver+server so GetPLCPrograms and GetTags share the same connection
    ' Keyed by Values(1) = ControllerName (driver name)
    Private Shared m_ABBrowseByDriver As New Dictionary(Of String, Object)
    ' Lifecycle tracking for debugging
    Private Shared m_BrowseCallCount As Integer = 0

    ''' <summary>
    ''' Get a browse instance for a controller/processor. Returns dictionary of PLC programs in controller or tags in program. 
    ''' </summary>
    Friend Shared Function SecureABBrowse(SecUserName As String, SecPasswordEncrypted As String, Values() As Object, CallDirectly As Boolean, UseProtobuf As Boolean)

        ' Track call count for lifecycle debugging
        m_BrowseCallCount += 1
        ' The counter is shared by all callers and is only reported to the log, and only when
        ' AB/Siemens transaction logging is on.
        If OASLogs.m_LogTransactionsABandSiemens Then OASLogs.LogTransaction(">>> SecureABBrowse CALLED - Call #" & m_BrowseCallCount.ToString() & " at " & DateTime.Now.ToString("HH:mm:ss.fff"))

        ' Two-slot error array (indices 0 and 1), used only by the exception path below for
        ' non-protobuf callers.
        Dim LocalValues(1) As String

        Try

            Dim ErrorString As String = ""
            ' The rights check uses the "BrowseOPCServers" permission. Any text left in
            ' ErrorString by the check is appended to the denial message after a blank line.
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "BrowseOPCServers", ErrorString, False) Then

                ' UseProtobuf picks the result shape on every return path, so a caller always gets
                ' back the same kind of object it asked for.
                If UseProtobuf Then
                    Dim Result As New BrilaRel.AB_Browse_Result
                    Result.ErrorString = "Invalid Security Access for browsing OPC Servers" & vbCrLf & vbCrLf & ErrorString
                    Return Result
                End If
                Return New Object() {"Error", "Invalid Security Access for browsing OPC Servers" & vbCrLf & vbCrLf & ErrorString}
            End If

            ' All caching and connection handling happen in localABBrowse. This method only adds
            ' the rights check and a last-resort error result.
            Return localABBrowse(Values, UseProtobuf)

        Catch ex As Exception
            ' Only the exception message is logged, and the caller gets a fixed text without the
            ' exception details.
            If (OASLogs.m_LogErrors) Then OASLogs.LogError("ModuleCommon: ABBrowse: Main Exception: " & ex.Message)

            If UseProtobuf Then
                Dim Result As New BrilaRel.AB_Browse_Result
                Result.ErrorString = "Error returning AB Browse values"
                Return Result
            End If
            LocalValues(0) = "Error"
            LocalValues(1) = "Error returning AB Browse values"
            Return LocalValues

        End Try

    End Function
    ''' <summary>
    ''' Local AB Browse function
    ''' </summary>
    Private Shared Function localABBrowse(Values() As Object, UseProtobuf As Boolean)

        ' Two-slot error array for non-protobuf callers: index 0 holds "Error" and index 1 holds
        ' the message.
        Dim LocalValues(1) As Object

        Try

            ' Values layout: 0 is the browse timeout in seconds, 1 is the driver name, 2 is True
            ' for a tag browse, and 3 is the program whose tags are wanted. A shorter array or a
            ' value that cannot be converted throws, and the Catch turns that into an error
            ' result.
            Dim BrowseTimeoutSeconds As Integer = Values(0)
            Dim ControllerName As String = Values(1)
            Dim GetVariables As Boolean = Values(2)
            Dim ProgramName As String = Values(3)

            ' Log browse request details
            If OASLogs.m_LogTransactionsABandSiemens Then
                OASLogs.LogTransaction($">>> localABBrowse: Driver={ControllerName}, GetVariables={GetVariables.ToString()}")
            End If

            Dim ClassPointer As ClassDriverInterface

            Dim ServerAddress As String = ""
            Dim BackPlane As String = ""
            Dim CPUSlot As String = ""
            Dim LogixProcessorType As ABlogixProcessorTypes

            ' The driver dictionary is locked only while the settings are copied into locals.
            ' Everything after End SyncLock works on those copies.
            SyncLock DriverInterfaceManager.Instance.m_DriverInterfaces

                If DriverInterfaceManager.Instance.m_DriverInterfaces.ContainsKey(ControllerName) Then

                    ClassPointer = DriverInterfaceManager.Instance.m_DriverInterfaces(ControllerName)

                    ' Only these two driver type strings can be browsed. Any other configured
                    ' driver gets an error result without touching the cache.
                    If ClassPointer.DriverTypeAsString = "ABLogix" OrElse ClassPointer.DriverTypeAsString = "ABSmart" Then

                        ServerAddress = ClassPointer.IPAddress
                        BackPlane = ClassPointer.BackPlane.ToString()
                        CPUSlot = ClassPointer.CPUSlot.ToString()

                        ' The processor type chosen here decides the connection string format
                        ' further down.
                        LogixProcessorType = ClassPointer.ABlogixProcessorType

                    Else
                        If UseProtobuf Then
                            Dim Result As New BrilaRel.AB_Browse_Result
                            Result.ErrorString = "Driver type is not AB Logix or AB Smart.  Browsing is not support to AB Classic PLCs."
                            Return Result
                        End If
                        LocalValues(0) = "Error"
                        LocalValues(1) = "Driver type is not AB Logix.  Browsing is not support to AB Classic PLCs."
                        Return LocalValues
                    End If

                Else
                    If UseProtobuf Then
                        Dim Result As New BrilaRel.AB_Browse_Result
                        Result.ErrorString = "Driver Interface does not exist."
                        Return Result
                    End If
                    LocalValues(0) = "Error"
                    LocalValues(1) = "Driver Interface does not exist."
                    Return LocalValues

                End If


            End SyncLock


            ' Build Connection String
            Dim ConnectionString As String
            ' Micro800 connects by address alone. Other processors add backplane and slot, so
            ' backplane 1 and slot 0 give the address followed by ",1,0". This string is also the
            ' cache key for detecting a changed connection.
            If LogixProcessorType = ABlogixProcessorTypes.Micro800 Then
                ConnectionString = ServerAddress
            Else
                ConnectionString = ServerAddress & "," & BackPlane & "," & CPUSlot
            End If

            Dim Browse As ClassLogixBrowse = Nothing

            ' Determine if we need to create a new instance or reuse cached one
            ' For GetPLCPrograms (GetVariables=False), always create fresh to ensure connection to correct PLC
            ' For GetTags (GetVariables=True), we can try to reuse if previous browse succeeded
            Dim NeedNewInstance As Boolean = False

            ' Log cache state before lock
            If OASLogs.m_LogTransactionsABandSiemens Then
                ' The cache check in this block takes its own short lock, so the logged "contains
                ' driver" value can differ from what the main lock below finds.
                Dim SB As New StringBuilder
                SB.AppendLine("ABBrowse Details:")
                SB.AppendLine($"  Driver Name: {ControllerName}")
                SB.AppendLine($"  IP Address: {ServerAddress}")
                SB.AppendLine($"  Connection String: {ConnectionString}")
                Dim CacheHasDriver As Boolean
                SyncLock m_ABBrowseByDriver
                    CacheHasDriver = m_ABBrowseByDriver.ContainsKey(ControllerName)
                End SyncLock
                SB.AppendLine($"  Cache contains driver: {CacheHasDriver.ToString()}")
                OASLogs.LogTransaction(SB.ToString)
            End If

            ' Every read and write of the cache happens under this lock. It decides between
            ' reusing the cached instance, replacing it, or returning an error.
            SyncLock m_ABBrowseByDriver

                ' Check for cached instance with matching connection
                If m_ABBrowseByDriver.ContainsKey(ControllerName) Then
                    ' The dictionary stores values as Object, so the entry is cast back to read
                    ' its connection string and instance.
                    Dim CachedEntry As BrowseCacheEntry = CType(m_ABBrowseByDriver(ControllerName), BrowseCacheEntry)
                    If OASLogs.m_LogTransactionsABandSiemens Then
                        OASLogs.LogTransaction($"ABBrowse: Found cached entry, ConnectionString={CachedEntry.ConnectionString}, BrowseSucceeded={CachedEntry.Browse.BrowseSucceeded.ToString()}")
                    End If

                    ' Check if connection changed (different IP/backplane/slot)
                    If CachedEntry.ConnectionString <> ConnectionString Then
                        ' Connection changed - need new instance
                        If OASLogs.m_LogTransactionsABandSiemens Then
                            OASLogs.LogTransaction($"ABBrowse: Connection changed - clearing cache")
                        End If
                        ' Close errors are swallowed so that the stale entry is always removed and
                        ' replaced.
                        Try
                            CachedEntry.Browse.Close()
                        Catch
                            ' Ignore close errors
                        End Try
                        m_ABBrowseByDriver.Remove(ControllerName)
                        NeedNewInstance = True

                    ElseIf Not GetVariables Then
                        ' GetPLCPrograms call - always create fresh instance to ensure we connect to the correct PLC
                        If OASLogs.m_LogTransactionsABandSiemens Then
                            OASLogs.LogTransaction($"ABBrowse: GetPLCPrograms requested - creating fresh instance")
                        End If
                        ' Waits for any tag browse still running on this instance.
                        SyncLock CachedEntry.Browse
                            ' The cache lock is still held here. While this request waits for a
                            ' running tag browse to release the instance, every other browse
                            ' request waits at the cache lock too.
                            Try
                                CachedEntry.Browse.Close()
                            Catch
                                ' Ignore close errors
                            End Try
                        End SyncLock
                        m_ABBrowseByDriver.Remove(ControllerName)
                        NeedNewInstance = True

                    ElseIf CachedEntry.Browse.BrowseSucceeded Then
                        ' GetTags call and previous browse succeeded - reuse cached instance
                        Browse = CachedEntry.Browse
                        If OASLogs.m_LogTransactionsABandSiemens Then
                            OASLogs.LogTransaction("ABBrowse: Using cached instance for GetTags")
                        End If
                    Else
                        ' GetTags call but previous browse failed - return error
                        ' User must browse PLC programs first
                        Try
                            ' The failed instance is closed and removed. A following tag request
                            ' then finds no entry and creates a fresh instance instead of getting
                            ' this error again.
                            CachedEntry.Browse.Close()
                        Catch
                            ' Ignore close errors
                        End Try
                        m_ABBrowseByDriver.Remove(ControllerName)
                        If OASLogs.m_LogTransactionsABandSiemens Then
                            OASLogs.LogTransaction("ABBrowse: Previous browse failed - returning error")
                        End If
                        If UseProtobuf Then
                            Dim Result As New BrilaRel.AB_Browse_Result
                            Result.ErrorString = "Please browse PLC programs first before selecting tags."
                            Return Result
                        End If
                        LocalValues(0) = "Error"
                        LocalValues(1) = "Please browse PLC programs first before selecting tags."
                        Return LocalValues
                    End If
                Else
                    ' No cached entry
                    If OASLogs.m_LogTransactionsABandSiemens Then
                        OASLogs.LogTransaction("ABBrowse: No cached entry - need new instance")
                    End If
                    ' This branch also serves tag requests, so a tag browse can run on a newly
                    ' created instance that has had no program browse.
                    NeedNewInstance = True
                End If

                ' Create new instance if needed
                If NeedNewInstance Then
                    If OASLogs.m_LogTransactionsABandSiemens Then
                        OASLogs.LogTransaction("ABBrowse: Creating NEW ClassLogixBrowse instance")
                    End If
                    ' The new instance is cached before any browse runs on it, so a concurrent
                    ' request for the same driver sees it at once.
                    Browse = New ClassLogixBrowse(ConnectionString)
                    m_ABBrowseByDriver(ControllerName) = New BrowseCacheEntry(Browse, ConnectionString)
                End If

                ' A tag browse holds the instance so it is not closed while in use.
                If GetVariables Then System.Threading.Monitor.Enter(Browse)

            End SyncLock

            ' Execute the browse operation
            If OASLogs.m_LogTransactionsABandSiemens Then
                ' From here on the cache lock is no longer held, so the network browse does not
                ' block requests for other drivers.
                OASLogs.LogTransaction($"ABBrowse: Executing {If(GetVariables, "GetTags", "GetPLCPrograms")}")
            End If

            Dim BrowseResult As Object

            ' The Monitor on the instance was entered inside the cache lock. The Finally releases
            ' it even when GetTags throws, so a later program browse waiting on this instance can
            ' go ahead.
            If GetVariables Then
                Try
                    BrowseResult = Browse.GetTags(ProgramName, UseProtobuf)
                Finally
                    System.Threading.Monitor.Exit(Browse)
                End Try
            Else
                ' A program browse holds no lock on the instance while it runs.
                BrowseResult = Browse.GetPLCPrograms(UseProtobuf)

                ' After GetPLCPrograms, check if browse succeeded - remove from cache if it failed
                If OASLogs.m_LogTransactionsABandSiemens Then
                    OASLogs.LogTransaction($"ABBrowse: GetPLCPrograms returned, BrowseSucceeded={Browse.BrowseSucceeded.ToString()}")
                End If
                ' A failed program browse is dropped from the cache, so the next tag request
                ' cannot reuse a broken connection.
                If Not Browse.BrowseSucceeded Then
                    SyncLock m_ABBrowseByDriver
                        ' The identity check makes sure only this call's own instance is closed.
                        ' If another request has already replaced the entry, the replacement stays
                        ' in place.
                        If m_ABBrowseByDriver.ContainsKey(ControllerName) AndAlso CType(m_ABBrowseByDriver(ControllerName), BrowseCacheEntry).Browse Is Browse Then
                            Try
                                Browse.Close()
                            Catch
                                ' Ignore close errors
                            End Try
                            m_ABBrowseByDriver.Remove(ControllerName)
                            If OASLogs.m_LogTransactionsABandSiemens Then
                                OASLogs.LogTransaction("ABBrowse: Browse FAILED - removed from cache")
                            End If
                        End If
                    End SyncLock
                Else
                    If OASLogs.m_LogTransactionsABandSiemens Then
                        OASLogs.LogTransaction("ABBrowse: Browse SUCCEEDED - keeping in cache")
                    End If
                End If
            End If

            If OASLogs.m_LogTransactionsABandSiemens Then
                OASLogs.LogTransaction($"<<< ABBrowse: Returning result")
            End If

            ' The result object from ClassLogixBrowse is passed through unchanged, whichever form
            ' UseProtobuf selected.
            Return BrowseResult

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localABBrowse: Main Exception: " & ex.Message)
            If OASLogs.m_LogTransactionsABandSiemens Then OASLogs.LogTransaction($"ABBrowse: EXCEPTION: {ex.Message}")
            If UseProtobuf Then
                Dim Result As New BrilaRel.AB_Browse_Result
                ' The exception message is included in the text returned to the caller as well as
                ' in the logs.
                Result.ErrorString = "Error: " & ex.Message
                Return Result
            End If
            ' A new array is allocated here, so the returned error never contains slots filled
            ' earlier in this call.
            LocalValues = New Object(1) {}
            LocalValues(0) = "Error"
            LocalValues(1) = "Error: " & ex.Message
            Return LocalValues

        End Try

    End Function

    ''' <summary>
    ''' Closes every cached browse instance, then empties the cache. The next browse for any driver
    ''' will create a new instance.
    ''' </summary>
    Friend Shared Sub ClearBrowseCache()
        SyncLock m_ABBrowseByDriver
            ' The keys are copied into a list, and the loop reads entries from that copy.
            For Each Key As Object In New List(Of Object)(m_ABBrowseByDriver.Keys)
                Dim Entry = TryCast(m_ABBrowseByDriver(CStr(Key)), BrowseCacheEntry)
                Try
                    ' TryCast and ?. skip values that are not entries or have no instance. Close
                    ' errors are swallowed so every remaining entry is still attempted.
                    If Entry IsNot Nothing Then Entry.Browse?.Close()
                Catch
                End Try
            Next
            m_ABBrowseByDriver.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Pairs a browse instance with the connection string it was built from, so localABBrowse can
    ''' tell when the IP address, backplane or slot of a driver has changed.
    ''' </summary>
    Private Class BrowseCacheEntry
        Public Browse As ClassLogixBrowse
        Public ConnectionString As String

        Public Sub New(browse As ClassLogixBrowse, connectionString As String)
            Me.Browse = browse
            Me.ConnectionString = connectionString
        End Sub
    End Class

End Class
#End If
