' Stores, reads and removes named custom objects as text through the OPC systems object calls. The
' work runs on the local node or, when a network node or ldc name is given, through GetLDCData on
' the target. Each method builds its request from the session credentials and the object name,
' chooses local or remote with the same test, and either wraps the outcome in a Messages.Response
' or returns the stored text.
Namespace CalraRen
Public Class CustomObjectControllerCore
    Public Shared Function SetCustomObject(session As WebRESTSession, obj As IO.Stream, objname As String, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As Messages.Response
        ' The whole request body is read into one string, which is sent as the third element after
        ' the set type and the name.
        Dim osr As New IO.StreamReader(obj)
        Dim objdata As Object() = {eSetTypes.SetValue,
                                   objname,
                                   osr.ReadToEnd()}
        Dim objvals As Object
        ' The local path is used only when both networknode and ldc are blank; if either is set,
        ' the call is routed remotely.
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            objvals = OASNetwork.SecureSetOPCSystemsObject(session.Username, session.CryptPassword, "CustomObjectSetValue", objdata)
        Else
            ' The remote argument array mirrors the local call, with an empty string in the slot
            ' where the local call passes the username.
            objvals = GetLDCData("SecureSetOPCSystemsObject", {RESTServiceModule.eOASIsCentral.OASISNOTCENTRAL, "", session.CryptPassword, "CustomObjectSetValue", objdata}, networknode, ldc)
        End If

        Dim resp As New Messages.Response With {
                .status = "OK",
                .messages = New List(Of String)({"CREATE COMPLETE"})
            }
        ' The reply starts as OK and switches to ERROR, carrying the second element as its
        ' message, only when the result is an array whose first element is "Error".
        If IsArray(objvals) Then
            If CStr(DirectCast(objvals, Object())(0)) = "Error" Then
                resp.status = "ERROR"
                resp.messages = New List(Of String)({CStr(DirectCast(objvals, Object())(1))})
            End If
        End If
        Return resp
    End Function

    Public Shared Function GetCustomObject(session As WebRESTSession, objname As String, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As String
        Dim ply As Object
        Dim response As String = Nothing
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            ' The object name is appended to the command string rather than sent as separate data.
            ply = OASNetwork.SecureGetOPCSystemsObject(session.Username, session.CryptPassword, "CustomObjectGetValue" & objname, eIsCentral.OASISNOTCENTRAL)
        Else
            ply = GetLDCData("SecureGetOPCSystemsObject", {RESTServiceModule.eOASIsCentral.OASISNOTCENTRAL, "", session.CryptPassword, "CustomObjectGetValue" & objname}, networknode, ldc)
        End If

        If Not ply Is Nothing Then
            Dim res As Object() = CType(ply, Object())
            ' A reply shorter than two elements gives Nothing, and a status other than "Success"
            ' also leaves response as Nothing.
            If res Is Nothing OrElse res.Length < 2 Then
                Return Nothing
            End If
            If DirectCast(res(0), String) = "Success" Then response = DirectCast(res(1), String)
        Else
            Return Nothing
        End If

        Return response
    End Function
    Public Shared Function DeleteCustomObject(session As WebRESTSession, objname As String, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As Messages.Response
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            ' The result of this call is not inspected, so the method reports OK whatever the
            ' outcome.
            OASNetwork.SecureSetOPCSystemsObject(session.Username, session.CryptPassword, "CustomObjectDeleteValue", objname)
        Else
            GetLDCData("SecureSetOPCSystemsObject", {RESTServiceModule.eOASIsCentral.OASISNOTCENTRAL, "", session.CryptPassword, "CustomObjectDeleteValue", objname}, networknode, ldc)
        End If
        Dim resp As New Messages.Response With {
                .status = "OK",
                .messages = New List(Of String)({"CLEAR COMPLETE"})
            }
        Return resp
    End Function
    Public Shared Function DeleteCustomObjects(session As WebRESTSession, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As Messages.Response
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            ' Clears all custom objects; the remote array carries no data element after the
            ' command.
            OASNetwork.SecureSetOPCSystemsObject(session.Username, session.CryptPassword, "CustomObjectClear", Nothing)
        Else
            GetLDCData("SecureSetOPCSystemsObject", {RESTServiceModule.eOASIsCentral.OASISNOTCENTRAL, "", session.CryptPassword, "CustomObjectClear"}, networknode, ldc)
        End If
        Dim resp As New Messages.Response With {
                .status = "OK",
                .messages = New List(Of String)({"CLEAR COMPLETE"})
            }
        Return resp
    End Function
End Class
End Namespace
