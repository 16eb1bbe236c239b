Class FENREVELConvert

	''' <summary>
	''' adjusts the config file name with the directory and extension
	''' </summary>
	''' <param name="strConfigFilePath">the config file name or path specifed in the new config file dialogs</param>
	''' <param name="extension">".db"  ".Groups"</param>
	''' <returns>the full path name for the config file in the config dir</returns>
	''' <remarks>adds the extension if there is no extension on the file name</remarks>
	Friend Shared Function SetConfigFilePath(strConfigFilePath As String, ByVal extension As String) As String

		Dim intLocation As Integer = strConfigFilePath.LastIndexOf("\")
		If intLocation > -1 Then
			strConfigFilePath = strConfigFilePath.Remove(0, intLocation + 1)
		End If

		intLocation = strConfigFilePath.LastIndexOf("/")
		If intLocation > -1 Then
			strConfigFilePath = strConfigFilePath.Remove(0, intLocation + 1)
		End If

		If Not strConfigFilePath.ToLower().EndsWith(extension.ToLower()) Then
			strConfigFilePath = strConfigFilePath & extension
		End If

		Return FENREVELSystem.configFilesDir & System.IO.Path.DirectorySeparatorChar & strConfigFilePath

	End Function
End Class
