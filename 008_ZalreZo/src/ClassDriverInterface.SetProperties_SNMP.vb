' SNMP settings are applied one named property at a time, and each lands in its own field.
' Enum-typed settings go through a converter that keeps the field's current value when the input
' maps to no member. All fifteen settings can also be folded into a single string.
Option Explicit On
Imports System.Runtime.Serialization

Public Partial Class ClassDriverInterface
    Implements ISerializable, IDriverInterface

    ''' <summary>
    ''' Names not listed here are ignored. CInt and CBool throw on values they cannot convert. The
    ''' enum cases never throw; they fall back to the field's prior value.
    ''' </summary>
    Private Sub SetProperties_SNMP(PropertyName As String, Value As Object, Version As Integer)
        Select Case PropertyName
            Case "SNMP_Port" : m_SNMP_Port = CInt(Value)
            Case "SNMP_Version" : m_SNMP_Version = SNMPEnumValue(Value, m_SNMP_Version)
            Case "SNMP_ReadCommunity" : m_SNMP_ReadCommunity = CStr(Value)
            Case "SNMP_WriteCommunity" : m_SNMP_WriteCommunity = CStr(Value)
            Case "SNMP_V3User" : m_SNMP_V3User = CStr(Value)
            Case "SNMP_V3AuthProtocol" : m_SNMP_V3AuthProtocol = SNMPEnumValue(Value, m_SNMP_V3AuthProtocol)
            Case "SNMP_V3AuthPassword" : m_SNMP_V3AuthPassword = CStr(Value)
            Case "SNMP_V3PrivProtocol" : m_SNMP_V3PrivProtocol = SNMPEnumValue(Value, m_SNMP_V3PrivProtocol)
            Case "SNMP_V3PrivPassword" : m_SNMP_V3PrivPassword = CStr(Value)
            Case "SNMP_V3ContextName" : m_SNMP_V3ContextName = CStr(Value)
            Case "SNMP_MaxOidsPerRequest" : m_SNMP_MaxOidsPerRequest = CInt(Value)
            Case "SNMP_MaxRepetitions" : m_SNMP_MaxRepetitions = CInt(Value)
            Case "SNMP_Timeout" : m_SNMP_Timeout = CInt(Value)
            Case "SNMP_ReceiveTraps" : m_SNMP_ReceiveTraps = CBool(Value)
            Case "SNMP_TrapPort" : m_SNMP_TrapPort = CInt(Value)
        End Select
    End Sub

    Private Function SNMPConfigSignature() As String
        ' A null character separates the fields, so text values cannot run together. A field
        ' holding Nothing contributes an empty string, the same as "".
        Return String.Join(vbNullChar, {SNMPSig(m_SNMP_Port), SNMPSig(m_SNMP_Version), SNMPSig(m_SNMP_ReadCommunity), SNMPSig(m_SNMP_WriteCommunity), SNMPSig(m_SNMP_V3User), SNMPSig(m_SNMP_V3AuthProtocol), SNMPSig(m_SNMP_V3AuthPassword), SNMPSig(m_SNMP_V3PrivProtocol), SNMPSig(m_SNMP_V3PrivPassword), SNMPSig(m_SNMP_V3ContextName), SNMPSig(m_SNMP_MaxOidsPerRequest), SNMPSig(m_SNMP_MaxRepetitions), SNMPSig(m_SNMP_Timeout), SNMPSig(m_SNMP_ReceiveTraps), SNMPSig(m_SNMP_TrapPort)})
    End Function

    Private Shared Function SNMPSig(Value As Object) As String
        If Value Is Nothing Then Return ""
        Return Value.ToString()
    End Function

    ''' <summary>
    ''' The checks run in order: Nothing, then already a T, then an Integer, which must equal a
    ''' defined member (an undefined 99 returns Current), and finally the value's text.
    ''' </summary>
    Private Shared Function SNMPEnumValue(Of T As Structure)(Value As Object, Current As T) As T
        If Value Is Nothing Then Return Current
        If TypeOf Value Is T Then Return CType(Value, T)
        If TypeOf Value Is Integer Then
            If [Enum].IsDefined(GetType(T), Value) Then Return CType([Enum].ToObject(GetType(T), Value), T)
            Return Current
        End If
        Dim Parsed As T
        ' The parse is case-insensitive. IsDefined rejects numeric text that TryParse would accept
        ' but that names no member.
        If [Enum].TryParse(Of T)(EnumMemberName(CStr(Value)), True, Parsed) AndAlso [Enum].IsDefined(GetType(T), Parsed) Then Return Parsed
        Return Current
    End Function

    ''' <summary>
    ''' The enum member name a display text stands for: hyphens become "_y_" and spaces "_x_", so
    ''' "A-B C" is "A_y_B_x_C".
    ''' </summary>
    Friend Shared Function EnumMemberName(Text As String) As String
        ' Trimming first keeps outer spaces from becoming "_x_", so " A B " gives "A_x_B".
        Return Text.Trim().Replace("-", "_y_").Replace(" ", "_x_")
    End Function
End Class
