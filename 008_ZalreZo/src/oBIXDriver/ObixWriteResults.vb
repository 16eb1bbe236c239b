' Defines the integer result codes a write delivery can end in and translates them both ways.
' ResultOf turns a transport reply into a code and calls ResultOfErr when the server answered with
' an obix:err. StatusOf turns a code into the OPC UA status reported for the write. ObixWriter
' returns these codes and ObixWriteLog reads them, treating Accepted and Replaced as successes.
Imports System.Net
Imports NormeTra.UaBase
Imports ZalreZo.oBIXCore

Namespace oBIXDriver

    '------------------------------------------------------------------
    ' What one write delivery came to.
    Friend Module ObixWriteResults

        Friend Const Accepted As Integer = 0
        Friend Const PermissionDenied As Integer = 7
        Friend Const Failure As Integer = 20
        Friend Const BadHref As Integer = 21
        Friend Const NoLicense As Integer = 22
        Friend Const NoConnection As Integer = 23
        Friend Const NotWritable As Integer = 24
        'A success that is not reported as a failure.
        Friend Const Replaced As Integer = 14

        'The OPC UA status a result carries.
        Friend Function StatusOf(result As Integer) As StatusCode
            ' A code not listed here, such as Failure (20), falls through to BadInternalError.
            Select Case result
                Case ObixWriteResults.Accepted : Return StatusCodes.Good
                Case ObixWriteResults.PermissionDenied : Return StatusCodes.BadUserAccessDenied
                ' Code 12 has no named constant here; Refusal gives it for a negative override
                ' duration, and it maps to BadOutOfRange.
                Case 12 : Return StatusCodes.BadOutOfRange
                Case ObixWriteResults.BadHref : Return StatusCodes.BadNodeIdUnknown
                Case ObixWriteResults.NoLicense : Return CType(&H81100000UI, StatusCode)
                Case ObixWriteResults.NoConnection : Return StatusCodes.BadNoCommunication
                Case ObixWriteResults.NotWritable : Return StatusCodes.BadNotWritable
                Case ObixWriteResults.Replaced : Return CType(&H809F0000UI, StatusCode)
                Case Else : Return StatusCodes.BadInternalError
            End Select
        End Function

        'The result a server's obix:err names; everything else is a failure.
        Friend Function ResultOfErr(err As ObixObject) As Integer
            ' The contracts are tested in this order, so an err that implements more than one
            ' takes the first match; for example, PermissionErr plus BadUriErr yields 7.
            If ObixContracts.Implements(err, "obix:PermissionErr") Then Return ObixWriteResults.PermissionDenied
            If ObixContracts.Implements(err, "obix:BadUriErr") Then Return ObixWriteResults.BadHref
            If ObixContracts.Implements(err, "obix:UnsupportedErr") Then Return ObixWriteResults.NotWritable
            Return ObixWriteResults.Failure
        End Function

        'The result a reply makes.
        Friend Function ResultOf(reply As ObixResponse) As Integer
            Select Case reply.Failure
                Case ObixFailure.None : Return ObixWriteResults.Accepted
                ' An err reply with no parsed document cannot be classified, so it counts as a
                ' plain Failure.
                Case ObixFailure.Err : Return If(reply.Document Is Nothing, ObixWriteResults.Failure, ResultOfErr(reply.Document.Root))
                Case ObixFailure.Authentication : Return ObixWriteResults.PermissionDenied
                Case ObixFailure.Refused : Return ObixWriteResults.BadHref
                ' Every connection-level problem becomes NoConnection, which the write log groups
                ' by result alone rather than by tag.
                Case ObixFailure.Connect, ObixFailure.Tls, ObixFailure.Timeout : Return ObixWriteResults.NoConnection
                ' Only 404 is singled out, so a 500 gives Failure (20), which StatusOf reports as
                ' BadInternalError. SendAsync drops the cached target on these same 404 and err
                ' replies.
                Case ObixFailure.HttpStatus : Return If(reply.StatusCode = CInt(HttpStatusCode.NotFound), ObixWriteResults.BadHref, ObixWriteResults.Failure)
                Case Else : Return ObixWriteResults.Failure
            End Select
        End Function

    End Module


End Namespace
