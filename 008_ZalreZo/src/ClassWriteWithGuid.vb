''' <summary>
''' Holds one tag write: the tag, the value and the OPC UA write data. It also holds a
''' UseWriteTagsResult flag with an index and a GUID string, and the constructor stores all six
''' arguments unchanged.
''' </summary>
Friend Class ClassWriteWithGuid
    Friend TagToWrite As String
    Friend ValueToWrite As Object
    Friend TheOPCUAWriteData As ClassOPCUAWriteData
    Friend UseWriteTagsResult As Boolean
    Friend writeTagsIndex As Integer
    Friend writeTagsGuid As String

    Public Sub New(ByVal NewTagToWrite As String, ByVal NewValueToWrite As Object, ByVal NewOPCUAWriteData As ClassOPCUAWriteData, ByVal NewUseWriteTagsResult As Boolean, ByVal NewwriteTagsIndex As Integer, ByVal NewwriteTagsGuid As String)
        Me.TagToWrite = NewTagToWrite
        Me.ValueToWrite = NewValueToWrite
        Me.TheOPCUAWriteData = NewOPCUAWriteData
        Me.UseWriteTagsResult = NewUseWriteTagsResult
        Me.writeTagsIndex = NewwriteTagsIndex
        Me.writeTagsGuid = NewwriteTagsGuid
    End Sub
End Class
