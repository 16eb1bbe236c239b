''' <summary>
''' A three-state table check result in which Unknown is kept apart from Missing.
''' </summary>
Friend Enum SnowflakeTableState
    Exists
    Missing
    Unknown
End Enum
