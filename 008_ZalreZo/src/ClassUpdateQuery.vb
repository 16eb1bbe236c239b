' Carries an update query string and two behavior flags, and supports custom binary serialization
' through ISerializable. GetObjectData writes a version number with each field under a fixed key,
' and the protected constructor reads those same keys back. Both constructors log any exception
' instead of throwing.
Option Strict Off
Option Explicit On

Imports Confluent.Kafka
Imports Microsoft.Data.SqlClient
Imports System.Collections.Concurrent
Imports System.Data.Common
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Net.WebSockets
Imports System.Runtime.Serialization
Imports System.Security.Authentication
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports MongoDB.Bson

<Serializable()>
Friend Class ClassUpdateQuery
    Implements System.Runtime.Serialization.ISerializable

    Friend UseUpdate As Boolean
    Friend InsertIfRecordDoesNotExist As Boolean
    Friend QueryString As String
    ''' <summary>
    ''' Copies the three arguments into the fields unchanged.
    ''' </summary>
    Public Sub New(ByVal localUseUpdate As Boolean, ByVal localInsertIfRecordDoesNotExist As Boolean, ByVal localQueryString As String)
        Try
            UseUpdate = localUseUpdate
            InsertIfRecordDoesNotExist = localInsertIfRecordDoesNotExist
            QueryString = localQueryString
        Catch excep As Exception
            If m_LogErrors Then LogError("ClassUpdateQuery: New: Main Exception: " & excep.Message)
        End Try
    End Sub
    ''' <summary>
    ''' A version below 1 leaves the fields at False, False and Nothing. A missing key throws and is
    ''' caught, so the fields set before it keep their values.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Try
            Dim VersionNumber As Integer

            VersionNumber = info.GetInt32("VersionNumber")
            If VersionNumber >= 1 Then
                UseUpdate = info.GetBoolean("UseUpdate")
                InsertIfRecordDoesNotExist = info.GetBoolean("InsertIfRecordDoesNotExist")
                QueryString = info.GetString("QueryString")
            End If
        Catch excep As Exception
            If m_LogErrors Then LogError("ClassUpdateQuery: New: Main Exception: " & excep.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Always writes version 1. The key names must match those read in the deserialization
    ''' constructor.
    ''' </summary>
    Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        Try
            Dim VersionNumber As Integer
            VersionNumber = 1
            info.AddValue("VersionNumber", VersionNumber)
            info.AddValue("UseUpdate", UseUpdate)
            info.AddValue("InsertIfRecordDoesNotExist", InsertIfRecordDoesNotExist)
            info.AddValue("QueryString", QueryString)
        Catch excep As Exception
            If m_LogErrors Then LogError("ClassUpdateQuery: GetObjectData: Main Exception: " & excep.Message)
        End Try

    End Sub
End Class
