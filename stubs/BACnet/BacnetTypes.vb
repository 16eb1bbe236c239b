' Stands in for the data types of the System.IO.BACnet library (BACnet/IP stack) that the
' engine's BACnet driver (008 BACnetDriver/*) uses: addresses, object ids, values, property
' references, read access specifications/results, errors, bit strings, dates and times.

Imports System.Collections.Generic
Imports System.Globalization
Imports System.Net
Imports System.Text

Namespace System.IO.BACnet

    ''' <summary>A BACnet device address: for BACnet/IP the 4 IP bytes and the 2 port bytes.</summary>
    Public Class BacnetAddress
        Public type As BacnetAddressTypes
        Public net As UShort
        Public adr As Byte()
        ''' <summary>The station behind a router (its network and MAC); Nothing for a local device.</summary>
        Public RoutedSource As BacnetAddress

        Public Sub New(addressType As BacnetAddressTypes, network As UShort, address As Byte())
            type = addressType
            net = network
            adr = address
        End Sub

        Friend Shared Function FromEndPoint(ep As IPEndPoint) As BacnetAddress
            Dim b(5) As Byte
            Array.Copy(ep.Address.MapToIPv4().GetAddressBytes(), b, 4)
            b(4) = CByte(ep.Port >> 8)
            b(5) = CByte(ep.Port And &HFF)
            Return New BacnetAddress(BacnetAddressTypes.IP, 0, b)
        End Function

        Friend Function ToEndPoint() As IPEndPoint
            If adr Is Nothing OrElse adr.Length <> 6 Then Throw New ArgumentException("not a BACnet/IP address: " & ToString())
            Return New IPEndPoint(New IPAddress(New Byte() {adr(0), adr(1), adr(2), adr(3)}), (CInt(adr(4)) << 8) Or adr(5))
        End Function

        Public Overrides Function ToString() As String
            If adr Is Nothing Then Return ""
            If type = BacnetAddressTypes.IP AndAlso adr.Length = 6 Then
                Return adr(0) & "." & adr(1) & "." & adr(2) & "." & adr(3) & ":" & ((CInt(adr(4)) << 8) Or adr(5))
            End If
            Return BitConverter.ToString(adr).Replace("-", "")
        End Function
    End Class

    ''' <summary>Object type and 22-bit instance number.</summary>
    Public Structure BacnetObjectId
        Private m_Type As BacnetObjectTypes
        Private m_Instance As UInteger

        Public Sub New(objectType As BacnetObjectTypes, objectInstance As UInteger)
            m_Type = objectType
            m_Instance = objectInstance
        End Sub

        Public ReadOnly Property Type As BacnetObjectTypes
            Get
                Return m_Type
            End Get
        End Property

        Public ReadOnly Property Instance As UInteger
            Get
                Return m_Instance
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return m_Type.ToString() & ":" & m_Instance.ToString(CultureInfo.InvariantCulture)
        End Function
    End Structure

    ''' <summary>One application-tagged value and its decoded payload.</summary>
    Public Structure BacnetValue
        Public Tag As BacnetApplicationTags
        Public Value As Object

        Public Sub New(valueTag As BacnetApplicationTags, payload As Object)
            Tag = valueTag
            Value = payload
        End Sub

        Public Overrides Function ToString() As String
            Return If(Value Is Nothing, "", Convert.ToString(Value, CultureInfo.InvariantCulture))
        End Function
    End Structure

    ''' <summary>A property and its array index (UInteger.MaxValue = the whole property).</summary>
    Public Structure BacnetPropertyReference
        Public propertyIdentifier As UInteger
        Public propertyArrayIndex As UInteger

        Public Sub New(id As UInteger, arrayIndex As UInteger)
            propertyIdentifier = id
            propertyArrayIndex = arrayIndex
        End Sub
    End Structure

    ''' <summary>A property with its values, as read or notified.</summary>
    Public Structure BacnetPropertyValue
        Public [property] As BacnetPropertyReference
        Public value As IList(Of BacnetValue)
        Public priority As Byte
    End Structure

    ''' <summary>One object and the properties a ReadPropertyMultiple asks of it.</summary>
    Public Structure BacnetReadAccessSpecification
        Public objectIdentifier As BacnetObjectId
        Public propertyReferences As IList(Of BacnetPropertyReference)

        Public Sub New(objectId As BacnetObjectId, properties As IList(Of BacnetPropertyReference))
            objectIdentifier = objectId
            propertyReferences = properties
        End Sub
    End Structure

    ''' <summary>One object of a ReadPropertyMultiple answer and the values of its properties.</summary>
    Public Structure BacnetReadAccessResult
        Public objectIdentifier As BacnetObjectId
        Public values As IList(Of BacnetPropertyValue)

        Public Sub New(objectId As BacnetObjectId, propertyValues As IList(Of BacnetPropertyValue))
            objectIdentifier = objectId
            values = propertyValues
        End Sub
    End Structure

    ''' <summary>The error a device returned for one property.</summary>
    Public Structure BacnetError
        Public error_class As BacnetErrorClasses
        Public error_code As BacnetErrorCodes

        Public Sub New(errorClass As BacnetErrorClasses, errorCode As BacnetErrorCodes)
            error_class = errorClass
            error_code = errorCode
        End Sub

        Public Overrides Function ToString() As String
            Return error_class.ToString() & ": " & error_code.ToString()
        End Function
    End Structure

    ''' <summary>A BIT STRING: bit 0 is the most significant bit of the first byte.</summary>
    Public Structure BacnetBitString
        Public bits_used As Byte
        Public value As Byte()

        Public Function GetBit(bit As Integer) As Boolean
            If value Is Nothing OrElse bit < 0 OrElse bit >= bits_used Then Return False
            Return (value(bit \ 8) And CByte(&H80 >> (bit Mod 8))) <> 0
        End Function

        Public Sub SetBit(bit As Integer, isSet As Boolean)
            Dim needed As Integer = bit \ 8 + 1
            If value Is Nothing Then value = New Byte(needed - 1) {}
            If value.Length < needed Then Array.Resize(value, needed)
            If bit + 1 > bits_used Then bits_used = CByte(bit + 1)
            Dim mask As Byte = CByte(&H80 >> (bit Mod 8))
            value(bit \ 8) = If(isSet, value(bit \ 8) Or mask, value(bit \ 8) And Not mask)
        End Sub

        ''' <summary>Reads the text form: one '1' or '0' a bit, bit 0 first.</summary>
        Public Shared Function Parse(text As String) As BacnetBitString
            Dim result As New BacnetBitString() With {.value = New Byte() {}}
            For i As Integer = 0 To text.Length - 1
                If text(i) <> "0"c AndAlso text(i) <> "1"c Then Throw New FormatException("'" & text & "' is not a bit string of 0 and 1")
                result.SetBit(i, text(i) = "1"c)
            Next
            Return result
        End Function

        Public Overrides Function ToString() As String
            Dim sb As New StringBuilder()
            For i As Integer = 0 To bits_used - 1
                sb.Append(If(GetBit(i), "1"c, "0"c))
            Next
            Return sb.ToString()
        End Function
    End Structure

    ''' <summary>A BACnet DATE: year since 1900, month, day, weekday; 255 = any.</summary>
    Public Structure BacnetDate
        Public year As Byte
        Public month As Byte
        Public day As Byte
        Public wday As Byte

        Public Sub New(y As Byte, m As Byte, d As Byte, Optional weekday As Byte = 255)
            year = y : month = m : day = d : wday = weekday
        End Sub

        Public Overrides Function ToString() As String
            Return If(year = 255, "*", (1900 + year).ToString(CultureInfo.InvariantCulture)) & "-" &
                   If(month = 255, "*", month.ToString("00", CultureInfo.InvariantCulture)) & "-" &
                   If(day = 255, "*", day.ToString("00", CultureInfo.InvariantCulture))
        End Function
    End Structure

    ''' <summary>A BACnet TIME; 255 = any.</summary>
    Public Structure BacnetTime
        Public hour As Byte
        Public minute As Byte
        Public second As Byte
        Public hundredths As Byte

        Public Sub New(h As Byte, m As Byte, s As Byte, hs As Byte)
            hour = h : minute = m : second = s : hundredths = hs
        End Sub

        Public Overrides Function ToString() As String
            Return If(hour = 255, "*", hour.ToString("00", CultureInfo.InvariantCulture)) & ":" &
                   If(minute = 255, "*", minute.ToString("00", CultureInfo.InvariantCulture)) & ":" &
                   If(second = 255, "*", second.ToString("00", CultureInfo.InvariantCulture)) & "." &
                   If(hundredths = 255, "*", hundredths.ToString("00", CultureInfo.InvariantCulture))
        End Function
    End Structure

    Public Structure BacnetDateTime
        Public [Date] As BacnetDate
        Public Time As BacnetTime

        Public Overrides Function ToString() As String
            Return [Date].ToString() & " " & Time.ToString()
        End Function
    End Structure

    ''' <summary>A BACnetTimeStamp: a time, a sequence number or a date and time.</summary>
    Public Structure BacnetGenericTime
        Public Tag As BacnetTimestampTags
        Public Time As DateTime
        Public Sequence As UShort
        ''' <summary>Set when the date or time has unspecified parts.</summary>
        Public PartialTime As Nullable(Of BacnetDateTime)

        Public Overrides Function ToString() As String
            If PartialTime.HasValue Then Return PartialTime.Value.ToString()
            If Tag = BacnetTimestampTags.TIME_STAMP_SEQUENCE Then Return Sequence.ToString(CultureInfo.InvariantCulture)
            Return Time.ToString("yyyy-MM-dd HH:mm:ss.ff", CultureInfo.InvariantCulture)
        End Function
    End Structure

    ''' <summary>One entry of a device's Active_COV_Subscriptions.</summary>
    Public Structure BacnetCOVSubscription
        Public Recipient As BacnetAddress
        Public subscriptionProcessIdentifier As UInteger
        Public monitoredObjectIdentifier As BacnetObjectId
        Public monitoredProperty As BacnetPropertyReference
        Public IssueConfirmedNotifications As Boolean
        Public TimeRemaining As UInteger
        Public COVIncrement As Single
    End Structure

End Namespace
