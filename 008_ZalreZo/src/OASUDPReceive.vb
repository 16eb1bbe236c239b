''' <summary>
''' Holds one shared UDP receive object and exposes user-checked operations on it: adding and
''' removing listening ports, setting and reading its properties, and saving it to or loading it
''' from a configuration file by binary serialization. Each Secure* call first checks the user
''' against a named permission and returns an {"Error", message} pair if that fails. Property
''' requests and replies use parallel name and value arrays. Loading replaces m_UDPReceive with the
''' deserialized object, so every later call acts on the new instance. AddUDPClientTags keeps two
''' dictionaries in step under one lock: source names mapped to value objects, and parameter tag
''' names mapped to the sources that feed them.
''' </summary>
Friend Class OASUDPReceive
	Friend Shared m_UDPReceive As ClassUDPReceive
	Friend Shared m_LoadDefaultUDPReceiveConfiguration As Boolean
	Friend Shared m_UDPReceiveConfigurationFilePath As String = ""
	''' <summary>
	''' Set only after a save or load succeeds, and holds the fully resolved path with its
	''' extension, not the path the caller passed in.
	''' </summary>
	Friend Shared m_LastUsedUDPReceiveConfigurationFilePath As String

	''' <summary>
	''' Keyed by source tag name and holding ClassUDPClientValue objects. The dictionary is also the
	''' lock object that guards both this dictionary and colUDPClientTags.
	''' </summary>
	Friend Shared colUDPClientValues As New Dictionary(Of String, Object)
	''' <summary>
	''' Keyed by "Group.Tag.ParameterType", or "Tag.ParameterType" when there is no group. Each
	''' value is a HashSet(Of String) of the source names bound to that parameter, which lets a
	''' rebind find and detach the old sources.
	''' </summary>
	Friend Shared colUDPClientTags As New Dictionary(Of String, Object)

	''' <summary>
	''' Only the "Port" entry is read and the last one wins. Other names are ignored. If there is no
	''' "Port" entry, UDPPort stays 0 and 0 is passed on. The result array comes straight from
	''' AddPortNumber.
	''' </summary>
	Friend Shared Function SecureAddUDPReceivePort(SecUserName As String, SecPasswordEncrypted As String, PropertyNames() As String, Values() As Object) As String()

		Dim ReturnValue(1) As String
		Dim ErrorString As String = ""

		If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddUDPBroadcastIPAddress", ErrorString, False) = False Then
			ReturnValue(0) = "Error"
			ReturnValue(1) = "Invalid Security Access for Adding UDP Broadcast IP Address and Port Number" & vbCrLf & vbCrLf & ErrorString
			Return ReturnValue
		End If

		Dim UDPPort As Integer

		For i = 0 To PropertyNames.GetLength(0) - 1

			Select Case PropertyNames(i)
				Case "Port"
					' Values(i) is an Object converted implicitly to Integer. A value that is not
					' numeric throws here, and nothing in this method catches it.
					UDPPort = Values(i)
			End Select

		Next

		Return m_UDPReceive.AddPortNumber(UDPPort)

	End Function

	''' <summary>
	''' Works the same way as SecureAddUDPReceivePort but checks a different permission and calls
	''' RemovePortNumber. A missing "Port" entry removes port 0.
	''' </summary>
	Friend Shared Function SecureDeleteUDPReceivePort(SecUserName As String, SecPasswordEncrypted As String, PropertyNames() As String, Values() As Object) As String()

		Dim ReturnValue(1) As String
		Dim ErrorString As String = ""

		If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "DeleteUDPBroadcastIPAddress", ErrorString, False) = False Then
			ReturnValue(0) = "Error"
			ReturnValue(1) = "Invalid Security Access for Deleting UDP Broadcast IP Address and Port Number" & vbCrLf & vbCrLf & ErrorString
			Return ReturnValue
		End If

		Dim UDPPort As Integer

		For i = 0 To PropertyNames.GetLength(0) - 1

			Select Case PropertyNames(i)
				Case "Port"
					UDPPort = Values(i)
			End Select

		Next

		Return m_UDPReceive.RemovePortNumber(UDPPort)

	End Function

	''' <summary>
	''' Once the user is authorized the result is always "Success". Unknown names are skipped, and
	''' settings are applied in array order, so a duplicate name leaves its last value.
	''' </summary>
	Friend Shared Function SecureSetUDPReceiveProperties(SecUserName As String, SecPasswordEncrypted As String, PropertyNames() As String, Values() As Object) As String()

		Dim ReturnValue(1) As String

		Dim ErrorString As String = ""
		If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetUDPBroadcastParameters", ErrorString, False) = False Then
			ReturnValue(0) = "Error"
			ReturnValue(1) = "Invalid Security Access for setting UDP Receive Parameters" & vbCrLf & vbCrLf & ErrorString
			Return ReturnValue
		End If


		ReturnValue(0) = "Success"

		For i = 0 To PropertyNames.GetLength(0) - 1

			Select Case PropertyNames(i)
				Case "EnableUDPReceive"
					m_UDPReceive.EnableReceive = Values(i)
				Case "WatchdogRate"
					m_UDPReceive.WatchdogRate = Values(i)
				Case "PortNumbers"
					' The given list becomes the complete port set: every existing port is cleared
					' before the new ones are added.
					m_UDPReceive.RemoveAllPortNumbers()
					m_UDPReceive.AddPortNumbers(Values(i))
			End Select

		Next

		Return ReturnValue

	End Function

	''' <summary>
	''' The reply shape depends on the branch. Defaults and version below 2 give {"Success",
	''' names(), values()}. Version 2 or higher gives {"Success", converted array}. An authorization
	''' failure gives {"Error", message}.
	''' </summary>
	Friend Shared Function SecureGetUDPReceiveProperties(SecUserName As String, SecPasswordEncrypted As String, ConvertPropertiesVersion As Integer, return_defaults As Boolean, UseProtobuf As Boolean) As Object


		Dim ReturnValue(1) As Object

		' The defaults branch returns before the user check, so it needs no valid credentials.
		If return_defaults = True Then

			Dim objClassOASProperties As New ClassOASProperties
			Dim lstProperties As List(Of BrateRa.ClassProperty)
			lstProperties = objClassOASProperties.GetDefaultUDPReceiveConfig()

			Dim conv() As Object = objClassOASProperties.ConvertPropertiesToNamesAndValues(lstProperties, False)
			Dim propertyNames As String() = CType(conv(0), String())
			Dim propertyValues As Object() = CType(conv(1), Object())

			ReturnValue = New Object() {"Success", propertyNames, propertyValues}

			Return ReturnValue

		End If

		Dim ErrorString As String = ""

		If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetUDPBroadcastParameters", ErrorString, False) = False Then
			ReturnValue(0) = "Error"
			ReturnValue(1) = "Invalid Security Access for obtaining UDP Broadcast Parameters" & vbCrLf & vbCrLf & ErrorString
			Return ReturnValue
		End If

		ReturnValue(0) = "Success"

		Dim PropertyNameList As New List(Of String)
		Dim PropertyValueList As New List(Of Object)

		PropertyNameList.Add("EnableUDPReceive")
		PropertyValueList.Add(m_UDPReceive.EnableReceive)

		PropertyNameList.Add("WatchdogRate")
		PropertyValueList.Add(m_UDPReceive.WatchdogRate)

		PropertyNameList.Add("PortNumbers")
		PropertyValueList.Add(m_UDPReceive.GetPortNumbers)

		' For example, version 1 returns names {"EnableUDPReceive", "WatchdogRate", "PortNumbers"}
		' with their live values in the same order. Version 2 wraps the same three pairs as
		' ClassProperty items for ConvertPropertiesToArray.
		If ConvertPropertiesVersion >= 2 Then
			Dim objClassOASProperties As New ClassOASProperties
			Dim lstProperties As New List(Of BrateRa.ClassProperty)
			For i = 0 To PropertyNameList.Count - 1


				Dim objProperty As New BrateRa.ClassProperty
				objProperty.PropName = PropertyNameList(i)
				objProperty.PropValue = PropertyValueList(i)
				lstProperties.Add(objProperty)
			Next

			ReturnValue(1) = objClassOASProperties.ConvertPropertiesToArray(lstProperties, ConvertPropertiesVersion, UseProtobuf)
		Else

			ReturnValue = New Object() {"Success", PropertyNameList.ToArray, PropertyValueList.ToArray}

		End If

		Return ReturnValue

	End Function


	''' <summary>
	''' Normalizes the path in stages, then accepts it only if OASConvert.SetConfigFilePath with
	''' ".UDPReceive" returns the same string, ignoring case. The success result is a one-element
	''' array, while every error is a two-element pair.
	''' </summary>
	Friend Shared Function localSaveUDPReceiveConfiguration(ConfigurationFilePath As String) As String()

		Dim ReturnValue(1) As String


		Try
			If ConfigurationFilePath = "" Then
				ReturnValue(0) = "Error"
				ReturnValue(1) = "UDP Receive File Name is Blank"
				Return ReturnValue
			End If
			If ConfigurationFilePath = "ConfigFiles" Then
				ReturnValue(0) = "Error"
				ReturnValue(1) = "Cannot Save UDP Receive Configuration, File Name is not specified"
				Return ReturnValue
			End If
			If ConfigurationFilePath.StartsWith("ConfigFiles\") Or ConfigurationFilePath.StartsWith("ConfigFiles/") Then
				' "ConfigFiles\" and "ConfigFiles/" are both 12 characters. So
				' "ConfigFiles/Site.UDPReceive" becomes configFilesDir, a separator, then
				' "Site.UDPReceive".
				ConfigurationFilePath = ConfigurationFilePath.Remove(0, 12)
				ConfigurationFilePath = OASSystem.configFilesDir & System.IO.Path.DirectorySeparatorChar & ConfigurationFilePath
			End If
			If ConfigurationFilePath.StartsWith("\") Then
				' A single leading backslash is taken relative to baseDir. A "\\" prefix is left
				' as it is.
				If ConfigurationFilePath.StartsWith("\\") = False Then
					ConfigurationFilePath = OASSystem.baseDir & ConfigurationFilePath.Remove(0, 1)
				End If
			End If

			Dim inFilePath As String = ConfigurationFilePath
			ConfigurationFilePath = OASConvert.SetConfigFilePath(ConfigurationFilePath, ".UDPReceive")
			If inFilePath.ToLower <> ConfigurationFilePath.ToLower Then
				ReturnValue(0) = "Error"
				ReturnValue(1) = "File must be saved to " & OASSystem.configFilesDir & " directory with file extension .UDPReceive"
				Return ReturnValue
			End If

			Try

				' FileMode.Create overwrites an existing file of the same name.
				Using mFileStream As New IO.FileStream(ConfigurationFilePath, IO.FileMode.Create)
					Dim mBinaryFormatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter With {.Binder = TypeOnlyBinder.Default}

					mBinaryFormatter.Serialize(mFileStream, m_UDPReceive)
				End Using

				m_LastUsedUDPReceiveConfigurationFilePath = ConfigurationFilePath
			Catch ex As Exception
				If OASLogs.m_LogErrors Then OASLogs.LogError("SaveUDPReceiveConfiguration: Exception")
				ReturnValue(0) = "Error"
				ReturnValue(1) = "Error Saving UDP Receive File " & ConfigurationFilePath
				Return ReturnValue
			End Try

			ReturnValue = New String() {"Success"}

		Catch ex As Exception
			If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localSaveUDPReceiveConfiguration: Main Exception")
			' Recreated with two slots so the error pair fits, whatever ReturnValue held when the
			' exception occurred.
			ReturnValue = New String(1) {}
			ReturnValue(0) = "Error"
			ReturnValue(1) = "Error saving UDP Receive configuration"
		End Try

		Return ReturnValue

	End Function

	''' <summary>
	''' Uses the same prefix handling as the save. It also puts a bare file name into configFilesDir
	''' and appends the extension when it is missing, so "Plant" resolves to configFilesDir, a
	''' separator, then "Plant.UDPReceive". With the default localMasterOverride = True, the
	''' directory check below is skipped.
	''' </summary>
	Friend Shared Function localLoadUDPReceiveConfiguration(ConfigurationFilePath As String, Optional localMasterOverride As Boolean = True) As String()


		Dim ReturnValue(1) As String

		Try
			If ConfigurationFilePath = "" Then
				ReturnValue(0) = "Error"
				ReturnValue(1) = "UDP Receive File Name is Blank"
				Return ReturnValue
			End If
			If ConfigurationFilePath = "ConfigFiles" Then
				ReturnValue(0) = "Error"
				ReturnValue(1) = "Cannot Load UDP Receive Configuration, File Name is not specified"
				Return ReturnValue
			End If
			If ConfigurationFilePath.StartsWith("ConfigFiles\") Or ConfigurationFilePath.StartsWith("ConfigFiles/") Then
				ConfigurationFilePath = ConfigurationFilePath.Remove(0, 12)
				ConfigurationFilePath = OASSystem.configFilesDir & System.IO.Path.DirectorySeparatorChar & ConfigurationFilePath
			End If
			If ConfigurationFilePath.StartsWith("\") Then
				If ConfigurationFilePath.StartsWith("\\") = False Then
					ConfigurationFilePath = OASSystem.baseDir & ConfigurationFilePath.Remove(0, 1)
				End If
			End If
			If ConfigurationFilePath.LastIndexOf(IO.Path.DirectorySeparatorChar) < 0 Then
				ConfigurationFilePath = OASSystem.configFilesDir & IO.Path.DirectorySeparatorChar & ConfigurationFilePath
			End If
			If ConfigurationFilePath.ToLower.EndsWith(".udpreceive") = False Then
				ConfigurationFilePath &= ".UDPReceive"
			End If
			' As a save, a load asked by a user reads only a file of the ConfigFiles directory.
			If Not localMasterOverride AndAlso ConfigurationFilePath.ToLower <> OASConvert.SetConfigFilePath(ConfigurationFilePath, ".UDPReceive").ToLower Then
				ReturnValue(0) = "Error"
				ReturnValue(1) = "File must be loaded from " & OASSystem.configFilesDir & " directory with file extension .UDPReceive"
				Return ReturnValue
			End If


			' Declared outside the Try so the Catch block can close a stream that opened before
			' the failure.
			Dim mFileStream As IO.FileStream = Nothing
			Try

				mFileStream = New IO.FileStream(ConfigurationFilePath, IO.FileMode.Open, IO.FileAccess.Read)
				Dim mBinaryFormatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter With {.Binder = TypeOnlyBinder.Default}
				' If deserialization throws, the assignment never happens and the previous
				' m_UDPReceive stays in use.
				m_UDPReceive = mBinaryFormatter.Deserialize(mFileStream)


				mFileStream.Close()

				m_LastUsedUDPReceiveConfigurationFilePath = ConfigurationFilePath

			Catch ex As Exception
				If OASLogs.m_LogErrors Then OASLogs.LogError("LoadUDPReceiveConfiguration: Exception")
				ReturnValue(0) = "Error"
				ReturnValue(1) = "Error Loading UDP Receive File " & ConfigurationFilePath
				' Closing is wrapped separately so that a failure while closing cannot replace the
				' error pair already prepared.
				Try
					If mFileStream IsNot Nothing Then mFileStream.Close()
				Catch
				End Try
				Return ReturnValue
			End Try

			ReturnValue = New String() {"Success"}

		Catch ex As Exception
			If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localLoadUDPReceiveConfiguration: Main Exception")
			ReturnValue = New String(1) {}
			ReturnValue(0) = "Error"
			ReturnValue(1) = "Error loading UDP Receive configuration"
		End Try

		Return ReturnValue

	End Function

	Friend Shared Function localUDPReceiveCSVHeaderString() As String

		Return "Port Number"

	End Function

	''' <summary>
	''' The four arrays are parallel by index. Items with an empty source name are skipped. For each
	''' remaining item the parameter's update callback is attached to the source's value object, and
	''' when runtime is already active the callback is fed the current value at once. An exception
	''' is logged and stops the loop, and items already processed stay bound.
	''' </summary>
	Friend Shared Sub AddUDPClientTags(TagNames() As String, ReferenceGroups() As String, ParameterTypeStrings() As String, SourceTags() As String, RuntimeAlreadyActive As Boolean)

		Try
			Dim LookupTagName As String
			Dim ReferenceGroup As String
			Dim udpClientValue As ClassUDPClientValue
			Dim udpClientTags As HashSet(Of String)
			Dim ParameterTagName As String

			Dim i As Integer = 0
			SyncLock colUDPClientValues
				For i = 0 To TagNames.GetLength(0) - 1
					ReferenceGroup = ReferenceGroups(i)
					If ReferenceGroup = "" Then
						' For example, tag "Pump1" with type "Value" and group "" gives
						' "Pump1.Value". With group "Area2" the same tag gives
						' "Area2.Pump1.Value".
						ParameterTagName = TagNames(i) & "." & ParameterTypeStrings(i)
					Else
						ParameterTagName = ReferenceGroup & "." & TagNames(i) & "." & ParameterTypeStrings(i)
					End If

					LookupTagName = SourceTags(i)
					If LookupTagName = "" Then Continue For

					' During runtime, rebinding a known parameter first detaches it from every
					' source it had. A source entry is dropped when RemoveTagParameter returns
					' True. The parameter's mapping is then removed so it can be rebuilt below.
					If RuntimeAlreadyActive AndAlso colUDPClientValues.Count > 0 AndAlso colUDPClientTags.ContainsKey(ParameterTagName) Then
						Dim existingTagList As HashSet(Of String) = colUDPClientTags(ParameterTagName)
						For Each variablename In existingTagList
							If colUDPClientValues.ContainsKey(variablename) Then
								udpClientValue = colUDPClientValues(variablename)
								If udpClientValue.RemoveTagParameter(ParameterTagName) Then
									colUDPClientValues.Remove(variablename)
								End If
							End If
						Next
						colUDPClientTags.Remove(ParameterTagName)
					End If

					' Reset on each item so that the immediate push below happens only when a
					' parameter tag was found for this item. Without the reset, udpClientValue
					' could still hold an object from an earlier item.
					Dim runtimeTagUpdate As DelegateUDPClientTagUpdateValues = Nothing

					If colUDPClientValues.ContainsKey(LookupTagName) Then
						udpClientValue = colUDPClientValues(LookupTagName)
						' If GetTag_Parameter returns Nothing, the item is skipped without any
						' error. The same holds in the new-source branch.
						Dim ParameterTag As ClassParameter = OASTags.GetTag_Parameter(ParameterTypeStrings(i), TagNames(i), ReferenceGroup, True)
						If ParameterTag IsNot Nothing Then
							runtimeTagUpdate = AddressOf ParameterTag.UDPClientValueUpdate
							udpClientValue.AddTagParameter(ParameterTagName, runtimeTagUpdate)
							If colUDPClientTags.ContainsKey(ParameterTagName) Then
								udpClientTags = colUDPClientTags(ParameterTagName)
							Else
								udpClientTags = New HashSet(Of String)
								colUDPClientTags.Add(ParameterTagName, udpClientTags)
							End If
							If udpClientTags.Contains(LookupTagName) = False Then
								udpClientTags.Add(LookupTagName)
							End If
						End If
					Else
						Dim ParameterTag As ClassParameter = OASTags.GetTag_Parameter(ParameterTypeStrings(i), TagNames(i), ReferenceGroup, True)
						If ParameterTag IsNot Nothing Then
							runtimeTagUpdate = AddressOf ParameterTag.UDPClientValueUpdate
							udpClientValue = New ClassUDPClientValue(LookupTagName, ParameterTagName, runtimeTagUpdate)
							colUDPClientValues.Add(LookupTagName, udpClientValue)
							If colUDPClientTags.ContainsKey(ParameterTagName) Then
								udpClientTags = colUDPClientTags(ParameterTagName)
							Else
								udpClientTags = New HashSet(Of String)
								colUDPClientTags.Add(ParameterTagName, udpClientTags)
							End If
							If udpClientTags.Contains(LookupTagName) = False Then
								udpClientTags.Add(LookupTagName)
							End If
						End If
					End If

					If RuntimeAlreadyActive = True Then
						If udpClientValue IsNot Nothing And runtimeTagUpdate IsNot Nothing Then
							' The push uses the client's stored value and qualities but stamps the
							' current time, in UTC or local time depending on TimeStampIsUTC.
							If TimeStampIsUTC = True Then
								runtimeTagUpdate.Invoke(udpClientValue.Value, Date.UtcNow, udpClientValue.Quality, udpClientValue.OPCQuality)
							Else
								runtimeTagUpdate.Invoke(udpClientValue.Value, Date.Now, udpClientValue.Quality, udpClientValue.OPCQuality)
							End If
						End If
					End If
				Next
			End SyncLock
		Catch ex As Exception
			If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: AddUDPClientTags: Main Exception: " & ex.Message)
		End Try

	End Sub
End Class
