'========================================================================================================================================
'supporting class for usage tracking
Friend Class UsageLedgerState
    ''' <summary>
    ''' SchemaVersion defaults to 1 for each new instance.
    ''' </summary>
    Public Property SchemaVersion As Integer = 1
    Public Property EngineFirstSeen As String
    ''' <summary>
    ''' Features starts as Nothing until a dictionary is assigned.
    ''' </summary>
    Public Property Features As Dictionary(Of String, FeatureRecord)
End Class
'----------------------------------------------------------------------------------------------------------------------------------------
