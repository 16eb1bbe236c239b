' Builds Sparkplug B MQTT topic strings from this parameter's host group, edge node and optional
' device IDs, and maps the parameter's data type to a Sparkplug metric type code. Both topic
' builders return an empty string unless the group ID, edge node ID and metric name are all set.
' Device-level topics are produced only when a device ID is configured; otherwise node-level
' topics are used. Driver updates and oBIX readbacks both go through the five-argument
' DriverInterfaceValueUpdate, which differs only in its last argument.
Partial Class ClassParameter

    ''' <summary>
    ''' Each check ID works as a filter: when it is empty it matches anything, and when it is set
    ''' but differs from the configured ID the function returns an empty string. In that case it
    ''' returns before assigning any ByRef output, so the caller's variables keep their previous
    ''' values.
    ''' </summary>
    Friend Function GetSpBHostTopic(checkGroupID As String, checkEdgeNodeID As String, checkDeviceID As String, ByRef NodeBirthTopic As String, ByRef DeviceBirthTopic As String, ByRef NodeDeathTopic As String, ByRef DeviceDeathTopic As String, ByRef BirthTopic As String, ByRef DeathTopic As String, ByRef IsDevice As Boolean, returnCMDTopic As Boolean) As String

        If SpBHostGroupID = "" Then
            GetSpBHostTopic = ""
            Exit Function
        End If

        If SpBHostEdgeNodeID = "" Then
            GetSpBHostTopic = ""
            Exit Function
        End If

        If SpBHostMetricName = "" Then
            GetSpBHostTopic = ""
            Exit Function
        End If

        If checkGroupID <> "" Then
            If checkGroupID <> SpBHostGroupID Then
                GetSpBHostTopic = ""
                Exit Function
            End If
        End If

        If checkEdgeNodeID <> "" Then
            If checkEdgeNodeID <> SpBHostEdgeNodeID Then
                GetSpBHostTopic = ""
                Exit Function
            End If
        End If

        If checkDeviceID <> "" Then
            If checkDeviceID <> SpBHostDeviceID Then
                GetSpBHostTopic = ""
                Exit Function
            End If
        End If

        Dim publishtopic As String

        ' Example: group G1, node N1, device D1 and returnCMDTopic False give the result
        ' "spBv1.0/G1/DDATA/N1/D1", a BirthTopic of "spBv1.0/G1/DBIRTH/N1/D1" and a NodeBirthTopic
        ' of "spBv1.0/G1/NBIRTH/N1".
        publishtopic = "spBv1.0/" & SpBHostGroupID & "/"

        NodeBirthTopic = publishtopic
        NodeDeathTopic = publishtopic
        BirthTopic = publishtopic
        DeathTopic = publishtopic

        NodeBirthTopic &= "NBIRTH/"
        NodeDeathTopic &= "NDEATH/"

        ' With no device ID, BirthTopic and DeathTopic end up equal to the node birth and death
        ' topics. DeviceBirthTopic and DeviceDeathTopic are not assigned on this path.
        If SpBHostDeviceID = "" Then
            If returnCMDTopic = True Then
                publishtopic &= "NCMD/"
            Else
                publishtopic &= "NDATA/"
            End If
            BirthTopic &= "NBIRTH/"
            DeathTopic &= "NDEATH/"
            IsDevice = False
        Else
            DeviceBirthTopic = publishtopic
            DeviceBirthTopic &= "DBIRTH/"
            DeviceBirthTopic &= SpBHostEdgeNodeID
            DeviceDeathTopic = publishtopic
            DeviceDeathTopic &= "DDEATH/"
            DeviceDeathTopic &= SpBHostEdgeNodeID
            If returnCMDTopic = True Then
                publishtopic &= "DCMD/"
            Else
                publishtopic &= "DDATA/"
            End If
            BirthTopic &= "DBIRTH/"
            DeathTopic &= "DDEATH/"
            IsDevice = True
        End If

        ' The edge node ID is appended after the message type, and the device ID after that,
        ' giving the namespace/group/type/node/device order.
        publishtopic &= SpBHostEdgeNodeID
        NodeBirthTopic &= SpBHostEdgeNodeID
        NodeDeathTopic &= SpBHostEdgeNodeID
        BirthTopic &= SpBHostEdgeNodeID
        DeathTopic &= SpBHostEdgeNodeID
        If SpBHostDeviceID <> "" Then
            publishtopic &= "/" & SpBHostDeviceID
            BirthTopic &= "/" & SpBHostDeviceID
            DeathTopic &= "/" & SpBHostDeviceID
            DeviceBirthTopic &= "/" & SpBHostDeviceID
            DeviceDeathTopic &= "/" & SpBHostDeviceID
        End If

        GetSpBHostTopic = publishtopic

    End Function


    ''' <summary>
    ''' Applies the same three required-field checks as GetSpBHostTopic, but always builds the data
    ''' topic and has no filters or outputs. For example, with no device ID it returns
    ''' "spBv1.0/G1/NDATA/N1".
    ''' </summary>
    Friend Function GetSpBTopic() As String

        If SpBHostGroupID = "" Then
            GetSpBTopic = ""
            Exit Function
        End If

        If SpBHostEdgeNodeID = "" Then
            GetSpBTopic = ""
            Exit Function
        End If

        If SpBHostMetricName = "" Then
            GetSpBTopic = ""
            Exit Function
        End If

        Dim publishtopic As String

        publishtopic = "spBv1.0/" & SpBHostGroupID & "/"
        If SpBHostDeviceID = "" Then
            publishtopic &= "NDATA/"
        Else
            publishtopic &= "DDATA/"
        End If
        publishtopic &= SpBHostEdgeNodeID
        If SpBHostDeviceID <> "" Then
            publishtopic &= "/" & SpBHostDeviceID
        End If

        GetSpBTopic = publishtopic

    End Function

    ''' <summary>
    ''' JSON and TextString both map to the Sparkplug String type. Any DataType not listed here
    ''' returns 0.
    ''' </summary>
    Friend Function GetSpBDataType() As UInteger

        Select Case DataType

            Case DataTypeTypes.DoubleFloat
                GetSpBDataType = MetricDataType.Double
            Case DataTypeTypes.IntegerNumber
                GetSpBDataType = MetricDataType.Int32
            Case DataTypeTypes.JSON
                GetSpBDataType = MetricDataType.String
            Case DataTypeTypes.LogicalDiscrete
                GetSpBDataType = MetricDataType.Boolean
            Case DataTypeTypes.LongInteger
                GetSpBDataType = MetricDataType.Int64
            Case DataTypeTypes.SByteInteger
                GetSpBDataType = MetricDataType.Int8
            Case DataTypeTypes.ShortInteger
                GetSpBDataType = MetricDataType.Int16
            Case DataTypeTypes.SingleFloat
                GetSpBDataType = MetricDataType.Float
            Case DataTypeTypes.TextString
                GetSpBDataType = MetricDataType.String
            Case DataTypeTypes.UIntegerNumber
                GetSpBDataType = MetricDataType.UInt32
            Case DataTypeTypes.ULongInteger
                GetSpBDataType = MetricDataType.UInt64
            Case DataTypeTypes.UShortInteger
                GetSpBDataType = MetricDataType.UInt16
            Case Else
                GetSpBDataType = 0

        End Select

    End Function

    Friend Sub DriverInterfaceValueUpdate(RawValueReturned As Object(), TimeStamp As DateTime, Quality As Boolean, UpdateTimestampOnly As Boolean)
        ' Forwards the call with the extra final argument set to False.
        DriverInterfaceValueUpdate(RawValueReturned, TimeStamp, Quality, UpdateTimestampOnly, False)
    End Sub

    Friend Sub oBIX_ReadbackUpdate(Value As Object, TimeStamp As DateTime, Quality As Boolean)
        ' Wraps the single value in a one-element array so it matches the driver signature. It
        ' passes UpdateTimestampOnly as False and the final argument as True.
        DriverInterfaceValueUpdate(New Object() {Value}, TimeStamp, Quality, False, True)
    End Sub

End Class
