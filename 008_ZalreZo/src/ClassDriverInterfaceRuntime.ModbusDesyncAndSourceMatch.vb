' Two independent Boolean helpers for the partial runtime class: one scans an exception's message
' for any of three framing phrases, the other checks a parameter's source type against the
' connection's driver. Neither keeps state, so they can be called in any order.
Imports System.Text.Json
Imports Newtonsoft.Json
Imports System.IO.Ports
Imports System.Threading.Thread
Imports ToolboxVB
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports Google.Protobuf
Imports System.Net.Http
Imports ToolboxVB.usefull
Imports System.Net.WebRequestMethods
Imports System.Threading.Channels
Imports System.Runtime.CompilerServices
Imports System.Buffers
Imports System.Diagnostics.Tracing
Imports System.Reflection.Metadata.Ecma335
Imports MongoDB.Driver

Partial Public Class ClassDriverInterfaceRuntime

    ' True when the exception message points to a Modbus framing desync
    ' (transaction id, byte count or function code mismatch).
    Private Shared Function ModbusFramingDesync(ByVal ex As Exception) As Boolean

        ' A missing exception counts as no desync instead of throwing.
        If ex Is Nothing Then Return False
        Dim s As String = ex.Message
        If String.IsNullOrEmpty(s) Then Return False

        ' The match is a case-insensitive substring search, so a message such as "Unexpected
        ' Transaction ID 5" returns True, and any one of the three phrases is enough.
        Return s.IndexOf("transaction id", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               s.IndexOf("byte count", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               s.IndexOf("function code", StringComparison.OrdinalIgnoreCase) >= 0

    End Function

    ' Returns True when the parameter's configured source type matches the driver
    ' of the connection. Drivers not listed here always match.
    Private Shared Function SourceMatchesDriver(ByVal localDataSource As ClassParameter.ParameterSourceType, ByVal localDriver As DriverTypes) As Boolean

        ' Each listed driver accepts only the source type of the same name, so a Siemens
        ' connection with an ABLogix parameter returns False.
        Select Case localDriver

            Case DriverTypes.ABLogix
                Return localDataSource = ClassParameter.ParameterSourceType.ABLogix

            Case DriverTypes.ABClassic
                Return localDataSource = ClassParameter.ParameterSourceType.ABClassic

            Case DriverTypes.Siemens
                Return localDataSource = ClassParameter.ParameterSourceType.Siemens

            Case DriverTypes.ABSmart
                Return localDataSource = ClassParameter.ParameterSourceType.ABSmart

            Case DriverTypes.SNMP
                Return localDataSource = ClassParameter.ParameterSourceType.SNMP

            Case Else
                Return True

        End Select

    End Function


End Class
