Imports System.Collections.Concurrent

Partial Friend Class OASRecipes


#Region " untested "

    Private Shared Function localSetRecipe_Parameter_Value(ByVal ParameterType As String, ByVal Value As Object, ByVal RecipeName As String, ByVal Version As Integer, ByVal CallDirectly As Boolean) As String()
        Try

            'if called with CallDirectly=True then the caller is already running in its own thread so just call the process command to run it here
            'if not running in its own thread - put it in the command queue for command processing (outside of the calling thread)
            If CallDirectly Or OASRuntime.m_Stopped Then
                Return localSetRecipe_Parameter_ValueProcess(ParameterType, Value, RecipeName, Version)
            Else

                Dim objParameters As Object() = {ParameterType, Value, RecipeName, Version}
                ' The GUID keys the reply in m_RecipeConfigResponses, so concurrent callers each
                ' pick up only their own result.
                Dim strGUID As String = Guid.NewGuid.ToString
                SyncLock m_RecipeConfigQueue
                    m_RecipeConfigQueue.Enqueue(New ClassNameAndObject("localSetRecipe_Parameter_Value", objParameters, strGUID))
                End SyncLock
                ' Polls every 50 ms and leaves only once a reply stored under this GUID appears.
                ' There is no upper bound on the wait. Each reply is read once and then dropped, so
                ' the response dictionary does not keep growing.
                Dim objTemp As ClassNameAndObject = TakeRecipeConfigResponse(strGUID)

                Return CType(objTemp.Value, String())

            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localSetRecipe_Parameter_Value: Main Exception: " & ex.Message)
            Return {"Error", "Error setting recipe parameter value"}
        End Try
    End Function
    Private Shared Function localSetRecipe_Parameter_ValueProcess(ByVal ParameterType As String, ByVal Value As Object, ByVal RecipeName As String, ByVal Version As Integer) As String()

        Dim strResponse(1) As String

        Try

            Dim objRecipe As ClassRecipe
            ' Any exception from the lookup is reported as a missing recipe.
            Try
                objRecipe = Recipes.GetRecipe(RecipeName)
            Catch ex As Exception
                strResponse(0) = "Error"
                strResponse(1) = "Cannot Set Recipe Parameter, Recipe does not exist"
                Return strResponse
            End Try

            ' When this returns True, the collection is re-keyed from the requested name to the
            ' recipe's current Name.
            If SetRecipe_Parameter_Value(ParameterType, Value, objRecipe, Version) Then Recipes.ChangeRecipeName(RecipeName, objRecipe.Name)

            ' Success returns one element and errors return two, so callers check element 0.
            ReDim strResponse(0)
            strResponse(0) = "Success"
            Return strResponse

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localSetRecipe_Parameter_Value: Main Exception: " & ex.Message)
            ReDim strResponse(1)
            strResponse(0) = "Error"
            strResponse(1) = "Error setting recipe parameter value"
            Return strResponse
        End Try
    End Function


#End Region


End Class
