' Returns the registered driver interface names as a string array whose first element is a status
' word: "Success" followed by the names in sorted order, or "Error" followed by a message if
' anything throws. The names are copied out of the shared DriverInterfaceManager collection under
' a lock, and the sorting and array building happen after the lock is released.
Imports System.Collections.Concurrent

Imports BrateRa

Partial Class OASDrivers


#Region "COMMON"

    '**************************************************************************************************************************************************************
    '**************************************************************************************************************************************************************
    '**
    '**  ███╗   ███╗ ██████╗ ██████╗ ██╗   ██╗██╗     ███████╗     ██████╗ ██████╗ ███╗   ███╗███╗   ███╗ ██████╗ ███╗   ██╗
    '**  ████╗ ████║██╔═══██╗██╔══██╗██║   ██║██║     ██╔════╝    ██╔════╝██╔═══██╗████╗ ████║████╗ ████║██╔═══██╗████╗  ██║
    '**  ██╔████╔██║██║   ██║██║  ██║██║   ██║██║     █████╗      ██║     ██║   ██║██╔████╔██║██╔████╔██║██║   ██║██╔██╗ ██║
    '**  ██║╚██╔╝██║██║   ██║██║  ██║██║   ██║██║     ██╔══╝      ██║     ██║   ██║██║╚██╔╝██║██║╚██╔╝██║██║   ██║██║╚██╗██║
    '**  ██║ ╚═╝ ██║╚██████╔╝██████╔╝╚██████╔╝███████╗███████╗    ╚██████╗╚██████╔╝██║ ╚═╝ ██║██║ ╚═╝ ██║╚██████╔╝██║ ╚████║
    '**  ╚═╝     ╚═╝ ╚═════╝ ╚═════╝  ╚═════╝ ╚══════╝╚══════╝     ╚═════╝ ╚═════╝ ╚═╝     ╚═╝╚═╝     ╚═╝ ╚═════╝ ╚═╝  ╚═══╝
    '**
    '**************************************************************************************************************************************************************
    '**************************************************************************************************************************************************************

    Private Shared Function localGetDriverInterfaceNamesProcess() As String()
        Try
            ' Starts as an empty array, so with no interfaces registered the loops below add
            ' nothing and the result is just {"Success"}.
            Dim tmpDriverInterfacesNames(-1) As String
            ' The lock covers both the count read and the key copy, so the array size matches the
            ' keys copied into it.
            SyncLock DriverInterfaceManager.Instance.m_DriverInterfaces
                If DriverInterfaceManager.Instance.m_DriverInterfaces.Count > 0 Then
                    ' Sized to Count elements, e.g. a Count of 3 gives indexes 0 to 2, exactly
                    ' what CopyTo fills from index 0.
                    ReDim tmpDriverInterfacesNames(DriverInterfaceManager.Instance.m_DriverInterfaces.Count - 1)
                    DriverInterfaceManager.Instance.m_DriverInterfaces.Keys.CopyTo(tmpDriverInterfacesNames, 0)
                End If
            End SyncLock

            Dim tmpSortList As New List(Of Object)
            Dim tmpName As String
            For Each tmpName In tmpDriverInterfacesNames
                tmpSortList.Add(tmpName)
            Next

            If tmpSortList.Count > 1 Then
                ' Sorts with the default comparer, which orders the elements through the strings'
                ' own comparison.
                tmpSortList.Sort()
            End If

            ' An upper bound of Count gives one extra slot: for 3 names the array has 4 elements,
            ' index 0 for the status and 1 to 3 for the names.
            Dim tmpReturnValues(tmpSortList.Count) As String
            tmpReturnValues(0) = "Success"
            Dim tmpCount As Integer = 1
            For Each tmpName In tmpSortList
                tmpReturnValues(tmpCount) = tmpName
                tmpCount += 1
            Next
            Return tmpReturnValues
        Catch ex As Exception
            ' Logging depends on the flag, but the caller gets the two-element error array either
            ' way.
            If OASLogs.m_LogErrors Then
                OASLogs.LogError("ModuleCommon: localGetDriverInterfaceNamesProcess: Main Exception: " & ex.Message)
            End If
            Dim tmpReturnValues(1) As String
            tmpReturnValues(0) = "Error"
            tmpReturnValues(1) = "Error obtaining Driver Interface Names"
            Return tmpReturnValues
        End Try
    End Function

#End Region

#Region "Validation Functions"

#End Region


#Region "Data Types"

#End Region

#Region "Message Classes"

#End Region

End Class
