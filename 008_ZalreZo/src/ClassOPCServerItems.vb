' Tracks one batch of OPC item writes until each distinct item has reported a quality or a timeout
' passes, then turns the batch into one result code per requested item. The constructor stamps the
' start time and deadline and registers the items. UpdateValue is called as each item reports.
' Callers poll CheckIfAllIn and CheckIfTimeout, then call GetAllQualities. The two classes at the
' end only hold the fields of a single write request.
Imports System.Collections.Concurrent
Imports System.Net.Mail
Imports System.Runtime
Imports System.Threading.Timer
Public Class ClassWriteOPCItems
    Friend InstanceGUID As String

    ''' <summary>
    ''' Names that have not yet reported; an item leaves this set on its first UpdateValue, so it
    ''' holds only distinct names.
    ''' </summary>
    Private tagsNotInHashtable As New Dictionary(Of String, Object)
    Private tagQualitiesHashtable As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Keeps duplicates in input order, so results stay aligned with the caller's array even when a
    ''' name repeats.
    ''' </summary>
    Private arrayOfOPCItems As New List(Of Object)
    Friend StartedTime As DateTime
    Friend StartedTimePlusTimeout As DateTime

    ''' <summary>
    ''' A Nothing array or item name throws inside the Try and is only logged, leaving the batch
    ''' partly built.
    ''' </summary>
    Public Sub New(localInstanceGUID As String, localOPCItems() As String, localTimeout As Integer)
        Try
            StartedTime = DateTime.UtcNow
            StartedTimePlusTimeout = StartedTime.AddMilliseconds(localTimeout)

            For Each tempItemString As String In localOPCItems
                arrayOfOPCItems.Add(tempItemString)
                If Not tagsNotInHashtable.ContainsKey(tempItemString) Then
                    tagsNotInHashtable.Add(tempItemString, tempItemString)
                    tagQualitiesHashtable.Add(tempItemString, False)
                End If
            Next
        Catch ex As Exception
            If m_LogErrors Then LogError("ClassWriteOPCItems: New: Main Exception: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Timeout 5000 ms from a start of 10:00:00 gives a deadline of 10:00:05, so a check at
    ''' 10:00:06 returns True.
    ''' </summary>
    Friend Function CheckIfTimeout() As Boolean
        Try
            Dim dateTimeNow As DateTime = DateTime.UtcNow

            If dateTimeNow > StartedTimePlusTimeout Then
                Return True
            End If
            ' A clock that has moved back before the start also ends the wait instead of
            ' prolonging it.
            If dateTimeNow < StartedTime Then
                Return True
            End If
            Return False
        Catch ex As Exception
            If m_LogErrors Then LogError("ClassWriteOPCItems: CheckIfTimeout: Main Exception: " & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Names outside the batch are ignored; repeated reports for the same name overwrite its stored
    ''' quality.
    ''' </summary>
    Friend Sub UpdateValue(localOPCItemName As String, localQuality As Boolean)
        Try
            If tagsNotInHashtable.ContainsKey(localOPCItemName) Then tagsNotInHashtable.Remove(localOPCItemName)
            If tagQualitiesHashtable.ContainsKey(localOPCItemName) Then tagQualitiesHashtable.Item(localOPCItemName) = localQuality
        Catch ex As Exception
            If m_LogErrors Then LogError("ClassWriteOPCItems: UpdateValue: Main Exception: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' An empty batch has nothing outstanding, so it reports complete at once.
    ''' </summary>
    Friend Function CheckIfAllIn() As Boolean
        If tagsNotInHashtable.Count > 0 Then Return False

        Return True
    End Function
    ''' <summary>
    ''' Code 2 means no report was received, 0 means reported quality True and 1 means False. For
    ''' items {"A","B","A"} with only A reported True, the codes are [0,2,0]. The ProtoBuf branch
    ''' wraps the codes in a results object with Result "Success", the other returns the bare
    ''' Integer array.
    ''' </summary>
    Friend Function GetAllQualities(UseProtoBuf As Boolean) As Object
        If UseProtoBuf Then
            Dim localWrite_OPCItems_Results As New BrilaRel.Write_OPCItems_Results

            Try
                Dim tempItemString As String
                ' With no items the upper bound is -1, which gives a zero-length array.
                Dim tempObjectArray(arrayOfOPCItems.Count - 1) As Integer
                Dim ctr As Integer = 0

                For Each tempItemString In arrayOfOPCItems
                    If tagsNotInHashtable.ContainsKey(tempItemString) Then
                        tempObjectArray(ctr) = 2
                    Else
                        If tagQualitiesHashtable.Item(tempItemString) Then
                            tempObjectArray(ctr) = 0
                        Else
                            tempObjectArray(ctr) = 1
                        End If
                    End If

                    ctr = ctr + 1
                Next

                localWrite_OPCItems_Results.Result = "Success"
                localWrite_OPCItems_Results.QualityAsInt = tempObjectArray

                Return localWrite_OPCItems_Results
            Catch ex As Exception
                If m_LogErrors Then LogError("ClassWriteOPCItems: GetAllQualities: Main Exception: " & ex.Message)
                ' On an exception both branches return an empty Integer array, even when
                ' UseProtoBuf is set.
                Return Array.Empty(Of Integer)
            End Try
        Else
            Try
                Dim tempItemString As String
                Dim tempObjectArray(arrayOfOPCItems.Count - 1) As Integer
                Dim ctr As Integer = 0

                For Each tempItemString In arrayOfOPCItems
                    If tagsNotInHashtable.ContainsKey(tempItemString) Then
                        tempObjectArray(ctr) = 2
                    Else
                        If tagQualitiesHashtable.Item(tempItemString) Then
                            tempObjectArray(ctr) = 0
                        Else
                            tempObjectArray(ctr) = 1
                        End If
                    End If

                    ctr = ctr + 1
                Next

                Return tempObjectArray
            Catch ex As Exception
                If m_LogErrors Then LogError("ClassWriteOPCItems: GetAllQualities: Main Exception: " & ex.Message)
                Return Array.Empty(Of Integer)
            End Try
        End If
    End Function
End Class

''' <summary>
''' Holds one write request with its item path, value and optional OPC quality, set only through the
''' constructor.
''' </summary>
Public Class ClassWriteOPCItemWithPath
    Friend ItemName As String
    Friend ItemPath As String
    Friend Value As Object
    Friend IncludeQuality As Boolean
    Friend OPCQuality As Short
    Public Sub New(NewItemName As String, NewItemPath As String, NewValue As Object, localIncludeQuality As Boolean, localOPCQuality As Short)
        ItemName = NewItemName
        ItemPath = NewItemPath
        Value = NewValue
        IncludeQuality = localIncludeQuality
        OPCQuality = localOPCQuality
    End Sub
End Class
''' <summary>
''' Holds one write request addressed by node and server name, with the same value and quality
''' fields.
''' </summary>
Public Class ClassWriteToOPCServer
    Friend NodeAndServerName As String
    Friend OPCItemName As String
    Friend Value As Object
    Friend IncludeQuality As Boolean
    Friend OPCQuality As Short
    Public Sub New(NewNodeAndServerName As String, NewOPCItemName As String, NewValue As Object, localIncludeQuality As Boolean, localOPCQuality As Short)
        NodeAndServerName = NewNodeAndServerName
        OPCItemName = NewOPCItemName
        Value = NewValue
        IncludeQuality = localIncludeQuality
        OPCQuality = localOPCQuality
    End Sub
End Class
