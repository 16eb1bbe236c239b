' Manages security users: it lists, adds, removes, reads and updates users in
' OASSecurity.Securities, and imports and exports them as delimited text. Each public entry point
' first checks the caller's rights through ValidUserID and returns a status array instead of
' throwing: element 0 is "Success" or "Error", followed by either a message or data. Reads and
' writes share the parameter vocabulary set up by SetParameterStrings, so SetParameterStrings must
' run before any method that reads UserParameterTypesArray. Successful add and remove calls save
' the security configuration at once, while SecureSetUser_Parameter_Values leaves saving to its
' caller. The CSV import builds every row on SecureAddUser and SecureSetUser_Parameter_Values, and
' it reads back the column layout that CSVUserHeaderString and SecureGetCSVUserStrings write.
Imports BrateRa

Friend Class OASUsers
    ''' <summary>
    ''' Parameter names in a fixed order. The index of each name is also the slot for its value in
    ''' the flat (Version &lt; 2) result of SecureGetUser_Parameter_Values, and
    ''' localGetUsersProperties returns this array next to that data so that a client can match
    ''' names to values. It stays Nothing until SetParameterStrings runs.
    ''' </summary>
    Friend Shared UserParameterTypesArray() As String

    Friend Shared Sub SetParameterStrings()
        ' Upper bound 9 gives ten slots, 0 through 9. Slot 0 is the status marker, not a settable
        ' user parameter.
        ReDim UserParameterTypesArray(9)
        UserParameterTypesArray(0) = "ReturnSuccess"
        UserParameterTypesArray(1) = "UserName"
        UserParameterTypesArray(2) = "Password"
        UserParameterTypesArray(3) = "SecurityGroup"
        UserParameterTypesArray(4) = "Field1"
        UserParameterTypesArray(5) = "Field2"
        UserParameterTypesArray(6) = "Field3"
        UserParameterTypesArray(7) = "Field4"
        UserParameterTypesArray(8) = "ShowMCPApiKey"
        UserParameterTypesArray(9) = "MCPApiKey"
    End Sub

    ''' <summary>
    ''' Returns "Success" followed by every user name, or a two-element {"Error", message} array. If
    ''' there are three users, the result has four elements.
    ''' </summary>
    Friend Shared Function SecureGetUserNames(SecUserName As String, SecPasswordEncrypted As String) As String()
        Dim ErrorString(1) As String
        Dim SecurityError As String
        Try
            'Validate Security
            SecurityError = ""
            ' The final True makes the permission check apply even when
            ' ModuleCommon.SecurityEnableAll is set, so a real credential match is always required
            ' here.
            If ValidUserID(SecUserName, SecPasswordEncrypted, "GetSecurityUserNames", SecurityError, True) = False Then
                ErrorString(0) = "Error"
                ErrorString(1) = "Invalid Security Access for Obtaining User Names" & ControlChars.CrLf & ControlChars.CrLf & SecurityError
                Return ErrorString
            End If

            'Validate Parameters
            If SecUserName = "" Or SecPasswordEncrypted = "" Then
                ErrorString(0) = "Error"
                ErrorString(1) = "Invalid Security Access for Obtaining User Names"
                Return ErrorString
            End If

            'Main Function Code
            Dim localUserNames() As String = OASSecurity.Securities.GetUserNames
            ' A Nothing list from the store is reported as a retrieval error. It is not treated as
            ' an empty user list.
            If localUserNames Is Nothing Then
                ErrorString(0) = "Error"
                ErrorString(1) = "Error retrieving User Names"
                Return ErrorString
            Else
                Dim ReturnStrings() As String
                ' An upper bound equal to the name count leaves exactly one spare slot at the
                ' front for the status marker.
                ReDim ReturnStrings(localUserNames.GetLength(0))
                ReturnStrings(0) = "Success"
                ' Copying to index 1 moves the names one slot past the "Success" marker written
                ' into slot 0.
                localUserNames.CopyTo(ReturnStrings, 1)
                Return ReturnStrings
            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureGetUserNames: Main Exception: " & ex.Message)
            ErrorString(0) = "Error"
            ErrorString(1) = "Error Obtaining User Names"
            Return ErrorString
        End Try
    End Function

    Friend Shared Function GetUser_ParameterType_Strings() As String()
        Return UserParameterTypesArray
    End Function


    ''' <summary>
    ''' Creates a new user that has only a name and passes the store's own status array back. The
    ''' configuration is saved only when the store reports success.
    ''' </summary>
    Friend Shared Function SecureAddUser(SecUserName As String, SecPasswordEncrypted As String, UserName As String) As String()
        Dim ErrorString(1) As String
        Try
            'Validate Security
            Dim SecurityError As String = ""
            ' The "AddUser" right is checked before the blank-credential test below. A caller
            ' without that right therefore gets the message that carries the security error
            ' detail.
            If ValidUserID(SecUserName, SecPasswordEncrypted, "AddUser", SecurityError, True) = False Then
                ErrorString(0) = "Error"
                ErrorString(1) = "Invalid Security Access for Adding Security User" & ControlChars.CrLf & ControlChars.CrLf & SecurityError
                Return ErrorString
            End If

            'Validate Parameters
            If SecUserName = "" Or SecPasswordEncrypted = "" Then
                ErrorString(0) = "Error"
                ErrorString(1) = "Invalid Security Access for Adding Security User"
                Return ErrorString
            End If
            ' A blank name is rejected here before a ClassUser is ever built.
            If UserName = "" Then
                ErrorString(0) = "Error"
                ErrorString(1) = "User Name is Blank"
                Return ErrorString
            End If

            'Main Function Code
            Dim localUser As New ClassUser(UserName)
            Dim ReturnSuccess() As String = OASSecurity.Securities.AddUser(localUser)
            ' If AddUser returned Nothing, indexing it throws, and the Catch turns that into the
            ' generic error.
            If ReturnSuccess(0) = "Success" Then
                ' The configuration is saved right after each successful add. Callers do not need
                ' to save again for this user.
                OASSecurity.localSaveSecurityConfiguration()
            End If
            Return ReturnSuccess

        Catch ex As Exception
            ErrorString(0) = "Error"
            ErrorString(1) = "Error Adding Security User"
            Return ErrorString
        End Try
    End Function

    ''' <summary>
    ''' Removes a user by name, with the same checks and the same save-on-success pattern as
    ''' SecureAddUser.
    ''' </summary>
    Friend Shared Function SecureRemoveUser(SecUserName As String, SecPasswordEncrypted As String, UserName As String) As String()
        Dim ErrorString(1) As String
        Try
            'Validate Security
            Dim SecurityError As String = ""
            If ValidUserID(SecUserName, SecPasswordEncrypted, "RemoveUser", SecurityError, True) = False Then
                ErrorString(0) = "Error"
                ErrorString(1) = "Invalid Security Access for Removing Security User" & ControlChars.CrLf & ControlChars.CrLf & SecurityError
                Return ErrorString
            End If

            'Validate Parameters
            If SecUserName = "" Or SecPasswordEncrypted = "" Then
                ErrorString(0) = "Error"
                ErrorString(1) = "Invalid Security Access for Removing Security User"
                Return ErrorString
            End If
            If UserName = "" Then
                ErrorString(0) = "Error"
                ErrorString(1) = "User Name is Blank"
                Return ErrorString
            End If

            'Main Function Code
            Dim ReturnSuccess() As String = OASSecurity.Securities.RemoveUser(UserName)
            ' A failed removal is returned as the store reported it, and nothing is saved.
            If ReturnSuccess(0) = "Success" Then
                OASSecurity.localSaveSecurityConfiguration()
            End If
            Return ReturnSuccess
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureRemoveUser: Main Exception: " & ex.Message)
            ErrorString(0) = "Error"
            ErrorString(1) = "Error Removing Security User"
            Return ErrorString
        End Try
    End Function

    ''' <summary>
    ''' Applies ParameterTypes(i) = Values(i) to one user and, when a rename took place, updates the
    ''' store's key. Values.Length sets how many pairs are applied. Success returns a single-element
    ''' {"Success"} array. Failure returns {"Error", last error message}. Parameters that failed do
    ''' not stop the ones after them.
    ''' </summary>
    Friend Shared Function SecureSetUser_Parameter_Values(SecUserName As String, SecPasswordEncrypted As String, ParameterTypes() As String, Values() As Object, UserName As String, Version As Integer) As String()
        Dim ErrorString(1) As String
        Try
            'Validate Security
            Dim SecurityError As String = ""
            If ValidUserID(SecUserName, SecPasswordEncrypted, "SetUserParameter", SecurityError, True) = False Then
                ErrorString(0) = "Error"
                ErrorString(1) = "Invalid Security Access for Setting Security Parameters" & ControlChars.CrLf & ControlChars.CrLf & SecurityError
                Return ErrorString
            End If

            'Validate Parameters
            If SecUserName = "" Or SecPasswordEncrypted = "" Then
                ErrorString(0) = "Error"
                ErrorString(1) = "Invalid Security Access for Setting Security Parameters"
                Return ErrorString
            End If

            'Main Function Code
            Dim ReturnSuccess As Boolean = True 'Assume success unless there is a failure during execution
            Dim ErrorMessage As String = ""
            Dim Index As Integer
            Dim ValueChanged As Boolean
            Dim localUser As ClassUser
            ' A lookup that throws is handled the same way as one that returns Nothing: both
            ' produce the "not found" error.
            Try
                localUser = OASSecurity.Securities.GetUser(UserName)
            Catch ex As Exception
                ErrorString(0) = "Error"
                ErrorString(1) = "Security User " & UserName & " not found."
                Return ErrorString
            End Try
            If localUser Is Nothing Then
                ErrorString(0) = "Error"
                ErrorString(1) = "Security User " & UserName & " not found."
                Return ErrorString
            End If

            ' Each pair runs in its own Try block, so a bad pair only marks the whole call as
            ' failed. If ParameterTypes is shorter than Values, the index error is caught per
            ' item. Only the last error message is kept.
            For Index = 0 To Values.GetLength(0) - 1
                Try
                    Dim idError As String = ""
                    ' True means the user's name changed. False with idError still "Success" means
                    ' the value was set, or deliberately skipped, with no rename.
                    If SetUser_Parameter_Value(ParameterTypes(Index), Values(Index), localUser, Version, idError) Then
                        ValueChanged = True
                    Else
                        ' Only a real validation error or an exception counts as a failure. The
                        ' plain False returned for non-rename fields does not.
                        If idError <> "Success" Then
                            ReturnSuccess = False
                            ErrorMessage = "Error Setting User Parameter, Error: " & idError
                        End If
                    End If
                Catch ex As Exception
                    ReturnSuccess = False
                    ErrorMessage = "Error Setting User Parameter, Exception: " & ex.Message
                End Try
            Next Index
            ' A rename has only changed the ClassUser object so far. This call moves the store's
            ' entry from the old name, still held in UserName, to the new one.
            If ValueChanged Then
                Call OASSecurity.Securities.ChangeUserName(UserName, localUser.UserName)
            End If

            If ReturnSuccess Then
                ' A success result shrinks to a single element, unlike the two-element error form.
                ReDim ErrorString(0)
                ErrorString(0) = "Success"
                Return ErrorString
            Else
                ErrorString(0) = "Error"
                ErrorString(1) = ErrorMessage
                Return ErrorString
            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureSetUser_Parameter_Values: Main Exception: " & ex.Message)
            ErrorString(0) = "Error"
            ErrorString(1) = "Error Setting Security Parameters"
            Return ErrorString
        End Try
    End Function


    ''' <summary>
    ''' Sets one parameter on localUser. It returns True only when the user name changes. idError is
    ''' "Success" on every path except a failed ValidateID check or an exception in the setter
    ''' block.
    ''' </summary>
    Private Shared Function SetUser_Parameter_Value(ParameterType As String, Value As Object, ByRef localUser As ClassUser, Version As Integer, ByRef idError As String) As Boolean
        Try
            idError = "Success"
            ' These two keys appear in read results but cannot be written. Returning False while
            ' idError is still "Success" makes the caller treat them as a silent no-op.
            If ParameterType = "MCPApiKey" OrElse ParameterType = "ShowMCPApiKey" Then Return False
            ' Every parameter goes through OASSecurity.ValidateID, except Password when Version >
            ' 2. A rejected value returns False with the validation message.
            If ParameterType <> "Password" Or Version <= 2 Then
                idError = OASSecurity.ValidateID(Value, ParameterType)
                If idError <> "Success" Then Return False
            End If
            Dim ValueChanged As Boolean = False
            Try
                Select Case ParameterType
                    ' All three spellings are accepted, so the "Name" key produced by
                    ' SecureGetUser_Parameter_Values can be written straight back.
                    Case "Name", "Username", "UserName"
                        ' The comparison runs before the assignment so that the old name can be
                        ' compared with the new value.
                        If CStr(Value) <> localUser.UserName Then ValueChanged = True
                        localUser.UserName = Value
                    Case "Password"
                        Dim Encrypted As Boolean = True
                        ' Version 2 and lower pass the password on as already encrypted. Higher
                        ' versions pass it as plain text.
                        If Version > 2 Then Encrypted = False
                        ' A blank password leaves the stored one as it is.
                        If CStr(Value) = "" Then Exit Select
                        ' The store is addressed by localUser.UserName as it stands now. An
                        ' earlier "UserName" pair in the same batch has already changed the
                        ' object, but not yet the store's key.
                        OASSecurity.Securities.SetPassword(localUser.UserName, Value, Encrypted)
                    Case "SecurityGroup"
                        localUser.SecurityGroup = Value
                    Case "Field1"
                        localUser.Field1 = Value
                    Case "Field2"
                        localUser.Field2 = Value
                    Case "Field3"
                        localUser.Field3 = Value
                    Case "Field4"
                        localUser.Field4 = Value
                    Case Else
                        ' An unknown parameter name leaves the function with its default False
                        ' while idError is "Success", so it is ignored and not reported.
                        Exit Function
                End Select
            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("SetUser_Parameter_Value: ParameterType: " & ParameterType & " Exception: " & ex.Message)
                ' The exception text becomes idError, and the caller places it in its error
                ' message.
                idError = "Exception: " & ex.Message
                Return False
            End Try
            Return ValueChanged
        Catch ex2 As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Requires both the user-list right and the parameter-read right before handing off to
    ''' localGetUsersProperties.
    ''' </summary>
    Friend Shared Function SecureGetUsersProperties(SecUserName As String, SecPasswordEncrypted As String, GroupName As String, ReturnAllGroups As Boolean) As Object()
        Dim ErrorString(1) As Object
        Try
            'Validate Security
            Dim SecurityError As String = ""
            If ValidUserID(SecUserName, SecPasswordEncrypted, "GetSecurityUserNames", SecurityError, True) = False Then
                ErrorString(0) = "Error"
                ErrorString(1) = "Invalid Security Access for Obtaining User Names" & ControlChars.CrLf & ControlChars.CrLf & SecurityError
                Return ErrorString
            End If
            ' The same SecurityError variable is reused. On this second check it holds whatever
            ' CheckIfEnabled leaves in it.
            If ValidUserID(SecUserName, SecPasswordEncrypted, "GetUserParameter", SecurityError, True) = False Then
                ErrorString(0) = "Error"
                ErrorString(1) = "Invalid Security Access for Obtaining User Parameters" & ControlChars.CrLf & ControlChars.CrLf & SecurityError
                Return ErrorString
            End If

            'Main Function Code
            Return localGetUsersProperties(SecUserName, SecPasswordEncrypted, GroupName, ReturnAllGroups)

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureGetUsersProperties: Main Exception: " & ex.Message)
            ErrorString(0) = "Error"
            ErrorString(1) = "Error obtaining users"
            Return ErrorString
        End Try
    End Function

    ''' <summary>
    ''' Name chooses the result: "return_defaults" gives the default property names and values.
    ''' Otherwise ReturnAllGroups gives every user's data, or else the single user called Name. Each
    ''' success result is {"Success", names, data}.
    ''' </summary>
    Private Shared Function localGetUsersProperties(SecUserName As String, SecPasswordEncrypted As String, Name As String, ReturnAllGroups As Boolean) As Object()
        Dim ErrorString(1) As Object
        Try
            ' This sentinel name bypasses the user store completely. It builds the default user
            ' configuration from a fresh ClassOASProperties.
            If Name = "return_defaults" Then
                Dim tempClassOASProperties As New ClassOASProperties
                Dim OASPropertyList As List(Of ClassProperty) = tempClassOASProperties.GetDefaultUsersConfig(1)

                'Make it generic
                Dim ReturnValues() As Object
                Dim ReturnNames() As String
                ' The conversion returns a pair: element 0 holds the names and element 1 holds the
                ' values, which are unpacked into result slots 1 and 2.
                Dim NamesValuesList() As Object = tempClassOASProperties.ConvertPropertiesToNamesAndValues(OASPropertyList, True)
                ReturnNames = NamesValuesList(0)
                ReturnValues = NamesValuesList(1)
                ReDim ErrorString(2)
                ErrorString(0) = "Success"
                ErrorString(1) = ReturnNames
                ErrorString(2) = ReturnValues
                Return ErrorString
            Else

                'Main Function Code
                If ReturnAllGroups Then
                    'Get all users and their parameters
                    Dim tempUsers() As String = OASSecurity.Securities.GetUserNames
                    ' One slot per user. A Nothing name list throws at GetLength and ends in the
                    ' Catch below.
                    Dim ReturnData(tempUsers.GetLength(0) - 1) As Object
                    Dim Index As Integer
                    Dim tempUserName As String
                    For Index = 0 To tempUsers.GetLength(0) - 1
                        tempUserName = tempUsers(Index)
                        ' Version 1 asks for the flat array, which lines up index for index with
                        ' UserParameterTypesArray returned in slot 1. Each nested call checks the
                        ' caller's rights again.
                        ReturnData(Index) = SecureGetUser_Parameter_Values(SecUserName, SecPasswordEncrypted, tempUserName, 1, 1, False)
                    Next Index
                    ReDim ErrorString(2)
                    ErrorString(0) = "Success"
                    ErrorString(1) = UserParameterTypesArray
                    ErrorString(2) = ReturnData
                    Return ErrorString
                Else
                    'Get specific user and its parameters
                    If OASSecurity.Securities.GetUser(Name) Is Nothing Then
                        ErrorString(0) = "Error"
                        ErrorString(1) = "User Does Not Exist"
                        Return ErrorString
                    Else
                        ReDim ErrorString(2)
                        ErrorString(0) = "Success"
                        ErrorString(1) = UserParameterTypesArray
                        ErrorString(2) = SecureGetUser_Parameter_Values(SecUserName, SecPasswordEncrypted, Name, 1, 1, False)
                        Return ErrorString
                    End If
                End If
            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localGetUsersProperties: Main Exception: " & ex.Message)
            ReDim ErrorString(1)
            ErrorString(0) = "Error"
            ErrorString(1) = "Error obtaining User Properties"
            Return ErrorString
        End Try
    End Function

    ''' <summary>
    ''' Reads one user's parameters. Version &lt; 2 returns a flat array in UserParameterTypesArray
    ''' order. Version &gt;= 2 returns {"Success", converted properties}, built from the parallel
    ''' Names and Values lists that are filled next to the flat array.
    ''' </summary>
    Friend Shared Function SecureGetUser_Parameter_Values(SecUserName As String, SecPasswordEncrypted As String, UserName As String, Version As Integer, ConvertPropertiesVersion As Integer, UseProtobuf As Boolean) As Object
        Try
            'Validate Security
            Dim SecurityError As String = ""
            If ValidUserID(SecUserName, SecPasswordEncrypted, "GetUserParameter", SecurityError, True) = False Then
                Return New Object() {"Error", "Invalid Security Access for Getting User Parameters" & ControlChars.CrLf & ControlChars.CrLf & SecurityError}
            End If

            'Main Function Code
            Dim localUser As ClassUser = Nothing
            ' As in the setter, a throwing lookup and a Nothing result both give the same "does
            ' not exist" error, and both are logged.
            Try
                localUser = OASSecurity.Securities.GetUser(UserName)
            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("SecureGetUser_Parameter_Values: Security User does not exist UserName: " & UserName)
                Return New Object() {"Error", "Security User does not exist UserName: " & UserName}
            End Try
            If localUser Is Nothing Then
                If OASLogs.m_LogErrors Then OASLogs.LogError("SecureGetUser_Parameter_Values: Security User does not exist UserName: " & UserName)
                Return New Object() {"Error", "Security User does not exist UserName: " & UserName}
            End If

            ' The flat result has one slot per entry in UserParameterTypesArray, so that array
            ' must already be populated.
            Dim ReturnData(UserParameterTypesArray.GetLength(0) - 1) As Object
            Dim Names As New List(Of String)
            Dim Values As New List(Of Object)

            ReturnData(0) = "Success"

            ReturnData(1) = localUser.UserName
            ' The property list uses "Name", while the flat layout's slot 1 is "UserName".
            ' SetUser_Parameter_Value accepts both spellings.
            Names.Add("Name")
            Values.Add(localUser.UserName)

            ' The password is never returned. It always reads as blank.
            ReturnData(2) = ""
            Names.Add("Password")
            Values.Add("")


            ReturnData(3) = localUser.SecurityGroup
            Names.Add("SecurityGroup")
            Values.Add(localUser.SecurityGroup)

            ReturnData(4) = localUser.Field1
            Names.Add("Field1")
            Values.Add(localUser.Field1)

            ReturnData(5) = localUser.Field2
            Names.Add("Field2")
            Values.Add(localUser.Field2)

            ReturnData(6) = localUser.Field3
            Names.Add("Field3")
            Values.Add(localUser.Field3)

            ReturnData(7) = localUser.Field4
            Names.Add("Field4")
            Values.Add(localUser.Field4)

            ' ShowMCPApiKey is always reported as False. SetUser_Parameter_Value refuses to write
            ' it or MCPApiKey.
            ReturnData(8) = False
            Names.Add("ShowMCPApiKey")
            Values.Add(False)
            ' The key comes from MCPApiKeys, looked up by the user's current name, and not from
            ' ClassUser.
            Dim apiKey As String = MCPApiKeys.GetStableApiKeyForUser(localUser.UserName)
            ReturnData(9) = apiKey
            Names.Add("MCPApiKey")
            Values.Add(apiKey)

            ' Only callers that ask for Version 2 or higher get the generic property form, and
            ' ConvertPropertiesVersion and UseProtobuf only matter on this branch.
            If Version >= 2 Then

                'Make it generic
                Dim localClassOASProperties As New ClassOASProperties
                Dim OASPropertyList As New List(Of ClassProperty)
                For ParamCount As Integer = 0 To Names.Count - 1
                    Dim tempProperty As New ClassProperty
                    tempProperty.PropName = Names.Item(ParamCount)

                    ' SecurityGroup becomes a choice property whose options are the group names,
                    ' so a client can offer a pick list in place of free text.
                    If tempProperty.PropName = "SecurityGroup" Then
                        'Find the available permissions from groups NOT including the user name
                        Dim userList() As String = {}
                        ' Group names are fetched with the caller's credentials. A result whose
                        ' element 0 is not "Success" leaves permList empty, and the property then
                        ' offers no options.
                        userList = OASSecurity.SecureGetSecurityNames(SecUserName, SecPasswordEncrypted, False)

                        Dim permList As New List(Of String)
                        If userList(0) = "Success" Then
                            If userList.Count > 1 Then
                                For Index As Integer = 1 To userList.GetLength(0) - 1
                                    'Add the group if not default
                                    If userList(Index) <> "Default" Then
                                        permList.Add(userList(Index))
                                    End If
                                Next
                            End If
                        End If

                        ' The user's current group becomes the selected value of the delayed enum.
                        ' This replaces the plain property object created above.
                        tempProperty = localClassOASProperties.CreateDelayedEnumProp(tempProperty.PropName, permList.ToArray, Values.Item(ParamCount))
                    Else
                        tempProperty.PropValue = Values.Item(ParamCount)
                    End If
                    OASPropertyList.Add(tempProperty)
                Next
                Dim UserSettings As Object = localClassOASProperties.ConvertPropertiesToArray(OASPropertyList, ConvertPropertiesVersion, UseProtobuf)
                Return New Object() {"Success", UserSettings}
            Else
                ' Old callers, including localGetUsersProperties with Version 1, receive the flat
                ' array with "Success" in slot 0.
                Return ReturnData
            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureGetUser_Parameter_Values: Main Exception: " & ex.Message)
            Return New Object() {"Error", "Error Getting User Parameters"}
        End Try
    End Function

    Friend Shared Function SecureCSVImportUsers(SecUserName As String, SecPasswordEncrypted As String, UserStrings() As String) As String()
        Dim NumColumns As Integer 'Number of columns in the header row
        Dim ConfigErrorString(1) As String

        Dim SecurityError As String = ""
        ' An import can both create users and change them, so the caller must hold both rights.
        If ValidUserID(SecUserName, SecPasswordEncrypted, "AddUser", SecurityError, True) = False Then
            ConfigErrorString(0) = "Error"
            ConfigErrorString(1) = "Invalid Security Access for Adding Security Users" & ControlChars.CrLf & ControlChars.CrLf & SecurityError
            Return ConfigErrorString
        End If
        If ValidUserID(SecUserName, SecPasswordEncrypted, "SetUserParameter", SecurityError, True) = False Then
            ConfigErrorString(0) = "Error"
            ConfigErrorString(1) = "Invalid Security Access for Setting User Parameters" & ControlChars.CrLf & ControlChars.CrLf & SecurityError
            Return ConfigErrorString
        End If

        ' This placeholder is always replaced by the counts message before the method returns.
        Dim ReturnMessage As String = "? Security Users Imported Successfully"
        Dim ReturnErrorRows As String = ""
        Dim HeaderRow As String = "" 'First line of CSV text, holding the column names
        Dim ValueStrings As String 'Line of CSV text
        Dim ParameterStrings() As String 'Array of items for a row
        Dim NumElements As Integer  'Number of characters in the line

        Dim NumAdded As Integer = 0
        Dim NumUpdated As Integer = 0
        Dim ValueCounter As Integer
        Dim RowCount As Integer = 0
        Dim ReturnStrings() As String
        Dim UserName As String
        Dim localUser As ClassUser
        Dim UserUpdated As Boolean

        'Get order of parameters being provided
        Dim UserNameIndex As Integer = -1
        Dim UserPasswordIndex As Integer = -1
        Dim UserSecurityGroupIndex As Integer = -1
        Dim UserField1Index As Integer = -1
        Dim UserField2Index As Integer = -1
        Dim UserField3Index As Integer = -1
        Dim UserField4Index As Integer = -1

        'Create Parameter list for setting user parameters
        Dim ColNumUserName As Integer = -1
        Dim ColNumPassword As Integer = -1
        Dim ColNumSecurityGroup As Integer = -1
        Dim ColNumField1 As Integer = -1
        Dim ColNumField2 As Integer = -1
        Dim ColNumField3 As Integer = -1
        Dim ColNumField4 As Integer = -1
        Dim UserParameters As New List(Of String)
        Dim UserValueObjects() As Object = {}
        Dim ValueCount As Integer = 0

        ' At least two lines are needed, a header and one data row. Otherwise nothing is imported,
        ' and the method reports success with zero counts.
        If UserStrings.GetLength(0) - 1 > 0 Then
            Dim DoubleQuoteInt As Integer
            Dim DoubleQuoteCount As Integer
            Dim ReadText As String
            Dim HasFixedWidthChar As Boolean
            ' Comma is the fallback delimiter, used when the header gives no other sign.
            Dim DelimiterChar As String = ","

            'Loop through the value strings, ensuring they have the same number of columns as the header
            For Each ValueStrings In UserStrings
                ' HeaderRow is empty only before the first line is handled, so the first line is
                ' always taken as the header.
                If HeaderRow = "" Then
                    'First row contains the column names
                    HeaderRow = ValueStrings
                    ' The character right after the text "UserName" is taken as the delimiter.
                    ' With the header "UserName;Password;…" the delimiter becomes ';'. If
                    ' "UserName" ends the line or is missing, it stays ','.
                    Dim UserNameIndexCount As Integer = HeaderRow.IndexOf("UserName")
                    If UserNameIndexCount >= 0 Then
                        If HeaderRow.Length > UserNameIndexCount + 8 Then
                            DelimiterChar = HeaderRow.Substring(UserNameIndexCount + 8, 1)
                        End If
                    End If

                    'Extract parameters from the header row
                    Dim HeaderStrings() As String = ValueStrings.Split(DelimiterChar)
                    ' NumColumns counts every header column, including unrecognised ones such as
                    ' the trailing "Last Column". Every data row must split into exactly this many
                    ' fields.
                    NumColumns = HeaderStrings.GetLength(0)
                    ValueCounter = -1

                    'Get the parameter's order
                    For Each HeaderName As String In HeaderStrings
                        ValueCounter += 1
                        ' Header names are matched after trimming, and they must match exactly the
                        ' spaced labels that CSVUserHeaderString writes, such as "Security Group"
                        ' and "Field 1".
                        Select Case HeaderName.Trim
                            Case "UserName"
                                UserNameIndex = ValueCounter
                            Case "Password"
                                UserPasswordIndex = ValueCounter
                            Case "Security Group"
                                UserSecurityGroupIndex = ValueCounter
                            Case "Field 1"
                                UserField1Index = ValueCounter
                            Case "Field 2"
                                UserField2Index = ValueCounter
                            Case "Field 3"
                                UserField3Index = ValueCounter
                            Case "Field 4"
                                UserField4Index = ValueCounter
                        End Select
                    Next

                    ' Without a UserName column no row could be matched to a user, so the whole
                    ' import stops before any row is read.
                    If UserNameIndex < 0 Then
                        'Error - UserName column not present
                        ConfigErrorString(0) = "Error"
                        ConfigErrorString(1) = "No Security Users were imported.  UserName column is required"
                        Return ConfigErrorString
                    End If

                    'Add UserName Parameter First
                    If UserNameIndex > -1 Then
                        UserParameters.Add("UserName")
                        ' Each ReDim without Preserve only grows the still-empty value array.
                        ' After the last ReDim it has exactly ValueCount slots, matching
                        ' UserParameters.
                        ReDim UserValueObjects(ValueCount)
                        ColNumUserName = ValueCount
                        ValueCount += 1
                    End If
                    If UserPasswordIndex > -1 Then
                        UserParameters.Add("Password")
                        ReDim UserValueObjects(ValueCount)
                        ColNumPassword = ValueCount
                        ValueCount += 1
                    End If
                    If UserSecurityGroupIndex > -1 Then
                        UserParameters.Add("SecurityGroup")
                        ReDim UserValueObjects(ValueCount)
                        ColNumSecurityGroup = ValueCount
                        ValueCount += 1
                    End If
                    If UserField1Index > -1 Then
                        UserParameters.Add("Field1")
                        ReDim UserValueObjects(ValueCount)
                        ColNumField1 = ValueCount
                        ValueCount += 1
                    End If
                    If UserField2Index > -1 Then
                        UserParameters.Add("Field2")
                        ReDim UserValueObjects(ValueCount)
                        ColNumField2 = ValueCount
                        ValueCount += 1
                    End If
                    If UserField3Index > -1 Then
                        UserParameters.Add("Field3")
                        ReDim UserValueObjects(ValueCount)
                        ColNumField3 = ValueCount
                        ValueCount += 1
                    End If
                    If UserField4Index > -1 Then
                        UserParameters.Add("Field4")
                        ReDim UserValueObjects(ValueCount)
                        ColNumField4 = ValueCount
                        ValueCount += 1
                    End If


                Else
                    'Find each column
                    ReDim ParameterStrings(-1)
                    ' Fields are split by scanning characters one at a time so that a quoted field
                    ' may contain the delimiter. Each field is trimmed when it is closed.
                    NumElements = ValueStrings.Length
                    ReadText = ""
                    If NumElements > 0 Then
                        For ValueCounter = 0 To NumElements - 1
                            ' A delimiter outside a quoted scan always closes the current field,
                            ' even an empty one. The field is appended to ParameterStrings by
                            ' growing it one slot.
                            If ValueStrings(ValueCounter) = DelimiterChar Then
                                'Found a delimiter, regardless if when reading text
                                ReDim Preserve ParameterStrings(ParameterStrings.GetLength(0))
                                ParameterStrings(ParameterStrings.GetLength(0) - 1) = ReadText.Trim
                                ReadText = ""

                                ' A quoted field is only entered when at least two characters
                                ' follow the delimiter. The first of them must be a double quote.
                                If ValueCounter + 2 < NumElements Then
                                    If ValueStrings(ValueCounter + 1) = """"c Then
                                        'Text begins with a quote - read it until a matching quote is found
                                        ValueCounter += 2 'Step past the delimiter and the opening double quote
                                        DoubleQuoteCount = 1 'Starting Double quote
                                        HasFixedWidthChar = False
                                        ' Trace for a,"b,c",d: at the first comma "a" is closed.
                                        ' The scan starts at 'b' and appends "b,c". At the next
                                        ' quote, the count is 2 and a comma follows, so "b,c" is
                                        ' closed. ValueCounter is left on that comma, and the
                                        ' outer loop steps past it to 'd'.
                                        For DoubleQuoteInt = ValueCounter To NumElements - 1
                                            If ValueStrings(DoubleQuoteInt) = """"c Then
                                                DoubleQuoteCount += 1
                                                ' A quote in the last position closes the field at
                                                ' the end of the line.
                                                If DoubleQuoteInt = NumElements - 1 Then
                                                    'End of last item with quotes
                                                    ReDim Preserve ParameterStrings(ParameterStrings.GetLength(0))
                                                    ParameterStrings(ParameterStrings.GetLength(0) - 1) = ReadText.Trim
                                                    ReadText = ""
                                                    ValueCounter = DoubleQuoteInt
                                                    Exit For
                                                Else
                                                    'look ahead
                                                    If ValueStrings(DoubleQuoteInt + 1) = DelimiterChar And DoubleQuoteCount Mod 2 = 0 Then
                                                        ReDim Preserve ParameterStrings(ParameterStrings.GetLength(0))
                                                        ParameterStrings(ParameterStrings.GetLength(0) - 1) = ReadText.Trim
                                                        ReadText = ""
                                                        ValueCounter = DoubleQuoteInt + 1
                                                        Exit For
                                                    End If
                                                End If
                                            End If
                                            ' When a quote is directly followed by another, the
                                            ' first one is appended and this flag skips the
                                            ' second. In "x""y" this keeps a single quote in the
                                            ' text, and the extra quote still counts toward the
                                            ' even-count test.
                                            If HasFixedWidthChar Then
                                                HasFixedWidthChar = False
                                            Else
                                                ReadText &= CStr(ValueStrings.Chars(DoubleQuoteInt))
                                                ' This look-ahead can only be reached when
                                                ' DoubleQuoteInt is not the last index, because a
                                                ' quote in the last position has already left the
                                                ' loop above.
                                                If ValueStrings.Chars(DoubleQuoteInt) = """"c AndAlso ValueStrings.Chars(DoubleQuoteInt + 1) = """"c Then
                                                    HasFixedWidthChar = True
                                                End If
                                            End If
                                        Next
                                        ' If no closing quote is found, the scan runs to the end
                                        ' of the line. ValueCounter is then placed there so that
                                        ' the outer loop ends as well.
                                        If DoubleQuoteInt = NumElements - 1 Then
                                            ValueCounter = DoubleQuoteInt 'not finding the matching closing quote means the end of the line
                                        End If
                                    End If
                                End If

                            ElseIf ValueCounter > 0 And ValueCounter < NumElements - 1 Then
                                'ignore a double quote next to a delimiter
                                If Not ((ValueStrings(ValueCounter - 1) = DelimiterChar Or ValueStrings(ValueCounter + 1) = DelimiterChar) And ValueStrings(ValueCounter) = """"c) Then
                                    ' A quote directly next to a delimiter is dropped, as is any
                                    ' quote in the first or last position (next branch), so quotes
                                    ' at field edges are stripped.
                                    ReadText &= ValueStrings(ValueCounter)
                                End If
                            Else
                                If ValueStrings(ValueCounter) <> """"c Then
                                    ReadText &= ValueStrings(ValueCounter)
                                End If
                            End If
                        Next
                        ' The last field is only added when it holds text. A row that ends in an
                        ' empty field therefore comes out one column short, which is why the
                        ' export always ends with a non-empty "Last Column" value.
                        If ReadText.Length > 0 Then
                            ReDim Preserve ParameterStrings(ParameterStrings.GetLength(0))
                            ParameterStrings(ParameterStrings.GetLength(0) - 1) = ReadText.Trim
                            ReadText = ""
                        End If
                    End If

                    ' Rows whose field count differs from the header, including blank lines with
                    ' zero fields, are listed as errors and skipped.
                    Dim RowColumns As Integer = ParameterStrings.GetLength(0)
                    RowCount += 1
                    'Verify the number of columns in the row matches the header row
                    If RowColumns <> NumColumns Then
                        'Columns don't match
                        If ReturnErrorRows = "" Then
                            ReturnErrorRows &= RowCount.ToString
                        Else
                            ReturnErrorRows &= ", " & RowCount.ToString
                        End If
                    Else
                        'Columns match. Import the parameters unless there is a conflict
                        UserName = ParameterStrings(UserNameIndex)
                        localUser = Nothing
                        UserUpdated = False
                        Try
                            ' A lookup that throws is treated as "user not found", which leads to
                            ' an add.
                            localUser = OASSecurity.Securities.GetUser(UserName)
                        Catch ex As Exception
                            localUser = Nothing
                        End Try

                        If localUser Is Nothing Then
                            ' SecureAddUser checks rights again and saves the configuration on
                            ' success.
                            ReturnStrings = SecureAddUser(SecUserName, SecPasswordEncrypted, UserName)
                            If ReturnStrings Is Nothing Then
                                If ReturnErrorRows = "" Then
                                    ReturnErrorRows &= RowCount.ToString
                                Else
                                    ReturnErrorRows &= ", " & RowCount.ToString
                                End If
                            Else
                                If ReturnStrings(0) = "Success" Then
                                    ' The user is fetched again after the add so that the
                                    ' parameter step works on the stored object. UserUpdated marks
                                    ' it as newly added, so it is not also counted as updated.
                                    localUser = OASSecurity.Securities.GetUser(UserName)
                                    If Not localUser Is Nothing Then
                                        NumAdded += 1
                                        UserUpdated = True
                                    End If
                                Else
                                    If ReturnErrorRows = "" Then
                                        ReturnErrorRows &= RowCount.ToString
                                    Else
                                        ReturnErrorRows &= ", " & RowCount.ToString
                                    End If
                                End If
                            End If
                        End If

                        ' This is reached when the add failed or the new user still cannot be
                        ' found. The row may already be listed as an error, so its number can
                        ' appear twice.
                        If localUser Is Nothing Then
                            If ReturnErrorRows = "" Then
                                ReturnErrorRows &= RowCount.ToString
                            Else
                                ReturnErrorRows &= ", " & RowCount.ToString
                            End If
                        Else

                            'Set Values Here
                            If ColNumUserName > -1 Then
                                ' UserValueObjects is shared across rows. Each row overwrites
                                ' every slot that is in use, so no value carries over from a
                                ' previous row.
                                UserValueObjects(ColNumUserName) = ParameterStrings(UserNameIndex)
                            End If
                            If ColNumPassword > -1 Then
                                UserValueObjects(ColNumPassword) = ParameterStrings(UserPasswordIndex)
                            End If
                            If ColNumSecurityGroup > -1 Then
                                UserValueObjects(ColNumSecurityGroup) = ParameterStrings(UserSecurityGroupIndex)
                            End If
                            If ColNumField1 > -1 Then
                                UserValueObjects(ColNumField1) = ParameterStrings(UserField1Index)
                            End If
                            If ColNumField2 > -1 Then
                                UserValueObjects(ColNumField2) = ParameterStrings(UserField2Index)
                            End If
                            If ColNumField3 > -1 Then
                                UserValueObjects(ColNumField3) = ParameterStrings(UserField3Index)
                            End If
                            If ColNumField4 > -1 Then
                                UserValueObjects(ColNumField4) = ParameterStrings(UserField4Index)
                            End If

                            ' The export leaves the password blank: a blank password keeps the stored one.
                            Dim RowParameters As New List(Of String)(UserParameters)
                            ' Copies are made so that removing the password entry for one row
                            ' leaves the shared UserParameters and UserValueObjects unchanged for
                            ' later rows.
                            Dim RowValueObjects As New List(Of Object)(UserValueObjects)
                            ' ColNumPassword is a position in the compact lists, so RemoveAt takes
                            ' out the matching name and value together.
                            If ColNumPassword > -1 AndAlso CStr(UserValueObjects(ColNumPassword)) = "" Then
                                RowParameters.RemoveAt(ColNumPassword)
                                RowValueObjects.RemoveAt(ColNumPassword)
                            End If
                            ' Version 1 means a non-blank password is validated and passed on as
                            ' already encrypted.
                            ReturnStrings = SecureSetUser_Parameter_Values(SecUserName, SecPasswordEncrypted, RowParameters.ToArray, RowValueObjects.ToArray, UserName, 1)
                            If ReturnStrings Is Nothing OrElse ReturnStrings(0) <> "Success" Then
                                If ReturnErrorRows = "" Then
                                    ReturnErrorRows &= RowCount.ToString
                                Else
                                    ReturnErrorRows &= ", " & RowCount.ToString
                                End If
                            ElseIf Not UserUpdated Then
                                ' Only users that existed before the import are counted as
                                ' updated. New users were already counted in NumAdded.
                                NumUpdated += 1
                            End If
                        End If
                    End If
                End If
            Next
        End If

        ' The counts message replaces the placeholder and is returned whether or not any row
        ' failed.
        ReturnMessage = (NumAdded.ToString & " Security Users Added ") & ControlChars.CrLf & NumUpdated.ToString & " Security Users Updated"
        If NumAdded > 0 Or NumUpdated > 0 Then
            ' A single save covers every parameter change made during the import. The individual
            ' SecureSetUser_Parameter_Values calls do not save.
            Call OASSecurity.localSaveSecurityConfiguration()
        End If

        ' Any failing row turns the whole result into "Error", even when other rows were imported.
        ' The counts are still appended.
        If ReturnErrorRows = "" Then
            ConfigErrorString(0) = "Success"
            ConfigErrorString(1) = ReturnMessage
            Return ConfigErrorString
        Else
            ConfigErrorString(0) = "Error"
            ConfigErrorString(1) = "Errors in Rows:" & ReturnErrorRows & ControlChars.CrLf & ReturnMessage
            Return ConfigErrorString
        End If
    End Function


    ''' <summary>
    ''' Builds the export header with ModuleCommon.CSVDelimiter. Its labels are the exact names the
    ''' import recognises, and the import finds the delimiter again as the character after
    ''' "UserName". The trailing "Last Column" keeps a blank "Field 4" from being dropped on import.
    ''' </summary>
    Friend Shared Function CSVUserHeaderString() As String
        Try
            Return "UserName" & ModuleCommon.CSVDelimiter _
                    & "Password" & ModuleCommon.CSVDelimiter _
                    & "Security Group" & ModuleCommon.CSVDelimiter _
                    & "Field 1" & ModuleCommon.CSVDelimiter _
                    & "Field 2" & ModuleCommon.CSVDelimiter _
                    & "Field 3" & ModuleCommon.CSVDelimiter _
                    & "Field 4" & ModuleCommon.CSVDelimiter _
                    & "Last Column"
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: CSVUserHeaderString: Main Exception: " & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Exports one delimited line per user, sorted by user name, after "Success" in slot 0. The
    ''' header line is not included; CSVUserHeaderString supplies it separately. If no user produces
    ''' a line, the result is an error.
    ''' </summary>
    Friend Shared Function SecureGetCSVUserStrings(SecUserName As String, SecPasswordEncrypted As String) As String()
        Try
            'Validate Security
            Dim SecurityError As String = ""
            If ValidUserID(SecUserName, SecPasswordEncrypted, "GetSecurityUserNames", SecurityError, True) = False Then
                Return {"Error", "Invalid Security Access for Obtaining Security User Names" & ControlChars.CrLf & ControlChars.CrLf & SecurityError}
            End If

            If ValidUserID(SecUserName, SecPasswordEncrypted, "GetUserParameter", SecurityError, True) = False Then
                Return {"Error", "Invalid Security Access for Obtaining User Parameters" & ControlChars.CrLf & ControlChars.CrLf & SecurityError}
            End If

            'Main Function Code
            Dim ReturnStrings(0) As String
            ReturnStrings(0) = "Success"
            Dim ReturnCount As Integer = 0
            Dim localUser As ClassUser
            Dim UserItem As String
            Dim Index As Integer

            'Convert dictionary to sorted list, sorted by User Name
            Dim SortedConfigs As SortedList = New SortedList
            ' The users are copied into a SortedList keyed by name, so the export order is sorted
            ' by key whatever order GetUsers yields.
            For Each UserKVP As KeyValuePair(Of String, Object) In OASSecurity.Securities.GetUsers
                SortedConfigs.Add(UserKVP.Key, UserKVP.Value)
            Next
            If SortedConfigs.Count > 0 Then
                For Index = 0 To SortedConfigs.Count - 1
                    localUser = CType(SortedConfigs.GetByIndex(Index), ClassUser)
                    ' Entries whose value is not a ClassUser object produce no line, and so they
                    ' do not count toward ReturnCount.
                    If localUser Is Nothing Then Continue For
                    UserItem = ""
                    UserItem &= ModuleCommon_Status.FullConvertForExcel(localUser.UserName)
                    UserItem &= ModuleCommon.CSVDelimiter
                    ' The password column is always written empty. On import, an empty password
                    ' keeps the stored one.
                    UserItem &= "" 'Password, hidden value
                    UserItem &= ModuleCommon.CSVDelimiter
                    UserItem &= ModuleCommon_Status.FullConvertForExcel(localUser.SecurityGroup)
                    UserItem &= ModuleCommon.CSVDelimiter
                    UserItem &= ModuleCommon_Status.FullConvertForExcel(localUser.Field1)
                    UserItem &= ModuleCommon.CSVDelimiter
                    UserItem &= ModuleCommon_Status.FullConvertForExcel(localUser.Field2)
                    UserItem &= ModuleCommon.CSVDelimiter
                    UserItem &= ModuleCommon_Status.FullConvertForExcel(localUser.Field3)
                    UserItem &= ModuleCommon.CSVDelimiter
                    UserItem &= ModuleCommon_Status.FullConvertForExcel(localUser.Field4)
                    UserItem &= ModuleCommon.CSVDelimiter
                    ' A fixed non-empty last value keeps the column count stable when Field4 is
                    ' blank, as the import's trailing-field rule requires.
                    UserItem &= "Last Column"
                    ' The array grows by one each time. Slot ReturnCount + 1 is used because slot
                    ' 0 holds "Success".
                    ReDim Preserve ReturnStrings(ReturnCount + 1)
                    ReturnStrings(ReturnCount + 1) = UserItem
                    ReturnCount += 1
                Next
            End If
            ' With zero exported lines this returns an error rather than a bare {"Success"}.
            If ReturnCount > 0 Then
                Return ReturnStrings
            Else
                Return {"Error", "Could not obtain Security Users"}
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureGetCSVUserStrings: Main Exception: " & ex.Message)
            Return {"Error", "Error performing CSV Export for Users"}
        End Try
    End Function

    ''' <summary>
    ''' Returns False whenever the store is not Ready or an exception occurs. When
    ''' ModuleCommon.SecurityEnableAll is set, access is granted without any check unless
    ''' notAllowedInDefault is True. Every call in this class passes True, so those calls always
    ''' reach CheckIfEnabled.
    ''' </summary>
    Friend Shared Function ValidUserID(SecUserName As String, SecPasswordEncrypted As String, SecurityOption As String, ByRef errString As String, Optional notAllowedInDefault As Boolean = False) As Boolean
        Try

            If OASSecurity.Securities.Ready = False Then Return False

            ' With notAllowedInDefault True, the empty branch falls through to the credential
            ' check below rather than returning True.
            If ModuleCommon.SecurityEnableAll Then
                If notAllowedInDefault = True Then
                    'Not allowed in default configuration - check for match
                Else
                    Return True
                End If
            End If

            ' errString is passed by reference, so any error text from the store reaches the
            ' caller's message.
            Return OASSecurity.Securities.CheckIfEnabled(SecUserName, SecPasswordEncrypted, SecurityOption, errString, notAllowedInDefault)
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("OASUsers: ValidUserID: Main Exception: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike ValidUserID, this ignores ModuleCommon.SecurityEnableAll. The result is the feature
    ''' flag of the security group that the store resolves for these credentials.
    ''' </summary>
    Friend Shared Function ExplicitFeatureEnabled(SecUserName As String, SecPasswordEncrypted As String, SecurityOption As String) As Boolean
        Try
            If OASSecurity.Securities.Ready = False Then Return False

            Dim SecurityGroup As ClassSecurity = OASSecurity.Securities.GetSecurityGroupForUser(SecUserName, SecPasswordEncrypted, False)
            ' If the store cannot resolve a group for these credentials, the feature counts as
            ' disabled.
            If SecurityGroup Is Nothing Then Return False
            Return SecurityGroup.GetEnableFeature(SecurityOption)
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("OASUsers: ExplicitFeatureEnabled: Main Exception: " & ex.Message)
            Return False
        End Try
    End Function

End Class
