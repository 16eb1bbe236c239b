' Recipe configuration requests enter through the Secure* functions. These check the caller's
' rights with FENREVELUsers.ValidUserID, unless a master override flag is set, and then pass the
' request to a matching local* function. Each local* function either runs its *Process worker on
' the calling thread or puts a ClassNameAndObject on m_RecipeConfigQueue and takes the reply for
' that request from TakeRecipeConfigResponse. The ClassNameAndObject holds the function's own
' name, its arguments and a new GUID request ID. A shared timer calls ProcessRecipeMaster every
' 100 ms. Most replies are string arrays whose element 0 is "Success" or "Error", with a message
' or data after it.
Imports System.Collections.Concurrent
Imports System.Threading

Partial Class OASRecipes
    Inherits Object

    ''' <summary>
    ''' Shared recipe collection that every *Process worker and the test and verify functions read
    ''' or change. If it is Nothing when they run, the exception ends in their catch blocks and they
    ''' return a generic error reply.
    ''' </summary>
    Friend Shared Recipes As ClassRecipes
    Friend Shared m_RecipeConfigurationFilePath As String = ""
    Friend Shared m_LoadDefaultRecipeConfiguration As Boolean
    Friend Shared m_LastUsedRecipeConfigurationFilePath As String
    Friend Shared m_ProcessRecipeShouldBeRunning As Boolean
    Friend Shared m_LastProcessRecipeCount As Integer
    Friend Shared m_ProcessRecipeCount As Integer

    Private Shared m_InProcessRecipeMaster As Boolean = False
    ''' <summary>
    ''' Built when the shared fields are initialized, so it starts with the class. Its callback,
    ''' ProcessRecipeMaster, first runs after 100 ms and then every 100 ms on a thread-pool thread,
    ''' with Nothing as its state argument.
    ''' </summary>
    Private Shared ProcessRecipeTimer As System.Threading.Timer = New System.Threading.Timer(AddressOf ProcessRecipeMaster, Nothing, 100, 100)

    Private Shared m_RecipeDataReturnedQueue As ConcurrentQueue(Of Object) = New ConcurrentQueue(Of Object)
    ''' <summary>
    ''' Pending configuration requests from the local* functions. Each entry names the requesting
    ''' function, holds its argument (or an Object array of arguments), and carries a GUID request
    ''' ID that pairs it with its reply.
    ''' </summary>
    Private Shared m_RecipeConfigQueue As ConcurrentQueue(Of Object) = New ConcurrentQueue(Of Object)
    Private Shared m_RecipeConfigResponses As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Parameter names by fixed position, filled by SetParameterStrings. The field stays Nothing
    ''' until that method has run.
    ''' </summary>
    Friend Shared RecipeParameterTypesArray() As String

    ''' <summary>
    ''' ReDim to 70 gives 71 slots, 0 through 70, and each one is assigned below. Adding a parameter
    ''' therefore means raising this upper bound as well as adding its line, and positions must not
    ''' shift: index 21 is QueryString only while the entries before it stay put.
    ''' </summary>
    Friend Shared Sub SetParameterStrings()
        ReDim RecipeParameterTypesArray(70)
        RecipeParameterTypesArray(0) = "ReturnSuccess"
        RecipeParameterTypesArray(1) = "Name"
        RecipeParameterTypesArray(2) = "DBFields"
        RecipeParameterTypesArray(3) = "RecipeType"
        RecipeParameterTypesArray(4) = "RecipeActive"
        RecipeParameterTypesArray(5) = "UseTagValueToActivateRecipe"
        RecipeParameterTypesArray(6) = "TagForActivateRecipe"
        RecipeParameterTypesArray(7) = "TagForExecute"

        RecipeParameterTypesArray(8) = "DBProvider"
        RecipeParameterTypesArray(9) = "DBServerName"
        RecipeParameterTypesArray(10) = "DatabaseName"
        RecipeParameterTypesArray(11) = "TableName"
        RecipeParameterTypesArray(12) = "UseWinNTAuthentication"
        RecipeParameterTypesArray(13) = "DBUserName"
        RecipeParameterTypesArray(14) = "DBPassword"
        RecipeParameterTypesArray(15) = "UseTagValueForDBServerName"
        RecipeParameterTypesArray(16) = "TagForDBServerName"
        RecipeParameterTypesArray(17) = "UseTagValueForDatabaseName"
        RecipeParameterTypesArray(18) = "TagForDatabaseName"
        RecipeParameterTypesArray(19) = "UseTagValueForTableName"
        RecipeParameterTypesArray(20) = "TagForTableName"
        RecipeParameterTypesArray(21) = "QueryString"
        RecipeParameterTypesArray(22) = "UseTagValueForQueryString"
        RecipeParameterTypesArray(23) = "TagForQueryString"
        RecipeParameterTypesArray(24) = "TagNameField"
        RecipeParameterTypesArray(25) = "TagValueField"
        RecipeParameterTypesArray(26) = "ExecutionType"
        RecipeParameterTypesArray(27) = "ExecutionRate"
        RecipeParameterTypesArray(28) = "TimeOfDayToExecute"
        RecipeParameterTypesArray(29) = "UseTagValueForConfirmation"
        RecipeParameterTypesArray(30) = "TagForConfirmation"
        RecipeParameterTypesArray(31) = "Timeout"
        RecipeParameterTypesArray(32) = "OEMCode"
        RecipeParameterTypesArray(33) = "UseTagValueForErrors"
        RecipeParameterTypesArray(34) = "TagForErrors"
        RecipeParameterTypesArray(35) = "FloatDeadband"
        RecipeParameterTypesArray(36) = "WriteAlwaysWithNoCheck"

        RecipeParameterTypesArray(37) = "KeepDBConnectionOpen"
        RecipeParameterTypesArray(38) = "MongoDBPort"
        RecipeParameterTypesArray(39) = "CassandraPort"
        RecipeParameterTypesArray(40) = "PostgreSQLPort"
        RecipeParameterTypesArray(41) = "SQLServerPort"
        RecipeParameterTypesArray(42) = "OraclePort"
        RecipeParameterTypesArray(43) = "mySQLPort"
        RecipeParameterTypesArray(44) = "MariaDBPort"
        RecipeParameterTypesArray(45) = "InfluxDBPort"
        RecipeParameterTypesArray(46) = "ConnectTimeout"
        RecipeParameterTypesArray(47) = "UseStoredProcedure"
        RecipeParameterTypesArray(48) = "SPInputParameters"
        RecipeParameterTypesArray(49) = "OracleUseTNSNamesFile"
        RecipeParameterTypesArray(50) = "OracleTNSNamesFolder"
        RecipeParameterTypesArray(51) = "Url"
        RecipeParameterTypesArray(52) = "SecretKey"
        RecipeParameterTypesArray(53) = "AmazonRegion"
        RecipeParameterTypesArray(54) = "Cluster"
        RecipeParameterTypesArray(55) = "AccessKey"
        RecipeParameterTypesArray(56) = "RedshiftPort"
        RecipeParameterTypesArray(57) = "SkipNullDBValues"
        RecipeParameterTypesArray(58) = "AllowDeleteWithoutOrderBy"
        RecipeParameterTypesArray(59) = "MongoDBSrv"

        'SSL/TLS Certificate-based Settings
        RecipeParameterTypesArray(60) = "EnableSSL"
        RecipeParameterTypesArray(61) = "SSLCertificate"
        RecipeParameterTypesArray(62) = "SSLKey"
        RecipeParameterTypesArray(63) = "MySQLSSLMode"
        RecipeParameterTypesArray(64) = "TrustServerCertificate"
        RecipeParameterTypesArray(65) = "CommandTimeout"

        RecipeParameterTypesArray(66) = "InfluxDBVersion"
        RecipeParameterTypesArray(67) = "InfluxDBUrl"
        RecipeParameterTypesArray(68) = "InfluxDBBucket"
        RecipeParameterTypesArray(69) = "InfluxDBOrg"
        RecipeParameterTypesArray(70) = "InfluxDBToken"
    End Sub

    ''' <summary>
    ''' Needs the GetRecipeNames right. A refusal returns "Error" with the reason from ValidUserID
    ''' appended after two line breaks. Any exception is logged when error logging is on and becomes
    ''' a generic Error pair.
    ''' </summary>
    Friend Shared Function SecureGetRecipeNames(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String,
                                                ByVal CallDirectly As Boolean) As String()
        Dim ErrComm(1) As String
        Try
            Dim errorMessage As String = ""
            If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetRecipeNames", errorMessage, False) Then
                ErrComm(0) = "Error"
                ErrComm(1) = "Invalid Security Access for Obtaining Recipe Names" & _
                            vbCrLf & vbCrLf & errorMessage
                SecureGetRecipeNames = ErrComm
                Exit Function
            End If
            SecureGetRecipeNames = localGetRecipeNames(CallDirectly)
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: SecureGetRecipeNames: Main Exception: " & ex.Message)
            ErrComm(0) = "Error"
            ErrComm(1) = "Error Obtaining Recipe Names"
            SecureGetRecipeNames = ErrComm
        End Try
    End Function

    Private Shared Function localGetRecipeNames(ByVal CallDirectly As Boolean) As String()
        Dim ErrComm(1) As String
        Try
            ' The worker runs inline when the caller asks for it or when FENREVELRuntime reports
            ' stopped; otherwise the request goes through the configuration queue with no
            ' argument.
            If CallDirectly Or FENREVELRuntime.m_Stopped Then
                localGetRecipeNames = localGetRecipeNamesProcess()
            Else
                'Set up queue entry to be processed when possible 
                'Wait for response
                Dim RequestID As String
                RequestID = System.Guid.NewGuid.ToString
                ' SyncLock on the queue object serializes the enqueues made by these functions, on
                ' top of ConcurrentQueue's own support for concurrent Enqueue calls.
                SyncLock m_RecipeConfigQueue
                    m_RecipeConfigQueue.Enqueue(New ClassNameAndObject("localGetRecipeNames", Nothing, RequestID))
                End SyncLock

                ' The reply is paired with this request by RequestID, and its Value holds the
                ' worker's result array.
                Dim ValueValue As ClassNameAndObject = TakeRecipeConfigResponse(RequestID)
                ' Value is an Object, so this assignment converts it to String() at run time; a
                ' reply that is not a string array throws and ends in the catch below.
                localGetRecipeNames = ValueValue.Value
            End If
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localGetRecipeNames: Main Exception: " & ex.Message)
            localGetRecipeNames = New String() {"Error", "Error obtaining recipe names"}
        End Try
    End Function

    ''' <summary>
    ''' Builds the reply from Recipes.GetRecipeNames, with the status in slot 0 and the names after
    ''' it.
    ''' </summary>
    Private Shared Function localGetRecipeNamesProcess() As String()
        Dim ErrComm(1) As String
        Try
            Dim errorMessage As String
            Dim RecipeNames() As String
            RecipeNames = New String() {}

            RecipeNames = Recipes.GetRecipeNames()

            ' Nothing from GetRecipeNames is reported as an error, while an empty array counts as
            ' success with no names.
            If RecipeNames Is Nothing Then
                ErrComm(0) = "Error"
                ErrComm(1) = "Could not return Recipe Names"
                localGetRecipeNamesProcess = ErrComm
                Exit Function
            End If

            ' ReDim to the name count leaves one extra slot for the status. Names {"A","B"} give
            ' {"Success","A","B"}, and an empty list gives just {"Success"}.
            ReDim ErrComm(RecipeNames.GetLength(0))

            ErrComm(0) = "Success"
            If RecipeNames.GetLength(0) > 0 Then
                ' CopyTo starts at index 1 so the status in slot 0 is kept.
                RecipeNames.CopyTo(ErrComm, 1)
            End If

            localGetRecipeNamesProcess = ErrComm
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localGetRecipeNames: Main Exception: " & ex.Message)
            ReDim ErrComm(1)
            ErrComm(0) = "Error"
            ErrComm(1) = "Error obtaining recipe names"
            localGetRecipeNamesProcess = ErrComm
        End Try
    End Function

    ''' <summary>
    ''' Returns the shared array itself, not a copy. It is Nothing until SetParameterStrings has
    ''' run, and any change a caller makes to an element is seen by every other caller.
    ''' </summary>
    Friend Shared Function GetRecipe_ParameterType_Strings() As String()
        Return RecipeParameterTypesArray
    End Function

    ''' <summary>
    ''' When localMasterOverride is True, the AddRecipe rights check is skipped and SecUserName and
    ''' SecPasswordEncrypted are not used at all.
    ''' </summary>
    Friend Shared Function SecureAddRecipe(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String,
                                            ByVal RecipeName As String,
                                            ByVal CallDirectly As Boolean,
                                            ByVal localMasterOverride As Boolean) As String()
        Dim ErrComm(1) As String
        Try
            Dim errorMessage As String = ""
            If localMasterOverride = False Then
                If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddRecipe", errorMessage, False) Then
                    ErrComm(0) = "Error"
                    ErrComm(1) = "Invalid Security Access for Adding Recipe" & _
                                vbCrLf & vbCrLf & errorMessage
                    SecureAddRecipe = ErrComm
                    Exit Function
                End If
            End If
            ' CallDirectly and the name pass on unchanged; the blank-name check happens in
            ' localAddRecipe.
            SecureAddRecipe = localAddRecipe(RecipeName, CallDirectly)
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: SecureAddRecipe: Main Exception: " & ex.Message)
            ErrComm(0) = "Error"
            ErrComm(1) = "Error Adding Recipe"
            SecureAddRecipe = ErrComm
        End Try
    End Function

    Private Shared Function localAddRecipe(ByVal RecipeName As String, ByVal CallDirectly As Boolean) As String()
        Dim ErrComm(1) As String
        Try
            ' A blank name is rejected before anything is queued. In Visual Basic a Nothing string
            ' also equals "", so a missing name is rejected here too.
            If RecipeName = "" Then
                ErrComm(0) = "Error"
                ErrComm(1) = "Cannot Add Recipe, Report Name is Blank"
                localAddRecipe = ErrComm
                Exit Function
            End If

            ' Same inline-or-queue choice as localGetRecipeNames, here with the recipe name as the
            ' queued argument.
            If CallDirectly Or FENREVELRuntime.m_Stopped Then
                localAddRecipe = localAddRecipeProcess(RecipeName)
            Else
                'Set up queue entry to be processed when possible 
                'Wait for response
                Dim RequestID As String
                RequestID = System.Guid.NewGuid.ToString
                SyncLock m_RecipeConfigQueue
                    m_RecipeConfigQueue.Enqueue(New ClassNameAndObject("localAddRecipe", RecipeName, RequestID))
                End SyncLock

                Dim ValueValue As ClassNameAndObject = TakeRecipeConfigResponse(RequestID)
                localAddRecipe = ValueValue.Value
            End If
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localAddRecipe: Main Exception: " & ex.Message)
            ReDim ErrComm(1)
            ErrComm(0) = "Error"
            ErrComm(1) = "Error adding recipe"
            localAddRecipe = ErrComm
        End Try
    End Function

    ''' <summary>
    ''' Wraps the name in a new ClassRecipe and lets Recipes.AddRecipe decide. True gives a
    ''' one-element {"Success"} reply, and False gives the two-element Error pair.
    ''' </summary>
    Private Shared Function localAddRecipeProcess(ByVal RecipeName As String) As String()
        Dim ErrComm(1) As String
        Try
            Dim NewRecipe As ClassRecipe
            NewRecipe = New ClassRecipe(RecipeName)
            If Recipes.AddRecipe(NewRecipe) Then
                ' ReDim without Preserve replaces the two-slot array, so the success reply has
                ' exactly one element.
                ReDim ErrComm(0)
                ErrComm(0) = "Success"
                localAddRecipeProcess = ErrComm
            Else
                ErrComm(0) = "Error"
                ErrComm(1) = "Cannot Add Recipe"
                localAddRecipeProcess = ErrComm
            End If
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localAddRecipe: Main Exception: " & ex.Message)
            ReDim ErrComm(1)
            ErrComm(0) = "Error"
            ErrComm(1) = "Error adding recipe"
            localAddRecipeProcess = ErrComm
        End Try
    End Function

    ''' <summary>
    ''' Runs on the calling thread, with no queueing and no CallDirectly choice, and requires the
    ''' GetRecipeParameter right. Its replies use lowercase "error" where the other functions use
    ''' "Error". On success the array comes straight from the recipe's TestConnection.
    ''' </summary>
    Friend Shared Function SecureTestDBConnection(ByVal SecUserName As String,
                                                  ByVal SecPasswordEncrypted As String,
                                                  ByVal RecipeName As String) As String()

        Dim ErrComm(1) As String
        Try
            Dim ErrorMessage As String = ""
            If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetRecipeParameter", ErrorMessage, False) Then
                ErrComm(0) = "error"
                ErrComm(1) = "Invalid Security Access for Testing the Recipe Connection" & _
                            vbCrLf & vbCrLf & ErrorMessage
                Return ErrComm
            End If

            If RecipeName = "" Then
                ErrComm(0) = "error"
                ErrComm(1) = "No recipe specified."
                Return ErrComm
            End If

            Dim TestRecipe As ClassRecipe = Nothing
            ' A lookup that throws is treated the same as one that returns Nothing. Both give the
            ' not-found reply, which asks the user to save the recipe first.
            Try
                TestRecipe = Recipes.GetRecipe(RecipeName)
            Catch
                TestRecipe = Nothing
            End Try

            If TestRecipe Is Nothing Then
                ErrComm(0) = "error"
                ErrComm(1) = "Recipe " & Chr(34) & RecipeName & Chr(34) & " was not found. Save the recipe before testing its connection."
                Return ErrComm
            End If

            Return TestRecipe.TestConnection()

        Catch ex As Exception
            ErrComm(0) = "error"
            ErrComm(1) = "Error testing the database connection: " & ex.Message
            Return ErrComm
        End Try
    End Function

    ''' <summary>
    ''' Uses the same GetRecipeParameter right and lookup rule as SecureTestDBConnection, but
    ''' returns an Object. Every failure path gives an anonymous object with status and message
    ''' properties, and success gives whatever VerifyTable returns.
    ''' </summary>
    Friend Shared Function SecureVerifyRecipeTable(ByVal SecUserName As String,
                                                   ByVal SecPasswordEncrypted As String,
                                                   ByVal RecipeName As String) As Object

        Try
            Dim ErrorMessage As String = ""
            If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetRecipeParameter", ErrorMessage, False) Then
                Return New With {.status = "error",
                    .message = "Invalid Security Access for Verifying the Recipe" &
                    vbCrLf & vbCrLf & ErrorMessage}
            End If

            If RecipeName = "" Then
                Return New With {.status = "error",
                    .message = "No recipe specified."}
            End If

            Dim TestRecipe As ClassRecipe = Nothing
            Try
                TestRecipe = Recipes.GetRecipe(RecipeName)
            Catch
                TestRecipe = Nothing
            End Try

            If TestRecipe Is Nothing Then
                Return New With {.status = "error",
                    .message = "Recipe " & Chr(34) & RecipeName & Chr(34) &
                    " was not found. Save the recipe before verifying it."}
            End If

            ' VerifyTable's result is passed back as is, so its shape is decided by ClassRecipe.
            Return TestRecipe.VerifyTable()

        Catch ex As Exception
            Return New With {.status = "error",
                .message = "Error verifying the recipe: " & ex.Message}
        End Try
    End Function

    'Delete Recipe
    Friend Shared Function SecureRemoveRecipe(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String,
                                            ByVal RecipeName As String,
                                            ByVal CallDirectly As Boolean) As String()
        ' Deletion needs the DeleteRecipe right and has no master override, unlike adding. The
        ' name check and the inline-or-queue choice happen in localRemoveRecipe.
        Dim ErrComm(1) As String
        Try
            Dim errorMessage As String = ""
            If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "DeleteRecipe", errorMessage, False) Then
                ErrComm(0) = "Error"
                ErrComm(1) = "Invalid Security Access for Deleting Recipe" & _
                            vbCrLf & vbCrLf & errorMessage
                SecureRemoveRecipe = ErrComm
                Exit Function
            End If
            SecureRemoveRecipe = localRemoveRecipe(RecipeName, CallDirectly)
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: SecureRemoveRecipe: Main Exception: " & ex.Message)
            ErrComm(0) = "Error"
            ErrComm(1) = "Error Deleting Recipe"
            SecureRemoveRecipe = ErrComm
        End Try
    End Function

    Private Shared Function localRemoveRecipe(ByVal RecipeName As String, ByVal CallDirectly As Boolean) As String()
        Dim ErrComm(1) As String
        Try
            ' Blank or Nothing names are turned away here, so neither the queue nor the worker
            ' ever sees them.
            If RecipeName = "" Then
                ErrComm(0) = "Error"
                ErrComm(1) = "Cannot Delete Recipe, Recipe Name is Blank"
                localRemoveRecipe = ErrComm
                Exit Function
            End If

            ' Inline when called directly or when the runtime is stopped; otherwise the name is
            ' queued under "localRemoveRecipe".
            If CallDirectly Or FENREVELRuntime.m_Stopped Then
                localRemoveRecipe = localRemoveRecipeProcess(RecipeName)
            Else
                'Set up queue entry to be processed when possible 
                'Wait for response
                Dim RequestID As String
                RequestID = System.Guid.NewGuid.ToString
                SyncLock m_RecipeConfigQueue
                    m_RecipeConfigQueue.Enqueue(New ClassNameAndObject("localRemoveRecipe", RecipeName, RequestID))
                End SyncLock

                Dim ValueValue As ClassNameAndObject = TakeRecipeConfigResponse(RequestID)
                localRemoveRecipe = ValueValue.Value
            End If
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localRemoveRecipe: Main Exception: " & ex.Message)
            ReDim ErrComm(1)
            ErrComm(0) = "Error"
            ErrComm(1) = "Error removing recipe"
            localRemoveRecipe = ErrComm
        End Try
    End Function

    Private Shared Function localRemoveRecipeProcess(ByVal RecipeName As String) As String()
        Dim ErrComm(1) As String
        Try
            ' The outcome rests on the Boolean from Recipes.RemoveRecipe: True gives {"Success"},
            ' and False gives the Error pair with a fixed message.
            If Recipes.RemoveRecipe(RecipeName) Then
                ReDim ErrComm(0)
                ErrComm(0) = "Success"
                localRemoveRecipeProcess = ErrComm
            Else
                ErrComm(0) = "Error"
                ErrComm(1) = "Cannot Delete Recipe"
                localRemoveRecipeProcess = ErrComm
            End If
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localRemoveRecipe: Main Exception: " & ex.Message)
            ReDim ErrComm(1)
            ErrComm(0) = "Error"
            ErrComm(1) = "Error removing recipe"
            localRemoveRecipeProcess = ErrComm
        End Try
    End Function

    ''' <summary>
    ''' Checks the DeleteRecipe right once for the whole list, then passes the array and
    ''' CallDirectly to localRemoveRecipes.
    ''' </summary>
    Friend Shared Function SecureRemoveRecipes(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String,
                                            ByVal RecipeNames() As String,
                                            ByVal CallDirectly As Boolean) As String()
        Dim ErrComm(1) As String
        Try
            Dim errorMessage As String = ""
            If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "DeleteRecipe", errorMessage, False) Then
                ErrComm(0) = "Error"
                ErrComm(1) = "Invalid Security Access for Deleting Recipes" & _
                            vbCrLf & vbCrLf & errorMessage
                SecureRemoveRecipes = ErrComm
                Exit Function
            End If
            SecureRemoveRecipes = localRemoveRecipes(RecipeNames, CallDirectly)
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: SecureRemoveRecipes: Main Exception: " & ex.Message)
            ErrComm(0) = "Error"
            ErrComm(1) = "Error Deleting Recipes"
            SecureRemoveRecipes = ErrComm
        End Try
    End Function

    Private Shared Function localRemoveRecipes(ByVal RecipeNames() As String, ByVal CallDirectly As Boolean) As String()
        Dim ErrComm(1) As String
        Try
            ' An empty array is rejected here. A Nothing array makes GetLength throw, which the
            ' catch turns into the generic removal error.
            If RecipeNames.GetLength(0) < 1 Then
                ErrComm(0) = "Error"
                ErrComm(1) = "Cannot Delete Recipes, Recipe Names are not specified"
                localRemoveRecipes = ErrComm
                Exit Function
            End If

            If CallDirectly Or FENREVELRuntime.m_Stopped Then
                localRemoveRecipes = localRemoveRecipesProcess(RecipeNames)
            Else
                'Set up queue entry to be processed when possible 
                'Wait for response
                Dim RequestID As String
                RequestID = System.Guid.NewGuid.ToString
                SyncLock m_RecipeConfigQueue
                    ' The whole name array goes on the queue as one entry, so the batch is handled
                    ' by a single worker call.
                    m_RecipeConfigQueue.Enqueue(New ClassNameAndObject("localRemoveRecipes", RecipeNames, RequestID))
                End SyncLock

                Dim ValueValue As ClassNameAndObject = TakeRecipeConfigResponse(RequestID)
                localRemoveRecipes = ValueValue.Value
            End If
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localRemoveRecipes: Main Exception: " & ex.Message)
            ReDim ErrComm(1)
            ErrComm(0) = "Error"
            ErrComm(1) = "Error removing recipes"
            localRemoveRecipes = ErrComm
        End Try
    End Function

    ''' <summary>
    ''' Removes each name in order and reports one overall result, without saying which names
    ''' failed.
    ''' </summary>
    Private Shared Function localRemoveRecipesProcess(ByVal RecipeNames() As String) As String()
        Dim ErrComm(1) As String
        Try
            Dim Success As Boolean = True
            Dim RecipeName As String
            ' Every name is tried even after one fails, so a partial delete is possible. For
            ' {"A","B"} where only B cannot be removed, A is gone yet the reply is the Error pair.
            For I = 0 To RecipeNames.GetLength(0) - 1
                RecipeName = RecipeNames(I)
                If Recipes.RemoveRecipe(RecipeName) = False Then
                    Success = False
                End If
            Next
            If Success Then
                ReDim ErrComm(0)
                ErrComm(0) = "Success"
                localRemoveRecipesProcess = ErrComm
            Else
                ErrComm(0) = "Error"
                ErrComm(1) = "Could not delete one or more of the Recipes"
                localRemoveRecipesProcess = ErrComm
            End If
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localRemoveRecipes: Main Exception: " & ex.Message)
            ReDim ErrComm(1)
            ErrComm(0) = "Error"
            ErrComm(1) = "Error removing recipes"
            localRemoveRecipesProcess = ErrComm
        End Try
    End Function

    'This is specific to a specific version of a recipe
    'If a version (greater than or equal to zero) is specified,
    'then all the parameter values are written to the specified version
    Friend Shared Function SecureSetRecipe_Parameter_Values(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String,
                                                            ByVal ParameterTypes() As String,
                                                            ByVal Values() As Object,
                                                            ByVal RecipeName As String,
                                                            ByVal Version As Integer,
                                                            ByVal CallDirectly As Boolean,
                                                            ByVal localMasterOverride As Boolean) As String()
        ' When localMasterOverride is True, the SetRecipeParameter rights check is skipped.
        ' Version reaches the worker unchanged.
        Dim ErrComm(1) As String
        Try
            Dim errorMessage As String = ""
            If localMasterOverride = False Then
                If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetRecipeParameter", errorMessage, False) Then
                    ErrComm(0) = "Error"
                    ErrComm(1) = "Invalid Security Access for Setting Recipe Parameter" & _
                                vbCrLf & vbCrLf & errorMessage
                    SecureSetRecipe_Parameter_Values = ErrComm
                    Exit Function
                End If
            End If
            SecureSetRecipe_Parameter_Values = localSetRecipe_Parameter_Values(ParameterTypes, Values, RecipeName, Version, CallDirectly)
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: SecureSetRecipe_Parameter_Values: Main Exception: " & ex.Message)
            ErrComm(0) = "Error"
            ErrComm(1) = "Error Setting Recipe Parameter"
            SecureSetRecipe_Parameter_Values = ErrComm
        End Try
    End Function

    Private Shared Function localSetRecipe_Parameter_Values(ByVal ParameterTypes() As String, ByVal Values() As Object,
                                                            ByVal RecipeName As String, ByVal Version As Integer,
                                                            ByVal CallDirectly As Boolean) As String()
        Dim ErrComm() As String
        Try
            ' Runs inline under the same CallDirectly-or-stopped rule as the other local
            ' functions.
            If CallDirectly Or FENREVELRuntime.m_Stopped Then
                localSetRecipe_Parameter_Values = localSetRecipe_Parameter_ValuesProcess(ParameterTypes, Values, RecipeName, Version)
            Else
                'Set up queue entry to be processed when possible 
                'Wait for response
                Dim RequestID As String
                ' The four arguments travel as one Object array in fixed order: 0 ParameterTypes,
                ' 1 Values, 2 RecipeName, 3 Version (boxed as an Integer).
                Dim Parameters() As Object
                ReDim Parameters(3)
                Parameters(0) = ParameterTypes
                Parameters(1) = Values
                Parameters(2) = RecipeName
                Parameters(3) = Version
                RequestID = System.Guid.NewGuid.ToString
                SyncLock m_RecipeConfigQueue
                    m_RecipeConfigQueue.Enqueue(New ClassNameAndObject("localSetRecipe_Parameter_Values", Parameters, RequestID))
                End SyncLock
                Dim ValueValue As ClassNameAndObject = TakeRecipeConfigResponse(RequestID)
                localSetRecipe_Parameter_Values = ValueValue.Value
            End If
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localSetRecipe_Parameter_Values: Main Exception: " & ex.Message)
            ' New String() builds the two-element error reply directly, since ErrComm was declared
            ' without bounds in this function.
            ErrComm = New String() {"Error", "Error setting recipe parameter values"}
            localSetRecipe_Parameter_Values = ErrComm
        End Try
    End Function

    ''' <summary>
    ''' Looks up the recipe once, applies each name/value pair to it through
    ''' SetRecipe_Parameter_Value, renames it in the collection if needed, and reports a single
    ''' overall status.
    ''' </summary>
    Private Shared Function localSetRecipe_Parameter_ValuesProcess(ByVal ParameterTypes() As String, ByVal Values() As Object,
                                                                    ByVal RecipeName As String, ByVal Version As Integer) As String()
        Dim RecipeNameChanged As Boolean
        Dim ErrComm(1) As String

        Try
            Dim TempRecipe As ClassRecipe
            Dim Success As Boolean = True
            ' A lookup that throws and one that returns Nothing both give the same "does not
            ' exist" reply, and nothing is changed.
            Try
                TempRecipe = Recipes.GetRecipe(RecipeName)
            Catch ex As Exception
                ErrComm(0) = "Error"
                ErrComm(1) = "Cannot Set Recipe Parameters, Recipe does not exist"
                localSetRecipe_Parameter_ValuesProcess = ErrComm
                Exit Function
            End Try

            If TempRecipe Is Nothing Then
                ErrComm(0) = "Error"
                ErrComm(1) = "Cannot Set Recipe Parameters, Recipe does not exist"
                localSetRecipe_Parameter_ValuesProcess = ErrComm
                Exit Function
            End If

            Dim ParameterType As String
            ' The loop runs over Values and reads ParameterTypes at the same index. If
            ' ParameterTypes is shorter, the extra items throw and count as failures; extra
            ' ParameterTypes entries are ignored.
            For I = 0 To Values.GetLength(0) - 1
                ' Each pair has its own Try, so one bad value marks the whole call as failed while
                ' later pairs are still applied and earlier ones stay set.
                Try
                    ParameterType = ParameterTypes(I)
                    ' A True return sets the rename flag, and nothing clears it later in the loop,
                    ' whatever the remaining pairs return.
                    If SetRecipe_Parameter_Value(ParameterType, Values(I), TempRecipe, Version) Then
                        RecipeNameChanged = True
                    End If
                Catch ex As Exception
                    Success = False
                End Try
            Next

            ' The collection is re-keyed once, after all pairs, from the name the caller gave to
            ' the recipe's current Name. For example, a recipe looked up as "Mix1" whose Name
            ' became "Mix2" in the loop leads to ChangeRecipeName("Mix1", "Mix2").
            If RecipeNameChanged Then
                Recipes.ChangeRecipeName(RecipeName, TempRecipe.Name)
            End If

            ' Success turns False only when a pair threw; the rename above has already run either
            ' way.
            If Success Then
                ReDim ErrComm(0)
                ErrComm(0) = "Success"
                localSetRecipe_Parameter_ValuesProcess = ErrComm
            Else
                ErrComm(0) = "Error"
                ErrComm(1) = "Could not set one or more of the Recipe Parameters"
                localSetRecipe_Parameter_ValuesProcess = ErrComm
            End If
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localSetRecipe_Parameter_Values: Main Exception: " & ex.Message)
            ErrComm = New String() {"Error", "Error setting recipe parameter values"}
            localSetRecipe_Parameter_ValuesProcess = ErrComm
        End Try
    End Function

    ''' <summary>
    ''' Single-parameter form: it always checks the SetRecipeParameter right, with no master
    ''' override, and then passes everything to localSetRecipe_Parameter_Value.
    ''' </summary>
    Friend Shared Function SecureSetRecipe_Parameter_Value(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String,
                                                            ByVal ParameterType As String,
                                                            ByVal Value As Object,
                                                            ByVal RecipeName As String,
                                                            ByVal Version As Integer,
                                                            ByVal CallDirectly As Boolean) As String()
        Dim ErrComm(1) As String
        Try
            Dim errorMessage As String = ""
            If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetRecipeParameter", errorMessage, False) Then
                ErrComm(0) = "Error"
                ErrComm(1) = "Invalid Security Access for Setting Recipe Parameter" & _
                            vbCrLf & vbCrLf & errorMessage
                SecureSetRecipe_Parameter_Value = ErrComm
                Exit Function
            End If

            ' Any exception from the call below is logged when error logging is on and replaced by
            ' the generic Error pair.
            SecureSetRecipe_Parameter_Value = localSetRecipe_Parameter_Value(ParameterType, Value, RecipeName, Version, CallDirectly)
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: SecureSetRecipe_Parameter_Value: Main Exception: " & ex.Message)
            ErrComm(0) = "Error"
            ErrComm(1) = "Error Setting Recipe Parameter"
            SecureSetRecipe_Parameter_Value = ErrComm
        End Try
    End Function

End Class
