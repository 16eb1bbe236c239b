' Request bodies for the certificate inspect and convert endpoints, bound from the request body.
' Each field is a plain settable string that nothing here validates, so a field missing from the
' body stays Nothing.
Namespace CalraRen

Public Class CertInspectRequest
    Property sourceKind As String
    Property certPath As String
    Property certInline As String
    Property keyPath As String
    Property keyInline As String
    Property password As String
    Property thumbprint As String
    Property storeLocation As String
    Property expectedRole As String
    Property expectedHost As String
End Class

Public Class CertConvertRequest
    Property sourceKind As String
    Property certInline As String
    Property keyInline As String
    Property certPath As String
    Property keyPath As String
    Property password As String
    Property target As String
    Property newPassword As String
End Class

End Namespace
