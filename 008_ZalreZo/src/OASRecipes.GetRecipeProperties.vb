' Reads recipe group properties and single recipe parameter values, and returns each result as an
' Object array whose first element is "Success" or "Error". The Secure entry points check the
' caller's credentials against named permissions before handing off to the local workers, which
' build the reply. A property request returns either the default recipe configuration, one group's
' values, or every group's values. A single parameter read runs at once when CallDirectly or
' OASRuntime.m_Stopped is set. Otherwise it is queued on the shared m_RecipeConfigQueue and its
' answer is collected under a fresh GUID.
Imports System.Threading
Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports BrateRa
Imports OASLibraries.BrilaRel
Imports P2000

Partial Class OASRecipes
    '*************************************
    '*  Externally Visible Variables
    '*************************************

    Friend Shared Function SecureGetRecipeProperties(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal GroupName As String, ByVal Version As Integer, ByVal CallDirectly As Boolean, ByVal ConvertPropertiesVersion As Integer, ByVal ReturnAllGroups As Boolean) As Object()

        ' Holds two slots, status then message, for the failure paths; on success the worker's own
        ' array is returned instead.
        Dim ReturnVals(1) As Object

        Try

            Dim ErrInfo As String = ""

            '****************************************
            '* Ensure Valid Get Recipe Names Access
            '****************************************
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetRecipeNames", ErrInfo, False) Then
                ' Access needs both the "GetRecipeNames" and the "GetRecipeParameter" permissions;
                ' the failing check's ErrInfo is appended after a blank line.
                ReturnVals(0) = "Error"
                ReturnVals(1) = "Invalid Security Access for Obtaining Recipe Group Names" & vbCrLf & vbCrLf & ErrInfo
                Return ReturnVals
            End If

            '****************************************
            '* Ensure Valid Get Recipe Access
            '****************************************
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetRecipeParameter", ErrInfo, False) Then
                ReturnVals(0) = "Error"
                ReturnVals(1) = "Invalid Security Access for Obtaining Recipe Parameters" & vbCrLf & vbCrLf & ErrInfo
                Return ReturnVals
            End If

            ' Past both checks, the worker's reply is passed back unchanged, including its own
            ' error pairs.
            Return localGetRecipeProperties(GroupName, Version, ConvertPropertiesVersion, ReturnAllGroups)

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureGetRecipeProperties: Main Exception: " & ex.Message)
            ReturnVals(0) = "Error"
            ReturnVals(1) = "Error obtaining recipe groups"
        End Try

        Return ReturnVals

    End Function

    Private Shared Function localGetRecipeProperties(ByVal Name As String, ByVal Version As Integer, ByVal ConvertPropertiesVersion As Integer, ByVal ReturnAllGroups As Boolean) As Object()

        Dim ReturnVals(1) As Object

        Try

            ' The reserved name "return_defaults" skips group lookup and reports the built-in
            ' default configuration instead.
            If Name = "return_defaults" Then
                Dim TmpProps As New ClassOASProperties
                Dim RecipeConfig As List(Of ClassProperty) = TmpProps.GetDefaultRecipesConfig()
                Dim PropNamesAndVals() As Object = TmpProps.ConvertPropertiesToNamesAndValues(RecipeConfig, False)
                ' ConvertPropertiesToNamesAndValues hands back a pair, with the names at index 0
                ' and the values at index 1.
                Dim PropNames() As String = PropNamesAndVals(0)
                Dim PropValues() As Object = PropNamesAndVals(1)
                ReturnVals = New Object(2) {}
                ReturnVals(0) = "Success"
                ReturnVals(1) = PropNames
                ' Index 2 wraps the values in their own {"Success", values} pair rather than
                ' holding them bare.
                ReturnVals(2) = New Object(1) {"Success", PropValues}
                Return ReturnVals
            Else
                If ReturnAllGroups Then
                    'Return All Groups
                    Dim AllGroups() As String = Recipes.GetRecipeNames()
                    ' Sized to the group count, so 3 groups give slots 0 to 2; with no groups the
                    ' upper bound is -1, and VB then creates an empty array, so the loop never
                    ' runs.
                    Dim TmpVals(AllGroups.GetLength(0) - 1) As Object
                    For NameIndex As Integer = 0 To AllGroups.GetLength(0) - 1
                        Dim TmpName As String = AllGroups(NameIndex)
                        ' Each slot holds one group's result, in the same order as GetRecipeNames
                        ' returned the names.
                        TmpVals(NameIndex) = localGetRecipe_Parameter_Values(TmpName, Version, True, ConvertPropertiesVersion, False)
                    Next
                    ReturnVals = New Object(2) {}
                    ReturnVals(0) = "Success"
                    ' Index 1 carries the parameter type strings once, shared by every group's
                    ' result at index 2.
                    ReturnVals(1) = GetRecipe_ParameterType_Strings()
                    ReturnVals(2) = TmpVals
                    Return ReturnVals
                Else
                    'Single Group
                    'Detemine if the Group exists
                    If Recipes.GetRecipe(Name) Is Nothing Then
                        ReturnVals(0) = "Error"
                        ReturnVals(1) = "Group Does Not Exist"
                        Return ReturnVals
                    Else
                        ReturnVals = New Object(2) {}
                        ReturnVals(0) = "Success"
                        ReturnVals(1) = GetRecipe_ParameterType_Strings()
                        ReturnVals(2) = localGetRecipe_Parameter_Values(Name, Version, True, ConvertPropertiesVersion, False)
                        Return ReturnVals
                    End If
                End If
            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localGetRecipeProperties: Main Exception: " & ex.Message)
            ' Resets to two slots, because the array may already have been replaced by the
            ' three-element success form before the exception.
            ReturnVals = New Object(1) {}
            ReturnVals(0) = "Error"
            ReturnVals(1) = "Error obtaining Recipe Properties"
        End Try

        Return ReturnVals

    End Function

    Friend Shared Function SecureGetRecipe_Parameter_Value(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ParameterType As String, ByVal RecipeName As String, ByVal CallDirectly As Boolean) As Object()

        ' Array covariance lets this String array be returned as Object(); the success path
        ' returns the worker's Object array instead.
        Dim ReturnVals(1) As String

        Try

            Dim ErrInfo As String = ""

            '****************************************
            '* Ensure Valid Get Recipe Access
            '****************************************
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetRecipeParameter", ErrInfo, False) Then
                ReturnVals(0) = "Error"
                ReturnVals(1) = "Invalid Security Access for Obtaining Recipe Parameter" & vbCrLf & vbCrLf & ErrInfo
                Return ReturnVals
            End If

            Return localGetRecipe_Parameter_Value(ParameterType, RecipeName, CallDirectly)

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureGetRecipe_Parameter_Value: Main Exception: " & ex.Message)
            ReturnVals(0) = "Error"
            ReturnVals(1) = "Error Obtaining Recipe Parameter"
        End Try

        Return ReturnVals

    End Function

    Private Shared Function localGetRecipe_Parameter_Value(ParameterType As String, RecipeName As String, CallDirectly As Boolean) As Object()

        Dim ReturnVals(1) As Object

        Try

            ' A direct call, or a stopped runtime, reads the value on this thread and does not
            ' queue it.
            If CallDirectly Or OASRuntime.m_Stopped Then
                Return localGetRecipe_Parameter_ValueProcess(ParameterType, RecipeName)
            Else
                Dim MyVals(1) As Object
                MyVals(0) = ParameterType
                MyVals(1) = RecipeName
                ' The GUID ties the queued request to its own reply when several callers are
                ' waiting at once.
                Dim ID As String = Guid.NewGuid.ToString()
                ' The queue is shared with other callers and with whatever dequeues it, so
                ' enqueueing is done under its lock.
                SyncLock m_RecipeConfigQueue
                    m_RecipeConfigQueue.Enqueue(New ClassNameAndObject("localGetRecipe_Parameter_Value", MyVals, ID))
                End SyncLock

                ' Polls every 50 ms and leaves only once the worker has posted an entry under this
                ' ID. Removing the entry once read keeps answered requests from piling up in the
                ' response dictionary.
                Dim ResponseVals As ClassNameAndObject = TakeRecipeConfigResponse(ID)
                ' If the posted Value is not an Object array, the cast throws and the Catch below
                ' turns it into the generic error pair.
                Return CType(ResponseVals.Value, Object())
            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localGetRecipe_Parameter_Value: Main Exception: " & ex.Message)
            ReturnVals(0) = "Error"
            ReturnVals(1) = "Error obtaining recipe parameter value"
        End Try

        ' Reached only after an exception, since every branch of the Try returns on its own.
        Return ReturnVals

    End Function

End Class
