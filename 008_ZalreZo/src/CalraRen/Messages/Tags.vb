Namespace CalraRen.Messages
    Partial Public Class Tags


        ''' <summary>
        ''' Keeps parameterless construction available even if another partial part declares
        ''' constructors.
        ''' </summary>
        Public Sub New()

        End Sub


    End Class
End Namespace
