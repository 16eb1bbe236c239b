' This class is used to create a "note" that contains information about delegates and OPC tag to be updated by OPC (or PI) driver interface
' It maintains the OPC tag name, driver interface protocol to use, delegate to be used and latest polling rate
Public Class ClassDriverInterfaceTagAndDelegate
    ' OPC tag name
    Friend DataSource As ClassParameter.ParameterSourceType
    Friend FullTagPath As String

    ' Schedulling timmer, during which the tag is to be updated from OPC
    Friend PollingRate As Double

    ' Driver interface protocol to be used (we started with OPC as driver interface protocol
    ' but now we support multiple protocols such as:
    ' 1. S7
    ' 2. Modbus
    ' 3. OPC
    ' 4. CIP
    Friend DriverInterface As String

    ' Data to be passed into a delegate. Must be treated as array of objects
    Friend DriverInterfaceData() As Object

    ' Delegate to be used and called from the Driver interface protocol
    Friend DelegateForValueUpdate As ModuleCommon_Utils.DelegateDriverInterfaceUpdateValues

    ' Constructor to assign tag name, driver interface, polling rate and driver interface data
    Sub New(ByVal NewDataSource As Integer,
            ByVal NewFullTagPath As String,
            ByVal NewDriverInterface As String,
            ByVal NewPollingRate As Double,
            ByVal NewDriverInterfaceData() As Object)
        ' CType does not check the number against the enum, so an undefined value is stored
        ' unchanged. DelegateForValueUpdate is not set here and stays Nothing until assigned.
        DataSource = CType(NewDataSource, ClassParameter.ParameterSourceType)
        FullTagPath = NewFullTagPath
        DriverInterface = NewDriverInterface
        PollingRate = NewPollingRate
        ' NewDriverInterfaceData must not be Nothing; an empty array gives an empty copy.
        ReDim DriverInterfaceData(NewDriverInterfaceData.GetLength(0) - 1)
        ' Copying detaches this note from the caller's array, though the elements themselves
        ' are shared.
        NewDriverInterfaceData.CopyTo(DriverInterfaceData, 0)
    End Sub
End Class
