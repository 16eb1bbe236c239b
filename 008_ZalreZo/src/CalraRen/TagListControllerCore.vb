' Manages a session's tag lists over REST: creating, replacing, deleting, reading and writing
' them. Update and delete hold session.TagListsLock while they change session.TagLists. After the
' change they collect the removed list's paths that no remaining TagList still uses and pass them
' to OASWebComm.RemoveWebClientTags. GetTagList fetches current values for the stored list's paths
' and copies them onto its Tag objects. SetTagList writes the caller's values, with timestamps
' when every value has one.
Namespace CalraRen

Public Class TagListControllerCore

	Public Shared Function CreateTagList(session As WebRESTSession, taglist As Messages.TagList) As Messages.Response
		' AddTagList is given Nothing as the id, so the session assigns one. That id is copied
		' onto the list so the response reports it.
		Dim tagListID As String = session.AddTagList(taglist, Nothing)
		taglist.id = tagListID
		'
		Dim _resp As New Messages.Response With {
		  .status = "OK",
		  .data = New Messages.CRUDData With {.id = taglist.id.ToString},
		  .messages = New List(Of String)(New String() {"CREATE COMPLETE"})
		}
		Return _resp
	End Function

	Public Shared Function UpdateTagList(session As WebRESTSession, taglist As Messages.TagList) As Messages.Response
		SyncLock session.TagListsLock
			Dim _taglist = session.GetWebTagList(taglist.id)
			' An unknown id returns Nothing rather than an error response, and nothing is changed.
			If _taglist Is Nothing Then Return Nothing
			'
			Dim _uniquepaths As New Dictionary(Of String, Object)
			Dim _todeltaglist As Messages.TagList = _taglist
			For Each _totagitem As Messages.Tag In _todeltaglist.tags
				If Not _uniquepaths.ContainsKey(_totagitem.path) Then
					_uniquepaths.Add(_totagitem.path, _totagitem.path)
				End If
			Next
			'
			session.RemoveTagList(_todeltaglist.id)
			'
			session.AddTagList(taglist, taglist.id)
			'
			For Each it In session.TagLists.Values
				' This is an exact type match, so entries of any other type, subclasses included,
				' do not protect a path.
				If it.[GetType]() Is GetType(Messages.TagList) Then
					Dim _tagEntry As Messages.TagList = it
					For Each _totagitem As Messages.Tag In _tagEntry.tags
						If _uniquepaths.ContainsKey(_totagitem.path) Then
							_uniquepaths.Remove(_totagitem.path)
						End If
					Next
				End If
			Next
			If _uniquepaths.Count > 0 Then
				Dim _deletepaths(_uniquepaths.Count - 1) As String
				_uniquepaths.Keys.CopyTo(_deletepaths, 0)
				OASWebComm.RemoveWebClientTags(session.Username, session.CryptPassword, _deletepaths)
			End If
		End SyncLock
		'
		Dim _resp As New Messages.Response With {
	  .status = "OK",
	  .data = New Messages.CRUDData With {.id = taglist.id.ToString},
	  .messages = New List(Of String)(New String() {"UPDATE COMPLETE"})
	}
		Return _resp
	End Function

	''' <summary>
	''' Returns only tags with a non-blank path that the value call answered for. The Tag objects
	''' are the stored list's own, so the new values are written back into the session's list.
	''' </summary>
	Public Shared Function GetTagList(session As WebRESTSession, id As String, newonly As Boolean, skipinit As Boolean) As Messages.TagList
		'
		Dim _taglist = session.GetWebTagList(id)
		If _taglist Is Nothing Then Return Nothing
		'
		Dim _resp As Messages.TagList = _taglist
		Dim _reqtags As New Messages.TagList
		_reqtags.tags = New List(Of Messages.Tag)
		_reqtags.id = _resp.id
		'
		Dim _paths As New List(Of String)
		For Each _tagitem As Messages.Tag In _resp.tags
			If Not String.IsNullOrWhiteSpace(_tagitem.path) Then
				_paths.Add(_tagitem.path)
			End If
		Next
		'
		Try
			' Failures in usage tracking are swallowed so the read still happens.
			If OASTagUsage.TrackTagUsage AndAlso Not OASConfig.AuditContext.IsWebConfig Then
				For Each path In _paths
					OASTagUsage.RecordRead(path, OASTagUsage.ClientType.Rest)
				Next
			End If
		Catch
		End Try
		'
		Dim res As Dictionary(Of String, Object)
		res = OASWebComm.GetWebClientTagValues(session.Username, session.CryptPWforLocal, _paths.ToArray, newonly, skipinit, id, True)
		' LCID 1033 is en-US, so numbers format with a dot whatever the server culture: 2.5
		' becomes "2.5".
		Dim py_format0 As New Globalization.CultureInfo(1033, True)

		For Each _tagitem As Messages.Tag In _resp.tags
			If Not String.IsNullOrWhiteSpace(_tagitem.path) AndAlso res.ContainsKey(_tagitem.path) Then
				Dim sres As ClassTagValueQualAndDataType = res(_tagitem.path)
				Try
					' On bad quality the value is not overwritten and keeps whatever the stored
					' tag held. Quality, type and timestamp are still updated.
					If sres.Quality Then
						' Array types become JSON-like text. Strings are quoted with inner quotes
						' escaped: {"a", "b"c"} gives ["a","b\"c"]. Numbers stay bare: {1, 2.5}
						' gives [1,2.5]. A value that is not an array gives "[]".
						If sres.DataType.EndsWith("[]") Then
							Dim _scalarValues As New List(Of String)
							If IsArray(sres.Value) Then
								For Each _scalar In CType(sres.Value, Object())
									Dim _scalarString As String = If(_scalar Is Nothing, Nothing, Convert.ToString(_scalar, py_format0))
									Dim _scalarstring2 As String = ""
									If sres.DataType.ToLower.StartsWith("string") Then
										_scalarstring2 = String.Format("""{0}""", _scalarString.ToString.Replace("""", "\"""))
									Else
										_scalarstring2 = _scalarString.ToString
									End If
									_scalarValues.Add(_scalarstring2)
								Next
							End If
							_tagitem.value = String.Format("[{0}]", String.Join(",", _scalarValues.ToArray))
						Else

							_tagitem.value = Convert.ToString(sres.Value, py_format0)
						End If
					End If
					_tagitem.quality = sres.Quality
					_tagitem.type = sres.DataType
					' Timestamps are milliseconds since OASTime.dt1970. Local and Unspecified
					' kinds go through ToUniversalTime first.
					If sres.TimeStamp.Kind <> DateTimeKind.Utc Then
						_tagitem.timestamp = sres.TimeStamp.ToUniversalTime.Subtract(OASTime.dt1970).TotalMilliseconds
					Else
						_tagitem.timestamp = sres.TimeStamp.Subtract(OASTime.dt1970).TotalMilliseconds
					End If

				Catch ex As Exception
					' If formatting throws, the raw value is stored instead. If that also fails,
					' the value is blanked and quality forced to False, so the tag is still
					' returned.
					Try
						_tagitem.value = sres.Value
						_tagitem.quality = sres.Quality
						_tagitem.type = sres.DataType
						If sres.TimeStamp.Kind <> DateTimeKind.Utc Then
							_tagitem.timestamp = sres.TimeStamp.ToUniversalTime.Subtract(OASTime.dt1970).TotalMilliseconds
						Else
							_tagitem.timestamp = sres.TimeStamp.Subtract(OASTime.dt1970).TotalMilliseconds
						End If

					Catch
						_tagitem.value = ""
						_tagitem.quality = False

						_tagitem.type = sres.DataType
						If sres.TimeStamp.Kind <> DateTimeKind.Utc Then
							_tagitem.timestamp = sres.TimeStamp.ToUniversalTime.Subtract(OASTime.dt1970).TotalMilliseconds
						Else
							_tagitem.timestamp = sres.TimeStamp.Subtract(OASTime.dt1970).TotalMilliseconds
						End If
					End Try
				End Try
				_tagitem.type = sres.DataType
				_reqtags.tags.Add(_tagitem)
			End If
		Next
		'
		Return _reqtags

	End Function

	''' <summary>
	''' Same release logic as UpdateTagList, but the entry is removed from session.TagLists directly
	''' and nothing is added back.
	''' </summary>
	Public Shared Function DeleteTagList(session As WebRESTSession, id As String) As Messages.Response
		SyncLock session.TagListsLock
			Dim _taglist = session.GetWebTagList(id)
			If _taglist Is Nothing Then Return Nothing
			'
			Dim _uniquepaths As New Dictionary(Of String, Object)
			Dim _todeltaglist As Messages.TagList = _taglist
			For Each _totagitem As Messages.Tag In _todeltaglist.tags
				If Not _uniquepaths.ContainsKey(_totagitem.path) Then
					_uniquepaths.Add(_totagitem.path, _totagitem.path)
				End If
			Next
			'
			session.TagLists.Remove(id)
			'
			For Each it In session.TagLists.Values
				If it.[GetType]() Is GetType(Messages.TagList) Then
					Dim _tagEntry As Messages.TagList = it
					For Each _totagitem As Messages.Tag In _tagEntry.tags
						If _uniquepaths.ContainsKey(_totagitem.path) Then
							_uniquepaths.Remove(_totagitem.path)
						End If
					Next
				End If
			Next
			If _uniquepaths.Count > 0 Then
				Dim _deletepaths(_uniquepaths.Count - 1) As String
				_uniquepaths.Keys.CopyTo(_deletepaths, 0)
				OASWebComm.RemoveWebClientTags(session.Username, session.CryptPassword, _deletepaths)
			End If
		End SyncLock
		'
		Dim _resp As New Messages.Response With {
		  .status = "OK",
		  .data = New Messages.CRUDData With {.id = id},
		  .messages = New List(Of String)(New String() {"DELETE COMPLETE"})
		}
		Return _resp

	End Function

	Public Shared Function SetTagList(session As WebRESTSession, taglist As Messages.TagList) As Messages.Response
		Dim _resp As New Messages.Response With {
		  .status = "OK",
		  .messages = New List(Of String)(New String() {"SET OPERATION COMPLETE"})
		}
		' A missing list or an empty value set gives an ERROR response, and no write is attempted.
		If taglist Is Nothing OrElse taglist.values Is Nothing OrElse taglist.values.Count = 0 Then
			_resp.status = "ERROR"
			_resp.messages = New List(Of String)(New String() {
				"Missing values to set for Tags"
			})
			Return _resp
		End If
		Dim _paths As New List(Of String)
		Dim _values As New List(Of Object)
		Dim _times As New List(Of DateTime)
		Dim py_format0 As New Globalization.CultureInfo(1033, True)
		For Each tv As Messages.TagValue In taglist.values
			' Blank paths are dropped with their value, keeping _paths and _values aligned by
			' index.
			If Not String.IsNullOrWhiteSpace(tv.path) Then
				_paths.Add(tv.path)
				_values.Add(tv.value)
				' Only positive timestamps count, so a zero means "no timestamp" for that value.
				If tv.timestamp > 0 Then _times.Add(OASTime.dt1970.AddMilliseconds(tv.timestamp))
			End If
		Next
		'
		Dim _transloginfo As String = ""
		' The log text is built only when REST transaction logging is on. Only the plain write
		' receives it.
		If OASLogs.m_LogTransactionsRESTAPI AndAlso Not session Is Nothing Then
			_transloginfo &= vbCrLf & " User: " & session.Username
			_transloginfo &= vbCrLf & " ClientId: " & session.ClientId
			_transloginfo &= vbCrLf & " Tags:"
			For Each tagname As String In _paths
				_transloginfo &= vbCrLf & "  " & tagname
			Next
		End If
		'
		If _times.Count = _paths.Count Then
			OASWriteTagValues.SecureWriteTagValuesWithTimeStamps(session.Username, session.CryptPWforLocal, _paths.ToArray, _values.ToArray, _times.ToArray)
		Else
			OASWriteTagValues.SecureWriteTagValues(session.Username, session.CryptPWforLocal, _transloginfo, _paths.ToArray, _values.ToArray, False)
		End If
		'
		Return _resp
	End Function

End Class

End Namespace
