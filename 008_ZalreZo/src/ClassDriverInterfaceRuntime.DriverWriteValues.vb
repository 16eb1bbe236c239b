' Routes write requests to per-protocol handlers. BACnet writes go to the BACnet driver when one
' exists; otherwise the request array is answered as a failed, not-connected write. OPC UA and
' GPIO writes pass straight through, while SpB and AWS IoT gateway writes are only queued here.
Partial Public Class ClassDriverInterfaceRuntime

    Private Sub WriteBACnetValue(ByVal DriverSpecificInfo() As Object)

        If m_BACnetDriver IsNot Nothing Then
            ' New BACnet code encapsulated in BACnetDriver
            m_BACnetDriver.WriteValue(DriverSpecificInfo)

        Else
            ' Original (old) BACnet code
            Dim WriteCompleted As Boolean
            Dim ResultString As String
            Dim ResultCode As Integer
            Dim OPCUAWriteDataOBJ As ClassOPCUAWriteData

            ' Index 11 flags a write that came from OPC UA. Index 12 holds its pending
            ' transaction, which is completed with BadNoCommunication. Any exception is swallowed.
            If CBool(DriverSpecificInfo(11)) Then
                Try
                    OPCUAWriteDataOBJ = CType(DriverSpecificInfo(12), ClassOPCUAWriteData)
                    If OPCUAWriteDataOBJ.okToUse Then
                        CType(CType(OPCUAWriteDataOBJ.transaction, NormeTra.UaServer.TransactionHandle).Callback, NormeTra.UaServer.WriteCompleteEventHandler).Invoke(OPCUAWriteDataOBJ.operationHandle, CType(OPCUAWriteDataOBJ.transaction, NormeTra.UaServer.TransactionHandle).CallbackData, NormeTra.UaBase.StatusCodes.BadNoCommunication, False)
                    End If
                Catch
                End Try
            End If

            ' Index 14 says whether a result must be reported. The code at index 15 and the text
            ' at index 16 are recorded with a not-connected message.
            WriteCompleted = CBool(DriverSpecificInfo(14))
            If WriteCompleted Then
                ResultString = CStr(DriverSpecificInfo(16))
                ResultCode = CInt(DriverSpecificInfo(15))
                ModuleCommon_Utils.SetWriteTagsResult(WriteCompleted, ResultString, ResultCode, ClassASEMEventLogMessage.MessageID.OS_00018_NotConnected)
            End If
            Try
                ' The delegate at index 13 gets False, presumably marking quality bad; exceptions
                ' are ignored.
                DirectCast(DriverSpecificInfo(13), ModuleCommon.DelegateQualityUpdate).Invoke(False)
            Catch
            End Try
        End If

    End Sub


    Private Sub WriteOPCUAValue(ByVal DriverSpecificInfo() As Object)

        OPCUAMaster.WriteValue(DriverSpecificInfo)

    End Sub

    Friend Sub WriteSpBMetrics(tagsToWrite As List(Of Object))
        ' Each item is cast to SpBTopicAndValue, so any other type throws.
        For Each item As SpBTopicAndValue In tagsToWrite
            m_SpBTopicValuesToWrite.Enqueue(item)
        Next
    End Sub

    Private Sub WriteGPIOValue(ByVal DriverSpecificInfo() As Object)
        ' The GPIO interface is created lazily on the first write and reused afterwards.
        If m_GPIODriver Is Nothing Then m_GPIODriver = New PiInterface
        m_GPIODriver.WriteValue(DriverSpecificInfo)
    End Sub

    Private Sub WriteAWSIoTGatewayValue(ByVal DriverSpecificInfo() As Object)
        AWSIoTGatewayWriteValuesQueue.Enqueue(DriverSpecificInfo)
    End Sub
End Class
