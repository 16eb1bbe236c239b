Namespace CalraRen
''' <summary>
''' configuration validation request.
''' </summary>
Public Class ValidateConfigRequest
    ''' <summary>
    ''' This class is bound from the JSON body of the configvalidate POST.
    ''' </summary>
    Property type As String
    Property item As String
    Property propertyNames As String()
    Property values As String()
End Class
End Namespace
