'One cell of the consequence × response-time matrix. PriorityClassRank = -1
'means "not an alarm".
<Serializable>
Public Class AlarmMatrixCell
    Public Property SeverityRank As Integer = 0
    Public Property ResponseBandRank As Integer = 0
    ''' <summary>
    ''' Defaults to -1, so a cell built without setting this reads as "not an alarm", which
    ''' Validate accepts only under a level that is not alarm-worthy.
    ''' </summary>
    Public Property PriorityClassRank As Integer = -1
End Class

'The plant's alarm philosophy: consequence levels, response-time bands,
'priority classes and the matrix that links them.
<Serializable>
Public Class AlarmPhilosophyConfig
    Public Property SchemaVersion As Integer = 1
    ''' <summary>
    ''' SaveConfig overwrites this with one more than the stored version, so a value set by the
    ''' caller is not kept.
    ''' </summary>
    Public Property Version As Integer = 1
    Public Property Provenance As String = "DefaultScale"
    Public Property SeverityLevels As List(Of AlarmSeverityLevel) = New List(Of AlarmSeverityLevel)
    Public Property ResponseBands As List(Of AlarmResponseBand) = New List(Of AlarmResponseBand)
    Public Property PriorityClasses As List(Of AlarmPriorityClass) = New List(Of AlarmPriorityClass)
    Public Property Matrix As List(Of AlarmMatrixCell) = New List(Of AlarmMatrixCell)
    Public Property ReviewedBy As String = ""
    Public Property ReviewedByRoles As String = ""
    Public Property ReviewedDate As DateTime = DateTime.MinValue
    Public Property Notes As String = ""
End Class
