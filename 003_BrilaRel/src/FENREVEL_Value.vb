' Wraps a single value of any runtime type in a protobuf-net contract. The Object constructor
' inspects the value, records a numeric type code in DataTypeAsInt and copies the value into the
' one matching typed property. Object() arrays and types with no property of their own go into
' Value_BytesSteps as UTF-8 JSON instead, with BinaryFormatter bytes (code 101) used for nested
' arrays or when JSON fails. GetValue reads the code back and returns the matching property, or
' rebuilds the value from Value_Bytes. It checks Value_IsNull before the code, so a null or
' unstorable value comes back as Nothing.
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports ProtoBuf
Imports System.Runtime.Serialization.Formatters.Binary
<Serializable, ProtoContract()> Friend Class OAS_Value

    ''' <summary>
    ''' Set for Nothing input or when even binary serialization fails; GetValue tests it before
    ''' anything else.
    ''' </summary>
    <ProtoMember(1)> Friend Property Value_IsNull As Boolean
    ''' <summary>
    ''' Type code: 1–12 are the scalars in the order of the properties below, 13–24 their arrays and
    ''' 25 Date. 100 is an Object() array sent as JSON, 101 is BinaryFormatter bytes, and 0 (left
    ''' unset) is any other type sent as JSON.
    ''' </summary>
    <ProtoMember(2)> Friend Property DataTypeAsInt As Short
    ''' <summary>
    ''' Depth marker for JSON-encoded Object() arrays: 1 for a flat array, 2 when an element is
    ''' itself an Object() array with no arrays inside, 0 otherwise. GetValue uses it to decide how
    ''' many JArray levels to turn back into Object().
    ''' </summary>
    <ProtoMember(3)> Friend Property AnArray As Short

    <ProtoMember(4)> Friend Property Value_Double As Double
    <ProtoMember(5)> Friend Property Value_Single As Single
    <ProtoMember(6)> Friend Property Value_Bool As Boolean
    <ProtoMember(7)> Friend Property Value_SByte As SByte
    <ProtoMember(8)> Friend Property Value_Byte As Byte
    <ProtoMember(9)> Friend Property Value_Int16 As Int16
    <ProtoMember(10)> Friend Property Value_UInt16 As UInt16
    <ProtoMember(11)> Friend Property Value_Int32 As Int32
    <ProtoMember(12)> Friend Property Value_UInt32 As UInt32
    <ProtoMember(13)> Friend Property Value_Int64 As Int64
    <ProtoMember(14)> Friend Property Value_UInt64 As UInt64
    <ProtoMember(15)> Friend Property Value_String As String

    ''' <summary>
    ''' Serialized payload, either UTF-8 JSON text or BinaryFormatter output; unlike
    ''' Value_ByteArray, it does not hold a Byte() value itself.
    ''' </summary>
    <ProtoMember(16)> Friend Property Value_Bytes As Byte()

    <ProtoMember(17)> Friend Property Value_DoubleArray As Double()
    <ProtoMember(18)> Friend Property Value_SingleArray As Single()
    <ProtoMember(19)> Friend Property Value_BoolArray As Boolean()
    <ProtoMember(20)> Friend Property Value_SByteArray As SByte()
    <ProtoMember(21)> Friend Property Value_ByteArray As Byte()
    <ProtoMember(22)> Friend Property Value_Int16Array As Int16()
    <ProtoMember(23)> Friend Property Value_UInt16Array As UInt16()
    <ProtoMember(24)> Friend Property Value_Int32Array As Int32()
    <ProtoMember(25)> Friend Property Value_UInt32Array As UInt32()
    <ProtoMember(26)> Friend Property Value_Int64Array As Int64()
    <ProtoMember(27)> Friend Property Value_UInt64Array As UInt64()
    <ProtoMember(28)> Friend Property Value_StringArray As String()
    <ProtoMember(29)> Friend Property Value_Date As Date

    ''' <summary>
    ''' Leaves every property at its default (DataTypeAsInt 0, Value_IsNull False), the form a
    ''' deserializer fills in.
    ''' </summary>
    Friend Sub New()

    End Sub

    ''' <summary>
    ''' Exceptions raised while encoding are caught, so a value that cannot be stored at all ends up
    ''' flagged as null rather than throwing.
    ''' </summary>
    Friend Sub New(ByVal value As Object)

        If value Is Nothing Then
            Value_IsNull = True
            Exit Sub
        End If

        Dim isNestedArray = False
        Dim useJson = False
        Try

            ' TypeCode covers scalars, strings and dates; arrays, Char, Decimal and class
            ' instances report other codes and fall to Case Else.
            Select Case Type.GetTypeCode(value.GetType)
                Case TypeCode.Double
                    DataTypeAsInt = 1
                    Value_Double = value
                Case TypeCode.Single
                    DataTypeAsInt = 2
                    Value_Single = value
                Case TypeCode.Boolean
                    DataTypeAsInt = 3
                    Value_Bool = value
                Case TypeCode.SByte
                    DataTypeAsInt = 4
                    Value_SByte = value
                Case TypeCode.Byte
                    DataTypeAsInt = 5
                    Value_Byte = value
                Case TypeCode.Int16
                    DataTypeAsInt = 6
                    Value_Int16 = value
                Case TypeCode.UInt16
                    DataTypeAsInt = 7
                    Value_UInt16 = value
                Case TypeCode.Int32
                    DataTypeAsInt = 8
                    Value_Int32 = value
                Case TypeCode.UInt32
                    DataTypeAsInt = 9
                    Value_UInt32 = value
                Case TypeCode.Int64
                    DataTypeAsInt = 10
                    Value_Int64 = value
                Case TypeCode.UInt64
                    DataTypeAsInt = 11
                    Value_UInt64 = value
                Case TypeCode.String
                    DataTypeAsInt = 12
                    Value_String = value
                Case TypeCode.DateTime
                    DataTypeAsInt = 25
                    Value_Date = value
                Case Else
                    ' Arrays are matched by full type name, so only one-dimensional arrays of
                    ' exactly these element types get a typed slot; an Int32(,) or a List(Of
                    ' Integer) reaches the inner Case Else.
                    Select Case value.GetType.ToString

                        Case "System.Double[]"
                            DataTypeAsInt = 13
                            Value_DoubleArray = value
                        Case "System.Single[]"
                            DataTypeAsInt = 14
                            Value_SingleArray = value
                        Case "System.Boolean[]"
                            DataTypeAsInt = 15
                            Value_BoolArray = value
                        Case "System.SByte[]"
                            DataTypeAsInt = 16
                            Value_SByteArray = value
                        Case "System.Byte[]"
                            DataTypeAsInt = 17
                            Value_ByteArray = value
                        Case "System.Int16[]"
                            DataTypeAsInt = 18
                            Value_Int16Array = value
                        Case "System.UInt16[]"
                            DataTypeAsInt = 19
                            Value_UInt16Array = value
                        Case "System.Int32[]"
                            DataTypeAsInt = 20
                            Value_Int32Array = value
                        Case "System.UInt32[]"
                            DataTypeAsInt = 21
                            Value_UInt32Array = value
                        Case "System.Int64[]"
                            DataTypeAsInt = 22
                            Value_Int64Array = value
                        Case "System.UInt64[]"
                            DataTypeAsInt = 23
                            Value_UInt64Array = value
                        Case "System.String[]"
                            DataTypeAsInt = 24
                            ' Copies the array before replacing Nothing entries with empty
                            ' strings, which leaves the caller's array untouched and the stored
                            ' one free of nulls; {"a", Nothing} round-trips as {"a", ""}.
                            Value_StringArray = CType(DirectCast(value, String()).Clone(), String())

                            For index = 0 To Value_StringArray.Length - 1
                                If Value_StringArray(index) Is Nothing Then Value_StringArray(index) = ""
                            Next

                        Case "System.Object[]"
                            AnArray = 1
                            DataTypeAsInt = 100
                            Dim varr = DirectCast(value, Object())

                            ' Scans one level. A non-Object() array element, or an Object()
                            ' element that itself holds an array, selects the binary path. For
                            ' example, {1, {2, 3}} with an Object() inner array gives AnArray 2
                            ' and JSON, while {1, New Double() {2.0}} becomes code 101.
                            For i = 0 To varr.Length - 1

                                If TypeOf varr(i) Is Array Then
                                    If varr(i).GetType.ToString = "System.Object[]" Then
                                        AnArray = 2

                                        Dim varr2 = DirectCast(varr(i), Object())

                                        For j = 0 To varr2.Length - 1
                                            If TypeOf varr2(j) Is Array Then
                                                isNestedArray = True
                                                Exit For
                                            End If
                                        Next
                                    Else
                                        isNestedArray = True
                                    End If
                                    ' The inner Exit For leaves only the element scan, so the
                                    ' outer loop has to be left here.
                                    If isNestedArray = True Then Exit For
                                End If
                            Next

                            ' Leaves useJson False so that only the binary path below runs;
                            ' GetValue ignores AnArray for code 101.
                            If isNestedArray = True Then Exit Select

                            useJson = True

                        Case Else
                            ' Char, Decimal, class instances and other unmatched types are stored
                            ' as JSON with DataTypeAsInt left at 0; a Char "x"c is written as a
                            ' JSON string and read back as a String.
                            If isNestedArray = False Then useJson = True
                    End Select
            End Select

            ' Serialization errors here, such as a self-referencing object graph, land in the
            ' Catch and switch to the binary path.
            If useJson = True Then
                'Json seems faster and smaller for simple arrays
                Value_Bytes = System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(value))
            End If

        Catch ex As Exception
            'For really complex types try to serialize anyway
            isNestedArray = True

        End Try

        ' Reached for nested arrays and after any exception above; if BinaryFormatter also throws,
        ' for instance on a type not marked Serializable, the value is recorded as null.
        If isNestedArray = True Then
            'Try anyway
            Try
                Dim bf As New BinaryFormatter
                Dim mstream As New MemoryStream
                bf.Serialize(mstream, value)
                Value_Bytes = mstream.ToArray
                ' Set only after serialization succeeds; on failure an earlier code such as 100
                ' may remain, which GetValue never reads because it checks Value_IsNull first.
                DataTypeAsInt = 101
            Catch ex As Exception
                Value_IsNull = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Typed codes return their property directly, 101 reads the binary payload, and 100 or 0 parse
    ''' the JSON payload.
    ''' </summary>
    Friend Function GetValue() As Object
        If Value_IsNull = True Then Return Nothing

        Select Case DataTypeAsInt
            Case 1 : Return Value_Double
            Case 2 : Return Value_Single
            Case 3 : Return Value_Bool
            Case 4 : Return Value_SByte
            Case 5 : Return Value_Byte
            Case 6 : Return Value_Int16
            Case 7 : Return Value_UInt16
            Case 8 : Return Value_Int32
            Case 9 : Return Value_UInt32
            Case 10 : Return Value_Int64
            Case 11 : Return Value_UInt64
            Case 12 : Return Value_String
            Case 13 : Return Value_DoubleArray
            Case 14 : Return Value_SingleArray
            Case 15 : Return Value_BoolArray
            Case 16 : Return Value_SByteArray
            Case 17 : Return Value_ByteArray
            Case 18 : Return Value_Int16Array
            Case 19 : Return Value_UInt16Array
            Case 20 : Return Value_Int32Array
            Case 21 : Return Value_UInt32Array
            Case 22 : Return Value_Int64Array
            Case 23 : Return Value_UInt64Array
            Case 24 : Return Value_StringArray
            Case 25 : Return Value_Date
            ' Any read failure, including the binder's refusal, yields Nothing rather than an
            ' exception.
            Case 101
                Try
                    Dim bf As New BinaryFormatter With {.Binder = New NoTypeBinder}
                    Dim mstream As New MemoryStream(Value_Bytes)
                    mstream.Position = 0
                    Return bf.Deserialize(mstream)
                Catch ex As Exception
                    'Probably does not work cross platform
                    Return Nothing
                End Try
            ' Codes 100 and 0 land here; AnArray separates JSON arrays from other JSON values.
            Case Else
                If AnArray > 0 Then
                    ' The JSON text of an Object() array parses to a JArray, and Json.NET returns
                    ' integers as Int64 and fractions as Double, so an Int32 5 comes back as an
                    ' Int64 5.
                    Dim arr = JsonConvert.DeserializeObject(Of Object)(System.Text.Encoding.UTF8.GetString(Value_Bytes))
                    Dim varr As JArray = arr

                    'Check for nested array/arrays
                    'Approach not very fast for complex arrays
                    If AnArray > 1 Then
                        ' Depth 2: converting the outer array leaves inner arrays as JArray
                        ' objects, so each element is checked by type name and a JArray is
                        ' converted once more into Object(). Other elements, including Nothing,
                        ' are kept as they came back.
                        Dim arr1 As Object() = varr.ToObject(GetType(Object()))
                        Dim j As JArray
                        Dim arr2(arr1.Length - 1) As Object
                        For i = 0 To arr1.Length - 1
                            Try
                                If Not arr1(i) Is Nothing Then
                                    arr1(i).GetType.ToString()
                                    If arr1(i).GetType.ToString = "Newtonsoft.Json.Linq.JArray" Then
                                        If AnArray > 2 Then
                                            Dim arr1_i As Object() = CType(arr1(i), JArray).ToObject(GetType(Object()))
                                            Dim j2 As JArray
                                            Dim arr2_i(arr1_i.Length - 1) As Object
                                            For n = 0 To arr1_i.Length - 1
                                                Try
                                                    If Not arr1_i(n) Is Nothing Then
                                                        arr1_i(n).GetType.ToString()
                                                        If arr1_i(n).GetType.ToString = "Newtonsoft.Json.Linq.JArray" Then
                                                            j2 = arr1_i(n)
                                                            arr2_i(n) = j2.ToObject(GetType(Object()))
                                                        Else
                                                            arr2_i(n) = arr1_i(n)
                                                        End If
                                                    End If
                                                Catch ex As Exception
                                                    arr2_i(n) = arr1_i(n)
                                                End Try
                                            Next
                                            arr2(i) = arr2_i
                                        Else
                                            j = arr1(i)
                                            arr2(i) = j.ToObject(GetType(Object()))
                                        End If
                                    Else
                                        arr2(i) = arr1(i)
                                    End If
                                End If
                            Catch ex As Exception
                                ' A failed conversion keeps the element in its JSON form instead
                                ' of aborting the whole array.
                                arr2(i) = arr1(i)
                            End Try
                        Next
                        Return arr2
                    Else
                        ' Depth 1: a flat array converts in a single step.
                        Return varr.ToObject(GetType(Object()))
                    End If
                Else
                    ' Non-array JSON: a Decimal 1.5 returns as a Double 1.5 and a class instance
                    ' as a JObject; unreadable bytes give Nothing.
                    Try : Return JsonConvert.DeserializeObject(Of Object)(System.Text.Encoding.UTF8.GetString(Value_Bytes)) : Catch ex As Exception : Return Nothing : End Try

                End If
        End Select
        Return Nothing
    End Function

    ' The sender writes type 101 only for arrays nested in Object() arrays, whose primitives, strings,
    ' dates, decimals and arrays the formatter reads without asking its binder; any other type refused.
    Private NotInheritable Class NoTypeBinder
        Inherits Runtime.Serialization.SerializationBinder
        ''' <summary>
        ''' Called for each type the formatter must resolve by name; throwing makes Deserialize
        ''' fail, and GetValue turns that failure into Nothing.
        ''' </summary>
        Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
            Throw New Runtime.Serialization.SerializationException("Type not allowed in a value: " & typeName)
        End Function
    End Class

End Class
