' Saves a shared string-keyed dictionary of arbitrary objects to a binary file with
' BinaryFormatter, and loads it back. The file holds a version integer, an entry count, then each
' key followed by its serialized value, and loading reads that same sequence. Both routines lock
' the dictionary while using it, and both log failures instead of throwing.
Imports Newtonsoft.Json
Imports System.IO 

Class FENREVELCustomObjects
	''' <summary>
	''' Both routines lock on this instance while enumerating or rebuilding it.
	''' </summary>
	Friend Shared m_colCustomObjects As Dictionary(Of String, Object) = New Dictionary(Of String, Object)

#Region "Saving Custom Object Information To and From The Disk"

	Friend Shared Sub localSaveCustomObjects()

		Dim fsC As FileStream
		Try

			If FENREVELSystem.WinOS Then
				If Not Directory.Exists(FENREVELSystem.configFilesDir) Then
					Try
						Directory.CreateDirectory(FENREVELSystem.configFilesDir)
						Directory.Exists(FENREVELSystem.configFilesDir)
					Catch ex As Exception

					End Try
				End If
			Else
				If Not Directory.Exists(FENREVELSystem.configFilesDir) Then
					Try
						Directory.CreateDirectory(FENREVELSystem.configFilesDir)
					Catch ex As Exception

					End Try
				End If
			End If

			Try
				' FileMode.Create replaces any existing file, so the previous contents are gone
				' once this line succeeds.
				fsC = New FileStream(FENREVELSystem.configFilesDir & System.IO.Path.DirectorySeparatorChar & OEMSettings.OEM_Short_Product_Name & ".CustomObjects", FileMode.Create)

				Dim bF As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
				bF.Binder = TypeOnlyBinder.Default
				Dim KeyCount As Integer


				Dim ver As Integer = 1
				bF.Serialize(fsC, ver)
				SyncLock m_colCustomObjects
					' Each value is serialized into its own MemoryStream first. A value that
					' cannot be serialized is then logged and skipped without leaving partial
					' bytes in the file, and the count written below covers only the values that
					' succeeded.
					Dim entries As New List(Of KeyValuePair(Of String, MemoryStream))
					For Each kvp As KeyValuePair(Of String, Object) In m_colCustomObjects
						Try
							Dim ms As New MemoryStream()
							bF.Serialize(ms, kvp.Value)
							entries.Add(New KeyValuePair(Of String, MemoryStream)(kvp.Key, ms))
						Catch ex As Exception
							If FENREVELLogs.m_LogErrors Then
								FENREVELLogs.LogError("ModuleCommon: localSaveCustomObjects: Object " & kvp.Key & " not saved: " & ex.Message)
							End If
						End Try
					Next
					KeyCount = entries.Count
					bF.Serialize(fsC, KeyCount)
					If KeyCount > 0 Then
						For Each entry As KeyValuePair(Of String, MemoryStream) In entries
							bF.Serialize(fsC, entry.Key)
							' Copying the buffered bytes gives the same stream content as
							' serializing straight into the file, so the loader can read each
							' value with a plain Deserialize call.
							entry.Value.WriteTo(fsC)
						Next
					End If
					fsC.Close()
				End SyncLock

			Catch ex As Exception
				If FENREVELLogs.m_LogErrors Then
					FENREVELLogs.LogError("ModuleCommon: localSaveCustomObjects: Custom objects not saved: " & ex.Message)
				End If
				Try
					If fsC IsNot Nothing Then
						fsC.Close()
					End If
				Catch

				End Try
			End Try



		Catch ex As Exception
			If FENREVELLogs.m_LogErrors Then
				FENREVELLogs.LogError("ModuleCommon: localSaveCustomObjects: Main Exception")
			End If
		End Try
	End Sub

	Friend Shared Sub localLoadCustomObjects()
		Dim fsC As FileStream
		Try
			Dim bF As System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
			Dim bProjectDirExists As Boolean

			Try
				Dim tempDir As String = AppDomain.CurrentDomain.BaseDirectory
				tempDir = tempDir.Remove(tempDir.Length - 1)

				bProjectDirExists = False
				If FENREVELSystem.WinOS Then
					If Directory.Exists(FENREVELSystem.configFilesDir) Then
						If File.Exists(FENREVELSystem.configFilesDir & System.IO.Path.DirectorySeparatorChar & OEMSettings.OEM_Short_Product_Name & ".CustomObjects") Then
							bProjectDirExists = True
						End If
					End If
				End If


				Try


					' On Windows the config file is used only when it exists; otherwise
					' OPCSystems.CustomObjects under baseDir is opened. Other platforms always
					' open the config file.
					If bProjectDirExists Then
						fsC = New FileStream(FENREVELSystem.configFilesDir & System.IO.Path.DirectorySeparatorChar & OEMSettings.OEM_Short_Product_Name & ".CustomObjects", FileMode.Open)
					Else
						If FENREVELSystem.WinOS Then
							fsC = New FileStream(FENREVELSystem.baseDir & "OPCSystems.CustomObjects", FileMode.Open)
						Else
							fsC = New FileStream(FENREVELSystem.configFilesDir & System.IO.Path.DirectorySeparatorChar & OEMSettings.OEM_Short_Product_Name & ".CustomObjects", FileMode.Open)
						End If
					End If

					bF = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
					bF.Binder = TypeOnlyBinder.Default
					Dim ver As Integer
					ver = bF.Deserialize(fsC)
					If ver >= 1 Then
						Dim KeyCount_Size As Integer
						KeyCount_Size = bF.Deserialize(fsC)


						SyncLock m_colCustomObjects
							' Clearing comes only after the header was read. A missing file or a
							' version below 1 leaves the current contents, while a bad entry keeps
							' just the entries read before it.
							m_colCustomObjects.Clear()
							Dim i% = 0
							' Reads entries 0 through count minus one: a count of 3 gives i = 0,
							' 1, 2, and a count of 0 or less reads none.
							Do While KeyCount_Size >= 1 AndAlso i <= KeyCount_Size - 1
								Try
									Dim newk As String = bF.Deserialize(fsC)
									Dim newO As Object = bF.Deserialize(fsC)
									m_colCustomObjects.Add(newk, newO)
								Catch e As Exception
									If FENREVELLogs.m_LogErrors Then
										FENREVELLogs.LogError("ModuleCommon: localLoadCustomObjects: Entry " & i & " could not be read: " & e.Message)
									End If
									' After a failed read the stream position is unknown, so later
									' keys and values cannot be matched up. A duplicate key also
									' ends the loop here, because Dictionary.Add throws on it.
									Exit Do
								End Try

								i += 1
							Loop
						End SyncLock


					End If

					fsC.Close()
				Catch ex As Exception
					Try
						If fsC IsNot Nothing Then
							fsC.Close()
						End If
					Catch

					End Try
				End Try

			Catch ex As Exception
				Try
					If fsC IsNot Nothing Then
						fsC.Close()
					End If
				Catch

				End Try
			End Try


		Catch ex As Exception
			If FENREVELLogs.m_LogErrors Then
				FENREVELLogs.LogError("ModuleCommon: localLoadCustomObjects: Main Exception")
			End If
		End Try
	End Sub

#End Region

End Class
