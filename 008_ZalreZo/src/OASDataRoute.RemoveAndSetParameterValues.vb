' Removes data route groups and sets their parameters through a three-step chain. A Secure
' function checks the user's rights with OASUsers.ValidUserID, a local function either runs the
' work on the calling thread or queues it, and a Process function does the work against the shared
' DataRoutes collection. Queued work goes into m_DataRouteConfigQueue as a ClassNameAndObject
' tagged with an operation name and a fresh GUID. The caller then polls m_DataRouteConfigResponses
' every 50 ms until a reply with that GUID appears, removes it and returns its value. The Secure
' and local functions report through string arrays: {"Success"} on success, or {"Error", message}
' on failure, with exceptions logged and turned into such arrays. Setting parameters can also
' create a group when Adding is True, and it keeps DataRoutes in step with the route's current
' name after a change.
Partial Friend Class OASDataRoute

    ''' <summary>
    ''' Converts the source type names to route data types and adds the fields to the given route.
    ''' Failures are logged and rethrown, so the caller can tell that the fields were not added.
    ''' </summary>
    Private Shared Sub AddDataRouteFields(ByVal DestinationTags() As String, ByVal UseSourceTags() As Boolean, ByVal SourceTags() As String, ByVal SourceDataTypes() As String, ByVal SourceValues() As Object, ByVal DelayTimes() As Double, ByRef DataRoute As ClassDataRoute, ByVal CallDirectly As Boolean)
        Try
            ' Builds a parallel array of enum values, one per source type name, so index i of
            ' SourceDataTypesDblArr always matches index i of SourceDataTypes when both are handed
            ' to the route.
            Dim SourceDataTypesDblArr(SourceDataTypes.GetLength(0) - 1) As ClassOASProperties.RouteDataTypes
            For Index As Integer = 0 To SourceDataTypes.GetLength(0) - 1
                ' Names are matched as written, and both the compact and the spaced form of
                ' multi-word names are accepted; for example, "Short Integer" and "ShortInteger"
                ' both map to Short_x_Integer.
                Select Case SourceDataTypes(Index)
                    Case "Double"
                        SourceDataTypesDblArr(Index) = ClassOASProperties.RouteDataTypes.Double_x_Float
                    Case "Single"
                        SourceDataTypesDblArr(Index) = ClassOASProperties.RouteDataTypes.Single_x_Float
                    Case "SByte"
                        SourceDataTypesDblArr(Index) = ClassOASProperties.RouteDataTypes.SByte
                    Case "Byte"
                        SourceDataTypesDblArr(Index) = ClassOASProperties.RouteDataTypes.Byte
                    Case "ShortInteger", "Short Integer"
                        SourceDataTypesDblArr(Index) = ClassOASProperties.RouteDataTypes.Short_x_Integer
                    Case "UnsignedShortInteger", "Unsigned Short Integer"
                        SourceDataTypesDblArr(Index) = ClassOASProperties.RouteDataTypes.Unsigned_x_Short_x_Integer
                    Case "Integer"
                        SourceDataTypesDblArr(Index) = ClassOASProperties.RouteDataTypes.Integer
                    Case "UnsignedInteger", "Unsigned Integer"
                        SourceDataTypesDblArr(Index) = ClassOASProperties.RouteDataTypes.Unsigned_x_Integer
                    Case "LongInteger", "Long Integer"
                        SourceDataTypesDblArr(Index) = ClassOASProperties.RouteDataTypes.Long_x_Integer
                    Case "UnsignedLongInteger", "Unsigned Long Integer"
                        SourceDataTypesDblArr(Index) = ClassOASProperties.RouteDataTypes.Unsigned_x_Long_x_Integer
                    Case "Boolean"
                        SourceDataTypesDblArr(Index) = ClassOASProperties.RouteDataTypes.Boolean
                    Case "String"
                        SourceDataTypesDblArr(Index) = ClassOASProperties.RouteDataTypes.String
                    ' Any unlisted name, such as "Decimal", falls back to Double_x_Float instead
                    ' of failing, so an unknown type name does not stop the fields from being
                    ' added.
                    Case Else
                        SourceDataTypesDblArr(Index) = ClassOASProperties.RouteDataTypes.Double_x_Float
                End Select

            Next
            ' The route receives the converted enum array in place of the source type names; the
            ' other arrays are passed through unchanged and in the same order.
            DataRoute.AddDataRouteFields(DestinationTags, UseSourceTags, SourceTags, SourceDataTypesDblArr, SourceValues, DelayTimes)

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: AddDataRouteFields: Main Exception: " & ex.Message)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Deletes one group after checking the DeleteDataRouteGroup right. On denial it returns
    ''' {"Error", message} with whatever text Secret holds after the check appended after a blank
    ''' line, and the removal is never reached.
    ''' </summary>
    Friend Shared Function SecureRemoveDataRoute(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal Name As String, ByVal CallDirectly As Boolean) As String()
        Dim ReturnString(1) As String
        Try
            Dim Secret As String = ""
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "DeleteDataRouteGroup", Secret, False) Then
                ReturnString(0) = "Error"
                ReturnString(1) = "Invalid Security Access for Deleting Data Route Group" & vbCrLf & vbCrLf & Secret
                Return ReturnString
            Else
                ' The array from localRemoveDataRoute, success or error, is passed back unchanged.
                Return localRemoveDataRoute(Name, CallDirectly)
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureRemoveDataRoute: Main Exception: " & ex.Message)
            ReturnString(0) = "Error"
            ReturnString(1) = "Error Deleting Data Route Group"
            Return ReturnString
        End Try
    End Function

    ''' <summary>
    ''' Chooses where the removal runs after rejecting a blank name. Because VB string equality
    ''' treats Nothing as equal to "", a Nothing name also gets the blank-name error.
    ''' </summary>
    Private Shared Function localRemoveDataRoute(ByVal Name As String, ByVal CallDirectly As Boolean) As String()
        Dim ReturnString(1) As String
        Try
            If Name = "" Then
                ReturnString(0) = "Error"
                ReturnString(1) = "Cannot Delete Data Route Group, Group Name is Blank"
                Return ReturnString
            End If

            ' Runs inline when the caller asks for it or when OASRuntime.m_Stopped is set;
            ' otherwise the request is handed off through m_DataRouteConfigQueue.
            If CallDirectly = True Or OASRuntime.m_Stopped = True Then
                Return localRemoveDataRouteProcess(Name)
            Else
                ' A new GUID identifies this request so its reply can be picked out among other
                ' replies in m_DataRouteConfigResponses.
                Dim UID As String = System.Guid.NewGuid.ToString
                ' The queue is shared between callers, so enqueueing is done under a lock on the
                ' queue object itself.
                SyncLock m_DataRouteConfigQueue
                    m_DataRouteConfigQueue.Enqueue(New ClassNameAndObject("localRemoveDataRoute", Name, UID))
                End SyncLock
                ' Blocks the calling thread, checking every 50 ms, until a reply keyed by this UID
                ' exists. The reply's Value is cast to the same kind of string array that
                ' localRemoveDataRouteProcess returns.
                Do
                    System.Threading.Thread.Sleep(50)
                Loop Until m_DataRouteConfigResponses.ContainsKey(UID)
                Dim ResponseClass As ClassNameAndObject = CType(m_DataRouteConfigResponses.Item(UID), ClassNameAndObject)
                ' The reply is removed once read, so finished requests do not accumulate in the
                ' responses table.
                m_DataRouteConfigResponses.Remove(UID)
                Return CType(ResponseClass.Value, String())
            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localRemoveDataRoute: Main Exception: " & ex.Message)
            ReDim ReturnString(1)
            ReturnString(0) = "Error"
            ReturnString(1) = "Error Removing Data Route Group"
            Return ReturnString
        End Try
    End Function

    ''' <summary>
    ''' Performs the removal on DataRoutes. A True result gives the one-element array {"Success"},
    ''' and False gives {"Error", "Cannot Delete Data Route Group"}.
    ''' </summary>
    Private Shared Function localRemoveDataRouteProcess(ByVal Name As String) As String()
        Dim ReturnString(1) As String
        Try
            If DataRoutes.RemoveDataRoute(Name) = True Then
                ' ReDim shrinks the array to one element, so a caller can tell success by the
                ' array's length as well as by element 0.
                ReDim ReturnString(0)
                ReturnString(0) = "Success"
                Return ReturnString
            Else
                ReturnString(0) = "Error"
                ReturnString(1) = "Cannot Delete Data Route Group"
                Return ReturnString
            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localRemoveDataRoute: Main Exception: " & ex.Message)
            ReDim ReturnString(1)
            ReturnString(0) = "Error"
            ReturnString(1) = "Error Removing Data Route Group"
            Return ReturnString
        End Try
    End Function

    ''' <summary>
    ''' Same flow as SecureRemoveDataRoute but for a list of names, guarded by the same
    ''' DeleteDataRouteGroup right and with plural wording in its messages.
    ''' </summary>
    Friend Shared Function SecureRemoveDataRoutes(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal Names() As String, ByVal CallDirectly As Boolean) As String()
        Dim ReturnString(1) As String
        Try
            Dim Secret As String = ""
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "DeleteDataRouteGroup", Secret, False) Then
                ReturnString(0) = "Error"
                ReturnString(1) = "Invalid Security Access for Deleting Data Route Groups" & vbCrLf & vbCrLf & Secret
                Return ReturnString
            Else
                Return localRemoveDataRoutes(Names, CallDirectly)
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureRemoveDataRoutes: Main Exception: " & ex.Message)
            ReturnString(0) = "Error"
            ReturnString(1) = "Error Deleting Data Route Groups"
            Return ReturnString
        End Try
    End Function

    ''' <summary>
    ''' An empty Names array gives an error array before anything is queued. A Nothing array throws
    ''' inside the Try and comes back as the generic deletion error.
    ''' </summary>
    Private Shared Function localRemoveDataRoutes(ByVal Names() As String, ByVal CallDirectly As Boolean) As String()
        Dim ReturnString(1) As String
        Try
            If Names.GetLength(0) < 1 Then
                ReturnString(0) = "Error"
                ReturnString(1) = "Cannot Delete Data Route Groups, Group Names are not specified"
                Return ReturnString
            End If

            If CallDirectly = True Or OASRuntime.m_Stopped = True Then

                Return localRemoveDataRoutesProcess(Names)

            Else
                Dim UID As String = System.Guid.NewGuid.ToString
                SyncLock m_DataRouteConfigQueue
                    ' The whole Names array travels as the queued object under the operation name
                    ' "localRemoveDataRoutes".
                    m_DataRouteConfigQueue.Enqueue(New ClassNameAndObject("localRemoveDataRoutes", Names, UID))
                End SyncLock
                Do
                    System.Threading.Thread.Sleep(50)
                Loop Until m_DataRouteConfigResponses.ContainsKey(UID)
                Dim ResponseClass As ClassNameAndObject = CType(m_DataRouteConfigResponses.Item(UID), ClassNameAndObject)
                m_DataRouteConfigResponses.Remove(UID)
                Return CType(ResponseClass.Value, String())
            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localRemoveDataRoutes: Main Exception: " & ex.Message)
            ReDim ReturnString(1)
            ReturnString(0) = "Error"
            ReturnString(1) = "Error deleting data route groups"
            Return ReturnString
        End Try
    End Function

    ''' <summary>
    ''' Tries every name even after a failure, so the result says whether all removals succeeded.
    ''' Example: for {"A", "B"} where removing B returns False, A is still removed and the caller
    ''' gets {"Error", "Could not delete one or more of the Data Route Groups"}.
    ''' </summary>
    Private Shared Function localRemoveDataRoutesProcess(ByVal Names() As String) As String()
        Dim ReturnString(1) As String
        Try
            Dim ResponseOK As Boolean = True
            Dim Name As String
            For index As Integer = 0 To Names.GetLength(0) - 1
                Name = Names(index)
                If DataRoutes.RemoveDataRoute(Name) = False Then
                    ResponseOK = False
                End If
            Next
            If ResponseOK = True Then
                ReDim ReturnString(0)
                ReturnString(0) = "Success"
                Return ReturnString
            Else
                ReturnString(0) = "Error"
                ReturnString(1) = "Could not delete one or more of the Data Route Groups"
                Return ReturnString
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localRemoveDataRoutes: Main Exception: " & ex.Message)
            ReDim ReturnString(1)
            ReturnString(0) = "Error"
            ReturnString(1) = "Error deleting data route groups"
            Return ReturnString
        End Try
    End Function

    ''' <summary>
    ''' Checks rights before setting parameters: SetDataRouteParameter always, plus
    ''' AddDataRouteGroup when Adding is True, so creating a group needs both rights. When
    ''' localMasterOverride is True, both checks are skipped and the call goes straight to
    ''' localSetDataRoute_Parameter_Values.
    ''' </summary>
    Friend Shared Function SecureSetDataRoute_Parameter_Values(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ParameterTypes() As String, ByVal Values() As Object, ByVal Name As String, ByVal Version As Integer, ByVal Adding As Boolean, ByVal CallDirectly As Boolean, ByVal localMasterOverride As Boolean) As String()
        Dim ReturnString(1) As String
        Try
            Dim Secret As String = ""
            If localMasterOverride = False Then
                If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetDataRouteParameter", Secret, False) Then
                    ReturnString(0) = "Error"
                    ReturnString(1) = "Invalid Security Access for Setting Data Route Group Parameter" & vbCrLf & vbCrLf & Secret
                    Return ReturnString
                End If
                If Adding = True Then
                    If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddDataRouteGroup", Secret, False) Then
                        ReturnString(0) = "Error"
                        ReturnString(1) = "Invalid Security Access for Adding Data Route Group" & vbCrLf & vbCrLf & Secret
                        Return ReturnString
                    End If
                End If
            End If

            Return localSetDataRoute_Parameter_Values(ParameterTypes, Values, Name, Version, Adding, CallDirectly)

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureSetDataRoute_Parameter_Values: Main Exception: " & ex.Message)
            ReturnString(0) = "Error"
            ReturnString(1) = "Error Setting Data Route Group Parameter"
            Return ReturnString
        End Try
    End Function

    ''' <summary>
    ''' Only the queued path is wrapped in a Try here; the direct path relies on the Try inside
    ''' localSetDataRoute_Parameter_ValuesProcess.
    ''' </summary>
    Private Shared Function localSetDataRoute_Parameter_Values(ByVal ParameterTypes() As String, ByVal Values() As Object, ByVal Name As String, ByVal Version As Integer, ByVal Adding As Boolean, ByVal CallDirectly As Boolean) As String()
        If CallDirectly = True Or OASRuntime.m_Stopped = True Then
            Return localSetDataRoute_Parameter_ValuesProcess(ParameterTypes, Values, Name, Version, Adding)
        Else
            Try
                ' The five arguments are packed in a fixed order (0 ParameterTypes, 1 Values, 2
                ' Name, 3 Version, 4 Adding) under the operation name
                ' "SetDataRoute_Parameter_Values". Whatever unpacks the queue entry must read them
                ' in this order.
                Dim [ParamArray](4) As Object
                [ParamArray](0) = ParameterTypes
                [ParamArray](1) = Values
                [ParamArray](2) = Name
                [ParamArray](3) = Version
                [ParamArray](4) = Adding
                Dim UID As String = System.Guid.NewGuid.ToString
                SyncLock m_DataRouteConfigQueue
                    m_DataRouteConfigQueue.Enqueue(New ClassNameAndObject("SetDataRoute_Parameter_Values", [ParamArray], UID))
                End SyncLock
                Do
                    System.Threading.Thread.Sleep(50)
                Loop Until m_DataRouteConfigResponses.ContainsKey(UID)
                Dim ResponseClass As ClassNameAndObject = CType(m_DataRouteConfigResponses.Item(UID), ClassNameAndObject)
                m_DataRouteConfigResponses.Remove(UID)
                Return CType(ResponseClass.Value, String())
            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localSetDataRoute_Parameter_Values: Main Exception: " & ex.Message)
                Return {"Error", "Error setting data route parameter values"}
            End Try
        End If
    End Function

    ''' <summary>
    ''' Finds or creates the group, applies each parameter in turn, and then keeps the DataRoutes
    ''' entry in step with the route's name.
    ''' </summary>
    Private Shared Function localSetDataRoute_Parameter_ValuesProcess(ByVal ParameterTypes() As String, ByVal Values() As Object, ByVal Name As String, ByVal Version As Integer, ByVal Adding As Boolean) As String()
        Dim Changed As Boolean
        Dim ReturnString(1) As String
        Try
            Dim DataRoute As ClassDataRoute
            Dim ResponseOK As Boolean = True

            ' Any exception from GetDataRoute is treated the same as a Nothing result, meaning the
            ' group is taken as absent.
            Try
                DataRoute = DataRoutes.GetDataRoute(Name)
            Catch ex As Exception
                DataRoute = Nothing
            End Try

            ' Four cases follow. A missing group with Adding creates the group; a missing group
            ' without Adding fails; an existing group with Adding fails as a duplicate; an
            ' existing group without Adding proceeds to the parameters.
            If DataRoute Is Nothing Then
                If Adding = True Then
                    ' A Nothing result and a result whose element 0 is not "Success" are both
                    ' errors. In the second case, element 1 of the add result is prefixed with the
                    ' group name.
                    Dim ReturnValue() As String = localAddDataRoute(Name, True)
                    If ReturnValue Is Nothing Then
                        ReturnString(0) = "Error"
                        ReturnString(1) = "Cannot Add Data Route Group " & Name
                        Return ReturnString
                    Else
                        If Not ReturnValue(0) = "Success" Then
                            ReturnString(0) = "Error"
                            ReturnString(1) = Name & " " & ReturnValue(1)
                            Return ReturnString
                        End If
                    End If
                    ' The group is looked up again after adding, because the add call returns only
                    ' a status array, not the route. If it still cannot be found, the same
                    ' does-not-exist error is returned.
                    Try
                        DataRoute = DataRoutes.GetDataRoute(Name)
                    Catch ex As Exception
                        ReturnString(0) = "Error"
                        ReturnString(1) = "Cannot Set Data Route Parameters, Group " & Name & " does not exist"
                        Return ReturnString
                    End Try
                    If DataRoute Is Nothing Then
                        ReturnString(0) = "Error"
                        ReturnString(1) = "Cannot Set Data Route Parameters, Group " & Name & " does not exist"
                        Return ReturnString
                    End If
                Else
                    ReturnString(0) = "Error"
                    ReturnString(1) = "Cannot Set Data Route Parameters, Group " & Name & " does not exist"
                    Return ReturnString
                End If
            Else
                If Adding = True Then
                    ReturnString(0) = "Error"
                    ReturnString(1) = "Cannot Add Data Route Group " & Name & " it already exists."
                    Return ReturnString
                End If
            End If

            ' The loop runs over Values and reads ParameterTypes at the same index, so the two
            ' arrays are paired by position. A failing item is caught on its own, marks ResponseOK
            ' False, and the loop goes on. Example: with three values where the second throws, the
            ' first and third are still applied and the result is the error array.
            For index As Integer = 0 To Values.GetLength(0) - 1
                Try
                    ' Passing True makes SetDataRoute_Parameter_Value run its Process function on
                    ' this thread without another round trip through the queue. A True result
                    ' marks the route as changed.
                    If SetDataRoute_Parameter_Value(ParameterTypes(index), Values(index), DataRoute, Version, True) = True Then Changed = True
                Catch ex As Exception
                    ResponseOK = False
                End Try
            Next

            ' After any change, DataRoutes is given both the name the route was looked up under
            ' and the route's current Name, so the collection matches the route if a parameter
            ' altered its name.
            If Changed = True Then
                DataRoutes.ChangeDataRouteName(Name, DataRoute.Name)
            End If

            ' Success requires every item to have been set without an exception. Items already
            ' applied are not undone when a later one fails.
            If ResponseOK = True Then
                ReDim ReturnString(0)
                ReturnString(0) = "Success"
                Return ReturnString
            Else
                ReturnString(0) = "Error"
                ReturnString(1) = "Could not set one or more of the Data Route Parameters"
                Return ReturnString
            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localSetDataRoute_Parameter_Values: Main Exception: " & ex.Message)
            ReturnString(0) = "Error"
            ReturnString(1) = "Error setting data route parameter values"
            Return ReturnString
        End Try
    End Function

    ''' <summary>
    ''' Single-parameter variant: only the SetDataRouteParameter right is checked, and it has no
    ''' master override and no adding.
    ''' </summary>
    Friend Shared Function SecureSetDataRoute_Parameter_Value(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ParameterType As String, ByVal Value As Object, ByVal Name As String, ByVal Version As Integer, ByVal CallDirectly As Boolean) As String()
        Dim ReturnString(1) As String
        Try
            Dim Secret As String = ""
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetDataRouteParameter", Secret, False) Then
                ReturnString(0) = "Error"
                ReturnString(1) = "Invalid Security Access for Setting Data Route Group Parameter" & vbCrLf & vbCrLf & Secret
                Return ReturnString
            End If

            Return localSetDataRoute_Parameter_Value(ParameterType, Value, Name, Version, CallDirectly)

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureSetDataRoute_Parameter_Value: Main Exception: " & ex.Message)
            ReturnString(0) = "Error"
            ReturnString(1) = "Error Setting Data Route Group Parameter"
            Return ReturnString
        End Try
    End Function

    Private Shared Function localSetDataRoute_Parameter_Value(ByVal ParameterType As String, ByVal Value As Object, ByVal Name As String, ByVal Version As Integer, ByVal CallDirectly As Boolean) As String()
        Try
            If CallDirectly = True Or OASRuntime.m_Stopped = True Then
                Return localSetDataRoute_Parameter_ValueProcess(ParameterType, Value, Name, Version)
            Else
                ' Packed as 0 ParameterType, 1 Value, 2 Name, 3 Version under the operation name
                ' "localSetDataRoute_Parameter_Value"; the reply Value is cast back to a string
                ' array.
                Dim [ParamArray](3) As Object
                [ParamArray](0) = ParameterType
                [ParamArray](1) = Value
                [ParamArray](2) = Name
                [ParamArray](3) = Version
                Dim UID As String = System.Guid.NewGuid.ToString
                SyncLock m_DataRouteConfigQueue
                    m_DataRouteConfigQueue.Enqueue(New ClassNameAndObject("localSetDataRoute_Parameter_Value", [ParamArray], UID))
                End SyncLock
                Do
                    System.Threading.Thread.Sleep(50)
                Loop Until m_DataRouteConfigResponses.ContainsKey(UID)
                Dim ResponseClass As ClassNameAndObject = CType(m_DataRouteConfigResponses.Item(UID), ClassNameAndObject)
                m_DataRouteConfigResponses.Remove(UID)
                Return CType(ResponseClass.Value, String())
            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localSetDataRoute_Parameter_Value: Main Exception: " & ex.Message)
            Return {"Error", "Error setting data route parameter value"}
        End Try
    End Function

    ''' <summary>
    ''' Sets one parameter on an existing group. A missing group, whether GetDataRoute returns
    ''' Nothing or throws, yields the same does-not-exist error.
    ''' </summary>
    Private Shared Function localSetDataRoute_Parameter_ValueProcess(ByVal ParameterType As String, ByVal Value As Object, ByVal Name As String, ByVal Version As Integer) As String()
        Dim ReturnString(1) As String
        Try
            Dim DataRoute As ClassDataRoute

            Try
                DataRoute = DataRoutes.GetDataRoute(Name)
                If DataRoute Is Nothing Then
                    ReturnString(0) = "Error"
                    ReturnString(1) = "Cannot Set Data Route Parameter, Group does not exist"
                    Return ReturnString
                End If
            Catch ex As Exception
                ReturnString(0) = "Error"
                ReturnString(1) = "Cannot Set Data Route Parameter, Group does not exist"
                Return ReturnString
            End Try

            ' A False result only skips the name update; "Success" is returned either way, so an
            ' unchanged value is also reported as success on this path.
            If SetDataRoute_Parameter_Value(ParameterType, Value, DataRoute, Version, True) = True Then
                DataRoutes.ChangeDataRouteName(Name, DataRoute.Name)
            End If

            ReDim ReturnString(0)
            ReturnString(0) = "Success"
            Return ReturnString

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localSetDataRoute_Parameter_Value: Main Exception: " & ex.Message)
            ReDim ReturnString(1)
            ReturnString(0) = "Error"
            ReturnString(1) = "Error setting data route parameter value"
            Return ReturnString
        End Try
    End Function

    ''' <summary>
    ''' Returns whether the parameter changed the route rather than a status array. The queued path
    ''' sends the route object itself at index 2. Any exception while queueing or waiting is logged
    ''' and reported as False, the same value as no change.
    ''' </summary>
    Private Shared Function SetDataRoute_Parameter_Value(ByVal ParameterType As String, ByVal Value As Object, ByRef DataRoute As ClassDataRoute, ByVal Version As Integer, ByVal CallDirectly As Boolean) As Boolean
        If CallDirectly = True Or OASRuntime.m_Stopped = True Then
            Return SetDataRoute_Parameter_ValueProcess(ParameterType, Value, DataRoute, Version)
        Else
            Try
                Dim [ParamArray](3) As Object
                [ParamArray](0) = ParameterType
                [ParamArray](1) = Value
                [ParamArray](2) = DataRoute
                [ParamArray](3) = Version
                Dim UID As String = System.Guid.NewGuid.ToString
                SyncLock m_DataRouteConfigQueue
                    m_DataRouteConfigQueue.Enqueue(New ClassNameAndObject("SetDataRoute_Parameter_Value", [ParamArray], UID))
                End SyncLock
                Do
                    System.Threading.Thread.Sleep(50)
                Loop Until m_DataRouteConfigResponses.ContainsKey(UID)
                Dim ResponseClass As ClassNameAndObject = CType(m_DataRouteConfigResponses.Item(UID), ClassNameAndObject)
                m_DataRouteConfigResponses.Remove(UID)
                ' The reply Value is converted with CBool, so it must hold a Boolean or a value
                ' CBool accepts.
                Return CBool(ResponseClass.Value)

            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SetDataRoute_Parameter_Value: Main Exception: " & ex.Message)
                Return False
            End Try
        End If
    End Function

End Class
