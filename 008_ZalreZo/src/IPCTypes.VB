Imports System.ServiceModel

<ServiceContract([Namespace]:="http://automation.example/ZalreZo")>
Friend Interface IDiscovery

  <OperationContract()>
  Function GetServerInfo(ByVal endpointUrl As String) As ServerInfo

End Interface
