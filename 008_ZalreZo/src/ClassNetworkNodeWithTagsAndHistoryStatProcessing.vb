''' <summary>
''' Nothing keeps ListOfTags and ListOfStatProcessing the same length or in step.
''' </summary>
Public Class ClassNetworkNodeWithTagsAndHistoryStatProcessing

    ''' <summary>
    ''' Name of the Networknode
    ''' </summary>
    Friend NetworkNode As String

    ''' <summary>
    ''' Name of the PC where the SCADA Service is running.
    ''' </summary>
    Friend RemoteSCADAHostName As String

    ''' <summary>
    ''' List of Tags that have to be found in one NetworkNode
    ''' </summary>
    Friend ListOfTags As New List(Of String)

    ''' <summary>
    ''' List of the Tag StatProcessing info
    ''' </summary>
    Friend ListOfStatProcessing As New List(Of String)


    ''' <summary>
    ''' Both lists start empty and are never touched by this constructor.
    ''' </summary>
    Public Sub New(ByVal NewNetworkNode As String, ByVal NewRemoteSCADAHostName As String)

        ' Copy variables
        NetworkNode = NewNetworkNode
        RemoteSCADAHostName = NewRemoteSCADAHostName

    End Sub

End Class
