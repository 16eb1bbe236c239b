' Bundles an OPC UA server transaction handle and a node-attribute operation handle for one write,
' plus an index and guid pair used when that write must report a result.
Imports System
Public Class ClassOPCUAWriteData

    Friend transaction As NormeTra.UaServer.DataTransactionHandle
    Friend operationHandle As NormeTra.UaServer.NodeAttributeOperationHandle
    Friend okToUse As Boolean = False
    Friend UseWriteTagsResult As Boolean = False
    Friend writeTagsIndex As Integer = 0 'used for writing value with result
    Friend writeTagsGuid As String = "" 'used for writing value with result

    Public Sub New()
    End Sub
    Public Sub New( _
        ByVal Settransaction As NormeTra.UaServer.DataTransactionHandle, _
        ByVal SetoperationHandle As NormeTra.UaServer.NodeAttributeOperationHandle)
        transaction = Settransaction
        operationHandle = SetoperationHandle
        ' okToUse is set only here, so an instance built with the parameterless constructor stays
        ' marked unusable.
        okToUse = True
    End Sub

End Class
