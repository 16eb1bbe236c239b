Imports System.Collections.Generic
Imports NormeTra.UaBase
Imports NormeTra.UaServer

''' <summary>
''' Node manager of the engine's OPC UA server: a folder under Objects holding one variable per
''' engine tag (its Value parameter). Reads come from the engine's tag values, writes go through
''' the engine's client tags with the OPC UA transaction, which completes them.
''' </summary>
Friend Class LargeArrayNodeManager
    Inherits BaseNodeManager

    ' Value handle type of the tag variables: reads and writes of their Value come to this class.
    Private Const TagValueHandle As UInteger = NodeHandleType.Internal

    Private ReadOnly m_ClientTags As New ClassClientTags("OPCUA")
    Private m_UserName As String = ""
    Private m_EncryptedPassword As String = ""

    Public Sub New(server As ServerManager)
        MyBase.New(server, OEMSettings.OEM_OPC_UA_Server_Node_Namespace & "/Tags")
        UpdateUser()
    End Sub

    Public Overrides Sub Startup()
        MyBase.Startup()
        Try
            m_ClientTags.RuntimeActive = True
            Dim ns As UShort = DefaultNamespaceIndex
            Dim folderId As New NodeId("Tags", ns)
            CreateObject(Server.DefaultRequestContext, New CreateObjectSettings() With {
                .ParentNodeId = ObjectIds.ObjectsFolder,
                .ReferenceTypeId = ReferenceTypeIds.Organizes,
                .RequestedNodeId = folderId,
                .BrowseName = New QualifiedName("Tags", ns),
                .DisplayName = New LocalizedText("Tags"),
                .TypeDefinitionId = ObjectTypeIds.FolderType
            })
            ' every tag of the engine, by its full path; the rights of the user are checked on each read and write
            For Each TagName As String In OASTags.Tags_GetTagNames("", "", "", True, False, True)
                Dim FullTagPath As String = TagName & ".Value"
                CreateVariable(Server.DefaultRequestContext, New CreateVariableSettings() With {
                    .ParentNodeId = folderId,
                    .ReferenceTypeId = ReferenceTypeIds.Organizes,
                    .RequestedNodeId = New NodeId(FullTagPath, ns),
                    .BrowseName = New QualifiedName(TagName, ns),
                    .DisplayName = New LocalizedText(TagName),
                    .TypeDefinitionId = VariableTypeIds.BaseDataVariableType,
                    .DataType = DataTypeIds.BaseDataType,
                    .AccessLevel = AccessLevels.CurrentReadOrWrite,
                    .ValueType = TagValueHandle,
                    .ValueData = FullTagPath
                })
            Next
        Catch ex As Exception
            If m_LogErrors Then LogError("LargeArrayNodeManager: Startup: " & ex.Message)
        End Try
    End Sub

    ''' <summary>The user whose rights apply to the reads and writes (password as the client sent it).</summary>
    Friend Sub SetUser(UserName As String, Password As String)
        Dim SecurityEncrypt As New ClassSecEncrypt(ClassSecurities.PasswordEncryptionKey)
        SetUserEncrypted(UserName, SecurityEncrypt.EncryptData(Password))
    End Sub

    ''' <summary>Back to the service's user after its settings change.</summary>
    Friend Sub UpdateUser()
        SetUserEncrypted(ServiceUserName, EncryptedServicePassword)
    End Sub

    Private Sub SetUserEncrypted(UserName As String, EncryptedPassword As String)
        SyncLock m_ClientTags
            m_UserName = UserName
            m_EncryptedPassword = EncryptedPassword
            m_ClientTags.UserName = UserName
            m_ClientTags.EncrPassword = EncryptedPassword
        End SyncLock
    End Sub

    Protected Overrides Function Read(context As RequestContext, nodeHandle As NodeAttributeHandle, indexRange As String, dataEncoding As QualifiedName) As DataValue
        If nodeHandle.Type <> TagValueHandle Then Return MyBase.Read(context, nodeHandle, indexRange, dataEncoding)
        Try
            Dim FullTagPath As String = CStr(nodeHandle.UserData)
            Dim UseCacheID As Boolean
            If OASSecurity.Securities.CheckReadTags(m_UserName, m_EncryptedPassword, {FullTagPath}, Nothing, "", True, False, UseCacheID).Length = 0 Then
                Return New DataValue(StatusCodes.BadUserAccessDenied)
            End If
            Dim TagParameter As ClassParameter = OASTags.GetTag_Parameter_ByFullTagPath(FullTagPath, False, True)
            If TagParameter Is Nothing Then Return New DataValue(StatusCodes.BadNodeIdUnknown)
            Return New DataValue(New [Variant](TagParameter.Value), If(TagParameter.Quality, StatusCodes.Good, StatusCodes.Bad), TagParameter.TimeStamp.ToUniversalTime(), DateTime.UtcNow)
        Catch ex As Exception
            Return New DataValue(StatusCodes.BadInternalError)
        End Try
    End Function

    ' tag values are queued here and written in the transaction's Write below
    Protected Overrides Function Write(context As RequestContext, nodeHandle As NodeAttributeHandle, indexRange As String, value As DataValue) As StatusCode?
        If nodeHandle.Type <> TagValueHandle Then Return MyBase.Write(context, nodeHandle, indexRange, value)
        Return Nothing
    End Function

    Protected Overrides Sub Write(context As RequestContext, transaction As TransactionHandle, operationHandles As IList(Of NodeAttributeOperationHandle), settings As IList(Of WriteValue))
        Dim dataTransaction As DataTransactionHandle = CType(transaction, DataTransactionHandle)
        For ii As Integer = 0 To operationHandles.Count - 1
            If operationHandles(ii).NodeHandle.Type <> TagValueHandle Then
                CType(transaction.Callback, WriteCompleteEventHandler).Invoke(operationHandles(ii), transaction.CallbackData, StatusCodes.BadNodeIdUnknown, False)
                Continue For
            End If
            Dim FullTagPath As String = CStr(operationHandles(ii).NodeHandle.UserData)
            ' the network node completes the write through the transaction's WriteCompleteEventHandler
            m_ClientTags.WriteValueWithGuid(FullTagPath, settings(ii).Value.Value, New ClassOPCUAWriteData(dataTransaction, operationHandles(ii)), False, 0, "")
        Next
    End Sub

End Class
