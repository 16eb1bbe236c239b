''' <summary>
''' The codes a log collection client and the log host data (ClassLogHostData) exchange in the
''' header and data arrays: slot 6 holds the logging type, slot 2 the state of the data.
''' </summary>
Public Class ClassLogCollections

    ''' <summary>
    ''' How a collection logs: every LoggingRate seconds, on each change, on each change past the
    ''' client's filter, or as snapshots that are sent and then started over.
    ''' </summary>
    Public Enum LoggingType
        Continuous = 0
        OnChange = 1
        OnChangeFiltered = 2
        SnapShot = 3
    End Enum

    ''' <summary>Slot 2 of a header or data array: 0 complete, 1 incomplete, 2 extra.</summary>
    Public Enum DataState
        Complete = 0
        Incomplete = 1
        Extra = 2
    End Enum

End Class
