''' <summary>
''' Named result codes of WriteTagsWithResults (the integers SetWriteTagsResult records per
''' tag). The other codes are written as plain numbers at their call sites; the oBIX server's
''' ObixServerWrites.ResultText/ReasonOf reads them all back (0 written, 6 no confirmation in
''' time, 7 the user may not write the tag, 8/9 no such tag, 10-25 the engine's or driver's
''' reasons).
''' </summary>
Friend Class ClassWriteTagsResults

    Friend Enum BadResultEnum As Integer
        ''' <summary>The user's security group may not write the tag.</summary>
        Security = 7
    End Enum

End Class
