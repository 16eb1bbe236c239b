Imports Microsoft.AspNetCore.Mvc

Namespace CalraRen
''' <summary>
''' Provides JSON access to the internal test instrumentation counters.
''' </summary>
<Route("api/test")>
<ApiController>
Public Class TestDiagnosticsController
    Inherits ControllerBase

    ''' <summary>
    ''' Return a full JSON snapshot of every test instrumentation counter.
    ''' GET api/test/diagnostics
    ''' </summary>
    <HttpGet("diagnostics")>
    Public Function GetDiagnostics() As IActionResult
        Return Ok(TestInstrumentation.GetDiagnostics())
    End Function

    ''' <summary>
    ''' Enable test instrumentation counting in a live-running service instance.
    ''' POST api/test/enable
    ''' </summary>
    <HttpPost("enable")>
    Public Function Enable() As IActionResult
        TestInstrumentation.Enabled = True
        Return Ok(New With {.enabled = True})
    End Function

    ''' <summary>
    ''' Disable test instrumentation counting without clearing accumulated counters.
    ''' POST api/test/disable
    ''' </summary>
    <HttpPost("disable")>
    Public Function Disable() As IActionResult
        TestInstrumentation.Enabled = False
        Return Ok(New With {.enabled = False})
    End Function

    ''' <summary>
    ''' Clear all test instrumentation counters back to zero.
    ''' POST api/test/reset
    ''' </summary>
    <HttpPost("reset")>
    Public Function Reset() As IActionResult
        TestInstrumentation.Reset()
        Return Ok(New With {.reset = True})
    End Function

    ''' <summary>
    ''' Wait until the test instrumentation counters stop changing, or until the caller's timeout
    ''' expires. Returns <c>steady = true</c> when the counters became steady; <c>false</c> on timeout.
    ''' GET api/test/steady?timeout=5000
    ''' </summary>
    ''' <param name="timeout">
    ''' Optional maximum time to wait, in milliseconds.
    ''' The default timeout is 5000 ms.
    ''' </param>
    <HttpGet("steady")>
    Public Function WaitForSteady(
            <FromQuery> Optional timeout As Integer = 5000) As IActionResult

        Dim achieved As Boolean = TestInstrumentation.WaitForSteadyState(timeout)
        Return Ok(New With {.steady = achieved})
    End Function

    ''' <summary>
    ''' Run DiagGetAllAlarms through the test instrumentation.
    '''
    ''' GET api/test/diaggetallalarms
    ''' </summary>
    <HttpGet("diaggetallalarms")>
    Public Function DiagGetAllAlarms() As IActionResult
        Return Ok(TestInstrumentation.DiagGetAllAlarms())
    End Function

    ''' <summary>
    ''' Returns the calculation counter for a specific tag.
    '''
    ''' GET api/test/calccount?tag=MyCalcTag
    ''' </summary>
    <HttpGet("calccount")>
    Public Function GetCalcCount(<FromQuery> tag As String) As IActionResult
        Dim count As Long = TestInstrumentation.GetPerTagCalcCount(If(tag, ""))
        Return Ok(New With {.tag = tag, .count = count})
    End Function

End Class

End Namespace
