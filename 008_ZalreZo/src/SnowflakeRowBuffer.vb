Imports System.IO
Imports System.Text

''' <summary>
'''   Implements the Snowflake path of the store and forward backstop by
'''   writing payloads to disk, one file per flush, in the configured
'''   buffer folder.
'''
'''   A payload is a group of rows, one row per line.  Each row comes back
'''   unchanged, empty lines are dropped.
'''
'''   Files carry the extension ".sfb" (Snowflake buffer).  A file name is
'''   "Snowflake_" & driver name & "_Snowflake" & time stamp
'''   ("yyyyMMddHHmmssfff", UTC) & "_" & a three digit sequence & ".sfb",
'''   so the names sort in the order the files were written.
'''
''' Methods and Interface:
''' - DiskAvailable reports whether store and forward to disk is switched on
'''   and a buffer folder is set.
''' - Spill writes Rows, group in the list, one per line, to a new file and
'''   returns its path.
''' - FileNames returns the buffer file paths, oldest first.
''' - Restore reads a file back, one line per row, empty lines dropped.
''' - Delete discards a buffer file.
''' </summary>
''' <remarks></remarks>
''' #REF:1.0012
Friend Class SnowflakeRowBuffer

    ''' <summary>
    '''   File extension for the Snowflake buffer.
    ''' </summary>
    Friend Const FileExtension As String = ".sfb"

    ''' <summary>
    '''   The driver this buffer serves, traceability to the source driver instance.
    ''' </summary>
    Private ReadOnly m_DriverName As String

    ''' <summary>
    '''   Common part of every file of this instance, driver and type,
    '''   the bit tested by FileNames on restart.
    ''' </summary>
    Private ReadOnly m_Prefix As String

    ''' <summary>
    '''   The last time stamp handed to a file name and the sequence within it,
    '''   so that two files initiated in the same millisecond differ.
    ''' </summary>
    Private m_LastStamp As String = ""
    ''' <summary>
    ''' Restarts at 0 for each new time stamp and counts up only while the stamp repeats, so within
    ''' one millisecond names carry 000, 001, 002.
    ''' </summary>
    Private m_StampSequence As Integer = 0

    ''' <summary>
    '''   Registers one Snowflake buffer instance.  No file handle is held, a
    '''   file is opened for a write and closed again immediately.
    ''' </summary>
    ''' <param name="DriverInterfaceName">Name of the driver this buffer serves</param>
    Friend Sub New(ByVal DriverInterfaceName As String)
        m_DriverName = DriverInterfaceName
        ' The driver name is cleaned before use, so FileNames can build its search pattern from
        ' this prefix. For driver "Line1" the prefix is "Snowflake_Line1_Snowflake".
        m_Prefix = "Snowflake_" & SafeFileNamePart(DriverInterfaceName) & "_" & "Snowflake"
    End Sub

    ''' <summary>
    '''   True if store and forward buffering to disk is switched on and a
    '''   buffer path is set, the buffer can only be used when that is the
    '''   case, the caller checks here before spilling or restoring.
    ''' </summary>
    Friend Shared ReadOnly Property DiskAvailable As Boolean
        Get
            ' Read fresh on each call, so switching store and forward off or clearing the path
            ' takes effect on the next Spill or FileNames.
            Return OASStoreAndForward.StoreDataLogBufferToDisk AndAlso OASStoreAndForward.StoreDataLogBufferPathToUse <> ""
        End Get
    End Property

    ''' <summary>
    '''   Writes a group of rows, one per source variable, to a new buffer file,
    '''   one row per line.  Empty rows are skipped.
    ''' </summary>
    ''' <param name="Rows">The rows to buffer, in send order, one source variable per entry</param>
    ''' <param name="Error1">Error text on failure, empty on success, no errors are thrown back</param>
    ''' <returns>The path of the file written, empty on failure or if no rows were given</returns>
    Friend Function Spill(ByVal Rows As IEnumerable(Of String), ByRef Error1 As String) As String
        Dim FileName1 As String
        Dim Payload1 As StringBuilder
        Dim RowCount As Integer

        Error1 = ""
        ' Nothing, and a group with no non-empty rows, both return an empty path with Error1
        ' empty. Only a failure sets Error1, which is how the caller tells them apart.
        If Rows Is Nothing Then
            Return ""
        End If
        If Not DiskAvailable Then
            Error1 = "store and forward buffering to disk is not enabled, or no buffer path is set"
            Return ""
        End If

        Payload1 = New StringBuilder
        RowCount = 0
        For Each Row In Rows
            ' Rows are written as given. A row holding a line feed comes back from Restore as
            ' several rows, and a trailing carriage return is trimmed off.
            If Row Is Nothing OrElse Row.Length = 0 Then
                Continue For
            End If
            Payload1.Append(Row)
            ' LF only, no CR. Restore splits on LF and also drops a trailing CR.
            Payload1.Append(vbLf)
            RowCount = RowCount + 1
        Next
        If RowCount = 0 Then
            Return ""
        End If

        ' The buffer path is joined as text, so it must end in the directory separator, because
        ' FileNames only searches DirectoryPart. NextFileName runs before the write, so a failed
        ' write still uses up a sequence number.
        FileName1 = OASStoreAndForward.StoreDataLogBufferPathToUse & NextFileName()
        ''! a write failure spills nothing, no error is thrown back.
        Try
            ' Inside the Try, so a folder that cannot be created is reported through Error1 like a
            ' write failure.
            EnsureDirectory()
            ' No byte order mark. Restore decodes with the same encoding, so a mark would end up
            ' as an extra character at the start of the first row.
            File.WriteAllBytes(FileName1, New UTF8Encoding(False).GetBytes(Payload1.ToString))
        Catch ex As Exception
            Error1 = ex.Message
            Return ""
        End Try
        Return FileName1
    End Function

    ''' <summary>
    '''   Returns the paths of the Snowflake buffer files to send, oldest first.
    '''   Only files whose common part matches this instance are returned, every
    '''   file name carries the driver, so the same folder can carry the files
    '''   of any number of drivers.
    ''' </summary>
    ''' <returns>The path of each waiting buffer file, empty list if the buffer is empty</returns>
    Friend Function FileNames() As List(Of String)
        Dim ReturnFiles As List(Of String)
        Dim FilePath1 As String
        Dim Files As IO.FileInfo()

        ReturnFiles = New List(Of String)
        If Not DiskAvailable Then
            Return ReturnFiles
        End If

        Try
            FilePath1 = DirectoryPart()
            ' No separator in the buffer path, or no folder yet, means nothing has been spilled,
            ' so this returns an empty list rather than an error.
            If FilePath1.Length = 0 OrElse Not Directory.Exists(FilePath1) Then
                Return ReturnFiles
            End If
            ' The prefix holds no * or ? because SafeFileNamePart replaced them, so only the added
            ' * acts as a wildcard. Ordinal sorting then gives write order, since every name has
            ' the same prefix followed by a fixed width stamp and sequence: "..123_001" sorts
            ' before "..124_000".
            Files = (New DirectoryInfo(FilePath1)).GetFiles(m_Prefix & "*" & FileExtension)
            For Each CurrentFile As FileInfo In Files
                ReturnFiles.Add(CurrentFile.FullName)
            Next
            ''! name order is time stamp order
            ReturnFiles.Sort(StringComparer.Ordinal)
        Catch
            ''! the caller gets what was read so far, the buffer restarts empty at worst.
        End Try
        Return ReturnFiles
    End Function

    ''' <summary>
    '''   Reads a buffer file back, one entry per line.
    ''' </summary>
    ''' <param name="FilePath">Path of the buffer file, as given by FileNames</param>
    ''' <returns>Each row of the file, or Nothing if the file could not be read</returns>
    Friend Function Restore(ByVal FilePath As String) As List(Of String)
        Dim Lines As String()

        Try
            ' A missing file gives an empty list and a read error gives Nothing, so the caller can
            ' tell a file already gone from one it could not read.
            If Not File.Exists(FilePath) Then
                Return New List(Of String)
            End If
            Dim Rows = New List(Of String)
            Lines = (New UTF8Encoding(False)).GetString(File.ReadAllBytes(FilePath)).Split(vbLf)
            ''! empty lines such as from a trailing LF are not a row.
            For Each CurrentRow As String In Lines
                ' Also accepts files written with CRLF line ends.
                Dim Row = CurrentRow.TrimEnd(ChrW(13))
                If Row.Length > 0 Then
                    Rows.Add(Row)
                End If
            Next
            Return Rows
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    '''   Discards a buffer file.  No error is thrown back, the file is gone or
    '''   it is not, either way there is nothing the caller can do.
    ''' </summary>
    ''' <param name="FilePath">Path of the buffer file, as given by FileNames</param>
    Friend Sub Delete(ByVal FilePath As String)
        Try
            ' A file already deleted is not an error.
            If File.Exists(FilePath) Then
                File.Delete(FilePath)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    '''   Builds the next file name.  Two files initiated in the same
    '''   millisecond get the same time stamp, so a sequence, advanced only on
    '''   a clash, is appended after the time stamp, the time stamp is copied
    '''   as is.  For files to be in order when sent they need to sort with a
    '''   string sort.
    ''' </summary>
    ''' <returns>The file name, without any directory part</returns>
    Private Function NextFileName() As String
        Dim Stamp As String

        ' UTC, so a daylight saving change cannot move the stamp back and break name order. The
        ' stamp is 17 digits, fixed width: 12:34:56.789 ends the stamp in "123456789".
        Stamp = DateTime.UtcNow.ToString("yyyyMMddHHmmssfff")
        ' Only the last stamp of this instance is compared, so names are unique within one
        ' instance.
        If Stamp = m_LastStamp Then
            m_StampSequence += 1
        Else
            m_LastStamp = Stamp
            m_StampSequence = 0
        End If
        ' D3 pads to three digits, so 7 gives "007" and sequences sort as text up to 999.
        Return m_Prefix & Stamp & "_" & m_StampSequence.ToString("D3") & FileExtension
    End Function

    ''' <summary>
    '''   The directory part of the buffer path, ending in the directory
    '''   separator, empty if the buffer path has none.
    ''' </summary>
    ''' <returns>The directory, a file name may be joined to it directly</returns>
    Private Function DirectoryPart() As String
        Dim BufferPath As String
        Dim Separator As Integer

        BufferPath = OASStoreAndForward.StoreDataLogBufferPathToUse
        ' For a buffer path "C:\Buffer\" this returns it unchanged. For "C:\Buffer\x" it returns
        ' "C:\Buffer\".
        Separator = BufferPath.LastIndexOf(Path.DirectorySeparatorChar)
        Return If(Separator < 0, "", BufferPath.Substring(0, Separator + 1))
    End Function

    ''' <summary>
    '''   Creates the buffer folder if it does not exist yet, the spill may be
    '''   the first thing the backstop does, no one should have needed to
    '''   create the folder in advance.
    ''' </summary>
    Private Sub EnsureDirectory()
        Dim Directory1 As String

        Directory1 = DirectoryPart()
        ' Empty means the buffer path has no folder part, so there is nothing to create.
        If Directory1.Length > 0 Then
            Dim Info1 As New DirectoryInfo(Directory1)
            If Not Info1.Exists Then
                ' DirectoryInfo.Create also creates any missing parent folders.
                Info1.Create()
            End If
        End If
    End Sub

    ''' <summary>
    '''   Returns the file name part, from a driver or other name, with the
    '''   characters file names do not accept replaced.  Driver names with path
    '''   separators or colons in them must not create a new folder level.
    ''' </summary>
    ''' <param name="Text1">The name to use</param>
    ''' <returns>The file name part of the name</returns>
    Private Shared Function SafeFileNamePart(ByVal Text1 As String) As String
        Dim Invalid As Char()
        Dim Clean As StringBuilder

        ' Nothing gives an empty part, and the prefix is then "Snowflake__Snowflake".
        If Text1 Is Nothing Then
            Return ""
        End If
        Clean = New StringBuilder(Text1.Length)
        Invalid = IO.Path.GetInvalidFileNameChars()
        For Each Character In Text1
            ' GetInvalidFileNameChars depends on the platform; on Linux it holds only '/' and the
            ' null character. That is why * and ? are replaced explicitly: they would otherwise
            ' act as wildcards in the FileNames search pattern. "Plant/Line?" becomes
            ' "Plant_Line_".
            If Array.IndexOf(Invalid, Character) >= 0 OrElse Character = "*"c OrElse Character = "?"c Then
                Clean.Append("_"c)
            Else
                Clean.Append(Character)
            End If
        Next
        Return Clean.ToString
    End Function

End Class
