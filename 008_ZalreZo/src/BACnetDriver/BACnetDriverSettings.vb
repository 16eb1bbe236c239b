' Holds the BACnet driver's adjustable values, with defaults from the property initializers, and
' SameAs reports whether two such objects match on every compared field.
Imports System.Net

Namespace BACnetDriver
Public NotInheritable Class BACnetDriverSettings

    Public Property Endpoint As New BACnetEndpointSettings

    Public Property DiscoveryCacheLifetime As Integer = 3600

    Public Property EnableCov As Boolean

    Public Property CovLifetime As Integer = 300

    Public Property MaxObjectsPerRead As Integer = 20

    ''' <summary>
    ''' Transaction Timeout
    ''' </summary>
    ''' <returns></returns>
    Public Property TimeoutMs As Integer = 1000

    Public Property Retries As Integer = 3

    Public Property BadMessagesToOffline As Integer = 3

    Public Property ReturnToOnlineSeconds As Double = 60
#Region "Comparers"
    ''' <summary>
    ''' Returns False for a Nothing argument, and otherwise compares the endpoint by its EndpointKey
    ''' plus its three BBMD fields and then each driver-level property, stopping at the first
    ''' mismatch.
    ''' </summary>
    Public Function SameAs(other As BACnetDriverSettings) As Boolean
        ' Double.Equals is used for ReturnToOnlineSeconds so that two NaN values count as equal,
        ' which the = operator would report as different.
        Return (
            other IsNot Nothing AndAlso
            Endpoint.EndpointKey() = other.Endpoint.EndpointKey() AndAlso
            Endpoint.UseBbmd = other.Endpoint.UseBbmd AndAlso
            Endpoint.BbmdAddress = other.Endpoint.BbmdAddress AndAlso
            Endpoint.BbmdTimeToLive = other.Endpoint.BbmdTimeToLive AndAlso
            DiscoveryCacheLifetime = other.DiscoveryCacheLifetime AndAlso
            EnableCov = other.EnableCov AndAlso
            CovLifetime = other.CovLifetime AndAlso
            MaxObjectsPerRead = other.MaxObjectsPerRead AndAlso
            TimeoutMs = other.TimeoutMs AndAlso
            Retries = other.Retries AndAlso
            BadMessagesToOffline = other.BadMessagesToOffline AndAlso
            ReturnToOnlineSeconds.Equals(other.ReturnToOnlineSeconds)
            )
    End Function
#End Region

End Class
End Namespace
