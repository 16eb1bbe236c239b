' Turns a stored parameter into either a positional array for reads or a request object for
' writes. FromParameter builds a six-slot array whose slot positions are named by the constants
' Source through PollingRate, with Count giving its length. ForWrite copies the same oBIX fields
' into an ObixWriteRequest and uses ConverterType to translate the configured data type into the
' code used for parsing and sending.
Imports ZalreZo.oBIXCore

Namespace oBIXDriver

    ''' <summary>
    ''' Helpers that pull the oBIX-specific information out of a stored
    ''' parameter, either as a small tuple for reads or as a write request.
    ''' </summary>
    Friend NotInheritable Class ObixTagDetails

        ''' <summary>
        ''' Index positions inside the array returned by FromParameter; reordering that array's
        ''' initializer without renumbering these would make callers read the wrong slot.
        ''' </summary>
        Friend Const Source As Integer = 0
        Friend Const Href As Integer = 1
        Friend Const Field As Integer = 2
        Friend Const ValueChild As Integer = 3
        Friend Const DataType As Integer = 4
        Friend Const PollingRate As Integer = 5
        ''' <summary>
        ''' Equals the number of elements FromParameter builds (indices 0 through 5), so it can size
        ''' or validate the read array.
        ''' </summary>
        Friend Const Count As Integer = 6
        ''' <summary>
        ''' WriteTag and WriteRequest reuse the values 2 and 3, which in the FromParameter array
        ''' hold the field and value child, so these two do not index that array.
        ''' </summary>
        Friend Const WriteTag As Integer = 2
        Friend Const WriteRequest As Integer = 3

        ''' <summary>
        ''' The private constructor stops instances from being created; the class is used only
        ''' through its Shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Pulls the source, href, field, value child, data type and polling
        ''' rate out of a stored parameter.
        ''' </summary>
        Friend Shared Function FromParameter(p As ClassParameter) As Object()
            ' When device reads are enabled the polling rate is passed as 0.
            Return New Object() {
                p.ParameterSource,
                p.oBIX_Href,
                p.oBIX_Field,
                p.oBIX_ValueChild,
                p.DataType,
                If(p.DriverInterfaceEnableDeviceRead, 0.0, p.DriverInterfacePollingRate)
            }
        End Function

        ''' <summary>
        ''' Construct an <see cref="ObixWriteRequest"/> for the supplied
        ''' parameter and value.
        ''' </summary>
        Friend Shared Function ForWrite(p As ClassParameter, value As Object) As ObixWriteRequest
            ' A local enum is attached only when the parameter is flagged as enumerated; its index
            ' argument is Nothing unless UseEnumeratedIndex is set. For example, with
            ' OPCEnumerated True and UseEnumeratedIndex False, the request gets an ObixLocalEnum
            ' built from the enumerated values and a Nothing index. Readback is a delegate bound
            ' to this specific parameter, so the request carries its own route back into the
            ' parameter.
            Return New ObixWriteRequest() With {
                .Href = p.oBIX_Href,
                .Field = p.oBIX_Field,
                .ValueChild = p.oBIX_ValueChild,
                .Method = p.oBIX_WriteMethod,
                .Operation = p.oBIX_WriteOperation,
                .DurationSeconds = p.oBIX_OverrideDuration,
                .Value = value,
                .DataType = ConverterType(p.DataType),
                .LocalEnum = If(p.OPCEnumerated,
                                New ObixLocalEnum(p.OPCEnumeratedValues,
                                                  If(p.UseEnumeratedIndex, p.EnumeratedIndex, Nothing)),
                                Nothing),
                .Readback = New ModuleCommon.DelegateUpdateValueDisabled(AddressOf p.oBIX_ReadbackUpdate)
            }
        End Function

        ''' <summary>
        ''' Maps a configured data type to the type code used when parsing
        ''' reads and sending writes.  Types without a match fall back to Object.
        ''' </summary>
        Friend Shared Function ConverterType(type As ClassParameter.DataTypeTypes) As ClassFENREVELProperties.DataType
            ' Each Case maps one configured type to exactly one type code, for example ArrayBool
            ' to Array_x_Boolean and TextString to String.
            Dim result As ClassFENREVELProperties.DataType
            Select Case type
                Case ClassParameter.DataTypeTypes.DoubleFloat
                    result = ClassFENREVELProperties.DataType.Double_x_Float
                Case ClassParameter.DataTypeTypes.SingleFloat
                    result = ClassFENREVELProperties.DataType.Single_x_Float
                Case ClassParameter.DataTypeTypes.SByteInteger
                    result = ClassFENREVELProperties.DataType.SByte
                Case ClassParameter.DataTypeTypes.ByteInteger
                    result = ClassFENREVELProperties.DataType.Byte
                Case ClassParameter.DataTypeTypes.ShortInteger
                    result = ClassFENREVELProperties.DataType.Short_x_Integer
                Case ClassParameter.DataTypeTypes.UShortInteger
                    result = ClassFENREVELProperties.DataType.Unsigned_x_Short_x_Integer
                Case ClassParameter.DataTypeTypes.IntegerNumber
                    result = ClassFENREVELProperties.DataType.Integer
                Case ClassParameter.DataTypeTypes.UIntegerNumber
                    result = ClassFENREVELProperties.DataType.Unsigned_x_Integer
                Case ClassParameter.DataTypeTypes.LongInteger
                    result = ClassFENREVELProperties.DataType.Long_x_Integer
                Case ClassParameter.DataTypeTypes.ULongInteger
                    result = ClassFENREVELProperties.DataType.Unsigned_x_Long_x_Integer
                Case ClassParameter.DataTypeTypes.LogicalDiscrete
                    result = ClassFENREVELProperties.DataType.Boolean
                Case ClassParameter.DataTypeTypes.TextString
                    result = ClassFENREVELProperties.DataType.String
                Case ClassParameter.DataTypeTypes.ArrayDouble
                    result = ClassFENREVELProperties.DataType.Array_x_Double_x_Float
                Case ClassParameter.DataTypeTypes.ArrayInteger
                    result = ClassFENREVELProperties.DataType.Array_x_Integer
                Case ClassParameter.DataTypeTypes.ArrayString
                    result = ClassFENREVELProperties.DataType.Array_x_String
                Case ClassParameter.DataTypeTypes.ArraySingle
                    result = ClassFENREVELProperties.DataType.Array_x_Single_x_Float
                Case ClassParameter.DataTypeTypes.ArrayByte
                    result = ClassFENREVELProperties.DataType.Array_x_Byte
                Case ClassParameter.DataTypeTypes.ArrayBool
                    result = ClassFENREVELProperties.DataType.Array_x_Boolean
                Case ClassParameter.DataTypeTypes.JSON
                    result = ClassFENREVELProperties.DataType.JSON
                ' Any configured type with no Case above, including a newly added member of
                ' DataTypeTypes, ends up here and is treated as Object rather than raising an
                ' error.
                Case Else
                    result = ClassFENREVELProperties.DataType.Object
            End Select
            Return result
        End Function

    End Class

End Namespace
