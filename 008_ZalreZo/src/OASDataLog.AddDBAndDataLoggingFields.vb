' Creates data logging groups, adds logging fields and tag aliases to a group, and supplies
' helpers that clean field and group names and list the available Amazon region names. Each Friend
' add entry point either runs its Process function at once, when CallDirectly is set or
' OASRuntime.m_Stopped is true, or posts a ClassNameAndObject request carrying its method name,
' arguments and a new GUID key to the shared m_DBConfigQueue. After posting, it polls
' m_DBConfigResponses until a reply under that key appears. Each Process function finds the group
' through DBs, hands the work to a Sub that logs and rethrows errors, and turns any failure into a
' result. Results are String arrays: a single "Success" entry, or "Error" followed by a message.
Imports System.Threading
Imports Amazon

Partial Friend Class OASDataLog

#Region "OnRequest Common Commands"
    ''' <summary>
    ''' Returns a name usable as a database column. Bracketed, double-quoted or backtick-quoted
    ''' names and names starting with a listed aggregate call such as "AVG(" or "COUNT_BIG(" are
    ''' returned unchanged. Otherwise the name is cut to at most 128 characters and each character
    ''' outside 0-9, A-Z and a-z becomes "_". With AllowSpaces, spaces are kept. Example:
    ''' "1Tank.Level" becomes "_Tank_Level", since the dot is replaced and a leading digit is also
    ''' replaced.
    ''' </summary>
    Friend Shared Function CleanDBFieldName(ByVal SourceFieldName As String, ByVal AllowSpaces As Boolean) As String
        'cleans a TagName for alphanumeric and _'
        Dim ReturnValue As String
        Dim DoChange As Boolean = False
        ' In Visual Basic a Nothing string compares equal to "", so a Nothing name also returns
        ' "".
        If SourceFieldName = "" Then
            ReturnValue = ""
        Else
            ' And binds tighter than Or, so each start/end pair is tested together. "[My Field]"
            ' passes as is, but "[My Field" falls through to cleaning and becomes "_My_Field".
            If SourceFieldName.StartsWith("[") And SourceFieldName.EndsWith("]") Or SourceFieldName.StartsWith("""") And SourceFieldName.EndsWith("""") Or SourceFieldName.StartsWith("`") And SourceFieldName.EndsWith("`") Then
                ReturnValue = SourceFieldName
            Else
                Dim TestSourceFieldName As String = SourceFieldName.ToUpper
                ' The upper-cased copy is used only for this prefix test, so an aggregate
                ' expression keeps its original case when returned.
                If TestSourceFieldName.Contains("(") AndAlso (TestSourceFieldName.StartsWith("AVG(") Or TestSourceFieldName.StartsWith("MIN(") Or TestSourceFieldName.StartsWith("MAX(") Or TestSourceFieldName.StartsWith("SUM(") Or TestSourceFieldName.StartsWith("COUNT(") Or TestSourceFieldName.StartsWith("STDEV(") Or TestSourceFieldName.StartsWith("STDEVP(") Or TestSourceFieldName.StartsWith("VAR(") Or TestSourceFieldName.StartsWith("VARP(") Or TestSourceFieldName.StartsWith("COUNT_BIG(") Or TestSourceFieldName.StartsWith("GROUPING(") Or TestSourceFieldName.StartsWith("GROUPING_ID(") Or TestSourceFieldName.StartsWith("CHECKSUM_AGG(")) Then
                    ReturnValue = SourceFieldName
                Else
                    ' The check ignores case, so "datetime" and "DATETIME" are both renamed to
                    ' "DateAndTime" before the character cleaning runs.
                    If SourceFieldName.ToUpper = "DATETIME" Then
                        SourceFieldName = "DateAndTime"
                    End If
                    ' Names over 128 characters are cut to 128. Names containing "DirectOPC_" keep
                    ' their first 128 characters, and all others keep their last 128.
                    If SourceFieldName.Length > 128 Then
                        If SourceFieldName.Contains("DirectOPC_") Then
                            SourceFieldName = SourceFieldName.Substring(0, 128)
                        Else
                            ' Example: a 200-character name gives Substring(72, 128), which keeps
                            ' characters 72 through 199.
                            SourceFieldName = SourceFieldName.Substring(SourceFieldName.Length - 128, 128)
                        End If
                    End If
                    Dim AsciiCodeArray() As Char = SourceFieldName.ToCharArray
                    For i = 0 To AsciiCodeArray.GetLength(0) - 1
                        ' And binds tighter than OrElse, so the test reads: below "0", between "9"
                        ' and "A", between "Z" and "a", or above "z". Any character outside the
                        ' three alphanumeric ranges matches.
                        If AsciiCodeArray(i) < "0"c OrElse AsciiCodeArray(i) > "9"c And AsciiCodeArray(i) < "A"c OrElse AsciiCodeArray(i) > "Z"c And AsciiCodeArray(i) < "a"c OrElse AsciiCodeArray(i) > "z"c Then
                            ' A space is left in place only when AllowSpaces is True. Every other
                            ' non-alphanumeric character is replaced, including a space when
                            ' AllowSpaces is False.
                            If Not AllowSpaces OrElse AsciiCodeArray(i) <> " "c Then
                                AsciiCodeArray(i) = "_"c
                                DoChange = True
                            End If
                        ElseIf i = 0 AndAlso AsciiCodeArray(i) < "A"c Then
                            AsciiCodeArray(i) = "_"c
                            DoChange = True
                        End If
                    Next
                    ' The string is rebuilt only when at least one character changed. An unchanged
                    ' name is returned as the same string that was passed in.
                    If DoChange Then
                        SourceFieldName = New String(AsciiCodeArray)
                    End If
                    ReturnValue = SourceFieldName
                End If
            End If
        End If
        Return ReturnValue
    End Function
    Friend Shared Function CleanLoggingGroupName(ByVal SourceFieldName As String) As String
        'cleans a TagName for alphanumeric and _'
        Dim ReturnValue As String
        ' Nothing is checked separately here and returns "". An empty string is returned as given.
        If SourceFieldName Is Nothing Then
            ReturnValue = ""
            Return ReturnValue
        End If
        Dim DoChange As Boolean = False
        If SourceFieldName = "" Then
            ReturnValue = SourceFieldName
        Else
            Dim AsciiCodeArray() As Char = SourceFieldName.ToCharArray
            Dim vals As New List(Of Object)
            For i = 0 To AsciiCodeArray.GetLength(0) - 1
                ' This is the same alphanumeric range test as in CleanDBFieldName. Existing
                ' underscores match it but are skipped below, so they do not set DoChange.
                If AsciiCodeArray(i) < "0"c OrElse AsciiCodeArray(i) > "9"c And AsciiCodeArray(i) < "A"c OrElse AsciiCodeArray(i) > "Z"c And AsciiCodeArray(i) < "a"c OrElse AsciiCodeArray(i) > "z"c Then
                    If AsciiCodeArray(i) <> "_"c Then
                        AsciiCodeArray(i) = "_"c
                        DoChange = True
                    End If
                End If
            Next
            If DoChange Then
                SourceFieldName = New String(AsciiCodeArray)
            End If
            ReturnValue = SourceFieldName
        End If
        Return ReturnValue
    End Function
    ''' <summary>
    ''' Builds the list from the SystemName of every endpoint in the AWS SDK's
    ''' RegionEndpoint.EnumerableAllRegions.
    ''' </summary>
    Friend Shared Function localGetAmazonRegions() As String()
        Try
            Dim regionNames As New List(Of String)
            For Each region In RegionEndpoint.EnumerableAllRegions
                regionNames.Add(region.SystemName)
            Next
            ' Sorting with the default string comparer gives callers an alphabetical list,
            ' whatever order the SDK enumerates in.
            regionNames.Sort()
            Return regionNames.ToArray
        Catch ex As Exception
            ' Any failure while enumerating or sorting yields an empty array instead of an
            ' exception, so callers must handle a zero-length result.
            Return Array.Empty(Of String)
        End Try
    End Function

    ''' <summary>
    ''' Returns the result of localAddDB. It returns "Error" plus a message when the permission
    ''' check fails or an exception escapes.
    ''' </summary>
    Friend Shared Function SecureAddDB(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal DBName As String, ByVal CallDirectly As Boolean, ByVal localMasterOverride As Boolean) As String()
        Dim ReturnValue(1) As String
        Try
            Dim Username As String = ""
            ' When localMasterOverride is True, the user check is skipped entirely and the add
            ' goes straight to localAddDB.
            If Not localMasterOverride Then
                ' The check asks for the "AddDataLoggingGroup" permission. The Username value is
                ' placed after two line breaks in the error message.
                If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddDataLoggingGroup", Username, False) Then
                    ReturnValue(0) = "Error"
                    ReturnValue(1) = "Invalid Security Access for Adding Data Logging Group" & vbNewLine & vbNewLine & Username
                    SecureAddDB = ReturnValue
                    Exit Function
                End If
            End If
            ' CallDirectly passes through unchanged, so it decides whether the add runs inline or
            ' through the config queue.
            SecureAddDB = localAddDB(DBName, CallDirectly)
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureAddDB: Main Exception: " & ex.Message)
            ReturnValue(0) = "Error"
            ReturnValue(1) = "Error Adding Data Logging Group"
            SecureAddDB = ReturnValue
        End Try
    End Function
    ''' <summary>
    ''' Rejects a blank name first. It then adds the group inline, or queues the request and blocks
    ''' the caller until the queue's reply for this request arrives.
    ''' </summary>
    Private Shared Function localAddDB(ByVal DBName As String, ByVal CallDirectly As Boolean) As String()
        Dim ReturnValue(1) As String
        Try
            ' This check comes before both paths, so a blank name never reaches the queue or
            ' ClassDB.
            If DBName = "" Then
                ReturnValue(0) = "Error"
                ReturnValue(1) = "Cannot Add Data Logging Group, Logging Group Name is Blank"
                localAddDB = ReturnValue
                Exit Function
            End If
            ' Runs inline when the caller asks for it or when OASRuntime.m_Stopped is True.
            ' Otherwise the request goes through the shared queue.
            If CallDirectly Or OASRuntime.m_Stopped Then
                localAddDB = localAddDBProcess(DBName)
                Exit Function
            End If
            Dim response As ClassNameAndObject
            ' The GUID string is the only link between this request and its reply in
            ' m_DBConfigResponses, so each call gets its own key.
            Dim queuerequest = Guid.NewGuid.ToString
            SyncLock m_DBConfigQueue
                ' The request name "localAddDB" and the payload, here just the group name, tell
                ' the queue's consumer which operation to run.
                m_DBConfigQueue.Enqueue(New ClassNameAndObject("localAddDB", DBName, queuerequest))
            End SyncLock
            ' Checks every 50 ms. The loop ends only when an entry under this request's key
            ' appears in m_DBConfigResponses.
            Do
                Thread.Sleep(50)
            Loop Until m_DBConfigResponses.ContainsKey(queuerequest)
            response = CType(m_DBConfigResponses(queuerequest), ClassNameAndObject)
            ' The entry is removed after it is read, so each reply is used once and the dictionary
            ' does not keep finished requests.
            m_DBConfigResponses.Remove(queuerequest)
            localAddDB = CType(response.Value, String())
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localAddDB: Main Exception: " & ex.Message)
            ReDim ReturnValue(1)
            ReturnValue(0) = "Error"
            ReturnValue(1) = "Error Adding Data Logging Group"
            localAddDB = ReturnValue
        End Try
    End Function
    ''' <summary>
    ''' Builds a new ClassDB for the name and lets DBs.AddDB decide whether it can be added. A False
    ''' result is reported as an error without further detail.
    ''' </summary>
    Private Shared Function localAddDBProcess(ByVal DBName As String) As String()
        Dim ReturnValue(1) As String
        Try
            Dim newDB As New ClassDB(DBName)
            ' On success the array is shrunk with ReDim to one element, so callers see {"Success"}
            ' rather than a two-element array.
            If DBs.AddDB(newDB) Then
                ReDim ReturnValue(0)
                ReturnValue(0) = "Success"
                localAddDBProcess = ReturnValue
                Exit Function
            Else
                ReturnValue(0) = "Error"
                ReturnValue(1) = "Cannot Add Data Logging Group"
                localAddDBProcess = ReturnValue
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localAddDB: Main Exception: " & ex.Message)
            ReDim ReturnValue(1)
            ReturnValue(0) = "Error"
            ReturnValue(1) = "Error Adding Data Logging Group"
            localAddDBProcess = ReturnValue
        End Try
    End Function
    ''' <summary>
    ''' Adds one field to a named group. It follows the same inline-or-queued flow as localAddDB,
    ''' but does not check for a blank name itself.
    ''' </summary>
    Friend Shared Function localAddDataLoggingField(ByVal FieldName As String, ByVal TagName As String, ByVal DataType As String, ByVal StringLength As Integer, ByVal DBName As String, ByVal CallDirectly As Boolean) As String()
        Try
            If CallDirectly Or OASRuntime.m_Stopped Then
                localAddDataLoggingField = localAddDataLoggingFieldProcess(FieldName, TagName, DataType, StringLength, DBName)
                Exit Function
            End If
            ' The queued payload is an Object array in a fixed order: FieldName, TagName,
            ' DataType, StringLength, DBName. Whatever consumes "localAddDataLoggingField" must
            ' read it in that order.
            Dim parameters(4) As Object
            parameters(0) = FieldName
            parameters(1) = TagName
            parameters(2) = DataType
            parameters(3) = StringLength
            parameters(4) = DBName
            Dim response As ClassNameAndObject
            Dim queuerequest = Guid.NewGuid.ToString
            SyncLock m_DBConfigQueue
                m_DBConfigQueue.Enqueue(New ClassNameAndObject("localAddDataLoggingField", parameters, queuerequest))
            End SyncLock
            Do
                Thread.Sleep(50)
            Loop Until m_DBConfigResponses.ContainsKey(queuerequest)
            response = CType(m_DBConfigResponses(queuerequest), ClassNameAndObject)
            m_DBConfigResponses.Remove(queuerequest)
            localAddDataLoggingField = CType(response.Value, String())
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localAddDataLoggingField: Main Exception: " & ex.Message)
            Dim ReturnValue(1) As String
            ReturnValue(0) = "Error"
            ReturnValue(1) = "Error setting data logging parameter value"
            localAddDataLoggingField = ReturnValue
        End Try
    End Function
    ''' <summary>
    ''' A missing group is reported the same way whether DBs.GetDB returns Nothing or throws. Errors
    ''' from adding the field are caught by the outer handler and reported as a generic parameter
    ''' error.
    ''' </summary>
    Private Shared Function localAddDataLoggingFieldProcess(ByVal FieldName As String, ByVal TagName As String, ByVal DataType As String, ByVal StringLength As Integer, ByVal DBName As String) As String()
        Dim ReturnValue(1) As String
        Try
            Dim DB As ClassDB
            Try
                ' If the lookup throws, the inner Catch returns the "does not exist" message
                ' instead of the generic error in the outer Catch.
                DB = DBs.GetDB(DBName)
                If DB Is Nothing Then
                    ReturnValue(0) = "Error"
                    ReturnValue(1) = "Cannot Set Data Logging Parameter, Data Logging Group does not exist"
                    localAddDataLoggingFieldProcess = ReturnValue
                    Exit Function
                End If
            Catch ex As Exception
                ReturnValue(0) = "Error"
                ReturnValue(1) = "Cannot Set Data Logging Parameter, Data Logging Group does not exist"
                localAddDataLoggingFieldProcess = ReturnValue
                Exit Function
            End Try
            ' AddDataLoggingField logs and passes on its own exceptions, so Success below means
            ' the field was added.
            AddDataLoggingField(FieldName, TagName, DataType, StringLength, DB, True)
            ReDim ReturnValue(0)
            ReturnValue(0) = "Success"
            localAddDataLoggingFieldProcess = ReturnValue
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localSetDB_Parameter_Value: Main Exception: " & ex.Message)
            ReDim ReturnValue(1)
            ReturnValue(0) = "Error"
            ReturnValue(1) = "Error setting data logging parameter value"
            localAddDataLoggingFieldProcess = ReturnValue
        End Try
    End Function
    ''' <summary>
    ''' Converts the DataType text into a DataTypeDBTypes value and passes the field to the group's
    ''' own AddDataLoggingField. Any error is logged and rethrown so the calling Process function
    ''' can report it.
    ''' </summary>
    Private Shared Sub AddDataLoggingField(ByVal FieldName As String, ByVal TagName As String, ByVal DataType As String, ByVal StringLength As Integer, ByRef DB As ClassDB, ByVal CallDirectly As Boolean)
        Try
            Dim MyType As ClassOASProperties.DataTypeDBTypes
            ' Only these exact type names are mapped. Any other text leaves MyType at the enum's
            ' default zero value, and that value is still passed to the group.
            Select Case DataType
                Case "Boolean" : MyType = ClassOASProperties.DataTypeDBTypes.BooleanData
                Case "Double" : MyType = ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                Case "Single" : MyType = ClassOASProperties.DataTypeDBTypes.SingleFloatData
                Case "Integer" : MyType = ClassOASProperties.DataTypeDBTypes.IntegerData
                Case "String" : MyType = ClassOASProperties.DataTypeDBTypes.StringData
                ' "Char" is not a separate database type here: it maps to StringData, the same as
                ' "String".
                Case "Char" : MyType = ClassOASProperties.DataTypeDBTypes.StringData
                Case "NChar" : MyType = ClassOASProperties.DataTypeDBTypes.NChar
                Case "Varchar" : MyType = ClassOASProperties.DataTypeDBTypes.Varchar
                Case "NVarchar" : MyType = ClassOASProperties.DataTypeDBTypes.NVarchar
                Case "Date/Time" : MyType = ClassOASProperties.DataTypeDBTypes.DateTimeData
                Case "Long" : MyType = ClassOASProperties.DataTypeDBTypes.LongInteger
                Case "Short" : MyType = ClassOASProperties.DataTypeDBTypes.ShortInteger
                Case "SByte" : MyType = ClassOASProperties.DataTypeDBTypes.SByteInteger
            End Select
            ' StringLength is passed for every type, so for non-string types the group receives
            ' whatever length the caller supplied.
            DB.AddDataLoggingField(FieldName, TagName, MyType, StringLength)
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: AddDataLoggingField: Main Exception: " & ex.Message)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' This is the batch form of localAddDataLoggingField. The four arrays are passed as one
    ''' request, so the whole batch runs as a single queued operation.
    ''' </summary>
    Friend Shared Function localAddDataLoggingFields(ByVal FieldNames() As String, ByVal TagNames() As String, ByVal DataTypes() As String, ByVal StringLengths() As Integer, ByVal DBName As String, ByVal CallDirectly As Boolean) As String()
        Try
            If CallDirectly Or OASRuntime.m_Stopped Then
                localAddDataLoggingFields = localAddDataLoggingFieldsProcess(FieldNames, TagNames, DataTypes, StringLengths, DBName)
                Exit Function
            End If
            ' The payload holds the arrays themselves, not copies of each element. It uses the
            ' same slot order as the single-field request: names, tags, types, lengths, group.
            Dim parameters(4) As Object
            parameters(0) = FieldNames
            parameters(1) = TagNames
            parameters(2) = DataTypes
            parameters(3) = StringLengths
            parameters(4) = DBName
            Dim response As ClassNameAndObject
            Dim queuerequest = Guid.NewGuid.ToString
            SyncLock m_DBConfigQueue
                m_DBConfigQueue.Enqueue(New ClassNameAndObject("localAddDataLoggingFields", parameters, queuerequest))
            End SyncLock
            Do
                Thread.Sleep(50)
            Loop Until m_DBConfigResponses.ContainsKey(queuerequest)
            response = CType(m_DBConfigResponses(queuerequest), ClassNameAndObject)
            m_DBConfigResponses.Remove(queuerequest)
            localAddDataLoggingFields = CType(response.Value, String())
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localAddDataLoggingFields: Main Exception: " & ex.Message)
            Return {"Error", "Error adding data logging fields"}
        End Try
    End Function
    ''' <summary>
    ''' Looks up the group once and adds every field in the batch to it. A missing group stops
    ''' before any field is processed.
    ''' </summary>
    Private Shared Function localAddDataLoggingFieldsProcess(ByVal FieldNames() As String, ByVal TagNames() As String, ByVal DataTypes() As String, ByVal StringLengths() As Integer, ByVal DBName As String) As String()
        Dim ReturnValue(1) As String
        Try
            Dim DB As ClassDB
            Try
                DB = DBs.GetDB(DBName)
                If DB Is Nothing Then
                    ReturnValue(0) = "Error"
                    ReturnValue(1) = "Cannot Set Data Logging Parameter, Data Logging Group does not exist"
                    localAddDataLoggingFieldsProcess = ReturnValue
                    Exit Function
                End If
            Catch ex As Exception
                ReturnValue(0) = "Error"
                ReturnValue(1) = "Cannot Set Data Logging Parameter, Data Logging Group does not exist"
                localAddDataLoggingFieldsProcess = ReturnValue
                Exit Function
            End Try
            ' Errors inside AddDataLoggingFields are logged and passed on, so Success means the
            ' fields were added.
            AddDataLoggingFields(FieldNames, TagNames, DataTypes, StringLengths, DB, True)
            ReDim ReturnValue(0)
            ReturnValue(0) = "Success"
            localAddDataLoggingFieldsProcess = ReturnValue
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localSetDB_Parameter_Value: Main Exception: " & ex.Message)
            ReDim ReturnValue(1)
            ReturnValue(0) = "Error"
            ReturnValue(1) = "Error setting data logging parameter value"
            localAddDataLoggingFieldsProcess = ReturnValue
        End Try
    End Function
    ''' <summary>
    ''' The arrays are parallel: entry i of each describes one field. MyTypes is sized from
    ''' DataTypes, and a Nothing DataTypes throws, is logged and is passed on.
    ''' </summary>
    Private Shared Sub AddDataLoggingFields(ByVal FieldNames() As String, ByVal TagNames() As String, ByVal DataTypes() As String, ByVal StringLengths() As Integer, ByRef DB As ClassDB, ByVal CallDirectly As Boolean)
        Try
            ' The type array's length follows DataTypes only. FieldNames, TagNames and
            ' StringLengths are not checked against it here.
            Dim MyTypes(DataTypes.GetLength(0) - 1) As ClassOASProperties.DataTypeDBTypes
            For i = 0 To DataTypes.GetLength(0) - 1
                ' Each entry uses the same name-to-type mapping as AddDataLoggingField. An
                ' unrecognized entry leaves that slot at the enum's zero value.
                Select Case DataTypes(i)
                    Case "Boolean" : MyTypes(i) = ClassOASProperties.DataTypeDBTypes.BooleanData
                    Case "Double" : MyTypes(i) = ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                    Case "Single" : MyTypes(i) = ClassOASProperties.DataTypeDBTypes.SingleFloatData
                    Case "Integer" : MyTypes(i) = ClassOASProperties.DataTypeDBTypes.IntegerData
                    Case "String" : MyTypes(i) = ClassOASProperties.DataTypeDBTypes.StringData
                    Case "Char" : MyTypes(i) = ClassOASProperties.DataTypeDBTypes.StringData
                    Case "NChar" : MyTypes(i) = ClassOASProperties.DataTypeDBTypes.NChar
                    Case "Varchar" : MyTypes(i) = ClassOASProperties.DataTypeDBTypes.Varchar
                    Case "NVarchar" : MyTypes(i) = ClassOASProperties.DataTypeDBTypes.NVarchar
                    Case "Date/Time" : MyTypes(i) = ClassOASProperties.DataTypeDBTypes.DateTimeData
                    Case "Long" : MyTypes(i) = ClassOASProperties.DataTypeDBTypes.LongInteger
                    Case "Short" : MyTypes(i) = ClassOASProperties.DataTypeDBTypes.ShortInteger
                    Case "SByte" : MyTypes(i) = ClassOASProperties.DataTypeDBTypes.SByteInteger
                End Select
            Next
            ' The whole batch reaches the group in one call, so any handling of a partly bad batch
            ' happens inside ClassDB.AddDataLoggingFields.
            DB.AddDataLoggingFields(FieldNames, TagNames, MyTypes, StringLengths)
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: AddDataLoggingFields: Main Exception: " & ex.Message)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Links a tag to an alias within a group, using the same inline-or-queued flow as the other
    ''' add operations. The queued payload order is TagName, TagAlias, DBName.
    ''' </summary>
    Friend Shared Function localAddDataLoggingTagAlias(ByVal TagName As String, ByVal TagAlias As String, ByVal DBName As String, ByVal CallDirectly As Boolean) As String()
        Try
            If CallDirectly Or OASRuntime.m_Stopped Then
                localAddDataLoggingTagAlias = localAddDataLoggingTagAliasProcess(TagName, TagAlias, DBName)
                Exit Function
            End If
            Dim parameters(2) As Object
            parameters(0) = TagName
            parameters(1) = TagAlias
            parameters(2) = DBName
            Dim response As ClassNameAndObject
            Dim queuerequest = Guid.NewGuid.ToString
            SyncLock m_DBConfigQueue
                m_DBConfigQueue.Enqueue(New ClassNameAndObject("localAddDataLoggingTagAlias", parameters, queuerequest))
            End SyncLock
            Do
                Thread.Sleep(50)
            Loop Until m_DBConfigResponses.ContainsKey(queuerequest)
            response = CType(m_DBConfigResponses(queuerequest), ClassNameAndObject)
            m_DBConfigResponses.Remove(queuerequest)
            localAddDataLoggingTagAlias = CType(response.Value, String())
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localAddDataLoggingTagAlias: Main Exception: " & ex.Message)
            Return {"Error", "Error setting data logging parameter value"}
        End Try
    End Function
    ''' <summary>
    ''' Resolves the group by name, then calls AddDataLoggingTagAlias. Lookup failures give "does
    ''' not exist", and any later exception gives the generic parameter error.
    ''' </summary>
    Private Shared Function localAddDataLoggingTagAliasProcess(ByVal TagName As String, ByVal TagAlias As String, ByVal DBName As String) As String()
        Dim ReturnValue(1) As String
        Try
            Dim DB As ClassDB
            Try
                DB = DBs.GetDB(DBName)
                If DB Is Nothing Then
                    ReturnValue(0) = "Error"
                    ReturnValue(1) = "Cannot Set Data Logging Parameter, Data Logging Group does not exist"
                    localAddDataLoggingTagAliasProcess = ReturnValue
                    Exit Function
                End If
            Catch ex As Exception
                ReturnValue(0) = "Error"
                ReturnValue(1) = "Cannot Set Data Logging Parameter, Data Logging Group does not exist"
                localAddDataLoggingTagAliasProcess = ReturnValue
                Exit Function
            End Try
            ' Errors inside AddDataLoggingTagAlias are logged and passed on, so Success means the
            ' alias was added.
            AddDataLoggingTagAlias(TagName, TagAlias, DB, True)
            ReDim ReturnValue(0)
            ReturnValue(0) = "Success"
            localAddDataLoggingTagAliasProcess = ReturnValue
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localSetDB_Parameter_Value: Main Exception: " & ex.Message)
            ReDim ReturnValue(1)
            ReturnValue(0) = "Error"
            ReturnValue(1) = "Error setting data logging parameter value"
            localAddDataLoggingTagAliasProcess = ReturnValue
        End Try
    End Function
    ''' <summary>
    ''' A thin wrapper around ClassDB.AddDataLoggingTagAlias. It exists so the exception is logged
    ''' under this method's name before being passed on.
    ''' </summary>
    Private Shared Sub AddDataLoggingTagAlias(ByVal TagName As String, ByVal TagAlias As String, ByRef DB As ClassDB, ByVal CallDirectly As Boolean)
        Try
            DB.AddDataLoggingTagAlias(TagName, TagAlias)
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: AddDataLoggingTagAlias: Main Exception: " & ex.Message)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' The batch form of localAddDataLoggingTagAlias. The TagNames and TagAliases arrays travel
    ''' together in one queued request named "localAddDataLoggingTagAliases".
    ''' </summary>
    Friend Shared Function localAddDataLoggingTagAliases(ByVal TagNames() As String, ByVal TagAliases() As String, ByVal DBName As String, ByVal CallDirectly As Boolean) As String()
        Try
            If CallDirectly Or OASRuntime.m_Stopped Then
                localAddDataLoggingTagAliases = localAddDataLoggingTagAliasesProcess(TagNames, TagAliases, DBName)
                Exit Function
            End If
            Dim parameters(2) As Object
            parameters(0) = TagNames
            parameters(1) = TagAliases
            parameters(2) = DBName
            Dim response As ClassNameAndObject
            Dim queuerequest = Guid.NewGuid.ToString
            SyncLock m_DBConfigQueue
                m_DBConfigQueue.Enqueue(New ClassNameAndObject("localAddDataLoggingTagAliases", parameters, queuerequest))
            End SyncLock
            Do
                Thread.Sleep(50)
            Loop Until m_DBConfigResponses.ContainsKey(queuerequest)
            response = CType(m_DBConfigResponses(queuerequest), ClassNameAndObject)
            m_DBConfigResponses.Remove(queuerequest)
            localAddDataLoggingTagAliases = CType(response.Value, String())
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localAddDataLoggingTagAliases: Main Exception: " & ex.Message)
            Return {"Error", "Error setting data logging parameter value"}
        End Try
    End Function
    ''' <summary>
    ''' Resolves the group once, then hands both arrays to AddDataLoggingTagAliases. Unlike the
    ''' other Process functions, its log message names this function itself.
    ''' </summary>
    Private Shared Function localAddDataLoggingTagAliasesProcess(ByVal TagNames() As String, ByVal TagAliases() As String, ByVal DBName As String) As String()
        Dim ReturnValue(1) As String
        Try
            Dim DB As ClassDB
            Try
                DB = DBs.GetDB(DBName)
                If DB Is Nothing Then
                    ReturnValue(0) = "Error"
                    ReturnValue(1) = "Cannot Set Data Logging Parameter, Data Logging Group does not exist"
                    localAddDataLoggingTagAliasesProcess = ReturnValue
                    Exit Function
                End If
            Catch ex As Exception
                ReturnValue(0) = "Error"
                ReturnValue(1) = "Cannot Set Data Logging Parameter, Data Logging Group does not exist"
                localAddDataLoggingTagAliasesProcess = ReturnValue
                Exit Function
            End Try
            ' Errors inside AddDataLoggingTagAliases are logged and passed on, so Success means
            ' the aliases were added.
            AddDataLoggingTagAliases(TagNames, TagAliases, DB, True)
            ReDim ReturnValue(0)
            ReturnValue(0) = "Success"
            localAddDataLoggingTagAliasesProcess = ReturnValue
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localAddDataLoggingTagAliasesProcess: Main Exception: " & ex.Message)
            ReDim ReturnValue(1)
            ReturnValue(0) = "Error"
            ReturnValue(1) = "Error setting data logging parameter value"
            localAddDataLoggingTagAliasesProcess = ReturnValue
        End Try
    End Function
#End Region

End Class
