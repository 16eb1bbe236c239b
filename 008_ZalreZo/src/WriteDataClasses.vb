''' <summary>
''' Holds the data for queued tag writes, each with operator name, encrypted password, tag and
''' value. ClassWriteValue adds an optional timestamp, event data and OPC quality, which defaults to
''' 192 when not given. HasTimeStamp is set by the constructors taking a date, and by the event
''' constructor only if its flag is True. HasEventData is set only by that event constructor.
''' ClassWriteValueWithGuid carries a ClassOPCUAWriteData with it. ClassWriteValueWithResult and
''' ClassIndexAndGuid carry a write index and guid pair, the same pair ClassOPCUAWriteData also
''' holds.
''' </summary>
Public Class ClassWriteValue

    Friend Tag As String
    Friend Value As Object
    Friend TimeStamp As Date
    Friend HasTimeStamp As Boolean
    Friend HasEventData As Boolean
    Friend OperatorName As String
    Friend EncryptedPassword As String
    Friend EventDescription As String
    Friend EventPriority As Integer
    Friend EventGroup As String
    Friend IncludeQuality As Boolean
    Friend OPCQuality As Short

    Public Sub New(ByVal SetOperatorName As String, ByVal SetEncryptedPassword As String, ByVal SetTag As String, ByVal SetValue As Object, Optional ByVal localIncludeQuality As Boolean = False, Optional ByVal localOPCQuality As Short = 192)
        OperatorName = SetOperatorName
        EncryptedPassword = SetEncryptedPassword
        Tag = SetTag
        Value = SetValue
        IncludeQuality = localIncludeQuality
        OPCQuality = localOPCQuality
    End Sub
    Public Sub New(ByVal SetOperatorName As String, ByVal SetEncryptedPassword As String, ByVal SetTag As String, ByVal SetValue As Object, ByVal SetTimeStamp As Date, Optional ByVal localIncludeQuality As Boolean = False, Optional ByVal localOPCQuality As Short = 192)
        Try
            OperatorName = SetOperatorName
            EncryptedPassword = SetEncryptedPassword
            Tag = SetTag
            Value = SetValue
            TimeStamp = SetTimeStamp
            HasTimeStamp = True
            IncludeQuality = localIncludeQuality
            OPCQuality = localOPCQuality
        Catch ex As Exception
            If m_LogErrors Then LogError("ClassWriteValue: New: Main Exception: " & ex.Message)
        End Try
    End Sub
    Public Sub New(ByVal SetOperatorName As String, ByVal SetEncryptedPassword As String, ByVal SetTag As String, ByVal SetValue As Object, ByVal SetHasTimeStamp As Boolean, ByVal SetTimeStamp As Date, ByVal SetEventDescription As String, ByVal SetEventPriority As Integer, ByVal SetEventGroup As String, Optional ByVal localIncludeQuality As Boolean = False, Optional ByVal localOPCQuality As Short = 192)
        Try
            OperatorName = SetOperatorName
            EncryptedPassword = SetEncryptedPassword
            Tag = SetTag
            Value = SetValue
            If SetHasTimeStamp = True Then
                HasTimeStamp = True
                TimeStamp = SetTimeStamp
            End If
            EventDescription = SetEventDescription
            EventPriority = SetEventPriority
            EventGroup = SetEventGroup
            HasEventData = True
            IncludeQuality = localIncludeQuality
            OPCQuality = localOPCQuality
        Catch ex As Exception
            If m_LogErrors Then LogError("ClassWriteValue: New: Main Exception: " & ex.Message)
        End Try
    End Sub

End Class
Public Class ClassWriteValueWithGuid

    Friend Tag As String
    Friend Value As Object
    Friend TheOPCUAWriteData As ClassOPCUAWriteData
    Friend OperatorName As String
    Friend EncryptedPassword As String

    Public Sub New(ByVal SetOperatorName As String, ByVal SetEncryptedPassword As String, ByVal SetTag As String, ByVal SetValue As Object, ByVal SetOPCUAWriteData As ClassOPCUAWriteData)
        OperatorName = SetOperatorName
        EncryptedPassword = SetEncryptedPassword
        Tag = SetTag
        Value = SetValue
        TheOPCUAWriteData = SetOPCUAWriteData
    End Sub

End Class
Public Class ClassWriteValueWithResult
    Friend Tag As String
    Friend Value As Object
    Friend TimeStamp As Date
    Friend HasTimeStamp As Boolean
    Friend WriteIndex As Integer
    Friend WriteTagsGuid As String
    Friend OperatorName As String
    Friend EncryptedPassword As String

    Public Sub New(ByVal SetOperatorName As String, ByVal SetEncryptedPassword As String, ByVal SetTag As String, ByVal SetValue As Object, ByVal SetWriteIndex As Integer, ByVal SetWriteTagsGuid As String)
        OperatorName = SetOperatorName
        EncryptedPassword = SetEncryptedPassword
        Tag = SetTag
        Value = SetValue
        WriteIndex = SetWriteIndex
        WriteTagsGuid = SetWriteTagsGuid
    End Sub
    Public Sub New(ByVal SetOperatorName As String, ByVal SetEncryptedPassword As String, ByVal SetTag As String, ByVal SetValue As Object, ByVal SetTimeStamp As Date, ByVal SetWriteIndex As Integer, ByVal SetWriteTagsGuid As String)
        OperatorName = SetOperatorName
        EncryptedPassword = SetEncryptedPassword
        Tag = SetTag
        Value = SetValue
        TimeStamp = SetTimeStamp
        HasTimeStamp = True
        WriteIndex = SetWriteIndex
        WriteTagsGuid = SetWriteTagsGuid
    End Sub

End Class
Public Class ClassIndexAndGuid
    Friend WriteIndex As Integer
    Friend WriteTagsGuid As String
    Public Sub New(ByVal SetWriteIndex As Integer, ByVal SetWriteTagsGuid As String)
        WriteIndex = SetWriteIndex
        WriteTagsGuid = SetWriteTagsGuid
    End Sub

End Class
