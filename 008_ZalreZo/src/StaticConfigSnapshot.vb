''' <summary>
''' Holds two name-to-flag dictionaries, both Nothing until assigned.
''' </summary>
Friend Class StaticConfigSnapshot
    Public Property DriverTypesConfigured As Dictionary(Of String, Boolean)
    Public Property FeaturesConfigured As Dictionary(Of String, Boolean)
End Class
