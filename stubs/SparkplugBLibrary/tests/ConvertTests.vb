Imports Xunit

Public Class ConvertTests

    ' Negative signed values go out through the unsigned metric fields and come back unchanged, as the MQTT channel
    ' decodes what the driver runtime encodes.
    <Fact>
    Public Sub NegativeValuesRoundTripThroughTheUnsignedFields()
        Dim c As New SparkplugBLibrary.convert()
        Assert.Equal(&HFFFFFFFFUI, c.sbyte_to_uint32(-1))
        Assert.Equal(CSByte(-128), c.uint32_to_sbyte(c.sbyte_to_uint32(-128)))
        Assert.Equal(CShort(-2), c.uint32_to_int16(c.int16_to_uint32(-2)))
        Assert.Equal(Integer.MinValue, c.uint32_to_int32(c.int32_to_uint32(Integer.MinValue)))
        Assert.Equal(-5L, c.uint64_to_int64(c.int64_to_uint64(-5L)))
        Assert.Equal(-7L, c.uint32_to_int64(c.int32_to_uint32(-7)))
        Assert.Equal(CSByte(-3), c.uint64_to_sbyte(c.int64_to_uint64(-3L)))
        Assert.Equal(300S, c.uint32_to_int16(300UI))
    End Sub

End Class
