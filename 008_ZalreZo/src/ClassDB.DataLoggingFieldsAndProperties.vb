' Holds the data-logging part of ClassDB's configuration: the list of database fields, the alias
' pairs for data-change tags, the logging rate and activation settings, how timestamps are named
' and formatted, and the buffering options. The Add methods and the DBFields setter share
' m_DBFieldsArray, while the alias methods share m_DataChangeTagsWithAlias; both grow their arrays
' with ReDim Preserve. Most setters store a value and then report it only when it differs from the
' old one, either through PropertyChanged, by setting SendAllParameters, or both. Each method that
' logs errors uses the m_SystemErrorProcess5 flag so that a failure and the next later success are
' each logged once. GetDBField and GetConfigTagReferences read this state to describe fields and
' tag links to other code.
Imports System.Collections.Concurrent
Imports System.Data.Common
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Runtime.ConstrainedExecution
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports AutomatedSolutions.FENREVEL.Networking
Imports Microsoft.VisualBasic.FileIO
Imports MongoDB.Bson
Imports MongoDB.Bson.IO
Imports MongoDB.Bson.Serialization.Conventions
Imports MongoDB.Driver
Imports Newtonsoft.Json
Imports BrateRa
Imports ZalreZo.ClassASEMailProperties

Partial Public Class ClassDB
    Implements ISerializable

    ''' <summary>
    ''' Builds a field with one tag from the arguments and inserts or replaces it in m_DBFieldsArray
    ''' by field name. Every existing entry with the same DBFieldName is replaced; if none exists
    ''' the field is appended. Example: with fields {A, B}, adding B replaces slot 1 and the length
    ''' stays 2, while adding C grows the array to 3 with C at index 2. Any exception is logged,
    ''' sets m_SystemErrorProcess5 and is rethrown to the caller.
    ''' </summary>
    Public Sub AddDataLoggingField(FieldName As String, TagName As String, DataType As ClassFENREVELProperties.DataTypeDBTypes, StringLength As Integer)

        Try

            Dim BFieldExists As Boolean = False
            ' The ClassDBField constructor takes a tag array, so the single TagName goes into a
            ' one-element array (upper bound 0).
            Dim strTags(0) As String
            strTags(0) = TagName
            Dim NewField As New ClassDBField(FieldName, strTags, DataType, StringLength, False)

            'If all fields were deleted then just replace them with the new array
            If m_DBFieldsArray Is Nothing Then

                ' An upper bound of 0 makes a one-element array, so the new field becomes the
                ' whole field list.
                ReDim m_DBFieldsArray(0)
                m_DBFieldsArray(0) = NewField
            Else

                ' The scan does not stop at the first match, so if the array holds several entries
                ' with the same name, all of them are replaced by the same NewField instance.
                Dim Index1 As Integer

                'Determine if field already exists so we should replace it.
                For Index1 = 0 To m_DBFieldsArray.GetLength(0) - 1
                    'Determine if field name of current field matches the new field.
                    If m_DBFieldsArray(Index1).DBFieldName = FieldName Then
                        'Field already exists, replace it with new one.
                        m_DBFieldsArray(Index1) = NewField
                        BFieldExists = True
                    End If
                Next

                ' ReDim Preserve with the old length as the new upper bound adds exactly one slot
                ' and keeps the existing entries; the new field goes into that last index.
                If BFieldExists = False Then
                    'Field doesn't exists so add it to the end of the array.
                    ReDim Preserve m_DBFieldsArray(m_DBFieldsArray.GetLength(0))
                    m_DBFieldsArray(m_DBFieldsArray.GetLength(0) - 1) = NewField
                End If
            End If

            ' Raised even when an existing field was replaced by an identical definition, because
            ' old and new contents are not compared here.
            PropertyChanged("AddDataLoggingField")

            ' Works with the catch block: once a failure has set m_SystemErrorProcess5, the next
            ' successful call logs a single "Main OK" entry for process 5 and clears the flag, so
            ' recovery is reported once and not on every call.
            If m_SystemErrorProcess5 = True Then
                m_SystemErrorProcess5 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 005", 5, "ClassDB: DBFields: Main OK", False, False, "")
            End If

        Catch ex As Exception

            ' Logs the message with the current stack frame and sets the process-5 flag so the
            ' next success logs recovery. The bare Throw then rethrows the original exception with
            ' its stack intact.
            FENREVELLogs.LogSystemErrorWithStack(0, True, "DataLog", m_Name, "Process - 005", 5, "ClassDB: DBFields: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorProcess5 = True
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Batch form of AddDataLoggingField. It walks the four parallel arrays by index up to the
    ''' length of FieldNames, so TagNames, DataTypes and StringLengths must have at least that many
    ''' elements; otherwise the index error is logged and rethrown. Fields already added before a
    ''' failing index stay in m_DBFieldsArray. PropertyChanged fires once after the whole batch, not
    ''' once per field.
    ''' </summary>
    Public Sub AddDataLoggingFields(FieldNames As String(), TagNames As String(), DataTypes As ClassFENREVELProperties.DataTypeDBTypes(), StringLengths As Integer())

        Try

            ' Each pass searches the array as earlier passes left it, so a name repeated in
            ' FieldNames ends up with the last occurrence's definition. Example: FieldNames {X, X}
            ' with StringLengths {10, 20} leaves one X field of length 20.
            For Index0 = 0 To FieldNames.GetLength(0) - 1

                Dim BFieldExists As Boolean = False
                Dim strTags(0) As String
                strTags(0) = TagNames(Index0)
                Dim NewField As New ClassDBField(FieldNames(Index0), strTags, DataTypes(Index0), StringLengths(Index0), False)

                'If all fields were deleted then just replace them with the new array
                If m_DBFieldsArray Is Nothing Then

                    ReDim m_DBFieldsArray(0)
                    m_DBFieldsArray(0) = NewField

                Else

                    Dim Index1 As Integer

                    'Determine if field already exists so we should replace it.
                    For Index1 = 0 To m_DBFieldsArray.GetLength(0) - 1
                        'Determine if field name of current field matches the new field.
                        If m_DBFieldsArray(Index1).DBFieldName = FieldNames(Index0) Then
                            'Field already exists, replace it with new one.
                            m_DBFieldsArray(Index1) = NewField
                            BFieldExists = True
                        End If
                    Next

                    If BFieldExists = False Then
                        'Field doesn't exists so add it to the end of the array.
                        ReDim Preserve m_DBFieldsArray(m_DBFieldsArray.GetLength(0))
                        m_DBFieldsArray(m_DBFieldsArray.GetLength(0) - 1) = NewField
                    End If
                End If
            Next

            ' Uses the same notification name as the single-field method, so listeners see no
            ' difference between the two paths.
            PropertyChanged("AddDataLoggingField")

            If m_SystemErrorProcess5 = True Then
                m_SystemErrorProcess5 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 005", 5, "ClassDB: DBFields: Main OK", False, False, "")
            End If

        Catch ex As Exception

            FENREVELLogs.LogSystemErrorWithStack(0, True, "DataLog", m_Name, "Process - 005", 5, "ClassDB: DBFields: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorProcess5 = True
            Throw
        End Try

    End Sub


    ''' <summary>
    ''' Adds one tag/alias pair to m_DataChangeTagsWithAlias unless the alias is already present.
    ''' Only the alias has to be unique, so the same TagName can be registered under several
    ''' aliases. When the alias already exists the method returns at once: no
    ''' SetDataChangeTagsWithAliasChanged call, no PropertyChanged and no clearing of the error
    ''' flag.
    ''' </summary>
    Public Sub AddDataLoggingTagAlias(TagName As String, TagAlias As String)

        Try
            ' ---------------------------------
            'Make sure specifed tag alias does not already exist.
            '---------------------------------
            Dim DictTagAliases As New Dictionary(Of String, Object)
            Dim Index0 As Integer
            ' Builds an alias-to-tag lookup from the current entries. The ContainsKey guard stops
            ' Add from throwing if the array already holds a repeated alias; the first entry's tag
            ' is kept.
            If m_DataChangeTagsWithAlias IsNot Nothing Then
                For Index0 = 0 To m_DataChangeTagsWithAlias.GetLength(0) - 1
                    If DictTagAliases.ContainsKey(m_DataChangeTagsWithAlias(Index0).AliasName) = False Then
                        DictTagAliases.Add(m_DataChangeTagsWithAlias(Index0).AliasName, m_DataChangeTagsWithAlias(Index0).TagName)
                    End If
                Next
            End If
            ' Example: with existing pairs (T1, "Flow") and (T2, "Temp"), adding (T3, "Flow")
            ' returns here and leaves the array unchanged, while adding (T1, "Press") passes and
            ' is appended as a third entry.
            If DictTagAliases.ContainsKey(TagAlias) = True Then
                'Tag alias already exists, just return
                Exit Sub
            End If

            Dim BAliasExists As Boolean = False
            Dim NewTagWithAlias As New ClassTagNamesWithAlias(TagName, TagAlias)

            'If all items were deleted then just replace them with the new array
            If m_DataChangeTagsWithAlias Is Nothing Then
                ' For the first pair, a one-element array is created in place of Nothing.
                ReDim m_DataChangeTagsWithAlias(0)
                m_DataChangeTagsWithAlias(0) = NewTagWithAlias
            ElseIf BAliasExists = False Then
                'Alias doesn't exists so add it to the end of the array.
                ReDim Preserve m_DataChangeTagsWithAlias(m_DataChangeTagsWithAlias.GetLength(0))
                ' After the array grows by one, the new pair goes into the last index, so pairs
                ' stay in the order they were added.
                m_DataChangeTagsWithAlias(m_DataChangeTagsWithAlias.GetLength(0) - 1) = NewTagWithAlias
            End If

            ' SetDataChangeTagsWithAliasChanged runs before PropertyChanged("DataChangeTags"), so
            ' whatever it records is already set when listeners are notified.
            SetDataChangeTagsWithAliasChanged()
            PropertyChanged("DataChangeTags")

            If m_SystemErrorProcess5 = True Then
                m_SystemErrorProcess5 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 005", 5, "ClassDB: DBFields: Main OK", False, False, "")
            End If

        Catch ex As Exception

            FENREVELLogs.LogSystemErrorWithStack(0, True, "DataLog", m_Name, "Process - 005", 5, "ClassDB: DBFields: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorProcess5 = True
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Batch form of AddDataLoggingTagAlias. TagNames and TagAliases are parallel arrays walked up
    ''' to the length of TagNames. Accepted pairs are first collected into two lists and the array
    ''' is then grown once, so new pairs are appended in input order with a single reallocation.
    ''' </summary>
    Public Sub AddDataLoggingTagAliases(TagNames As String(), TagAliases As String())

        Try
            ' ---------------------------------
            'Make sure specifed tag alias does not already exist.
            '---------------------------------
            Dim DictTagAliases As New Dictionary(Of String, Object)
            Dim Index0 As Integer

            ' Same alias lookup as in the single-pair method. It is filled before the input is
            ' examined so that existing aliases are rejected.
            If m_DataChangeTagsWithAlias IsNot Nothing Then
                For Index0 = 0 To m_DataChangeTagsWithAlias.GetLength(0) - 1
                    If DictTagAliases.ContainsKey(m_DataChangeTagsWithAlias(Index0).AliasName) = False Then
                        DictTagAliases.Add(m_DataChangeTagsWithAlias(Index0).AliasName, m_DataChangeTagsWithAlias(Index0).TagName)
                    End If
                Next
            End If

            Dim lstNewTagNames As New List(Of Object)
            Dim lstNewTagAliases As New List(Of Object)
            ' Each accepted alias is added to the lookup at once, so repeats within the input are
            ' also rejected. Example: with existing alias "A" and input aliases {"A", "B", "B"},
            ' only one new pair is added, the first "B".
            For Index0 = 0 To TagNames.GetLength(0) - 1
                If DictTagAliases.ContainsKey(TagAliases(Index0)) = False Then
                    DictTagAliases.Add(TagAliases(Index0), TagNames(Index0))
                    lstNewTagNames.Add(TagNames(Index0))
                    lstNewTagAliases.Add(TagAliases(Index0))
                End If
            Next

            ' When nothing new was accepted there is no reallocation and no change notification,
            ' but the error-flag reset below still runs.
            If lstNewTagNames.Count > 0 Then
                ' IStartIndex is the first free slot: 0 when no aliases exist yet, otherwise the
                ' current length.
                Dim IStartIndex As Integer = If(m_DataChangeTagsWithAlias Is Nothing, 0, m_DataChangeTagsWithAlias.GetLength(0))
                ' Example: 3 existing entries and 2 new pairs give an upper bound of 3 + 2 - 1 =
                ' 4, so the new pairs go to indices 3 and 4. ReDim Preserve on a Nothing array
                ' creates a new one, which covers the empty case.
                ReDim Preserve m_DataChangeTagsWithAlias(IStartIndex + lstNewTagNames.Count - 1)
                Index0 = 0
                For Index0 = 0 To lstNewTagNames.Count - 1
                    ' The lists hold Object, so each name and alias is converted back with CStr
                    ' before the pair is built.
                    m_DataChangeTagsWithAlias(IStartIndex + Index0) = New ClassTagNamesWithAlias(CStr(lstNewTagNames(Index0)), CStr(lstNewTagAliases(Index0)))
                Next

                SetDataChangeTagsWithAliasChanged()
                PropertyChanged("DataChangeTags")
            End If

            If m_SystemErrorProcess5 = True Then
                m_SystemErrorProcess5 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 005", 5, "ClassDB: DBFields: Main OK", False, False, "")
            End If

        Catch ex As Exception

            FENREVELLogs.LogSystemErrorWithStack(0, True, "DataLog", m_Name, "Process - 005", 5, "ClassDB: DBFields: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorProcess5 = True
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns a new array holding a new ClassDBField for each stored field, built from its name,
    ''' tags, data type, text length and insert-only flag. The array and the field objects are
    ''' therefore separate from the slots of m_DBFieldsArray. Returns an empty array, never Nothing,
    ''' both when no fields exist and when any exception occurs; such failures are not logged.
    ''' </summary>
    Friend Function GetCopyOfExistingFields() As ClassDBField()
        Try
            If m_DBFieldsArray Is Nothing Then Return Array.Empty(Of ClassDBField)

            ' The DBFields getter returns m_DBFieldsArray, so the size here matches the array
            ' checked just above.
            Dim InewArray(DBFields.GetLength(0) - 1) As ClassDBField
            For Index0 = 0 To InewArray.GetLength(0) - 1
                With DBFields(Index0)
                    InewArray(Index0) = New ClassDBField(.DBFieldName, .Tags, .DataType, .TextLength, .InsertOnly)
                End With
            Next
            Return InewArray

        Catch ex As Exception
            Return Array.Empty(Of ClassDBField)
        End Try
    End Function

    ''' <summary>
    ''' The getter returns the stored array reference itself; GetCopyOfExistingFields is the copying
    ''' alternative.
    ''' </summary>
    Public Property DBFields As ClassDBField()
        Get
            Return m_DBFieldsArray
        End Get
        Set(ByVal value As ClassDBField())
            ' Past its early exits the setter always stores value, but it raises
            ' PropertyChanged("DBFields") only when BArrayDifferent records a real difference, so
            ' assigning an equal array again raises nothing.
            Dim BArrayDifferent As Boolean

            Try

                ' ---------------------------------------
                ' Don't change if current and new are both NOTHING or if the new one is NOTHING but the length of the current one is zero.
                ' ---------------------------------------
                If value Is Nothing Then
                    ' Nothing and a zero-length array count as the same empty state: assigning
                    ' Nothing over Nothing or over an empty array exits without storing or
                    ' notifying.
                    If m_DBFieldsArray Is Nothing Then Exit Property
                    If m_DBFieldsArray.GetLength(0) < 1 Then Exit Property
                    ' ---------------------------------------
                    ' Need an additional If statement here to avoid an error when the new value is not nothing but the old one is.
                    'Checking for the length of the new array to be 0 is probably unnecessary, but just doing due diligence.
                    ' ---------------------------------------
                ElseIf m_DBFieldsArray Is Nothing Then
                    ' An empty new array over a Nothing field list also exits, so m_DBFieldsArray
                    ' stays Nothing.
                    If value.GetLength(0) < 1 Then Exit Property
                    BArrayDifferent = True
                Else

                    ' Arrays of the same length are compared row by row; arrays of different
                    ' lengths count as changed without further checks.
                    If m_DBFieldsArray.GetLength(0) = value.GetLength(0) Then

                        ' ---------------------------------------
                        'The arrays have the same number of rows, step through them to 
                        'determine if the rows are different or not.
                        '---------------------------------------
                        Dim IRow As Integer
                        ' BRowsAreTheSame becomes True only when a tag differs. The inner Exit For
                        ' leaves only the tag loop, and the check at the top of the next row then
                        ' ends the outer loop.
                        Dim BRowsAreTheSame As Boolean = False

                        For IRow = 0 To value.GetLength(0) - 1
                            If BRowsAreTheSame = True Then Exit For

                            ' ---------------------------------------
                            '            Check to see if any of the fields are different in the test objects
                            ' ---------------------------------------
                            If m_DBFieldsArray(IRow).DBFieldName = value(IRow).DBFieldName = False Then
                                ' The condition above reads as (current = new) = False, meaning
                                ' the names differ; the same form is used for data type, text
                                ' length and tag count. Rows are compared by position, so the same
                                ' fields in a different order count as different. InsertOnly is
                                ' not compared, so a change to that flag alone is stored without
                                ' notification.
                                BArrayDifferent = True
                                Exit For
                            End If
                            If m_DBFieldsArray(IRow).DataType = value(IRow).DataType = False Then
                                BArrayDifferent = True
                                Exit For
                            End If
                            If m_DBFieldsArray(IRow).TextLength = value(IRow).TextLength = False Then
                                BArrayDifferent = True
                                Exit For
                            End If
                            If m_DBFieldsArray(IRow).NumberOfTags = value(IRow).NumberOfTags = False Then
                                BArrayDifferent = True
                                Exit For
                            End If

                            Dim ITag As Integer
                            ' Tags are compared element by element over the new row's tag count,
                            ' once NumberOfTags has been found equal for both rows.
                            Dim strCurrentFieldArrayTags() As String = m_DBFieldsArray(IRow).Tags
                            Dim strNewValueArrayTags() As String = value(IRow).Tags
                            For ITag = 0 To strNewValueArrayTags.GetLength(0) - 1

                                If strCurrentFieldArrayTags(ITag) = strNewValueArrayTags(ITag) = False Then
                                    BArrayDifferent = True
                                    BRowsAreTheSame = True
                                    Exit For
                                End If
                            Next
                        Next
                    Else
                        'Arrays have different lengths so, therefore they are different
                        BArrayDifferent = True
                    End If
                End If

                ' The caller's array reference is stored directly, so later changes the caller
                ' makes to its elements are seen through DBFields.
                m_DBFieldsArray = value
                If BArrayDifferent = True Then
                    PropertyChanged("DBFields")
                End If

                ' Same once-only recovery log as in the Add methods, after a failure in an earlier
                ' call has set the flag.
                If m_SystemErrorProcess5 = True Then
                    m_SystemErrorProcess5 = False
                    FENREVELLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 005", 5, "ClassDB: DBFields: Main OK", False, False, "")
                End If

            Catch ex As Exception

                ' Unlike the Add methods, this setter logs the exception and does not rethrow it.
                ' If the failure comes before the assignment, the old fields stay in place.
                FENREVELLogs.LogSystemErrorWithStack(0, True, "DataLog", m_Name, "Process - 005", 5, "ClassDB: DBFields: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                m_SystemErrorProcess5 = True
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Looks up a field definition by name. For narrow logging types, the tag-name and value fields
    ''' are not looked up in m_DBFieldsArray but built on each call: the tag-name field as string
    ''' data of length 100, and the value field with m_DataChangeValueDataType and length 100, both
    ''' with no tags. For other types it returns the stored ClassDBField instance itself, which
    ''' requires m_DBFieldsArray to be set. A name that matches nothing returns Nothing in either
    ''' mode.
    ''' </summary>
    Friend Function GetDBField(DBFieldName As String) As ClassDBField
        ' ************************************************************
        'The DBField for narrow data changes is created when the service saves the data change value and timestamp to the DB.
        ' ************************************************************
        If IsNarrowType() = True Then
            If DBFieldName = DataChangeTagFieldName Then
                Return New ClassDBField(DBFieldName, Array.Empty(Of String), ClassFENREVELProperties.DataTypeDBTypes.StringData, 100, False)
            End If

            If DBFieldName = DataChangeValueFieldName Then
                Return New ClassDBField(DBFieldName, Array.Empty(Of String), m_DataChangeValueDataType, 100, False)
            End If
        Else
            ' Returns the first entry whose DBFieldName equals the requested name, compared with
            ' the string = operator.
            For Each DBField In m_DBFieldsArray
                If DBField.DBFieldName = DBFieldName Then Return DBField
            Next
        End If

        Return Nothing
    End Function


    ''' <summary>
    ''' The type of data to be logged tag values or data change events
    ''' </summary>
    ''' <remarks></remarks>
    Public Property LoggingType As LoggingTypeTypes

        Get
            Return m_LoggingType
        End Get
        Set(ByVal Value As LoggingTypeTypes)
            ' BChange is taken from the old value before the assignment, so assigning the current
            ' type again stores it and does nothing else.
            Dim BChange As Boolean = False

            If m_LoggingType <> Value Then
                BChange = True
            End If

            m_LoggingType = Value

            ' A real change of logging type both notifies listeners and sets SendAllParameters.
            If BChange = True Then
                PropertyChanged("LoggingType")
                SendAllParameters = True
            End If
        End Set
    End Property

    Public Property EventDrivenDigitalLogType As EventDrivenDigitalLogTypes

        Get
            Return m_EventDrivenDigitalLogType
        End Get
        Set(Value As EventDrivenDigitalLogTypes)
            ' A change raises PropertyChanged only; unlike LoggingType, SendAllParameters is not
            ' set.
            Dim BChange As Boolean = False

            If m_EventDrivenDigitalLogType <> Value Then
                BChange = True
            End If

            m_EventDrivenDigitalLogType = Value

            If BChange = True Then
                PropertyChanged("EventDrivenDigitalLogType")
            End If
        End Set
    End Property

    Public Property LoggingRate As Double

        Get
            Return m_LoggingRate
        End Get
        Set(ByVal value As Double)
            Dim BChanged As Boolean = False

            If m_LoggingRate <> value Then BChanged = True

            ' Rates below 0.0000001 are raised to that floor, so 0 or a negative value such as -5
            ' is stored as 0.0000001 and not rejected.
            If value < 0.0000001 Then value = 0.0000001

            m_LoggingRate = value

            ' On a change, SendAllParameters is set and PropertyChanged("LoggingRate") is raised.
            If BChanged = True Then
                SendAllParameters = True
                PropertyChanged("LoggingRate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gathers the tags this configuration reads or writes, as string arrays {direction,
    ''' description, tag name}. "in" marks tags whose values drive the logger (rate, activation,
    ''' event trigger, query string, CSV path and file name, server, database, table), and "out"
    ''' marks the confirmation and error status tags. The list keeps this fixed order. Any exception
    ''' stops the gathering, and what was collected so far is returned.
    ''' </summary>
    Friend Function GetConfigTagReferences() As List(Of String())

        Dim lstTagReferences As New List(Of String())
        Try

            ' Each entry is {"in"|"out", description, tag name}. A reference is added only when its
            ' flag is True and the tag name is not blank.
            Dim AddTagReference = Sub(b As Boolean, t As String, d As String)
                                      If Not b Then Exit Sub
                                      If String.IsNullOrWhiteSpace(t) Then Exit Sub
                                      lstTagReferences.Add(New String(2) {"in", d, t})

                                  End Sub

            ' Same rules as AddTagReference, but the entry is marked "out".
            Dim AddStatusTagReference = Sub(b As Boolean, t As String, d As String)
                                            If Not b Then Exit Sub
                                            If String.IsNullOrWhiteSpace(t) Then Exit Sub
                                            lstTagReferences.Add(New String(2) {"out", d, t})

                                        End Sub

            AddTagReference(m_UseTagValueForLoggingRate, m_TagForLoggingRate, "logging rate")
            AddTagReference(m_UseTagValueToActivateLogging, m_TagForActivateLogging, "activate")
            ' The event trigger has no separate enable flag, so it is listed whenever its tag name
            ' is not blank.
            AddTagReference(Not String.IsNullOrWhiteSpace(m_TagForEventDrivenLogging), m_TagForEventDrivenLogging, "event trigger")
            AddTagReference(m_UseTagValueForQueryString, m_TagForQueryString, "query string")
            AddTagReference(m_UseTagValueToChangePathForCSVFileName, m_TagForPathForCSVFileName, "CSV path")
            AddTagReference(m_UseTagValueToChangeCSVFileName, m_TagForCSVFileName, "CSV filename")
            AddTagReference(m_UseTagValueForDBServerName, m_TagForDBServerName, "DB server name")
            AddTagReference(m_UseTagValueForDatabaseName, m_TagForDatabaseName, "database name")
            AddTagReference(m_UseTagValueForTableName, m_TagForTableName, "table name")

            ' Example: with m_UseTagValueForErrors True and m_TagForErrors "Line1.Err", this adds
            ' {"out", "errors", "Line1.Err"}; with the flag False, nothing is added even though a
            ' tag name is set.
            AddStatusTagReference(m_UseTagValueForConfirmation, m_TagForConfirmation, "confirmation")
            AddStatusTagReference(m_UseTagValueForErrors, m_TagForErrors, "errors")


        Catch
        End Try

        Return lstTagReferences
    End Function

    Public Property UseTagValueForLoggingRate As Boolean

        Get
            Return m_UseTagValueForLoggingRate
        End Get
        Set(ByVal value As Boolean)

            ' Unlike most setters here, this one raises PropertyChanged on every assignment, even
            ' of the current value, and does not set SendAllParameters.
            m_UseTagValueForLoggingRate = value
            PropertyChanged("UseTagValueForLoggingRate")

        End Set
    End Property

    Public Property TagForLoggingRate As String

        Get
            Return m_TagForLoggingRate
        End Get

        Set(ByVal value As String)


            ' Also stores and notifies on every assignment without comparing to the old value.
            ' Blank names are accepted, and GetConfigTagReferences then skips them.
            m_TagForLoggingRate = value

            PropertyChanged("TagForLoggingRate")
        End Set

    End Property

    Public Property SnapshotTime As Double

        Get
            Return m_SnapshotTime
        End Get
        Set(ByVal value As Double)

            Dim BArrayDifferent As Boolean = False

            ' The floor is applied before the comparison, so assigning 0 while 0.0000001 is stored
            ' counts as no change. A change sets SendAllParameters but raises no PropertyChanged.
            If value < 0.0000001 Then value = 0.0000001

            If m_SnapshotTime <> value Then BArrayDifferent = True

            m_SnapshotTime = value

            If BArrayDifferent = True Then
                SendAllParameters = True
            End If

        End Set
    End Property

    Public Property LoggingActive As Boolean

        Get
            Return m_LoggingActive
        End Get
        Set(ByVal Value As Boolean)
            ' m_LoggingActive always keeps the requested value. The effective state,
            ' m_LoggingActiveActual, follows it only when tag-based activation is off or its tag
            ' name is empty; otherwise the activation tag decides. Example: with
            ' UseTagValueToActivateLogging True and tag "Start", setting True only updates
            ' m_LoggingActive and raises nothing.
            m_LoggingActive = Value

            Dim LPreviousLoggingActive As Boolean = m_LoggingActiveActual
            ' In VB a Nothing tag name compares equal to "", so an unset tag name also lets the
            ' requested value through.
            If m_UseTagValueToActivateLogging = False Or m_TagForActivateLogging = "" Then
                m_LoggingActiveActual = Value
            End If

            Dim BChanged As Boolean
            ' Notification depends on the effective state changing, not on the requested value.
            If LPreviousLoggingActive <> m_LoggingActiveActual Then
                BChanged = True
            End If

            If BChanged = True Then
                ' When the effective state turns on, listeners are notified only if
                ' m_KeepItemsOnScanWhenDisabled is False; when it turns off, they are always
                ' notified.
                If m_LoggingActiveActual = True Then
                    If m_KeepItemsOnScanWhenDisabled = False Then
                        PropertyChanged("LoggingActive")
                    End If
                Else
                    PropertyChanged("LoggingActive")
                End If
            End If
        End Set
    End Property

    Friend Function LoggingActiveActual() As Boolean

        ' Returns the effective state worked out in the LoggingActive setter, which can differ
        ' from the LoggingActive property when an activation tag is in use.
        Return m_LoggingActiveActual

    End Function

    ''' <summary>
    ''' When DataChangeTags is set this property should be set to false.
    ''' When OPCDataLoggingTags is set this property should be set to true.
    ''' This property controls whether an OPCDataLogger or an OPCDataChangeLogger is instantiated in the driver
    ''' </summary>
    Public Property PerformOPCDeviceRead As Boolean

        Get
            Return m_PerformOPCDeviceRead
        End Get
        Set(ByVal Value As Boolean)
            ' A change sets SendAllParameters only; no PropertyChanged is raised.
            Dim BChanged As Boolean = False

            If m_PerformOPCDeviceRead <> Value Then
                BChanged = True
            End If

            m_PerformOPCDeviceRead = Value

            If BChanged = True Then
                SendAllParameters = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' true = an OPC tag is used to specify whether to start or stop logging
    ''' </summary>
    ''' <remarks></remarks>
    Public Property UseTagValueToActivateLogging As Boolean

        Get

            Return m_UseTagValueToActivateLogging
        End Get
        Set(ByVal value As Boolean)
            Dim BChange As Boolean = False

            If m_UseTagValueToActivateLogging <> value Then
                BChange = True
            End If

            m_UseTagValueToActivateLogging = value

            ' This setter does not itself recompute m_LoggingActiveActual; the effective state is
            ' only worked out again the next time LoggingActive is assigned.
            If BChange = True Then
                PropertyChanged("UseTagValueToActivateLogging")
            End If
        End Set
    End Property

    Public Property TagForActivateLogging As String

        Get
            Return m_TagForActivateLogging
        End Get
        Set(ByVal value As String)
            ' As with the enable flag, changing the tag name does not recompute the effective
            ' logging state here. A change only raises PropertyChanged.
            Dim BChange As Boolean = False

            If m_TagForActivateLogging <> value Then
                BChange = True
            End If

            m_TagForActivateLogging = value

            If BChange = True Then
                PropertyChanged("TagForActivateLogging")
            End If
        End Set

    End Property

    Public Property TagForEventDrivenLogging As String

        Get
            Return m_TagForEventDrivenLogging
        End Get
        Set(ByVal value As String)
            ' A change raises PropertyChanged only. GetConfigTagReferences lists this tag as the
            ' event trigger whenever it is not blank.
            Dim BChange As Boolean = False

            If m_TagForEventDrivenLogging <> value Then
                BChange = True
            End If

            m_TagForEventDrivenLogging = value

            If BChange = True Then
                PropertyChanged("TagForEventDrivenLogging")
            End If
        End Set

    End Property


    'The following section adds properties relative to the date/time format with which to name the date and time variables

    Public Property DateTimeFieldName As String

        Get
            Return m_DateTimeFieldName
        End Get
        Set(ByVal value As String)
            ' An empty name is ignored and the previous name is kept; since VB compares Nothing
            ' equal to "", assigning Nothing is ignored too. A different non-empty name sets
            ' SendAllParameters.
            If value <> "" Then
                Dim BChanged As Boolean = False

                If m_DateTimeFieldName <> value Then BChanged = True

                m_DateTimeFieldName = value

                If BChanged = True Then
                    SendAllParameters = True
                End If
            End If
        End Set
    End Property

    Public Property DateTimeFieldHighRes As Boolean

        Get
            Return m_DateTimeFieldHighRes
        End Get
        Set(ByVal value As Boolean)
            ' This and the timestamp options that follow (time zone, UTC or local conversion, date
            ' and time formats, separate time and sub-second fields) share one pattern: store the
            ' value and set SendAllParameters only when it differs. None of them raises
            ' PropertyChanged.
            Dim BChanged As Boolean = False

            If m_DateTimeFieldHighRes <> value Then
                BChanged = True
            End If

            m_DateTimeFieldHighRes = value

            If BChanged = True Then
                SendAllParameters = True
            End If
        End Set
    End Property

    Public Property WithTimeZone As Boolean

        Get
            Return m_WithTimeZone
        End Get
        Set(ByVal value As Boolean)
            ' Stored separately from LogWithTimeZone below; changing one does not change the
            ' other.
            Dim BChanged As Boolean = False
            If m_WithTimeZone <> value Then

                BChanged = True
            End If

            m_WithTimeZone = value

            If BChanged = True Then
                SendAllParameters = True
            End If
        End Set
    End Property

    Public Property LogWithTimeZone As Boolean

        Get
            Return m_LogWithTimeZone
        End Get
        Set(ByVal value As Boolean)
            Dim BChanged As Boolean = False
            If m_LogWithTimeZone <> value Then

                BChanged = True
            End If

            m_LogWithTimeZone = value

            If BChanged = True Then
                SendAllParameters = True
            End If
        End Set
    End Property

    Public Property ConvertTimestampsToUTC As Boolean

        Get
            Return m_ConvertTimestampsToUTC
        End Get
        Set(ByVal value As Boolean)
            ' Stored separately from ConvertTimestampsToLocalTime; this setter leaves the other
            ' flag as it is.
            Dim BChanged As Boolean = False

            If m_ConvertTimestampsToUTC <> value Then

                BChanged = True
            End If

            m_ConvertTimestampsToUTC = value

            If BChanged = True Then
                SendAllParameters = True
            End If
        End Set

    End Property

    Public Property ConvertTimestampsToLocalTime As Boolean

        Get
            Return m_ConvertTimestampsToLocalTime
        End Get
        Set(ByVal value As Boolean)
            Dim BChanged As Boolean = False

            If m_ConvertTimestampsToLocalTime <> value Then

                BChanged = True
            End If

            m_ConvertTimestampsToLocalTime = value

            If BChanged = True Then
                SendAllParameters = True
            End If
        End Set

    End Property

    Public Property Date_Format As String

        Get
            Return m_Date_Format
        End Get
        Set(ByVal value As String)
            ' Unlike the field-name setters, an empty format string is accepted and stored here.
            Dim BChanged As Boolean = False

            If m_Date_Format <> value Then

                BChanged = True
            End If

            m_Date_Format = value

            If BChanged = True Then
                SendAllParameters = True
            End If
        End Set
    End Property

    Public Property Time_Format As String

        Get
            Return m_Time_Format
        End Get
        Set(ByVal value As String)
            Dim BChanged As Boolean = False
            If m_Time_Format <> value Then

                BChanged = True
            End If

            m_Time_Format = value
            If BChanged = True Then
                SendAllParameters = True
            End If
        End Set
    End Property


    Public Property IncludeTimeField As Boolean

        Get

            Return m_IncludeTimeField
        End Get

        Set(ByVal value As Boolean)
            ' Only sets SendAllParameters; the column name comes from TimeFieldName, which keeps
            ' its old value when assigned an empty string.
            Dim BChanged As Boolean = False

            If m_IncludeTimeField <> value Then

                BChanged = True

            End If

            m_IncludeTimeField = value

            If BChanged = True Then
                SendAllParameters = True
            End If

        End Set

    End Property


    Public Property TimeFieldName As String

        Get
            Return m_TimeFieldName
        End Get
        Set(ByVal value As String)
            ' Empty or Nothing names are ignored here too, keeping the previous time field name.
            If value <> "" Then
                Dim BChanged As Boolean = False

                If m_TimeFieldName <> value Then BChanged = True

                m_TimeFieldName = value

                If BChanged = True Then
                    SendAllParameters = True
                End If
            End If
        End Set
    End Property

    Public Property UseMilliSecondFieldName As Boolean

        Get
            Return m_UseMilliSecondFieldName
        End Get
        Set(ByVal value As Boolean)
            ' Each sub-second level has a use flag and a name; the flag and its name are stored
            ' separately, and each sets SendAllParameters on change.
            Dim BChanged As Boolean = False

            If m_UseMilliSecondFieldName <> value Then
                BChanged = True
            End If

            m_UseMilliSecondFieldName = value

            If BChanged = True Then
                SendAllParameters = True
            End If
        End Set
    End Property

    Public Property MilliSecondFieldName As String

        Get
            Return m_MilliSecondFieldName
        End Get
        Set(ByVal value As String)
            ' An empty millisecond field name is ignored, so the previous name stays in place.
            If value <> "" Then
                Dim BChanged As Boolean = False

                If m_MilliSecondFieldName <> value Then BChanged = True

                m_MilliSecondFieldName = value

                If BChanged = True Then
                    SendAllParameters = True
                End If
            End If
        End Set

    End Property


    Public Property UseMicroSecondFieldName As Boolean

        Get
            Return m_UseMicroSecondFieldName
        End Get
        Set(ByVal value As Boolean)
            Dim BChanged As Boolean = False

            If m_UseMicroSecondFieldName <> value Then
                BChanged = True
            End If

            m_UseMicroSecondFieldName = value

            If BChanged = True Then
                SendAllParameters = True
            End If
        End Set
    End Property

    Public Property MicroSecondFieldName As String

        Get
            Return m_MicroSecondFieldName
        End Get
        Set(ByVal value As String)
            ' An empty microsecond field name is ignored, the same rule as for the other
            ' field-name setters.
            If value <> "" Then
                Dim BChanged As Boolean = False

                If m_MicroSecondFieldName <> value Then BChanged = True

                m_MicroSecondFieldName = value

                If BChanged = True Then
                    SendAllParameters = True
                End If
            End If
        End Set

    End Property

    Public Property UseNanoSecondFieldName As Boolean

        Get
            Return m_UseNanoSecondFieldName
        End Get
        Set(ByVal value As Boolean)
            Dim BChanged As Boolean = False

            If m_UseNanoSecondFieldName <> value Then
                BChanged = True
            End If

            m_UseNanoSecondFieldName = value

            If BChanged = True Then
                SendAllParameters = True
            End If
        End Set
    End Property

    Public Property NanoSecondFieldName As String

        Get
            Return m_NanoSecondFieldName
        End Get
        Set(ByVal value As String)
            ' An empty nanosecond field name is ignored as well; a different non-empty name sets
            ' SendAllParameters.
            If value <> "" Then
                Dim BChanged As Boolean = False

                If m_NanoSecondFieldName <> value Then BChanged = True

                m_NanoSecondFieldName = value

                If BChanged = True Then
                    SendAllParameters = True
                End If
            End If
        End Set

    End Property

    ''' <summary>
    ''' This field name is used to store the name of the datachange tag whenever the datachange values change.  Has to be of type Text, since tag name is a string.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property DataChangeTagFieldName As String

        Get
            Return m_DataChangeTagFieldName
        End Get
        Set(ByVal value As String)
            ' A blank name is ignored. On a change, SetupCSVDataChangeFields runs after the new
            ' name is stored, so it works from the new value, and then SendAllParameters is set.
            ' GetDBField matches this name to build the narrow tag-name field.
            If value <> "" Then

                Dim BChanged As Boolean = False

                If m_DataChangeTagFieldName <> value Then BChanged = True

                m_DataChangeTagFieldName = value

                If BChanged = True Then
                    SetupCSVDataChangeFields()
                    SendAllParameters = True
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' This field name is used to store the datachange tag VALUE whenever the datachange values change.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property DataChangeValueFieldName As String

        Get
            Return m_DataChangeValueFieldName
        End Get
        Set(ByVal value As String)
            ' Same rules as the tag-name field. GetDBField matches this name to build the narrow
            ' value field.
            If value <> "" Then

                Dim BChanged As Boolean = False

                If m_DataChangeValueFieldName <> value Then BChanged = True

                m_DataChangeValueFieldName = value

                If BChanged = True Then
                    SetupCSVDataChangeFields()
                    SendAllParameters = True
                End If
            End If
        End Set

    End Property
    Public Property DataChangeValueDataType As ClassFENREVELProperties.DataTypeDBTypes

        Get
            Return m_DataChangeValueDataType
        End Get
        Set(ByVal value As ClassFENREVELProperties.DataTypeDBTypes)
            Dim BChanged As Boolean = False

            ' The data type also sets the type GetDBField gives the narrow value field. A change
            ' reruns SetupCSVDataChangeFields and sets SendAllParameters.
            If m_DataChangeValueDataType <> value Then BChanged = True

            m_DataChangeValueDataType = value

            If BChanged = True Then
                SetupCSVDataChangeFields()
                SendAllParameters = True
            End If
        End Set
    End Property

    Public Property DataChangeValueTextLength As Integer

        Get
            Return m_DataChangeValueTextLength
        End Get
        Set(ByVal value As Integer)
            Dim BChanged As Boolean = False

            ' Any integer is stored without a range check; a change reruns
            ' SetupCSVDataChangeFields and sets SendAllParameters.
            If m_DataChangeValueTextLength <> value Then BChanged = True

            m_DataChangeValueTextLength = value

            If BChanged = True Then
                SetupCSVDataChangeFields()
                SendAllParameters = True
            End If
        End Set
    End Property

    Public Property DataChangeDeadband As Double

        Get
            Return m_DataChangeDeadband
        End Get
        Set(ByVal value As Double)
            Dim BChanged As Boolean = False

            ' The deadband is stored without a range check, so zero or a negative value is kept as
            ' given; a change only sets SendAllParameters.
            If m_DataChangeDeadband <> value Then BChanged = True

            m_DataChangeDeadband = value

            If BChanged = True Then
                SendAllParameters = True
            End If
        End Set
    End Property

    Public Property IncrementTimeWhenMultipleTagsPerField As Double

        Get
            Return m_IncrementTimeWhenMultipleTagsPerField
        End Get
        Set(ByVal value As Double)
            Dim BChanged As Boolean = False

            ' Stored without a range check; a change only sets SendAllParameters.
            If m_IncrementTimeWhenMultipleTagsPerField <> value Then BChanged = True

            m_IncrementTimeWhenMultipleTagsPerField = value

            If BChanged = True Then
                SendAllParameters = True
            End If
        End Set
    End Property

    Public Property DisableNewTimeStampCheck As Boolean

        Get
            Return m_DisableNewTimeStampCheck
        End Get
        Set(ByVal value As Boolean)
            Dim BChanged As Boolean = False

            ' Like the other options in this group, a change sets SendAllParameters and raises no
            ' PropertyChanged.
            If m_DisableNewTimeStampCheck <> value Then BChanged = True

            m_DisableNewTimeStampCheck = value

            If BChanged = True Then
                SendAllParameters = True
            End If
        End Set
    End Property

    Public Property EnableTransactionIDProcessing As Boolean

        Get
            Return m_EnableTransactionIDProcessing
        End Get
        Set(ByVal value As Boolean)
            Dim BChanged As Boolean = False

            ' Stored with the same compare-then-flag pattern; assigning the current value has no
            ' effect beyond storing it.
            If m_EnableTransactionIDProcessing <> value Then BChanged = True

            m_EnableTransactionIDProcessing = value

            If BChanged = True Then
                SendAllParameters = True
            End If
        End Set
    End Property

    Public Property DoNotBufferWhenNullsAreNotAllowedInDatabase As Boolean

        Get
            Return m_DoNotBufferWhenNullsAreNotAllowedInDatabase
        End Get
        Set(ByVal value As Boolean)
            Dim BChanged As Boolean = False

            ' The buffering options from here on (nulls not allowed, errors, primary index
            ' failures, single writes after a multiple write fails) each set SendAllParameters
            ' only when their value changes.
            If m_DoNotBufferWhenNullsAreNotAllowedInDatabase <> value Then BChanged = True

            m_DoNotBufferWhenNullsAreNotAllowedInDatabase = value

            If BChanged = True Then
                SendAllParameters = True
            End If
        End Set
    End Property


    Public Property DoNotBufferOnError As Boolean

        Get
            Return m_DoNotBufferOnError
        End Get
        Set(ByVal value As Boolean)
            Dim BChanged As Boolean = False

            ' A change sets SendAllParameters; no PropertyChanged is raised.
            If m_DoNotBufferOnError <> value Then BChanged = True

            m_DoNotBufferOnError = value

            If BChanged = True Then
                SendAllParameters = True
            End If
        End Set
    End Property

    Public Property WriteDataImmediately As Boolean

        Get
            Return m_WriteDataImmediately
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Public Property DoNotBufferOnPrimaryIndexFailure As Boolean

        Get
            Return m_DoNotBufferOnPrimaryIndexFailure
        End Get
        Set(ByVal value As Boolean)
            Dim BChanged As Boolean = False

            ' A change sets SendAllParameters only, the same as the other buffering options.
            If m_DoNotBufferOnPrimaryIndexFailure <> value Then BChanged = True

            m_DoNotBufferOnPrimaryIndexFailure = value

            If BChanged = True Then
                SendAllParameters = True
            End If
        End Set
    End Property

    Public Property WriteSingleAfterMultipleWriteFail As Boolean

        Get
            Return m_WriteSingleAfterMultipleWriteFail
        End Get

        Set(ByVal value As Boolean)
            Dim BChanged As Boolean = False

            ' Follows the same pattern: compare with the stored flag, store the new value, then
            ' set SendAllParameters on a change.
            If m_WriteSingleAfterMultipleWriteFail <> value Then BChanged = True

            m_WriteSingleAfterMultipleWriteFail = value

            If BChanged = True Then
                SendAllParameters = True
            End If
        End Set

    End Property

End Class
