Namespace oBIXDriver

    '------------------------------------------------------------------
    ' One write, as a tag deposits it.
    Friend NotInheritable Class ObixWriteRequest
        ''' <summary>
        ''' When this is null or empty, the write is refused with BadHref.
        ''' </summary>
        Public Property Href As String
        ''' <summary>
        ''' Any field but Value is refused with NotWritable.
        ''' </summary>
        Public Property Field As ClassOASProperties.oBIXTagFields
        Public Property ValueChild As String
        Public Property Method As ClassOASProperties.oBIXWriteMethods
        'The op's name, "set" unless the tag names another.
        Public Property Operation As String = "set"
        'How long the write is held, in seconds.
        Public Property DurationSeconds As Integer
        Public Property Value As Object
        Public Property DataType As ClassOASProperties.DataType
        Public Property LocalEnum As ObixLocalEnum
        Public Property Readback As ModuleCommon.DelegateUpdateValueDisabled
    End Class

End Namespace
