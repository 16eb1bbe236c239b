Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen.Messages


Namespace CalraRen
    ''' <summary>
    ''' Handles all requests to read/write individual database fields and tags
    ''' </summary>
    Public Class DatabaseController
        Inherits RESTControllerBase

#Region "POST"
        <HttpPost("dbdata")>
        Public Function GetDatabaseData(<FromBody()> q As DatabaseQuery) As IActionResult
            ' ToArray copies the results into an array before they are placed in the response.
            Return New ObjectResult(DatabaseControllerCore.GetDatabaseData(session, q).ToArray())
        End Function
#End Region

    End Class
End Namespace
