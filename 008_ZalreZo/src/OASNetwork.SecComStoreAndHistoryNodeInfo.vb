' Drains name/value batches queued by the OASFramework45 service and routes each value to
' buffering state or to the logging, alarm, history and recipe handlers. It also keeps the Secure
' Communications settings in a binary file, with a separate marker file that tells first creation
' apart from later removal. Finally, it maps the trend names in history updates to 1-based pen
' positions for one network node and remote host. ProcessValuesFromOASFramework45 swaps out the
' shared queue under a lock and then works only on its private snapshot. SecComStore must write
' and read its values in exactly the same order, and LoadOrMigrate is the startup entry that
' chooses between loading, resetting and first creation. ClassHistoryNetworkNodeInfo keeps
' parallel tag/pen arrays that grow across calls to AllDataUpdate.
Option Explicit On

Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO

Partial Class OASNetwork

    ''' <summary>
    ''' The state argument is never read. The m_InProcessValuesFromOASFramework45 flag makes a call
    ''' that overlaps a running one return without doing anything.
    ''' </summary>
    Private Shared Sub ProcessValuesFromOASFramework45(ByVal state As Object)

        If m_InProcessValuesFromOASFramework45 = False Then
            m_InProcessValuesFromOASFramework45 = True

            ' The counter goes up on every call that passes the guard, including calls that then
            ' find the queue empty.
            OASProcess.ThreadCountProcessValuesFromOASFramework45 = OASProcess.ThreadCountProcessValuesFromOASFramework45 + 1

            ' On an empty queue the flag is cleared before Exit Sub; otherwise every later call
            ' would skip its work.
            If m_ValuesFromOASFramework45.Count < 1 Then
                m_InProcessValuesFromOASFramework45 = False
                Exit Sub
            End If

            Try
                Dim ValueList() As Object

                ' The copy and the swap to a fresh empty queue happen inside one SyncLock, so the
                ' loop below works on the snapshot while values added afterwards land in the new
                ' queue.
                SyncLock m_ValuesFromOASFramework45
                    ReDim ValueList(m_ValuesFromOASFramework45.Count - 1)
                    m_ValuesFromOASFramework45.CopyTo(ValueList, 0)

                    m_ValuesFromOASFramework45 = New System.Collections.Concurrent.ConcurrentQueue(Of Object)
                End SyncLock

                For Each Value In ValueList
                    Dim ItemList() As Object = Value
                    ' Each batch is a flat Object array of alternating name and value. For
                    ' {"LastBufferTime", t, "ErrorLogs", errs}, NewCount is 2: pass 0 reads
                    ' indexes 0 and 1, and pass 1 reads indexes 2 and 3.
                    Dim NewCount As Integer = ItemList.GetLength(0) / 2
                    Dim Item, ItemName As String
                    Dim i, ii As Integer

                    For i = 0 To NewCount - 1
                        ' This inner Try swallows the failure of a single pair, such as a value of
                        ' the wrong type, so the remaining pairs and batches are still processed.
                        Try
                            ii = i * 2
                            ItemName = ItemList(ii)
                            ii = ii + 1
                            Select Case ItemName
                                Case "DataBufferingIsActive"
                                    DataBufferingIsActive_From45Service = ItemList(ii)
                                    ' The main flag is the OR of three sources. If the DB service
                                    ' still reports True when this service reports False,
                                    ' MainDataBufferingIsActive stays True.
                                    MainDataBufferingIsActive = (DataBufferingIsActive_FromDBService Or DataBufferingIsActive_From45Service Or DataBufferingIsActive_FromLocalService)
                                Case "InitialBufferTime"
                                    InitialBufferTime_From45Service = ItemList(ii)
                                Case "LastBufferTime"
                                    LastBufferTime_From45Service = ItemList(ii)
                                Case "AlarmBufferingIsActive"
                                    AlarmBufferingIsActive_From45Service = ItemList(ii)
                                    ' Alarm buffering combines only the DB service and this
                                    ' service.
                                    MainAlarmBufferingIsActive = (AlarmBufferingIsActive_FromDBService Or AlarmBufferingIsActive_From45Service)
                                Case "InitialAlarmBufferTime"
                                    InitialAlarmBufferTime_From45Service = ItemList(ii)
                                Case "LastAlarmBufferTime"
                                    LastAlarmBufferTime_From45Service = ItemList(ii)
                                Case "TransactionLogs"
                                    OASLogs.LogRawTransactions(ItemList(ii))
                                Case "ErrorLogs"
                                    OASLogs.LogRawOPCErrors(ItemList(ii))
                                Case "LogCustomStrings"
                                    OASLogs.LogRawCustomStrings(ItemList(ii))
                                Case "RecipeLogs"
                                    OASLogs.LogRawRecipes(ItemList(ii))
                                Case "SystemErrors"
                                    ' The value must be an Object array; any other type throws
                                    ' here and is dropped by the inner Catch.
                                    Dim SystemErrorList As Object() = ItemList(ii)
                                    OASLogs.LogRawSystemErrors(0, SystemErrorList)
                                Case "AlarmsToProcess"
                                    OASAlarms.RawAlarmsToProcess(ItemList(ii))
                                Case "HistoryDataResults"
                                    ProcessHistoryDataResults(ItemList(ii))
                                Case "HistoryAlarmResults"
                                    OASAlarms.ProcessHistoryAlarmResults(ItemList(ii))
                                    ' Once the alarm history results are handed over,
                                    ' ReadAlarmDBPendingBack_45 is cleared.
                                    ReadAlarmDBPendingBack_45 = False
                                Case "RecipeDataToReturn"
                                    OASRecipes.SetRecipeDataToReturn(ItemList(ii))
                                ' This name is matched but triggers no action. Names that match no
                                ' Case are ignored the same way.
                                Case "OASFramework45ServiceStopping"
                            End Select
                        Catch
                        End Try
                    Next
                Next
            Catch ex As Exception
                ' The outer Catch writes to the log only when m_LogErrors is True.
                If OASLogs.m_LogErrors = True Then
                    OASLogs.LogError("ModuleCommon: ProcessValuesFromOASFramework45: Main Exception: " & ex.Message)
                End If
            End Try

            ' Reached after both normal completion and a caught exception, so the guard never
            ' stays set after the early checks pass.
            m_InProcessValuesFromOASFramework45 = False
        End If
    End Sub

End Class

    '*******************************************************************************************
    'Secure Comms file (OAS.seccom)
    '*******************************************************************************************

    '*******************************************************************************************
    'Holds the Secure Communications settings in its own binary file (OAS.seccom).
    'On first run after this settings file is introduced, it creates OAS.seccom from the settings
    'that were already loaded from OAS.Options. A small marker file tells a file that never
    'existed apart from one that has been removed.
    'If OAS.seccom has gone missing again, every Secure Comms setting is reset to open (plaintext).
    '*******************************************************************************************
    Friend Module SecComStore
        ''' <summary>
        ''' The version is the first value in the file; LoadFromFile reads the remaining fields only
        ''' when it is 1 or higher.
        ''' </summary>
        Private Const FileVersion As Integer = 1
        Private Const SecComFileName As String = "OAS.seccom"
        ''' <summary>
        ''' The marker lives under CommonApplicationData\OAS, apart from the config directory, so
        ''' deleting OAS.seccom leaves the marker in place.
        ''' </summary>
        Private Const MarkerFileName As String = "seccom.state"

        'Only the plain value types that Save writes may be read back from OAS.seccom.
        Private NotInheritable Class SecComTypeBinder
            Inherits SerializationBinder

            ''' <summary>
            ''' Only typeName is checked and assemblyName is ignored. Any other type aborts
            ''' Deserialize with a SerializationException, which LoadOrMigrate catches and logs.
            ''' </summary>
            Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
                Select Case typeName
                    Case "System.Int32"
                        Return GetType(Integer)
                    Case "System.Boolean"
                        Return GetType(Boolean)
                    Case "System.String"
                        Return GetType(String)
                End Select
                Throw New SerializationException("Unexpected type in OAS.seccom: " & typeName)
            End Function
        End Class

        Private Function SecComPath() As String
            Return Path.Combine(OASSystem.configFilesDir, SecComFileName)
        End Function

        Private Function MarkerPath() As String
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "OAS", MarkerFileName)
        End Function

        Private Sub ResetToOpenDefaults()
            'Plaintext (open) defaults used when OAS.seccom has been removed.
            RESTWebUseSSL = False
            RESTWebCertWin = ""
            RESTWebCertFile = ""
            OASNetwork.RequireSecureREST = False
            OASNetwork.SecureBinaryEnabled = False
            OASNetwork.SecureTCPPortNumber = 58732
            OASNetwork.SecureBackupPortNumber = 58733
            OASNetwork.SecureBinaryMTLS = False
            OASNetwork.RequireSecureBinary = False
            OASNetwork.SecureMcpEnabled = False
            SecureMcpPort = 58731
            OASNetwork.RequireSecureMCP = False
        End Sub

        'Writes the Secure Communications settings to OAS.seccom
        Friend Sub Save()
            Try
                ' With no config directory set, nothing is written and no marker is created, so a
                ' later startup still counts as a first run.
                If String.IsNullOrEmpty(OASSystem.configFilesDir) Then Exit Sub
                If Directory.Exists(OASSystem.configFilesDir) = False Then Directory.CreateDirectory(OASSystem.configFilesDir)
                ' FileMode.Create replaces any existing file. The sequence of thirteen Serialize
                ' calls below is the file format, and LoadFromFile must read in the same order.
                Using fs As FileStream = New FileStream(SecComPath(), FileMode.Create)
                    Dim f As BinaryFormatter = New BinaryFormatter()
                    f.Serialize(fs, FileVersion)
                    f.Serialize(fs, RESTWebUseSSL)
                    f.Serialize(fs, RESTWebCertWin)
                    f.Serialize(fs, RESTWebCertFile)
                    f.Serialize(fs, OASNetwork.RequireSecureREST)
                    f.Serialize(fs, OASNetwork.SecureBinaryEnabled)
                    f.Serialize(fs, OASNetwork.SecureTCPPortNumber)
                    f.Serialize(fs, OASNetwork.SecureBackupPortNumber)
                    f.Serialize(fs, OASNetwork.SecureBinaryMTLS)
                    f.Serialize(fs, OASNetwork.RequireSecureBinary)
                    f.Serialize(fs, OASNetwork.SecureMcpEnabled)
                    f.Serialize(fs, SecureMcpPort)
                    f.Serialize(fs, OASNetwork.RequireSecureMCP)
                End Using
                ' The marker is written only after the file has been fully written, because an
                ' exception above jumps straight to the Catch.
                EnsureMarker()
            Catch ex As Exception
                OASLogs.LogSystemError(0, True, "Service", "SecureComms", "Save", 1, "Could not save the Secure Comms file (OAS.seccom): " & ex.Message)
            End Try
        End Sub

        'Records (on disk) that OAS.seccom has existed, so a later absence means someone removed it.
        Private Sub EnsureMarker()
            Try
                Dim Dir As String = Path.GetDirectoryName(MarkerPath())
                ' Errors here are swallowed, so a failed marker write goes unreported. A later
                ' missing OAS.seccom would then be treated as a first run rather than a removal.
                If Not String.IsNullOrEmpty(Dir) AndAlso Directory.Exists(Dir) = False Then Directory.CreateDirectory(Dir)
                ' Only the marker's existence is ever checked; its content is not read.
                If File.Exists(MarkerPath()) = False Then File.WriteAllText(MarkerPath(), "1")
            Catch
            End Try
        End Sub

        'On startup, loads OAS.seccom. If it exists it's loaded; if not but it has existed before,
        'it has been removed, so everything is reset to open (plaintext) and the file recreated.
        Friend Sub LoadOrMigrate()
            Try
                ' When the file exists it is loaded and the marker is ensured, which also gives a
                ' marker to installs that had the file before markers were written.
                If File.Exists(SecComPath()) Then
                    LoadFromFile()
                    EnsureMarker()
                Else
                    ' No file but a marker means the file was removed, so settings reset to open.
                    ' No file and no marker is a first run, and the values already loaded from
                    ' OAS.Options are kept.
                    If File.Exists(MarkerPath()) Then
                        OASLogs.LogSystemError(0, False, "Service", "SecureComms", "Reset", 1, "OAS.seccom was not found but had been created before — resetting all Secure Comms settings to open (plaintext) and recreating the file.")
                        ResetToOpenDefaults()
                    End If
                    ' Both no-file cases recreate OAS.seccom from the current values, and Save
                    ' also writes the marker.
                    Save()
                End If
            Catch ex As Exception
                ' LoadFromFile assigns one field at a time, so after a mid-file failure the fields
                ' already read keep the file's values and the rest keep the OAS.Options values.
                OASLogs.LogSystemError(0, True, "Service", "SecureComms", "Load", 1, "Could not load the Secure Comms file (OAS.seccom): " & ex.Message & " — using the settings already loaded from OAS.Options.")
            End Try
        End Sub

        Private Sub LoadFromFile()
            Using fs As FileStream = New FileStream(SecComPath(), FileMode.Open, FileAccess.Read)
                Dim f As BinaryFormatter = New BinaryFormatter()
                f.Binder = New SecComTypeBinder()
                ' Deserialize returns Object, and each assignment relies on implicit conversion. A
                ' version of 0 or below leaves every setting unchanged; any version above 1 reads
                ' the same twelve fields.
                Dim Version As Integer = f.Deserialize(fs)
                If Version >= 1 Then
                    RESTWebUseSSL = f.Deserialize(fs)
                    RESTWebCertWin = f.Deserialize(fs)
                    RESTWebCertFile = f.Deserialize(fs)
                    OASNetwork.RequireSecureREST = f.Deserialize(fs)
                    OASNetwork.SecureBinaryEnabled = f.Deserialize(fs)
                    OASNetwork.SecureTCPPortNumber = f.Deserialize(fs)
                    OASNetwork.SecureBackupPortNumber = f.Deserialize(fs)
                    OASNetwork.SecureBinaryMTLS = f.Deserialize(fs)
                    OASNetwork.RequireSecureBinary = f.Deserialize(fs)
                    OASNetwork.SecureMcpEnabled = f.Deserialize(fs)
                    SecureMcpPort = f.Deserialize(fs)
                    OASNetwork.RequireSecureMCP = f.Deserialize(fs)
                End If
            End Using
        End Sub
    End Module

    ''' <summary>
    ''' Tracks, for one network node and remote host pair, which trend names have been seen and
    ''' which pen position each one maps to.
    ''' </summary>
    Class ClassHistoryNetworkNodeInfo
        Dim m_NetworkNode As String
        Dim m_RemoteSCADAHostName As String
        ''' <summary>
        ''' m_PenIndexes and m_TagPaths are parallel arrays: entry k holds a trend name and the pen
        ''' position found when that name first appeared. Entries are only ever appended.
        ''' </summary>
        Dim m_PenIndexes() As Integer = {}
        ''' <summary>
        ''' Rebuilt on every trend update, with one pen position per name in that update.
        ''' </summary>
        Dim m_UpdateTrendPenIndexes() As Integer = {}
        Dim m_TagPaths() As String = {}
        Dim m_LastMatchingIndex As Integer

        Dim m_LicenseMode As Integer
        Dim m_WaitingForSyncConnection As Boolean = False
        Public ReadOnly Property NetworkNode As String
            Get
                Return m_NetworkNode
            End Get
        End Property
        Public ReadOnly Property RemoteSCADAHostName As String
            Get
                Return m_RemoteSCADAHostName
            End Get
        End Property
        Public Property WaitingForSyncConnection As Boolean
            Get
                Return m_WaitingForSyncConnection
            End Get
            Set(value As Boolean)
                m_WaitingForSyncConnection = value
            End Set
        End Property
        Public ReadOnly Property PenIndexes As Integer()
            Get
                Return m_PenIndexes
            End Get
        End Property
        Public ReadOnly Property UpdateTrendPenIndexes As Integer()
            Get
                Return m_UpdateTrendPenIndexes
            End Get
        End Property
        Public ReadOnly Property LastMatchingIndex As Integer
            Get
                Return m_LastMatchingIndex
            End Get
        End Property

        Public Property LicenseMode As Integer
            Get
                Return m_LicenseMode
            End Get
            Set(value As Integer)
                m_LicenseMode = value
            End Set
        End Property
        Sub New(NetworkNode As String, RemoteSCADAHostName As String)
            m_NetworkNode = NetworkNode
            m_RemoteSCADAHostName = RemoteSCADAHostName
        End Sub

        ''' <summary>
        ''' Reads the message kind from trendData(2), the matching index from trendData(1) and the
        ''' name count from trendData(4), then reads the names from trendData(12) onward. For each
        ''' name it stores the matching pen position.
        ''' </summary>
        Friend Sub AllDataUpdate(ByVal trendData As Object(), ByRef Pens() As Pen)
            Dim x As Integer
            Dim i As Integer
            Dim ii As Integer
            Dim iii As Integer
            Dim Item As Integer
            Dim p As Pen
            Dim LastIndex As Integer
            Dim NewCount As Integer
            Dim TrendName As String
            Dim TagMatched As Boolean
            Dim ListCount As Integer
            Dim NetworkNodeName, RemoteSCADAHostName, ShortTagName As String

            Item = CInt(trendData(2))

            ' Kinds other than 3 and 4 leave all state unchanged.
            If Item = 3 Or Item = 4 Then
                'trend data to process
                x = 12
                m_LastMatchingIndex = CInt(trendData(1))
                NewCount = CInt(trendData(4))
                ' A count of 0 gives an empty array, because ReDim with an upper bound of -1
                ' creates zero elements.
                ReDim m_UpdateTrendPenIndexes(NewCount - 1)
                For i = 0 To NewCount - 1
                    m_UpdateTrendPenIndexes(i) = 0
                Next

                If NewCount >= 1 Then
                    For itemCount = 0 To NewCount - 1
                        TagMatched = False
                        TrendName = CStr(trendData(x + itemCount))

                        ' A linear search of earlier names decides whether this name is new to
                        ' this node.
                        For ii = 0 To m_TagPaths.GetLength(0) - 1
                            If TrendName = m_TagPaths(ii) Then
                                TagMatched = True
                                Exit For
                            End If
                        Next

                        i = 0
                        LastIndex = 0
                        ' i counts pens from 1, so a LastIndex of 0 means no pen matched. Example:
                        ' if the second pen matches "A" and no pen matches "B", the update array
                        ' becomes {2, 0}.
                        For Each p In Pens
                            i = i + 1
                            ' Kind 3 parses each pen's HistoryTag and also requires the node and
                            ' remote host to match this instance. Kind 4 parses TagPath and
                            ' compares only the short name.
                            If Item = 3 Then
                                GetNetworkNodeAndRemoteSCADAHostAndTagFromTag(p.HistoryTag, NetworkNodeName, RemoteSCADAHostName, ShortTagName)
                                If NetworkNodeName = m_NetworkNode And RemoteSCADAHostName = m_RemoteSCADAHostName Then
                                    If TrendName = ShortTagName Then
                                        LastIndex = i
                                        Exit For
                                    End If
                                End If
                            Else
                                GetNetworkNodeAndRemoteSCADAHostAndTagFromTag(p.TagPath, NetworkNodeName, RemoteSCADAHostName, ShortTagName)
                                If TrendName = ShortTagName Then
                                    LastIndex = i
                                    Exit For
                                End If
                            End If
                        Next

                        m_UpdateTrendPenIndexes(itemCount) = LastIndex

                        ' Only new names are appended. A name seen before keeps its first pen
                        ' position in m_PenIndexes even if the pens have since changed.
                        If TagMatched = False Then
                            ' The new upper bound equals the old length, which grows each array by
                            ' one slot for the entry written below.
                            ReDim Preserve m_PenIndexes(m_PenIndexes.GetLength(0))
                            ReDim Preserve m_TagPaths(m_TagPaths.GetLength(0))
                            m_TagPaths(m_TagPaths.GetLength(0) - 1) = TrendName
                            m_PenIndexes(m_PenIndexes.GetLength(0) - 1) = LastIndex
                        End If
                    Next
                End If
            End If
        End Sub
        ''' <summary>
        ''' Example: "\\PC1\RemoteSCADAHosting.Site.Tag" gives node "PC1", host "Site" and short
        ''' name "Tag", and returns "PC1.RemoteSCADAHost.Site". AllDataUpdate uses only the ByRef
        ''' outputs.
        ''' </summary>
        Private Function GetNetworkNodeAndRemoteSCADAHostAndTagFromTag(ByVal TagName As String, ByRef NetworkNodeName As String, _
                                                               ByRef RemoteSCADAHostingName As String, _
                                                               ByRef ShortTagName As String) As String
            Dim SourceTagSplitter() As String
            Dim SourceTagSplitter2() As String
            Dim ReturnString As String
            Dim tidx As Integer
            Dim Idx As Integer

            Try
                tidx = 0
                Dim Result As String
                Result = TagName
                ' A tag shorter than two characters makes Substring throw, and the Catch then
                ' clears every output.
                If Result.Substring(0, 2) = "\\" Then
                    SourceTagSplitter = Result.Split("\")

                    If SourceTagSplitter.GetLength(0) > 2 Then
                        NetworkNodeName = SourceTagSplitter(2)
                        ' Splitting "\\PC1\…" gives "", "", "PC1", and so on. tidx = 3 + 3 = 6
                        ' strips the two leading backslashes, the node name and the following
                        ' backslash.
                        tidx = 3 + NetworkNodeName.Length
                    Else
                        tidx = 0
                        NetworkNodeName = "localhost"
                    End If
                Else
                    tidx = 0
                    NetworkNodeName = "localhost"
                End If

                Result = Result.Remove(0, tidx)

                Idx = Result.IndexOf("RemoteSCADAHosting.")

                If Idx > -1 Then
                    ' 19 is the length of "RemoteSCADAHosting.", so everything up to and including
                    ' that prefix is removed.
                    Result = Result.Remove(0, Idx + 19)

                    SourceTagSplitter2 = Result.Split(".")

                    If SourceTagSplitter2.GetLength(0) > 1 Then
                        RemoteSCADAHostingName = SourceTagSplitter2(0)
                        ' The short name is everything after the first dot, so it can itself
                        ' contain dots.
                        ShortTagName = Result.Remove(0, RemoteSCADAHostingName.Length + 1)
                    Else
                        RemoteSCADAHostingName = ""
                        NetworkNodeName = ""
                        ShortTagName = ""
                        ' With no dot after the prefix there is no host/tag split, so every output
                        ' is cleared.
                        Return ""
                    End If
                Else
                    RemoteSCADAHostingName = ""
                    ' Without the prefix the host is empty, and the short name is the rest after
                    ' any node part.
                    ShortTagName = Result
                End If

                If ShortTagName = "" Then
                    RemoteSCADAHostingName = ""
                    NetworkNodeName = ""
                    ShortTagName = ""
                    Return ""
                End If

                ReturnString = NetworkNodeName & ".RemoteSCADAHost." & RemoteSCADAHostingName
            Catch
                RemoteSCADAHostingName = ""
                NetworkNodeName = ""
                ShortTagName = ""
                ReturnString = ""
            End Try

            Return ReturnString
        End Function
    End Class
