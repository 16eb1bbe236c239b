''' <summary>Small codes without a more specific meaning.</summary>
Public NotInheritable Class SimpleEnums

    ''' <summary>A write-tags result (SetWriteTagsResult) that only tells success from failure.</summary>
    Public Enum WriteTagResult
        Good = 0
        Bad = 1
    End Enum

End Class
