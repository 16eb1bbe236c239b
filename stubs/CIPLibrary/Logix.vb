' Stands in for CIPLibrary's Logix browsing (LogixDevice, LogixProgram, LogixTag): the tag database of a Logix
' controller. No network: the controller held here has only its controller scope, "Controller Tags", with no tags.
Imports System.Collections.ObjectModel

Namespace CIPLibrary

    Public Class LogixDevice
        Implements IDisposable

        Private m_Programs As New List(Of LogixProgram)
        Private m_Disposed As Boolean

        Public Sub New(connectionString As String, connectionTimeout As Integer, responseTimeout As Integer, isStandalone As Boolean)
        End Sub

        ''' <summary>The programs of the last DownloadDatabase, the controller scope among them.</summary>
        Public ReadOnly Property Programs As ReadOnlyCollection(Of LogixProgram)
            Get
                Return m_Programs.AsReadOnly()
            End Get
        End Property

        Public Sub DownloadDatabase()
            If m_Disposed Then Throw New ObjectDisposedException(NameOf(LogixDevice))
            m_Programs = New List(Of LogixProgram) From {New LogixProgram("Controller Tags")}
        End Sub

        ''' <summary>The controller held here has no user-defined types to load.</summary>
        Public Sub LoadTemplates()
            If m_Disposed Then Throw New ObjectDisposedException(NameOf(LogixDevice))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            m_Disposed = True
            m_Programs.Clear()
        End Sub
    End Class

    Public Class LogixProgram
        Private ReadOnly m_Tags As New List(Of LogixTag)

        Friend Sub New(name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String

        Public Function GetExpandedTagsAsLogixTags(expandStructures As Boolean) As ReadOnlyCollection(Of LogixTag)
            Return m_Tags.AsReadOnly()
        End Function
    End Class

    Public Class LogixTag
        Private Shared ReadOnly s_Atomic As String() = {"BOOL", "SINT", "INT", "DINT", "LINT", "USINT", "UINT", "UDINT", "ULINT", "REAL", "LREAL", "DWORD"}

        Friend Sub New(name As String, logixType As String)
            Me.Name = name
            Me.LogixType = logixType
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property LogixType As String

        Public ReadOnly Property IsAtomic As Boolean
            Get
                Return s_Atomic.Contains(LogixType)
            End Get
        End Property

        Public ReadOnly Property IsStringFamily As Boolean
            Get
                Return LogixType = "STRING"
            End Get
        End Property
    End Class

End Namespace
