' Holds one route group's settings and runs it on each pass. SetValues stores incoming tag values,
' notes event edges and sources that changed, and leaves that state for the next SetTime. SetTime
' decides whether the group fires for its route type, collects the immediate writes, queues the
' delayed ones, and sends everything that is due through WriteValues. Routing state is guarded by
' the lock on the instance, while the delayed-write list and the last-written map each lock on
' themselves. Runtime fields are NonSerialized and rebuilt by InitRuntime, and setters that change
' which tags are read raise TagsHaveChanged until GetTagsToRefresh is called.
Imports System.Runtime.Serialization

''' <summary>
''' One data route group: when the group fires (event tag, rate, time of day, source or
''' destination change) each of its fields writes a source tag's value, or a fixed value, to its
''' destination tag, after the field's delay. ClassDataRoutes feeds it the subscribed tag values
''' (SetValues) and the pass time (SetTime), and saves it through ISerializable.
''' </summary>
<Serializable()>
Public Class ClassDataRoute
    Implements ISerializable

    ''' <summary>
    ''' Also used as the source name in every system error entry this group logs.
    ''' </summary>
    Private m_Name As String = ""
    ''' <summary>
    ''' Master switch: when False, IsActive returns False and GetUIStatus reports "inactive" before
    ''' it checks anything else.
    ''' </summary>
    Private m_RouteActive As Boolean = True
    ''' <summary>
    ''' When True, the group routes only while the activate tag has a good value that converts to
    ''' True.
    ''' </summary>
    Private m_UseTagValueToActivateRoute As Boolean = False
    Private m_TagForActivateRoute As String = ""
    ''' <summary>
    ''' Selects the firing rule in SetTime and decides which control and destination tags
    ''' GetTagsToRefresh subscribes to.
    ''' </summary>
    Private m_RouteType As ClassOASProperties.RouteTypes = ClassOASProperties.RouteTypes.Event_x_Driven
    Private m_TagForEventDrivenRoute As String = ""
    ''' <summary>
    ''' The edge direction compared in SetValues against the previous good boolean value of the
    ''' event tag.
    ''' </summary>
    Private m_EventDrivenDigitalRouteType As ClassOASProperties.EventRouteTypes = ClassOASProperties.EventRouteTypes.False_x_to_x_True
    ''' <summary>
    ''' An offset from local midnight, added to the date of each pass's local time.
    ''' </summary>
    Private m_TimeOfDayToRouteData As TimeSpan = TimeSpan.Zero
    ''' <summary>
    ''' Seconds. SetTime clamps a negative value to 0, which makes the group fire on every pass.
    ''' </summary>
    Private m_RouteRate As Double = 1.0
    Private m_UseTagValueForRouteRate As Boolean = False
    Private m_TagForRouteRate As String = ""
    ''' <summary>
    ''' Replaced as a whole array by the setter and the Add methods, never edited in place. Entries
    ''' that are Nothing are skipped by every loop.
    ''' </summary>
    Private m_DataRouteFields As ClassDataRouteField() = Array.Empty(Of ClassDataRouteField)()

    ' Runtime state, not saved.
    <NonSerialized()> Private m_OPCSystemsRuntimeActive As Boolean = False
    ''' <summary>
    ''' Starts True so that the first call for tags after creation or deserialization builds the
    ''' subscription.
    ''' </summary>
    <NonSerialized()> Private m_TagsHaveChanged As Boolean = True
    ''' <summary>
    ''' The latest ClassTagAndValue for each tag name. IsActive, TryGetFieldValue and the
    ''' destination comparison all read it.
    ''' </summary>
    <NonSerialized()> Private m_Values As New Dictionary(Of String, ClassTagAndValue)
    ''' <summary>
    ''' Tags whose good value changed since the last pass. It is cleared at the end of every
    ''' SetTime, whether or not the group routed.
    ''' </summary>
    <NonSerialized()> Private m_ChangedSources As New HashSet(Of String)
    ''' <summary>
    ''' Set by SetValues on a matching edge. SetTime consumes it and resets it on every pass, so
    ''' edges seen while inactive are dropped.
    ''' </summary>
    <NonSerialized()> Private m_EventFired As Boolean = False
    ''' <summary>
    ''' Stays Nothing until the first good boolean value of the event tag arrives. That first value
    ''' only sets the baseline, because an edge needs a known earlier state.
    ''' </summary>
    <NonSerialized()> Private m_LastEventValue As Object = Nothing
    ''' <summary>
    ''' UTC pass time of the last pass that routed. MinValue makes a Continuous group fire on its
    ''' next active pass.
    ''' </summary>
    <NonSerialized()> Private m_LastRouteTime As Date = Date.MinValue
    ''' <summary>
    ''' Local time of the previous pass. The time-of-day rule needs it to see the target time being
    ''' crossed.
    ''' </summary>
    <NonSerialized()> Private m_LastPassLocalTime As Date = Date.MinValue
    ''' <summary>
    ''' Filled inside SetTime while the lock on Me is held, then drained under its own lock after
    ''' that lock is released.
    ''' </summary>
    <NonSerialized()> Private m_DelayedWrites As New List(Of ClassDelayedWrite)
    ''' <summary>
    ''' Counts passes that routed. It is reported only by GetRouteAnalysis.
    ''' </summary>
    <NonSerialized()> Private m_RouteCount As Long = 0
    ''' <summary>
    ''' Last value handed to the writer for each destination tag. Only the analysis reads it.
    ''' </summary>
    <NonSerialized()> Private m_LastWrittenValues As New Dictionary(Of String, Object)
    ''' <summary>Destinations written by a Destination_x_Change route whose new value has not come back yet.</summary>
    <NonSerialized()> Private m_AwaitingDestinations As New HashSet(Of String)
    ''' <summary>
    ''' Set when a Process error is logged. It lets a later clean pass log an OK entry, and lets
    ''' ClearSystemErrors log a removal entry.
    ''' </summary>
    <NonSerialized()> Private m_SystemErrorProcess1 As Boolean
    ''' <summary>
    ''' The same role as the Process flag, for errors raised while handing writes to the writer.
    ''' </summary>
    <NonSerialized()> Private m_SystemErrorWrite2 As Boolean

#Region "Constructors and serialization"

    ''' <summary>
    ''' Every other setting keeps its field default.
    ''' </summary>
    Public Sub New(ByVal newName As String)
        m_Name = newName
    End Sub

    Public Sub New()
        'Required for serialization
    End Sub

    ''' <summary>
    ''' Reads what GetObjectData writes. Each field is stored under its index with the key base
    ''' "DataRouteField", so a group's fields do not clash inside the one SerializationInfo.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' Any exception is logged and swallowed. The fields read before the failure keep their
        ' stored values and the rest keep their defaults.
        Try
            Dim Version As Integer = info.GetInt32("DataRouteVersion")
            ' A stored version below 1 leaves all settings at their defaults.
            If Version >= 1 Then
                m_Name = info.GetString("Name")
                m_RouteActive = info.GetBoolean("RouteActive")
                m_UseTagValueToActivateRoute = info.GetBoolean("UseTagValueToActivateRoute")
                m_TagForActivateRoute = info.GetString("TagForActivateRoute")
                m_RouteType = CType(info.GetInt32("RouteType"), ClassOASProperties.RouteTypes)
                m_TagForEventDrivenRoute = info.GetString("TagForEventDrivenRoute")
                m_EventDrivenDigitalRouteType = CType(info.GetInt32("EventDrivenDigitalRouteType"), ClassOASProperties.EventRouteTypes)
                m_TimeOfDayToRouteData = TimeSpan.FromTicks(info.GetInt64("TimeOfDayToRouteData"))
                m_RouteRate = info.GetDouble("RouteRate")
                m_UseTagValueForRouteRate = info.GetBoolean("UseTagValueForRouteRate")
                m_TagForRouteRate = info.GetString("TagForRouteRate")
                Dim FieldCount As Integer = info.GetInt32("DataRouteFieldCount")
                ' A count of 0 gives Fields(-1), which is a zero-length array, so an empty group
                ' loads cleanly.
                Dim Fields(FieldCount - 1) As ClassDataRouteField
                For Index As Integer = 0 To FieldCount - 1
                    ' Each field reads its own keys built from its index and the base name,
                    ' matching the calls in GetObjectData.
                    Fields(Index) = New ClassDataRouteField(info, context, Index, "DataRouteField")
                Next
                m_DataRouteFields = Fields
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassDataRoute: New: Main Exception: " & ex.Message)
        End Try
        ' Runs outside the Try so the runtime collections exist even if reading failed. It fills
        ' only collections that are Nothing, so running it again from OnDeserializedRuntime
        ' changes nothing except setting TagsHaveChanged again.
        InitRuntime()
    End Sub

    ''' <summary>
    ''' Runs after the whole object graph has been deserialized, so every NonSerialized collection
    ''' is rebuilt and the tag list is marked stale.
    ''' </summary>
    <OnDeserialized()>
    Private Sub OnDeserializedRuntime(ByVal context As StreamingContext)
        InitRuntime()
    End Sub

    Private Sub InitRuntime()
        If m_Values Is Nothing Then m_Values = New Dictionary(Of String, ClassTagAndValue)
        If m_ChangedSources Is Nothing Then m_ChangedSources = New HashSet(Of String)
        If m_DelayedWrites Is Nothing Then m_DelayedWrites = New List(Of ClassDelayedWrite)
        If m_LastWrittenValues Is Nothing Then m_LastWrittenValues = New Dictionary(Of String, Object)
        If m_AwaitingDestinations Is Nothing Then m_AwaitingDestinations = New HashSet(Of String)
        If m_DataRouteFields Is Nothing Then m_DataRouteFields = Array.Empty(Of ClassDataRouteField)()
        ' A loaded or reloaded group always asks for its tags again.
        m_TagsHaveChanged = True
    End Sub

    ''' <summary>
    ''' Writes version 1 keys. Every key name here must match what the constructor reads, because
    ''' SerializationInfo looks values up by name.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        Try
            info.AddValue("DataRouteVersion", 1)
            info.AddValue("Name", m_Name)
            info.AddValue("RouteActive", m_RouteActive)
            info.AddValue("UseTagValueToActivateRoute", m_UseTagValueToActivateRoute)
            info.AddValue("TagForActivateRoute", m_TagForActivateRoute)
            ' Enums are stored as Int32. Renumbering RouteTypes or EventRouteTypes therefore
            ' changes what saved groups load as.
            info.AddValue("RouteType", CInt(m_RouteType))
            info.AddValue("TagForEventDrivenRoute", m_TagForEventDrivenRoute)
            info.AddValue("EventDrivenDigitalRouteType", CInt(m_EventDrivenDigitalRouteType))
            ' Stored as ticks and read back with TimeSpan.FromTicks, so the value round-trips
            ' exactly.
            info.AddValue("TimeOfDayToRouteData", m_TimeOfDayToRouteData.Ticks)
            info.AddValue("RouteRate", m_RouteRate)
            info.AddValue("UseTagValueForRouteRate", m_UseTagValueForRouteRate)
            info.AddValue("TagForRouteRate", m_TagForRouteRate)
            ' Read through the property, so the array is taken under the lock on Me.
            Dim Fields As ClassDataRouteField() = DataRouteFields
            ' The count comes before the fields so the constructor can size its array first.
            info.AddValue("DataRouteFieldCount", Fields.Length)
            For Index As Integer = 0 To Fields.Length - 1
                Fields(Index).GetObjectData(info, context, Index, "DataRouteField")
            Next
        Catch ex As Exception
            ' Failures are logged and not rethrown, so a failure part-way leaves the later keys
            ' unwritten.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassDataRoute: GetObjectData: Main Exception: " & ex.Message)
        End Try
    End Sub

#End Region

#Region "Properties"

    Public Property Name As String
        Get
            Return m_Name
        End Get
        Set(ByVal value As String)
            m_Name = value
        End Set
    End Property

    Public Property RouteActive As Boolean
        Get
            Return m_RouteActive
        End Get
        Set(ByVal value As Boolean)
            m_RouteActive = value
        End Set
    End Property

    Public Property UseTagValueToActivateRoute As Boolean
        Get
            Return m_UseTagValueToActivateRoute
        End Get
        Set(ByVal value As Boolean)
            m_UseTagValueToActivateRoute = value
            ' Each setter that changes which tags the group reads marks the tag list as stale.
            m_TagsHaveChanged = True
        End Set
    End Property

    Public Property TagForActivateRoute As String
        Get
            Return m_TagForActivateRoute
        End Get
        Set(ByVal value As String)
            ' Nothing is stored as "", so the lookups and emptiness checks always see a string.
            m_TagForActivateRoute = If(value, "")
            m_TagsHaveChanged = True
        End Set
    End Property

    Public Property RouteType As ClassOASProperties.RouteTypes
        Get
            Return m_RouteType
        End Get
        Set(ByVal value As ClassOASProperties.RouteTypes)
            m_RouteType = value
            m_TagsHaveChanged = True
        End Set
    End Property

    Public Property TagForEventDrivenRoute As String
        Get
            Return m_TagForEventDrivenRoute
        End Get
        Set(ByVal value As String)
            m_TagForEventDrivenRoute = If(value, "")
            ' Forgets the previous event state, so the first value of the new tag only sets a
            ' baseline and does not fire.
            m_LastEventValue = Nothing
            m_TagsHaveChanged = True
        End Set
    End Property

    Public Property EventDrivenDigitalRouteType As ClassOASProperties.EventRouteTypes
        Get
            Return m_EventDrivenDigitalRouteType
        End Get
        Set(ByVal value As ClassOASProperties.EventRouteTypes)
            ' The tag set does not depend on the edge direction, so the tag list is not marked
            ' stale here.
            m_EventDrivenDigitalRouteType = value
        End Set
    End Property

    ''' <summary>Local time of day at which a Specific_x_Time_x_of_x_Day route fires.</summary>
    Public Property TimeOfDayToRouteData As TimeSpan
        Get
            Return m_TimeOfDayToRouteData
        End Get
        Set(ByVal value As TimeSpan)
            m_TimeOfDayToRouteData = value
        End Set
    End Property

    ''' <summary>Seconds between routes of a Continuous route.</summary>
    Public Property RouteRate As Double
        Get
            Return m_RouteRate
        End Get
        Set(ByVal value As Double)
            ' Not validated here. SetTime clamps a negative rate to 0, and the configuration
            ' review warns about values of 0 or less.
            m_RouteRate = value
        End Set
    End Property

    Public Property UseTagValueForRouteRate As Boolean
        Get
            Return m_UseTagValueForRouteRate
        End Get
        Set(ByVal value As Boolean)
            m_UseTagValueForRouteRate = value
            m_TagsHaveChanged = True
        End Set
    End Property

    Public Property TagForRouteRate As String
        Get
            Return m_TagForRouteRate
        End Get
        Set(ByVal value As String)
            m_TagForRouteRate = If(value, "")
            m_TagsHaveChanged = True
        End Set
    End Property

    Public Property DataRouteFields As ClassDataRouteField()
        Get
            ' Taken under the lock on Me, so the array is swapped together with the stale flag.
            SyncLock Me
                Return m_DataRouteFields
            End SyncLock
        End Get
        Set(ByVal value As ClassDataRouteField())
            SyncLock Me
                ' Nothing becomes an empty array, which keeps loops over the fields free of null
                ' checks on the array itself.
                m_DataRouteFields = If(value, Array.Empty(Of ClassDataRouteField)())
                m_TagsHaveChanged = True
            End SyncLock
        End Set
    End Property

    Friend Function GetCopyOfExistingFields() As ClassDataRouteField()
        ' Array.Clone is shallow: the copy is a new array that holds the same field objects.
        Return CType(DataRouteFields.Clone(), ClassDataRouteField())
    End Function

    Friend Sub AddDataRouteField(ByVal DestinationTag As String, ByVal UseSourceTag As Boolean, ByVal SourceTag As String, ByVal SourceDataType As ClassOASProperties.RouteDataTypes, ByVal SourceValue As Object, ByVal DelayTime As Double)
        ' Copies the current fields, appends one, and assigns the result back through the setter.
        ' The new field therefore appears in one swap that also marks the tags as stale.
        Dim Fields As New List(Of ClassDataRouteField)(DataRouteFields)
        ' A Nothing source value is stored as "". Any other value is turned into a string with
        ' CStr.
        Fields.Add(New ClassDataRouteField(DestinationTag, UseSourceTag, SourceTag, SourceDataType, CStr(If(SourceValue, "")), DelayTime))
        DataRouteFields = Fields.ToArray()
    End Sub

    ''' <summary>Adds one field per destination tag; the other arrays are read at the same index.</summary>
    Friend Sub AddDataRouteFields(ByVal DestinationTags() As String, ByVal UseSourceTags() As Boolean, ByVal SourceTags() As String, ByVal SourceDataTypes() As ClassOASProperties.RouteDataTypes, ByVal SourceValues() As Object, ByVal DelayTimes() As Double)
        Dim Fields As New List(Of ClassDataRouteField)(DataRouteFields)
        ' The loop length comes from DestinationTags, so each other array must have at least as
        ' many entries. A shorter array throws IndexOutOfRangeException before any field is added.
        For Index As Integer = 0 To DestinationTags.Length - 1
            Fields.Add(New ClassDataRouteField(DestinationTags(Index), UseSourceTags(Index), SourceTags(Index), SourceDataTypes(Index), CStr(If(SourceValues(Index), "")), DelayTimes(Index)))
        Next
        ' One assignment, so all the new fields appear in the same pass.
        DataRouteFields = Fields.ToArray()
    End Sub

#End Region

#Region "Runtime"

    ''' <summary>
    ''' Becoming active asks ClassDataRoutes for a fresh subscription of this group's tags
    ''' (its tag map is cleared then) and forgets the values of the previous run.
    ''' </summary>
    Public WriteOnly Property OPCSystemsRuntimeActive As Boolean
        Set(ByVal value As Boolean)
            ' Runs only on a False to True change, so setting True again while already active
            ' keeps the values gathered so far.
            If value And Not m_OPCSystemsRuntimeActive Then
                SyncLock Me
                    m_TagsHaveChanged = True
                    m_Values.Clear()
                    m_ChangedSources.Clear()
                    m_AwaitingDestinations.Clear()
                    m_LastEventValue = Nothing
                    m_EventFired = False
                    m_LastRouteTime = Date.MinValue
                    m_LastPassLocalTime = Date.MinValue
                End SyncLock
            End If
            ' Going inactive drops every queued delayed write, so none of them is written after a
            ' restart.
            If Not value Then
                SyncLock m_DelayedWrites
                    m_DelayedWrites.Clear()
                End SyncLock
            End If
            m_OPCSystemsRuntimeActive = value
        End Set
    End Property

    ''' <summary>
    ''' True after any setter that changes the read tags, and after InitRuntime, until
    ''' GetTagsToRefresh runs.
    ''' </summary>
    Friend ReadOnly Property TagsHaveChanged As Boolean
        Get
            Return m_TagsHaveChanged
        End Get
    End Property

    ''' <summary>
    ''' Every tag the group reads: the enabled control tags, each field's source tag and, for a
    ''' Destination_x_Change route, each destination tag. Clears TagsHaveChanged.
    ''' </summary>
    Friend Function GetTagsToRefresh() As String()
        Dim Tags As New List(Of String)
        ' Skips blank names and names already listed. The check uses the list's default string
        ' equality, which is case-sensitive, so "Tag1" and "tag1" are both kept.
        Dim AddTag = Sub(t As String)
                         If Not String.IsNullOrWhiteSpace(t) AndAlso Not Tags.Contains(t) Then Tags.Add(t)
                     End Sub
        SyncLock Me
            ' Cleared under the lock, before the list is built from the same settings.
            m_TagsHaveChanged = False
            If m_UseTagValueToActivateRoute Then AddTag(m_TagForActivateRoute)
            If m_RouteType = ClassOASProperties.RouteTypes.Event_x_Driven Then AddTag(m_TagForEventDrivenRoute)
            If m_RouteType = ClassOASProperties.RouteTypes.Continuous AndAlso m_UseTagValueForRouteRate Then AddTag(m_TagForRouteRate)
            For Each Field As ClassDataRouteField In m_DataRouteFields
                If Field Is Nothing Then Continue For
                If Field.UseSourceTag Then AddTag(Field.SourceTag)
                ' Destination values are read only for Destination_x_Change, because only that
                ' type compares a field's value with its destination.
                If m_RouteType = ClassOASProperties.RouteTypes.Destination_x_Change Then AddTag(Field.DestinationTag)
            Next
        End SyncLock
        Return Tags.ToArray()
    End Function

    ''' <summary>
    ''' Takes the new values of this group's tags (ClassTagAndValue items). A change of the event
    ''' tag in the configured direction, or of a source tag, is noted for the next SetTime.
    ''' </summary>
    Friend Sub SetValues(ByVal Values As List(Of Object), ByVal SetTime As Date)
        ' Every item is cast to ClassTagAndValue. An item of another type throws; the error is
        ' logged, and the items before it stay applied.
        Try
            SyncLock Me
                For Each Item As ClassTagAndValue In Values
                    Dim Previous As ClassTagAndValue = Nothing
                    ' The previous entry is captured before it is overwritten, because the change
                    ' test further down needs it.
                    Dim HadPrevious As Boolean = m_Values.TryGetValue(Item.TagName, Previous)
                    m_Values(Item.TagName) = Item
                    ' Any value arriving for a tag clears its awaiting mark, so a
                    ' Destination_x_Change field is compared again on the next pass.
                    m_AwaitingDestinations.Remove(Item.TagName)

                    ' Only good-quality event values count. A bad-quality value leaves the
                    ' baseline unchanged.
                    If Item.TagName = m_TagForEventDrivenRoute AndAlso Item.Quality Then
                        Dim NewState As Boolean
                        ' A value that does not convert to Boolean is ignored, and the baseline
                        ' stays as it was.
                        If TryToBoolean(Item.Value, NewState) Then
                            ' Example: with False_x_to_x_True and a stored False, a new True sets
                            ' the fired flag. With the stored value still Nothing, the new value
                            ' is only recorded.
                            If m_LastEventValue IsNot Nothing Then
                                Dim OldState As Boolean = CBool(m_LastEventValue)
                                Select Case m_EventDrivenDigitalRouteType
                                    Case ClassOASProperties.EventRouteTypes.False_x_to_x_True
                                        If Not OldState AndAlso NewState Then m_EventFired = True
                                    Case ClassOASProperties.EventRouteTypes.True_x_to_x_False
                                        If OldState AndAlso Not NewState Then m_EventFired = True
                                    Case ClassOASProperties.EventRouteTypes.Both
                                        If OldState <> NewState Then m_EventFired = True
                                End Select
                            End If
                            ' The baseline moves with every good convertible value, so repeated
                            ' True values after a rise do not fire again.
                            m_LastEventValue = NewState
                        End If
                    End If

                    ' A good value counts as changed when it is the first one, when the previous
                    ' value had bad quality, or when Object.Equals differs. Example: a previous
                    ' good 5 followed by a good 5 is not a change, while a previous bad 5 followed
                    ' by a good 5 is. A boxed Integer 5 and Double 5.0 are not equal here.
                    If Item.Quality AndAlso (Not HadPrevious OrElse Not Previous.Quality OrElse Not Object.Equals(Previous.Value, Item.Value)) Then
                        m_ChangedSources.Add(Item.TagName)
                    End If
                Next
            End SyncLock
        Catch ex As Exception
            LogProcessError("SetValues: Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' One pass: routes the fields when the group fires, then writes the delayed values that are
    ''' due. SetTimeUTC is the pass time, shared by all groups.
    ''' </summary>
    Friend Sub SetTime(ByVal SetTimeUTC As Date)
        ' Holds the immediate writes of this pass, and then the delayed writes that have come due.
        Try
            Dim Writes As New List(Of KeyValuePair(Of String, Object))
            SyncLock Me
                ' ToLocalTime treats a Kind of Unspecified as UTC and leaves a Local value as it
                ' is.
                Dim LocalNow As Date = SetTimeUTC.ToLocalTime()
                ' When this is False nothing routes, but the fired flag and the changed sources
                ' are still cleared below, and the pass time is still recorded.
                If m_OPCSystemsRuntimeActive AndAlso IsActive() Then
                    Dim FireAll As Boolean = False
                    Select Case m_RouteType
                        Case ClassOASProperties.RouteTypes.Event_x_Driven
                            ' Fires only if SetValues saw a matching edge since the previous pass.
                            FireAll = m_EventFired
                        Case ClassOASProperties.RouteTypes.Continuous
                            Dim Rate As Double = m_RouteRate
                            If m_UseTagValueForRouteRate Then
                                Dim RateValue As Double
                                ' A tag rate is used only while it is good and converts to Double.
                                ' Otherwise the configured rate applies.
                                If TryGetGoodDouble(m_TagForRouteRate, RateValue) Then Rate = RateValue
                            End If
                            If Rate < 0 Then Rate = 0
                            ' Example: with a rate of 2 and the last route at 10:00:00 UTC, a pass
                            ' at 10:00:01.5 waits and a pass at 10:00:02 fires. The first active
                            ' pass fires at once because the last route time is MinValue.
                            If m_LastRouteTime = Date.MinValue OrElse (SetTimeUTC - m_LastRouteTime).TotalSeconds >= Rate Then FireAll = True
                        Case ClassOASProperties.RouteTypes.Specific_x_Time_x_of_x_Day
                            If m_LastPassLocalTime <> Date.MinValue Then
                                ' Example: with a target of 08:00, a previous pass at 07:59:59.9
                                ' and a pass now at 08:00:00.1, the group fires once that day. The
                                ' first pass after start never fires, because no previous pass
                                ' time exists yet.
                                Dim Target As Date = LocalNow.Date.Add(m_TimeOfDayToRouteData)
                                If m_LastPassLocalTime < Target AndAlso LocalNow >= Target Then FireAll = True
                            End If
                    End Select

                    For Each Field As ClassDataRouteField In m_DataRouteFields
                        If Field Is Nothing OrElse String.IsNullOrWhiteSpace(Field.DestinationTag) Then Continue For
                        Dim RouteValue As Object = Nothing
                        ' A field with no value available is skipped for this pass, even when the
                        ' group fires. A fixed value that fails to convert logs a Process error on
                        ' each pass.
                        If Not TryGetFieldValue(Field, RouteValue) Then Continue For
                        ' FireAll stays False for the two change types, because the Select above
                        ' has no case for them. For those types the decision below is made per
                        ' field.
                        Dim Route As Boolean = FireAll
                        Select Case m_RouteType
                            Case ClassOASProperties.RouteTypes.Source_x_Change
                                ' Routes only if this field's source tag changed since the last
                                ' pass. A fixed-value field never routes here.
                                Route = Field.UseSourceTag AndAlso m_ChangedSources.Contains(Field.SourceTag)
                            Case ClassOASProperties.RouteTypes.Destination_x_Change
                                Dim Destination As ClassTagAndValue = Nothing
                                ' After a write the destination is left alone until its new value comes back.
                                If Not m_AwaitingDestinations.Contains(Field.DestinationTag) AndAlso m_Values.TryGetValue(Field.DestinationTag, Destination) AndAlso Destination.Quality Then
                                    ' The comparison uses ValuesEqual, so a destination of 3.0 and
                                    ' a route value of Integer 3 count as equal and nothing is
                                    ' written.
                                    Route = Not ValuesEqual(Destination.Value, RouteValue)
                                    ' The mark is cleared only when any value for this destination
                                    ' reaches SetValues, or when the runtime restarts.
                                    If Route Then m_AwaitingDestinations.Add(Field.DestinationTag)
                                End If
                        End Select
                        If Route Then
                            ' A delayed write is queued with the pass time and the delay. It is
                            ' sent on the first pass whose time reaches its WriteTime.
                            If Field.DelayTime > 0 Then
                                SyncLock m_DelayedWrites
                                    m_DelayedWrites.Add(New ClassDelayedWrite(Field.DestinationTag, RouteValue, SetTimeUTC, Field.DelayTime))
                                End SyncLock
                            Else
                                Writes.Add(New KeyValuePair(Of String, Object)(Field.DestinationTag, RouteValue))
                            End If
                        End If
                    Next
                    ' At this point Writes holds only this pass's immediate writes. A change route
                    ' that queued only delayed writes therefore does not update the last route
                    ' time or the count.
                    If FireAll OrElse Writes.Count > 0 Then
                        m_LastRouteTime = SetTimeUTC
                        m_RouteCount += 1
                    End If
                End If
                ' Reset on every pass, active or not, so nothing carries over into the next pass.
                m_EventFired = False
                m_ChangedSources.Clear()
                m_LastPassLocalTime = LocalNow
            End SyncLock

            SyncLock m_DelayedWrites
                ' Walks backwards, so RemoveAt does not shift entries that have not been visited
                ' yet. Due delayed writes are therefore appended in reverse queue order, after the
                ' immediate writes.
                For Index As Integer = m_DelayedWrites.Count - 1 To 0 Step -1
                    Dim Delayed As ClassDelayedWrite = m_DelayedWrites(Index)
                    If Delayed.WriteTime <= SetTimeUTC Then
                        Writes.Add(New KeyValuePair(Of String, Object)(Delayed.DestinationTag, Delayed.WriteValue))
                        m_DelayedWrites.RemoveAt(Index)
                    End If
                Next
            End SyncLock

            ' Sent after the lock on Me is released, so the writer is never called while the
            ' group's state is locked.
            If Writes.Count > 0 Then WriteValues(Writes)

            ' A pass that ends without an exception logs an OK entry for an earlier Process error
            ' and lowers its flag.
            If m_SystemErrorProcess1 Then
                m_SystemErrorProcess1 = False
                OASLogs.LogSystemError(0, False, "Data Route", m_Name, "Process - 001", 1, "SetTime: OK", False, False, "")
            End If
        Catch ex As Exception
            LogProcessError("SetTime: Exception: " & ex.Message)
        End Try
    End Sub

    Private Sub WriteValues(ByVal Writes As List(Of KeyValuePair(Of String, Object)))
        Try
            ' Builds the tag and value arrays that AddWriteValues takes, in the same order as
            ' Writes.
            Dim Tags(Writes.Count - 1) As String
            Dim Values(Writes.Count - 1) As Object
            For Index As Integer = 0 To Writes.Count - 1
                Tags(Index) = Writes(Index).Key
                Values(Index) = Writes(Index).Value
                SyncLock m_LastWrittenValues
                    ' Recorded before the hand-off, so the analysis shows these values even if
                    ' AddWriteValues then throws.
                    m_LastWrittenValues(Tags(Index)) = Values(Index)
                End SyncLock
            Next
            FENREVELWriteTagValues.AddWriteValues(Tags, Values)
            If m_SystemErrorWrite2 Then
                m_SystemErrorWrite2 = False
                OASLogs.LogSystemError(0, False, "Data Route", m_Name, "Write - 002", 2, "WriteValues: OK", False, False, "")
            End If
        Catch ex As Exception
            ' StackFrame(0, True) records this method as the place of the write error.
            OASLogs.LogSystemErrorWithStack(0, True, "Data Route", m_Name, "Write - 002", 2, "WriteValues: Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorWrite2 = True
        End Try
    End Sub

    Private Sub LogProcessError(ByVal Message As String)
        ' StackFrame(1, True) records the method that called LogProcessError, not this helper.
        OASLogs.LogSystemErrorWithStack(0, True, "Data Route", m_Name, "Process - 001", 1, Message, False, False, "", New StackFrame(1, True))
        m_SystemErrorProcess1 = True
    End Sub

    ''' <summary>RouteActive, and the activate tag's value when one is used (bad quality: not active).</summary>
    Private Function IsActive() As Boolean
        ' Reads m_Values, so the caller must hold the lock on Me. SetTime, GetUIStatus and
        ' GetRouteAnalysis all do.
        If Not m_RouteActive Then Return False
        If Not m_UseTagValueToActivateRoute Then Return True
        Dim Activate As ClassTagAndValue = Nothing
        If Not m_Values.TryGetValue(m_TagForActivateRoute, Activate) OrElse Not Activate.Quality Then Return False
        Dim State As Boolean
        ' Example: a good value of 1 or "True" activates the group, 0 does not, and "abc" fails to
        ' convert, which also counts as not active.
        Return TryToBoolean(Activate.Value, State) AndAlso State
    End Function

    ''' <summary>The source tag's value (good quality only), or the fixed value in the field's data type.</summary>
    Private Function TryGetFieldValue(ByVal Field As ClassDataRouteField, ByRef Value As Object) As Boolean
        ' A source tag's value is passed on unconverted. SourceDataType applies only to fixed
        ' values.
        If Field.UseSourceTag Then
            Dim Source As ClassTagAndValue = Nothing
            If Not m_Values.TryGetValue(Field.SourceTag, Source) OrElse Not Source.Quality Then Return False
            Value = Source.Value
            Return True
        End If
        Try
            ' Example: "7" with Byte gives Byte 7, while "300" with Byte overflows. The error is
            ' logged and the field is skipped.
            Value = ConvertRouteValue(Field.SourceValue, Field.SourceDataType)
            Return True
        Catch ex As Exception
            LogProcessError("Field " & Field.DestinationTag & ": Source value """ & Field.SourceValue & """ is not a " & Field.SourceDataType.ToString & ": " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The Else branch turns Double and any type not listed into a Double. These are Visual Basic
    ''' conversions, so strings are parsed with the current culture.
    ''' </summary>
    Friend Shared Function ConvertRouteValue(ByVal Value As Object, ByVal DataType As ClassOASProperties.RouteDataTypes) As Object
        Select Case DataType
            Case ClassOASProperties.RouteDataTypes.Single_x_Float : Return CSng(Value)
            Case ClassOASProperties.RouteDataTypes.SByte : Return CSByte(Value)
            Case ClassOASProperties.RouteDataTypes.Byte : Return CByte(Value)
            Case ClassOASProperties.RouteDataTypes.Short_x_Integer : Return CShort(Value)
            Case ClassOASProperties.RouteDataTypes.Unsigned_x_Short_x_Integer : Return CUShort(Value)
            Case ClassOASProperties.RouteDataTypes.Integer : Return CInt(Value)
            Case ClassOASProperties.RouteDataTypes.Unsigned_x_Integer : Return CUInt(Value)
            Case ClassOASProperties.RouteDataTypes.Long_x_Integer : Return CLng(Value)
            Case ClassOASProperties.RouteDataTypes.Unsigned_x_Long_x_Integer : Return CULng(Value)
            Case ClassOASProperties.RouteDataTypes.Boolean : Return CBool(Value)
            Case ClassOASProperties.RouteDataTypes.String : Return CStr(Value)
            Case Else : Return CDbl(Value)
        End Select
    End Function

    ''' <summary>
    ''' Nothing gives False without a conversion attempt. CBool maps numbers, with any non-zero
    ''' value as True, and the strings "True" and "False". Anything else throws, which is caught and
    ''' returned as False.
    ''' </summary>
    Private Shared Function TryToBoolean(ByVal Value As Object, ByRef Result As Boolean) As Boolean
        Try
            If Value Is Nothing Then Return False
            Result = CBool(Value)
            Return True
        Catch
            Return False
        End Try
    End Function

    Private Function TryGetGoodDouble(ByVal TagName As String, ByRef Result As Double) As Boolean
        Dim Item As ClassTagAndValue = Nothing
        ' An empty name, a missing value or bad quality all return False, and the caller keeps its
        ' configured rate.
        If String.IsNullOrEmpty(TagName) OrElse Not m_Values.TryGetValue(TagName, Item) OrElse Not Item.Quality Then Return False
        Try
            Result = CDbl(Item.Value)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Nothing equals only Nothing. Otherwise Object.Equals is tried first, then a string
    ''' comparison if either value is a string, then a Boolean comparison, then a Double comparison.
    ''' Example: 5 and "5" are equal. True and "1" are not, because the string comparison runs first
    ''' and compares "True" with "1". A failed conversion counts as not equal, so the route writes.
    ''' </summary>
    Private Shared Function ValuesEqual(ByVal A As Object, ByVal B As Object) As Boolean
        If A Is Nothing OrElse B Is Nothing Then Return A Is B
        If Object.Equals(A, B) Then Return True
        Try
            If TypeOf A Is String OrElse TypeOf B Is String Then Return CStr(A) = CStr(B)
            If TypeOf A Is Boolean OrElse TypeOf B Is Boolean Then Return CBool(A) = CBool(B)
            Return CDbl(A) = CDbl(B)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Logs a cleared entry for each error flag that is raised and lowers it. Its messages say the
    ''' route was removed.
    ''' </summary>
    Friend Sub ClearSystemErrors()
        If m_SystemErrorProcess1 Then m_SystemErrorProcess1 = False : OASLogs.LogSystemError(0, False, "Data Route", m_Name, "Process - 001", 1, "ClassDataRoute: Removed", False, False, "")
        If m_SystemErrorWrite2 Then m_SystemErrorWrite2 = False : OASLogs.LogSystemError(0, False, "Data Route", m_Name, "Write - 002", 2, "ClassDataRoute: Removed", False, False, "")
    End Sub

#End Region

#Region "Configuration review"

    ''' <summary>Source and destination tags of the fields, each once, first-seen order.</summary>
    Friend Function GetReferencedTags() As String()
        ' Unlike GetTagsToRefresh, lists every destination whatever the route type, and leaves out
        ' the control tags. Within each field the destination comes before the source.
        Dim Found As New List(Of String)
        For Each Field As ClassDataRouteField In DataRouteFields
            If Field Is Nothing Then Continue For
            If Not String.IsNullOrEmpty(Field.DestinationTag) AndAlso Not Found.Contains(Field.DestinationTag) Then Found.Add(Field.DestinationTag)
            If Field.UseSourceTag AndAlso Not String.IsNullOrEmpty(Field.SourceTag) AndAlso Not Found.Contains(Field.SourceTag) Then Found.Add(Field.SourceTag)
        Next
        Return Found.ToArray()
    End Function

    ''' <summary>The enabled control tags as {label, tag path}; an enabled one with no tag is "".</summary>
    Friend Function GetActiveTagReferences() As List(Of String())
        Dim Refs As New List(Of String())
        ' An enabled control tag is listed even when its name is empty. GetUIStatus and the review
        ' then report such a case as a misconfiguration.
        If m_UseTagValueToActivateRoute Then Refs.Add(New String() {"activate-route tag", If(m_TagForActivateRoute, "")})
        If m_RouteType = ClassOASProperties.RouteTypes.Event_x_Driven Then Refs.Add(New String() {"event-driven route tag", If(m_TagForEventDrivenRoute, "")})
        If m_RouteType = ClassOASProperties.RouteTypes.Continuous AndAlso m_UseTagValueForRouteRate Then Refs.Add(New String() {"route-rate tag", If(m_TagForRouteRate, "")})
        Return Refs
    End Function

    ''' <summary>Tags the route reads ("in") or writes ("out") as {direction, purpose, tag path}.</summary>
    Friend Function GetConfigTagReferences() As List(Of String())
        Dim Refs As New List(Of String())
        For Each Ref As String() In GetActiveTagReferences()
            ' Example: "activate-route tag" becomes "activate-route". Blank tag paths are dropped
            ' here, although GetActiveTagReferences keeps them.
            If Not String.IsNullOrWhiteSpace(Ref(1)) Then Refs.Add(New String() {"in", Ref(0).Replace(" tag", ""), Ref(1)})
        Next
        For Each Field As ClassDataRouteField In DataRouteFields
            If Field Is Nothing Then Continue For
            If Field.UseSourceTag AndAlso Not String.IsNullOrWhiteSpace(Field.SourceTag) Then Refs.Add(New String() {"in", "source", Field.SourceTag})
            If Not String.IsNullOrWhiteSpace(Field.DestinationTag) Then Refs.Add(New String() {"out", "destination", Field.DestinationTag})
        Next
        Return Refs
    End Function

    ''' <summary>Findings as {severity, message, property name}.</summary>
    Friend Function GetConfigReviewIssues() As List(Of String())
        Dim Issues As New List(Of String())
        Dim Fields As ClassDataRouteField() = DataRouteFields
        ' Every field-related finding is reported under the property name "DataRouteTags".
        If Fields.Length = 0 Then Issues.Add({"warning", "The route has no fields, so it writes nothing.", "DataRouteTags"})
        ' Checked only when the fixed rate applies. A tag rate is only known at runtime.
        If m_RouteType = ClassOASProperties.RouteTypes.Continuous AndAlso Not m_UseTagValueForRouteRate AndAlso m_RouteRate <= 0 Then
            Issues.Add({"warning", "The route rate is " & m_RouteRate.ToString & " seconds, so the route writes on every pass.", "RouteRate"})
        End If
        If m_RouteType = ClassOASProperties.RouteTypes.Source_x_Change Then
            For Each Field As ClassDataRouteField In Fields
                If Field IsNot Nothing AndAlso Not Field.UseSourceTag Then
                    Issues.Add({"warning", "The field for """ & Field.DestinationTag & """ has a fixed value, which never changes, so a Source Change route never writes it.", "DataRouteTags"})
                End If
            Next
        End If
        For Each Field As ClassDataRouteField In Fields
            If Field Is Nothing Then Continue For
            ' A field with a blank destination is reported as an error. SetTime skips such a field
            ' without logging anything.
            If String.IsNullOrWhiteSpace(Field.DestinationTag) Then Issues.Add({"error", "A field has no destination tag.", "DataRouteTags"})
            If Field.UseSourceTag AndAlso String.IsNullOrWhiteSpace(Field.SourceTag) Then Issues.Add({"error", "The field for """ & Field.DestinationTag & """ uses a source tag but names none.", "DataRouteTags"})
        Next
        Return Issues
    End Function

    ''' <summary>
    ''' Checks run in order: switched off, missing control tags, an activate tag that is currently
    ''' off, an active system error, and then ready. Any exception gives "na".
    ''' </summary>
    Friend Function GetUIStatus() As String
        Try
            If Not m_RouteActive Then Return "inactive"
            If m_UseTagValueToActivateRoute AndAlso String.IsNullOrEmpty(m_TagForActivateRoute) Then Return "misconfigured"
            If m_RouteType = ClassOASProperties.RouteTypes.Event_x_Driven AndAlso String.IsNullOrEmpty(m_TagForEventDrivenRoute) Then Return "misconfigured"
            ' The activate tag is evaluated only while the runtime is active, because its value
            ' map is emptied on each activation.
            If m_UseTagValueToActivateRoute AndAlso m_OPCSystemsRuntimeActive Then
                SyncLock Me
                    ' Monitor locks are re-entrant, so this works when GetRouteAnalysis calls in
                    ' while it already holds the lock on Me.
                    If Not IsActive() Then Return "inactive"
                End SyncLock
            End If
            ' Checked with the same "Data Route" label and name that the log calls use.
            If HasActiveSystemError("Data Route", m_Name) Then Return "error"
            Return "ready"
        Catch
            Return "na"
        End Try
    End Function

    ''' <summary>The route's state for the web page: settings, the last values seen and what each field would write.</summary>
    Friend Function GetRouteAnalysis() As Object
        ' The lock is held for the whole snapshot, so the field values and the counters come from
        ' the same moment between passes.
        SyncLock Me
            Dim FieldResults As New List(Of Object)
            For Each Field As ClassDataRouteField In m_DataRouteFields
                If Field Is Nothing Then Continue For
                Dim Source As ClassTagAndValue = Nothing
                Dim Destination As ClassTagAndValue = Nothing
                Dim RouteValue As Object = Nothing
                Dim HasValue As Boolean = False
                If Field.UseSourceTag Then
                    ' A missing entry leaves Source as Nothing, so sourceQualityGood is null both
                    ' for a missing source and for a fixed-value field.
                    m_Values.TryGetValue(Field.SourceTag, Source)
                    HasValue = Source IsNot Nothing AndAlso Source.Quality
                    If HasValue Then RouteValue = Source.Value
                Else
                    ' A fixed value that fails to convert leaves routeValueAvailable False, and
                    ' nothing is logged, unlike in TryGetFieldValue.
                    Try
                        RouteValue = ConvertRouteValue(Field.SourceValue, Field.SourceDataType)
                        HasValue = True
                    Catch
                    End Try
                End If
                m_Values.TryGetValue(Field.DestinationTag, Destination)
                Dim LastWritten As Object = Nothing
                SyncLock m_LastWrittenValues
                    m_LastWrittenValues.TryGetValue(Field.DestinationTag, LastWritten)
                End SyncLock
                FieldResults.Add(New With {
                    .destinationTag = Field.DestinationTag,
                    .useSourceTag = Field.UseSourceTag,
                    .sourceTag = Field.SourceTag,
                    .sourceValue = Field.SourceValue,
                    .sourceDataType = Field.SourceDataType.ToString,
                    .delayTime = Field.DelayTime,
                    .routeValue = RouteValue,
                    .routeValueAvailable = HasValue,
                    .sourceQualityGood = If(Source Is Nothing, CType(Nothing, Boolean?), Source.Quality),
                    .destinationValue = If(Destination Is Nothing, Nothing, Destination.Value),
                    .lastWrittenValue = LastWritten
                })
            Next
            Dim Pending As Integer
            SyncLock m_DelayedWrites
                Pending = m_DelayedWrites.Count
            End SyncLock
            Return New With {
                .status = "success",
                .name = m_Name,
                .routeActive = m_RouteActive,
                .runtimeActive = m_OPCSystemsRuntimeActive,
                .activeNow = m_OPCSystemsRuntimeActive AndAlso IsActive(),
                .uiStatus = GetUIStatus(),
                .routeType = m_RouteType.ToString.Replace("_x_", " "),
                .routeCount = m_RouteCount,
                .lastRouteTime = If(m_LastRouteTime = Date.MinValue, CType(Nothing, Date?), m_LastRouteTime),
                .pendingDelayedWrites = Pending,
                .fields = FieldResults,
                .issues = GetConfigReviewIssues()
            }
        End SyncLock
    End Function

#End Region

End Class
