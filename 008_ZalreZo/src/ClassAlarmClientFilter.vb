' Holds plain data for alarm filtering and for comment requests. ClassAlarmClientFilter keeps a
' priority range, type and group lists, and four inclusion switches for active/inactive and
' acknowledged states, tagged with m_AlarmInstanceGuid. ClassAlarmComment keeps one comment add or
' edit request with its permissions and user. Neither class applies these rules itself; the fields
' are Friend so other code reads them directly.
Imports System.Runtime.Serialization 'https://msdn.microsoft.com/en-us/library/ty01x675(v=vs.110).aspx

Public Class ClassAlarmClientFilter
    'Filter used to filter alarms sent to particular client application
    Friend m_AlarmInstanceGuid As String
    Friend m_MinPriority As Integer
    Friend m_MaxPriority As Integer
    Friend m_IncludeActive As Boolean
    Friend m_IncludeActiveAcked As Boolean
    Friend m_IncludeNotActive As Boolean
    Friend m_IncludeNotActiveAcked As Boolean
    Friend m_AlarmTypes() As String
    Friend m_AlarmGroups() As String

    Sub New(AlarmInstanceGuid As String, AlarmGroups() As String, MinPriority As Integer, MaxPriority As Integer, AlarmTypes() As String, IncludeActive As Boolean, IncludeActiveAcked As Boolean, IncludeNotActive As Boolean, IncludeNotActiveAcked As Boolean)
        m_AlarmInstanceGuid = AlarmInstanceGuid
        ' Arrays are copied element by element, so later changes to the caller's array don't reach
        ' the filter. A Nothing list leaves the field Nothing, and an empty list gives a
        ' zero-length copy.
        If AlarmGroups IsNot Nothing Then
            ReDim m_AlarmGroups(AlarmGroups.GetLength(0) - 1)
            AlarmGroups.CopyTo(m_AlarmGroups, 0)
        End If
        m_MinPriority = MinPriority
        m_MaxPriority = MaxPriority
        If AlarmTypes IsNot Nothing Then
            ReDim m_AlarmTypes(AlarmTypes.GetLength(0) - 1)
            AlarmTypes.CopyTo(m_AlarmTypes, 0)
        End If
        m_IncludeActive = IncludeActive
        m_IncludeActiveAcked = IncludeActiveAcked
        m_IncludeNotActive = IncludeNotActive
        m_IncludeNotActiveAcked = IncludeNotActiveAcked
    End Sub

End Class
''' <summary>
''' Class used when comments are added or edited on an alarm
''' </summary>
''' <remarks></remarks>
Public Class ClassAlarmComment

    Friend AlarmID As String
    Friend Comment As String
    Friend AllowAddComment As Boolean
    Friend AllowEditComment As Boolean
    Friend User As String

    Sub New(NewAlarmID As String, NewComment As String, NewAllowAddComment As Boolean, NewAllowEditComment As Integer, NewUser As String)
        AlarmID = NewAlarmID
        Comment = NewComment
        AllowAddComment = NewAllowAddComment
        ' The edit permission arrives as an Integer, and any nonzero value, such as 2 or -1,
        ' becomes True; only 0 gives False.
        If NewAllowEditComment = 0 Then
            AllowEditComment = False
        Else
            AllowEditComment = True
        End If
        User = NewUser

    End Sub

End Class
