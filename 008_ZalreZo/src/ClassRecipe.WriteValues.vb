' Turns the database values loaded into a recipe into one batch of tag writes and sends it. Each
' field in m_WorkingDBFieldsArray is checked for a good read. Each of its tag names is then
' compared with the cached current value in m_colTags, so only tags that differ, that are missing
' from the cache, whose cache quality is bad, or whose comparison throws are queued in the
' parallel TagNames and TagValues lists. For the three recognised OEM codes, fields with an
' ArrayIndex are packed into single-precision arrays on m_VisionaryDataArrays, and those arrays
' are sent as whole-array tags at the head of the batch. The batch goes to
' RecipeClientTags.WriteValues when any queued tag name starts with "\\", and to AddWriteValues
' otherwise. Afterwards the method either completes the download at once, fails it at once in
' write-always mode, or sets m_WaitingForFinalValues, while ErrorStep records how far it got for
' the exception log.
Imports System.Runtime.Serialization
Imports System.Text
Imports Google.Protobuf.WellKnownTypes
Imports BrateRa
Imports ZalreZo.OAS.SystemTypes
Imports ZalreZo.DriverCommon
Imports ZalreZo.DriverCommon.CIPDriverTagReference
Imports ZalreZo.ModuleCommon
Imports ZalreZo.OAS.PLCTypes.OASPLCTags
Imports ZalreZo.OASTagFunctions
Imports ZalreZo.OAS

Partial Public Class ClassRecipe
    Implements ISerializable


    ''' <summary>
    ''' Works from m_WorkingDBFieldsArray and m_colTags as they stand and returns nothing, so its
    ''' outcome shows only through the m_ flags, the logs, the alarm queue and SuccessfulDownload.
    ''' m_AllValuesWritten is only ever set to False here, so the value it holds on entry decides
    ''' the completion checks at the end unless a bad database field clears it.
    ''' </summary>
    Private Sub WriteValues()
        ' Breadcrumb only: each stage overwrites it, and the outer Catch puts its last value into
        ' the error 61 message. For example, a logged "Error Step: 9" means the throw came while
        ' storing a field into the master control array. Back-to-back assignments such as 20, 21,
        ' 22, 23 simply leave the last number.
        Dim ErrorStep As Integer = 0

        ' An exception not caught by the inner comparison Try blocks lands in the Catch at the
        ' end, which logs and sets m_SystemError61. If the throw comes before the dispatch,
        ' nothing from the partly built batch is written and the waiting flags are left as they
        ' were.
        Try
            Dim sbTmp As StringBuilder


            ' Cleared on every call so the per-tag lines collected in the standard branch describe
            ' only this run; the OEM branches never add to it.
            m_ValuesWrttenForLogging.Clear()
            ' Only the start marker is logged here; the lines gathered in m_ValuesWrttenForLogging
            ' are not emitted by this method.
            If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "WriteValues")

            ' TagNames and TagValues are parallel: the value at each position is written to the
            ' tag name at the same position, and every insertion below keeps that pairing.
            Dim TagNames As New List(Of String)
            Dim TagValues As New List(Of Object)
            Dim tagname As String
            Dim index As Integer
            Dim dbfield As ClassDBField
            Dim tag As ClassSimpleTagWithFieldIndex
            Dim WriteValue As Boolean
            ' Becomes True as soon as any queued individual tag name starts with "\\". The whole
            ' batch, OEM array tags included, then goes through RecipeClientTags instead of
            ' AddWriteValues.
            Dim UriReferenceUsed As Boolean = False

            ' OEM recipes take the Visionary branches below. An OEM code matching none of them
            ' queues nothing, so TagNames stays empty and control goes straight to the completion
            ' checks.
            If m_RecipeType = RecipeTypes.OEM Then
                ' Packs indexed fields into a block whose first 400 (40 * 10) entries are zeroed
                ' and sent as one write to MasterControl.Array.Value. Fields without an index are
                ' written to their own tags.
                If m_OEMCode = "VisionaryMasterControlParameters" Then
                    ' Created only when missing and kept in a field, so the arrays persist between
                    ' calls; zeroing them first stops values from an earlier pass surviving in
                    ' slots this recipe does not set.
                    If m_VisionaryDataArrays Is Nothing Then m_VisionaryDataArrays = New ClassRecipeVisionary

                    ErrorStep = 1
                    ' Slots not set by a field with an ArrayIndex are sent as 0, because the whole
                    ' array is written whichever entries changed.
                    For index = 0 To 40 * 10 - 1
                        m_VisionaryDataArrays.m_VisionaryMasterControlParametersArray(index) = 0
                    Next

                    ErrorStep = 2
                    ' The array tag name is queued first with no value yet; its value is inserted
                    ' at position 0 after the loop so it lines up with this name.
                    TagNames.Add("MasterControl.Array.Value")

                    ErrorStep = 3
                    ' Entries that are Nothing, fields with no Tags array and fields with an empty
                    ' one are skipped silently, with no error and no effect on m_AllValuesWritten.
                    For Each dbfield In m_WorkingDBFieldsArray

                        ErrorStep = 4
                        If dbfield IsNot Nothing Then


                            ErrorStep = 5
                            If dbfield.Tags IsNot Nothing Then

                                ErrorStep = 6
                                If dbfield.Tags.GetLength(0) > 0 Then
                                    ErrorStep = 7
                                    ' A field counts as good only when its read quality is True
                                    ' and a value was read; otherwise it takes the bad-quality
                                    ' Else below and its value is never queued.
                                    If dbfield.ReadValueQuality And dbfield.ReadValue IsNot Nothing Then
                                        ErrorStep = 8
                                        ' An ArrayIndex of 0 or more routes the value into the
                                        ' array and ignores the field's tag names. -1 or lower
                                        ' writes the value to each listed tag instead. Example:
                                        ' ArrayIndex 12 with value 3.5 sets element 12 to 3.5F. A
                                        ' value CSng cannot convert, or an index past the array's
                                        ' end, throws into the outer Catch with ErrorStep 9.
                                        If dbfield.ArrayIndex > -1 Then
                                            ErrorStep = 9
                                            m_VisionaryDataArrays.m_VisionaryMasterControlParametersArray(dbfield.ArrayIndex) = CSng(dbfield.ReadValue)
                                        Else

                                            ErrorStep = 10
                                            ' Each non-empty name is handled on its own, so a
                                            ' field with three tags can queue up to three writes
                                            ' of the same value. Empty names are ignored.
                                            For Each tagname In dbfield.Tags 'these tags will be full tags. (include task name)
                                                ErrorStep = 11
                                                If tagname <> "" Then

                                                    If tagname.StartsWith("\\") Then
                                                        UriReferenceUsed = True
                                                    End If

                                                    WriteValue = False

                                                    ErrorStep = 12
                                                    tag = Nothing
                                                    ' A name absent from m_colTags has no cached value
                                                    ' to compare, so it falls to the Else below and is
                                                    ' always written.
                                                    If m_colTags.ContainsKey(tagname) Then tag = CType(m_colTags(tagname), ClassSimpleTagWithFieldIndex)

                                                    ErrorStep = 13
                                                    If tag IsNot Nothing Then

                                                        ErrorStep = 14
                                                        Try
                                                            ' A tag whose cached quality is bad is always
                                                            ' written, since a bad-quality cached value is never
                                                            ' compared.
                                                            If tag.TagQuality Then
                                                                ErrorStep = 15
                                                                ' A deadband of 0 or less makes every comparison an
                                                                ' exact text comparison.
                                                                If m_FloatDeadband > 0 Then
                                                                    ErrorStep = 16
                                                                    ' Or evaluates both sides, so a Nothing cached value
                                                                    ' makes GetType throw and the Catch below forces the
                                                                    ' write. Only Double is tested here, so Single
                                                                    ' values are compared as text in this branch.
                                                                    If dbfield.ReadValue.GetType Is GetType(Double) Or tag.TagValue.GetType Is GetType(Double) Then
                                                                        ErrorStep = 17
                                                                        ' Writes only when the database value lies outside
                                                                        ' the closed band around the cached value. Example:
                                                                        ' deadband 0.5 and cached 10.0 give a band of 9.5 to
                                                                        ' 10.5. A database value of 10.4 is skipped, 10.6 is
                                                                        ' written, and exactly 10.5 is skipped.
                                                                        If CDbl(dbfield.ReadValue) > CDbl(tag.TagValue) + m_FloatDeadband Or CDbl(dbfield.ReadValue) < CDbl(tag.TagValue) - m_FloatDeadband Then
                                                                            WriteValue = True
                                                                        End If
                                                                    Else
                                                                        ErrorStep = 18
                                                                        ' Compares the text forms, so 5 held as an Integer
                                                                        ' and "5" held as a String count as equal and are
                                                                        ' not written.
                                                                        If CStr(dbfield.ReadValue) <> CStr(tag.TagValue) Then
                                                                            WriteValue = True
                                                                        End If
                                                                    End If
                                                                Else
                                                                    ErrorStep = 19
                                                                    If CStr(dbfield.ReadValue) <> CStr(tag.TagValue) Then
                                                                        WriteValue = True
                                                                    End If
                                                                End If
                                                            Else
                                                                WriteValue = True
                                                            End If
                                                        Catch ex As Exception
                                                            ' Any failure while comparing, such as a value CDbl
                                                            ' cannot convert or a Nothing value, leads to a
                                                            ' write rather than a skip.
                                                            WriteValue = True
                                                        End Try

                                                    Else
                                                        WriteValue = True
                                                    End If

                                                    If WriteValue Then
                                                        ErrorStep = 20
                                                        ErrorStep = 21
                                                        ErrorStep = 22

                                                        ErrorStep = 23
                                                        ' Name and value are appended together, keeping both
                                                        ' lists aligned behind the array name queued before
                                                        ' the loop.
                                                        TagNames.Add(tagname)
                                                        TagValues.Add(dbfield.ReadValue)
                                                    End If
                                                End If

                                            Next
                                        End If
                                    Else
                                        ErrorStep = 24
                                        ' A bad field is reported only when NumberOfTags is above
                                        ' zero. Its value is never queued, so its tags keep
                                        ' whatever they currently hold.
                                        If dbfield.NumberOfTags > 0 Then
                                            ErrorStep = 25
                                            For Each tagname In dbfield.Tags
                                                ErrorStep = 26
                                                'one or more of the read values does not have a good quality
                                                If tagname <> "" Then
                                                    ' Every non-empty tag name of a bad field raises
                                                    ' error 56 again and sets m_AllValuesWritten False.
                                                    ' None of the SuccessfulDownload calls below can
                                                    ' then run for this pass, even though the array is
                                                    ' still sent.
                                                    If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "WriteValues: One or more of the fields read from the database does not have a good value.")
                                                    m_SystemError56 = True
                                                    LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Write Values", 56, "One or more of the fields read from the database does not have a good value.", False, False, "", New StackFrame(0, True))
                                                    m_AllValuesWritten = False
                                                Else
                                                    ' An empty tag name in a bad field clears a raised
                                                    ' error 56 and logs the recovery once; a later
                                                    ' non-empty name of the same field can set it again
                                                    ' straight away.
                                                    If m_SystemError56 Then
                                                        m_SystemError56 = False
                                                        LogSystemError(0, False, "Recipe", m_Name, "Write Values", 56, "Database field with good value.", False, False, "")
                                                    End If
                                                End If

                                            Next

                                        End If
                                    End If
                                End If

                            End If

                        End If
                    Next

                    ErrorStep = 27
                    ' Puts the array at position 0 so it pairs with MasterControl.Array.Value.
                    ' Example: after the loop TagNames is [MasterControl.Array.Value, A, B] and
                    ' TagValues is [vA, vB], and the insert gives [array, vA, vB]. With no
                    ' individual writes TagValues is empty and the array is simply added.
                    If TagValues.Count > 0 Then
                        TagValues.Insert(0, m_VisionaryDataArrays.m_VisionaryMasterControlParametersArray)
                    Else
                        TagValues.Add(m_VisionaryDataArrays.m_VisionaryMasterControlParametersArray)
                    End If


                End If

                ' Same flow as the master control branch, with 900 entries (90 * 10), error number
                ' 57 and the PIDSettings.Array.Value tag. These OEM checks are separate Ifs rather
                ' than ElseIf, but each compares the same m_OEMCode, so at most one runs.
                If m_OEMCode = "VisionaryPIDSettings" Then
                    ErrorStep = 28
                    If m_VisionaryDataArrays Is Nothing Then m_VisionaryDataArrays = New ClassRecipeVisionary

                    For index = 0 To 90 * 10 - 1
                        m_VisionaryDataArrays.m_VisionaryPIDSettingsArray(index) = 0
                    Next

                    ErrorStep = 29
                    TagNames.Add("PIDSettings.Array.Value")

                    ErrorStep = 30
                    For Each dbfield In m_WorkingDBFieldsArray

                        ErrorStep = 31
                        If dbfield IsNot Nothing Then

                            ErrorStep = 32
                            If dbfield.Tags IsNot Nothing Then

                                ErrorStep = 33
                                If dbfield.Tags.GetLength(0) > 0 Then
                                    ErrorStep = 34
                                    If dbfield.ReadValueQuality And dbfield.ReadValue IsNot Nothing Then
                                        ErrorStep = 35
                                        If dbfield.ArrayIndex > -1 Then
                                            ErrorStep = 36
                                            ' Same rule as the master control array: any
                                            ' ArrayIndex from 0 upwards is stored here as a Single
                                            ' and the field's tag names are not used.
                                            m_VisionaryDataArrays.m_VisionaryPIDSettingsArray(dbfield.ArrayIndex) = CSng(dbfield.ReadValue)
                                        Else
                                            ErrorStep = 37
                                            For Each tagname In dbfield.Tags 'these tags will be full tags. (include task name)
                                                ErrorStep = 38
                                                If tagname <> "" Then
                                                    ErrorStep = 39
                                                    If tagname.StartsWith("\\") Then
                                                        UriReferenceUsed = True
                                                    End If

                                                    WriteValue = False

                                                    ErrorStep = 40
                                                    tag = Nothing
                                                    If m_colTags.ContainsKey(tagname) Then tag = CType(m_colTags(tagname), ClassSimpleTagWithFieldIndex)

                                                    ErrorStep = 41
                                                    If tag IsNot Nothing Then

                                                        ErrorStep = 42
                                                        Try
                                                            If tag.TagQuality Then
                                                                ErrorStep = 43
                                                                If m_FloatDeadband > 0 Then
                                                                    ErrorStep = 44
                                                                    ' As in the other OEM branches, only Double brings
                                                                    ' in the deadband; a Nothing cached value throws
                                                                    ' here and forces the write.
                                                                    If dbfield.ReadValue.GetType Is GetType(Double) Or tag.TagValue.GetType Is GetType(Double) Then
                                                                        ErrorStep = 45
                                                                        If CDbl(dbfield.ReadValue) > CDbl(tag.TagValue) + m_FloatDeadband Or CDbl(dbfield.ReadValue) < CDbl(tag.TagValue) - m_FloatDeadband Then
                                                                            WriteValue = True
                                                                        End If
                                                                    Else
                                                                        ErrorStep = 46
                                                                        If CStr(dbfield.ReadValue) <> CStr(tag.TagValue) Then
                                                                            WriteValue = True
                                                                        End If
                                                                    End If
                                                                Else
                                                                    ErrorStep = 47
                                                                    If CStr(dbfield.ReadValue) <> CStr(tag.TagValue) Then
                                                                        WriteValue = True
                                                                    End If
                                                                End If
                                                            Else
                                                                WriteValue = True
                                                            End If
                                                        Catch ex As Exception
                                                            WriteValue = True
                                                        End Try

                                                    Else
                                                        WriteValue = True
                                                    End If

                                                    ' Queued after PIDSettings.Array.Value, whose array
                                                    ' value is inserted ahead of these after the loop.
                                                    If WriteValue Then
                                                        ErrorStep = 48
                                                        ErrorStep = 49
                                                        ErrorStep = 50

                                                        ErrorStep = 51
                                                        TagNames.Add(tagname)
                                                        TagValues.Add(dbfield.ReadValue)
                                                    End If
                                                End If
                                            Next
                                        End If
                                    Else
                                        ErrorStep = 52
                                        If dbfield.NumberOfTags > 0 Then
                                            ErrorStep = 53
                                            For Each tagname In dbfield.Tags
                                                'one or more of the read values does not have a good quality
                                                If tagname <> "" Then
                                                    If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "WriteValues: One or more of the fields read from the database does not have a good value.")
                                                    ' Bad PID fields use error 57 rather than 56, so
                                                    ' each OEM mode raises and clears its own error
                                                    ' flag.
                                                    m_SystemError57 = True
                                                    LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Write Values", 57, "One or more of the fields read from the database does not have a good value.", False, False, "", New StackFrame(0, True))
                                                    m_AllValuesWritten = False
                                                Else
                                                    If m_SystemError57 Then
                                                        m_SystemError57 = False
                                                        LogSystemError(0, False, "Recipe", m_Name, "Write Values", 57, "Database field with good value.", False, False, "")
                                                    End If
                                                End If
                                            Next

                                        End If
                                    End If
                                End If

                            End If

                        End If
                    Next

                    ErrorStep = 54
                    ' Inserting at 0 keeps the PID array paired with PIDSettings.Array.Value, the
                    ' first queued name.
                    If TagValues.Count > 0 Then
                        TagValues.Insert(0, m_VisionaryDataArrays.m_VisionaryPIDSettingsArray)
                    Else
                        TagValues.Add(m_VisionaryDataArrays.m_VisionaryPIDSettingsArray)
                    End If

                End If

                ' Two arrays are sent in this mode. Indexed fields whose DBFieldName starts with
                ' FormulaDownload.Value fill the formula array, and every other indexed field
                ' fills the fall plate array.
                If m_OEMCode = "VisionarySchedule" Then
                    If m_VisionaryDataArrays Is Nothing Then m_VisionaryDataArrays = New ClassRecipeVisionary

                    ErrorStep = 55
                    ' Collects a trace of the formula-array assignments, written to the recipe log
                    ' only when m_LogRecipes is set; fall plate assignments are not traced.
                    sbTmp = New StringBuilder
                    sbTmp.AppendLine("WriteValues VisionarySchedule")
                    sbTmp.AppendLine(" Initializing m_VisionaryDataArrays.m_VisionaryFormulaDownloadArray to all zeros")
                    ErrorStep = 56
                    ' Zeroes 167 formula entries by a fixed count, while the fall plate array
                    ' below is zeroed over its own Length.
                    For index = 0 To 167 - 1
                        m_VisionaryDataArrays.m_VisionaryFormulaDownloadArray(index) = 0
                    Next
                    ' Resets every slot of the fall plate array as well.
                    For index = 0 To m_VisionaryDataArrays.m_VisionaryFallPlateDownloadArray.Length - 1
                        m_VisionaryDataArrays.m_VisionaryFallPlateDownloadArray(index) = 0
                    Next

                    ErrorStep = 57
                    ErrorStep = 58
                    ErrorStep = 59
                    ErrorStep = 60
                    ' Both array names are queued before any individual tag, in this order; their
                    ' values are placed at positions 0 and 1 after the loop to match.
                    TagNames.Add("FormulaDownload.Array.Value")
                    TagNames.Add("FallPlateDownload.Array.Value")

                    ErrorStep = 61
                    For Each dbfield In m_WorkingDBFieldsArray

                        ErrorStep = 62
                        If dbfield IsNot Nothing Then

                            ErrorStep = 63
                            If dbfield.Tags IsNot Nothing Then

                                ErrorStep = 64
                                If dbfield.Tags.GetLength(0) > 0 Then
                                    ErrorStep = 65
                                    If dbfield.ReadValueQuality And dbfield.ReadValue IsNot Nothing Then
                                        ErrorStep = 66
                                        If dbfield.ArrayIndex > -1 Then
                                            ErrorStep = 67
                                            ' A field named FormulaDownload.Value with any suffix
                                            ' goes to the formula array; any other indexed field,
                                            ' whatever its name, goes to the fall plate array.
                                            If dbfield.DBFieldName.StartsWith("FormulaDownload.Value") Then
                                                ErrorStep = 68
                                                m_VisionaryDataArrays.m_VisionaryFormulaDownloadArray(dbfield.ArrayIndex) = CSng(dbfield.ReadValue)
                                                ErrorStep = 69
                                                ' ReadValue is known not to be Nothing on this path,
                                                ' so ToString is called on it directly.
                                                sbTmp.AppendLine(dbfield.DBFieldName & " Index: " & dbfield.ArrayIndex.ToString & " set to " & dbfield.ReadValue.ToString)
                                            Else
                                                ErrorStep = 70
                                                m_VisionaryDataArrays.m_VisionaryFallPlateDownloadArray(dbfield.ArrayIndex) = CSng(dbfield.ReadValue)
                                            End If

                                        Else

                                            ErrorStep = 71
                                            For Each tagname In dbfield.Tags 'these tags will be full tags. (include task name)
                                                If tagname <> "" Then
                                                    ErrorStep = 72
                                                    If tagname.StartsWith("\\") Then
                                                        UriReferenceUsed = True
                                                    End If

                                                    WriteValue = False
                                                    ErrorStep = 73
                                                    tag = Nothing
                                                    If m_colTags.ContainsKey(tagname) Then tag = CType(m_colTags(tagname), ClassSimpleTagWithFieldIndex)

                                                    ErrorStep = 74
                                                    If tag IsNot Nothing Then

                                                        ErrorStep = 75
                                                        Try
                                                            If tag.TagQuality Then
                                                                ErrorStep = 76
                                                                If m_FloatDeadband > 0 Then
                                                                    ErrorStep = 77
                                                                    If dbfield.ReadValue.GetType Is GetType(Double) Or tag.TagValue.GetType Is GetType(Double) Then
                                                                        ErrorStep = 78
                                                                        If CDbl(dbfield.ReadValue) > CDbl(tag.TagValue) + m_FloatDeadband Or CDbl(dbfield.ReadValue) < CDbl(tag.TagValue) - m_FloatDeadband Then
                                                                            ErrorStep = 79
                                                                            WriteValue = True
                                                                        End If
                                                                    Else
                                                                        ErrorStep = 80
                                                                        If CStr(dbfield.ReadValue) <> CStr(tag.TagValue) Then
                                                                            WriteValue = True
                                                                        End If
                                                                    End If
                                                                Else
                                                                    ErrorStep = 81
                                                                    If CStr(dbfield.ReadValue) <> CStr(tag.TagValue) Then
                                                                        WriteValue = True
                                                                    End If
                                                                End If
                                                            Else
                                                                WriteValue = True
                                                            End If
                                                        Catch ex As Exception
                                                            WriteValue = True
                                                        End Try

                                                    Else
                                                        WriteValue = True
                                                    End If

                                                    If WriteValue Then
                                                        ErrorStep = 82
                                                        ErrorStep = 83
                                                        ErrorStep = 84

                                                        ErrorStep = 85
                                                        TagNames.Add(tagname)
                                                        TagValues.Add(dbfield.ReadValue)
                                                    End If
                                                End If
                                            Next
                                        End If
                                    Else
                                        ' Bad schedule fields raise error 58. No ErrorStep is set
                                        ' on this path, so an exception here is reported with step
                                        ' 65.
                                        If dbfield.NumberOfTags > 0 Then
                                            For Each tagname In dbfield.Tags
                                                'one or more of the read values does not have a good quality
                                                If tagname <> "" Then
                                                    If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "WriteValues: One or more of the fields read from the database does not have a good value.")
                                                    m_SystemError58 = True
                                                    LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Write Values", 58, "One or more of the fields read from the database does not have a good value.", False, False, "", New StackFrame(0, True))
                                                    m_AllValuesWritten = False
                                                Else
                                                    If m_SystemError58 Then
                                                        m_SystemError58 = False
                                                        LogSystemError(0, False, "Recipe", m_Name, "Write Values", 58, "Database field has good value.", False, False, "")
                                                    End If
                                                End If
                                            Next

                                        End If
                                    End If
                                End If

                            End If

                        End If

                    Next
                    ' The trace is written once, after every field has been placed.
                    If m_LogRecipes Then LogCustom("Recipe-" & m_Name, sbTmp.ToString)
                    ' The two inserts place the formula array at 0 and the fall plate array at 1.
                    ' Example: TagValues [v1] becomes [formula, v1] and then, holding more than
                    ' one entry, [formula, fallplate, v1]. When TagValues is empty the formula
                    ' array is added, the Count > 1 test fails, and the fall plate array is
                    ' appended to give [formula, fallplate].
                    If TagValues.Count > 0 Then
                        TagValues.Insert(0, m_VisionaryDataArrays.m_VisionaryFormulaDownloadArray)
                    Else
                        TagValues.Add(m_VisionaryDataArrays.m_VisionaryFormulaDownloadArray)
                    End If
                    If TagValues.Count > 1 Then
                        TagValues.Insert(1, m_VisionaryDataArrays.m_VisionaryFallPlateDownloadArray)
                    Else
                        TagValues.Add(m_VisionaryDataArrays.m_VisionaryFallPlateDownloadArray)
                    End If

                End If

            Else

                ErrorStep = 88
                ' Standard recipes hold the lock on m_colTags for the whole loop. Cache lookups,
                ' reads of TagValue, and the ValueMatched and ValueIn updates therefore run while
                ' any other code locking the same object waits.
                SyncLock m_colTags
                    ErrorStep = 89
                    For Each dbfield In m_WorkingDBFieldsArray

                        ErrorStep = 90
                        If dbfield IsNot Nothing Then

                            ErrorStep = 91
                            If dbfield.Tags IsNot Nothing Then

                                ErrorStep = 92
                                If dbfield.Tags.GetLength(0) > 0 Then
                                    ErrorStep = 93
                                    ' Unlike the OEM branches, fields here are never packed into
                                    ' arrays; every non-empty tag name of a good field is
                                    ' considered for its own write.
                                    If dbfield.ReadValueQuality And dbfield.ReadValue IsNot Nothing Then
                                        ErrorStep = 94
                                        For Each tagname In dbfield.Tags 'these tags will be full tags. (include task name)
                                            ErrorStep = 95
                                            If tagname <> "" Then
                                                ErrorStep = 96
                                                If tagname.StartsWith("\\") Then
                                                    UriReferenceUsed = True
                                                End If

                                                WriteValue = False

                                                ErrorStep = 97
                                                tag = Nothing
                                                If m_colTags.ContainsKey(tagname) Then tag = CType(m_colTags(tagname), ClassSimpleTagWithFieldIndex)

                                                ErrorStep = 98
                                                If tag IsNot Nothing Then
                                                    ErrorStep = 99
                                                    ' With m_WriteAlwaysWithNoCheck set, every known tag
                                                    ' is written without any comparison and ValueMatched
                                                    ' is left untouched. Unknown tags are written anyway
                                                    ' by the Else further down.
                                                    If m_WriteAlwaysWithNoCheck Then
                                                        WriteValue = True
                                                    Else
                                                        Try
                                                            ErrorStep = 100
                                                            If tag.TagQuality Then
                                                                ErrorStep = 101
                                                                If m_FloatDeadband > 0 Then
                                                                    ErrorStep = 102
                                                                    ' Single as well as Double brings in the deadband
                                                                    ' here, on either the database side or the cached
                                                                    ' side; integers on both sides still fall to the
                                                                    ' text comparison.
                                                                    If dbfield.ReadValue.GetType Is GetType(Double) Or dbfield.ReadValue.GetType Is GetType(Single) Or tag.TagValue.GetType Is GetType(Double) Or tag.TagValue.GetType Is GetType(Single) Then
                                                                        ErrorStep = 103
                                                                        If CDbl(dbfield.ReadValue) > CDbl(tag.TagValue) + m_FloatDeadband Or CDbl(dbfield.ReadValue) < CDbl(tag.TagValue) - m_FloatDeadband Then
                                                                            WriteValue = True
                                                                        Else
                                                                            If m_LogRecipes Then
                                                                                m_ValuesWrttenForLogging.Add("Recipe: Name: " & m_Name & " Write to Tag " & tagname & " was not needed as Tag Value is already equal to database value")
                                                                            End If
                                                                            ' Set only when the write is skipped because the
                                                                            ' values already agree; a tag that gets written
                                                                            ' keeps its previous ValueMatched.
                                                                            tag.ValueMatched = True
                                                                        End If
                                                                    Else
                                                                        ErrorStep = 104
                                                                        If CStr(dbfield.ReadValue) <> CStr(tag.TagValue) Then
                                                                            WriteValue = True
                                                                        Else
                                                                            If m_LogRecipes Then
                                                                                m_ValuesWrttenForLogging.Add("Recipe: Name: " & m_Name & " Write to Tag " & tagname & " was not needed as Tag Value is already equal to database value")
                                                                            End If
                                                                            tag.ValueMatched = True
                                                                        End If
                                                                    End If
                                                                Else
                                                                    ErrorStep = 105
                                                                    ' Without a positive deadband even floating values
                                                                    ' are compared as text. Example: a Double 2.5 and a
                                                                    ' Single 2.5 both become "2.5" and are not
                                                                    ' rewritten, while 2.5 against 2.50001 is written
                                                                    ' however small the gap.
                                                                    If CStr(dbfield.ReadValue) <> CStr(tag.TagValue) Then
                                                                        WriteValue = True
                                                                    Else
                                                                        If m_LogRecipes Then
                                                                            m_ValuesWrttenForLogging.Add("Recipe: Name: " & m_Name & " Write to Tag " & tagname & " was not needed as Tag Value is already equal to database value")
                                                                        End If
                                                                        tag.ValueMatched = True
                                                                    End If
                                                                End If
                                                            Else
                                                                WriteValue = True
                                                            End If
                                                        Catch ex As Exception
                                                            ' A comparison that throws, for instance on a
                                                            ' Nothing cached value, leads to a write rather than
                                                            ' a skip, and ValueMatched is not set.
                                                            WriteValue = True
                                                        End Try

                                                    End If
                                                Else
                                                    WriteValue = True
                                                End If

                                                If WriteValue Then
                                                    ErrorStep = 106
                                                    ErrorStep = 107
                                                    ErrorStep = 108

                                                    ErrorStep = 109
                                                    TagNames.Add(tagname)
                                                    TagValues.Add(dbfield.ReadValue)
                                                    If m_LogRecipes Then
                                                        ' If the value's ToString throws, the fallback
                                                        ' entry, marked with asterisks, is logged instead
                                                        ' and the method carries on.
                                                        Try
                                                            m_ValuesWrttenForLogging.Add("Recipe: Name: " & m_Name & " Write to Tag " & tagname & " with value: " & dbfield.ReadValue.ToString)
                                                        Catch
                                                            m_ValuesWrttenForLogging.Add("**** Recipe: Name: " & m_Name & " Write to Tag " & tagname & " could not convert value to string.")
                                                        End Try

                                                    End If
                                                End If
                                            End If
                                        Next
                                    Else
                                        'One of the read values does not have a good quality
                                        'No need to retry the read from database as it will not get any better or any worse so just do not write value.
                                        'What will probably happen is that no tag value was accessed yet, so they will all end up being written and tried again.
                                        'Look to make sure that tag values are read in at engine start up.
                                        If m_SkipNullDBValues Then
                                            ' With m_SkipNullDBValues set, a bad database value is
                                            ' dropped quietly. Each known tag is marked as having
                                            ' its value in and matched, and no error or alarm is
                                            ' raised. m_AllValuesWritten keeps its value, so this
                                            ' field alone does not stop the completion checks
                                            ' below from succeeding. Tag names missing from
                                            ' m_colTags are ignored.
                                            For Each tagname In dbfield.Tags
                                                If tagname <> "" Then
                                                    tag = Nothing
                                                    If m_colTags.ContainsKey(tagname) Then
                                                        tag = CType(m_colTags(tagname), ClassSimpleTagWithFieldIndex)
                                                    End If
                                                    If tag IsNot Nothing Then
                                                        tag.ValueIn = True
                                                        tag.ValueMatched = True
                                                    End If

                                                End If
                                            Next

                                        Else


                                            ErrorStep = 110
                                            ' Otherwise each non-empty tag name of the bad field
                                            ' raises error 59, queues a system alarm and clears
                                            ' m_AllValuesWritten; the database value itself is
                                            ' never queued.
                                            If dbfield.NumberOfTags > 0 Then
                                                ErrorStep = 111
                                                For Each tagname In dbfield.Tags
                                                    'one or more of the read values does not have a good quality
                                                    If tagname <> "" Then
                                                        If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "WriteValues: One or more of the fields read from the database does not have a good value.")
                                                        m_SystemError59 = True
                                                        LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Write Values", 59, "One or more of the fields read from the database does not have a good value.", False, False, "", New StackFrame(0, True))
                                                        ' One alarm is queued per non-empty tag name, each
                                                        ' with the same name built from m_Name, so a field
                                                        ' with three tags enqueues three alarms.
                                                        Dim tmpAlarm As ClassAlarmToProcess
                                                        ' TimeStampIsUTC chooses UTC or local time for the
                                                        ' alarm timestamp; the two constructor calls differ
                                                        ' in nothing else.
                                                        If TimeStampIsUTC Then
                                                            tmpAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_DBFieldQuality", "System", "System", 0, m_Name & " WriteValues: One or more of the fields read from the database does not have a good value.", True, 0, DateTime.UtcNow, 0, False, False)
                                                        Else
                                                            tmpAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_DBFieldQuality", "System", "System", 0, m_Name & " WriteValues: One or more of the fields read from the database does not have a good value.", True, 0, DateTime.Now, 0, False, False)
                                                        End If
                                                        SyncLock AlarmsToProcessQueue
                                                            AlarmsToProcessQueue.Enqueue(tmpAlarm)
                                                        End SyncLock
                                                        m_AllValuesWritten = False
                                                    Else
                                                        ' An empty tag name clears a raised error 59 and
                                                        ' logs the recovery, but alarms already queued stay
                                                        ' in the queue.
                                                        If m_SystemError59 Then
                                                            m_SystemError59 = False
                                                            LogSystemError(0, False, "Recipe", m_Name, "Write Values", 59, "Database field has good value.", False, False, "")
                                                        End If
                                                    End If
                                                Next

                                            End If


                                        End If
                                    End If
                                End If
                            End If
                        End If


                    Next
                End SyncLock

            End If

            ErrorStep = 112
            ' For the three OEM codes TagNames always holds the array names, so the arrays are
            ' always sent. Only standard recipes, or an unrecognised OEM code, can reach the Else
            ' with nothing to write.
            If TagNames.Count > 0 Then
                ErrorStep = 113
                If UriReferenceUsed Then
                    ErrorStep = 114
                    ' Both calls receive new arrays built from the lists. The route depends only
                    ' on whether a queued individual tag started with "\\"; the OEM array names
                    ' never set it.
                    RecipeClientTags.WriteValues(TagNames.ToArray, TagValues.ToArray)
                Else
                    ErrorStep = 115
                    AddWriteValues(TagNames.ToArray, TagValues.ToArray)
                End If
            Else
                'no tags needed to be written so recipe complete
                ErrorStep = 116
                ' With nothing to write and no bad database value seen, the download finishes here
                ' and the method returns. If a bad value cleared m_AllValuesWritten, control
                ' continues to the checks below instead.
                If m_AllValuesWritten Then
                    ErrorStep = 117
                    SuccessfulDownload()
                    Exit Sub
                End If
            End If

            ErrorStep = 118
            ' Write-always mode decides success or failure now from m_AllValuesWritten. The other
            ' mode only sets m_WaitingForFinalValues and leaves completion to later.
            If m_WriteAlwaysWithNoCheck Then
                ErrorStep = 119
                m_WaitingForFinalValues = False
                ' An empty batch with m_AllValuesWritten True has already returned above, so
                ' reaching SuccessfulDownload here means writes were dispatched in this pass.
                If m_AllValuesWritten Then 'a called dtp failure may have occured
                    'time out/ write failures may have occured
                    ErrorStep = 120
                    SuccessfulDownload()
                    If m_SystemError60 Then
                        m_SystemError60 = False
                        LogSystemError(0, False, "Recipe", m_Name, "Write Values", 60, "All values written.", False, False, "")
                    End If
                Else
                    ErrorStep = 121
                    If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "WriteValues: One or more of the Tags was not setup to write.")
                    ' This failure path runs whenever m_AllValuesWritten is False on reaching
                    ' here. It logs error 60, queues an alarm and clears the compare and
                    ' completion flags. It also optionally writes 8 to the error tag, marks the
                    ' recipe stopped and removes its client GUID.
                    m_SystemError60 = True
                    LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Write Values", 60, "One or more of the Tags was not setup to write.", False, False, "", New StackFrame(0, True))
                    Dim tmpAlarm As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        tmpAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_OneOrMoreTagsNotSetupForWrite", "System", "System", 0, m_Name & " WriteValues: One or more of the Tags was not setup to write.", True, 0, DateTime.UtcNow, 0, False, False)
                    Else
                        tmpAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_OneOrMoreTagsNotSetupForWrite", "System", "System", 0, m_Name & " WriteValues: One or more of the Tags was not setup to write.", True, 0, DateTime.Now, 0, False, False)
                    End If
                    SyncLock AlarmsToProcessQueue
                        AlarmsToProcessQueue.Enqueue(tmpAlarm)
                    End SyncLock
                    m_CompareFinalValues = False
                    m_WaitingForCompletion = False
                    ' The error tag is written only when m_UseTagValueForErrors is set and a tag
                    ' name is configured; the same "\\" prefix rule as the main batch picks the
                    ' route.
                    If m_UseTagValueForErrors And m_TagForErrors <> "" Then
                        If m_TagForErrors.StartsWith("\\") Then
                            Dim TmpTags(0) As String
                            Dim TmpValues(0) As Object
                            TmpTags(0) = m_TagForErrors
                            TmpValues(0) = 8
                            RecipeClientTags.WriteValues(TmpTags, TmpValues)
                        Else
                            AddWriteValue(m_TagForErrors, 8)
                        End If
                    End If
                    ' Both flags are left set for later handling; this method never clears them.
                    m_StoppedOnFailure = True
                    m_NeedsContinuousTagsSet = True
                    ' Runs last, after the error tag write has been handed off.
                    RemoveRecipeGUIDFromClient(RecipeConnInstanceGUID)
                End If
            Else
                ' In normal mode nothing is completed or failed here; only m_WaitingForFinalValues
                ' is set so the written values can be checked afterwards.
                m_WaitingForFinalValues = True
                ' Error 61 is raised only by the Catch below. A pass reaching here after an
                ' earlier exception logs the recovery once, and in this method only this branch
                ' clears it.
                If m_SystemError61 Then
                    m_SystemError61 = False
                    LogSystemError(0, False, "Recipe", m_Name, "Write Values", 61, "Main OK", False, False, "")
                End If

            End If

        Catch ex As Exception
            ' The flag stays set until a later call reaches the normal-mode branch above.
            m_SystemError61 = True
            ' The message carries the last ErrorStep and ex.Message. The exception is not
            ' rethrown, so the caller sees an ordinary return.
            LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Write Values", 61, "Main Exception: Error Step: " & ErrorStep.ToString & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
        End Try
        Exit Sub
    End Sub

End Class
