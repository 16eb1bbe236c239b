''' <summary>
''' Turns a publish topic template into an ordered list of literal and variable parts and caches the
''' result for each exact text. Parse is the only way in: it returns the cached instance for a text
''' or builds one with the private constructor, and it clears the whole cache once the cache holds
''' 500 entries. The constructor scans left to right. A {name} that
''' MessageFormatPattern.ReadVariable accepts and that is allowed in topics becomes its own part,
''' while a {{name}} is kept inside the literal text as {name}.
''' </summary>
Friend NotInheritable Class PublishTopicPattern
	Private Const MaxCached As Integer = 500
	Private Shared ReadOnly m_Cache As New Concurrent.ConcurrentDictionary(Of String, PublishTopicPattern)(StringComparer.Ordinal)

	Friend ReadOnly Text As String
	Friend ReadOnly IsPattern As Boolean
	Friend ReadOnly Parts As New List(Of MessageFormatPattern.Part)
	Friend ReadOnly NotVariables As New List(Of String)
	Friend ReadOnly PropertyNames As New List(Of String)
	Friend ReadOnly UsesSchemaName As Boolean

	Friend Shared Function Parse(ByVal localText As String) As PublishTopicPattern
		If localText Is Nothing Then localText = ""
		Dim Result As PublishTopicPattern
		Dim Cached As PublishTopicPattern = Nothing
		If m_Cache.TryGetValue(localText, Cached) Then
			Result = Cached
		Else
			Result = New PublishTopicPattern(localText)
			' When the cache is full it is emptied entirely rather than trimmed, so the next 500
			' distinct texts refill it.
			If m_Cache.Count >= MaxCached Then m_Cache.Clear()
			m_Cache(localText) = Result
		End If
		Return Result
	End Function

	Private Sub New(ByVal localText As String)
		Me.Text = localText
		Dim Sb As New System.Text.StringBuilder
		Dim I As Integer = 0
		While I < localText.Length
			Dim C As Char = localText(I)
			If C = "{"c Then
				' A {{name}} keeps {name} in the literal buffer and sets IsPattern without adding
				' a variable part. If the name is not a valid topic variable, scanning falls
				' through to the single-brace check at the same position.
				If I + 1 < localText.Length AndAlso localText(I + 1) = "{"c Then
					Dim EndPair As Integer = localText.IndexOf("}}", I + 2, StringComparison.Ordinal)
					If EndPair > 0 Then
						Dim VarText As String = localText.Substring(I + 2, EndPair - I - 2)
						' Reject variable text that still contains a brace.
						If VarText.IndexOf("{"c) < 0 AndAlso VarText.IndexOf("}"c) < 0 Then
							Dim VarPart As MessageFormatPattern.Part = MessageFormatPattern.ReadVariable(VarText)
							If VarPart IsNot Nothing AndAlso VarPart.AllowedInTopic Then
								Sb.Append("{"c).Append(VarText).Append("}"c)
								IsPattern = True
								I = EndPair + 2
								Continue While
							End If
						End If
					End If
				End If
				Dim Closing As Integer = localText.IndexOf("}"c, I + 1)
				Dim Starting As Integer = localText.IndexOf("{"c, I + 1)
				' A single brace counts only when its closing brace comes before any other opening
				' brace: in {a{b} the first brace is kept as text and {b} is read next.
				If Closing > I AndAlso (Starting < 0 OrElse Starting > Closing) Then
					Dim Raw As String = localText.Substring(I, Closing - I + 1)
					Dim Part As MessageFormatPattern.Part = MessageFormatPattern.ReadVariable(localText.Substring(I + 1, Closing - I - 1))
					If Part IsNot Nothing AndAlso Part.AllowedInTopic Then
						If Sb.Length > 0 Then
							Parts.Add(New MessageFormatPattern.Part() With {.Text = Sb.ToString()})
							Sb.Clear()
						End If
						Part.Text = Raw
						Parts.Add(Part)
						IsPattern = True
						If Part.Name = "schemaname" Then UsesSchemaName = True
						If Part.Name = "property" AndAlso Not PropertyNames.Contains(Part.Argument, StringComparer.OrdinalIgnoreCase) Then PropertyNames.Add(Part.Argument)
					Else
						' Unrecognised brace text stays literal and is recorded once in
						' NotVariables.
						Sb.Append(Raw)
						If Not NotVariables.Contains(Raw) Then NotVariables.Add(Raw)
					End If
					I = Closing + 1
					Continue While
				End If
			End If
			Sb.Append(C)
			I += 1
		End While
		If Sb.Length > 0 Then Parts.Add(New MessageFormatPattern.Part() With {.Text = Sb.ToString()})
	End Sub
End Class
