' Holds two groups of settings, one for measuring a device's time on and count and one for
' totalizing a value, and moves each group through three persistence paths. The first path is
' direct construction from values. The second is .NET ISerializable, with a version number and
' named keys. The third is a flat object list that is read back by position. Each GetDataToStore
' or GetTotalValues list starts with a True success flag (or holds only False on failure),
' followed by a version, a length slot filled in last, and the fields in a fixed order; the
' matching array constructor or SetTotalValues reads that order back from a shared ByRef index
' pointing at the version entry, then jumps the index past the block so several blocks can follow
' one another in one array.
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization

Imports System.Text
Imports Newtonsoft.Json
Imports OASBase


''' <summary>
''' Class for holding Time On and Count Parameter Elements
''' </summary>
<Serializable()> Friend Class ClassParameterTimeOnAndCount
    Implements ISerializable

    ''' <summary>
    ''' Carried unchanged through all three persistence paths, together with the optional tag below.
    ''' </summary>
    Friend m_ResetTimeOnAndCount As Boolean

    ' Optional tag name that if it has a value equates to the reset time on and count value used above
    Friend m_ResetTimeOnAndCountTag As String

    ' Measure the time on and count of an external device via PLC
    Friend m_TimeOnAndCountEnable As Boolean

    ' Time of day this devices data is processed from current tables and values to the historic tables and values, typically during light load.
    Friend m_TimeOnAndCountCurrentDayResetHour As Integer = 0
    Friend m_TimeOnAndCountCurrentDayResetMinute As Integer = 0

    ' Time On and Count reporting period in minutes - while running in this level (Saved, logged to database on downtimes)
    Friend m_TimeOnAndCountPeriod1Minutes As Double

    ' Time On and Count reporting period in minutes - while not running in the above level (Saved, logged to database on downtimes)
    Friend m_TimeOnAndCountPeriod2Minutes As Double

    ''' <summary>
    ''' GetObjectData and GetDataToStore store the integer values of these members, and both reading
    ''' constructors cast them back, so renumbering a member would change the meaning of stored
    ''' data. A stored integer outside 0 to 2 is cast without a check and matches no member.
    ''' </summary>
    Public Enum TimeOnTypes
        Hours = 0
        Minutes = 1
        Seconds = 2
    End Enum
    'Time on Units to display on the UI
    Friend m_TimeOnUnits As TimeOnTypes = TimeOnTypes.Minutes

    ''' <summary>
    ''' Copies each argument into its field with no range checks, so an hour of 25 or a negative
    ''' period is kept as given.
    ''' </summary>
    Public Sub New(
                   ByVal NewResetTimeOnAndCount As Boolean,
                   ByVal NewResetTimeOnAndCountTag As String,
                   ByVal NewTimeOnAndCountEnable As Boolean,
                   ByVal NewTimeOnAndCountCurrentDayResetHour As Integer,
                   ByVal NewTimeOnAndCountCurrentDayResetMinute As Integer,
                   ByVal NewTimeOnAndCountPeriod1Minutes As Double,
                   ByVal NewTimeOnAndCountPeriod2Minutes As Double,
                   ByVal NewTimeOnUnits As TimeOnTypes
                  )
        Try

            m_ResetTimeOnAndCount = NewResetTimeOnAndCount

            m_ResetTimeOnAndCountTag = NewResetTimeOnAndCountTag

            m_TimeOnAndCountEnable = NewTimeOnAndCountEnable
            m_TimeOnAndCountCurrentDayResetHour = NewTimeOnAndCountCurrentDayResetHour
            m_TimeOnAndCountCurrentDayResetMinute = NewTimeOnAndCountCurrentDayResetMinute
            m_TimeOnAndCountPeriod1Minutes = NewTimeOnAndCountPeriod1Minutes
            m_TimeOnAndCountPeriod2Minutes = NewTimeOnAndCountPeriod2Minutes
            m_TimeOnUnits = NewTimeOnUnits

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassParameterTimeOnAndCount: New: Main Exception: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Deserialization constructor that reads the entries written by GetObjectData. The stored
    ''' version decides which keys exist: version 1 or above has the flags, tag and reset time;
    ''' version 10 or above has the periods as Doubles; version 9 or above has the units.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Try

            ' If this key is missing, GetInt32 throws and the catch leaves every field at its
            ' declaration default.
            Dim VersionNumber As Integer = info.GetInt32("VersionNumber")

            If VersionNumber >= 1 Then
                m_ResetTimeOnAndCount = (info.GetBoolean("ResetTimeOnAndCount"))

                m_ResetTimeOnAndCountTag = (info.GetString("ResetTimeOnAndCountTag"))

                m_TimeOnAndCountEnable = info.GetBoolean("TimeOnAndCountEnable")
                m_TimeOnAndCountCurrentDayResetHour = info.GetInt32("TimeOnAndCountCurrentDayResetHour")
                m_TimeOnAndCountCurrentDayResetMinute = info.GetInt32("TimeOnAndCountCurrentDayResetMinute")
                ' GetObjectData writes version 10, so this branch normally takes the Dbl keys and
                ' a period of 7.5 minutes comes back as 7.5. Data with a lower version has only
                ' the Int32 keys, which are widened to Double here.
                If VersionNumber >= 10 Then
                    m_TimeOnAndCountPeriod1Minutes = (info.GetDouble("TimeOnAndCountPeriod1MinutesDbl"))
                    m_TimeOnAndCountPeriod2Minutes = (info.GetDouble("TimeOnAndCountPeriod2MinutesDbl"))
                Else
                    m_TimeOnAndCountPeriod1Minutes = (info.GetInt32("TimeOnAndCountPeriod1Minutes"))
                    m_TimeOnAndCountPeriod2Minutes = (info.GetInt32("TimeOnAndCountPeriod2Minutes"))
                End If
            End If
            ' This check sits outside the version 1 block, and data below version 9 leaves
            ' m_TimeOnUnits at its Minutes default.
            If VersionNumber >= 9 Then
                Dim timeOnUnits = info.GetInt32("TimeOnUnits")

                m_TimeOnUnits = CType(timeOnUnits, TimeOnTypes)
            End If

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassParameterTimeOnAndCount: New: Main Exception: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes version 10, the highest version the deserialization constructor branches on, so a
    ''' round trip takes the Double period keys and also reads the units.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        Try

            Dim VersionNumber As Integer = 10
            info.AddValue("VersionNumber", VersionNumber)

            info.AddValue("ResetTimeOnAndCount", m_ResetTimeOnAndCount)

            info.AddValue("ResetTimeOnAndCountTag", m_ResetTimeOnAndCountTag)


            info.AddValue("TimeOnAndCountEnable", m_TimeOnAndCountEnable)
            info.AddValue("TimeOnAndCountCurrentDayResetHour", m_TimeOnAndCountCurrentDayResetHour)
            info.AddValue("TimeOnAndCountCurrentDayResetMinute", m_TimeOnAndCountCurrentDayResetMinute)
            ' CInt rounds to the nearest whole number, with halves going to the even number, so
            ' 7.6 is stored as 8 and 2.5 as 2 under the Int32 keys. The exact value goes under the
            ' Dbl keys below, which the constructor reads for version 10.
            Dim val As Integer = CInt(m_TimeOnAndCountPeriod1Minutes)
            info.AddValue("TimeOnAndCountPeriod1Minutes", val)
            val = CInt(m_TimeOnAndCountPeriod2Minutes)
            info.AddValue("TimeOnAndCountPeriod2Minutes", val)

            info.AddValue("TimeOnAndCountPeriod1MinutesDbl", m_TimeOnAndCountPeriod1Minutes)
            info.AddValue("TimeOnAndCountPeriod2MinutesDbl", m_TimeOnAndCountPeriod2Minutes)

            ' Stored as an integer so the reader can cast it back with CType.
            Dim TimeOnUnits As Integer = CInt(m_TimeOnUnits)
            info.AddValue("TimeOnUnits", TimeOnUnits)

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassParameterTimeOnAndCount: GetObjectData: Main Exception: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Reads the layout written by GetDataToStore, starting at IndexWithinArray, which must point
    ''' at the version entry and not at the leading success flag. The index is ByRef and shared with
    ''' the caller: it advances per field and, when a length entry exists, is finally set to the
    ''' start plus that length.
    ''' </summary>
    Public Sub New(ByVal ValuesArray() As Object, ByRef IndexWithinArray As Integer)
        'Note that each ParameterX class handles the datacomsteam.StartIndexWithinByteArray and .StartIndexWithinByteArray values it is given and resets them for the next time
        Dim VersionNumber As Integer
        Dim StartIndexWithinByteArray As Integer
        ' -1 means no length entry was read, so the final jump is skipped and the index stays
        ' wherever reading stopped.
        Dim NewLengthForRestOfByteArray As Integer = -1
        Try
            StartIndexWithinByteArray = IndexWithinArray
            VersionNumber = CInt(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1
            ' From version 2 on, the length slot follows the version; version 1 data goes straight
            ' to the fields.
            If VersionNumber >= 2 Then
                NewLengthForRestOfByteArray = CInt(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1
            End If


            m_ResetTimeOnAndCount = (CBool(ValuesArray(IndexWithinArray)))
            IndexWithinArray += 1
            m_ResetTimeOnAndCountTag = CStr(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1

            m_TimeOnAndCountEnable = CBool(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1
            m_TimeOnAndCountCurrentDayResetHour = CInt(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1
            m_TimeOnAndCountCurrentDayResetMinute = CInt(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1
            ' Periods are read with CDbl whatever the version, so both an Integer entry and a
            ' Double entry convert, and a Double keeps its fraction.
            m_TimeOnAndCountPeriod1Minutes = CDbl(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1
            m_TimeOnAndCountPeriod2Minutes = CDbl(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1

            ' Below version 9 there is no units entry, so the index is not advanced for one and
            ' m_TimeOnUnits keeps its Minutes default.
            If VersionNumber >= 9 Then
                Dim NewType As Integer = CInt(ValuesArray(IndexWithinArray))
                m_TimeOnUnits = CType(NewType, TimeOnTypes)
                IndexWithinArray += 1
            End If

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassParameterTimeOnAndCount: New: Main Exception: " & ex.Message)
        End Try
        ' This runs after the Try, so even if a cast fails partway the index still lands on the
        ' next block; fields already read keep their new values and the rest keep their defaults.
        ' Example: with the version at index 5 and the length 10 from GetDataToStore, the index
        ' ends at 15, the entry right after the units.
        If NewLengthForRestOfByteArray > -1 Then
            IndexWithinArray = StartIndexWithinByteArray + NewLengthForRestOfByteArray
        End If
    End Sub

    ''' <summary>
    ''' Builds the flat list read by the array constructor: a True flag, version 9, a length slot,
    ''' then the fields in exactly the order that constructor reads them. Adding or moving a field
    ''' means changing both methods.
    ''' </summary>
    Friend Function GetDataToStore() As List(Of Object)
        Try

            Dim AllValuesList As New List(Of Object)
            Dim VersionNumber As Integer = 9
            AllValuesList.Add(True)
            AllValuesList.Add(VersionNumber)

            Dim LengthForRestOfValues As Integer
            ' Remembers the position of the length slot; the length is written last because it
            ' depends on the final count.
            Dim IndexForLengthOfRestOfValues = AllValuesList.Count
            AllValuesList.Add(-1)

            AllValuesList.Add(m_ResetTimeOnAndCount)
            AllValuesList.Add(m_ResetTimeOnAndCountTag)

            AllValuesList.Add(m_TimeOnAndCountEnable)
            AllValuesList.Add(m_TimeOnAndCountCurrentDayResetHour)
            AllValuesList.Add(m_TimeOnAndCountCurrentDayResetMinute)

            AllValuesList.Add(m_TimeOnAndCountPeriod1Minutes)
            AllValuesList.Add(m_TimeOnAndCountPeriod2Minutes)

            Dim TimeOnUnits As Integer = CInt(m_TimeOnUnits)
            AllValuesList.Add(TimeOnUnits)


            ' Subtracting one leaves out the leading flag, so the length covers the version, the
            ' length slot itself and all fields. Example: 11 entries give 10, which is the
            ' distance from the version entry to the first entry after this block.
            LengthForRestOfValues = AllValuesList.Count - 1

            AllValuesList(IndexForLengthOfRestOfValues) = LengthForRestOfValues

            Return AllValuesList
        Catch ex As Exception
            ' On failure the list holds only False, with no version or length, so a caller can
            ' tell failure from the flag alone.
            Dim EmptyList As New List(Of Object)
            EmptyList.Add(False)
            If m_LogErrors Then LogError("ClassParameterTimeOnAndCount: GetDataToStore: Main Exception: " & ex.Message)
            Return EmptyList
        End Try
    End Function


End Class

''' <summary>
''' Class for holding Totaling Information.
''' </summary>
<Serializable()> Friend Class ClassParameterTotal
    Implements ISerializable

    ''' <summary>
    ''' The fields from here to m_Reset_Tag are configuration and go through GetObjectData and
    ''' GetDataToStore; the runtime fields further down do not.
    ''' </summary>
    Friend m_Enable As Boolean = False


    ' Optional tag name that if it has a status would select if the above value should give the current Active status because of the value of that tag (a True takes effect).
    ' Used to override active selection when need to disable as from an HMI
    Friend m_Active As Boolean = True
    ''' <summary>
    ''' When this is True and m_Active_Tag is not empty, the constructors do not copy m_Active into
    ''' IsActive, so IsActive stays False.
    ''' </summary>
    Friend m_Active_By_Tag As Boolean = False
    Friend m_Active_Tag As String = ""

    ' Sample Rate in microseconds (seconds x 1000), How often the trend values are created
    Friend m_Sample_Rate As Integer = 1


    ' Their is a Trigger value first, and this is a gain. Here the actual to total is multiplied by the gain to totalize
    Friend m_Gain As Double = 1
    ''' <summary>
    ''' Gain follows the same rule: it counts as tag-driven only when this is True and m_Gain_Tag is
    ''' not empty, and in that case Gain_Set stays False.
    ''' </summary>
    Friend m_Gain_By_Tag As Boolean = False
    Friend m_Gain_Tag As String = ""

    ' Total starts at this value after reset (can be negative but not used normally)
    Friend m_Initial As Double = 0

    ''' <summary>
    ''' The reset settings are stored and round-tripped with the other settings; this class does not
    ''' act on them itself.
    ''' </summary>
    Friend m_Reset_Daily As Boolean = False
    Friend m_Reset_Monthly As Boolean = False
    Friend m_Reset_Hour As Integer = 0
    Friend m_Reset_Minute As Integer = 0
    Friend m_Reset_By_Tag As Boolean = False
    Friend m_Reset_Tag As String = ""



    ''' <summary>
    ''' Runtime totalizing state, carried only by GetTotalValues and SetTotalValues. An object built
    ''' by any constructor starts with these defaults (timestamps at dt1970) until SetTotalValues
    ''' restores them.
    ''' </summary>
    Friend Total As Double = 0
    Friend TotalPrevious As Double = 0
    Friend TotalSamples As Integer = 0
    Friend TotalPreviousSamples As Integer = 0
    Friend TotalTimestamp As Date = dt1970
    Friend TotalPreviousTimestamp As Date = dt1970
    Friend Last_Sample_Time As Date = dt1970
    Friend Last_Sample_Time_Set As Boolean
    Friend NeedsReset As Boolean = False
    Friend LastResetDayOfYear As Integer = 0

    ''' <summary>
    ''' Working gain values: Gain starts as m_Gain, and Gain_Set starts True only when the gain is
    ''' not tag-driven.
    ''' </summary>
    Friend Gain_Set As Boolean = False
    Friend Gain As Double = 1

    ''' <summary>
    ''' Starts False; the constructors copy m_Active into it only when activation is not tag-driven.
    ''' </summary>
    Friend IsActive As Boolean = False

    ''' <summary>
    ''' Copies each argument into its field, then derives IsActive and Gain_Set from them with the
    ''' same logic as the other two constructors.
    ''' </summary>
    Public Sub New(ByVal newEnable As Boolean,
                   ByVal newActive As Boolean,
                   ByVal newActive_Set_With_Tag As Boolean,
                   ByVal newActive_Tag As String,
                   ByVal newSample_Rate As Integer,
                   ByVal newGain As Double,
                   ByVal newGain_By_Tag As Boolean,
                   ByVal newGain_Tag As String,
                   ByVal newInitial As Double,
                   ByVal newReset_Daily As Boolean,
                   ByVal newReset_Monthly As Boolean,
                   ByVal newReset_Hour As Integer,
                   ByVal newReset_Minute As Integer,
                   ByVal newReset_By_Tag As Boolean,
                   ByVal newReset_Tag As String
                   )
        Try
            m_Enable = newEnable
            m_Active = newActive
            m_Active_By_Tag = newActive_Set_With_Tag
            m_Active_Tag = newActive_Tag
            m_Sample_Rate = newSample_Rate
            m_Gain = newGain
            m_Gain_By_Tag = newGain_By_Tag
            m_Gain_Tag = newGain_Tag
            m_Initial = newInitial
            m_Reset_Daily = newReset_Daily
            m_Reset_Monthly = newReset_Monthly
            m_Reset_Hour = newReset_Hour
            m_Reset_Minute = newReset_Minute
            m_Reset_By_Tag = newReset_By_Tag
            m_Reset_Tag = newReset_Tag

            ' Or evaluates both sides, and VB string equality treats a Nothing tag as equal to an
            ' empty string, so a missing tag also counts as no tag. Example: m_Active_By_Tag True
            ' with an empty tag still copies m_Active.
            If m_Active_By_Tag = False Or m_Active_Tag = "" Then

                IsActive = m_Active

            End If

            ' Gain is copied even when the gain is tag-driven, so it holds the configured value
            ' until something sets it from the tag.
            Gain = m_Gain
            If m_Gain_By_Tag = False Or m_Gain_Tag = "" Then
                Gain_Set = True
            End If

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassParameterTotal: New: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Deserialization constructor for the GetObjectData entries. All configuration keys are read
    ''' for version 1 and above, and IsActive and Gain_Set are recomputed afterwards because they
    ''' are never stored.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Try
            Dim VersionNumber As Integer = info.GetInt32("VersionNumber")
            If VersionNumber >= 1 Then
                m_Enable = info.GetBoolean("Enable")
                m_Active = info.GetBoolean("Active")

                m_Active_By_Tag = info.GetBoolean("Active_By_Tag")
                m_Active_Tag = info.GetString("Active_Tag")
                m_Sample_Rate = info.GetInt32("Sample_Rate")
                m_Gain = info.GetDouble("Gain")
                m_Gain_By_Tag = info.GetBoolean("Gain_By_Tag")
                m_Gain_Tag = info.GetString("Gain_Tag")
                m_Initial = info.GetDouble("Initial")
                m_Reset_Daily = info.GetBoolean("Reset_Daily")
                m_Reset_Monthly = info.GetBoolean("Reset_Monthly")
                m_Reset_Hour = info.GetInt32("Reset_Hour")
                m_Reset_Minute = info.GetInt32("Reset_Minute")
                m_Reset_By_Tag = info.GetBoolean("Reset_By_Tag")
                m_Reset_Tag = info.GetString("Reset_Tag")
            End If

            ' Runs whatever the version, so data below version 1 derives these values from the
            ' declaration defaults.
            If m_Active_By_Tag = False Or m_Active_Tag = "" Then

                IsActive = m_Active

            End If

            Gain = m_Gain
            If m_Gain_By_Tag = False Or m_Gain_Tag = "" Then
                Gain_Set = True
            End If
        Catch ex As Exception
            If m_LogErrors Then LogError("ClassParameterTotal: New: Main Exception: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes version 2 and the configuration fields only; the runtime totals travel through
    ''' GetTotalValues instead.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        Try
            Dim VersionNumber As Integer = 2
            info.AddValue("VersionNumber", VersionNumber)

            info.AddValue("Enable", m_Enable)
            info.AddValue("Active", m_Active)

            info.AddValue("Active_By_Tag", m_Active_By_Tag)
            info.AddValue("Active_Tag", m_Active_Tag)
            info.AddValue("Sample_Rate", m_Sample_Rate)
            info.AddValue("Gain", m_Gain)
            info.AddValue("Gain_By_Tag", m_Gain_By_Tag)
            info.AddValue("Gain_Tag", m_Gain_Tag)
            info.AddValue("Initial", m_Initial)
            info.AddValue("Reset_Daily", m_Reset_Daily)
            info.AddValue("Reset_Monthly", m_Reset_Monthly)
            info.AddValue("Reset_Hour", m_Reset_Hour)
            info.AddValue("Reset_Minute", m_Reset_Minute)
            info.AddValue("Reset_By_Tag", m_Reset_By_Tag)
            info.AddValue("Reset_Tag", m_Reset_Tag)

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassParameterTotal: GetObjectData: Main Exception: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Array counterpart of GetDataToStore, with the same index contract as the time-on
    ''' constructor. Example: with the version at index 0 and the length 17, the index ends at 17,
    ''' one past m_Reset_Tag.
    ''' </summary>
    Public Sub New(ByVal ValuesArray() As Object, ByRef IndexWithinArray As Integer)
        'Note that each ParameterX class handles the datacomsteam.StartIndexWithinByteArray and .StartIndexWithinByteArray values it is given and resets them for the next time
        Dim VersionNumber As Integer
        Dim StartIndexWithinByteArray As Integer
        Dim NewLengthForRestOfByteArray As Integer = -1
        Try
            StartIndexWithinByteArray = IndexWithinArray
            VersionNumber = CInt(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1
            ' Version 1 data has no length slot, so after the read the index simply follows the
            ' last field.
            If VersionNumber >= 2 Then
                NewLengthForRestOfByteArray = CInt(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1
            End If

            m_Enable = CBool(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1
            m_Active = CBool(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1
            m_Active_By_Tag = CBool(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1
            m_Active_Tag = CStr(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1
            m_Sample_Rate = CInt(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1
            m_Gain = CDbl(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1
            m_Gain_By_Tag = CBool(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1
            m_Gain_Tag = CStr(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1
            m_Initial = CDbl(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1
            m_Reset_Daily = CBool(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1
            m_Reset_Monthly = CBool(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1
            m_Reset_Hour = CInt(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1
            m_Reset_Minute = CInt(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1
            m_Reset_By_Tag = CBool(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1
            m_Reset_Tag = CStr(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1

            ' The derived values are recomputed from the restored settings, as in the other two
            ' constructors.
            If m_Active_By_Tag = False Or m_Active_Tag = "" Then

                IsActive = m_Active

            End If

            Gain = m_Gain
            If m_Gain_By_Tag = False Or m_Gain_Tag = "" Then
                Gain_Set = True
            End If

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassParameterTotal: New: Main Exception: " & ex.Message)
        End Try
        ' Placed outside the Try so that a failed cast still leaves the caller at the next block.
        If NewLengthForRestOfByteArray > -1 Then
            IndexWithinArray = StartIndexWithinByteArray + NewLengthForRestOfByteArray
        End If

    End Sub

    ''' <summary>
    ''' The order here must match the array constructor field by field; the length slot is filled in
    ''' only after all 15 fields are added.
    ''' </summary>
    Friend Function GetDataToStore() As List(Of Object)
        Try

            Dim AllValuesList As New List(Of Object)
            Dim VersionNumber As Integer = 2
            AllValuesList.Add(True)
            AllValuesList.Add(VersionNumber)

            Dim LengthForRestOfValues As Integer
            Dim IndexForLengthOfRestOfValues = AllValuesList.Count
            AllValuesList.Add(-1)
            AllValuesList.Add(m_Enable)
            AllValuesList.Add(m_Active)
            AllValuesList.Add(m_Active_By_Tag)
            AllValuesList.Add(m_Active_Tag)
            AllValuesList.Add(m_Sample_Rate)
            AllValuesList.Add(m_Gain)
            AllValuesList.Add(m_Gain_By_Tag)
            AllValuesList.Add(m_Gain_Tag)
            AllValuesList.Add(m_Initial)
            AllValuesList.Add(m_Reset_Daily)
            AllValuesList.Add(m_Reset_Monthly)
            AllValuesList.Add(m_Reset_Hour)
            AllValuesList.Add(m_Reset_Minute)
            AllValuesList.Add(m_Reset_By_Tag)
            AllValuesList.Add(m_Reset_Tag)

            ' 18 entries minus the flag give 17, the distance from the version entry to the entry
            ' after m_Reset_Tag.
            LengthForRestOfValues = AllValuesList.Count - 1

            AllValuesList(IndexForLengthOfRestOfValues) = LengthForRestOfValues

            Return AllValuesList
        Catch ex As Exception
            Dim EmptyList As New List(Of Object)
            EmptyList.Add(False)
            If m_LogErrors Then LogError("ClassParameterTotal: GetDataToStore: Main Exception: " & ex.Message)
            Return EmptyList
        End Try
    End Function

    ''' <summary>
    ''' Restores the runtime totals from the layout written by GetTotalValues, using the same
    ''' versioned header and index jump as the constructors. It does not touch the configuration or
    ''' recompute IsActive and Gain.
    ''' </summary>
    Friend Sub SetTotalValues(ByVal ValuesArray() As Object, ByRef IndexWithinArray As Integer)
        'Note that each ParameterX class handles the datacomsteam.StartIndexWithinByteArray and .StartIndexWithinByteArray values it is given and resets them for the next time
        Dim VersionNumber As Integer
        Dim StartIndexWithinByteArray As Integer
        Dim NewLengthForRestOfByteArray As Integer = -1
        Try
            StartIndexWithinByteArray = IndexWithinArray
            VersionNumber = CInt(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1
            If VersionNumber >= 2 Then
                NewLengthForRestOfByteArray = CInt(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1
            End If

            Total = CDbl(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1
            TotalPrevious = CDbl(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1
            TotalSamples = CInt(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1
            TotalPreviousSamples = CInt(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1
            ' If an entry cannot convert, the call throws into the catch, and this field and every
            ' later one keep their previous values.
            TotalTimestamp = CDate(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1
            TotalPreviousTimestamp = CDate(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1
            Last_Sample_Time = CDate(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1
            Last_Sample_Time_Set = (CBool(ValuesArray(IndexWithinArray)))
            IndexWithinArray += 1
            NeedsReset = CBool(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1
            LastResetDayOfYear = CInt(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassParameterTotal: SetTotalValues: Main Exception: " & ex.Message)
        End Try
        ' With the version at index k and the length 12, the index ends at k + 12, one past
        ' LastResetDayOfYear.
        If NewLengthForRestOfByteArray > -1 Then
            IndexWithinArray = StartIndexWithinByteArray + NewLengthForRestOfByteArray
        End If
    End Sub

    ''' <summary>
    ''' Snapshot of the runtime totals in the order SetTotalValues reads them, with the same flag,
    ''' version and length header as GetDataToStore.
    ''' </summary>
    Friend Function GetTotalValues() As List(Of Object)
        Try
            Dim AllValuesList As New List(Of Object)
            Dim VersionNumber As Integer = 2
            AllValuesList.Add(True)
            AllValuesList.Add(VersionNumber)

            Dim LengthForRestOfValues As Integer
            Dim IndexForLengthOfRestOfValues = AllValuesList.Count
            AllValuesList.Add(-1)
            AllValuesList.Add(Total)
            AllValuesList.Add(TotalPrevious)
            AllValuesList.Add(TotalSamples)
            AllValuesList.Add(TotalPreviousSamples)
            AllValuesList.Add(TotalTimestamp)
            AllValuesList.Add(TotalPreviousTimestamp)
            AllValuesList.Add(Last_Sample_Time)
            AllValuesList.Add(Last_Sample_Time_Set)
            AllValuesList.Add(NeedsReset)
            AllValuesList.Add(LastResetDayOfYear)

            ' 13 entries minus the flag give 12.
            LengthForRestOfValues = AllValuesList.Count - 1

            AllValuesList(IndexForLengthOfRestOfValues) = LengthForRestOfValues

            Return AllValuesList
        Catch ex As Exception
            ' A lone False signals failure, as in GetDataToStore.
            Dim EmptyList As New List(Of Object)
            EmptyList.Add(False)
            If m_LogErrors Then LogError("ClassParameterTotal: GetTotalValues: Main Exception: " & ex.Message)
            Return EmptyList
        End Try
    End Function

End Class
