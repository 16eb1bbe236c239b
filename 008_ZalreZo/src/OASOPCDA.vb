' Holds the shared state and the OPC DA entry points of a server engine, all as Shared members of
' one class. Each Secure function checks the caller against the "BrowseOPCServers" permission
' through OASUsers.ValidUserID and then hands its arguments to a matching local function. Results
' travel as a two-element array, with "Success" or "Error" in element 0 and the payload or message
' in element 1. The path parsers split a full item path of the form \\host\server\item or
' server\item into node, server and short item name. The browse and property functions return the
' Error pair saying Classic OPC is unsupported. StopOPCServers only raises a shared flag.
Imports System.Collections.Concurrent
Imports BrilaRel

''' <summary>
''' Every member is Shared, so the class works as a process-wide module: all callers read and write
''' the same queues, dictionaries and flags, and no instance is ever needed.
''' </summary>
Class OASOPCDA
#Region "Variables"
    Private Shared m_SystemErrorServiceOPC_01 As Boolean ' One of the services OPC_01 or OPC_02 has failed
    Private Shared m_SystemErrorServiceOPC_02 As Boolean
    Private Shared m_InProcessOPCValues As Boolean = False
    Private Shared m_CurrentProcessOPCValuesStep As Integer = 0
    ''' <summary>
    ''' Unlike the ConcurrentQueue fields below, this is the non-generic System.Collections.Queue,
    ''' which is not thread-safe, so any use from more than one thread has to bring its own locking.
    ''' </summary>
    Friend Shared OPCvalueQueue As New Queue ' holds updates to values from OPC data client, transfers to colOPCClientValues    
    ''' <summary>
    ''' ConcurrentQueue allows producers and consumers on different threads to enqueue and dequeue
    ''' without a lock; elements are typed Object, so readers must cast to whatever type was
    ''' enqueued.
    ''' </summary>
    Friend Shared m_OPCServerAddItemsQueue As New ConcurrentQueue(Of Object)
    Friend Shared m_OPCServerRemoveItemsQueue As New ConcurrentQueue(Of Object)

    Friend Shared m_OPCSystemsDataBrowseNodesToRemove As New Dictionary(Of String, Object)

    Friend Shared m_OPCSystemsDataGetListOfOPCServersData As New List(Of Object)
    Friend Shared m_OPCSystemsDataGetOPCBranchesData As New List(Of Object)
    Friend Shared m_OPCSystemsDataGetOPCItemsData As New List(Of Object)
    Friend Shared m_OPCSystemsDataGetOPCPropertiesData As New List(Of Object)
    Friend Shared m_OPCSystemsDataGetOPCPropertiesForItemsData As New List(Of Object)

    Friend Shared m_OPCSystemsDataEnumerateHostsData As New List(Of Object)

    Friend Shared m_WritesToOPCServerQueue As New ConcurrentQueue(Of Object)

    ''' <summary>
    ''' StopOPCServers sets this to True; nothing in this class sets it back to False.
    ''' </summary>
    Friend Shared m_SendStopOPCServers As Boolean = False

    Friend Shared arrDelegateOPCClientValueUpdates As New List(Of Object)
    Friend Shared RemovedOPCClientHandles As New ConcurrentQueue(Of Object)

    ''' <summary>
    ''' A plain Dictionary with no locking of its own, unlike the concurrent queues, so concurrent
    ''' writers must synchronise around it.
    ''' </summary>
    Friend Shared colOPCClientValues As New Dictionary(Of String, Object)
    Friend Shared m_OPCSystemsDataGetListOfOPCServersResponse As New Dictionary(Of String, Object)
    Friend Shared m_OPCSystemsDataGetOPCBranchesResponse As New Dictionary(Of String, Object)
    Friend Shared m_OPCSystemsDataGetOPCItemsResponse As New Dictionary(Of String, Object)
    Friend Shared m_OPCSystemsDataGetOPCPropertiesResponse As New Dictionary(Of String, Object)


    Friend Shared CountOfTotalNumberOfOPCItemValues As Long = 0

    Private Shared FakeOPC As Boolean = False
    Private Shared FakeOPCItemPath As String = "EEI.OPCSimulator\SimDevice.Ramp"

    Friend Shared OPCSource_chartDataQueue As New ConcurrentQueue(Of Object)
    Friend Shared OPCSource_logDataQueue As New ConcurrentQueue(Of Object)
    Friend Shared OPCSource_clientTagsDataQueue As New ConcurrentQueue(Of Object)
#End Region

#Region "OPC DA Functions"
    'OPC DA Specific Methods - Secure and Local Versions

#Region "Get Node and Server Names from OPC Item"
#Region "Secure"
    ''' <summary>
    ''' Returns the node (host) portion of a full item path, but only for a user who holds the
    ''' BrowseOPCServers right. The array follows the same Success/Error layout as the local parser
    ''' it calls.
    ''' </summary>
    Friend Shared Function SecureGetNodeNameFromFullOPCItem(SecUserName As String, SecPasswordEncrypted As String, FullOPCItem As String) As String()
        'This returns the Node portion of the OPC Item
        Dim arrResult(1) As String
        Try
            Dim localReason As String = ""
            ' The permission check comes before any parsing, so a denied caller gets the Error
            ' pair without the path being examined; localReason is appended after two line breaks
            ' so the caller can see why access was refused.
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "BrowseOPCServers", localReason, False) = False Then
                arrResult(0) = "Error"
                arrResult(1) = "Invalid Security Access for Browsing OPC Servers" & ControlChars.NewLine & ControlChars.NewLine & localReason
                Return arrResult
            End If

            ' The local parser's array is passed back unchanged, so its Success or Error status
            ' reaches the caller as is.
            Return localGetNodeNameFromFullOPCItem(FullOPCItem)
        Catch ex As Exception
            ' Logging depends on the shared m_LogErrors switch; the caller gets the same generic
            ' Error pair whether or not anything is logged.
            If m_LogErrors = True Then LogError("ModuleCommon: SecureGetNodeNameFromFullOPCItem: Main Exception: " & ex.Message)
            arrResult(0) = "Error"
            arrResult(1) = "Error obtaining Node Name from Full OPC Item"
            Return arrResult
        End Try
    End Function
    ''' <summary>
    ''' Same check-then-delegate pattern as the node version, wrapping
    ''' localGetServerNameFromFullOPCItem.
    ''' </summary>
    Friend Shared Function SecureGetServerNameFromFullOPCItem(SecUserName As String, SecPasswordEncrypted As String, FullOPCItem As String) As String()
        'This returns the Server portion of the OPC Item
        Dim arrResult(1) As String
        Try
            Dim localReason As String = ""
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "BrowseOPCServers", localReason, False) = False Then
                arrResult(0) = "Error"
                arrResult(1) = "Invalid Security Access for Browsing OPC Servers" & ControlChars.NewLine & ControlChars.NewLine & localReason
                Return arrResult
            End If

            Return localGetServerNameFromFullOPCItem(FullOPCItem)
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ModuleCommon: SecureGetServerNameFromFullOPCItem: Main Exception: " & ex.Message)
            arrResult(0) = "Error"
            arrResult(1) = "Error obtaining Server Name from Full OPC Item"
            Return arrResult
        End Try
    End Function
    ''' <summary>
    ''' Same check-then-delegate pattern, wrapping localGetShortItemNameFromFullOPCItem; the
    ''' returned name keeps any backslashes inside the item part.
    ''' </summary>
    Friend Shared Function SecureGetShortItemNameFromFullOPCItem(SecUserName As String, SecPasswordEncrypted As String, FullOPCItem As String) As String()
        'This returns the Item name portion of the OPC Item
        Dim arrResult(1) As String
        Try
            Dim localReason As String = ""
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "BrowseOPCServers", localReason, False) = False Then
                arrResult(0) = "Error"
                arrResult(1) = "Invalid Security Access for Browsing OPC Servers" & ControlChars.NewLine & ControlChars.NewLine & localReason
                Return arrResult
            End If

            Return localGetShortItemNameFromFullOPCItem(FullOPCItem)
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ModuleCommon: SecureGetShortItemNameFromFullOPCItem: Main Exception: " & ex.Message)
            arrResult(0) = "Error"
            arrResult(1) = "Error obtaining Short Item Name from Full OPC Item"
            Return arrResult
        End Try
    End Function
#End Region
#Region "Local"
    ''' <summary>
    ''' Example: "\\PLC1\SrvA\Group.Tag" loses its leading "\\" and splits into PLC1, SrvA and
    ''' Group.Tag, giving Success and "PLC1". "SrvA\Group.Tag" has no leading "\\", so it gives
    ''' Success with an empty node.
    ''' </summary>
    Private Shared Function localGetNodeNameFromFullOPCItem(FullOPCItem As String) As String()
        Dim arrResult(1) As String 'If resulting array has error it will be element 0 and result in element 1 - If success then element 0 will have Success and result in element 1
        Try
            arrResult(0) = "Success"
            ' A path without the leading double backslash names a server on the local machine, so
            ' Success is returned with an empty string rather than an error.
            If FullOPCItem.StartsWith("\\") = True Then
                'This is a remote computer
                Dim arrSplitItem() As String = FullOPCItem.Remove(0, 2).Split("\")
                If arrSplitItem.GetLength(0) > 0 Then
                    arrResult(1) = arrSplitItem(0)
                Else
                    arrResult(1) = ""
                End If
            Else
                arrResult(1) = ""
            End If
            Return arrResult
        Catch ex As Exception
            ' A Nothing path fails at StartsWith and lands here, so the caller gets the Error pair
            ' instead of an exception.
            If m_LogErrors = True Then LogError("ModuleCommon: localGetNodeNameFromFullOPCItem: Main Exception: " & ex.Message)
            arrResult(0) = "Error"
            arrResult(1) = "Error getting node name from full OPC Item"
            Return arrResult
        End Try
    End Function
    ''' <summary>
    ''' String-only form of the node parser. It returns "" both for a local path and after an
    ''' exception, so callers cannot tell those cases apart from the result alone.
    ''' </summary>
    Friend Shared Function localFuncGetNodeNameFromFullOPCItem(FullOPCItem As String) As String
        'This is the local version of the above function; it returns only a string
        Try
            If FullOPCItem.StartsWith("\\") = True Then
                'This is a remote computer
                Dim arrSplitItem() As String = FullOPCItem.Remove(0, 2).Split("\")
                If arrSplitItem.GetLength(0) > 0 Then
                    Return arrSplitItem(0)
                Else
                    Return ""
                End If
            Else
                Return ""
            End If
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ModuleCommon: localFuncGetNodeNameFromFullOPCItem: Main Exception: " & ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Example: "\\PLC1\SrvA\Group.Tag" gives "SrvA" (element 1 after the host). "SrvA\Group.Tag"
    ''' gives "SrvA" (element 0). A bare "\\PLC1" has only one element, so it gives Error.
    ''' </summary>
    Private Shared Function localGetServerNameFromFullOPCItem(FullOPCItem As String) As String()
        Dim arrResult(1) As String 'If resulting array has error it will be element 0 and result in element 1 - If success then element 0 will have Success and result in element 1
        Try
            arrResult(0) = "Success"
            If FullOPCItem.StartsWith("\\") = True Then
                'This is a remote computer
                Dim arrSplitItem() As String = FullOPCItem.Remove(0, 2).Split("\")
                ' At least two parts are needed because element 0 is the host and the server name
                ' follows it.
                If arrSplitItem.GetLength(0) > 1 Then
                    arrResult(1) = arrSplitItem(1)
                Else
                    arrResult(0) = "Error"
                    arrResult(1) = "Server Name Cannot be Obtained from OPC Item " & FullOPCItem
                End If
            Else
                ' For a local path the first segment is the server. A string with no backslash at
                ' all splits into one element, so the whole string comes back as the server name.
                Dim arrSplitItem() As String = FullOPCItem.Split("\")
                If arrSplitItem.GetLength(0) > 0 Then
                    arrResult(1) = arrSplitItem(0)
                Else
                    arrResult(0) = "Error"
                    arrResult(1) = "Server Name Cannot be Obtained from OPC Item " & FullOPCItem
                End If
            End If
            Return arrResult
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ModuleCommon: localGetServerNameFromFullOPCItem: Main Exception: " & ex.Message)
            arrResult(0) = "Error"
            arrResult(1) = "Error getting server name from full OPC Item"
            Return arrResult
        End Try
    End Function
    ''' <summary>
    ''' String-only form of the server parser. It returns "" where the array version reports Error,
    ''' including for a remote path that names only a host.
    ''' </summary>
    Friend Shared Function localFuncGetServerNameFromFullOPCItem(FullOPCItem As String) As String
        Try
            If FullOPCItem.StartsWith("\\") = True Then
                'This is a remote computer
                Dim arrSplitItem() As String = FullOPCItem.Remove(0, 2).Split("\")
                If arrSplitItem.GetLength(0) > 1 Then
                    Return arrSplitItem(1)
                Else
                    Return ""
                End If
            Else
                Dim arrSplitItem() As String = FullOPCItem.Split("\")
                If arrSplitItem.GetLength(0) > 0 Then
                    Return arrSplitItem(0)
                Else
                    Return ""
                End If
            End If
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ModuleCommon: localFuncGetServerNameFromFullOPCItem: Main Exception: " & ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' The item name is cut out by character offset rather than taken from the split array.
    ''' Example: "\\PLC1\SrvA\Group.Tag" gives offset 2+4+1+4+1 = 12, and Remove(0, 12) leaves
    ''' "Group.Tag". "SrvA\Group.Tag" gives offset 5 and the same result.
    ''' </summary>
    Private Shared Function localGetShortItemNameFromFullOPCItem(FullOPCItem As String) As String()
        Dim arrResult(1) As String 'If resulting array has error it will be element 0 and result in element 1 - If success then element 0 will have Success and result in element 1

        Dim localHostName As String = ""
        Dim localServerName As String = ""
        Dim IndexOfShortItemName As Integer

        Try
            arrResult(0) = "Success"
            If FullOPCItem.StartsWith("\\") = True Then
                'This is a remote computer
                Dim arrSplitItem() As String = FullOPCItem.Remove(0, 2).Split("\")
                ' A remote path needs host, server and at least one item segment; "\\PLC1\SrvA"
                ' has only two parts and is rejected.
                If arrSplitItem.GetLength(0) > 2 Then
                    localHostName = arrSplitItem(0)
                    localServerName = arrSplitItem(1)
                    ' The offset counts the two leading backslashes, the host, its separator, the
                    ' server and its separator, so it lands on the first character of the item.
                    IndexOfShortItemName = 2 + localHostName.Length + 1 + localServerName.Length + 1
                Else
                    arrResult(0) = "Error"
                    arrResult(1) = "OPC Item Name Cannot be Obtained from OPC Item " & FullOPCItem
                    Return arrResult
                End If
            Else
                Dim arrSplitItem() As String = FullOPCItem.Split("\")
                ' A local path needs a server and at least one item segment; a lone server name
                ' such as "SrvA" is rejected with Error.
                If arrSplitItem.GetLength(0) > 1 Then
                    localServerName = arrSplitItem(0)
                    IndexOfShortItemName = localServerName.Length + 1
                Else
                    arrResult(0) = "Error"
                    arrResult(1) = "OPC Item Name Cannot be Obtained from OPC Item " & FullOPCItem
                    Return arrResult
                End If
            End If
            ' Because the whole tail is kept, an item that contains backslashes survives intact:
            ' "\\PLC1\SrvA\Dev\Tag" yields "Dev\Tag", not just "Dev".
            arrResult(1) = FullOPCItem.Remove(0, IndexOfShortItemName)
            Return arrResult
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ModuleCommon: localGetShortItemNameFromFullOPCItem: Main Exception: " & ex.Message)
            arrResult(0) = "Error"
            arrResult(1) = "Error getting short name from full OPC Item"
            Return arrResult
        End Try
    End Function
    ''' <summary>
    ''' String-only form of the short-name parser, using the same offset arithmetic. Every failure,
    ''' including a path too short to hold an item, comes back as "".
    ''' </summary>
    Friend Shared Function localFuncGetShortItemNameFromFullOPCItem(FullOPCItem As String) As String
        Dim localHostName As String = ""
        Dim localServerName As String = ""
        Dim IndexOfShortItemName As Integer
        Try
            If FullOPCItem.StartsWith("\\") = True Then
                'This is a remote computer
                Dim arrSplitItem() As String = FullOPCItem.Remove(0, 2).Split("\")
                If arrSplitItem.GetLength(0) > 2 Then
                    localHostName = arrSplitItem(0)
                    localServerName = arrSplitItem(1)
                    IndexOfShortItemName = 2 + localHostName.Length + 1 + localServerName.Length + 1
                Else
                    Return ""
                End If
            Else
                Dim arrSplitItem() As String = FullOPCItem.Split("\")
                If arrSplitItem.GetLength(0) > 1 Then
                    localServerName = arrSplitItem(0)
                    IndexOfShortItemName = localServerName.Length + 1
                Else
                    Return ""
                End If
            End If
            Return FullOPCItem.Remove(0, IndexOfShortItemName)
        Catch ex As Exception
            If m_LogErrors = True Then
                ' In Visual Basic, comparing Nothing with "" using = is True, so a Nothing path,
                ' which throws at StartsWith, is logged as blank. An actual empty string splits
                ' into one element and returns "" before any exception occurs.
                If FullOPCItem = "" Then
                    LogError("ModuleCommon: localFuncGetShortItemNameFromFullOPCItem: OPCItems was blank: Main Exception: " & ex.Message)
                Else
                    LogError("ModuleCommon: localFuncGetShortItemNameFromFullOPCItem: OPCItem: " & FullOPCItem & " Main Exception: " & ex.Message)
                End If
            End If
            Return ""
        End Try
    End Function
#End Region
#End Region

    Friend Shared Sub fakeUpdateValue(ByVal localValue As Object, ByVal localTimeStamp As DateTime, ByVal localQuality As Integer)

    End Sub
#Region "Browsing OPC Servers"
#Region "Get List of OPC Servers"
#Region "Get List of OPC Servers Secure 3"
    'Secure has the user name and encrypted password while Local has everything else
    ''' <summary>
    ''' Returns a list of available OPC Servers
    ''' </summary>
    ''' <param name="SecUserName"></param>
    ''' <param name="SecPasswordEncrypted"></param>
    ''' <param name="NodeName"></param>
    ''' <returns></returns>
    Friend Shared Function SecureGetListOfOPCServers3(SecUserName As String, SecPasswordEncrypted As String,
                                                      NodeName As String, AppGUID As String, SpecVersion As Integer) As String()
        Dim arrResult(1) As String 'If resulting array has error it will be element 0 and result in element 1 - If success then element 0 will have Success and result in element 1
        Try
            Dim localReason As String = ""
            ' Denial is reported with the standard Error pair, and localReason is appended so the
            ' client can display why access was refused.
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "BrowseOPCServers", localReason, False) = False Then
                arrResult(0) = "Error"
                arrResult(1) = "Invalid Security Access to Browse OPC Servers" & ControlChars.NewLine & ControlChars.NewLine & localReason
                Return arrResult
            End If

            ' Past the permission check, the result is still the Error pair from
            ' localGetListOfOPCServers3. A permitted caller and a denied caller differ only in the
            ' message text.
            Return localGetListOfOPCServers3(NodeName, AppGUID, SpecVersion)
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ModuleCommon: SecureGetListOfOPCServers3: Main Exception: " & ex.Message)
            arrResult(0) = "Error"
            arrResult(1) = "Error obtaining list of OPC Servers"
            Return arrResult
        End Try
    End Function
    ''' <summary>
    ''' Every call returns Error with the not-supported message, whatever the node, GUID or spec
    ''' version. The product name comes from OEMSettings.
    ''' </summary>
    Private Shared Function localGetListOfOPCServers3(NodeName As String, AppGUID As String, SpecVersion As Integer) As String()
        Dim arrResult(1) As String
        arrResult(0) = "Error"
        arrResult(1) = "Cross-Platform " & OEMSettings.OEM_Short_Product_Name & " Engine does not support Classic OPC"

        Return arrResult
    End Function
#End Region
#End Region
#Region "Get OPC Branches from OPC Server"
#Region "Get OPC Branches from OPC Server Secure 4"
    ''' <summary>
    ''' Returns a list of OPC Branches from a specific OPC Server
    ''' </summary>
    ''' <param name="NodeName"></param>
    ''' <param name="ServerName"></param>
    ''' <returns></returns>
    Friend Shared Function SecureGetOPCBranches4(SecUserName As String, SecPasswordEncrypted As String,
                                                 NodeName As String, AppGUID As String, ServerName As String,
                                                 Optional ReferencePath As String = "") As String()
        Dim arrResult(1) As String 'If resulting array has error it will be element 0 and result in element 1 - If success then element 0 will have Success and result in element 1
        Try
            Dim localReason As String = ""
            ' Same BrowseOPCServers right as every other browse call; branch browsing has no
            ' separate permission.
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "BrowseOPCServers", localReason, False) = False Then
                arrResult(0) = "Error"
                arrResult(1) = "Invalid Security Access to Browse OPC Servers" & ControlChars.NewLine & ControlChars.NewLine & localReason
                Return arrResult
            End If

            ' ReferencePath defaults to "" when the caller omits it and is forwarded as is;
            ' localGetOPCBranches4 returns its Error pair whatever the arguments.
            Return localGetOPCBranches4(NodeName, AppGUID, ServerName, ReferencePath)
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ModuleCommon: SecureGetOPCBranches4: Main Exception: " & ex.Message)
            arrResult(0) = "Error"
            arrResult(1) = "Error obtaining OPC Branches"
            Return arrResult
        End Try
    End Function
#End Region
#End Region
#Region "Get OPC Items from OPC Server or Branches"
#Region "Get OPC Items from OPC Server or Branches Secure 3"
    ''' <summary>
    ''' Returns a list of OPC Items from a specific OPC Server
    ''' </summary>
    ''' <returns></returns>
    Friend Shared Function SecureGetBrowseOPCItems3(SecUserName As String, SecPasswordEncrypted As String,
                                                    NodeName As String, appGUID As String, ServerName As String,
                                                    Optional ReferencePath As String = "") As String()
        Dim arrResult(1) As String 'If resulting array has error it will be element 0 and result in element 1 - If success then element 0 will have Success and result in element 1
        Try
            Dim localReason As String = ""
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "BrowseOPCServers", localReason, False) = False Then
                arrResult(0) = "Error"
                arrResult(1) = "Invalid Security Access to Browse OPC Servers" & ControlChars.NewLine & ControlChars.NewLine & localReason
                Return arrResult
            End If

            ' False for GetAllOPCItems selects ordinary browsing; SecureGetBrowseOPCItemsAll below
            ' passes True to the same local function.
            Return localGetBrowseOPCItems3(NodeName, appGUID, ServerName, ReferencePath, False)
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ModuleCommon: SecureGetBrowseOPCItems3: Main Exception: " & ex.Message)
            arrResult(0) = "Error"
            arrResult(1) = "Error obtaining OPC Items"
            Return arrResult
        End Try
    End Function
    ' This gets all nodes; sometimes OPC Servers specify a "Custom Tags" folder that normal browsing does not return. Used for Listing Tags in Visual Designer.
    Friend Shared Function SecureGetBrowseOPCItemsAll(SecUserName As String, SecPasswordEncrypted As String,
                                                    NodeName As String, appGUID As String, ServerName As String,
                                                    Optional ReferencePath As String = "") As String()
        Dim arrResult(1) As String 'If resulting array has error it will be element 0 and result in element 1 - If success then element 0 will have Success and result in element 1
        Try
            Dim localReason As String = ""
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "BrowseOPCServers", localReason, False) = False Then
                arrResult(0) = "Error"
                arrResult(1) = "Invalid Security Access to Browse OPC Servers" & ControlChars.NewLine & ControlChars.NewLine & localReason
                Return arrResult
            End If

            ' True requests every item, including folders that ordinary browsing leaves out;
            ' localGetBrowseOPCItems3 returns the same Error pair for either flag.
            Return localGetBrowseOPCItems3(NodeName, appGUID, ServerName, ReferencePath, True)
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ModuleCommon: SecureGetBrowseOPCItems3: Main Exception: " & ex.Message)
            arrResult(0) = "Error"
            arrResult(1) = "Error obtaining OPC Items"
            Return arrResult
        End Try
    End Function
#End Region
#Region "Local"
    ''' <summary>
    ''' None of the arguments is read. The message is built from OEMSettings.OEM_Short_Product_Name,
    ''' so its wording follows that setting.
    ''' </summary>
    Private Shared Function localGetOPCBranches4(NodeName As String, AppGUID As String, ServerName As String, Optional ReferencePath As String = "") As String()
        Dim arrResult(1) As String
        arrResult(0) = "Error"
        arrResult(1) = "Cross-Platform " & OEMSettings.OEM_Short_Product_Name & " Engine does not support Classic OPC"
        Return arrResult
    End Function
    ''' <summary>
    ''' GetAllOPCItems and the other arguments are not read; every call builds the same
    ''' not-supported Error pair.
    ''' </summary>
    Friend Shared Function localGetBrowseOPCItems3(NodeName As String, appGUID As String, ServerName As String, ReferencePath As String, GetAllOPCItems As Boolean) As String()
        Dim arrResult(1) As String
        arrResult(0) = "Error"
        arrResult(1) = "Cross-Platform " & OEMSettings.OEM_Short_Product_Name & " Engine does not support Classic OPC"
        Return arrResult
    End Function
#End Region
#End Region
#End Region
#Region "Get OPC Properties from OPC Items"
    'Secure has the user name and encrypted password 

#Region "Secure"
    ''' <summary>
    ''' The return type is Object because two shapes are possible. When ReturnAsProtobuf is True,
    ''' errors raised here come back as a KeyGUID_OPC_Properties with Status False and an
    ''' ErrorString; otherwise they come back as the two-element Error array.
    ''' </summary>
    Friend Shared Function SecureGetPropertyItems(SecUserName As String, SecPasswordEncrypted As String,
                                                  NodeName As String, appGUID As String, ServerName As String,
                                                  FullItemPath As String, PropertiesToReturn() As Boolean,
                                                  ReturnAsProtobuf As Boolean) As Object

        Dim arrResult(1) As Object 'If resulting array has error it will be element 0 and result in element 1 - If success then element 0 will have Success and result in element 1
        Try
            Dim localReason As String = ""
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "BrowseOPCServers", localReason, False) = False Then
                ' The protobuf-style error object carries localReason in its ErrorString, matching
                ' the other Secure functions.
                If ReturnAsProtobuf = True Then
                    Dim localError As New KeyGUID_OPC_Properties
                    localError.Status = False
                    localError.ErrorString = "Invalid Security Access for Browsing OPC Servers" & ControlChars.NewLine & ControlChars.NewLine & localReason
                    Return localError
                Else
                    ' The array form of the denial holds only the fixed message; localReason is
                    ' not appended here, unlike the protobuf branch.
                    arrResult(0) = "Error"
                    arrResult(1) = "Invalid Security Access for Browsing OPC Servers"
                    Return arrResult
                End If
            End If

            ' localGetPropertyItems returns an Object array even when ReturnAsProtobuf is True, so
            ' a caller asking for the protobuf shape has to be ready for an array as well.
            Return localGetPropertyItems(NodeName, appGUID, ServerName, FullItemPath, PropertiesToReturn, ReturnAsProtobuf)
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ModuleCommon: SecureGetPropertyItems: Main Exception: " & ex.Message)
            If ReturnAsProtobuf = True Then
                Dim localError As New KeyGUID_OPC_Properties
                localError.Status = False
                localError.ErrorString = "Error obtaining OPC Properties"
                Return localError
            Else
                arrResult(0) = "Error"
                arrResult(1) = "Error obtaining OPC Properties"
                Return arrResult
            End If
        End Try
    End Function

    ''' <summary>
    ''' Batched form of SecureGetPropertyItems covering several item paths in one call; it always
    ''' returns an Object array, never a protobuf object.
    ''' </summary>
    Friend Shared Function SecureGetPropertiesForOPCItems(SecUserName As String, SecPasswordEncrypted As String,
                                                          NodeName As String, appGUID As String,
                                                          ServerName As String, FullItemPaths() As String,
                                                          PropertiesToReturn() As Boolean) As Object()

        Dim arrResult(1) As Object 'If resulting array has error it will be element 0 and result in element 1 - If success then element 0 will have Success and result in element 1
        Try
            Dim localReason As String = ""
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "BrowseOPCServers", localReason, False) = False Then
                arrResult(0) = "Error"
                arrResult(1) = "Invalid Security Access for Browsing OPC Servers" & ControlChars.NewLine & ControlChars.NewLine & localReason
                Return arrResult
            End If

            Return localGetPropertiesForOPCItems(NodeName, appGUID, ServerName, FullItemPaths, PropertiesToReturn)
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ModuleCommon: SecureGetPropertiesForOPCItems: Main Exception: " & ex.Message)
            arrResult(0) = "Error"
            arrResult(1) = "Error obtaining OPC Properties"
            Return arrResult
        End Try
    End Function
#End Region
#Region "Local"
    ''' <summary>
    ''' ReturnAsProtobuf and the other arguments are not read; the result is always an Object array
    ''' holding the not-supported Error pair.
    ''' </summary>
    Private Shared Function localGetPropertyItems(NodeName As String, appGUID As String, ServerName As String, FullItemPath As String, PropertiesToReturn() As Boolean, ReturnAsProtobuf As Boolean) As Object
        Dim arrResult(1) As Object 'If resulting array has error it will be element 0 and result in element 1 - If success then element 0 will have Success and result in element 1
        arrResult(0) = "Error"
        arrResult(1) = "Cross-Platform " & OEMSettings.OEM_Short_Product_Name & " Engine does not support Classic OPC"
        Return arrResult
    End Function
    ''' <summary>
    ''' The item paths and property flags are not read; however many paths are passed, the result is
    ''' one two-element Error array, not one entry per item.
    ''' </summary>
    Friend Shared Function localGetPropertiesForOPCItems(NodeName As String, appGUID As String, ServerName As String, FullItemPaths() As String, PropertiesToReturn() As Boolean) As Object()
        Dim arrResult(1) As Object 'If resulting array has error it will be element 0 and result in element 1 - If success then element 0 will have Success and result in element 1

        arrResult(0) = "Error"
        arrResult(1) = "Cross-Platform " & OEMSettings.OEM_Short_Product_Name & " Engine does not support Classic OPC"
        Return arrResult
    End Function
#End Region
#End Region
    ''' <summary>
    ''' Only raises the shared m_SendStopOPCServers flag (after an optional transaction log entry
    ''' when m_LogTransactionsOPC is set) and returns immediately; it stops nothing directly.
    ''' </summary>
    Friend Shared Sub StopOPCServers()
        If m_LogTransactionsOPC = True Then LogTransaction("StopOPCServers")
        m_SendStopOPCServers = True
    End Sub
#End Region
End Class
