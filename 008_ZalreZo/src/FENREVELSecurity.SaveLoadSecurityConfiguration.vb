' Stores the shared Securities object as a binary file in the configuration directory and reads it
' back from a caller-supplied path. The load routine normalizes that path before deserializing it,
' and falls back to the default FENREVEL.Security file if the requested file cannot be read. The
' two Secure entry points do no file work and return only a two-element error reply.
Imports System.IO
Imports System.Net.Security
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Partial Friend Class OASSecurity

#Region "   Securities"

    Friend Shared Function SecureSaveSecurityConfiguration(ByVal Override As Boolean, ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ConfigurationFilePath As String) As String()
		' Element 0 carries the status and element 1 the message, so callers always receive
		' "Error" here.
		Return {"Error", "Saving Security configuration is obsolete and no longer required."}
	End Function
    Friend Shared Sub localSaveSecurityConfiguration()
        Dim ReplyInformation(1) As String
        Try

            ' The save location is fixed and recorded in the shared path field, whatever file was
            ' last loaded.
            m_SecurityConfigurationFilePath = FENREVELSystem.configFilesDir & IO.Path.DirectorySeparatorChar & "FENREVEL.Security"

            ' FileMode.Create truncates an existing file, so a failed serialization can leave it
            ' partly written.
            Using Writer As IO.FileStream = New IO.FileStream(m_SecurityConfigurationFilePath, IO.FileMode.Create)
                Dim Serializer As New BinaryFormatter
                Serializer.Binder = TypeOnlyBinder.Default
                Serializer.Serialize(Writer, Securities)
            End Using

            Exit Sub
        Catch
            ' Failures are only logged when error logging is enabled; the caller gets no result
            ' either way.
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("SaveSecurityConfiguration: Exception")
        End Try
    End Sub

    Friend Shared Function SecureLoadSecurityConfiguration(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ConfigurationFilePath As String) As String()
		Return {"Error", "Loading Security configuration is obsolete and no longer required."}
	End Function
    Friend Shared Sub localLoadSecurityConfiguration(ByVal ConfigurationFilePath As String)
        Try
            If ConfigurationFilePath = "" Then Return

            If ConfigurationFilePath.StartsWith("ConfigFiles\") Or ConfigurationFilePath.StartsWith("ConfigFiles/") Then
                ' Twelve characters is the length of the "ConfigFiles\" prefix, so
                ' "ConfigFiles/users" becomes the configuration directory plus "users".
                ConfigurationFilePath = ConfigurationFilePath.Remove(0, 12)
                ConfigurationFilePath = FENREVELSystem.configFilesDir & System.IO.Path.DirectorySeparatorChar & ConfigurationFilePath
            End If

            If ConfigurationFilePath.StartsWith("\") Then
                ' A double backslash marks a UNC path and is kept unchanged.
                If ConfigurationFilePath.StartsWith("\\") Then
                Else
                    ' A single leading backslash means a path relative to the base directory, so
                    ' "\data\x" becomes baseDir followed by "data\x".
                    ConfigurationFilePath = FENREVELSystem.baseDir & ConfigurationFilePath.Remove(0, 1)
                End If
            End If

            ' A bare name such as "users" goes to the configuration directory.
            If ConfigurationFilePath.LastIndexOf(IO.Path.DirectorySeparatorChar) < 0 Then ConfigurationFilePath = FENREVELSystem.configFilesDir & IO.Path.DirectorySeparatorChar & ConfigurationFilePath
            ' The extension check ignores case, so "users" ends up as "users.Security".
            If ConfigurationFilePath.ToLower.EndsWith(".security") = False Then ConfigurationFilePath = ConfigurationFilePath & ".Security"

            Dim Reader As IO.FileStream = Nothing
            Try
                Reader = New IO.FileStream(ConfigurationFilePath, IO.FileMode.Open, IO.FileAccess.Read)
                Dim Deserializer As New BinaryFormatter
                Deserializer.Binder = TypeOnlyBinder.Default
                ' Securities is assigned only after deserialization succeeds, so on failure it
                ' keeps its previous value.
                Securities = Deserializer.Deserialize(Reader)
                Reader.Close()
            Catch
                If Reader IsNot Nothing Then Try : Reader.Close() : Catch : End Try
                Reader = Nothing
                Try
                    ' Any failure with the requested file triggers one retry with the default
                    ' file.
                    ConfigurationFilePath = FENREVELSystem.configFilesDir & IO.Path.DirectorySeparatorChar & "FENREVEL.Security"
                    Reader = New IO.FileStream(ConfigurationFilePath, IO.FileMode.Open, IO.FileAccess.Read)
                    Dim Deserializer As New BinaryFormatter
                    Deserializer.Binder = TypeOnlyBinder.Default
                    Securities = Deserializer.Deserialize(Reader)
                    If Reader IsNot Nothing Then Try : Reader.Close() : Catch : End Try
                Catch
                    If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("LoadSecurityConfiguration: Exception")
                    If Reader IsNot Nothing Then Try : Reader.Close() : Catch : End Try
                    Exit Sub
                End Try
            End Try

        Catch ex As Exception
            ' Unexpected errors during path handling are swallowed without logging.
            Exit Sub
        End Try
    End Sub
#End Region
End Class
