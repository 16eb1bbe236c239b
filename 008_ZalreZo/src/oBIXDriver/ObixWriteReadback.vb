Namespace oBIXDriver

    '------------------------------------------------------------------
    ' A write's readback: the target, and the reason when it cannot be honoured.
    Friend NotInheritable Class ObixWriteReadback
        Public Property Target As ObixWriteTarget
        ''' <summary>
        ''' Empty by default. A non-empty Reason marks a readback that cannot be honoured.
        ''' </summary>
        Public Property Reason As String = ""
    End Class

End Namespace
