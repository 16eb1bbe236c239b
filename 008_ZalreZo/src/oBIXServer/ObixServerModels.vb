Option Strict Off
Option Explicit On

Imports System.Collections.Generic

Namespace oBIXServer

	' a history log: its name and the paths of its tags.
	Friend NotInheritable Class ObixServerHistoryLog

		Private _Name As String
		Private _TagPaths As IReadOnlyList(Of String)

		Friend Sub New(ByVal name As String, ByVal tagPaths As IEnumerable(Of String))
			' Nothing becomes "".
			Me._Name = If(name, "")
			' ToList copies, so later changes to the caller's sequence do not show here. Nothing
			' gives an empty list.
			Me._TagPaths = If(tagPaths, Array.Empty(Of String)()).ToList()
		End Sub

		Friend ReadOnly Property Name() As String
			Get
				Return _Name
			End Get
		End Property

		Friend ReadOnly Property TagPaths() As IReadOnlyList(Of String)
			Get
				Return _TagPaths
			End Get
		End Property

	End Class

	' one history record: a value at a time stamp that keeps its offset.
	Friend NotInheritable Class ObixServerHistoryRecord

		Private _Timestamp As DateTimeOffset
		Private _Value As Object

		Friend Sub New(ByVal timestamp As DateTimeOffset, ByVal value As Object)
			Me._Timestamp = timestamp
			Me._Value = value
		End Sub

		Friend ReadOnly Property Timestamp() As DateTimeOffset
			Get
				Return _Timestamp
			End Get
		End Property

		Friend ReadOnly Property Value() As Object
			Get
				Return _Value
			End Get
		End Property

	End Class

End Namespace
