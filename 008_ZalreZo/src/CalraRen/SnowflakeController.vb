' Exposes Snowflake connection testing, preset listing, DDL generation and key generation, each
' wrapping the SnowflakeControllerCore result in an ObjectResult. No action passes the session on,
' yet the base class filter still requires a usable session and, unless an exemption applies, the
' REST license.
Imports Microsoft.AspNetCore.Mvc

Namespace CalraRen
    Public Class SnowflakeController
        Inherits RESTControllerBase

        <HttpPost("snowflake/connect")>
        Public Function Connect(<FromBody> probe As Messages.SnowflakeProbe) As IActionResult
            Return New ObjectResult(SnowflakeControllerCore.Connect(probe))
        End Function

        <HttpGet("snowflake/presets")>
        Public Function Presets() As IActionResult
            Return New ObjectResult(SnowflakeControllerCore.GetPresets())
        End Function

        <HttpPost("snowflake/ddl")>
        Public Function Ddl(<FromBody> request As Messages.SnowflakeDdlRequest) As IActionResult
            Return New ObjectResult(SnowflakeControllerCore.GenerateDdl(request))
        End Function

        <HttpPost("snowflake/generatekey")>
        Public Function GenerateKey(<FromBody> request As Messages.SnowflakeKeyRequest) As IActionResult
            Return New ObjectResult(SnowflakeControllerCore.GenerateKey(request))
        End Function
    End Class
End Namespace
