' Declares Platform Invoke bindings that let .NET code call the native libplctag C library in
' plctag.dll, which reads and writes PLC tags. Every function is shared, has no managed body and
' uses the Cdecl convention, so each call goes straight to the native export named in its
' EntryPoint. A caller creates a tag with plc_tag_create, passes the returned integer handle to
' the other functions, and finishes with plc_tag_destroy. Values move through the tag's local
' buffer: plc_tag_read fills it from the device, the get functions decode it at byte offsets, the
' set functions change it, and plc_tag_write sends it back.
Imports System.Runtime.InteropServices
Imports System.Text

Public Class LibPlcTagMethods
    ' Link to plctag DLLs
    Private Const LibPlcTagDll As String = "plctag.dll"
    ''' <summary>
    ''' tag_string is marshalled as a null-terminated ANSI string, the default CharSet for
    ''' DllImport; the integer returned is the handle that every other function here takes as tag_id
    ''' or tag.
    ''' </summary>
    <DllImport(LibPlcTagDll, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="plc_tag_create")>
    Public Shared Function plc_tag_create(tag_string As String, timeout_ms As Integer) As Integer
    End Function
    ''' <summary>
    ''' Releases the native tag, so the handle must not be passed to any function here afterwards.
    ''' </summary>
    <DllImport(LibPlcTagDll, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="plc_tag_destroy")>
    Public Shared Sub plc_tag_destroy(tag_id As Integer)
    End Sub

    ''' <summary>
    ''' Status codes come back as plain integers and nothing here turns them into exceptions, so
    ''' callers must check this result and those of the read, write and set calls themselves.
    ''' </summary>
    <DllImport(LibPlcTagDll, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="plc_tag_status")>
    Public Shared Function plc_tag_status(tag_id As Integer) As Integer
    End Function

    ''' <summary>
    ''' Fills the local buffer from the device; the get functions only decode that buffer, so their
    ''' values are as old as the last successful read.
    ''' </summary>
    <DllImport(LibPlcTagDll, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="plc_tag_read")>
    Public Shared Function plc_tag_read(tag_id As Integer, timeout_ms As Integer) As Integer
    End Function

    ''' <summary>
    ''' Sends the whole local buffer, so set calls change nothing on the device until this call
    ''' runs.
    ''' </summary>
    <DllImport(LibPlcTagDll, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="plc_tag_write")>
    Public Shared Function plc_tag_write(tag_id As Integer, timeout_ms As Integer) As Integer
    End Function

    ''' <summary>
    ''' Valid offsets for a value w bytes wide run from 0 to size minus w; a 40-byte buffer allows
    ''' int32 offsets 0 through 36.
    ''' </summary>
    <DllImport(LibPlcTagDll, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="plc_tag_get_size")>
    Public Shared Function plc_tag_get_size(tag_id As Integer) As Integer
    End Function

    ''' <summary>
    ''' Offsets count bytes, so element n of a 32-bit array tag sits at n times 4; element 3 is read
    ''' at offset 12.
    ''' </summary>
    <DllImport(LibPlcTagDll, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="plc_tag_get_int32")>
    Public Shared Function plc_tag_get_int32(tag_id As Integer, offset As Integer) As Integer
    End Function

    <DllImport(LibPlcTagDll, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="plc_tag_get_int16")>
    Public Shared Function plc_tag_get_int16(tag_id As Integer, offset As Integer) As Short
    End Function

    <DllImport(LibPlcTagDll, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="plc_tag_get_int8")>
    Public Shared Function plc_tag_get_int8(tag_id As Integer, offset As Integer) As SByte
    End Function

    <DllImport(LibPlcTagDll, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="plc_tag_get_float32")>
    Public Shared Function plc_tag_get_float32(tag_id As Integer, offset As Integer) As Single
    End Function

    <DllImport(LibPlcTagDll, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="plc_tag_set_int32")>
    Public Shared Function plc_tag_set_int32(tag_id As Integer, offset As Integer, value As Integer) As Integer
    End Function

    <DllImport(LibPlcTagDll, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="plc_tag_set_int16")>
    Public Shared Function plc_tag_set_int16(tag_id As Integer, offset As Integer, value As Short) As Integer
    End Function

    <DllImport(LibPlcTagDll, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="plc_tag_set_int8")>
    Public Shared Function plc_tag_set_int8(tag_id As Integer, offset As Integer, value As SByte) As Integer
    End Function

    <DllImport(LibPlcTagDll, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="plc_tag_set_float32")>
    Public Shared Function plc_tag_set_float32(tag_id As Integer, offset As Integer, value As Single) As Integer
    End Function

    ''' <summary>
    ''' attrib_name is marshalled as an ANSI string, like tag_string in plc_tag_create.
    ''' </summary>
    <DllImport(LibPlcTagDll, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="plc_tag_get_int_attribute")>
    Public Shared Function plc_tag_get_int_attribute(tag_id As Integer, attrib_name As String, default_value As Integer) As Integer
    End Function

    <DllImport(LibPlcTagDll, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="plc_tag_set_int_attribute")>
    Public Shared Function plc_tag_set_int_attribute(tag_id As Integer, attrib_name As String, new_value As Integer) As Integer
    End Function

    ''' <summary>
    ''' The StringBuilder is marshalled as a writable buffer the native side fills, so its capacity
    ''' must be at least str_buf_len; size it from plc_tag_get_string_length or
    ''' plc_tag_get_string_capacity first.
    ''' </summary>
    <DllImport(LibPlcTagDll, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="plc_tag_get_string")>
    Public Shared Function plc_tag_get_string(tag_id As Integer, offset As Integer, str_buf As StringBuilder, str_buf_len As Integer) As Integer
    End Function

    <DllImport(LibPlcTagDll, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="plc_tag_set_string")>
    Public Shared Function plc_tag_set_string(tag_id As Integer, offset As Integer, str_val As String) As Integer
    End Function

    <DllImport(LibPlcTagDll, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="plc_tag_get_string_length")>
    Public Shared Function plc_tag_get_string_length(tag_id As Integer, offset As Integer) As Integer
    End Function

    <DllImport(LibPlcTagDll, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="plc_tag_get_string_capacity")>
    Public Shared Function plc_tag_get_string_capacity(tag_id As Integer, offset As Integer) As Integer
    End Function

    ''' <summary>
    ''' Unlike every other offset here, bit_offset counts bits, not bytes: bit 10 is bit 2 of byte
    ''' 1.
    ''' </summary>
    <DllImport(LibPlcTagDll, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="plc_tag_set_bit")>
    Public Shared Function plc_tag_set_bit(ByVal tag As Integer, ByVal bit_offset As Integer, value As Integer) As Integer
    End Function

    ''' <summary>
    ''' Changes the local buffer's size, so offsets checked against an earlier plc_tag_get_size
    ''' result must be checked again.
    ''' </summary>
    <DllImport(LibPlcTagDll, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="plc_tag_set_size")>
    Public Shared Function plc_tag_set_size(ByVal tag As Integer, ByVal new_size As Integer) As Integer
    End Function

    <DllImport(LibPlcTagDll, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="plc_tag_get_uint8")>
    Public Shared Function plc_tag_get_uint8(ByVal tag As Integer, ByVal offset As Integer) As Byte
    End Function

    <DllImport(LibPlcTagDll, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="plc_tag_get_uint16")>
    Public Shared Function plc_tag_get_uint16(ByVal tag As Integer, ByVal offset As Integer) As UShort
    End Function

    <DllImport(LibPlcTagDll, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="plc_tag_get_uint32")>
    Public Shared Function plc_tag_get_uint32(ByVal tag As Integer, ByVal offset As Integer) As UInteger
    End Function

    ''' <summary>
    ''' The 64-bit getters and setters use 8-byte values, so element 2 of a 64-bit array sits at
    ''' offset 16.
    ''' </summary>
    <DllImport(LibPlcTagDll, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="plc_tag_get_uint64")>
    Public Shared Function plc_tag_get_uint64(ByVal tag As Integer, ByVal offset As Integer) As ULong
    End Function

    <DllImport(LibPlcTagDll, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="plc_tag_get_int64")>
    Public Shared Function plc_tag_get_int64(ByVal tag As Integer, ByVal offset As Integer) As Long
    End Function

    <DllImport(LibPlcTagDll, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="plc_tag_get_float64")>
    Public Shared Function plc_tag_get_float64(ByVal tag As Integer, ByVal offset As Integer) As Double
    End Function

    ''' <summary>
    ''' The unsigned managed types keep the full range: a Byte of 255 stays 255, where the same bits
    ''' read as an SByte give -1.
    ''' </summary>
    <DllImport(LibPlcTagDll, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="plc_tag_set_uint8")>
    Public Shared Function plc_tag_set_uint8(ByVal tag As Integer, ByVal offset As Integer, ByVal value As Byte) As Integer
    End Function

    <DllImport(LibPlcTagDll, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="plc_tag_set_uint16")>
    Public Shared Function plc_tag_set_uint16(ByVal tag As Integer, ByVal offset As Integer, ByVal value As UShort) As Integer
    End Function

    <DllImport(LibPlcTagDll, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="plc_tag_set_uint32")>
    Public Shared Function plc_tag_set_uint32(ByVal tag As Integer, ByVal offset As Integer, ByVal value As UInteger) As Integer
    End Function

    <DllImport(LibPlcTagDll, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="plc_tag_set_uint64")>
    Public Shared Function plc_tag_set_uint64(ByVal tag As Integer, ByVal offset As Integer, ByVal value As ULong) As Integer
    End Function

    <DllImport(LibPlcTagDll, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="plc_tag_set_int64")>
    Public Shared Function plc_tag_set_int64(ByVal tag As Integer, ByVal offset As Integer, ByVal value As Long) As Integer
    End Function

    <DllImport(LibPlcTagDll, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="plc_tag_set_float64")>
    Public Shared Function plc_tag_set_float64(ByVal tag As Integer, ByVal offset As Integer, ByVal value As Double) As Integer
    End Function

End Class
