' Manages the server's data route groups through authenticated entry points that list group names,
' add a group, and add one or many fields to a group. Each Secure function checks the user with
' OASUsers.ValidUserID, then calls a local function. That function either runs the matching
' Process function at once or enqueues a job under a new GUID key and polls a shared response
' dictionary until an answer under that key appears. The queue, the response dictionary, the 100
' ms timer and DataRoutes are shared by all callers. Results are string arrays whose element 0 is
' "Success" or "Error", and an error message goes in element 1.
Imports BrateRa
Imports System.Collections.Concurrent
Imports System.Runtime.InteropServices.JavaScript.JSType
Partial Friend Class OASDataRoute

#Region "Data Route Configuration Settings"

    Private Shared m_SystemErrorDataRouteConfig01 As Boolean

    ''' <summary>
    ''' Holds the group collection that every Process function reads or changes; if it has not been
    ''' set, those calls throw and their Catch blocks return an Error array.
    ''' </summary>
    Friend Shared DataRoutes As ClassDataRoutes                                  'Variable to Hold Data Route Configurations
    Friend Shared m_LoadDefaultDataRouteConfiguration As Boolean
    Friend Shared m_DataRouteConfigurationFilePath As String = ""
    Friend Shared m_LastUsedDataRouteConfigurationFilePath As String

    Friend Shared m_ProcessDataRouteShouldBeRunning As Boolean                   'Variable to Control if the Process DataRoute Should be Started and Active
    Private Shared m_InProcessDataRouteConfigs As Boolean                        'Variable to determine if the process Data Route functions are running and should block the timer processor

    ''' <summary>
    ''' Created with the other shared fields, so it runs once the class is first used: the first
    ''' call comes after 100 ms, then one every 100 ms on a thread-pool thread. A
    ''' System.Threading.Timer fires on schedule even if the previous callback has not yet returned.
    ''' </summary>
    Private Shared ProcessDataRouteConfigsTimer As New System.Threading.Timer(AddressOf ProcessDataRouteConfigsForTimer, Nothing, 100, 100)             'Timer to Process the Queued Data Route Configuration Jobs

    ''' <summary>
    ''' Each job is a ClassNameAndObject holding the local function name, its parameters and the
    ''' GUID key its caller waits on; every enqueue in this class sits inside a SyncLock on this
    ''' same queue object.
    ''' </summary>
    Private Shared m_DataRouteConfigQueue As New ConcurrentQueue(Of Object)
    ''' <summary>
    ''' Answers to queued jobs, keyed by each job's GUID. A waiting caller polls for its key, reads
    ''' the entry and removes it, so each answer is taken once. The concurrent type lets the
    ''' processing side add entries while callers check for and remove theirs.
    ''' </summary>
    Private Shared m_DataRouteConfigResponses As IDictionary(Of String, Object) = New ConcurrentDictionary(Of String, Object)

    ''' <summary>
    ''' Stays Nothing until SetParameterStrings runs, so readers depend on that call having happened
    ''' first.
    ''' </summary>
    Friend Shared DataRouteParameterTypesArray As String()

    ''' <summary>
    ''' ReDim 11 gives twelve slots, indices 0 to 11, so each name's position is its parameter
    ''' index, from Name at 0 to DataRouteTags at 11. Calling this again replaces the array with a
    ''' fresh one holding the same names.
    ''' </summary>
    Friend Shared Sub SetParameterStrings()

        ReDim DataRouteParameterTypesArray(11)
        DataRouteParameterTypesArray(0) = "Name"
        DataRouteParameterTypesArray(1) = "RouteActive"
        DataRouteParameterTypesArray(2) = "UseTagValueToActivateRoute"
        DataRouteParameterTypesArray(3) = "TagForActivateRoute"
        DataRouteParameterTypesArray(4) = "RouteType"
        DataRouteParameterTypesArray(5) = "TagForEventDrivenRoute"
        DataRouteParameterTypesArray(6) = "EventDrivenDigitalRouteType"
        DataRouteParameterTypesArray(7) = "TimeOfDayToRouteData"
        DataRouteParameterTypesArray(8) = "RouteRate"
        DataRouteParameterTypesArray(9) = "UseTagValueForRouteRate"
        DataRouteParameterTypesArray(10) = "TagForRouteRate"
        DataRouteParameterTypesArray(11) = "DataRouteTags"

    End Sub

#End Region


#Region "Data Route Configuration Handling Functions"

    '************************************************************************************************
    '*  <Authenticate(SecUserName, SecPassword)>  
    '*    <GetDataRouteGroupNames()> 
    '*    Returns the Names of the Data Route Groups the Server Contains
    '************************************************************************************************
    Friend Shared Function SecureGetDataRouteNames(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal CallDirectly As Boolean) As String()

        ' Starts empty and is passed to ValidUserID; whatever it holds afterwards is appended to
        ' the access error message after a blank line.
        Dim ErrorCode As String = ""
        ' Two slots for the Error/message pair used by both failure paths; a success result comes
        ' back from localGetDataRouteNames as it is.
        Dim ReturnValue(1) As String

        Try

            'Validate Valid Security Access for the User
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetDataRouteGroupNames", ErrorCode, False) Then
                ReturnValue(0) = "Error"
                ReturnValue(1) = "Invalid Security Access for Obtaining Data Route Group Names" & vbNewLine & vbNewLine & ErrorCode
                Return ReturnValue
            End If

            Return localGetDataRouteNames(CallDirectly)

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureGetDataRouteNames: Main Exception: " & ex.Message)
            ReturnValue(0) = "Error"
            ReturnValue(1) = "Error Obtaining Data Logging Route Names"
            Return ReturnValue
        End Try

    End Function
    Private Shared Function localGetDataRouteNames(ByVal CallDirectly As Boolean) As String()

        Dim QueueKey As String
        Dim ResponseObject As ClassNameAndObject


        Try

            CallDirectly = True

            If CallDirectly Or OASRuntime.m_Stopped Then
                ' Builds the status-plus-names array on the calling thread.
                Return localGetDataRouteNamesProcess()
            Else

                'Get the Queue Key
                QueueKey = System.Guid.NewGuid.ToString

                'Add the Job to the Queue
                SyncLock m_DataRouteConfigQueue
                    m_DataRouteConfigQueue.Enqueue(New ClassNameAndObject("localGetDataRouteNames", Nothing, QueueKey))
                End SyncLock

                Do
                    System.Threading.Thread.Sleep(50)
                Loop Until m_DataRouteConfigResponses.ContainsKey(QueueKey)

                ResponseObject = m_DataRouteConfigResponses(QueueKey)
                m_DataRouteConfigResponses.Remove(QueueKey)
                Return ResponseObject.Value

            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localGetDataRouteNames: Main Exception: " & ex.Message)
            Return {"Error", "Error obtaining data route group names"}
        End Try

    End Function
    Private Shared Function localGetDataRouteNamesProcess() As String()

        Dim DataRouteNames As String()
        Dim ReturnValue(1) As String

        Try

            DataRouteNames = {}
            DataRouteNames = DataRoutes.GetDataRouteNames()

            ' A Nothing from GetDataRouteNames is reported as an error, not as an empty list.
            If DataRouteNames Is Nothing Then
                ReturnValue(0) = "Error"
                ReturnValue(1) = "Could not return Data Route Group Names"
                Return ReturnValue
            End If

            ' ReDim with the name count as the upper bound gives one more slot than there are
            ' names, so slot 0 can hold the status. For names {"A","B"}, ReDim 2 gives three slots
            ' and the result {"Success","A","B"}.
            ReDim ReturnValue(DataRouteNames.GetLength(0))
            ReturnValue(0) = "Success"

            ' With no groups the result is just {"Success"}, since there are no names to copy.
            If DataRouteNames.GetLength(0) > 0 Then
                DataRouteNames.CopyTo(ReturnValue, 1)
            End If

            Return ReturnValue

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localGetDataRouteNames: Main Exception: " & ex.Message)
            ' A new two-element array is built because ReturnValue may already have been resized
            ' to the name count by ReDim when the exception was raised.
            ReturnValue = New String(1) {}
            ReturnValue(0) = "Error"
            ReturnValue(1) = "Error obtaining data route group names"
            Return ReturnValue
        End Try

    End Function

    '************************************************************************************************
    '*  <Authenticate(SecUserName, SecPassword)>  
    '*    <AddDataRouteGroupName(Name)> 
    '*      This Function Adds a Data Route Group to the Server
    '************************************************************************************************
    Friend Shared Function SecureAddDataRoute(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal Name As String, ByVal CallDirectly As Boolean, ByVal localMasterOverride As Boolean) As String()

        Dim ErrorCode As String = ""
        Dim ReturnValue(1) As String

        ' When localMasterOverride is True, AndAlso short-circuits and ValidUserID is not called
        ' at all. Otherwise the AddDataRouteGroup permission is required, and a refusal returns
        ' the Error array with ValidUserID's error code.
        Try

            'Validate Valid Security Access for the User
            If Not localMasterOverride AndAlso Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddDataRouteGroup", ErrorCode, False) Then
                ReturnValue(0) = "Error"
                ReturnValue(1) = "Invalid Security Access for Adding Data Route Group" & vbNewLine & vbNewLine & ErrorCode
                Return ReturnValue
            End If

            ' The check for a blank name comes after authentication, in localAddDataRoute.
            Return localAddDataRoute(Name, CallDirectly)

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureAddDataRoute: Main Exception: " & ex.Message)
            ReturnValue(0) = "Error"
            ReturnValue(1) = "Error Adding Data Route Group"
            Return ReturnValue
        End Try

    End Function
    Private Shared Function localAddDataRoute(ByVal Name As String, ByVal CallDirectly As Boolean) As String()

        Dim QueueKey As String                          'Variable to hold the routing key for the job
        Dim ResponseObject As ClassNameAndObject        'Variable to hold the response of the job from the queue system
        Dim ReturnValue(1) As String

        Try
            ' A blank name is rejected before the direct-or-queued choice, so neither path
            ' receives it. A Nothing name is also caught, because VB treats Nothing as equal to an
            ' empty string in this comparison.
            If Name = "" Then
                ReturnValue(0) = "Error"
                ReturnValue(1) = "Cannot Add Data Route Group, Group Name is Blank"
                Return ReturnValue
            End If
            ' Runs on this thread when the caller asked for a direct call or OASRuntime.m_Stopped
            ' is set. Otherwise the add is handed to the job queue and this thread waits for the
            ' answer.
            If CallDirectly Or OASRuntime.m_Stopped Then
                Return localAddDataRouteProcess(Name)
            Else

                'Get the Queue Key
                QueueKey = System.Guid.NewGuid.ToString

                'Add the Job to the Queue
                SyncLock m_DataRouteConfigQueue
                    ' The job name matches this function's name and the payload is the bare Name
                    ' string; the GUID key ties the answer back to this caller.
                    m_DataRouteConfigQueue.Enqueue(New ClassNameAndObject("localAddDataRoute", Name, QueueKey))
                End SyncLock

                ' Polls every 50 ms with no time limit, so this call returns only after an answer
                ' under QueueKey has been placed in m_DataRouteConfigResponses.
                Do
                    System.Threading.Thread.Sleep(50)
                Loop Until m_DataRouteConfigResponses.ContainsKey(QueueKey)

                ' The entry is removed right after it is read, so the dictionary does not keep
                ' answers for finished calls; the job's Value is returned as this function's
                ' String() result.
                ResponseObject = m_DataRouteConfigResponses(QueueKey)
                m_DataRouteConfigResponses.Remove(QueueKey)
                Return ResponseObject.Value
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localAddDataRoute: Main Exception: " & ex.Message)
            ReturnValue = New String(1) {}
            ReturnValue(0) = "Error"
            ReturnValue(1) = "Error Adding Data Route Group"
            Return ReturnValue
        End Try
    End Function
    Private Shared Function localAddDataRouteProcess(ByVal Name As String) As String()

        Dim Result As Boolean                           'Variable to result of the function
        Dim DataRoute As ClassDataRoute                   'Variable to Hold the New Data Route
        Dim ReturnValue(1) As String

        Try

            'Create the Data Route and Add it
            DataRoute = New ClassDataRoute(Name)
            ' Any False from AddDataRoute gives the same "Cannot Add" message; this code does not
            ' tell apart the reasons it refused.
            Result = DataRoutes.AddDataRoute(DataRoute)

            If Result Then
                ' Success is a one-element array while errors have two elements, so callers can
                ' tell the cases apart by length as well as by element 0.
                ReDim ReturnValue(0)
                ReturnValue(0) = "Success"
                Return ReturnValue
            Else
                ReturnValue(0) = "Error"
                ReturnValue(1) = "Cannot Add Data Route Group"
                Return ReturnValue
            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localAddDataRoute: Main Exception: " & ex.Message)
            ' Rebuilt at two elements whatever size ReturnValue had when the exception was raised.
            ReturnValue = New String(1) {}
            ReturnValue(0) = "Error"
            ReturnValue(1) = "Error Adding Data Route Group"
            Return ReturnValue
        End Try

    End Function

    '************************************************************************************************
    '*  <Authenticate(SecUserName, SecPassword)>  
    '*    <AddDataRouteField() -  Add Field to a Given Data Route> 
    '************************************************************************************************
    Friend Shared Function SecureAddDataRouteField(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal DestinationTag As String, ByVal UseSourceTag As Boolean, ByVal SourceTag As String, ByVal SourceDataType As String, ByVal SourceValue As Object, ByVal DelayTime As Double, ByVal Name As String, ByVal CallDirectly As Boolean) As String()

        Dim ErrorCode As String = ""
        Dim ReturnValue(1) As String

        ' Adding one field is checked against the SetDataRouteParameter permission, the same one
        ' used when adding several fields at once.
        Try

            'Validate Valid Security Access for the User
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetDataRouteParameter", ErrorCode, False) Then
                ReturnValue(0) = "Error"
                ReturnValue(1) = "Invalid Security Access for Setting Data Route Group Parameter" & vbNewLine & vbNewLine & ErrorCode
                Return ReturnValue
            End If

            Return localAddDataRouteField(DestinationTag, UseSourceTag, SourceTag, SourceDataType, SourceValue, DelayTime, Name, CallDirectly)

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureAddDataRouteField: Main Exception: " & ex.Message)
            ReturnValue(0) = "Error"
            ReturnValue(1) = "Error Setting Data Route Group Parameter"
            Return ReturnValue
        End Try

    End Function
    Private Shared Function localAddDataRouteField(ByVal DestinationTag As String, ByVal UseSourceTag As Boolean, ByVal SourceTag As String, ByVal SourceDataType As String, ByVal SourceValue As Object, ByVal DelayTime As Double, ByVal Name As String, ByVal CallDirectly As Boolean) As String()

        Dim JobParameters As Object()                   'Variable to hold the parameters for the job
        Dim QueueKey As String                          'Variable to hold the routing key for the job
        Dim ResponseObject As ClassNameAndObject        'Variable to hold the response of the job from the queue system

        Try

            If CallDirectly Or OASRuntime.m_Stopped Then
                ' The direct path converts DelayTime to Integer with CInt, which rounds to the
                ' nearest whole number and sends halves to the even one: 1.5 becomes 2 and 2.5
                ' becomes 2. A value beyond the Integer range throws and ends in the Catch below
                ' with the Error array.
                Return localAddDataRouteFieldProcess(DestinationTag, UseSourceTag, SourceTag, SourceDataType, SourceValue, CInt(DelayTime), Name)
            Else

                'Define the Parameters Array for the Job
                ReDim JobParameters(6)
                ' Slots 0 to 6 follow the parameter order of localAddDataRouteFieldProcess, but
                ' DelayTime is stored here still as a Double; the queued job must be unpacked in
                ' this same order.
                JobParameters(0) = DestinationTag
                JobParameters(1) = UseSourceTag
                JobParameters(2) = SourceTag
                JobParameters(3) = SourceDataType
                JobParameters(4) = SourceValue
                JobParameters(5) = DelayTime
                JobParameters(6) = Name

                'Get the Queue Key
                QueueKey = System.Guid.NewGuid.ToString

                'Add the Job to the Queue
                SyncLock m_DataRouteConfigQueue
                    ' The job name tells the queue side which Process function these seven
                    ' parameters belong to.
                    m_DataRouteConfigQueue.Enqueue(New ClassNameAndObject("localAddDataRouteField", JobParameters, QueueKey))
                End SyncLock

                ' Same 50 ms poll as the other queued calls; the thread blocks until the answer
                ' for QueueKey appears.
                Do
                    System.Threading.Thread.Sleep(50)
                Loop Until m_DataRouteConfigResponses.ContainsKey(QueueKey)

                ResponseObject = m_DataRouteConfigResponses(QueueKey)
                m_DataRouteConfigResponses.Remove(QueueKey)
                Return ResponseObject.Value
            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localAddDataRouteField: Main Exception: " & ex.Message)
            Return {"Error", "Error setting data route parameter value"}
        End Try

    End Function
    Private Shared Function localAddDataRouteFieldProcess(ByVal DestinationTag As String, ByVal UseSourceTag As Boolean, ByVal SourceTag As String, ByVal SourceDataType As String, ByVal SourceValue As Object, ByVal DelayTime As Integer, ByVal Name As String) As String()

        Dim DataRoute As ClassDataRoute                   'Variable to Hold the Data Route 
        Dim ReturnValue(1) As String

        Try

            'Get Data Route
            Try
                ' A lookup that returns Nothing and one that throws both give the same "group does
                ' not exist" answer, and neither case is logged.
                DataRoute = DataRoutes.GetDataRoute(Name)
                If DataRoute Is Nothing Then
                    ReturnValue(0) = "Error"
                    ReturnValue(1) = "Cannot Set Data Route Parameter, Group does not exist"
                    Return ReturnValue
                End If
            Catch ex As Exception
                ReturnValue(0) = "Error"
                ReturnValue(1) = "Cannot Set Data Route Parameter, Group does not exist"
                Return ReturnValue
            End Try

            'Add Data Route Field
            AddDataRouteField(DestinationTag, UseSourceTag, SourceTag, SourceDataType, SourceValue, DelayTime, DataRoute, True)

            'Set Return Value for Success
            ReDim ReturnValue(0)
            ' AddDataRouteField logs and rethrows its own exceptions, so "Success" here means the
            ' group was found and the field was added.
            ReturnValue(0) = "Success"
            Return ReturnValue

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localAddDataRouteField: Main Exception: " & ex.Message)
            ' Reached when AddDataRouteField rethrows. The array is rebuilt at two elements so the
            ' error shape does not depend on how far the Try got.
            ReturnValue = New String(1) {}
            ReturnValue(0) = "Error"
            ReturnValue(1) = "Error setting data route parameter value"
            Return ReturnValue
        End Try

    End Function


    '************************************************************************************************
    '*    <AddDataRouteField() -  Add Field to a Given Data Route> 
    '************************************************************************************************
    Private Shared Sub AddDataRouteField(ByVal DestinationTag As String, ByVal UseSourceTag As Boolean, ByVal SourceTag As String, ByVal SourceDataType As String, ByVal SourceValue As Object, ByVal DelayTime As Integer, ByRef DataRoute As ClassDataRoute, ByVal CallDirectly As Boolean)

        Dim LocalSourceDataType As ClassOASProperties.RouteDataTypes          'Variable to hold the local source data type

        Try

            ' Maps the type name text to the RouteDataTypes enum. The multi-word types accept both
            ' the joined and the spaced spelling, so "LongInteger" and "Long Integer" both give
            ' Long_x_Integer.
            Select Case SourceDataType
                Case "Double"
                    LocalSourceDataType = ClassOASProperties.RouteDataTypes.Double_x_Float
                Case "Single"
                    LocalSourceDataType = ClassOASProperties.RouteDataTypes.Single_x_Float
                Case "SByte"
                    LocalSourceDataType = ClassOASProperties.RouteDataTypes.SByte
                Case "Byte"
                    LocalSourceDataType = ClassOASProperties.RouteDataTypes.Byte
                Case "ShortInteger", "Short Integer"
                    LocalSourceDataType = ClassOASProperties.RouteDataTypes.Short_x_Integer
                Case "UnsignedShortInteger", "Unsigned Short Integer"
                    LocalSourceDataType = ClassOASProperties.RouteDataTypes.Unsigned_x_Short_x_Integer
                Case "Integer"
                    LocalSourceDataType = ClassOASProperties.RouteDataTypes.Integer
                Case "UnsignedInteger", "Unsigned Integer"
                    LocalSourceDataType = ClassOASProperties.RouteDataTypes.Unsigned_x_Integer
                Case "LongInteger", "Long Integer"
                    LocalSourceDataType = ClassOASProperties.RouteDataTypes.Long_x_Integer
                Case "UnsignedLongInteger", "Unsigned Long Integer"
                    LocalSourceDataType = ClassOASProperties.RouteDataTypes.Unsigned_x_Long_x_Integer
                Case "Boolean"
                    LocalSourceDataType = ClassOASProperties.RouteDataTypes.Boolean
                Case "String"
                    LocalSourceDataType = ClassOASProperties.RouteDataTypes.String
                ' Any other text, including an empty or Nothing type, gives Double_x_Float rather
                ' than an error, so a misspelled type is stored as a Double route.
                Case Else
                    LocalSourceDataType = ClassOASProperties.RouteDataTypes.Double_x_Float
            End Select

            'Add Data Route Field
            DataRoute.AddDataRouteField(DestinationTag, UseSourceTag, SourceTag, LocalSourceDataType, SourceValue, DelayTime)

        Catch ex As Exception
            ' The exception is rethrown, so callers can tell that this field was not added.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: AddDataRouteField: Main Exception: " & ex.Message)
            Throw
        End Try

    End Sub

    '************************************************************************************************
    '*  <Authenticate(SecUserName, SecPassword)>  
    '*    <AddDataRouteFields() -  Add Fields to a Given Data Route> 
    '************************************************************************************************
    Friend Shared Function SecureAddDataRouteFields(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal DestinationTags() As String, ByVal UseSourceTags() As Boolean, ByVal SourceTags() As String, ByVal SourceDataTypes() As String, ByVal SourceValues() As Object, ByVal DelayTimes() As Double, ByVal Name As String, ByVal CallDirectly As Boolean) As String()

        Dim ErrorCode As String = ""
        Dim ReturnValue(1) As String

        Try

            'Validate Valid Security Access for the User
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetDataRouteParameter", ErrorCode, False) Then
                ReturnValue(0) = "Error"
                ReturnValue(1) = "Invalid Security Access for Setting Data Route Group Parameter" & vbNewLine & vbNewLine & ErrorCode
                Return ReturnValue
            End If

            ' Authenticated with the same SetDataRouteParameter permission as the single-field
            ' call; the six arrays are passed on as they are.
            Return localAddDataRouteFields(DestinationTags, UseSourceTags, SourceTags, SourceDataTypes, SourceValues, DelayTimes, Name, CallDirectly)

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureAddDataRouteFields: Main Exception: " & ex.Message)
            ReturnValue(0) = "Error"
            ReturnValue(1) = "Error Adding Data Route Fields"
            Return ReturnValue
        End Try

    End Function
    Private Shared Function localAddDataRouteFields(ByVal DestinationTags() As String, ByVal UseSourceTags() As Boolean, ByVal SourceTags() As String, ByVal SourceDataTypes() As String, ByVal SourceValues() As Object, ByVal DelayTimes() As Double, ByVal Name As String, ByVal CallDirectly As Boolean) As String()

        Dim JobParameters As Object()                   'Variable to hold the parameters for the job
        Dim QueueKey As String                          'Variable to hold the routing key for the job
        Dim ResponseObject As ClassNameAndObject        'Variable to hold the response of the job from the queue system

        Try

            If CallDirectly Or OASRuntime.m_Stopped Then
                ' The direct path passes the arrays through unchanged, and DelayTimes stays
                ' Double. The single-field direct path, by contrast, converts its delay to Integer
                ' before the Process call.
                Return localAddDataRouteFieldsProcess(DestinationTags, UseSourceTags, SourceTags, SourceDataTypes, SourceValues, DelayTimes, Name)
            Else

                'Define the Parameters Array for the Job
                ReDim JobParameters(6)
                ' The job holds references to the caller's six arrays plus the group name, in the
                ' Process function's parameter order. The arrays are not copied, so changes the
                ' caller makes to them while waiting would be seen by the job.
                JobParameters(0) = DestinationTags
                JobParameters(1) = UseSourceTags
                JobParameters(2) = SourceTags
                JobParameters(3) = SourceDataTypes
                JobParameters(4) = SourceValues
                JobParameters(5) = DelayTimes
                JobParameters(6) = Name

                'Get the Queue Key
                QueueKey = System.Guid.NewGuid.ToString

                'Add the Job to the Queue
                SyncLock m_DataRouteConfigQueue
                    m_DataRouteConfigQueue.Enqueue(New ClassNameAndObject("localAddDataRouteFields", JobParameters, QueueKey))
                End SyncLock

                ' Blocks with the same 50 ms poll until the answer for this job's key is present.
                Do
                    System.Threading.Thread.Sleep(50)
                Loop Until m_DataRouteConfigResponses.ContainsKey(QueueKey)

                ResponseObject = m_DataRouteConfigResponses(QueueKey)
                m_DataRouteConfigResponses.Remove(QueueKey)
                Return ResponseObject.Value
            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localAddDataRouteFields: Main Exception: " & ex.Message)
            Return {"Error", "Error adding data route fields"}
        End Try

    End Function
    Private Shared Function localAddDataRouteFieldsProcess(ByVal DestinationTags() As String, ByVal UseSourceTags() As Boolean, ByVal SourceTags() As String, ByVal SourceDataTypes() As String, ByVal SourceValues() As Object, ByVal DelayTimes() As Double, ByVal Name As String) As String()

        Dim DataRoute As ClassDataRoute                   'Variable to Hold the Data Route 
        Dim ReturnValue(1) As String

        Try

            'Get Data Route
            Try
                ' As in the single-field case, a missing group and a failed lookup give the same
                ' "group does not exist" answer.
                DataRoute = DataRoutes.GetDataRoute(Name)
                If DataRoute Is Nothing Then
                    ReturnValue(0) = "Error"
                    ReturnValue(1) = "Cannot Set Data Route Parameter, Group does not exist"
                    Return ReturnValue
                End If
            Catch ex As Exception
                ReturnValue(0) = "Error"
                ReturnValue(1) = "Cannot Set Data Route Parameter, Group does not exist"
                Return ReturnValue
            End Try

            'Add Data Route Fields
            AddDataRouteFields(DestinationTags, UseSourceTags, SourceTags, SourceDataTypes, SourceValues, DelayTimes, DataRoute, True)

            'Set Return Value for Success
            ReDim ReturnValue(0)
            ' As in the single-field case, "Success" here means the group was found and the
            ' fields were added.
            ReturnValue(0) = "Success"
            Return ReturnValue

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localAddDataRouteFields: Main Exception: " & ex.Message)
            ' An exception while adding the fields ends here, so the call returns the same Error
            ' message as the single-field path, and the status does not say how many fields were
            ' added before the failure.
            ReturnValue = New String(1) {}
            ReturnValue(0) = "Error"
            ReturnValue(1) = "Error setting data route parameter value"
            Return ReturnValue
        End Try

    End Function

#End Region

End Class
