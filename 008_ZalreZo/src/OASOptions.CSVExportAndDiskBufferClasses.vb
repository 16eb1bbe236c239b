' Keeps an index of buffered data files per instance GUID and mirrors it to a binary file in the
' store-and-forward buffer directory. Each GUID maps to a first-in-first-out queue of file name
' and UTC store-time entries. Every method of ClassBufferListForDisk locks the dictionary, changes
' it, and may rewrite or delete the index file. LoadDiskBufferFile rebuilds the queues from that
' file, and CheckForOutLimitDiskBuffering drops and deletes entries older than the configured hour
' limit. The file also holds small holder classes and a disposable scope that brackets a property
' list with tab markers.
Option Compare Binary
Option Explicit On
Option Strict On
Option Infer Off

Imports System.Reflection
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.IO
Imports System.Collections.Concurrent
Imports BrateRa
Imports System.Text
Imports System.Numerics


Partial Friend Class OASOptions
    ''' <summary>
    ''' Passes fixed arguments to SecureGetOptions and casts its result to an object array; a result
    ''' of any other type makes CType throw, and that exception reaches the caller.
    ''' </summary>
    Friend Shared Function SecureCSVExportOptions(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ConvertPropertiesVersion As Integer) As Object()
        Return CType(SecureGetOptions(SecUserName, SecPasswordEncrypted, 1, False, True, ConvertPropertiesVersion, False, False, False), Object())
    End Function
End Class

''' <summary>
''' One buffered file entry, serialized by hand through ISerializable with a version key so the
''' reading constructor can check the format before it reads the fields.
''' </summary>
<Serializable()>
Public Class ClassBufferFileNameAndTime
    Implements Runtime.Serialization.ISerializable
    Friend FileName As String
    ''' <summary>
    ''' Set from UtcNow at construction; the expiry check compares it against UtcNow minus the
    ''' limit, so both sides stay in UTC.
    ''' </summary>
    Friend StoreTime As DateTime

    Sub New(ByVal newFileName As String)
        FileName = newFileName
        StoreTime = DateTime.UtcNow
    End Sub

    ''' <summary>
    ''' Reads the fields only when the stored version is 1 or more. A missing key throws, which is
    ''' logged, and the fields keep their defaults: Nothing and DateTime.MinValue. A MinValue store
    ''' time is older than any cutoff, so the expiry check would remove that entry on its first
    ''' pass.
    ''' </summary>
    Protected Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
        Try

            Dim VersionNumber As Integer = info.GetInt32("VersionNumber")
            If VersionNumber >= 1 Then
                FileName = info.GetString("FileName")
                StoreTime = info.GetDateTime("StoreTime")
            End If
        Catch ex As Exception
            If m_LogErrors Then LogError("ClassBufferFileNameAndTime: New: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Key names and the version number here must match those read by the deserializing constructor
    ''' above.
    ''' </summary>
    Public Sub GetObjectData(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        Try
            Dim VersionNumber As Integer = 1
            info.AddValue("VersionNumber", VersionNumber)
            info.AddValue("FileName", FileName)
            info.AddValue("StoreTime", StoreTime)
        Catch ex As Exception
            If m_LogErrors Then LogError("ClassBufferFileNameAndTime: GetObjectData: Main Exception: " & ex.Message)
        End Try
    End Sub
End Class

Public Class ClassBufferListForDisk
    ''' <summary>
    ''' Keys are instance GUIDs and values are ConcurrentQueue(Of Object) holding
    ''' ClassBufferFileNameAndTime entries. The dictionary is also the lock object for every method.
    ''' Keys are removed as soon as their queue empties, and the peeks in the expiry check rely on
    ''' that.
    ''' </summary>
    Private m_ListOfGUIDs As Dictionary(Of String, Object)

    Sub New()
        m_ListOfGUIDs = New Dictionary(Of String, Object)
    End Sub

    ''' <summary>
    ''' The index as written to disk: a Hashtable of instance GUID to that queue's entries, oldest
    ''' first (ConcurrentQueue itself cannot be serialized). Called under the dictionary's lock.
    ''' </summary>
    Private Function IndexForDisk() As Hashtable
        Dim index As New Hashtable
        For Each Entry As KeyValuePair(Of String, Object) In m_ListOfGUIDs
            index.Add(Entry.Key, CType(Entry.Value, ConcurrentQueue(Of Object)).ToArray())
        Next
        Return index
    End Function

    ''' <summary>
    ''' Appends the file name to the GUID's queue, creating the queue on first use, then rewrites
    ''' the whole index file. If the write fails, only a log entry is made and the new entry stays
    ''' in memory.
    ''' </summary>
    Sub AddDataQueue(ByVal InstanceGUID As String, ByVal FileName As String)
        Try
            Dim Queue As ConcurrentQueue(Of Object)
            SyncLock m_ListOfGUIDs
                If m_ListOfGUIDs.ContainsKey(InstanceGUID) Then
                    Queue = CType(m_ListOfGUIDs.Item(InstanceGUID), ConcurrentQueue(Of Object))
                    Queue.Enqueue(New ClassBufferFileNameAndTime(FileName))
                Else
                    Queue = New ConcurrentQueue(Of Object)
                    Queue.Enqueue(New ClassBufferFileNameAndTime(FileName))
                    m_ListOfGUIDs.Add(InstanceGUID, Queue)
                End If
                Try
                    Dim BufferPath As String = OASStoreAndForward.StoreDataLogBufferPathToUse
                    ' FileMode.Create truncates any existing file, so the file holds only the
                    ' latest snapshot rather than a history.
                    Dim aStream As New FileStream(BufferPath & ModuleCommon.BufferingDataSourceName, FileMode.Create)
                    Dim aFormatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
                    ' The same binder is set when the file is read in LoadDiskBufferFile.
                    aFormatter.Binder = TypeOnlyBinder.Default
                    Dim VersionNumber As Integer = 1
                    ' The file format is an Int32 version followed by the Hashtable index, and
                    ' LoadDiskBufferFile deserializes them in this same order.
                    aFormatter.Serialize(aStream, VersionNumber)
                    aFormatter.Serialize(aStream, IndexForDisk())
                    aStream.Close()
                Catch ex As Exception
                    If m_LogErrors Then LogError("SaveDiskBufferFile: Exception")
                End Try
            End SyncLock
        Catch ex As Exception
            If m_LogErrors Then LogError("ClassBufferListForDisk: AddDataQueue: Main Exception")
        End Try
    End Sub

    ''' <summary>
    ''' Removes and returns the oldest file name for the GUID, or an empty string when the GUID is
    ''' unknown. With saveToFile False, the index file is not rewritten here and keeps the removed
    ''' entry until a later save.
    ''' </summary>
    Function GetDataQueueFileName(ByVal InstanceGUID As String, ByVal saveToFile As Boolean) As String
        Dim FileName As String = ""
        Try
            SyncLock m_ListOfGUIDs
                If m_ListOfGUIDs.ContainsKey(InstanceGUID) Then
                    Dim Queue As ConcurrentQueue(Of Object) = CType(m_ListOfGUIDs.Item(InstanceGUID), ConcurrentQueue(Of Object))
                    Dim Value As Object = Nothing
                    ' An empty queue leaves Value as Nothing, so reading FileName throws. The
                    ' outer handler logs this and the method returns an empty string.
                    Queue.TryDequeue(Value)
                    Dim FileAndTime As ClassBufferFileNameAndTime = CType(Value, ClassBufferFileNameAndTime)
                    FileName = FileAndTime.FileName
                    ' Dropping the key once the queue is empty keeps the rule that every stored
                    ' queue has at least one entry.
                    If Queue.Count < 1 Then m_ListOfGUIDs.Remove(InstanceGUID)
                    If saveToFile Then
                        Try
                            Dim BufferPath As String = OASStoreAndForward.StoreDataLogBufferPathToUse
                            Dim aStream As New FileStream(BufferPath & ModuleCommon.BufferingDataSourceName, FileMode.Create)
                            Dim aFormatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
                            aFormatter.Binder = TypeOnlyBinder.Default
                            Dim VersionNumber As Integer = 1
                            aFormatter.Serialize(aStream, VersionNumber)
                            aFormatter.Serialize(aStream, IndexForDisk())
                            aStream.Close()
                        Catch ex As Exception
                            If m_LogErrors Then LogError("SaveDiskBufferFile: Exception")
                        End Try
                    End If
                Else
                    FileName = ""
                End If
                ' With no GUIDs left and the flag set, the index file is deleted rather than kept
                ' as an empty index. Errors from the delete are ignored.
                If m_ListOfGUIDs.Count < 1 And ModuleCommon.DeleteBufferingIndexFiles Then
                    Try
                        System.IO.File.Delete(OASStoreAndForward.StoreDataLogBufferPathToUse & ModuleCommon.BufferingDataSourceName)
                    Catch ex As Exception
                    End Try
                End If
            End SyncLock
        Catch ex As Exception
            If m_LogErrors Then LogError("ClassBufferListForDisk: GetDataQueueFileName: Main Exception")
        End Try
        Return FileName
    End Function

    ''' <summary>
    ''' Returns the oldest file name without removing it, so a later GetDataQueueFileName call
    ''' returns the same name. It gives an empty string for an unknown GUID, an empty queue or any
    ''' exception.
    ''' </summary>
    Function PeekDataQueueFileName(ByVal InstanceGUID As String) As String
        Try
            SyncLock m_ListOfGUIDs
                If m_ListOfGUIDs.ContainsKey(InstanceGUID) Then
                    Dim Queue As ConcurrentQueue(Of Object) = CType(m_ListOfGUIDs.Item(InstanceGUID), ConcurrentQueue(Of Object))
                    Dim PeekedValue As Object = Nothing
                    Queue.TryPeek(PeekedValue)
                    Dim Value As ClassBufferFileNameAndTime = CType(PeekedValue, ClassBufferFileNameAndTime)
                    ' TryPeek leaves PeekedValue as Nothing when the queue is empty, which this
                    ' check catches.
                    If Value Is Nothing Then Return ""
                    Return Value.FileName
                End If
                Return ""
            End SyncLock
        Catch ex As Exception
            If m_LogErrors Then LogError("ClassBufferListForDisk: PeekDataQueueFileName: Main Exception: " & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Removes the GUID only when its queue is already empty; a queue with entries is left alone
    ''' and the index file is not rewritten.
    ''' </summary>
    Sub RemoveDataQueueFileName(ByVal InstanceGUID As String)
        Try
            SyncLock m_ListOfGUIDs
                If m_ListOfGUIDs.ContainsKey(InstanceGUID) Then
                    Dim Queue As ConcurrentQueue(Of Object) = CType(m_ListOfGUIDs.Item(InstanceGUID), ConcurrentQueue(Of Object))
                    If Queue.Count < 1 Then
                        m_ListOfGUIDs.Remove(InstanceGUID)
                        Try
                            Dim BufferPath As String = OASStoreAndForward.StoreDataLogBufferPathToUse
                            Dim aStream As New FileStream(BufferPath & ModuleCommon.BufferingDataSourceName, FileMode.Create)
                            Dim aFormatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
                            aFormatter.Binder = TypeOnlyBinder.Default
                            Dim VersionNumber As Integer = 1
                            aFormatter.Serialize(aStream, VersionNumber)
                            aFormatter.Serialize(aStream, IndexForDisk())
                            aStream.Close()
                        Catch ex As Exception
                            If m_LogErrors Then LogError("SaveDiskBufferFile: Exception")
                        End Try
                    End If
                End If
                ' This check runs whether or not a key was removed, so a call for an unknown GUID
                ' can still delete an index file when the dictionary is empty.
                If m_ListOfGUIDs.Count < 1 And ModuleCommon.DeleteBufferingIndexFiles Then
                    Try
                        System.IO.File.Delete(OASStoreAndForward.StoreDataLogBufferPathToUse & ModuleCommon.BufferingDataSourceName)
                    Catch ex As Exception
                    End Try
                End If
            End SyncLock
        Catch ex As Exception
            If m_LogErrors Then LogError("ClassBufferListForDisk: RemoveDataQueueFileName: Main Exception")
        End Try
    End Sub

    ''' <summary>
    ''' For each GUID, examines only the oldest entry and, if it has expired, removes it and deletes
    ''' its data file. So one call removes at most one entry per GUID, even if several have expired.
    ''' </summary>
    Friend Sub CheckForOutLimitDiskBuffering()
        Try 'Remove earlier than limit time
            Dim fileDeleted As Boolean = False
            SyncLock m_ListOfGUIDs
                If m_ListOfGUIDs.Count > 0 Then
                    Dim nowTime As DateTime = DateTime.UtcNow
                    ' Example: a limit of 24 at 12:00 UTC on day 2 gives a cutoff of 12:00 on day
                    ' 1. An entry stored at 11:00 on day 1 is removed, and one stored at 13:00 on
                    ' day 1 is kept.
                    Dim storeTime As DateTime = nowTime.AddHours(-ModuleCommon.LimitDiskBufferingTime)
                    ' Emptied keys are collected and removed after the loop, because removing from
                    ' a Dictionary while enumerating it with For Each throws
                    ' InvalidOperationException.
                    Dim deleteKeys As New List(Of Object)
                    For Each Entry As KeyValuePair(Of String, Object) In m_ListOfGUIDs
                        Dim Queue As ConcurrentQueue(Of Object) = CType(Entry.Value, ConcurrentQueue(Of Object))
                        Dim Value As Object = Nothing
                        Queue.TryPeek(Value)
                        Dim FileAndTime As ClassBufferFileNameAndTime = CType(Value, ClassBufferFileNameAndTime)
                        ' This relies on every stored queue having an entry. A Nothing peek would
                        ' throw here and end the whole pass in the outer handler.
                        If FileAndTime.StoreTime < storeTime Then 'The data in the file is timed out
                            Dim Value2 As Object = Nothing
                            Queue.TryDequeue(Value2)
                            FileAndTime = CType(Value2, ClassBufferFileNameAndTime)
                            fileDeleted = True
                            Try
                                'Delete the file
                                System.IO.File.Delete(OASStoreAndForward.StoreDataLogBufferPathToUse & FileAndTime.FileName)
                            Catch ex As Exception
                            End Try
                            If Queue.Count < 1 Then
                                deleteKeys.Add(Entry.Key)
                            End If
                        End If
                    Next
                    If deleteKeys.Count > 0 Then
                        For Each keyItem As String In deleteKeys
                            Try
                                m_ListOfGUIDs.Remove(keyItem)
                            Catch ex As Exception
                            End Try
                        Next
                    End If
                End If
                ' The index is rewritten only when at least one entry expired, so a pass that
                ' finds nothing leaves the file untouched.
                If fileDeleted Then
                    Try
                        Dim BufferPath As String = OASStoreAndForward.StoreDataLogBufferPathToUse
                        Dim aStream As New FileStream(BufferPath & ModuleCommon.BufferingDataSourceName, FileMode.Create)
                        Dim aFormatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
                        aFormatter.Binder = TypeOnlyBinder.Default
                        Dim VersionNumber As Integer = 1
                        aFormatter.Serialize(aStream, VersionNumber)
                        aFormatter.Serialize(aStream, IndexForDisk())
                        aStream.Close()
                    Catch ex As Exception
                        If m_LogErrors Then LogError("SaveDiskBufferFile: Exception")
                    End Try
                    If m_ListOfGUIDs.Count < 1 And ModuleCommon.DeleteBufferingIndexFiles Then
                        Try
                            System.IO.File.Delete(OASStoreAndForward.StoreDataLogBufferPathToUse & ModuleCommon.BufferingDataSourceName)
                        Catch ex As Exception
                        End Try
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            If m_LogErrors Then LogError("ClassBufferListForDisk: CheckForOutLimitDiskBuffering: Main Exception")
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the in-memory index with the contents of the index file, then runs the expiry check
    ''' when disk buffering is limited. If the file is missing or unreadable, the exception is
    ''' caught and the current entries are kept.
    ''' </summary>
    Friend Sub LoadDiskBufferFile()
        Try
            SyncLock m_ListOfGUIDs
                Try
                    Dim BufferPath As String = OASStoreAndForward.StoreDataLogBufferPathToUse
                    Dim aStream As New FileStream(BufferPath & ModuleCommon.BufferingDataSourceName, FileMode.Open)
                    Dim aFormatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
                    aFormatter.Binder = TypeOnlyBinder.Default
                    ' The version is read first, in the order it is written, and the Hashtable
                    ' follows only for version 1 or higher.
                    Dim VersionNumber As Integer = CType(aFormatter.Deserialize(aStream), Integer)
                    If VersionNumber >= 1 Then
                        Dim listOfGUIDs As Hashtable = CType(aFormatter.Deserialize(aStream), Hashtable)
                        ' The old dictionary is replaced only after the Hashtable has been read
                        ' successfully, so an earlier failure leaves the previous entries in
                        ' place.
                        m_ListOfGUIDs = New Dictionary(Of String, Object)
                        If listOfGUIDs IsNot Nothing Then
                            For Each Entry As Object In listOfGUIDs
                                Dim htEntry As DictionaryEntry = CType(Entry, DictionaryEntry)
                                ' Keys are stored as strings via ToString. Each value is the queue's
                                ' entries, oldest first, and is queued again in that order.
                                m_ListOfGUIDs.Add(htEntry.Key.ToString, New ConcurrentQueue(Of Object)(CType(htEntry.Value, Object())))
                            Next
                        End If
                    End If
                    aStream.Close()
                Catch ex As Exception
                    If m_LogErrors Then
                        ' The error is logged only when the message does not start with "Could not
                        ' find" and the buffer file name does not contain that fixed queue file
                        ' name.
                        If Not ex.Message.StartsWith("Could not find") _
                            AndAlso Not ModuleCommon.BufferingDataSourceName.Contains("SourceDataLogBufferQueue.dlb") Then
                            OASLogs.LogError("LoadDiskBufferFile: Exception")
                        End If
                    End If
                End Try
                ' An empty result after loading deletes the index file when the flag is set, the
                ' same cleanup the other methods do.
                If m_ListOfGUIDs.Count < 1 And ModuleCommon.DeleteBufferingIndexFiles Then
                    Try
                        System.IO.File.Delete(OASStoreAndForward.StoreDataLogBufferPathToUse & ModuleCommon.BufferingDataSourceName)
                    Catch ex As Exception
                    End Try
                End If
            End SyncLock
            ' This runs after the lock is released. CheckForOutLimitDiskBuffering takes the lock
            ' itself, so expired entries loaded from disk are pruned in a second locked step.
            If ModuleCommon.LimitDiskBuffering Then
                CheckForOutLimitDiskBuffering()
            End If
        Catch ex As Exception
            If m_LogErrors Then LogError("ClassBufferListForDisk: LoadDiskBufferFile: Main Exception")
        End Try
    End Sub

    ''' <summary>
    ''' Writes the current index on demand in the same version-then-Hashtable format, then deletes
    ''' the file if the index is empty and the flag is set.
    ''' </summary>
    Friend Sub SaveDiskBufferFile()
        Try
            SyncLock m_ListOfGUIDs
                Try
                    Dim BufferPath As String = OASStoreAndForward.StoreDataLogBufferPathToUse
                    Dim aStream As New FileStream(BufferPath & ModuleCommon.BufferingDataSourceName, FileMode.Create)
                    Dim aFormatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
                    aFormatter.Binder = TypeOnlyBinder.Default
                    Dim VersionNumber As Integer = 1
                    aFormatter.Serialize(aStream, VersionNumber)
                    aFormatter.Serialize(aStream, IndexForDisk())
                    aStream.Close()
                Catch ex As Exception
                    If m_LogErrors Then LogError("SaveDiskBufferFile: Exception")
                End Try
                If m_ListOfGUIDs.Count < 1 And ModuleCommon.DeleteBufferingIndexFiles Then
                    Try
                        System.IO.File.Delete(OASStoreAndForward.StoreDataLogBufferPathToUse & ModuleCommon.BufferingDataSourceName)
                    Catch ex As Exception
                    End Try
                End If
            End SyncLock
        Catch ex As Exception
            If m_LogErrors Then LogError("ClassBufferListForDisk: SaveDiskBufferFile: Main Exception")
        End Try
    End Sub
End Class

''' <summary>
''' Holds a version, an action name and a value together; the constructor only stores the three
''' arguments.
''' </summary>
Public Class ClassConfigData
    Friend Version As Integer
    Friend Action As String
    Friend Value As Object
    Sub New(ByVal NewVersion As Integer, ByVal NewAction As String, ByVal NewValue As Object)
        Version = NewVersion
        Action = NewAction
        Value = NewValue
    End Sub
End Class

''' <summary>
''' Holds a name, a value and an id together; the constructor only stores the three arguments.
''' </summary>
Public Class ClassNameAndObject
    Friend Name As String
    Friend Value As Object
    Friend Id As String
    Sub New(ByVal NewName As String, ByVal NewValue As Object, ByVal NewId As String)
        Name = NewName
        Value = NewValue
        Id = NewId
    End Sub
End Class

''' <summary>
''' Meant for a Using block: the constructor adds a "&lt;Tab&gt;" marker property to the list and
''' Dispose adds the matching "&lt;/Tab&gt;" marker. Properties added inside the block therefore
''' fall between the two markers, and nested scopes produce nested marker pairs.
''' </summary>
Public Class TabScope
    Implements IDisposable

    ''' <summary>
    ''' This is the caller's list, not a copy, so the markers appear in it directly in the order
    ''' they are added.
    ''' </summary>
    Private ReadOnly _propList As List(Of BrateRa.ClassProperty)
    Private _disposed As Boolean = False
    Private _tabName As String

    Friend Sub New(ByVal propList As List(Of BrateRa.ClassProperty), ByVal tabName As String, ByVal displayName As String, ByVal icon As String)
        _propList = propList
        _tabName = tabName 'used as identifier to prevent having to go down the heiarchy
        Dim tabBegState As New BrateRa.ClassProperty("<Tab>", _tabName, displayName, Nothing, "", Nothing, icon, "")
        _propList.Add(tabBegState)
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _disposed Then
            If disposing Then
                ' The end marker carries the same tab name as the begin marker, so the two can be
                ' paired without tracking the nesting depth.
                Dim tabEndState As New BrateRa.ClassProperty("</Tab>", _tabName, "", GetType(Object), "", Nothing)
                _propList.Add(tabEndState)
            End If
            ' Setting this after the first call makes later Dispose calls do nothing, so at most
            ' one end marker is added per scope.
            _disposed = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' The class declares no finalizer, so the end marker is added only through an explicit
        ' Dispose or the end of a Using block.
        GC.SuppressFinalize(Me)
    End Sub
End Class
