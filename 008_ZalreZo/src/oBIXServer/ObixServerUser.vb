Option Strict Off
Option Explicit On

Namespace oBIXServer

	' a user of the server: its name, its crypt password and its local password. It is
	' built once and never changed.
	Friend NotInheritable Class ObixServerUser

		''' <summary>
		''' Its empty name is what UserText reports as "anonymous".
		''' </summary>
		Private Shared _Anonymous As New ObixServerUser("", "")

		Private _Name As String
		Private _CryptPassword As String
		Private _LocalPassword As String

		Friend Sub New(ByVal name As String, ByVal cryptPassword As String)
			' The local password is left as "".
			Me.New(name, cryptPassword, "")
		End Sub

		Friend Sub New(ByVal name As String, ByVal cryptPassword As String, ByVal localPassword As String)
			' Nothing becomes "" so no property ever returns Nothing.
			Me._Name = If(name, "")
			Me._CryptPassword = If(cryptPassword, "")
			Me._LocalPassword = If(localPassword, "")
		End Sub

		Friend ReadOnly Property Name() As String
			Get
				Return _Name
			End Get
		End Property

		Friend ReadOnly Property CryptPassword() As String
			Get
				Return _CryptPassword
			End Get
		End Property

		' the local password, or "" when none was given.
		Friend ReadOnly Property LocalPassword() As String
			Get
				Return _LocalPassword
			End Get
		End Property

		' the shared anonymous user: an empty name and no passwords.
		Friend Shared ReadOnly Property Anonymous() As ObixServerUser
			Get
				Return _Anonymous
			End Get
		End Property

	End Class

End Namespace
