Imports System.Globalization

Namespace BACnetDriver

    ''' <summary>
    ''' Parsed BACnet tag address. Key format "deviceInstance:objectType:objectInstance:propertyId:arrayIndex".
    ''' arrayIndex is -1 when the whole value should be read/written (BACNET_ARRAY_ALL).
    ''' Policy (dedupe, presence) lives in the driver.
    ''' </summary>
    Public NotInheritable Class BACnetTagAddress

        ''' <summary>
        ''' Instance numbers above this are rejected by TryParse.
        ''' </summary>
        Public Const MaxInstance As UInt32 = 4194302
        ''' <summary>
        ''' UInt32.MaxValue stands for the whole value in a property reference; see
        ''' PropertyReference.
        ''' </summary>
        Public Const ArrayAll As UInt32 = 4294967295UI

        Public Sub New(deviceInstance As UInt32, objectType As System.IO.BACnet.BacnetObjectTypes, objectInstance As UInt32,
                       propertyId As UInt32, arrayIndex As Integer, writePriority As Integer, useCov As Boolean)

            _DeviceInstance = deviceInstance
            _ObjectType = objectType
            _ObjectInstance = objectInstance
            _PropertyId = propertyId

            ' Every negative index becomes -1, so -5 and -1 give the same key and both read the
            ' whole value.
            _ArrayIndex = If(arrayIndex < 0, -1, arrayIndex)

            ' BACnet write priority is 1-16; anything out of range falls back to the lowest (16).
            _WritePriority = If(writePriority >= 1 AndAlso writePriority <= 16, CByte(writePriority), CByte(16))
            _UseCov = useCov

            ' Uses the normalized ArrayIndex, not the raw argument, so the key always matches the
            ' stored index.
            _Key = MakeKey(deviceInstance, CInt(objectType), objectInstance, propertyId, ArrayIndex)

        End Sub

#Region " Fields (properties) "

        ''' <summary>
        ''' Gets the device instance.
        ''' </summary>
        ''' <returns>The device instance.</returns>
        Public ReadOnly Property DeviceInstance As UInt32

        ''' <summary>
        ''' Gets the object type.
        ''' </summary>
        ''' <returns>The object type.</returns>
        Public ReadOnly Property ObjectType As System.IO.BACnet.BacnetObjectTypes

        ''' <summary>
        ''' Gets the object instance.
        ''' </summary>
        ''' <returns>The object instance.</returns>
        Public ReadOnly Property ObjectInstance As UInt32

        ''' <summary>
        ''' Gets the property id.
        ''' </summary>
        ''' <returns>The property id.</returns>
        Public ReadOnly Property PropertyId As UInt32

        ''' <summary>
        ''' Gets the array index. -1 indicates the whole value.
        ''' </summary>
        ''' <returns>The array index.</returns>
        Public ReadOnly Property ArrayIndex As Integer

        ''' <summary>
        ''' Gets the BACnet write priority (1-16) used when writing this point.
        ''' </summary>
        ''' <returns>The write priority.</returns>
        Public ReadOnly Property WritePriority As Byte

        ''' <summary>
        ''' Gets a value indicating whether this tag uses change of value notifications. 
        ''' </summary>
        ''' <returns>Whether this tag uses COV.</returns>
        Public ReadOnly Property UseCov As Boolean

        ''' <summary>
        ''' Gets the key.
        ''' </summary>
        ''' <returns>The key.</returns>
        Public ReadOnly Property Key As String

#End Region

        ''' <summary>
        ''' Gets the objectId.
        ''' </summary>
        ''' <returns>The objectId.</returns>
        Public ReadOnly Property ObjectId As System.IO.BACnet.BacnetObjectId
            Get
                Return New System.IO.BACnet.BacnetObjectId(ObjectType, ObjectInstance)
            End Get
        End Property

        ''' <summary>
        ''' Gets the property reference.
        ''' </summary>
        ''' <returns>The property reference.</returns>
        Public ReadOnly Property PropertyReference As System.IO.BACnet.BacnetPropertyReference
            Get
                ' The stored -1 is mapped to ArrayAll here; non-negative indexes pass through
                ' unchanged.
                Return New System.IO.BACnet.BacnetPropertyReference(PropertyId,
                    If(ArrayIndex < 0, ArrayAll, CUInt(ArrayIndex)))
            End Get
        End Property

        ''' <summary>
        ''' Makes a key.
        ''' </summary>
        ''' <param name="deviceInstance">The device instance.</param>
        ''' <param name="objectTypeNumber">The object type number.</param>
        ''' <param name="objectInstance">The object instance.</param>
        ''' <param name="propertyId">The property id.</param>
        ''' <param name="arrayIndex">The array index.</param>
        ''' <returns>The key.</returns>
        Public Shared Function MakeKey(deviceInstance As UInt32, objectTypeNumber As Integer, objectInstance As UInt32,
                                       propertyId As UInt32, arrayIndex As Integer) As String

            ' The object type is written as its number, for example "12:3:4:5:-1", so the key
            ' round-trips through TryParse. Write priority and COV are not part of the key.
            Return String.Format(CultureInfo.InvariantCulture, "{0}:{1}:{2}:{3}:{4}",
                                 deviceInstance, objectTypeNumber, objectInstance,
                                 propertyId, If(arrayIndex < 0, -1, arrayIndex))

        End Function

        ''' <summary>
        ''' Parses a given key.
        ''' </summary>
        ''' <param name="key">The key.</param>
        ''' <param name="address">The address.</param>
        ''' <returns>True on success, False otherwise.</returns>
        Public Shared Function TryParse(key As String, ByRef address As BACnetTagAddress) As Boolean

            address = Nothing
            If String.IsNullOrEmpty(key) Then Return False

            ' Exactly five colon-separated fields; extra or missing colons fail.
            Dim t = key.Split(":"c)
            If t.Length <> 5 Then Return False

            Dim devInst As UInt32, objType As Int32, objInst As UInt32, propId As UInt32, arrIdx As Int32

            ' NumberStyles.None rejects signs, whitespace and separators, so the first four fields
            ' must be plain digits.
            If Not UInt32.TryParse(t(0), System.Globalization.NumberStyles.None, CultureInfo.InvariantCulture, devInst) Then Return False
            ' Any non-negative number is accepted as the object type, including values that are
            ' not named members of the enum.
            If Not Int32.TryParse(t(1), System.Globalization.NumberStyles.None, CultureInfo.InvariantCulture, objType) Then Return False
            If Not UInt32.TryParse(t(2), System.Globalization.NumberStyles.None, CultureInfo.InvariantCulture, objInst) Then Return False
            If Not UInt32.TryParse(t(3), System.Globalization.NumberStyles.None, CultureInfo.InvariantCulture, propId) Then Return False
            ' Only the array index may carry a sign; any negative value is normalized to -1 by the
            ' constructor.
            If Not Int32.TryParse(t(4), System.Globalization.NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, arrIdx) Then Return False

            ' The BACnet spec enforces instance limits of 4194302
            If devInst > MaxInstance OrElse objInst > MaxInstance Then Return False

            ' Parsed tags do not use COV and use the lowest write priority
            address = New BACnetTagAddress(devInst, CType(objType, System.IO.BACnet.BacnetObjectTypes), objInst,
                                           propId, arrIdx, 16, False)
            Return True

        End Function

        ''' <summary>
        ''' Compares this instance with another object.
        ''' </summary>
        ''' <param name="obj">The other object.</param>
        ''' <returns>True if they match.</returns>
        Public Overrides Function Equals(obj As Object) As Boolean

            Dim other = TryCast(obj, BACnetTagAddress)
            ' Equality uses only the key, so addresses that differ only in write priority or COV
            ' compare equal and hash alike.
            Return other IsNot Nothing AndAlso String.Equals(Me.Key, other.Key, StringComparison.Ordinal)

        End Function

        ''' <summary>
        ''' Gets the hashcode 
        ''' </summary>
        ''' <returns>The hashcode.</returns>
        Public Overrides Function GetHashCode() As Int32
            Return StringComparer.Ordinal.GetHashCode(Me.Key)
        End Function

        ''' <summary>
        ''' Reads as string.
        ''' </summary>
        ''' <returns>The string.</returns>
        Public Overrides Function ToString() As String
            Return Me.Key
        End Function

    End Class

End Namespace
