' One queued tag setup for an OPC UA driver interface: the driver interface name and a copy of
' its tags, taken when the runtime hands them to ClassDriverInterfaceOPCUAMaster.TagConfigChange.
' The copy is made at once, so later changes to the runtime's dictionary do not reach a setup
' that is still waiting in the queue.
Friend Class ClassDriverInterfaceAutomatedSolutionsTagConfig
    Friend DriverInterfaceName As String
    Private ReadOnly m_TagNames As String()
    Private ReadOnly m_TagsAndDelegates As ClassDriverInterfaceTagAndDelegate()

    Friend Sub New(ByVal NewName As String, ByVal TagConfigs As Dictionary(Of String, Object))
        DriverInterfaceName = NewName
        Dim names As New List(Of String)
        Dim tags As New List(Of ClassDriverInterfaceTagAndDelegate)
        If TagConfigs IsNot Nothing Then
            For Each entry As KeyValuePair(Of String, Object) In TagConfigs
                names.Add(entry.Key)
                tags.Add(DirectCast(entry.Value, ClassDriverInterfaceTagAndDelegate))
            Next
        End If
        m_TagNames = names.ToArray
        m_TagsAndDelegates = tags.ToArray
    End Sub

    ' Slot 0 holds the tag names and slot 1 the matching tag-and-delegate entries, in the same order.
    Friend Function GetTagConfigAll() As Object()
        Return New Object() {m_TagNames, m_TagsAndDelegates}
    End Function
End Class
