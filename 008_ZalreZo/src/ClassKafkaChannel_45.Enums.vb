' Declares three private enumerations nested in the channel class: a schema-site result, where a
' send came from, and a class of send failure.
Option Strict On
Option Explicit On

Partial Public Class ClassKafkaChannel_45 : Implements IDriverChannel

    Private Enum SchemaSiteResult
        NotUsed
        Ready
        Degraded
        SiteCondemned
        HardFault
    End Enum

    Private Enum SendOrigin
        Live
        FileDrain
        QueueDrain
    End Enum

    Private Enum SendFailureClass
        Transient
        Persistent
        Poison
    End Enum

End Class
