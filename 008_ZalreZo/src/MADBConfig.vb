' Holds the connection settings for one alarm database as settable properties with defaults. A new
' instance describes a SQLite source labelled "sqlite-default" with the table name MasterAlarmDB,
' port 0 and empty server, database and credential strings.
Imports System.Data.Common
Imports System.Collections.Concurrent
Imports MongoDB.Bson
Imports MongoDB.Bson.Serialization.Attributes
Imports Newtonsoft.Json
Imports NModbus.Message
Imports System.Text.Json
Imports System.Text.Encodings.Web
Imports System.Text.Json.Serialization

#Region "Class - ServerClassMasterAlarmDB - Definition"

<Serializable>
Public Class MADBConfig
    Public Property Provider As DBProviderTypes = DBProviderTypes.SQLite
    Public Property Server As String = ""
    Public Property Database As String = ""
    Public Property Port As Integer = 0
    Public Property User As String = ""
    Public Property Pwd As String = ""
    Public Property UseWinAuth As Boolean = False
    Public Property TrustCert As Boolean = False
    Public Property TableName As String = "MasterAlarmDB"
    Public Property Source As String = "sqlite-default"
End Class


#End Region
