Namespace BACnetDriver
    ''' <summary>
    ''' The result.
    ''' </summary>
    Public NotInheritable Class BACnetConversionResult
        ''' <summary>
        ''' All properties are read-only and set only here, so a result does not change after it is
        ''' built.
        ''' </summary>
        Public Sub New(value As Object, applicationTag As Int32, good As Boolean, reason As String)
            _Value = value
            _ApplicationTag = applicationTag
            _Good = good
            ' A null reason is stored as "", so Reason is never Nothing.
            _Reason = If(reason, "")
        End Sub

        ''' <summary>
        ''' Returns a failed result.
        ''' </summary>
        ''' <param name="reason">The reason why the conversion failed.</param>
        ''' <param name="applicationTag">The tag.</param>
        Public Shared Function Bad(reason As String, Optional applicationTag As Int32 = -1) As BACnetConversionResult
            ' A failed result has no value; the application tag defaults to -1 when the caller
            ' does not know it.
            Return New BACnetConversionResult(Nothing, applicationTag, False, reason)
        End Function

        ''' <summary>
        ''' Gets the value.
        ''' </summary>
        ''' <returns>The value.</returns>
        Public ReadOnly Property Value As Object

        ''' <summary>
        ''' Gets the tag.
        ''' </summary>
        ''' <returns>The tag.</returns>
        Public ReadOnly Property ApplicationTag As Int32

        ''' <summary>
        ''' Gets whether the value is good.
        ''' </summary>
        ''' <returns>The good flag.</returns>
        Public ReadOnly Property Good As Boolean

        ''' <summary>
        ''' Gets the reason why conversion might have failed.
        ''' </summary>
        ''' <returns>The reason.</returns>
        Public ReadOnly Property Reason As String

    End Class
End Namespace
