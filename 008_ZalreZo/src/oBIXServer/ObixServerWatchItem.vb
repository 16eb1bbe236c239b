Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic

Namespace oBIXServer

  ''' <summary>One element of a watch's membership: a tag group (one or more tag
  ''' names), an alarm feed or a history feed.</summary>
  Friend NotInheritable Class ObixServerWatchItem

    ''' <summary>
    ''' A group item has no feed, so IsFeed is False; none of the arguments are checked.
    ''' </summary>
    Friend Sub New(ByVal itemHref As String, ByVal itemFullName As String, ByVal itemNames As IReadOnlyList(Of String))
      _Href = itemHref
      _FullName = itemFullName
      _Names = itemNames
    End Sub

    Friend Sub New(ByVal itemHref As String, ByVal alarmFeed As ObixServerAlarmFeed)
      ArgumentNullException.ThrowIfNull(alarmFeed, "feed")
      _Href = itemHref
      ' Feed items get an empty list rather than Nothing, so Names can always be enumerated.
      _Names = Array.Empty(Of String)()
      Me.Feed = alarmFeed
    End Sub

    Friend Sub New(ByVal itemHref As String, ByVal historySource As ObixServerHistoryFeed)
      ArgumentNullException.ThrowIfNull(historySource, "historyFeed")
      _Href = itemHref
      _Names = Array.Empty(Of String)()
      Me.HistoryFeed = historySource
    End Sub

    ' Set when this entry is an alarm feed; a group entry leaves it Nothing.
    Friend Property Feed() As ObixServerAlarmFeed
    ' Set when this entry is a history feed; a tag group leaves it Nothing.
    Friend Property HistoryFeed() As ObixServerHistoryFeed

    ''' <summary>
    ''' Computed on each read, and Feed and HistoryFeed stay settable, so this can change after
    ''' construction.
    ''' </summary>
    Friend ReadOnly Property IsFeed As Boolean
      Get
        Return Feed IsNot Nothing OrElse HistoryFeed IsNot Nothing
      End Get
    End Property

    Friend ReadOnly Property Href As String

    Friend ReadOnly Property FullName As String

    Friend ReadOnly Property Names As IReadOnlyList(Of String)

    Friend Property Answered As String

    Friend Property Changes As Integer

    ''' <summary>
    ''' Holding its own node lets the owning list unlink this item in constant time without a
    ''' search.
    ''' </summary>
    Friend Property PendingNode() As LinkedListNode(Of ObixServerWatchItem)

  End Class

End Namespace
