' Mutable settings for one BACnet endpoint: the local bind address and port, plus optional BBMD
' registration details, with a normalized key to identify the endpoint and a copy helper.
Namespace BACnetDriver

    Public NotInheritable Class BACnetEndpointSettings

        Public Sub New()

        End Sub

        Private _LocalAddress As String = ""
        Public Property LocalAddress As String
            Get
                Return _LocalAddress
            End Get
            Set(value As String)
                _LocalAddress = value
            End Set
        End Property

        ''' <summary>
        ''' 47808 is the standard BACnet/IP UDP port.
        ''' </summary>
        Private _LocalPort As Integer = 47808
        Public Property LocalPort As Integer
            Get
                Return _LocalPort
            End Get
            Set(value As Integer)
                _LocalPort = value
            End Set
        End Property

        Private _UseBbmd As Boolean
        Public Property UseBbmd As Boolean
            Get
                Return _UseBbmd
            End Get
            Set(value As Boolean)
                _UseBbmd = value
            End Set
        End Property

        Private _BbmdAddress As String = ""
        Public Property BbmdAddress As String
            Get
                Return _BbmdAddress
            End Get
            Set(value As String)
                _BbmdAddress = value
            End Set
        End Property

        Private _BbmdTimeToLive As Integer = 60
        Public Property BbmdTimeToLive As Integer
            Get
                Return _BbmdTimeToLive
            End Get
            Set(value As Integer)
                _BbmdTimeToLive = value
            End Set
        End Property

        Public Function EndpointKey() As String
            Return $"{If(LocalAddress, "").Trim()}:{LocalPort.ToString(Globalization.CultureInfo.InvariantCulture)}".ToLowerInvariant()
        End Function

        ''' <summary>
        ''' MemberwiseClone copies each field, and every field is a string, integer or boolean, so
        ''' the copy shares no mutable state with the original.
        ''' </summary>
        Friend Function Clone() As BACnetEndpointSettings
            Return DirectCast(MemberwiseClone(), BACnetEndpointSettings)
        End Function

    End Class

End Namespace
