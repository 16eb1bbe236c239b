' Snapshot of live error counters, an efficiency figure, flagged array names and per-name size
' limits; it holds data only.
Imports System
Imports System.Collections.Generic

Public Class CipRealTimeStats
    Property ServiceErrors As Integer
    Property PartialTransfers As Integer
    Property BulkReadFailures As Integer
    Property CommunicationEfficiency As Double
    Property LastErrorTime As DateTime
    Property ProblematicBooleanArrays As List(Of String)
    Property RecommendedMaxSizes As Dictionary(Of String, Integer)
End Class
