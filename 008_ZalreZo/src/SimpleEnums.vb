''' <summary>
''' Write results recorded with SetWriteTagsResult: 0 is a good write; 9 is the code the other
''' write paths record for an unknown tag or parameter.
''' </summary>
Friend Class SimpleEnums

    Friend Enum WriteTagResult
        Good = 0
        Bad = 9
    End Enum

End Class
