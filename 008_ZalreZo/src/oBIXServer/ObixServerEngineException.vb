Option Strict Off
Option Explicit On

Namespace oBIXServer

	' an exception carrying the message of a failure in the oBIX server.
	Friend NotInheritable Class ObixServerEngineException
		Inherits Exception

		''' <summary>
		''' The message is passed as given and becomes Message.
		''' </summary>
		Friend Sub New(ByVal message As String)
			MyBase.New(message)
		End Sub

	End Class

End Namespace
