' Holds the write and storage settings of ClassDB: retry and timeout limits, bulk copy sizing, CSV
' file naming and cleanup, database provider and connection targets, and the tag list used for
' data change logging. Most setters normalise the incoming value, compare it with the backing
' field while the old value is still there, store it, and set SendAllParameters to True only when
' the value really changed. A few setters raise PropertyChanged as well or instead. DataChangeTags
' and DataChangeTagsWithAlias are two views of one shared array of ClassTagNamesWithAlias. Their
' failures are logged through LogSystemError with flags, so that a later recovery is logged once.
#Region "Imports"
Imports System.Data.SqlClient
Imports System.Threading
Imports Newtonsoft.Json
Imports BrateRa
Imports System.IO
Imports System.Data.Common
Imports MongoDB.Driver
Imports MongoDB.Bson
Imports MongoDB.Bson.Serialization.Attributes
Imports System.Security.Cryptography
#End Region

Partial Public Class ClassDB
    Implements System.Runtime.Serialization.ISerializable

#Region "Properties"

    ''' <summary>
    ''' The change test runs before the assignment because it needs the old field value. Setting the
    ''' same value again leaves SendAllParameters as it was.
    ''' </summary>
    Public Property StoredProcedureLogging() As Boolean
        Get
            Return m_StoredProcedureLogging
        End Get
        Set(ByVal Value As Boolean)
                Dim SendParameters As Boolean = False
                ' SendAllParameters is only ever set to True in this file and never cleared here,
                ' so a no-op assignment cannot cancel a pending flag.
                If m_StoredProcedureLogging <> Value Then
                    SendParameters = True
                End If
                m_StoredProcedureLogging = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' Follows the usual pattern: a real change raises the SendAllParameters flag and assigning the
    ''' current value does nothing beyond the store.
    ''' </summary>
    Public Property UseGetAppLock() As Boolean
        Get
            Return m_UseGetAppLock
        End Get
        Set(ByVal Value As Boolean)
                Dim SendParameters As Boolean = False
                If m_UseGetAppLock <> Value Then
                    SendParameters = True
                End If
                m_UseGetAppLock = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' Boolean toggle with change detection; no other field is touched when it flips.
    ''' </summary>
    Public Property MultipleWriteWithTableLock() As Boolean
        Get
            Return m_MultipleWriteWithTableLock
        End Get
        Set(ByVal Value As Boolean)
                Dim SendParameters As Boolean = False
                If m_MultipleWriteWithTableLock <> Value Then
                    SendParameters = True
                End If
                m_MultipleWriteWithTableLock = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as MultipleWriteWithTableLock; the two flags are stored independently and no
    ''' combination of them is rejected here.
    ''' </summary>
    Public Property MultipleWriteWithFireEvents() As Boolean
        Get
            Return m_MultipleWriteWithFireEvents
        End Get
        Set(ByVal Value As Boolean)
                Dim SendParameters As Boolean = False
                If m_MultipleWriteWithFireEvents <> Value Then
                    SendParameters = True
                End If
                m_MultipleWriteWithFireEvents = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' A negative batch size is forced to 0 before the comparison. For example, with 0 stored,
    ''' setting -50 clamps to 0, compares equal and raises no flag.
    ''' </summary>
    Public Property BulkCopyBatchSize() As Integer
        Get
            Return m_BulkCopyBatchSize
        End Get
        Set(ByVal Value As Integer)
                ' Clamping happens first so that the stored value is never below 0. There is no
                ' upper bound.
                If Value < 0 Then Value = 0
                Dim SendParameters As Boolean = False
                If m_BulkCopyBatchSize <> Value Then
                    SendParameters = True
                End If
                m_BulkCopyBatchSize = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' Negative timeouts become 0. Because the clamp precedes the change test, any negative input
    ''' counts as 0 when deciding whether to flag.
    ''' </summary>
    Public Property BulkCopyTimeout() As Integer
        Get
            Return m_BulkCopyTimeout
        End Get
        Set(ByVal Value As Integer)
                If Value < 0 Then Value = 0
                Dim SendParameters As Boolean = False
                If m_BulkCopyTimeout <> Value Then
                    SendParameters = True
                End If
                m_BulkCopyTimeout = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' General timeout with the same lower bound of 0 and no upper bound.
    ''' </summary>
    Public Property Timeout() As Integer
        Get
            Return m_Timeout
        End Get
        Set(ByVal Value As Integer)
                If Value < 0 Then Value = 0
                Dim SendParameters As Boolean = False
                If m_Timeout <> Value Then
                    SendParameters = True
                End If
                m_Timeout = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' A retry count below zero is stored as 0. For example, -1 becomes 0, and that is a change
    ''' only if the stored value was not already 0.
    ''' </summary>
    Public Property NumberOfRetries() As Integer
        Get
            Return m_NumberOfRetries
        End Get
        Set(ByVal Value As Integer)
                If Value < 0 Then Value = 0
                Dim SendParameters As Boolean = False
                If m_NumberOfRetries <> Value Then
                    SendParameters = True
                End If
                m_NumberOfRetries = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' Double value clamped at 0, with fractions kept as given, so 0.5 stays 0.5. The change test
    ''' is an exact Double equality.
    ''' </summary>
    Public Property RetryWaitTime() As Double
        Get
            Return m_RetryWaitTime
        End Get
        Set(ByVal Value As Double)
                If Value < 0 Then Value = 0
                Dim SendParameters As Boolean = False
                If m_RetryWaitTime <> Value Then
                    SendParameters = True
                End If
                m_RetryWaitTime = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' Negative reconnect times are stored as 0, using the same clamp-then-compare order as the
    ''' other numeric settings.
    ''' </summary>
    Public Property ReconnectTime() As Integer
        Get
            Return m_ReconnectTime
        End Get
        Set(ByVal Value As Integer)
                If Value < 0 Then Value = 0
                Dim SendParameters As Boolean = False
                If m_ReconnectTime <> Value Then
                    SendParameters = True
                End If
                m_ReconnectTime = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' Lower bound of 0 and no upper bound; the clamped value is what gets compared and stored.
    ''' </summary>
    Public Property MultipleWriteLimit() As Integer
        Get
            Return m_MultipleWriteLimit
        End Get
        Set(ByVal Value As Integer)
                If Value < 0 Then Value = 0
                Dim SendParameters As Boolean = False
                If m_MultipleWriteLimit <> Value Then
                    SendParameters = True
                End If
                m_MultipleWriteLimit = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' Plain Boolean toggle that raises the SendAllParameters flag on change.
    ''' </summary>
    Public Property CreatePrimaryIndexForEventLogging() As Boolean
        Get
            Return m_CreatePrimaryIndexForEventLogging
        End Get
        Set(ByVal Value As Boolean)
                Dim SendParameters As Boolean = False
                If m_CreatePrimaryIndexForEventLogging <> Value Then
                    SendParameters = True
                End If
                m_CreatePrimaryIndexForEventLogging = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' SendParameters has no initialiser here, but a VB Boolean local starts as False, so the
    ''' behaviour matches the other setters.
    ''' </summary>
    Public Property KeepItemsOnScanWhenDisabled() As Boolean
        Get
            Return m_KeepItemsOnScanWhenDisabled
        End Get
        Set(ByVal Value As Boolean)
                Dim SendParameters As Boolean
                If Value <> m_KeepItemsOnScanWhenDisabled Then
                    SendParameters = True
                End If
                m_KeepItemsOnScanWhenDisabled = Value
                If SendParameters Then
                    ' The notification is raised under the name LoggingActive rather than this
                    ' property's own name, and it is raised before SendAllParameters is set.
                    PropertyChanged("LoggingActive")
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' Boolean toggle; only a real change raises the flag.
    ''' </summary>
    Public Property DisableLoggingInitialValuesOnActive() As Boolean
        Get
            Return m_DisableLoggingInitialValuesOnActive
        End Get
        Set(ByVal Value As Boolean)
                Dim SendParameters As Boolean
                If Value <> m_DisableLoggingInitialValuesOnActive Then
                    SendParameters = True
                End If
                m_DisableLoggingInitialValuesOnActive = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' Boolean toggle with the same change test as DisableLoggingInitialValuesOnActive.
    ''' </summary>
    Public Property DisableLoggingNullValues() As Boolean
        Get
            Return m_DisableLoggingNullValues
        End Get
        Set(ByVal Value As Boolean)
                Dim SendParameters As Boolean
                If Value <> m_DisableLoggingNullValues Then
                    SendParameters = True
                End If
                m_DisableLoggingNullValues = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' Read view that returns only the tag names from the shared alias array and drops the aliases.
    ''' </summary>
    Public Property DataChangeTags() As String()
        Get
            ' The array is sized to the stored count minus one. When the store is empty that bound
            ' is -1, which gives a zero-length array, so an empty list reads back as an empty
            ' array and not Nothing.
            Dim ReturnArray(m_DataChangeTagsWithAlias.GetLength(0) - 1) As String

            If m_DataChangeTagsWithAlias.GetLength(0) > 0 Then
                ' Copies names by position, so the returned order matches the stored order.
                For Index As Integer = 0 To ReturnArray.GetLength(0) - 1
                    ReturnArray(Index) = m_DataChangeTagsWithAlias(Index).TagName
                Next
            End If

            Return ReturnArray
        End Get
        Set(ByVal Value As String())

            ' Any exception is logged and swallowed, so the caller never sees the failure
            ' directly; m_SystemErrorProcess6 remembers it.
            Try
                Dim TempBoolean As Boolean = False
                ' Nothing clears the list. The notification is sent only if there were entries
                ' before, so clearing an already empty list stays silent.
                If Value Is Nothing Then
                    If Not m_DataChangeTagsWithAlias Is Nothing AndAlso m_DataChangeTagsWithAlias.GetLength(0) > 0 Then
                        TempBoolean = True
                    End If
                    ' ReDim with -1 leaves a zero-length array rather than Nothing, which keeps
                    ' the GetLength calls elsewhere working.
                    ReDim m_DataChangeTagsWithAlias(-1)
                    If TempBoolean Then
                        SetDataChangeTagsWithAliasChanged()
                        PropertyChanged("DataChangeTags")
                    End If
                    Return
                End If

                ' A different count is treated as a change straight away, without comparing names.
                If Value.GetLength(0) <> m_DataChangeTagsWithAlias.GetLength(0) Then
                    SetDataChangeTagsWithAliasChanged()
                    TempBoolean = True
                Else
                    ' With equal counts, the incoming names go into a set and the code checks that
                    ' every stored name appears in it. A difference in order alone is not flagged:
                    ' stored {A,B} and new {B,A} raise nothing.
                    Dim TempDictionaryObject As New Collections.Generic.Dictionary(Of String, Object)
                    For Each ItemValue As String In Value
                        If Not TempDictionaryObject.ContainsKey(ItemValue) Then
                            TempDictionaryObject.Add(ItemValue, ItemValue)
                        End If
                    Next
                    For Each Temp1Value As ClassTagNamesWithAlias In m_DataChangeTagsWithAlias
                        If Not TempDictionaryObject.ContainsKey(Temp1Value.TagName) Then
                            SetDataChangeTagsWithAliasChanged()
                            TempBoolean = True
                            Exit For
                        End If
                    Next
                End If

                ' The array is rebuilt from Value whether or not a change was detected. Each alias
                ' is set equal to its tag name, so any aliases set earlier through
                ' DataChangeTagsWithAlias are replaced.
                ReDim m_DataChangeTagsWithAlias(Value.GetLength(0) - 1)
                Dim Index As Integer
                For Index = 0 To Value.GetLength(0) - 1
                    m_DataChangeTagsWithAlias(Index) = New ClassTagNamesWithAlias(Value(Index), Value(Index))
                Next

                ' Removes duplicate tag names after the rebuild. For example, {"A","B","A"} first
                ' yields three entries, and FoundDuplicate then shrinks them to two, one per
                ' distinct name.
                Dim TempDictionary As New Collections.Generic.Dictionary(Of String, Object)
                Dim FoundDuplicate As Boolean = False
                For Each Temp1Value As ClassTagNamesWithAlias In m_DataChangeTagsWithAlias
                    If Not TempDictionary.ContainsKey(Temp1Value.TagName) Then
                        TempDictionary.Add(Temp1Value.TagName, Temp1Value.AliasName)
                    Else
                        FoundDuplicate = True
                    End If
                Next
                If FoundDuplicate Then
                    ' Rebuilt from the dictionary, so its size is the distinct-name count; the
                    ' aliases come from the stored values, which equal the names here.
                    ReDim m_DataChangeTagsWithAlias(TempDictionary.Count - 1)
                    Index = 0
                    For Each kvp As KeyValuePair(Of String, Object) In TempDictionary
                        m_DataChangeTagsWithAlias(Index) = New ClassTagNamesWithAlias(kvp.Key, CStr(kvp.Value))
                        Index += 1
                    Next
                End If

                ' The count and name checks above set TempBoolean, and only then are listeners
                ' notified under the name DataChangeTags.
                If TempBoolean Then
                    SetDataChangeTagsWithAliasChanged()
                    PropertyChanged("DataChangeTags")
                End If
                ' After an earlier failure has set the flag, the first successful run logs one
                ' recovery message and clears the flag, so OK is not logged on every call.
                If m_SystemErrorProcess6 Then
                    m_SystemErrorProcess6 = False
                    LogSystemError(0, False, "DataLog", m_Name, "Process - 006", 6, "ClassDB: DataChangeTags: Main OK", False, False, "")
                End If

            Catch ex As Exception
                ' The exception text is passed to LogSystemErrorWithStack, and the flag is then
                ' set so that the next successful run logs a recovery.
                LogSystemErrorWithStack(0, True, "DataLog", m_Name, "Process - 006", 6, "ClassDB: DataChangeTags: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                m_SystemErrorProcess6 = True
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Flattened pair view: tag and alias alternate, so two stored entries (T1,A1),(T2,A2) read as
    ''' {"T1","A1","T2","A2"}.
    ''' </summary>
    Public Property DataChangeTagsWithAlias() As String()
        Get
            Try
                ' Upper bound is twice the count minus one. An empty store gives -1 and so a
                ' zero-length array.
                Dim ReturnArray(m_DataChangeTagsWithAlias.GetLength(0) * 2 - 1) As String

                If m_DataChangeTagsWithAlias.GetLength(0) > 0 Then
                    Dim ArrayValue As Integer = 0
                    For Index As Integer = 0 To m_DataChangeTagsWithAlias.GetLength(0) - 1
                        ReturnArray(ArrayValue) = m_DataChangeTagsWithAlias(Index).TagName
                        ArrayValue += 1
                        ReturnArray(ArrayValue) = m_DataChangeTagsWithAlias(Index).AliasName
                        ArrayValue += 1
                    Next
                End If
                ' Recovery for the getter is tracked separately from the setter, through its own
                ' m_SystemErrorGetParameters1 flag.
                If m_SystemErrorGetParameters1 Then
                    m_SystemErrorGetParameters1 = False
                    LogSystemError(0, False, "DataLog", m_Name, "GetParameters - 001", 1, "ClassDB: DataChangeTagsWithAlias: Main OK", False, False, "")
                End If
                Return ReturnArray
            Catch ex As Exception
                LogSystemErrorWithStack(0, True, "DataLog", m_Name, "GetParameters - 001", 1, "ClassDB: DataChangeTagsWithAlias: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                m_SystemErrorGetParameters1 = True
                ' On failure the getter returns Nothing, which differs from the empty array
                ' returned for an empty list.
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As String())
            ' Expects a flat array of tag/alias pairs in the same layout the getter produces.
            Try
                Dim Index As Integer
                Dim TempBoolean As Boolean = False
                ' Nothing and an empty array both clear the list, and each notifies only if
                ' something was stored before.
                If Value Is Nothing Then
                    If Not m_DataChangeTagsWithAlias Is Nothing AndAlso m_DataChangeTagsWithAlias.GetLength(0) > 0 Then
                        TempBoolean = True
                    End If
                    ReDim m_DataChangeTagsWithAlias(-1)
                    If TempBoolean Then
                        SetDataChangeTagsWithAliasChanged()
                        PropertyChanged("DataChangeTags")
                    End If
                    Return
                End If

                If Value.GetLength(0) < 1 Then
                    If Not m_DataChangeTagsWithAlias Is Nothing AndAlso m_DataChangeTagsWithAlias.GetLength(0) > 0 Then
                        TempBoolean = True
                    End If
                    ReDim m_DataChangeTagsWithAlias(-1)
                    If TempBoolean Then
                        SetDataChangeTagsWithAliasChanged()
                        PropertyChanged("DataChangeTags")
                    End If
                    Return
                End If

                ' This is floating-point division, so an odd-length input such as 5 elements gives
                ' 2.5, which never equals a whole count and is always treated as a change.
                If Value.GetLength(0) / 2 <> m_DataChangeTagsWithAlias.GetLength(0) Then
                    TempBoolean = True
                Else
                    '2)Check event logging if no important data change have been detected
                    Dim TempDictionary As New Collections.Generic.Dictionary(Of String, Object)
                    ' Maps each stored pair, keyed as tag, underscore, alias, to its position so
                    ' that the incoming pairs can be matched by both content and order.
                    For Index = 0 To m_DataChangeTagsWithAlias.GetLength(0) - 1
                        If Not TempDictionary.ContainsKey(m_DataChangeTagsWithAlias(Index).TagName & "_" & m_DataChangeTagsWithAlias(Index).AliasName) Then
                            TempDictionary.Add(m_DataChangeTagsWithAlias(Index).TagName & "_" & m_DataChangeTagsWithAlias(Index).AliasName, Index)
                        End If
                    Next
                    Dim ValueIndex As Integer = 0 'Iterate trough Value
                    ' Walks the input in pairs. Any missing pair, or a pair at a different
                    ' position, counts as a change: with stored (T1,A1),(T2,A2), input
                    ' {"T2","A2","T1","A1"} finds key T2_A2 at index 1, not 0, and stops.
                    For Index = 0 To Value.GetLength(0) \ 2 - 1
                        ' With an odd length, integer division \ 2 skips the trailing lone
                        ' element, so ValueIndex + 1 stays within the array.
                        If Not TempDictionary.ContainsKey(Value(ValueIndex) & "_" & Value(ValueIndex + 1)) Then
                            TempBoolean = True
                            Exit For
                        Else
                            If CInt(TempDictionary(Value(ValueIndex) & "_" & Value(ValueIndex + 1))) <> Index Then
                                TempBoolean = True
                                Exit For
                            End If
                        End If
                        ValueIndex += 2
                    Next
                End If

                ' Unlike DataChangeTags, the array is left untouched when no change was found, so
                ' assigning identical pairs keeps the existing instances.
                If TempBoolean Then '2)Check event logging if no important data change have been detected
                    Dim TempDictionaryObject As New Collections.Generic.Dictionary(Of String, Object)
                    Dim TagNameCollection As New List(Of Object)
                    Dim AliasNameCollection As New List(Of Object)
                    Dim ValueIndex As Integer = 0 'Iterate trough Value
                    For Index = 0 To Value.GetLength(0) \ 2 - 1
                        ' Duplicates are found by alias, not by tag name, and the first pair wins.
                        ' For example, {"T1","X","T2","X"} keeps only (T1,X), while the same tag
                        ' under two different aliases keeps both pairs.
                        If Not TempDictionaryObject.ContainsKey(Value(ValueIndex + 1)) Then '1)Find duplicates
                            TempDictionaryObject.Add(Value(ValueIndex + 1), Value(ValueIndex))
                            TagNameCollection.Add(Value(ValueIndex))
                            AliasNameCollection.Add(Value(ValueIndex + 1))
                        End If
                        ValueIndex += 2
                    Next

                    ' TagNameCollection and AliasNameCollection grow in step, so a given index
                    ' refers to the same pair in both lists.
                    If TagNameCollection.Count > 0 Then
                        ReDim m_DataChangeTagsWithAlias(TagNameCollection.Count - 1)
                        For Index = 0 To TagNameCollection.Count - 1
                            m_DataChangeTagsWithAlias(Index) = New ClassTagNamesWithAlias(CStr(TagNameCollection(Index)), CStr(AliasNameCollection(Index)))
                        Next
                    Else
                        ReDim m_DataChangeTagsWithAlias(-1)
                    End If
                    ' Listeners are told under the name DataChangeTags, the same name the other
                    ' view uses, so both views share one notification.
                    SetDataChangeTagsWithAliasChanged()
                    PropertyChanged("DataChangeTags")
                End If
                ' Clears the setter's failure flag after a successful run and logs the recovery
                ' once.
                If m_SystemErrorSetParameters4 Then
                    m_SystemErrorSetParameters4 = False
                    LogSystemError(0, False, "DataLog", m_Name, "SetParameters - 004", 4, "ClassDB: DataChangeTagsWithAlias: Main OK", False, False, "")
                End If
            Catch ex As Exception
                ' The failure is logged with a stack frame and remembered; the method does not
                ' rethrow.
                LogSystemErrorWithStack(0, True, "DataLog", m_Name, "SetParameters - 004", 4, "ClassDB: DataChangeTagsWithAlias: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                m_SystemErrorSetParameters4 = True
            End Try

        End Set
    End Property

    ''' <summary>
    ''' Boolean toggle with change detection.
    ''' </summary>
    Public Property CreateOnlyOneRecord() As Boolean
        Get
            Return m_CreateOnlyOneRecord
        End Get
        Set(ByVal Value As Boolean)
                Dim SendParameters As Boolean = False
                If m_CreateOnlyOneRecord <> Value Then
                    SendParameters = True
                End If
                m_CreateOnlyOneRecord = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' The TimeSpan is stored as given, with no range check, so negative values or values of a day
    ''' or more are accepted and compared exactly.
    ''' </summary>
    Public Property TimeOfDayToLogData() As TimeSpan
        Get
            Return m_TimeOfDayToLogData
        End Get
        Set(ByVal Value As TimeSpan)
                Dim SendParameters As Boolean = False
                If m_TimeOfDayToLogData <> Value Then
                    SendParameters = True
                End If
                m_TimeOfDayToLogData = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' Boolean toggle; raises the flag only on change.
    ''' </summary>
    Public Property SetDateAndTimeToPreviousDay() As Boolean
        Get
            Return m_SetDateAndTimeToPreviousDay
        End Get
        Set(ByVal Value As Boolean)
                Dim SendParameters As Boolean = False
                If m_SetDateAndTimeToPreviousDay <> Value Then
                    SendParameters = True
                End If
                m_SetDateAndTimeToPreviousDay = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' Stored independently of RemoveOldDataDays; neither setter reads the other.
    ''' </summary>
    Public Property RemoveOldData() As Boolean
        Get
            Return m_RemoveOldData
        End Get
        Set(ByVal Value As Boolean)
                Dim SendParameters As Boolean = False
                If m_RemoveOldData <> Value Then
                    SendParameters = True
                End If
                m_RemoveOldData = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' The minimum is 1 instead of 0. For example, 0 or -5 becomes 1, and that counts as a change
    ''' only if 1 was not already stored.
    ''' </summary>
    Public Property RemoveOldDataDays() As Integer
        Get
            Return m_RemoveOldDataDays
        End Get
        Set(ByVal Value As Integer)
                ' Clamping precedes the comparison, so any value below 1 behaves exactly like
                ' setting 1.
                If Value < 1 Then Value = 1
                Dim SendParameters As Boolean = False
                If m_RemoveOldDataDays <> Value Then
                    SendParameters = True
                End If
                m_RemoveOldDataDays = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' Separate switch from RemoveOldData, so CSV cleanup and database cleanup are toggled
    ''' independently.
    ''' </summary>
    Public Property RemoveOldCSVFiles() As Boolean
        Get
            Return m_RemoveOldCSVFiles
        End Get
        Set(ByVal Value As Boolean)
                Dim SendParameters As Boolean = False
                If m_RemoveOldCSVFiles <> Value Then
                    SendParameters = True
                End If
                m_RemoveOldCSVFiles = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' Same lower bound of 1 as RemoveOldDataDays, applied before the change test.
    ''' </summary>
    Public Property RemoveOldCSVFilesDays() As Integer
        Get
            Return m_RemoveOldCSVFilesDays
        End Get
        Set(ByVal Value As Integer)
                If Value < 1 Then Value = 1
                Dim SendParameters As Boolean = False
                If m_RemoveOldCSVFilesDays <> Value Then
                    SendParameters = True
                End If
                m_RemoveOldCSVFilesDays = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' Boolean toggle that raises the flag on change.
    ''' </summary>
    Public Property UseDateAndTimeField() As Boolean
        Get
            Return m_UseDateAndTimeField
        End Get
        Set(ByVal Value As Boolean)
                Dim SendParameters As Boolean = False
                If m_UseDateAndTimeField <> Value Then
                    SendParameters = True
                End If
                m_UseDateAndTimeField = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' Stored independently of QueryString and InsertIfQueryRecordsDoNotExist; this setter checks
    ''' no combination of them.
    ''' </summary>
    Public Property UpdateWithQueryString() As Boolean
        Get
            Return m_UpdateWithQueryString
        End Get
        Set(ByVal Value As Boolean)
                Dim SendParameters As Boolean = False
                If m_UpdateWithQueryString <> Value Then
                    SendParameters = True
                End If
                m_UpdateWithQueryString = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' Boolean toggle with change detection.
    ''' </summary>
    Public Property InsertIfQueryRecordsDoNotExist() As Boolean
        Get
            Return m_InsertIfQueryRecordsDoNotExist
        End Get
        Set(ByVal Value As Boolean)
                Dim SendParameters As Boolean = False
                If m_InsertIfQueryRecordsDoNotExist <> Value Then
                    SendParameters = True
                End If
                m_InsertIfQueryRecordsDoNotExist = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' VB string &lt;&gt; treats Nothing and an empty string as equal, so replacing "" with
    ''' Nothing, or the reverse, raises no flag.
    ''' </summary>
    Public Property QueryString() As String
        Get
            Return m_QueryString
        End Get
        Set(ByVal Value As String)
                Dim SendParameters As Boolean = False
                If m_QueryString <> Value Then
                    SendParameters = True
                End If
                m_QueryString = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' Raises both the named PropertyChanged notification and the SendAllParameters flag, in that
    ''' order.
    ''' </summary>
    Public Property UseTagValueForQueryString() As Boolean
        Get
            Return m_UseTagValueForQueryString
        End Get
        Set(ByVal Value As Boolean)
                Dim SendParameters As Boolean = False
                If Value <> m_UseTagValueForQueryString Then
                    SendParameters = True
                End If
                m_UseTagValueForQueryString = Value
                If SendParameters Then
                    PropertyChanged("UseTagValueForQueryString")
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' String comparison follows the VB rule that Nothing equals an empty string. A real change
    ''' both notifies and raises the flag.
    ''' </summary>
    Public Property TagForQueryString() As String
        Get
            Return m_TagForQueryString
        End Get
        Set(ByVal Value As String)
                Dim SendParameters As Boolean = False
                If m_TagForQueryString <> Value Then
                    SendParameters = True
                End If
                m_TagForQueryString = Value
                If SendParameters Then
                    PropertyChanged("TagForQueryString")
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' Boolean toggle; the comparison is written Value-first, but the result is the same as in the
    ''' other setters.
    ''' </summary>
    Public Property CreateAndVerifyTable() As Boolean
        Get
            Return m_CreateAndVerifyTable
        End Get
        Set(ByVal Value As Boolean)
                Dim SendParameters As Boolean = False
                If Value <> m_CreateAndVerifyTable Then
                    SendParameters = True
                End If
                m_CreateAndVerifyTable = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' Switches CSV output; it is stored independently of LogToDB.
    ''' </summary>
    Public Property LogToCSV() As Boolean
        Get
            Return m_LogToCSV
        End Get
        Set(ByVal Value As Boolean)
                Dim SendParameters As Boolean = False
                If Value <> m_LogToCSV Then
                    SendParameters = True
                End If
                m_LogToCSV = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' The Append...ToCSVFileName switches each hold one flag. This file enforces no dependency or
    ''' exclusion between them.
    ''' </summary>
    Public Property AppendYearToCSVFileName() As Boolean
        Get
            Return m_AppendYearToCSVFileName
        End Get
        Set(ByVal Value As Boolean)
                Dim SendParameters As Boolean = False
                If Value <> m_AppendYearToCSVFileName Then
                    SendParameters = True
                End If
                m_AppendYearToCSVFileName = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' Boolean toggle for the month part of the CSV file name.
    ''' </summary>
    Public Property AppendMonthToCSVFileName() As Boolean
        Get
            Return m_AppendMonthToCSVFileName
        End Get
        Set(ByVal Value As Boolean)
                Dim SendParameters As Boolean = False
                If Value <> m_AppendMonthToCSVFileName Then
                    SendParameters = True
                End If
                m_AppendMonthToCSVFileName = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' Boolean toggle for the day part of the CSV file name.
    ''' </summary>
    Public Property AppendDayToCSVFileName() As Boolean
        Get
            Return m_AppendDayToCSVFileName
        End Get
        Set(ByVal Value As Boolean)
                Dim SendParameters As Boolean = False
                If Value <> m_AppendDayToCSVFileName Then
                    SendParameters = True
                End If
                m_AppendDayToCSVFileName = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' Boolean toggle, kept separate from the year, month and day switches.
    ''' </summary>
    Public Property AppendDateToCSVFileName() As Boolean
        Get
            Return m_AppendDateToCSVFileName
        End Get
        Set(ByVal Value As Boolean)
                Dim SendParameters As Boolean = False
                If Value <> m_AppendDateToCSVFileName Then
                    SendParameters = True
                End If
                m_AppendDateToCSVFileName = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' Boolean toggle for the hour part of the CSV file name.
    ''' </summary>
    Public Property AppendHourToCSVFileName() As Boolean
        Get
            Return m_AppendHourToCSVFileName
        End Get
        Set(ByVal Value As Boolean)

                Dim SendParameters As Boolean = False
                If Value <> m_AppendHourToCSVFileName Then
                    SendParameters = True
                End If
                m_AppendHourToCSVFileName = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' Boolean toggle for the minute part of the CSV file name.
    ''' </summary>
    Public Property AppendMinuteToCSVFileName() As Boolean
        Get
            Return m_AppendMinuteToCSVFileName
        End Get
        Set(ByVal Value As Boolean)
                Dim SendParameters As Boolean = False
                If Value <> m_AppendMinuteToCSVFileName Then
                    SendParameters = True
                End If
                m_AppendMinuteToCSVFileName = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' Boolean toggle with change detection.
    ''' </summary>
    Public Property IncludeCSVHeader() As Boolean
        Get
            Return m_IncludeCSVHeader
        End Get
        Set(ByVal Value As Boolean)
                Dim SendParameters As Boolean = False
                If Value <> m_IncludeCSVHeader Then
                    SendParameters = True
                End If
                m_IncludeCSVHeader = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' The extension is stored exactly as given, with no dot or case normalisation, so ".csv" and
    ''' "csv" count as different values.
    ''' </summary>
    Public Property CSVFileNameExtension() As String
        Get
            Return m_CSVFileNameExtension
        End Get
        Set(ByVal Value As String)
                Dim SendParameters As Boolean = False
                If Value <> m_CSVFileNameExtension Then
                    SendParameters = True
                End If
                m_CSVFileNameExtension = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' Boolean toggle that raises the flag on change.
    ''' </summary>
    Public Property CSVOverwriteFile() As Boolean
        Get
            Return m_CSVOverwriteFile
        End Get
        Set(ByVal Value As Boolean)
                Dim SendParameters As Boolean = False
                If Value <> m_CSVOverwriteFile Then
                    SendParameters = True
                End If
                m_CSVOverwriteFile = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' Boolean toggle with change detection.
    ''' </summary>
    Public Property LogBooleanTrueAs1() As Boolean
        Get
            Return m_LogBooleanTrueAs1
        End Get
        Set(ByVal Value As Boolean)
                Dim SendParameters As Boolean = False
                If Value <> m_LogBooleanTrueAs1 Then
                    SendParameters = True
                End If
                m_LogBooleanTrueAs1 = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' Stored verbatim, with no trailing-separator trimming, unlike OracleTNSNamesFolder.
    ''' </summary>
    Public Property PathForCSVFileName() As String
        Get
            Return m_PathForCSVFileName
        End Get
        Set(ByVal Value As String)
                Dim SendParameters As Boolean = False
                If Value <> m_PathForCSVFileName Then
                    SendParameters = True
                End If
                m_PathForCSVFileName = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' A change raises only the named PropertyChanged notification; SendAllParameters is not set by
    ''' this setter.
    ''' </summary>
    Public Property UseTagValueToChangePathForCSVFileName() As Boolean
        Get
            Return m_UseTagValueToChangePathForCSVFileName
        End Get
        Set(ByVal Value As Boolean)
                Dim SendParameters As Boolean = False
                If m_UseTagValueToChangePathForCSVFileName <> Value Then
                    SendParameters = True
                End If
                m_UseTagValueToChangePathForCSVFileName = Value
                If SendParameters Then
                    PropertyChanged("UseTagValueToChangePathForCSVFileName")
                End If
        End Set
    End Property

    ''' <summary>
    ''' Like UseTagValueToChangePathForCSVFileName, it notifies by name and leaves SendAllParameters
    ''' untouched.
    ''' </summary>
    Public Property TagForPathForCSVFileName() As String
        Get
            Return m_TagForPathForCSVFileName
        End Get
        Set(ByVal Value As String)
                Dim SendParameters As Boolean = False
                If m_TagForPathForCSVFileName <> Value Then
                    SendParameters = True
                End If
                m_TagForPathForCSVFileName = Value
                If SendParameters Then
                    PropertyChanged("TagForPathForCSVFileName")
                End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike the tag-based CSV name settings around it, a change here raises the SendAllParameters
    ''' flag.
    ''' </summary>
    Public Property CSVFileName() As String
        Get
            Return m_CSVFileName
        End Get
        Set(ByVal Value As String)
                Dim SendParameters As Boolean = False
                If Value <> m_CSVFileName Then
                    SendParameters = True
                End If
                m_CSVFileName = Value
                If SendParameters Then
                    SendAllParameters = True
                End If
        End Set
    End Property

    ''' <summary>
    ''' Notifies by name only; SendAllParameters is not set.
    ''' </summary>
    Public Property UseTagValueToChangeCSVFileName() As Boolean
        Get
            Return m_UseTagValueToChangeCSVFileName
        End Get
        Set(ByVal Value As Boolean)
                Dim SendParameters As Boolean = False
                If m_UseTagValueToChangeCSVFileName <> Value Then
                    SendParameters = True
                End If
                m_UseTagValueToChangeCSVFileName = Value
                If SendParameters Then
                    PropertyChanged("UseTagValueToChangeCSVFileName")
                End If
        End Set
    End Property

    ''' <summary>
    ''' Notifies by name only. The Nothing-equals-empty string rule applies to the change test.
    ''' </summary>
    Public Property TagForCSVFileName() As String
        Get
            Return m_TagForCSVFileName
        End Get
        Set(ByVal Value As String)
                Dim SendParameters As Boolean = False
                If m_TagForCSVFileName <> Value Then
                    SendParameters = True
                End If
                m_TagForCSVFileName = Value
                If SendParameters Then
                    PropertyChanged("TagForCSVFileName")
                End If
        End Set
    End Property

    ''' <summary>
    ''' Switches database output, stored independently of LogToCSV.
    ''' </summary>
    Public Property LogToDB() As Boolean
        Get
            Return m_LogToDB
        End Get
        Set(ByVal Value As Boolean)
            Dim SendParameters As Boolean = False
            If m_LogToDB <> Value Then
                SendParameters = True
            End If
            m_LogToDB = Value
            If SendParameters Then
                SendAllParameters = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Enum comparison; a provider change raises the flag but does not reset any of the
    ''' provider-specific port fields below.
    ''' </summary>
    Public Property DBProvider() As DBProviderTypes
        Get
            Return m_DBProvider
        End Get
        Set(ByVal Value As DBProviderTypes)
            Dim SendParameters As Boolean = False
            If m_DBProvider <> Value Then
                SendParameters = True
            End If
            m_DBProvider = Value
            If SendParameters Then
                SendAllParameters = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' When transaction logging is on, the old and new names are logged before the assignment, so
    ''' m_DBServerName still holds the previous value in the message.
    ''' </summary>
    Public Property DBServerName() As String
        Get
            Return m_DBServerName
        End Get
        Set(ByVal Value As String)
            Dim SendParameters As Boolean = False
            If m_DBServerName <> Value Then
                SendParameters = True
            End If
            If m_LogTransactionsDataLog Then
                ' Logs only when no group filter is set or the filter equals this instance's
                ' m_Name. It logs even when the value is unchanged.
                If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = m_Name Then LogCustomString(m_Name, "ClassDB: " & "Public Property DBServerName" & "() As String" & ": m_DBServerName: " & m_DBServerName & " Value: " & Value)
            End If
            m_DBServerName = Value
            If SendParameters Then
                SendAllParameters = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Plain string setting with the usual change test.
    ''' </summary>
    Public Property DatabaseName() As String
        Get
            Return m_DatabaseName
        End Get
        Set(ByVal Value As String)
            Dim SendParameters As Boolean = False
            If m_DatabaseName <> Value Then
                SendParameters = True
            End If

            m_DatabaseName = Value
            If SendParameters Then
                SendAllParameters = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Plain string setting; the Nothing-equals-empty rule applies to the comparison.
    ''' </summary>
    Public Property TableName() As String
        Get
            Return m_TableName
        End Get
        Set(ByVal Value As String)
            Dim SendParameters As Boolean = False
            If m_TableName <> Value Then
                SendParameters = True
            End If

            m_TableName = Value
            If SendParameters Then
                SendAllParameters = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Each port is kept in its own field whatever DBProvider is selected. No range check is made,
    ''' so 0 or negative values are stored as given.
    ''' </summary>
    Public Property MongoDBPort() As Integer
        Get
            Return m_MongoDBPort
        End Get
        Set(ByVal Value As Integer)
            Dim SendParameters As Boolean = False
            If m_MongoDBPort <> Value Then
                SendParameters = True
            End If

            m_MongoDBPort = Value
            If SendParameters Then
                SendAllParameters = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Port stored without validation, using the standard change test.
    ''' </summary>
    Public Property CassandraPort() As Integer
        Get
            Return m_CassandraPort
        End Get
        Set(ByVal Value As Integer)
            Dim SendParameters As Boolean = False
            If m_CassandraPort <> Value Then
                SendParameters = True
            End If
            m_CassandraPort = Value
            If SendParameters Then
                SendAllParameters = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Port stored without validation; a change raises the flag.
    ''' </summary>
    Public Property PostgreSQLPort() As Integer
        Get
            Return m_PostgreSQLPort
        End Get
        Set(ByVal Value As Integer)
            Dim SendParameters As Boolean = False
            If m_PostgreSQLPort <> Value Then
                SendParameters = True
            End If

            m_PostgreSQLPort = Value
            If SendParameters Then
                SendAllParameters = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Port stored without validation; a change raises the flag.
    ''' </summary>
    Public Property SQLServerPort() As Integer
        Get
            Return m_SQLServerPort
        End Get
        Set(ByVal Value As Integer)
            Dim SendParameters As Boolean = False
            If m_SQLServerPort <> Value Then
                SendParameters = True
            End If

            m_SQLServerPort = Value
            If SendParameters Then
                SendAllParameters = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Port stored without validation; it is independent of the TNS names settings below.
    ''' </summary>
    Public Property OraclePort() As Integer
        Get
            Return m_OraclePort
        End Get
        Set(ByVal Value As Integer)
            Dim SendParameters As Boolean = False
            If m_OraclePort <> Value Then
                SendParameters = True
            End If

            m_OraclePort = Value
            If SendParameters Then
                SendAllParameters = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Boolean toggle, stored independently of OracleTNSNamesFolder.
    ''' </summary>
    Public Property OracleUseTNSNamesFile() As Boolean
        Get
            Return m_OracleUseTNSNamesFile
        End Get
        Set(ByVal Value As Boolean)
            Dim SendParameters As Boolean = False
            If m_OracleUseTNSNamesFile <> Value Then
                SendParameters = True
            End If

            m_OracleUseTNSNamesFile = Value
            If SendParameters Then
                SendAllParameters = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Normalises the input to a folder path, so that a folder, a folder with a trailing separator,
    ''' or the full tnsnames.ora file path all store the same folder. Value must not be Nothing,
    ''' because EndsWith is called on it directly.
    ''' </summary>
    Public Property OracleTNSNamesFolder() As String
        Get
            Return m_OracleTNSNamesFolder
        End Get
        Set(ByVal Value As String)
            ' Removes a single trailing separator first, so "C:\oracle\" becomes "C:\oracle".
            If Value.EndsWith(System.IO.Path.DirectorySeparatorChar) Then
                Value = Value.Remove(Value.Length - 1, 1)
            End If
            ' The match ignores case through ToLower, so TNSNAMES.ORA matches as well, while the
            ' stored value keeps its original case.
            If Value.ToLower.EndsWith(System.IO.Path.DirectorySeparatorChar & "tnsnames.ora") Then
                ' 13 is one separator plus the 12 characters of tnsnames.ora. For example,
                ' "C:\oracle\tnsnames.ora" becomes "C:\oracle".
                Value = Value.Remove(Value.Length - 13)
            End If
            Dim SendParameters As Boolean = False
            ' The comparison uses the normalised value, so entering the folder in another of the
            ' accepted forms raises no flag.
            If m_OracleTNSNamesFolder <> Value Then
                SendParameters = True
            End If


            m_OracleTNSNamesFolder = Value
            If SendParameters Then
                SendAllParameters = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Port stored without validation, using the standard change test.
    ''' </summary>
    Public Property mySQLPort() As Integer
        Get
            Return m_mySQLPort
        End Get
        Set(ByVal Value As Integer)
            Dim SendParameters As Boolean = False
            If m_mySQLPort <> Value Then
                SendParameters = True
            End If

            m_mySQLPort = Value
            If SendParameters Then
                SendAllParameters = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Port stored without validation. It is kept separate from mySQLPort, so the two providers can
    ''' use different ports.
    ''' </summary>
    Public Property MariaDBPort() As Integer
        Get
            Return m_MariaDBPort
        End Get
        Set(ByVal Value As Integer)
            Dim SendParameters As Boolean = False
            If m_MariaDBPort <> Value Then
                SendParameters = True
            End If

            m_MariaDBPort = Value
            If SendParameters Then
                SendAllParameters = True
            End If
        End Set
    End Property

#End Region
End Class
