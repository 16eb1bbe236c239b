Imports System.Runtime.CompilerServices

''' <summary>
''' Result of a write operation
''' </summary>
Public Class WriteResult

    ''' <summary>
    ''' Name of the tag that was written
    ''' </summary>
    Public Property TagName As String

    ''' <summary>
    ''' Value that was written
    ''' </summary>
    Public Property Value As Object

    ''' <summary>
    ''' Data type of the written value
    ''' </summary>
    Public Property DataType As PlcDataType

    ''' <summary>
    ''' Whether the write succeeded
    ''' </summary>
    Public Property Success As Boolean = False

    ''' <summary>
    ''' Error message if write failed
    ''' </summary>
    Public Property ErrorMessage As String = ""

    ''' <summary>
    ''' When the write was performed
    ''' </summary>
    Public Property Timestamp As DateTime

    ''' <summary>
    ''' Duration of the write operation in milliseconds
    ''' </summary>
    Public Property WriteDurationMs As Double = 0

    ''' <summary>
    ''' Timestamp is taken in UTC when the result is built, not when the write finishes. Success
    ''' stays False until the caller sets it.
    ''' </summary>
    Sub New(tagName As String, value As Object, dataType As PlcDataType)
        Me.TagName = tagName
        Me.Value = value
        Me.DataType = dataType
        Me.Timestamp = DateTime.UtcNow
    End Sub

    ''' <summary>
    ''' String representation of write result
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim statusText As String = If(Success, "SUCCESS", "FAILED")
        ' F1 rounds to one decimal using the current culture, e.g. 12.345 gives "SUCCESS:
        ' Motor1 = 5 (12.3ms)". A Nothing value prints as nothing.
        Return $"{statusText}: {TagName} = {Value} ({WriteDurationMs:F1}ms)"
    End Function
End Class

''' <summary>
''' Result of a write-with-confirmation operation
''' </summary>
Public Class WriteWithConfirmationResult

    ''' <summary>
    ''' Name of the tag that was written and confirmed
    ''' </summary>
    Public Property TagName As String

    ''' <summary>
    ''' Value that was written
    ''' </summary>
    Public Property Value As Object

    ''' <summary>
    ''' Data type of the written value
    ''' </summary>
    Public Property DataType As PlcDataType

    ''' <summary>
    ''' Overall success (write succeeded AND confirmation read succeeded)
    ''' </summary>
    Public Property Success As Boolean = False

    ''' <summary>
    ''' Error message if operation failed
    ''' </summary>
    Public Property ErrorMessage As String = ""

    ''' <summary>
    ''' When the operation was performed
    ''' </summary>
    Public Property Timestamp As DateTime

    ''' <summary>
    ''' Total duration of write + confirmation read in milliseconds
    ''' </summary>
    Public Property TotalDurationMs As Double = 0

    ''' <summary>
    ''' Result of the initial write operation
    ''' </summary>
    Public Property WriteResult As WriteResult

    ''' <summary>
    ''' Number of confirmation read attempts
    ''' </summary>
    Public Property ConfirmationAttempts As Integer = 0

    ''' <summary>
    ''' Value read back from PLC for confirmation
    ''' </summary>
    Public Property FinalReadValue As Object = Nothing

    ''' <summary>
    ''' Whether read-back value matches written value
    ''' </summary>
    Public Property ValuesMatch As Boolean = False

    ''' <summary>
    ''' Timestamp is set in UTC at construction. Success, ValuesMatch and ConfirmationAttempts
    ''' start at False, False and 0 until the caller fills them.
    ''' </summary>
    Sub New(tagName As String, value As Object, dataType As PlcDataType)
        Me.TagName = tagName
        Me.Value = value
        Me.DataType = dataType
        Me.Timestamp = DateTime.UtcNow
    End Sub

    ''' <summary>
    ''' Summary of confirmation result
    ''' </summary>
    Public ReadOnly Property ConfirmationSummary As String
        Get
            ' This class never derives Success from ValuesMatch, so the match flag is printed
            ' on its own and can read False while Success is True.
            If Success Then
                Return $"Confirmed: {Value} = {FinalReadValue} (matches: {ValuesMatch})"
            Else
                Return $"Failed: {ErrorMessage}"
            End If
        End Get
    End Property

    ''' <summary>
    ''' String representation of write-with-confirmation result
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim statusText As String = If(Success, "SUCCESS", "FAILED")
        ' Shows the written and read-back values side by side, e.g. "FAILED: T1 = 5 ->
        ' (40.2ms, 3 attempts)" when no value was read back.
        Return $"{statusText}: {TagName} = {Value} -> {FinalReadValue} ({TotalDurationMs:F1}ms, {ConfirmationAttempts} attempts)"
    End Function
End Class
