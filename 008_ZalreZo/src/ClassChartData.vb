' Keeps trend history for one chart as ring buffers of values, one per column index, and maps
' trend point paths to those columns. It saves and loads that history through ISerializable.
' Saving always writes version 5 as flat numbered key/value entries. Loading reads versions 1 to
' 5, and values from streams older than version 2 stay in their old Double arrays until
' GetTrendData first runs CheckIfNeedsLoadFromOldVersion. GetTrendData walks each ring in order
' and emits ClassTagData rows. ClassChartDataPens holds a client's pen set and send array, and
' ClassChartDataPensHistory runs its send step on a background task.
Imports System.Runtime.Serialization
Imports System.Security.AccessControl
Imports System.Collections.Concurrent
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Text
Imports Newtonsoft.Json.Linq

<Serializable> _
Public Class ClassChartData
    Implements ISerializable

    Friend m_colChartInstanceGUIDs As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Sample interval in milliseconds: GetTrendData steps timestamps by m_UpdateRate * 10000
    ''' ticks, and a tick is 100 ns, so 1000 gives one second per slot.
    ''' </summary>
    Dim m_UpdateRate As Double
    ''' <summary>
    ''' Span of the chart. GetTrendData returns nothing while it is below 1, and outside
    ''' samples-only mode the slot count is TimeFrame / UpdateRate.
    ''' </summary>
    Friend m_TimeFrame As Double
    ''' <summary>
    ''' Maps each trend point path to its column index in colValuesArray. Keys beginning with "."
    ''' stay here but are hidden by both GetTrendPoints and GetTrendData.
    ''' </summary>
    Dim colTrendPoints As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Per-column data indexes and sample counts for samples-only mode. They are serialized and
    ''' restored only when m_SamplesOnly is true.
    ''' </summary>
    Dim colDataIndexForSampleOnly As New Dictionary(Of String, Object)
    Dim colNumberOfSamplesForSampleOnly As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Column index, as its string form, to an Object array used as a ring of m_NumberOfValues + 2
    ''' slots, which GetTrendData reads circularly.
    ''' </summary>
    Dim colValuesArray As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Slot count set at load: 3600 in samples-only mode, otherwise TimeFrame / UpdateRate.
    ''' </summary>
    Dim m_NumberOfValues As Integer
    Dim m_NumberOfTrendPoints As Integer  ' Added for samples only
    ''' <summary>
    ''' Timestamp given to the first row GetTrendData emits for each point; each later row adds one
    ''' update interval.
    ''' </summary>
    Dim m_FirstDateTime As DateTime
    Dim m_LastDateTime As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Ring position; GetTrendData begins reading at m_DataIndex + 2 and pairs that slot with
    ''' m_FirstDateTime.
    ''' </summary>
    Dim m_DataIndex As Integer

    Dim m_ReadyForData As Boolean = False
    ''' <summary>
    ''' Set only when the stream predates version 2. The old Double arrays then wait in
    ''' m_OldVersionValuesArray until CheckIfNeedsLoadFromOldVersion moves them into colValuesArray.
    ''' </summary>
    Dim m_NeedsLoadFromOldVersion As Boolean = False
    Dim m_OldVersionValuesArray As Dictionary(Of String, Object)
    Dim m_SamplesOnly As Boolean = False

    ''' <summary>
    ''' Returns the visible trend point paths, skipping any key that starts with "."; order follows
    ''' the dictionary's enumeration.
    ''' </summary>
    Friend Function GetTrendPoints() As String()
        Dim result As New List(Of String)
        For Each keyValue In colTrendPoints.Keys
            If keyValue.StartsWith(".") = False Then
                result.Add(keyValue)
            End If
        Next
        Return result.ToArray
    End Function

    ''' <summary>
    ''' Flattens each visible trend point's ring into ClassTagData rows, one per slot, each stamped
    ''' with a time advanced from m_FirstDateTime.
    ''' </summary>
    Friend Function GetTrendData() As ClassTagData()
        Dim result As New List(Of ClassTagData)

        ' A time frame under 1 returns an empty array before any legacy conversion runs.
        If m_TimeFrame < 1 Then
            Return {}
        Else
            ' Legacy values must be converted first, otherwise colValuesArray has no columns and
            ' every point is skipped.
            CheckIfNeedsLoadFromOldVersion()
            'Create a lookup of just the columns for each pen the chart control has requested
            For Each key_value As KeyValuePair(Of String, Object) In colTrendPoints
                Dim paramPath As String = key_value.Key
                If paramPath.StartsWith(".") = False Then
                    ' The stored index selects the colValuesArray column; a point whose column is
                    ' missing produces no rows.
                    Dim index As Integer = CInt(key_value.Value)
                    If colValuesArray.ContainsKey(index) Then
                        Dim paramTime As DateTime = m_FirstDateTime
                        Dim values() As Object = colValuesArray(index.ToString)
                        ' Reading starts two slots past the data index. With m_NumberOfValues 4
                        ' and m_DataIndex 1, the ring has 6 slots and rows come from slots 3, 4,
                        ' 5, 0, 1.
                        Dim rowIndex As Integer = m_DataIndex + 2

                        ' The loop runs m_NumberOfValues + 1 times, so with 60 values each point
                        ' yields 61 rows.
                        For i = 0 To m_NumberOfValues
                            ' An empty slot still yields a row, with a Nothing value and quality
                            ' False, so every point gets the same number of timestamps.
                            If values(rowIndex) Is Nothing = True Then
                                result.Add(New ClassTagData(paramPath, Nothing, False, paramTime))
                            Else
                                result.Add(New ClassTagData(paramPath, values(rowIndex), True, paramTime))
                            End If

                            ' Multiplying the millisecond rate by 10000 gives ticks; UpdateRate
                            ' 500 adds 5,000,000 ticks, half a second.
                            paramTime = paramTime.AddTicks(CLng(m_UpdateRate * 10000))
                            rowIndex += 1
                            ' Wraps to slot 0 after the last slot index, m_NumberOfValues + 1.
                            If rowIndex >= (m_NumberOfValues + 2) Then
                                rowIndex = 0
                            End If
                        Next
                    End If
                End If
            Next
            Return result.ToArray
        End If
    End Function

    ''' <summary>
    ''' Copies each legacy Double array into an Object array under the same key in colValuesArray.
    ''' The flag is cleared before the work, so this runs at most once and a failure is only logged.
    ''' </summary>
    Private Sub CheckIfNeedsLoadFromOldVersion()
        If m_NeedsLoadFromOldVersion = True Then
            Try
                'New logic to load the old format into the new format, just use the number of values
                m_NeedsLoadFromOldVersion = False
                ' Both collections are held so other code locking them never sees colValuesArray
                ' partly filled.
                SyncLock m_OldVersionValuesArray
                    SyncLock colValuesArray
                        For Each key_value As KeyValuePair(Of String, Object) In m_OldVersionValuesArray
                            Dim oldValues() As Double = DirectCast(key_value.Value, Double())
                            ' Null or empty arrays are dropped, so those columns yield no rows in
                            ' GetTrendData.
                            If oldValues IsNot Nothing AndAlso oldValues.GetLength(0) > 0 Then

                                Dim newValues(oldValues.GetLength(0) - 1) As Object
                                For i = 0 To oldValues.GetLength(0) - 1

                                    newValues(i) = oldValues(i)
                                Next
                                colValuesArray.Add(key_value.Key, newValues)
                            End If
                        Next
                    End SyncLock
                End SyncLock
            Catch ex As Exception
                If OASLogs.m_LogErrors = True Then OASLogs.LogError("ClassChartData: CheckIfNeedsLoadFromOldVersion: Main Exception: " & ex.Message)
            End Try
        End If
    End Sub

    ' The special constructor is used to deserialize values.
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' Any exception ends the restore at that point and is only logged, leaving the remaining
        ' fields at their defaults.
        Try
            ' Each field group is gated on the stored version: 1 adds the base fields, 2 the
            ' Object value arrays, 3 samples-only data indexes, 4 sample counts, and 5 replaces
            ' Hashtables with flat numbered entries.
            Dim chartClass_FileVersionNumber As Integer = info.GetInt32("ChartClassVersionNumber")
            If chartClass_FileVersionNumber >= 1 Then
                m_UpdateRate = info.GetDouble("UpdateRate")
                m_TimeFrame = info.GetDouble("TimeFrame")
                m_NumberOfTrendPoints = info.GetInt32("NumberOfTrendPoints")  ' Added for samples only
                SyncLock colTrendPoints
                    If chartClass_FileVersionNumber >= 5 Then
                        ' Version 5 stores a count followed by numbered pairs such as
                        ' TrendPointsKey0 and TrendPointsValue0, matching GetObjectData.
                        For i = 0 To info.GetInt32("TrendPointsCount") - 1
                            Dim keyValue As String = info.GetString("TrendPointsKey" & i.ToString)
                            Dim valueValue As Integer = info.GetInt32("TrendPointsValue" & i.ToString)
                            colTrendPoints.Add(keyValue, valueValue)
                        Next
                    Else
                        ' Earlier versions stored a Hashtable; its keys are turned into strings
                        ' and copied into a fresh dictionary.
                        Dim oldTrendPointsCollection As Hashtable = CType(info.GetValue("TrendPoints", GetType(Hashtable)), Hashtable)
                        colTrendPoints = New Dictionary(Of String, Object)
                        If oldTrendPointsCollection IsNot Nothing Then
                            For Each EnteredValue In oldTrendPointsCollection.Keys
                                colTrendPoints(EnteredValue.ToString) = oldTrendPointsCollection(EnteredValue)
                            Next
                        End If
                    End If
                End SyncLock
                m_FirstDateTime = info.GetDateTime("FirstDateTime")
                m_LastDateTime = info.GetDateTime("LastDateTime")  ' Added for samples only
                m_DataIndex = info.GetInt32("DataIndex")
                m_ReadyForData = info.GetBoolean("ReadyForData")  ' Added for samples only
            End If
            If chartClass_FileVersionNumber >= 2 Then
                If chartClass_FileVersionNumber >= 5 Then
                    'New method of saving this as this object is huge, and this is to move it off the hastables
                    SyncLock colValuesArray
                        ' Keys are read as Integers and stored in their string form, which is the
                        ' form GetTrendData looks up with index.ToString.
                        For i = 0 To info.GetInt32("ValuesObjectArrayCount") - 1
                            Dim KeyValue As Integer = info.GetInt32("ValuesObjectArrayKey" & i.ToString)
                            Dim valueValue As Object() = DirectCast(info.GetValue("ValuesObjectArrayValue" & i.ToString, GetType(Object())), Object())
                            colValuesArray.Add(KeyValue, valueValue)
                        Next
                    End SyncLock
                Else
                    SyncLock colValuesArray
                        Dim oldValuesCollection As Hashtable = CType(info.GetValue("ValuesObjectArray", GetType(Hashtable)), Hashtable)
                        colValuesArray = New Dictionary(Of String, Object)
                        If oldValuesCollection IsNot Nothing Then
                            For Each EnteredValue In oldValuesCollection.Keys
                                colValuesArray(EnteredValue.ToString) = oldValuesCollection(EnteredValue)
                            Next
                        End If
                    End SyncLock
                End If
            Else
                ' New logic to read values for Older Version up to 1.1.16.3 and load them later in code
                Dim oldValuesCollection As Hashtable = CType(info.GetValue("ValuesArray", GetType(Hashtable)), Hashtable)
                ' Streams before version 2 held Double arrays under ValuesArray. They are only
                ' copied here and converted on the first GetTrendData call.
                m_OldVersionValuesArray = New Dictionary(Of String, Object)
                If oldValuesCollection IsNot Nothing Then
                    For Each EnteredValue In oldValuesCollection.Keys
                        m_OldVersionValuesArray(EnteredValue.ToString) = oldValuesCollection(EnteredValue)
                    Next
                End If
                m_NeedsLoadFromOldVersion = True
            End If

            If chartClass_FileVersionNumber >= 3 Then
                ' SamplesOnly exists from version 3, and the sample collections appear in the
                ' stream only when it was true, as GetObjectData writes them.
                m_SamplesOnly = info.GetBoolean("SamplesOnly")  ' Added for samples only
                If m_SamplesOnly = True Then
                    If chartClass_FileVersionNumber >= 5 Then
                        SyncLock colDataIndexForSampleOnly
                            For i = 0 To info.GetInt32("colDataIndexForSampleOnlyCount") - 1
                                Dim KeyValue As Integer = info.GetInt32("colDataIndexForSampleOnlyKey" & i.ToString)
                                Dim valueValue As Integer = info.GetInt32("colDataIndexForSampleOnlyValue" & i.ToString)
                                colDataIndexForSampleOnly.Add(KeyValue, valueValue)
                            Next
                        End SyncLock
                    Else
                        SyncLock colDataIndexForSampleOnly
                            Dim oldDataIndexCollection As Hashtable = CType(info.GetValue("colDataIndexForSampleOnly", GetType(Hashtable)), Hashtable)
                            colDataIndexForSampleOnly = New Dictionary(Of String, Object)
                            If oldDataIndexCollection IsNot Nothing Then
                                For Each EnteredValue In oldDataIndexCollection.Keys
                                    colDataIndexForSampleOnly(EnteredValue.ToString) = oldDataIndexCollection(EnteredValue)
                                Next
                            End If
                        End SyncLock
                    End If
                End If
            End If

            If chartClass_FileVersionNumber >= 4 Then
                If m_SamplesOnly = True Then
                    If chartClass_FileVersionNumber >= 5 Then
                        SyncLock colNumberOfSamplesForSampleOnly
                            For i = 0 To info.GetInt32("colNumberOfSamplesForSampleOnlyCount") - 1
                                Dim KeyValue As Integer = info.GetInt32("colNumberOfSamplesForSampleOnlyKey" & i.ToString)
                                Dim valueValue As Integer = info.GetInt32("colNumberOfSamplesForSampleOnlyValue" & i.ToString)
                                colNumberOfSamplesForSampleOnly.Add(KeyValue, valueValue)
                            Next
                        End SyncLock
                    Else
                        SyncLock colNumberOfSamplesForSampleOnly
                            Dim oldNumberOfSamplesCollection As Hashtable = CType(info.GetValue("colNumberOfSamplesForSampleOnly", GetType(Hashtable)), Hashtable)
                            colNumberOfSamplesForSampleOnly = New Dictionary(Of String, Object)
                            If oldNumberOfSamplesCollection IsNot Nothing Then
                                For Each EnteredValue In oldNumberOfSamplesCollection.Keys
                                    colNumberOfSamplesForSampleOnly(EnteredValue.ToString) = oldNumberOfSamplesCollection(EnteredValue)
                                Next
                            End If
                        End SyncLock
                    End If
                End If
            End If

            ' Samples-only data always has 3600 slots; otherwise TimeFrame 60000 with UpdateRate
            ' 1000 gives 60. A zero UpdateRate makes the quotient non-finite, so CInt throws and
            ' the Catch logs it.
            If m_SamplesOnly = True Then
                m_NumberOfValues = 3600 ' Added for samples only
            Else
                m_NumberOfValues = CInt(m_TimeFrame / m_UpdateRate)
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ClassChartData: New: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Always writes version 5: scalars, then each dictionary as a count followed by numbered key
    ''' and value entries, which the constructor's version-5 branches read back by index.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        Try
            Dim chartClass_FileVersionNumber As Integer = 5 ' Added for samples only
            info.AddValue("ChartClassVersionNumber", chartClass_FileVersionNumber)
            info.AddValue("UpdateRate", m_UpdateRate)
            info.AddValue("TimeFrame", m_TimeFrame)
            info.AddValue("NumberOfTrendPoints", m_NumberOfTrendPoints)  ' Added for samples only
            ' The lock keeps the written count and the entries that follow in agreement.
            SyncLock colTrendPoints
                info.AddValue("TrendPointsCount", colTrendPoints.Count)
                Dim count As Integer = 0
                For Each item As KeyValuePair(Of String, Object) In colTrendPoints
                    info.AddValue("TrendPointsKey" & count.ToString, item.Key)
                    info.AddValue("TrendPointsValue" & count.ToString, item.Value)
                    count += 1
                Next
            End SyncLock
            ' Changed to build a big table with multiple keys so that it is easier to pass large tables into
            ' BinaryFormatter from the ChartControl and the ChartServer.  The issue is that these are huge tables
            ' and BinaryFormatter is not great for them.  This should help the serilization/deserilization tremendously
            SyncLock colValuesArray
                info.AddValue("ValuesObjectArrayCount", colValuesArray.Count)
                Dim count As Integer = 0
                For Each item As KeyValuePair(Of String, Object) In colValuesArray
                    info.AddValue("ValuesObjectArrayKey" & count.ToString, item.Key)
                    info.AddValue("ValuesObjectArrayValue" & count.ToString, item.Value)
                    count += 1
                Next
            End SyncLock
            info.AddValue("FirstDateTime", m_FirstDateTime)
            info.AddValue("LastDateTime", m_LastDateTime)  ' Added for samples only
            info.AddValue("DataIndex", m_DataIndex)
            info.AddValue("ReadyForData", m_ReadyForData)  ' Added for samples only
            info.AddValue("SamplesOnly", m_SamplesOnly)  ' Added for samples only
            ' The sample-only collections are written only in samples-only mode, which is exactly
            ' when the constructor reads them.
            If m_SamplesOnly = True Then
                SyncLock colDataIndexForSampleOnly
                    info.AddValue("colDataIndexForSampleOnlyCount", colDataIndexForSampleOnly.Count)
                    Dim count As Integer = 0
                    For Each item As KeyValuePair(Of String, Object) In colDataIndexForSampleOnly
                        info.AddValue("colDataIndexForSampleOnlyKey" & count.ToString, item.Key)
                        info.AddValue("colDataIndexForSampleOnlyValue" & count.ToString, item.Value)
                        count += 1
                    Next
                End SyncLock
                SyncLock colNumberOfSamplesForSampleOnly
                    info.AddValue("colNumberOfSamplesForSampleOnlyCount", colNumberOfSamplesForSampleOnly.Count)
                    Dim count As Integer = 0
                    For Each item As KeyValuePair(Of String, Object) In colNumberOfSamplesForSampleOnly
                        info.AddValue("colNumberOfSamplesForSampleOnlyKey" & count.ToString, item.Key)
                        info.AddValue("colNumberOfSamplesForSampleOnlyValue" & count.ToString, item.Value)
                        count += 1
                    Next
                End SyncLock
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ClassChartData: GetObjectData: Main Exception: " & ex.Message)
        End Try
    End Sub

End Class

''' <summary>
''' Holds the pens one client requested: their tags, time window and rate, per-pen last-sent sample
''' times, a send array, status flags and a queue of sync messages.
''' </summary>
Public Class ClassChartDataPens
    Friend NumberOfPens As Integer = 0
    Friend TimeFrame As Double
    Friend UpdateRate As Double
    Friend SamplesOnly As Boolean
    Friend NumberOfValues As Integer
    ''' <summary>
    ''' Both arrays start empty and get one slot per pen in New and Refresh.
    ''' </summary>
    Friend Tags(-1) As String
    Friend LastSampleTimesSent(-1) As DateTime
    Friend MatchingIndex As Integer = 0
    Friend LastDateTimeSent As DateTime
    Friend SendArray() As Object
    Dim m_NumberOfHeaderRows As Integer = 11  ' 11 Header Rows and NumberOfPens-1 Data Rows below this
    Dim m_NumberOfFieldsPerPoint As Integer = 3  ' 3 Values per Point (Value, DatePart and Quality all readonly)

    Friend SendReady As Boolean = False
    Friend SyncConnection As Boolean = False

    Friend trendData() As Object
    Friend Done As Boolean = False
    Friend Failed As Boolean = False
    Friend queueSyncMessages As New ConcurrentQueue(Of Object)

    Friend VersionForDataArray As Integer
    ''' <summary>
    ''' Copies the requested tags and window and derives the slot count. Done is set only if every
    ''' step succeeds, and SendArray stays unallocated until Refresh.
    ''' </summary>
    Public Sub New(ByVal TrendTags() As String, NewVersionForDataArray As Integer, ByVal NewTimeFrame As Double, ByVal NewUpdateRate As Double, ByVal NewSamplesOnly As Boolean)
        Try
            VersionForDataArray = NewVersionForDataArray
            TimeFrame = NewTimeFrame
            UpdateRate = NewUpdateRate
            SamplesOnly = NewSamplesOnly
            ' Outside samples-only mode the time frame is snapped to a whole number of updates.
            ' TimeFrame 10500 with UpdateRate 1000 gives CInt(10.5) = 10 under banker's rounding,
            ' so TimeFrame becomes 10000.
            If SamplesOnly = True Then
                NumberOfValues = 3600
            Else
                NumberOfValues = CInt(TimeFrame / UpdateRate)
                TimeFrame = UpdateRate * NumberOfValues
            End If
            NumberOfPens = TrendTags.GetLength(0)
            ReDim Tags(NumberOfPens - 1)
            ReDim LastSampleTimesSent(NumberOfPens - 1)

            For i = 0 To NumberOfPens - 1
                Tags(i) = TrendTags(i)
                ' Each pen starts a century in the past, so any real sample time is later than it.
                LastSampleTimesSent(i) = DateTime.Now.AddYears(-100)
            Next

            ' A null TrendTags throws at GetLength and leaves Done False.
            Done = True
        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ClassChartDataPens: New: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Applies a new pen set and window in place with the same derivation as New. It also resets
    ''' MatchingIndex and reallocates SendArray, dropping its previous contents.
    ''' </summary>
    Friend Sub Refresh(ByVal TrendTags() As String, ByVal NewTimeFrame As Double, ByVal NewUpdateRate As Double, ByVal NewSamplesOnly As Boolean)
        Try
            TimeFrame = NewTimeFrame
            UpdateRate = NewUpdateRate
            SamplesOnly = NewSamplesOnly
            If SamplesOnly = True Then
                NumberOfValues = 3600
            Else
                NumberOfValues = CInt(TimeFrame / UpdateRate)
                TimeFrame = UpdateRate * NumberOfValues
            End If
            NumberOfPens = TrendTags.GetLength(0)
            ReDim Tags(NumberOfPens - 1)
            ReDim LastSampleTimesSent(NumberOfPens - 1)

            For i = 0 To NumberOfPens - 1
                Tags(i) = TrendTags(i)
                LastSampleTimesSent(i) = DateTime.Now.AddYears(-100)
            Next

            MatchingIndex = 0
            ' The upper bound is header rows plus pen count, so 3 pens give 15 elements.
            ReDim SendArray(m_NumberOfHeaderRows + NumberOfPens)
        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ClassChartDataPens: Refresh: Main Exception: " & ex.Message)
        End Try
    End Sub

End Class

''' <summary>
''' Carries history trend data for a client, with the same Done, Failed and sync-queue fields as
''' ClassChartDataPens.
''' </summary>
Public Class ClassChartDataPensHistory

    Friend trendData() As Object
    Friend Done As Boolean = False
    Friend Failed As Boolean = False
    Friend SyncConnection As Boolean = False
    Friend queueSyncMessages As New ConcurrentQueue(Of Object)

    Public Sub New()
        Try
            Done = True
        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ClassChartDataPensHistory: New: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns at once; SendData runs on a thread-pool task and logs its own exceptions.
    ''' </summary>
    Friend Sub Execute()
        Try
            Task.Run(Sub()
                         Me.SendData()
                     End Sub)
        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ClassChartDataPensHistory: Execute: Main Exception: " & ex.Message)
        End Try
    End Sub

    Public Sub SendData()
        Try
            ' Empty and non-empty arrays both end with Done True; a Nothing trendData throws here
            ' and is only logged.
            If trendData.GetLength(0) < 1 Then
                Done = True
                Exit Sub
            End If
            Done = True
        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ClassChartDataPensHistory: SendData: Main Exception: " & ex.Message)
        End Try
    End Sub

End Class

''' <summary>
''' Immutable row for one trend point at one time. GetTrendData builds it with a Nothing value and
''' quality False for an empty slot.
''' </summary>
Public Class ClassTagData
    Dim m_ParameterPath As String
    Dim m_Value As Object
    Dim m_Quality As Boolean
    Dim m_TimeStamp As Date

    Public Sub New(ParameterPath As String, Value As Object, Quality As Boolean, TimeStamp As Date)
        m_ParameterPath = ParameterPath
        m_Value = Value
        m_Quality = Quality
        m_TimeStamp = TimeStamp
    End Sub

    Public ReadOnly Property ParameterPath As String
        Get
            Return m_ParameterPath
        End Get
    End Property

    Public ReadOnly Property Value As Object
        Get
            Return m_Value
        End Get
    End Property

    Public ReadOnly Property Quality As Boolean
        Get
            Return m_Quality
        End Get
    End Property

    Public ReadOnly Property TimeStamp As Date
        Get
            Return m_TimeStamp
        End Get
    End Property
End Class
