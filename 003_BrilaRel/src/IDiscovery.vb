' Describes a WCF service with a single request-reply operation: a caller passes an endpoint URL
' and gets back a ServerInfo record holding a server name, URI, certificate bytes and a flag. Both
' the record and the service share one contract namespace, which is part of the message format, so
' client and service must declare the same string.
Imports System.Net.Security
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Runtime.Serialization
Imports Newtonsoft.Json

''' <summary>
''' This class define the contract for the discovery service.
''' </summary>
<DataContract(Namespace:="http://automation.example/ZalreZo")>
Friend Class ServerInfo
    Private m_ServerName As String
    Private m_ServerUri As String
    ''' <summary>
    ''' Raw certificate bytes. The record keeps whatever is assigned, and this stays Nothing until
    ''' set.
    ''' </summary>
    Private m_ServerCertificate As Byte()
    Private m_WCFFastEnabled As Boolean

    ''' <summary>
    ''' DataContractSerializer also serializes Friend members marked DataMember, using the property
    ''' name by default, so renaming a property changes the wire format.
    ''' </summary>
    <DataMember>
    Friend Property ServerName() As String
        Get
            Return m_ServerName
        End Get
        Set(ByVal value As String)
            m_ServerName = value
        End Set
    End Property

    <DataMember>
    Friend Property ServerUri() As String
        Get
            Return m_ServerUri
        End Get
        Set(ByVal value As String)
            m_ServerUri = value
        End Set
    End Property
    <DataMember>
    Friend Property ServerCertificate() As Byte()
        Get
            Return m_ServerCertificate
        End Get
        Set(ByVal value As Byte())
            m_ServerCertificate = value
        End Set
    End Property
    <DataMember>
    Friend Property WCFFastEnabled() As Boolean
        Get
            Return m_WCFFastEnabled
        End Get
        Set(ByVal value As Boolean)
            m_WCFFastEnabled = value
        End Set
    End Property
End Class

''' <summary>
''' This interface define the contract for the discovery service.
''' </summary>
<ServiceContract(Namespace:="http://automation.example/ZalreZo")>
Friend Interface IDiscovery

    ''' <summary>
    ''' The returned ServerInfo is serialized through its DataMember properties only; its backing
    ''' fields carry no attributes.
    ''' </summary>
    <OperationContract()>
    Function GetServerInfo(ByVal endpointUrl As String) As ServerInfo
End Interface
