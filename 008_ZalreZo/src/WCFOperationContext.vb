''' <summary>
''' Holds a string-keyed item dictionary for each instance; the private constructor means only code
''' inside this class can create instances.
''' </summary>
Public Class WCFOperationContext
	Private ReadOnly _itm As IDictionary(Of String, Object)

	Private Sub New()
		_itm = New Dictionary(Of String, Object)
	End Sub

	Public ReadOnly Property Items As IDictionary(Of String, Object)
		Get
			Return _itm
		End Get
	End Property

	' Accessor to a async context
	Public Shared ReadOnly Property Current As WCFOperationContext
		Get
			Return Nothing
		End Get
	End Property
End Class
