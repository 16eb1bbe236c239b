Namespace CalraRen
Public Class ConfigSchema
    ''' <summary>
    ''' Defaults to "1.0" unless the producer sets it.
    ''' </summary>
    Public Property schemaVersion As String = "1.0"
    Public Property configType As String
    Public Property overview As OverviewBlock
    Public Property driverOverview As OverviewBlock ' optional per-driver guidance
    ''' <summary>
    ''' Starts as an empty list, so a schema with no fields serializes as an empty list rather than
    ''' null.
    ''' </summary>
    Public Property fields As List(Of SchemaField) = New List(Of SchemaField)
End Class

Public Class OverviewStep
    Public Property title As String
    Public Property detail As String
    ' Optional: name of a schema field (union-wide) whose UI anchor ("sq-<name>")
    ' the app should navigate to when this step is tapped. Used to wire the
    ' overview checklist into the config editor. Null/absent = not navigable.
    Public Property section As String
End Class

Public Class OverviewBlock
    Public Property summary As String
    Public Property steps As List(Of OverviewStep)
    Public Property nextSteps As List(Of OverviewStep)
    Public Property gotchas As List(Of String)
    Public Property docKey As String
End Class

Public Class SchemaField
    Public Property name As String
    Public Property label As String
    Public Property type As String
    Public Property inputType As Integer   ' 0 = simple/essential field, 1 = advanced field. Should be driven by intuitive comprehension.
    ''' <summary>
    ''' Typed as Object so the default can match the field's type, whether number, text or flag.
    ''' </summary>
    Public Property [default] As Object
    Public Property units As String
    Public Property binding As String
    Public Property visibleWhen As String
    Public Property range As SchemaRange
    Public Property enumOptions As List(Of String)
    Public Property applyTiming As String   ' null for apply now, or "on-save"
    Public Property help As SchemaHelp
End Class

Public Class SchemaRange
    ''' <summary>
    ''' Both bounds are nullable, so a range can be open on either side.
    ''' </summary>
    Public Property min As Double?
    Public Property max As Double?
End Class
End Namespace
