Imports System.Threading
Imports Microsoft.AspNetCore.Mvc

Friend Module RESTServiceModule

    ''' <summary>
    ''' State of the web request currently being processed (WebHMI or REST).
    ''' 
    '''   - SessionCred : the per-request credential passed in the request data.
    '''   - RemoteCred  : the credential that replaces SessionCred when the call is
    '''     routed through a link node.
    ''' 
    ''' Rejected and RejectMessage record an "Invalid Security Access" answer from the
    ''' host so the caller can abort.
    ''' </summary>
    Friend Class LDCRequestState
        Public SessionCred As String
        Public RemoteCred As String
        Public Rejected As Boolean
        Public RejectMessage As String = ""
    End Class

    ''' <summary>
    ''' AsyncLocal keeps each request's state flowing through its own awaits without reaching
    ''' concurrent requests. When Value is Nothing, GetLDCData skips both the swap and rejection
    ''' tracking.
    ''' </summary>
    Friend ReadOnly LDCRequest As New AsyncLocal(Of LDCRequestState)

    ''' <summary>
    ''' Translates a raw "[FALSE]" error string obtained from the engine into an
    ''' appropriate HTTP status: "Does not exist" -> 404, "Invalid Security Access"
    ''' -> 401. <paramref name="missingWhenObtainFails"/> additionally maps
    ''' "Error obtaining" to 404 for GET-style lookup endpoints where a failed object
    ''' retrieval means the resource is absent. Returns Nothing when the error should
    ''' not be mapped.
    ''' </summary>
    Friend Function MapEngineError(ByVal errorString As String, Optional ByVal missingWhenObtainFails As Boolean = False) As IActionResult
        ' A Nothing message is treated as empty. Matching is case-insensitive. The security
        ' check runs first, so a message with both phrases maps to 401.
        Dim s As String = If(errorString, "").ToLowerInvariant
        If s.Contains("invalid security access") Then Return New UnauthorizedResult
        If s.Contains("does not exist") Then Return New NotFoundResult
        If missingWhenObtainFails AndAlso s.Contains("error obtaining") Then Return New NotFoundResult
        Return Nothing
    End Function

    Friend Function GetLDCData(ByVal operation As String, ByVal requestData() As Object, ByVal networknode As String, ByVal ldc As String) As Object()
        Dim st As LDCRequestState = LDCRequest.Value
        Dim hasLinkNode As Boolean = Not String.IsNullOrEmpty(ldc)
        ' Swap the per-request session credential for the remote credential, but only
        ' when the call is routed through a link node; otherwise the session
        ' credential is kept.
        If st IsNot Nothing AndAlso st.RemoteCred IsNot Nothing AndAlso hasLinkNode AndAlso requestData IsNot Nothing AndAlso requestData.Length > 2 AndAlso TypeOf requestData(2) Is String AndAlso CStr(requestData(2)) = st.SessionCred Then
            ' The array is copied before the swap so the caller's array keeps the session
            ' credential.
            requestData = DirectCast(requestData.Clone(), Object())
            requestData(2) = st.RemoteCred
        End If
        Dim rec() As Object = GetLDCDataCore(operation, requestData, networknode, ldc)
        ' Only the first rejection in a request is recorded; later rejections leave
        ' RejectMessage unchanged.
        If st IsNot Nothing AndAlso hasLinkNode AndAlso Not st.Rejected Then
            Dim reject As String = HostRejection(rec)
            If reject IsNot Nothing Then
                st.Rejected = True
                st.RejectMessage = reject
            End If
        End If
        Return rec
    End Function

    ''' <summary>
    ''' Returns the first reply string containing "Invalid Security Access". Only the first
    ''' three items at each level are examined, including inside nested Object() arrays.
    ''' </summary>
    Private Function HostRejection(ByVal rec() As Object) As String
        If rec Is Nothing Then Return Nothing
        For Each r As Integer In {0, 1, 2}
            ' Replies shorter than three items are scanned as far as they go.
            If r > rec.Length - 1 Then Exit For
            Dim item As Object = rec(r)
            If TypeOf item Is String Then
                Dim t As String = CStr(item)
                If t.IndexOf("Invalid Security Access", StringComparison.OrdinalIgnoreCase) >= 0 Then Return t
            ElseIf TypeOf item Is Object() Then
                Dim h As String = HostRejection(CType(item, Object()))
                If h IsNot Nothing Then Return h
            End If
        Next
        Return Nothing
    End Function

    Private Function GetLDCDataCore(ByVal operation As String, ByVal requestData() As Object, ByVal networknode As String, ByVal ldc As String) As Object()
        Dim rec As Object()
        ' An empty or "localhost" node is served in-process. With a link node the request is
        ' wrapped as {2, 1, ldc, "", operation, requestData}; otherwise it is {1, operation,
        ' requestData}.
        If networknode = "" Or networknode = "localhost" Then
            If ldc <> "" Then
                rec = ClassByteConvert.FromByte(FENREVELNetwork.SecureWCFOPCSystems(ClassByteConvert.ToByte(New Object() {2, 1, ldc, "", operation, requestData}), False, False, False, "", "", ""))
            Else
                rec = ClassByteConvert.FromByte(FENREVELNetwork.SecureWCFOPCSystems(ClassByteConvert.ToByte(New Object() {1, operation, requestData}), False, False, False, "", "", ""))
            End If
        Else
            rec = ClassByteConvert.FromByte(FENREVELNetwork.SecureDirectWCFOPCSystems(networknode, ldc, ClassByteConvert.ToByte(New Object() {1, operation, requestData})))
        End If
        Return rec
    End Function

End Module
