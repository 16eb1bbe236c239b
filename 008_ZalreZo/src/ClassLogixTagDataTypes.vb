' Keeps the Logix data type list in DataType, saves it to and loads it from abdt1.xml with
' XmlSerializer, and renames, sorts and looks up entries in memory. Paths come from baseDir,
' configFilesDir and WinOS. On Windows, Serialize writes to configFilesDir when that folder exists
' or can be made, then writes a second copy to the base directory. Otherwise it writes once,
' either to the base directory on Windows or under the base directory's ConfigFiles folder
' elsewhere. Deserialize on Windows prefers the configFilesDir copy and falls back to the base
' directory.
Imports System.IO

Public Class ClassLogixTagDataTypes
    Public DataType As New List(Of ClassAbDTProperties)
    '========================================================================================================================================
    'Save tags to a xml file.
    Public Sub Serialize()
        Dim ok As Boolean = False
        Dim baseDirectory As String = ""
        ' Drops the last character, for example "C:\App\" becomes "C:\App", so a separator can be
        ' appended; an empty baseDir makes Remove throw.
        baseDirectory = baseDir.Remove(baseDir.Length - 1)
        If WinOS Then
            If Not Directory.Exists(configFilesDir) Then
                Try
                    Directory.CreateDirectory(configFilesDir)
                Catch
                End Try
            End If
            If Directory.Exists(configFilesDir) Then
                ok = True
            End If
        Else
            If Not Directory.Exists(baseDirectory & System.IO.Path.DirectorySeparatorChar & "ConfigFiles") Then
                Try
                    Directory.CreateDirectory(baseDirectory & System.IO.Path.DirectorySeparatorChar & "ConfigFiles")
                Catch
                End Try
            End If
        End If
        Dim writer As New Xml.Serialization.XmlSerializer(GetType(List(Of ClassAbDTProperties)))
        Dim myDirectory As String
        Dim Index = 0
        Dim file As FileStream = Nothing
        Do
            ' Trace on Windows with ok True: pass 0 uses configFilesDir and pass 1 uses
            ' baseDirectory, so two copies are written. With ok False, which is always the case
            ' off Windows, the Exit Do after pass 0 leaves a single write to baseDirectory.
            If (Index = 0 And ok = True) Then
                myDirectory = configFilesDir
            Else
                myDirectory = baseDirectory
            End If
            Try
                If WinOS Then
                    ' FileMode.Create truncates any existing abdt1.xml, so a failure mid-write can
                    ' leave that copy incomplete.
                    file = New FileStream(myDirectory & System.IO.Path.DirectorySeparatorChar & "abdt1.xml", FileMode.Create)
                Else
                    file = New FileStream(myDirectory & System.IO.Path.DirectorySeparatorChar & "ConfigFiles" & System.IO.Path.DirectorySeparatorChar & "abdt1.xml", FileMode.Create)
                End If
                writer.Serialize(file, DataType)
                file.Close()
            Catch ex As Exception
                Try
                    If Not file Is Nothing Then file.Close()
                Catch
                End Try
                ' The caller must learn that the data types were not saved, so a failed write ends
                ' Serialize here, before any backup copy.
                Throw
            End Try
            If ok = False Then Exit Do
            Index = Index + 1
        Loop Until Index >= 2
    End Sub
    '========================================================================================================================================
    'Read tags from a xml file
    Public Function Deserialize() As Boolean
        Dim baseDirectory As String = ""
        Try
            ' Becomes True only on Windows when abdt1.xml already exists in configFilesDir.
            Dim source As Boolean = False
            baseDirectory = baseDir.Remove(baseDir.Length - 1)
            If WinOS Then
                If Directory.Exists(configFilesDir) Then
                    If File.Exists(configFilesDir & System.IO.Path.DirectorySeparatorChar & "abdt1.xml") Then
                        source = True
                    End If
                End If
            End If
            Dim myDirectory As String
            If source = True Then
                myDirectory = configFilesDir
            Else
                myDirectory = baseDirectory
            End If

            ' The list is replaced before reading, so a failed load leaves DataType empty rather
            ' than keeping the previous entries.
            DataType = New List(Of ClassAbDTProperties)
            Dim reader As New Xml.Serialization.XmlSerializer(GetType(List(Of ClassAbDTProperties)))
            Dim fileReader As StreamReader
            If WinOS Then
                fileReader = New StreamReader(myDirectory & System.IO.Path.DirectorySeparatorChar & "abdt1.xml")
            Else
                fileReader = New StreamReader(myDirectory & System.IO.Path.DirectorySeparatorChar & "ConfigFiles" & System.IO.Path.DirectorySeparatorChar & "abdt1.xml")
            End If
            Try
                DataType = CType(reader.Deserialize(fileReader), List(Of ClassAbDTProperties))
            Finally
                fileReader.Close()
            End Try
        Catch ex As Exception
            ' Any failure, including a missing file, an unreadable path or bad XML, is reported
            ' only as False.
            Return False
        End Try

        Return True
    End Function
    '========================================================================================================================================
    'Sort data types 
    Public Sub SortDataType()
        ' Sorts in place by LogixDataType. Unlike SortProperties, nothing here catches exceptions,
        ' so a Nothing name reaches the caller.
        DataType.Sort(Function(p1, p2) p1.LogixDataType.CompareTo(p2.LogixDataType))
    End Sub
    '========================================================================================================================================
    'Change Data Type name
    Public Function ChangeDataTypeName(ByVal LogixDataType As String, ByVal NewLogixDataType As String) As Boolean
        Try
            ' Find returns the first match or Nothing. With no match, setting the property on
            ' Nothing throws, and the method returns False. With duplicates, for example two
            ' entries named "UDT_A", only the first is renamed.
            DataType.Find(Function(p) p.LogixDataType = LogixDataType).LogixDataType = NewLogixDataType
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    '========================================================================================================================================
    'Find the index of a data type
    Public Function IndexOf(ByVal LogixDataType As String) As Integer
        Try
            ' FindIndex gives the position of the first match, or -1 when none matches.
            Return DataType.FindIndex(Function(p) p.LogixDataType = LogixDataType)
        Catch ex As Exception
        End Try
        Return -1
    End Function
    '--------------------------------------------------------------------------------------
End Class
