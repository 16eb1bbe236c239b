''' <summary>
''' Contract for a driver's configuration. It exposes property names and values as arrays, a
''' property set, a versioned name-value object or CSV text, and accepts names with matching values
''' for a given version.
''' </summary>
Friend Interface IDriverInterface
    Function GetPropertyNames() As String()
    Function GetProperties(FromDriverRuntime As Boolean) As Object()
    Function GetPropertySet() As DriverPropertySet
    Function GetPropertyNamesAndValues(Version As Integer, ConvertPropertiesVersion As Integer, UseProtobuf As Boolean) As Object
    Function GetCSVString() As String
    Sub SetProperties(PropertyNames As String(), Values As Object(), Version As Integer)
    ReadOnly Property Name As String
    ReadOnly Property DriverTypeAsString As String
    ReadOnly Property ModbusType As ModbusTypes
End Interface
