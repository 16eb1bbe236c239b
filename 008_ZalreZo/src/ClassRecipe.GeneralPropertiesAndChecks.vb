' Holds the recipe's settings properties, the reset done when the runtime goes inactive, and the
' checks behind the recipe's UI status, Test Connection and stored-procedure verification.
' GetUIStatus first runs CheckMissingReferencedTags. That check gathers tag references from the DB
' fields and from GetActiveTagReferences, and compares them with a set built from the shared
' m_Tags keys. It logs system error 20 once per newly missing tag and logs a "resolved" entry when
' the tag appears again. VerifyTable compares the recipe's parameter and field names with the
' parameters DBConnectionTester reads from the procedure. VerifyTable and TestConnection both get
' the port from ResolveRecipePort.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics.CodeAnalysis
Imports System.Net.Mime.MediaTypeNames
Imports System.Runtime.Serialization
Imports Newtonsoft.Json

Partial Public Class ClassRecipe
    Implements ISerializable

    '------------------------------Recipe Properties--------------------------------

    Public WriteOnly Property OPCSystemsRuntimeActive As Boolean
        Set(ByVal value As Boolean)
            ' Going inactive clears every execution and waiting flag so no half-finished cycle
            ' carries on, and marks continuous tags to be set again. It also marks the connection
            ' Closed and flagged for restart, and passes the instance GUID to
            ' RemoveRecipeGUIDFromClient.
            Try
                m_OPCSystemsRuntimeActive = value
                If value = False Then
                    m_PreviousEventDrivenTagValue = Nothing
                    m_Executing = False
                    m_WaitingForValues = False
                    m_WaitingForSPValues = False
                    m_WaitingForFinalValues = False
                    m_CompareFinalValues = False
                    m_WaitingForCompletion = False
                    m_NeedsContinuousTagsSet = True
                    If m_LogRecipes = True Then Call LogCustom("Recipe-" & m_Name, "OPCSystemsRuntimeActive: Set to Inactive: RecipeConn_ConnectionState set to Closed")
                    RecipeConn_ConnectionState = ConnectionStateTypes.Closed
                    m_DBConnNeedsRestart = True
                    Call RemoveRecipeGUIDFromClient(RecipeConnInstanceGUID)
                End If
                ' m_SystemError14 latches an earlier failure, so "Main OK" is logged once on the
                ' first successful set after an exception, not on every set.
                If m_SystemError14 = True Then
                    m_SystemError14 = False
                    Call LogSystemError(0, False, "Recipe", m_Name, "OPCSystemsRuntimeActive", 14, "OPCSystemsRuntimeActive: Main OK", False, False, "")
                End If
            Catch ex As Exception
                ' Setting the latch here makes the next successful set log the recovery entry.
                m_SystemError14 = True
                Call LogSystemErrorWithStack(0, True, "Recipe", m_Name, "OPCSystemsRuntimeActive", 14, "OPCSystemsRuntimeActive: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            End Try
        End Set
    End Property

    ''' <summary>
    ''' This is the same GUID used when the connection is removed from the client on deactivation.
    ''' </summary>
    Public ReadOnly Property InstanceGUID As String
        Get
            Return RecipeConnInstanceGUID
        End Get
    End Property

    Public Property Name As String
        '------------------------------Recipe Properties--------------------------------
        Get
            Return m_Name
        End Get
        Set(value As String)
            Dim TypeChanged As Boolean
            ' An empty name is ignored and the old name is kept. The notification is sent as
            ' "RecipeName" and only when the value differs: setting "Mixer1" twice raises it once.
            If value <> "" Then
                If value <> m_Name Then
                    TypeChanged = True
                End If
                m_Name = value
                If TypeChanged Then Call PropertyChanged("RecipeName")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Each field is rebuilt through the ClassDBField constructor from five of its values. Any
    ''' exception returns an empty array, so a caller cannot tell a failure from a recipe with no
    ''' fields.
    ''' </summary>
    Friend Function GetCopyOfExistingFields() As ClassDBField()
        'creates and returns a new DBFields() that is a deep copy of the current DBFields() so that updates to these fields are not assiciated with the current DBFields() that normal recipe execution is using.
        Dim i As Integer, Fields() As ClassDBField
        Try
            ' The null check is on m_DBFieldsArray while the copy reads DBFields; both refer to
            ' the same backing array.
            If m_DBFieldsArray Is Nothing Then Return Array.Empty(Of ClassDBField)
            ReDim Fields(DBFields.GetLength(0) - 1)
            For i = 0 To DBFields.GetLength(0) - 1
                With DBFields(i)
                    Fields(i) = New ClassDBField(.DBFieldName, .Tags, .DataType, .TextLength, .InsertOnly)
                End With
            Next
            Return Fields
        Catch ex As Exception
            Return Array.Empty(Of ClassDBField)
        End Try
    End Function
    Public Property DBFields As ClassDBField()
        Get
            Return m_DBFieldsArray
        End Get
        Set(value() As ClassDBField)
            ' NOTE: the way this works, we must completely recreate the tagClient EVERY time any of its properties are changed, since they are
            '       read-only except in the constructor.  To allow property change, we will disable the binding and mark that the binding needs to be restarted
            m_DBFieldsArray = value
            ' Unlike Name and RecipeActive, this setter notifies even when the same array is
            ' assigned again, as do the other plain setters below.
            Call PropertyChanged("DBFields")
        End Set
    End Property
    Public Property SPInputParameters As ClassDBField()
        Get
            Return m_SPInputParametersArray
        End Get
        Set(value() As ClassDBField)
            ' NOTE: the way this works, we must completely recreate the tagClient EVERY time any of its properties are changed, since they are
            '       read-only except in the constructor.  To allow property change, we will disable the binding and mark that the binding needs to be restarted
            m_SPInputParametersArray = value
            Call PropertyChanged("SPInputParameters")
        End Set
    End Property
    Public Property RecipeType As RecipeTypes
        Get
            Return m_RecipeType
        End Get
        Set(value As RecipeTypes)
            ' NOTE: the way this works, we must completely recreate the tagClient EVERY time any of its properties are changed, since they are
            '       read-only except in the constructor.  To allow property change, we will disable the binding and mark that the binding needs to be restarted
            m_RecipeType = value
            Call PropertyChanged("RecipeType")
        End Set
    End Property
    Public Property OEMCode As String
        Get
            Return m_OEMCode
        End Get
        Set(value As String)
            ' NOTE: the way this works, we must completely recreate the tagClient EVERY time any of its properties are changed, since they are
            '       read-only except in the constructor.  To allow property change, we will disable the binding and mark that the binding needs to be restarted
            m_OEMCode = value
            Call PropertyChanged("OEMCode")
        End Set
    End Property
    Public Property RecipeActive As Boolean
        Get
            Return m_RecipeActive
        End Get
        Set(value As Boolean)
            Dim TypeChanged As Boolean
            ' Only a real change of the active state raises "RecipeActive".
            If value <> m_RecipeActive Then TypeChanged = True
            ' NOTE: the way this works, we must completely recreate the tagClient EVERY time any of its properties are changed, since they are
            '       read-only except in the constructor.  To allow property change, we will disable the binding and mark that the binding needs to be restarted
            m_RecipeActive = value
            If TypeChanged Then Call PropertyChanged("RecipeActive")
        End Set
    End Property
    Public Property UseTagValueToActivateRecipe As Boolean
        Get
            Return m_UseTagValueToActivateRecipe
        End Get
        Set(value As Boolean)
            ' NOTE: the way this works, we must completely recreate the tagClient EVERY time any of its properties are changed, since they are
            '       read-only except in the constructor.  To allow property change, we will disable the binding and mark that the binding needs to be restarted
            m_UseTagValueToActivateRecipe = value
            Call PropertyChanged("UseTagValueToActivateRecipe")
        End Set
    End Property
    Public Property TagForActivateRecipe As String
        Get
            Return m_TagForActivateRecipe
        End Get
        Set(value As String)
            ' NOTE: the way this works, we must completely recreate the tagClient EVERY time any of its properties are changed, since they are
            '       read-only except in the constructor.  To allow property change, we will disable the binding and mark that the binding needs to be restarted
            m_TagForActivateRecipe = value
            Call PropertyChanged("TagForActivateRecipe")
        End Set
    End Property

    ''' <summary>
    ''' While the recipe is inactive, every logged missing-tag error is retracted with a "resolved"
    ''' entry and the log set is emptied. An active recipe is checked at most once every 30 seconds.
    ''' </summary>
    Private Sub CheckMissingReferencedTags()
        Dim refs As List(Of String), existing As HashSet(Of String), missing As HashSet(Of String)
        Try
            If m_RecipeActive = False Then
                For Each ref In m_MissingTagsLogged.ToArray()
                    Call LogSystemError(0, False, "Recipe", m_Name, "Missing Tag: " & ref, 20, "Tag reference resolved.", False, False, "")
                Next
                m_MissingTagsLogged.Clear()
                Exit Sub
            End If
            ' The timestamp is updated before the work starts, so an exception later still makes
            ' the next attempt wait 30 seconds. The empty Catch ends the check without a log
            ' entry.
            If DateTime.UtcNow < m_LastMissingTagCheck.AddSeconds(30) Then Exit Sub
            m_LastMissingTagCheck = DateTime.UtcNow
            refs = New List(Of String)()
            Call AddFieldTags(m_DBFieldsArray, refs)
            For Each t In GetActiveTagReferences()
                ' Entries labelled "activate-recipe tag" are skipped, so that tag is never
                ' reported missing here. Entries with fewer than two elements are skipped too.
                If t Is Nothing OrElse t.Length < 2 OrElse t(0) = "activate-recipe tag" Then Continue For
                If Not String.IsNullOrEmpty(t(1)) AndAlso Not refs.Contains(t(1)) Then refs.Add(t(1))
            Next
            existing = BuildExistingTagSet()
            missing = New HashSet(Of String)()
            For Each r In refs
                ' The index suffix is stripped first, so "Tank.Level[3]" is looked up as
                ' "Tank.Level".
                If Not TagRefResolvesLocal(NormalizeTagRefLocal(r), existing) Then missing.Add(r)
            Next
            For Each ref In missing
                ' HashSet.Add returns False for a tag already logged, so each missing tag produces
                ' one error until it resolves.
                If m_MissingTagsLogged.Add(ref) Then
                    Call LogSystemError(0, True, "Recipe", m_Name, "Missing Tag: " & ref, 20, "Recipe references tag """ & ref & """ which is not in the configuration.", False, False, "")
                End If
            Next
            ' Iterating a snapshot via ToArray lets entries be removed from the set inside the
            ' loop without breaking the enumeration.
            For Each ref In m_MissingTagsLogged.ToArray()
                If Not missing.Contains(ref) Then
                    Call LogSystemError(0, False, "Recipe", m_Name, "Missing Tag: " & ref, 20, "Tag reference resolved.", False, False, "")
                    m_MissingTagsLogged.Remove(ref)
                End If
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Adds each full tag key plus every dotted prefix of it. For "Pump.Speed.Value", i is 4 and
    ''' then 10, adding "Pump" and "Pump.Speed"; the next IndexOf returns -1 and ends the loop. The
    ''' comparison is ordinal, so it is case-sensitive.
    ''' </summary>
    Private Shared Function BuildExistingTagSet() As HashSet(Of String)
        Dim [set] As HashSet(Of String), i As Integer
        [set] = New HashSet(Of String)(StringComparer.Ordinal)
        ' m_Tags is shared, so the keys are read under its lock to get a consistent snapshot.
        SyncLock m_Tags
            For Each k In m_Tags.Keys
                [set].Add(k)
                i = k.IndexOf("."c)
                While i > 0
                    [set].Add(k.Substring(0, i))
                    i = k.IndexOf("."c, i + 1)
                End While
            Next
        End SyncLock
        Return [set]
    End Function

    ''' <summary>
    ''' Cuts the reference at its first '['. A '[' at index 0 leaves the string unchanged, and null
    ''' or empty input gives "".
    ''' </summary>
    Private Shared Function NormalizeTagRefLocal(ByVal r As String) As String
        Dim i As Integer
        If String.IsNullOrEmpty(r) Then Return ""
        i = r.IndexOf("["c)
        Return If(i > 0, r.Substring(0, i), r)
    End Function

    Private Shared Function TagRefResolvesLocal(ByVal baseRef As String, ByVal existing As HashSet(Of String)) As Boolean
        Dim i As Integer
        ' Empty references count as resolved. References starting with "\\" or
        ' "RemoteSCADAHosting" are accepted without any lookup.
        If String.IsNullOrEmpty(baseRef) Then Return True
        If baseRef.StartsWith("\\") OrElse baseRef.StartsWith("RemoteSCADAHosting") Then Return True
        If existing.Contains(baseRef) Then Return True
        ' A reference also resolves when its last dotted segment is dropped and the rest exists.
        ' "Pump.Speed.X" passes if any tag key is "Pump.Speed" or starts with "Pump.Speed.".
        i = baseRef.LastIndexOf("."c)
        If i > 0 AndAlso existing.Contains(baseRef.Substring(0, i)) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Appends non-empty tags in field order and skips duplicates with List.Contains. Null arrays,
    ''' null fields and null tag lists are ignored.
    ''' </summary>
    Private Shared Sub AddFieldTags(ByVal arr() As ClassDBField, ByVal refs As List(Of String))
        If arr Is Nothing Then Exit Sub
        For Each f In arr
            If f Is Nothing OrElse f.Tags Is Nothing Then Continue For
            For Each t In f.Tags
                If Not String.IsNullOrEmpty(t) AndAlso Not refs.Contains(t) Then refs.Add(t)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Status checks run in a fixed priority: inactive, then activation-tag problems, then an
    ''' active system error, then "ready". The missing-tag check runs first as a side effect, and
    ''' any outer exception returns "na".
    ''' </summary>
    Friend Function GetUIStatus() As String
        Try
            CheckMissingReferencedTags()
            If m_RecipeActive = False Then Return "inactive"
            If m_UseTagValueToActivateRecipe = True Then
                If String.IsNullOrEmpty(m_TagForActivateRecipe) Then Return "misconfigured"
                Try
                    ' The read result must have at least three elements, with values at index 1
                    ' and integer qualities at index 2. Only quality 0 is accepted; anything else
                    ' is reported as "misconfigured".
                    Dim arr() As Object = SyncReadTags("YOUR_MASTER_SERVICE_KEY", "", New String() {m_TagForActivateRecipe}, False, True)
                    If arr Is Nothing OrElse arr.Length < 3 Then Return "misconfigured"
                    Dim vals() As Object = CType(arr(1), Object()), qual() As Integer = CType(arr(2), Integer())
                    If vals Is Nothing OrElse qual Is Nothing OrElse vals.Length < 1 OrElse qual.Length < 1 OrElse qual(0) <> 0 Then Return "misconfigured"
                    ' The activation value goes through CBool, so Nothing or False means
                    ' "inactive". A value CBool cannot convert throws and is reported as
                    ' "misconfigured" by the inner Catch.
                    If vals(0) Is Nothing OrElse Not CBool(vals(0)) Then Return "inactive"
                Catch
                    Return "misconfigured"
                End Try
            End If
            If HasActiveSystemError("Recipe", m_Name) Then Return "error"
            Return "ready"
        Catch
            Return "na"
        End Try
    End Function

    ''' <summary>
    ''' Returns whatever string array the tester produces; only the port is chosen here, by
    ''' provider.
    ''' </summary>
    Friend Function TestConnection() As String()
        Dim port As Integer
        port = ResolveRecipePort()
        Return DBConnectionTester.TestConnection(m_DBProvider, m_DBServerName, m_DatabaseName, port, m_DBUserName, m_DBPassword, m_UseWinNTAuthentication, m_TrustServerCertificate, m_ConnectTimeout)
    End Function

    ''' <summary>
    ''' Both SQL Server provider kinds share m_SQLServerPort. Any provider not listed gets 0.
    ''' </summary>
    Private Function ResolveRecipePort() As Integer
        Select Case m_DBProvider
            Case DBProviderTypes.SQLServerDesktop_MDSE, DBProviderTypes.SQLServer : Return m_SQLServerPort
            Case DBProviderTypes.Oracle : Return m_OraclePort
            Case DBProviderTypes.mySQL : Return m_mySQLPort
            Case DBProviderTypes.MariaDB : Return m_MariaDBPort
            Case DBProviderTypes.PostgreSQL : Return m_PostgreSQLPort
            Case DBProviderTypes.Redshift : Return m_RedshiftPort
            Case Else : Return 0
        End Select
    End Function

    ''' <summary>
    ''' Only string-like, boolean, datetime and guid types get their own kind; every other data type
    ''' falls through to "numeric".
    ''' </summary>
    Private Shared Function RecipeFieldKind(ByVal t As ClassOASProperties.DataTypeDBTypes) As String
        Select Case t
            Case ClassOASProperties.DataTypeDBTypes.StringData, ClassOASProperties.DataTypeDBTypes.NChar, ClassOASProperties.DataTypeDBTypes.Varchar, ClassOASProperties.DataTypeDBTypes.NVarchar
                Return "text"
            Case ClassOASProperties.DataTypeDBTypes.BooleanData
                Return "bool"
            Case ClassOASProperties.DataTypeDBTypes.DateTimeData
                Return "datetime"
            Case ClassOASProperties.DataTypeDBTypes.Guid
                Return "guid"
            Case Else
                Return "numeric"
        End Select
    End Function

    ''' <summary>
    ''' Classifies the procedure's reported type name by case-insensitive substring: "nvarchar(50)"
    ''' gives "text", "int" gives "nontext", and null or empty gives "", which VerifyTable reads as
    ''' unknown and skips.
    ''' </summary>
    Private Shared Function RecipeDbTypeKind(ByVal dbTypeName As String) As String
        Dim d As String
        d = If(dbTypeName, "").ToLowerInvariant()
        If d = "" Then Return ""
        If d.Contains("char") OrElse d.Contains("text") OrElse d.Contains("clob") OrElse d.Contains("string") Then Return "text"
        Return "nontext"
    End Function

    ''' <summary>
    ''' Verification runs only in stored-procedure mode, where m_TableName holds the procedure name.
    ''' The result is an anonymous object whose status is ok, warning, error or unsupported, with a
    ''' message; some results also carry tableExists and missing.
    ''' </summary>
    Friend Function VerifyTable() As Object
        Dim missing As List(Of String), incompatible As List(Of String), port As Integer,
            dbType As String, existsResult As Object, procParams As List(Of String()), byName As Dictionary(Of String, String),
            kindStr As String, pk As String
        Dim genericParams As List(Of String), genericTypes As Dictionary(Of String, String), addParamField As Action(Of ClassDBField)
        Try
            If m_UseStoredProcedure = False Then
                Return New With {.status = "unsupported", .message = "Verification is only available for recipes that use a stored procedure. Use Test Connection to confirm the database is reachable."}
            End If
            Select Case m_DBProvider
                Case DBProviderTypes.SQLServerDesktop_MDSE, DBProviderTypes.SQLServer, DBProviderTypes.Oracle, DBProviderTypes.mySQL, DBProviderTypes.PostgreSQL, DBProviderTypes.MariaDB, DBProviderTypes.Redshift
                    ' supported
                Case Else
                    Return New With {.status = "unsupported", .message = "Stored-procedure verification isn't available for " & m_DBProvider.ToString() & "."}
            End Select
            If String.IsNullOrWhiteSpace(m_TableName) Then Return New With {.status = "error", .message = "No stored procedure name is set (the Table field holds the procedure name in stored-procedure mode)."}
            genericParams = New List(Of String)
            genericTypes = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            ' Names are de-duplicated case-insensitively. Because SP input parameters are added
            ' before DB fields, a name present in both keeps the SP input's kind.
            addParamField = Sub(f As ClassDBField)
                                If Not String.IsNullOrEmpty(f.DBFieldName) AndAlso Not genericTypes.ContainsKey(f.DBFieldName) Then
                                    genericParams.Add(f.DBFieldName) : genericTypes(f.DBFieldName) = RecipeFieldKind(f.DataType)
                                End If
                            End Sub
            If m_SPInputParametersArray IsNot Nothing Then
                For Each f In m_SPInputParametersArray : addParamField(f) : Next
            End If
            If m_DBFieldsArray IsNot Nothing Then
                For Each f In m_DBFieldsArray : addParamField(f) : Next
            End If
            port = ResolveRecipePort()
            existsResult = DBConnectionTester.ProcedureExists(m_DBProvider, m_DBServerName, m_DatabaseName, port, m_DBUserName, m_DBPassword, m_UseWinNTAuthentication, m_TrustServerCertificate, m_ConnectTimeout, m_TableName)
            ' Only an explicit Boolean False stops here; any other result falls through to the
            ' parameter read.
            If TypeOf existsResult Is Boolean AndAlso CBool(existsResult) = False Then
                Return New With {.status = "error", .tableExists = False, .message = "Stored procedure """ & m_TableName & """ was not found in the database. Check the name — the Table field holds the procedure name in stored-procedure mode."}
            End If
            Try
                procParams = DBConnectionTester.ReadProcedureParameters(m_DBProvider, m_DBServerName, m_DatabaseName, port, m_DBUserName, m_DBPassword, m_UseWinNTAuthentication, m_TrustServerCertificate, m_ConnectTimeout, m_TableName)
            Catch ex As Exception
                Return New With {.status = "error", .message = "Couldn't read the procedure's parameters: " & ex.Message}
            End Try
            ' An empty parameter list is reported as a warning, not an error, since the procedure
            ' was not reported missing.
            If procParams Is Nothing OrElse procParams.Count = 0 Then
                Return New With {.status = "warning", .message = "Stored procedure """ & m_TableName & """ exists, but its parameters couldn't be read on this provider to compare. Test Connection confirms reachability."}
            End If
            byName = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each p In procParams
                ' p(0) is the parameter name and p(1) its type name. When a name repeats, the
                ' first entry wins.
                If p.Length > 0 AndAlso Not byName.ContainsKey(p(0)) Then byName(p(0)) = If(p.Length > 1, p(1), "")
            Next
            missing = New List(Of String) : incompatible = New List(Of String)
            For Each n In genericParams
                If Not byName.ContainsKey(n) Then
                    missing.Add(n)
                Else
                    pk = genericTypes(n) : dbType = byName(n) : kindStr = RecipeDbTypeKind(dbType)
                    ' Only a text versus non-text mismatch is flagged. A "numeric" field against
                    ' "int" or "decimal" passes, while a "numeric" field against "varchar(20)" is
                    ' listed. A "bool" field against "bit" also passes.
                    If kindStr <> "" AndAlso ((pk = "text") <> (kindStr = "text")) Then
                        incompatible.Add(n & " (recipe uses " & pk & ", procedure parameter is " & dbType & ")")
                    End If
                End If
            Next
            ' Missing parameters take priority, so type mismatches are reported only when every
            ' name is present.
            If missing.Count > 0 Then
                Return New With {.status = "error", .tableExists = True, .missing = missing.ToArray(), .message = "Stored procedure """ & m_TableName & """ is missing " & missing.Count.ToString() & " parameter(s) this recipe uses: " & String.Join(", ", missing) & "."}
            ElseIf incompatible.Count > 0 Then
                Return New With {.status = "warning", .tableExists = True, .message = "Stored procedure """ & m_TableName & """ has all " & genericParams.Count.ToString() & " parameter(s), but " & incompatible.Count.ToString() & " look type-incompatible: " & String.Join("; ", incompatible) & "."}
            Else
                Return New With {.status = "ok", .tableExists = True, .message = "Stored procedure """ & m_TableName & """ exists and all " & genericParams.Count.ToString() & " parameter(s) this recipe uses are present."}
            End If
        Catch ex As Exception
            Return New With {.status = "error", .message = "Error verifying the stored procedure: " & ex.Message}
        End Try
    End Function

    ''' <summary>
    ''' Each entry is a {label, tag} pair, and CheckMissingReferencedTags uses the label to skip the
    ''' activation tag. A null tag name becomes "", and DB field tags are not included here. Any
    ''' exception returns the pairs gathered so far.
    ''' </summary>
    Friend Function GetActiveTagReferences() As List(Of String())
        Dim refs As List(Of String())
        refs = New List(Of String())()
        Try
            If m_ExecutionType = ExecutionTypes.EventDriven Then refs.Add(New String() {"Execute (trigger) tag", If(m_TagForExecute, "")})
            If m_UseTagValueToActivateRecipe Then refs.Add(New String() {"activate-recipe tag", If(m_TagForActivateRecipe, "")})
            If m_UseTagValueForDBServerName Then refs.Add(New String() {"database server-name tag", If(m_TagForDBServerName, "")})
            If m_UseTagValueForDatabaseName Then refs.Add(New String() {"database-name tag", If(m_TagForDatabaseName, "")})
            If m_UseTagValueForTableName Then refs.Add(New String() {"table-name tag", If(m_TagForTableName, "")})
            If m_UseTagValueForQueryString Then refs.Add(New String() {"query-string tag", If(m_TagForQueryString, "")})
            ' Stored-procedure input tags are listed only when the recipe is in stored-procedure
            ' mode, one entry per non-empty tag.
            If m_UseStoredProcedure AndAlso m_SPInputParametersArray IsNot Nothing Then
                For Each f In m_SPInputParametersArray
                    If f IsNot Nothing AndAlso f.Tags IsNot Nothing Then
                        For Each t In f.Tags
                            If Not String.IsNullOrEmpty(t) Then refs.Add(New String() {"stored-procedure input tag", t})
                        Next
                    End If
                Next
            End If
        Catch
        End Try
        Return refs
    End Function

End Class
