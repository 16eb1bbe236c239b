' Reads the settings of data route groups and returns them to callers as arrays whose first
' element is "Success" or "Error" and whose second element is the payload or a message. The Secure
' entry points check the user with OASUsers.ValidUserID and then call a local wrapper. Each
' wrapper either runs its Process function on the calling thread, or queues a ClassNameAndObject
' request tagged with a new GUID on m_DataRouteConfigQueue and polls m_DataRouteConfigResponses
' until a reply with that GUID appears. The Process functions look up a ClassDataRoute through
' DataRoutes, turn enum settings into fixed strings, and pack the route's fields into one flat
' array. Exceptions are caught, logged when OASLogs.m_LogErrors is set, and turned into "Error"
' results instead of being rethrown.
Imports System.Security.Cryptography
Imports System.Threading
Imports BrateRa
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Net.Mail
Imports BrilaRel
Imports ProtoBuf
Imports System.IO.Compression
Imports System.Xml.Serialization
Imports System.Text.Json
Imports EvviRen
Imports System.Text.RegularExpressions

Partial Friend Class OASDataRoute

    ''' <summary>
    ''' Has three modes, checked in this order: the name "return_defaults" returns default property
    ''' names and values, ReturnAllGroups returns every group, and any other case returns the single
    ''' named group. Because "return_defaults" is tested first, it wins even when ReturnAllGroups is
    ''' True. A success result has three elements (status, names or parameter types, values), while
    ''' an error result has two.
    ''' </summary>
    Private Shared Function localGetDataRoutePropertiesProcess(Name As String, Version As Integer, ConvertPropertiesVersion As Integer, ReturnAllGroups As Boolean) As Object()
        Dim ReturnArray(1) As Object

        Try
            If Name = "return_defaults" Then
                Dim TempProperties As New ClassOASProperties
                ' The result is used as a pair: index 0 holds the property names and index 1 holds
                ' the matching values.
                Dim Result As Object() = TempProperties.ConvertPropertiesToNamesAndValues(TempProperties.GetDefaultDataRouteConfig(), False)
                Dim Names() As String = Result(0)
                Dim Values() As Object = Result(1)
                ReDim ReturnArray(2)
                ReturnArray(0) = "Success"
                ReturnArray(1) = Names
                ' The values are wrapped in their own ("Success", Values) pair. This gives the
                ' third slot the same status/payload shape as the per-group results returned by
                ' localGetDataRoute_Parameter_Values.
                Dim ReturnArray2(1) As Object
                ReturnArray2(0) = "Success"
                ReturnArray2(1) = Values
                ReturnArray(2) = ReturnArray2
                Return ReturnArray
            End If
            If ReturnAllGroups Then
                Dim GroupNames() As String = DataRoutes.GetDataRouteNames
                ' The array is sized to the number of groups. With no groups, the upper bound is
                ' -1, which gives an empty array and still returns "Success".
                Dim ReturnValues(GroupNames.GetLength(0) - 1) As Object
                Dim Index As Integer = 0
                For Each GroupName As String In GroupNames
                    ' CallDirectly is True, so each group is read on this thread and nothing is
                    ' queued. Each element is its own status/payload pair, so a group that fails
                    ' shows up as an "Error" entry inside an overall "Success".
                    ReturnValues(Index) = localGetDataRoute_Parameter_Values(GroupName, Version, True, ConvertPropertiesVersion, False)
                    Index += 1
                Next
                ReDim ReturnArray(2)
                ReturnArray(0) = "Success"
                ReturnArray(1) = DataRouteParameterTypesArray
                ReturnArray(2) = ReturnValues
                Return ReturnArray
            End If
            ' A missing group is reported here with a short message before any queue or Process
            ' work starts.
            If DataRoutes.GetDataRoute(Name) Is Nothing Then
                ReDim ReturnArray(1)
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Group Does Not Exist"
                Return ReturnArray
            End If
            ReDim ReturnArray(2)
            ReturnArray(0) = "Success"
            ReturnArray(1) = DataRouteParameterTypesArray
            ' The payload shape depends on Version. With Version 2 or higher it is whatever
            ' ConvertPropertiesToArray produces. Otherwise it is the positional array that lines
            ' up with DataRouteParameterTypesArray in slot 1.
            ReturnArray(2) = localGetDataRoute_Parameter_Values(Name, Version, True, ConvertPropertiesVersion, False)
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localGetDataRoutePropertiesProcess: Main Exception: " & ex.Message)
            ' ReDim without Preserve throws away any partly filled slots, so the error result here
            ' always has exactly two elements.
            ReDim ReturnArray(1)
            ReturnArray(0) = "Error"
            ReturnArray(1) = "Error obtaining Data Route Properties"
        End Try
        Return ReturnArray
    End Function

    ''' <summary>
    ''' Reads one named setting of one group for an authenticated user. A failed login returns the
    ''' validator's own message after two line breaks. The String array is returned through the
    ''' Object() return type.
    ''' </summary>
    Friend Shared Function SecureGetDataRoute_Parameter_Value(SecUserName As String, SecPasswordEncrypted As String, ParameterType As String, Name As String, CallDirectly As Boolean) As Object()
        Dim ErrorMessage As String = ""
        Dim ReturnArray(1) As String

        Try
            ' All three Secure entry points in this file check the same permission name,
            ' "GetDataRouteParameter".
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetDataRouteParameter", ErrorMessage, False) Then
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Invalid Security Access for Obtaining Data Route Parameters" & vbCrLf & vbCrLf & ErrorMessage
                Return ReturnArray
            End If
            Return localGetDataRoute_Parameter_Value(ParameterType, Name, CallDirectly)
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureGetDataRoute_Parameter_Value: Main Exception: " & ex.Message)
            ReturnArray(0) = "Error"
            ReturnArray(1) = "Error Obtaining Data Route Parameters"
        End Try
        Return ReturnArray
    End Function

    ''' <summary>
    ''' Unlike the other entry points, this returns an anonymous object with status and message
    ''' fields when it fails. On success it returns whatever GetRouteAnalysis produces. It always
    ''' runs on the calling thread and never uses the config queue.
    ''' </summary>
    Friend Shared Function SecureGetRouteAnalysis(SecUserName As String, SecPasswordEncrypted As String, Name As String) As Object
        Try
            ' Check security
            Dim ErrorMessage As String = ""
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetDataRouteParameter", ErrorMessage, False) Then
                Return New With {.status = "error", .message = "Invalid Security Access for Obtaining the Data Route Analysis" & vbCrLf & vbCrLf & ErrorMessage}
            End If

            ' Check whether a group name was passed
            If Name = "" Then
                Return New With {.status = "error", .message = "No data route group specified."}
            End If

            ' Check whether the specified data route exists
            Dim route As ClassDataRoute = Nothing
            ' Any exception thrown by the lookup is treated as "not found", so the caller gets the
            ' named-group message instead of the generic one.
            Try
                route = DataRoutes.GetDataRoute(Name)
            Catch
                route = Nothing
            End Try
            If route Is Nothing Then
                Return New With {.status = "error", .message = "Data Route group """ & Name & """ was not found."}
            End If

            ' Get the analysis
            Return route.GetRouteAnalysis()
        Catch ex As Exception
            ' This also catches exceptions thrown inside GetRouteAnalysis, and it adds the
            ' exception text to the message.
            Return New With {.status = "error", .message = "Error obtaining the route analysis: " & ex.Message}
        End Try
    End Function

    ''' <summary>
    ''' Chooses between processing the request inline and handing it to whatever thread drains
    ''' m_DataRouteConfigQueue, then blocks until the answer is available.
    ''' </summary>
    Private Shared Function localGetDataRoute_Parameter_Value(ParameterType As String, DBName As String, CallDirectly As Boolean) As Object()
        Dim Parameters(1) As Object
        Dim ReturnArray(1) As Object

        Try
            ' When the request is made directly, or while OASRuntime.m_Stopped is set, the work is
            ' done right here and the queue is skipped.
            If CallDirectly Or OASRuntime.m_Stopped Then
                Return localGetDataRoute_Parameter_ValueProcess(ParameterType, DBName)
            End If

            Parameters(0) = ParameterType
            Parameters(1) = DBName
            ' A fresh GUID for each call links this request to its reply, so callers waiting at
            ' the same time each pick up only their own result.
            Dim MethodGuid As String = Guid.NewGuid.ToString
            ' Enqueuing happens under a lock on the queue object, so it is serialized with any
            ' other code that locks the same object.
            SyncLock m_DataRouteConfigQueue
                m_DataRouteConfigQueue.Enqueue(New ClassNameAndObject("localGetDataRoute_Parameter_Value", Parameters, MethodGuid))
            End SyncLock
            ' This polls every 50 ms with no time limit. The caller stays blocked until an entry
            ' with this GUID appears in m_DataRouteConfigResponses.
            Do
                Thread.Sleep(50)
            Loop Until m_DataRouteConfigResponses.ContainsKey(MethodGuid)
            Dim ReturnValue As ClassNameAndObject = m_DataRouteConfigResponses(MethodGuid)
            ' The reply is removed as soon as it is read, so each GUID's entry is used exactly
            ' once and does not stay in the dictionary.
            m_DataRouteConfigResponses.Remove(MethodGuid)
            Return ReturnValue.Value
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localGetDataRoute_Parameter_Value: Main Exception: " & ex.Message)
            ReturnArray(0) = "Error"
            ReturnArray(1) = "Error obtaining Data Route parameter value"
        End Try
        Return ReturnArray
    End Function

    ''' <summary>
    ''' Looks up the group and returns ("Success", value) for one setting selected by ParameterType.
    ''' Lookup failures, unknown parameter names and read exceptions each produce their own "Error"
    ''' message.
    ''' </summary>
    Private Shared Function localGetDataRoute_Parameter_ValueProcess(ParameterType As String, Name As String) As Object()
        Dim ReturnValue As Object
        Dim ReturnArray(1) As Object
        Dim Route As ClassDataRoute

        Try
            ' This inner Try makes a lookup exception give the same "Group does not exist" result
            ' as a lookup that returns Nothing. The only difference is that the exception text is
            ' logged.
            Try
                Route = DataRoutes.GetDataRoute(Name)
                If Route Is Nothing Then
                    If OASLogs.m_LogErrors Then OASLogs.LogError("GetDataRoute_Parameter_Value: Group does not exist ParameterType: " & ParameterType & " Name: " & Name)
                    ReturnArray(0) = "Error"
                    ReturnArray(1) = "Cannot Obtain Data Route Group Parameter, Group does not exist"
                    Return ReturnArray
                End If
            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("GetDataRoute_Parameter_Value: Group does not exist ParameterType: " & ParameterType & " Name: " & Name & " Exception: " & ex.Message)
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Cannot Obtain Data Route Group Parameter, Group does not exist"
                Return ReturnArray
            End Try

            Try
                Select Case ParameterType
                    Case "Name" : ReturnValue = Route.Name
                    Case "RouteActive" : ReturnValue = Route.RouteActive
                    Case "UseTagValueToActivateRoute" : ReturnValue = Route.UseTagValueToActivateRoute
                    Case "TagForActivateRoute" : ReturnValue = Route.TagForActivateRoute
                    Case "TagForEventDrivenRoute" : ReturnValue = Route.TagForEventDrivenRoute
                    Case "TimeOfDayToRouteData" : ReturnValue = Route.TimeOfDayToRouteData
                    Case "EventDrivenDigitalRouteType"
                        ' The enum is mapped to fixed strings. Any other value gives Nothing, and
                        ' the result is still reported as "Success".
                        Select Case Route.EventDrivenDigitalRouteType
                            Case ClassOASProperties.EventRouteTypes.False_x_to_x_True : ReturnValue = "FalseToTrue"
                            Case ClassOASProperties.EventRouteTypes.True_x_to_x_False : ReturnValue = "TrueToFalse"
                            Case ClassOASProperties.EventRouteTypes.Both : ReturnValue = "Both"
                            Case Else : ReturnValue = Nothing
                        End Select
                    Case "RouteType"
                        Select Case Route.RouteType
                            Case ClassOASProperties.RouteTypes.Continuous : ReturnValue = "Continuous"
                            Case ClassOASProperties.RouteTypes.Event_x_Driven : ReturnValue = "EventDriven"
                            Case ClassOASProperties.RouteTypes.Specific_x_Time_x_of_x_Day : ReturnValue = "SpecificTimeOfDay"
                            Case ClassOASProperties.RouteTypes.Destination_x_Change : ReturnValue = "DestinationChange"
                            Case ClassOASProperties.RouteTypes.Source_x_Change : ReturnValue = "SourceChange"
                            Case Else : ReturnValue = Nothing
                        End Select
                    Case "RouteRate" : ReturnValue = Route.RouteRate
                    Case "UseTagValueForRouteRate" : ReturnValue = Route.UseTagValueForRouteRate
                    Case "TagForRouteRate" : ReturnValue = Route.TagForRouteRate
                    Case "DataRouteTags"
                        ' Layout for N fields: element 0 holds the constant 3 and element 1 holds
                        ' N. These are followed by six blocks of N entries each: destination tags,
                        ' UseSourceTag flags, source tags, data type names, source values and
                        ' delay times. For example, with N = 2 the array has 14 elements:
                        ' destinations at 2–3, flags at 4–5, source tags at 6–7, types at 8–9,
                        ' values at 10–11 and delays at 12–13.
                        Dim DataRouteTagsArray((Route.DataRouteFields.GetLength(0) * 6) + 1) As Object
                        DataRouteTagsArray(0) = 3
                        DataRouteTagsArray(1) = Route.DataRouteFields.GetLength(0)
                        Dim Index As Integer = 0
                        For Each Field As ClassDataRouteField In Route.DataRouteFields
                            DataRouteTagsArray(Index + 2) = Field.DestinationTag
                            DataRouteTagsArray(Index + Route.DataRouteFields.GetLength(0) + 2) = Field.UseSourceTag
                            DataRouteTagsArray(Index + (Route.DataRouteFields.GetLength(0) * 2) + 2) = Field.SourceTag
                            ' "Double" is written first, so a SourceDataType that matches none of
                            ' the cases below is still reported as "Double".
                            DataRouteTagsArray(Index + (Route.DataRouteFields.GetLength(0) * 3) + 2) = "Double"
                            Select Case Field.SourceDataType
                                Case ClassOASProperties.RouteDataTypes.Boolean : DataRouteTagsArray(Index + (Route.DataRouteFields.GetLength(0) * 3) + 2) = "Boolean"
                                Case ClassOASProperties.RouteDataTypes.Byte : DataRouteTagsArray(Index + (Route.DataRouteFields.GetLength(0) * 3) + 2) = "Byte"
                                Case ClassOASProperties.RouteDataTypes.Double_x_Float : DataRouteTagsArray(Index + (Route.DataRouteFields.GetLength(0) * 3) + 2) = "Double"
                                Case ClassOASProperties.RouteDataTypes.Integer : DataRouteTagsArray(Index + (Route.DataRouteFields.GetLength(0) * 3) + 2) = "Integer"
                                Case ClassOASProperties.RouteDataTypes.Long_x_Integer : DataRouteTagsArray(Index + (Route.DataRouteFields.GetLength(0) * 3) + 2) = "Long Integer"
                                Case ClassOASProperties.RouteDataTypes.SByte : DataRouteTagsArray(Index + (Route.DataRouteFields.GetLength(0) * 3) + 2) = "SByte"
                                Case ClassOASProperties.RouteDataTypes.Short_x_Integer : DataRouteTagsArray(Index + (Route.DataRouteFields.GetLength(0) * 3) + 2) = "Short Integer"
                                Case ClassOASProperties.RouteDataTypes.Single_x_Float : DataRouteTagsArray(Index + (Route.DataRouteFields.GetLength(0) * 3) + 2) = "Single"
                                Case ClassOASProperties.RouteDataTypes.String : DataRouteTagsArray(Index + (Route.DataRouteFields.GetLength(0) * 3) + 2) = "String"
                                Case ClassOASProperties.RouteDataTypes.Unsigned_x_Integer : DataRouteTagsArray(Index + (Route.DataRouteFields.GetLength(0) * 3) + 2) = "Unsigned Integer"
                                Case ClassOASProperties.RouteDataTypes.Unsigned_x_Long_x_Integer : DataRouteTagsArray(Index + (Route.DataRouteFields.GetLength(0) * 3) + 2) = "Unsigned Long Integer"
                                Case ClassOASProperties.RouteDataTypes.Unsigned_x_Short_x_Integer : DataRouteTagsArray(Index + (Route.DataRouteFields.GetLength(0) * 3) + 2) = "Unsigned Short Integer"
                            End Select
                            DataRouteTagsArray(Index + (Route.DataRouteFields.GetLength(0) * 4) + 2) = Field.SourceValue
                            DataRouteTagsArray(Index + (Route.DataRouteFields.GetLength(0) * 5) + 2) = Field.DelayTime
                            Index += 1
                        Next
                        ReturnValue = DataRouteTagsArray
                    ' An unknown ParameterType is returned as an error without being logged.
                    Case Else
                        ReturnArray(0) = "Error"
                        ReturnArray(1) = "Cannot Obtain Data Route Group Parameter, Parameter does not exist"
                        Return ReturnArray
                End Select
            Catch ex As Exception
                ' Unlike the outer handler, this one includes the exception text in the message
                ' sent back to the caller.
                If OASLogs.m_LogErrors Then OASLogs.LogError("GetDataRoute_Parameter_Value: ParameterType: " & ParameterType & " Name: " & Name & " Exception: " & ex.Message)
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Cannot Obtain Data Route Group Parameter" & vbCrLf & "Exception: " & ex.Message
                Return ReturnArray
            End Try

            ' This point is only reached after one of the known cases has set ReturnValue.
            ReturnArray(0) = "Success"
            ReturnArray(1) = ReturnValue
            Return ReturnArray
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localGetDataRoute_Parameter_Value: Main Exception: " & ex.Message)
            ReturnArray(0) = "Error"
            ReturnArray(1) = "Error obtaining Data Route parameter value"
        End Try
        Return ReturnArray
    End Function

    ''' <summary>
    ''' Returns all settings of one group for an authenticated user. Version,
    ''' ConvertPropertiesVersion and UseProtobuf are passed through unchanged and decide the payload
    ''' format.
    ''' </summary>
    Friend Shared Function SecureGetDataRoute_Parameter_Values(SecUserName As String, SecPasswordEncrypted As String, Name As String, Version As Integer, CallDirectly As Boolean, ConvertPropertiesVersion As Integer, UseProtobuf As Boolean) As Object
        Dim ErrorMessage As String = ""
        Dim ReturnArray(1) As String

        Try
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetDataRouteParameter", ErrorMessage, False) Then
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Invalid Security Access for Getting Data Route Parameters" & vbCrLf & vbCrLf & ErrorMessage
                Return ReturnArray
            End If
            Return localGetDataRoute_Parameter_Values(Name, Version, CallDirectly, ConvertPropertiesVersion, UseProtobuf)
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureGetDataRoute_Parameter_Values: Main Exception: " & ex.Message)
            ReturnArray(0) = "Error"
            ReturnArray(1) = "Error Getting Data Route Parameters"
        End Try
        Return ReturnArray
    End Function

    ''' <summary>
    ''' Uses the same GUID-tagged queue-and-poll handoff as the single-value wrapper. CallDirectly
    ''' is not sent with the queued request; only the four values the Process function needs are
    ''' sent.
    ''' </summary>
    Private Shared Function localGetDataRoute_Parameter_Values(Name As String, Version As Integer, CallDirectly As Boolean, ConvertPropertiesVersion As Integer, UseProtobuf As Boolean) As Object
        Dim ReturnArray(1) As Object

        Try
            If CallDirectly Or OASRuntime.m_Stopped Then
                Return localGetDataRoute_Parameter_ValuesProcess(Name, Version, ConvertPropertiesVersion, UseProtobuf)
            End If

            Dim MethodGuid As String = Guid.NewGuid.ToString
            SyncLock m_DataRouteConfigQueue
                ' The order of the parameters (Name, Version, ConvertPropertiesVersion,
                ' UseProtobuf) must match the order that the queue consumer uses to unpack them
                ' for the request named "localGetDataRoute_Parameter_Values".
                Dim Parameters(3) As Object
                Parameters(0) = Name
                Parameters(1) = Version
                Parameters(2) = ConvertPropertiesVersion
                Parameters(3) = UseProtobuf
                m_DataRouteConfigQueue.Enqueue(New ClassNameAndObject("localGetDataRoute_Parameter_Values", Parameters, MethodGuid))
            End SyncLock
            Do
                Thread.Sleep(50)
            Loop Until m_DataRouteConfigResponses.ContainsKey(MethodGuid)
            Dim ReturnValue As ClassNameAndObject = m_DataRouteConfigResponses(MethodGuid)
            m_DataRouteConfigResponses.Remove(MethodGuid)
            Return ReturnValue.Value
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localGetDataRoute_Parameter_Values: Main Exception: " & ex.Message)
            ReturnArray(0) = "Error"
            ReturnArray(1) = "Error obtaining Data Route parameter values"
        End Try
        Return ReturnArray
    End Function

    ''' <summary>
    ''' Builds two views of the same group at once. One is a positional array (ReturnValues) for
    ''' Version below 2. The other is a pair of parallel Names/Values lists for Version 2 and
    ''' higher. Both views must be kept in step when a setting is added.
    ''' </summary>
    Private Shared Function localGetDataRoute_Parameter_ValuesProcess(Name As String, Version As Integer, ConvertPropertiesVersion As Integer, UseProtobuf As Boolean) As Object
        Dim ReturnArray(1) As Object
        Dim Route As ClassDataRoute

        Try
            Try
                Route = DataRoutes.GetDataRoute(Name)
                If Route Is Nothing Then
                    If OASLogs.m_LogErrors Then OASLogs.LogError("GetDataRoute_Parameter_Value: Group does not exist Name: " & Name)
                    ReturnArray(0) = "Error"
                    ReturnArray(1) = "Cannot Obtain Data Route Parameters, Group does not exist"
                    Return ReturnArray
                End If
            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("GetDataRoute_Parameter_Value: Group does not exist Name: " & Name)
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Cannot Obtain Data Route Parameters, Group does not exist"
                Return ReturnArray
            End Try

            If Route Is Nothing Then
                If OASLogs.m_LogErrors Then OASLogs.LogError("GetDataRoute_Parameter_Value: Group does not exist Name: " & Name)
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Cannot Obtain Data Route Parameters, Group does not exist"
                Return ReturnArray
            End If

            Dim Names As New List(Of Object)
            Dim Values As New List(Of Object)
            ' The size comes from DataRouteParameterTypesArray, but indices 0 to 11 are written
            ' below. If that array has fewer than 12 entries, an out-of-range exception ends in
            ' the generic error result.
            Dim ReturnValues((DataRouteParameterTypesArray.GetLength(0) - 1)) As Object

            ReturnValues(0) = Route.Name
            Names.Add("Name")
            Values.Add(Route.Name)
            ReturnValues(1) = Route.RouteActive
            Names.Add("RouteActive")
            Values.Add(Route.RouteActive)
            ReturnValues(2) = Route.UseTagValueToActivateRoute
            Names.Add("UseTagValueToActivateRoute")
            Values.Add(Route.UseTagValueToActivateRoute)
            ReturnValues(3) = Route.TagForActivateRoute
            Names.Add("TagForActivateRoute")
            Values.Add(Route.TagForActivateRoute)

            ' For RouteType and EventDrivenDigitalRouteType, ReturnValues receives the mapped
            ' string while Values receives the raw enum value. An enum value with no case leaves
            ' its ReturnValues slot as Nothing.
            Names.Add("RouteType")
            Select Case Route.RouteType
                Case ClassOASProperties.RouteTypes.Event_x_Driven
                    ReturnValues(4) = "EventDriven"
                Case ClassOASProperties.RouteTypes.Continuous
                    ReturnValues(4) = "Continuous"
                Case ClassOASProperties.RouteTypes.Specific_x_Time_x_of_x_Day
                    ReturnValues(4) = "SpecificTimeOfDay"
                Case ClassOASProperties.RouteTypes.Destination_x_Change
                    ReturnValues(4) = "DestinationChange"
                Case ClassOASProperties.RouteTypes.Source_x_Change
                    ReturnValues(4) = "SourceChange"
            End Select
            Values.Add(Route.RouteType)
            ReturnValues(5) = Route.TagForEventDrivenRoute
            Names.Add("TagForEventDrivenRoute")
            Values.Add(Route.TagForEventDrivenRoute)
            Names.Add("EventDrivenDigitalRouteType")
            Select Case Route.EventDrivenDigitalRouteType
                Case ClassOASProperties.EventRouteTypes.False_x_to_x_True
                    ReturnValues(6) = "FalseToTrue"
                Case ClassOASProperties.EventRouteTypes.True_x_to_x_False
                    ReturnValues(6) = "TrueToFalse"
                Case ClassOASProperties.EventRouteTypes.Both
                    ReturnValues(6) = "Both"
            End Select
            Values.Add(Route.EventDrivenDigitalRouteType)
            ReturnValues(7) = Route.TimeOfDayToRouteData
            Names.Add("TimeOfDayToRouteData")
            ' Values holds a DateTime built by adding the route's time of day to tick 0. For
            ' example, a TimeSpan of 8 h 30 min gives 08:30 on DateTime.MinValue's day.
            ' ReturnValues keeps the raw value.
            Dim SomeTime As New DateTime(0)
            SomeTime = SomeTime.Add(Route.TimeOfDayToRouteData)
            Values.Add(SomeTime)
            ReturnValues(8) = Route.RouteRate
            Names.Add("RouteRate")
            Values.Add(Route.RouteRate)
            ReturnValues(9) = Route.UseTagValueForRouteRate
            Names.Add("UseTagValueForRouteRate")
            Values.Add(Route.UseTagValueForRouteRate)
            ReturnValues(10) = Route.TagForRouteRate
            Names.Add("TagForRouteRate")
            Values.Add(Route.TagForRouteRate)

            ' This uses the same 6N+2 layout as in localGetDataRoute_Parameter_ValueProcess, so
            ' any change to the layout must be made in both places.
            Dim DataRouteTagsArray((Route.DataRouteFields.GetLength(0) * 6) + 1) As Object
            DataRouteTagsArray(0) = 3
            DataRouteTagsArray(1) = Route.DataRouteFields.GetLength(0)
            Dim Index As Integer = 0
            For Each Field As ClassDataRouteField In Route.DataRouteFields
                DataRouteTagsArray(Index + 2) = Field.DestinationTag
                DataRouteTagsArray(Index + Route.DataRouteFields.GetLength(0) + 2) = Field.UseSourceTag
                DataRouteTagsArray(Index + (Route.DataRouteFields.GetLength(0) * 2) + 2) = Field.SourceTag
                DataRouteTagsArray(Index + (Route.DataRouteFields.GetLength(0) * 3) + 2) = "Double"
                Select Case Field.SourceDataType
                    Case ClassOASProperties.RouteDataTypes.Boolean : DataRouteTagsArray(Index + (Route.DataRouteFields.GetLength(0) * 3) + 2) = "Boolean"
                    Case ClassOASProperties.RouteDataTypes.Byte : DataRouteTagsArray(Index + (Route.DataRouteFields.GetLength(0) * 3) + 2) = "Byte"
                    Case ClassOASProperties.RouteDataTypes.Double_x_Float : DataRouteTagsArray(Index + (Route.DataRouteFields.GetLength(0) * 3) + 2) = "Double"
                    Case ClassOASProperties.RouteDataTypes.Integer : DataRouteTagsArray(Index + (Route.DataRouteFields.GetLength(0) * 3) + 2) = "Integer"
                    Case ClassOASProperties.RouteDataTypes.Long_x_Integer : DataRouteTagsArray(Index + (Route.DataRouteFields.GetLength(0) * 3) + 2) = "Long Integer"
                    Case ClassOASProperties.RouteDataTypes.SByte : DataRouteTagsArray(Index + (Route.DataRouteFields.GetLength(0) * 3) + 2) = "SByte"
                    Case ClassOASProperties.RouteDataTypes.Short_x_Integer : DataRouteTagsArray(Index + (Route.DataRouteFields.GetLength(0) * 3) + 2) = "Short Integer"
                    Case ClassOASProperties.RouteDataTypes.Single_x_Float : DataRouteTagsArray(Index + (Route.DataRouteFields.GetLength(0) * 3) + 2) = "Single"
                    Case ClassOASProperties.RouteDataTypes.String : DataRouteTagsArray(Index + (Route.DataRouteFields.GetLength(0) * 3) + 2) = "String"
                    Case ClassOASProperties.RouteDataTypes.Unsigned_x_Integer : DataRouteTagsArray(Index + (Route.DataRouteFields.GetLength(0) * 3) + 2) = "Unsigned Integer"
                    Case ClassOASProperties.RouteDataTypes.Unsigned_x_Long_x_Integer : DataRouteTagsArray(Index + (Route.DataRouteFields.GetLength(0) * 3) + 2) = "Unsigned Long Integer"
                    Case ClassOASProperties.RouteDataTypes.Unsigned_x_Short_x_Integer : DataRouteTagsArray(Index + (Route.DataRouteFields.GetLength(0) * 3) + 2) = "Unsigned Short Integer"
                End Select
                DataRouteTagsArray(Index + (Route.DataRouteFields.GetLength(0) * 4) + 2) = Field.SourceValue
                DataRouteTagsArray(Index + (Route.DataRouteFields.GetLength(0) * 5) + 2) = Field.DelayTime
                Index += 1
            Next
            ' The field array goes into both views: slot 11 of the positional array and the last
            ' Names/Values entry.
            ReturnValues(11) = DataRouteTagsArray
            Names.Add("DataRouteTags")
            Values.Add(DataRouteTagsArray)

            ReturnArray(0) = "Success"
            ' For Version 2 and higher, Names and Values are paired by position into ClassProperty
            ' objects and converted using ConvertPropertiesVersion and UseProtobuf. Any lower
            ' Version, including 0 and negative values, returns the positional array.
            If Version >= 2 Then
                Dim ClassOASProperties As New ClassOASProperties
                Dim Properties As New List(Of ClassProperty)
                ' Index is reused from the field loop. The For statement resets it to 0, so no
                ' count from the field loop carries over.
                For Index = 0 To Names.Count - 1
                    Dim PropClass As New ClassProperty
                    PropClass.PropName = Names(Index)
                    PropClass.PropValue = Values(Index)
                    Properties.Add(PropClass)
                Next
                ReturnArray(1) = ClassOASProperties.ConvertPropertiesToArray(Properties, ConvertPropertiesVersion, UseProtobuf)
            Else
                ReturnArray(1) = ReturnValues
            End If
            Return ReturnArray
        Catch ex As Exception
            ' The log text names the wrapper method rather than this Process function, so a log
            ' entry with this prefix can come from either one.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localGetDataRoute_Parameter_Values: Main Exception: " & ex.Message)
            ReturnArray(0) = "Error"
            ReturnArray(1) = "Error obtaining Data Route parameter values"
        End Try
        Return ReturnArray
    End Function

End Class
