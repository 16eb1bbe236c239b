' Appends a name and its value to two parallel lists, pairing them by shared index.
Option Explicit On
Option Strict On

Partial Public Class ClassDriverInterface

#Region "NV Pair functions"

	Private Sub AddNV(ByVal namesList As List(Of Object), ByVal valueList As List(Of Object), ByVal name As String, ByVal value As Object)
		' Both lists must grow together, or later names and values stop lining up.
		namesList.Add(name)
		valueList.Add(value)
	End Sub

#End Region

End Class
