'========================================================================================================================================
'supporting class for usage tracking
Friend Class FeatureRecord
    ''' <summary>
    ''' FirstSeen is a String, so this class enforces no date format.
    ''' </summary>
    Public Property FirstSeen As String
    Public Property Source As String
End Class
'----------------------------------------------------------------------------------------------------------------------------------------
