''' <summary>
''' Named result codes of WriteTagsWithResults (the integers SetWriteTagsResult records per
''' tag). The other codes are written as plain numbers at their call sites (0 written, 5
''' exception, 6 no result in time, 8 no such tag, 9 not writable, 10 internal error, 11-14,
''' 20-25 driver outcomes); Security takes code 1, which no other outcome uses.
''' </summary>
Friend Class ClassWriteTagsResults

    Friend Enum BadResultEnum As Integer
        ''' <summary>The user's security group may not write the tag.</summary>
        Security = 1
    End Enum

End Class
