Option Strict On
Option Explicit On

Imports System
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Text.RegularExpressions


<Serializable()>
Public Class ClassUser 'this object holds the properties for each User

    Private m_UserName As String = "" 'Name of the user
    Private m_SecurityGroup As String = "" 'this is the group number associated with the user 
    Private m_Field1 As String = "" 'this is a 256 character field
    Private m_Field2 As String = "" 'this is a 256 character field
    Private m_Field3 As String = "" 'this is a 256 character field
    Private m_Field4 As String = "" 'this is a 256 character field

    ''' <summary>
    ''' Group and the four fields start as "".
    ''' </summary>
    Public Sub New(ByVal UserName As String)
        m_UserName = UserName
    End Sub


    Friend Property UserName() As String 'name of the user
        Get
            Return m_UserName
        End Get
        Set(ByVal value As String)
            m_UserName = value
        End Set
    End Property

    Friend Property SecurityGroup() As String 'security group number associated with the user
        Get
            Return m_SecurityGroup
        End Get
        Set(ByVal value As String)
            ' Any casing of "DEFAULT" is ignored: the group keeps its old value and
            ' ReadAccessChanged is not called.
            If value.ToUpper <> "DEFAULT" Then
                m_SecurityGroup = value
                FENREVELSecurity.ReadAccessChanged()
            End If
        End Set
    End Property

    Friend Property Field1() As String 'this can hold any information up to 256 characters
        Get
            Return m_Field1
        End Get
        Set(ByVal value As String)
            m_Field1 = value
        End Set
    End Property

    Friend Property Field2() As String 'this can hold any information up to 256 characters
        Get
            Return m_Field2
        End Get
        Set(ByVal value As String)
            m_Field2 = value
        End Set
    End Property

    Friend Property Field3() As String 'this can hold any information up to 256 characters
        Get
            Return m_Field3
        End Get
        Set(ByVal value As String)
            m_Field3 = value
        End Set
    End Property

    Friend Property Field4() As String 'this can hold any information up to 256 characters
        Get
            Return m_Field4
        End Get
        Set(ByVal value As String)
            m_Field4 = value
        End Set
    End Property


    '*******************************************************************************
    '*
    '* Purpose: Creates this ClassUser object from saved configuration
    '*
    '*******************************************************************************
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext, ByVal intIndex As Integer) 'create a new object from stored information

        ' Any failure is logged and swallowed. Fields read before the failure keep their values,
        ' and the rest stay "", including the user name.
        Try

            ' Keys are the name plus the index, so index 5 reads "UserVersionNumber5". The index
            ' must match the one passed to GetObjectData, or the read throws.
            Dim UserVersionNumber As Integer = info.GetInt32("UserVersionNumber" & intIndex) 'get the version number to show this was actually a user 


            If UserVersionNumber >= 1 Then
                m_UserName = info.GetString("UserName" & intIndex)
                m_SecurityGroup = info.GetString("SecurityGroup" & intIndex)
            End If

            ' Version 1 data has no Field keys, so reading them unguarded would throw. Version 3
            ' is read the same way as version 2.
            If UserVersionNumber >= 2 Then 'added 4/5/18
                m_Field1 = info.GetString("Field1" & intIndex)
                m_Field2 = info.GetString("Field2" & intIndex)
                m_Field3 = info.GetString("Field3" & intIndex)
                m_Field4 = info.GetString("Field4" & intIndex)
            End If

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassUser: New: Main Exception: " & ex.Message)
        End Try

    End Sub


    '*******************************************************************************
    '*
    '* Purpose: Gets the information in the object to save information to the DB
    '*
    '*******************************************************************************
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext, ByVal intIndex As Integer)

        ' On failure, the keys added before the exception stay in info, so the saved user may be
        ' incomplete.
        Try

            ' Raising this only matters if the constructor checks for the new number.
            Dim VersionNumber As Integer = 3

            info.AddValue("UserVersionNumber" & intIndex, VersionNumber) 'add a version number to the data
            info.AddValue("UserName" & intIndex, m_UserName)
            info.AddValue("SecurityGroup" & intIndex, m_SecurityGroup)
            info.AddValue("Field1" & intIndex, m_Field1)
            info.AddValue("Field2" & intIndex, m_Field2)
            info.AddValue("Field3" & intIndex, m_Field3)
            info.AddValue("Field4" & intIndex, m_Field4)

            ' These keys are always written as "" and 0. The constructor never reads them.
            info.AddValue("ActiveDirectoryGroup" & intIndex, "")
            info.AddValue("ActiveDirectoryPriority" & intIndex, 0)

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassUser: GetObjectData: Main Exception: " & ex.Message)
        End Try

    End Sub
End Class
