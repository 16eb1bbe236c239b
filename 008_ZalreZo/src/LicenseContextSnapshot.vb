'========================================================================================================================================
'supporting class for usage tracking
Friend Class LicenseContextSnapshot
    ''' <summary>
    ''' These are auto-properties without initializers, so the booleans start False, the integers 0
    ''' and the strings Nothing.
    ''' </summary>
    Public Property IsDemo As Boolean
    Public Property IsDeveloper As Boolean
    Public Property IsFullyLicensed As Boolean
    Public Property DemoDaysRemaining As Integer
    Public Property LicenseSerialNumber As String
    Public Property LicenseCode As String
    Public Property RestrictedNumberOfTags As Integer
    Public Property NetworkingEnabled As Boolean
    Public Property EntitlementString As String
    ''' <summary>
    ''' LicensedSKUs starts as Nothing, not an empty dictionary, so it must be assigned before any
    ''' lookup or Add.
    ''' </summary>
    Public Property LicensedSKUs As Dictionary(Of String, Boolean)
End Class
'----------------------------------------------------------------------------------------------------------------------------------------
