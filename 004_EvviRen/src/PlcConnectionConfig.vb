''' <summary>
''' Connection configuration for a single CIP PLC backplane.
''' 
''' ProcessorType controls libplctag CPU parameter.
''' ConnectionSizeParam and PackingParam are derived — no raw string properties needed.
''' TagStringPrefix is the cached portion of libplctag tag creation string
''' for all tags on this backplane: IP, path, cpu, size, and packing.
''' </summary>
Public Class PlcConnectionConfig
    Public Property Enabled As Boolean = True
    Public Property IpAddress As String = ""
    Public Property ProcessorType As ProcessorType = ProcessorType.LGX
    Public Property Backplane As Integer? = Nothing
    Public Property CpuSlot As Integer? = Nothing
    Public Property TransactionTimeout As Integer = 1000
    Public Property ConnectionTimeout As Integer = 2500
    Public Property ReconnectTime As Integer = 60000
    ''' <summary>
    ''' ControlLogix family detected by connection probe (GetAttributeList).
    ''' Used to derive ForwardOpen and packing parameters.
    ''' Unknown until first probe completes.
    ''' </summary>
    Public Property DetectedFamily As ControlLogixFamily = ControlLogixFamily.Unknown

    ''' <summary>
    ''' Derived from DetectedFamily. libplctag does NOT append this automatically.
    ''' CompactLogix L1x/L2x and early L3x require ?conn_only_use_old_forward_open=1
    ''' for ForwardOpen to succeed on the backplane.
    ''' PLC and micro800 do not support this option — libplctag rejects it with "unsupported attribute".
    ''' </summary>
    Public ReadOnly Property ConnectionSizeParam As String
        Get
            If ProcessorType = ProcessorType.MICRO800 OrElse ProcessorType = ProcessorType.SLC OrElse ProcessorType = ProcessorType.PLC5 Then Return ""
            Select Case DetectedFamily
                ' Unknown is grouped with the old CompactLogix families, so a Logix controller not yet
                ' probed gets the old ForwardOpen option as well.
                Case ControlLogixFamily.Unknown, _
                     ControlLogixFamily.CompactLogix_L1x_L2x, _
                     ControlLogixFamily.CompactLogix_L3x_EarlyFW, _
                     ControlLogixFamily.CompactLogix_Legacy
                    ' The leading "&" is needed because TagStringPrefix appends this straight
                    ' after the cpu value with no separator.
                    Return "&conn_only_use_old_forward_open=1"
                Case Else
                    ' Every other family gets no extra attribute, so the prefix ends at the cpu
                    ' value.
                    Return ""
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Packing
    ''' </summary>
    Public ReadOnly Property PackingParam As String
        Get
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Backplane and slot of the processor when different from CIP module
    ''' </summary>
    Public ReadOnly Property ConnectionPath As String
        Get
            ' Both Backplane and CpuSlot must be set; if only one is set it is ignored. For
            ' example, Backplane 1 and CpuSlot 3 give "1,3".
            If Me.Backplane.HasValue Then
                If Me.CpuSlot.HasValue Then
                    Return $"{Me.Backplane.Value},{Me.CpuSlot.Value}"
                End If
            End If
            ' Used whenever either part is missing.
            Return "1,0"
        End Get
    End Property

    ''' <summary>
    ''' CPU Parameter for the libplctag type of CPU
    ''' </summary>
    Public ReadOnly Property CpuParameter As String
        Get
            ' CLX and any unlisted value both map to "LGX".
            Select Case ProcessorType
                Case ProcessorType.LGX : Return "LGX"
                Case ProcessorType.CLX : Return "LGX"
                Case ProcessorType.MICRO800 : Return "micro800"
                Case ProcessorType.SLC : Return "SLC"
                Case ProcessorType.PLC5 : Return "PLC5"
                Case ProcessorType.MLGX : Return "MLGX"
                Case Else : Return "LGX"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Base libplctag prefix — shared by every tag on this backplane.
    ''' Built once in InitBackplanes(). Tag generator only appends name + element count.
    ''' micro800 skips path — connects directly over Ethernet without slot spec.
    ''' </summary>
    Public ReadOnly Property TagStringPrefix As String
        Get
            ' This is chosen by ProcessorType, not DetectedFamily, so a Micro800 configured as LGX
            ' still gets a path.
            Select Case ProcessorType
                Case ProcessorType.MICRO800
                    Return $"protocol=ab_eip&gateway={IpAddress}&cpu={CpuParameter}{ConnectionSizeParam}{PackingParam}"
                Case Else
                    ' For example, LGX with Backplane 1, CpuSlot 2 and a 5570-series family gives
                    ' "protocol=ab_eip&gateway=<IpAddress>&path=1,2&cpu=LGX".
                    Return $"protocol=ab_eip&gateway={IpAddress}&path={ConnectionPath}&cpu={CpuParameter}{ConnectionSizeParam}{PackingParam}"
            End Select
        End Get
    End Property

End Class
