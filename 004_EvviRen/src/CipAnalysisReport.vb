' Holds CIP error counters, recent error patterns and a per-type error breakdown, with no logic of
' its own.
Imports System
Imports System.Collections.Generic

Public Class CipAnalysisReport
    Property ServiceErrors As Integer
    Property InvalidOperationExceptions As Integer
    Property TimeoutErrors As Integer
    Property ReadFailures As Integer
    Property PartialTransfers As Integer
    Property BulkReadFailures As Integer
    Property ProblematicArrays As Integer
    ''' <summary>
    ''' This list and the dictionary below start as Nothing until the report's builder assigns them.
    ''' </summary>
    Property RecentPatterns As List(Of CipErrorPattern)
    Property GeneratedAt As DateTime
    Property ErrorBreakdown As Dictionary(Of String, Integer)
End Class
