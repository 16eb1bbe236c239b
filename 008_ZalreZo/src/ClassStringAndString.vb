Public Class ClassStringAndString

    ''' <summary>
    ''' Contains a String value
    ''' </summary>
    Friend String01Value As String

    ''' <summary>
    ''' Contains a String value
    ''' </summary>
    Friend String02Value As String

#Region "New"
    ''' <summary>
    ''' Order matters: the first argument always goes to String01Value and the second to
    ''' String02Value.
    ''' </summary>
    Public Sub New(ByVal NewString01 As String, _
                   ByVal NewString02 As String)

        String01Value = NewString01
        String02Value = NewString02

    End Sub
#End Region


End Class
