' Declares a parameterless delegate on the runtime class and a tag-data subtype that copies a
' source tag's fields and adds a publish id and an optional topic.
Partial Public Class ClassDriverInterfaceRuntime


    Public Delegate Sub StartSerialSlaveMethod()

End Class

Friend NotInheritable Class ClassKafkaPublishTagData
    Inherits ClassClientTagData

    Friend ReadOnly PublishId As String
    Friend ReadOnly PublishTopic As String


    Friend Sub New(Source As ClassClientTagData, Id As String, Optional Topic As String = Nothing)

        MyBase.New(Source.TagName, Source.Value, Source.Quality, Source.TimeStamp, Source.OPCQuality)
        Me.PublishId = Id
        ' PublishTopic stays Nothing when the caller passes no topic.
        Me.PublishTopic = Topic

    End Sub

End Class
