Imports System.ServiceModel

<ServiceContract([Namespace]:="http://automation.example/ZalreZo")>
Friend Interface IDiscovery

  <OperationContract()>
  Function GetServerInfo(ByVal endpointUrl As String) As ServerInfo

End Interface

<ServiceContract([Namespace]:="http://automation.example/ZalreZo")>
Friend Interface IOPCWCF

  <OperationContract()>
  Function SecureWelreZo(ByVal Value() As Byte) As Byte()

  <OperationContract()>
  Function SecureBrilaRel(ByVal Value() As Byte, ByVal A As String, ByVal B As String, ByVal IsLDC As Boolean) As Byte()

  <OperationContract()>
  Function UseProtobuf() As Boolean

  <OperationContract()>
  Function FENREVELVersion() As Int16

  <OperationContract()>
  Function BaseInstanceID() As String

  Function SecureBrilaRelWithProgress(ByVal Value() As Byte, ByVal A As String, ByVal B As String, ByVal IsLDC As Boolean, ByVal progressCallback As Action(Of Integer, Integer)) As Byte()

End Interface
