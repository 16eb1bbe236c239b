''' <summary>
''' Holds the program's branding and naming values (product names, help pages, service names, OPC UA
''' identity strings, folder names) as shared fields with built-in defaults, and ReadOEMSettings
''' replaces them from a file named OEMSettings.csv in the application's base directory. The method
''' first reads every non-empty line of that file into a list. It then splits each line on commas,
''' with handling for double-quoted fields, and keeps only lines that give exactly two fields as
''' label/value pairs in a dictionary. Finally each shared field is set from its label, or reset to
''' its default when the label is absent, so a call always leaves every field it handles in a known
''' state. Being Friend Shared, the fields are read anywhere in the assembly without an instance and
''' hold their initial values until ReadOEMSettings has run.
''' </summary>
Public Class OEMSettings
    ''' <summary>
    ''' Most of these initial values are repeated as literals in the Else branches of
    ''' ReadOEMSettings, which reassign them whenever a label is missing from the CSV, so changing a
    ''' default means changing it in both places.
    ''' </summary>
    Friend Shared OEM_Company_Name As String = "SolbeTix"
    Friend Shared OEM_Product_Name As String = "SolbeTix"
    Friend Shared OEM_Short_Product_Name As String = "FENREVEL"
    Friend Shared OEM_OptionsFile As String = "FENREVEL.Options"
    Friend Shared OEM_LicenseFile As String = "FENREVEL.License"
    Friend Shared OEM_Help_Web_Page As String = "https://solbetix.com/knowledge-base/getting-started-with-fenrevel/"
    Friend Shared OEM_Videos_Web_Page As String = "https://solbetix.com/videos/"
    Friend Shared OEM_License_Key_Generation_Web_Page As String = "https://solbetix.com/manual-license-key-generator/"
    Friend Shared OEM_Classic_OPC_Server_Troubleshoot_Web_Page As String = "https://solbetix.com/knowledge-base/overview-opc-troubleshooting/"
    Friend Shared OEM_Access_Remote_Mapped_Drive_Web_Page As String = "https://www.solbetix.com/ufaqs/logging-ms-access-remote-mapped-drive-get-error-data-logging/"
    Friend Shared OEM_Contact_Company_for_Maintenance_Renewal As String = "Contact SolbeTix at https://solbetix.com or reseller for renewal or install previous version."

    Friend Shared OEM_Support_Email As String = "support@pelralix.com"
    Friend Shared OEM_OPC_UA_Session_Name As String = "SolbeTix"
    Friend Shared OEM_OPC_UA_Application_Name As String = "SolbeTix@localhost"
    Friend Shared OEM_OPC_UA_Application_Uri As String = "urn:localhost:SolbeTix:SolbeTix"
    Friend Shared OEM_OPC_UA_Product_Name As String = "urn:SolbeTix"
    Friend Shared OEM_OPC_UA_Certificate_Subject_Name As String = "CN=SolbeTix@localhost/O=SolbeTix"
    Friend Shared OEM_ProgramData_Folder As String = "SolbeTix"
    Friend Shared OEM_AppData_Folder As String = "SolbeTix"
    Friend Shared OEM_Tag_Prefix As String = "SolbeTix"
    Friend Shared OEM_Service_Prefix As String = "FENREVEL"
    Friend Shared OEM_Engine_Service As String = "FENREVEL Engine Service"
    Friend Shared OEM_Framwork_4_6_1_Service As String = "FENREVEL Framework 4.6.1 Service"
    Friend Shared OEM_Reports_Service As String = "FENREVEL Reports Service"
    Friend Shared OEM_Classic_OPC_Service As String = "FENREVEL OPC Service"
    Friend Shared OEM_Config_App_Image_Path As String = "Custom\Logo.ico"
    ''' <summary>
    ''' ReadOEMSettings has no label for this field, so it keeps this initial value whatever the CSV
    ''' contains.
    ''' </summary>
    Friend Shared OEM_OPC_UA_Server_Base_Address As String = "opc.tcp://localhost"
    Friend Shared OEM_OPC_UA_Server_Node_Namespace As String = "https://solbetix.com/FENREVEL/"
    Friend Shared OEM_MQTT_Broker_ID As String = "OASMQTTBroker"

    ''' <summary>
    ''' Can be called more than once: each call rebuilds the dictionary from scratch and reassigns
    ''' every field below. If the file is missing or unreadable, the error is swallowed, the list
    ''' stays empty and every field falls back to its default. Lines read before a mid-file failure
    ''' are still parsed.
    ''' </summary>
    Friend Shared Sub ReadOEMSettings()
        Dim OEMSettingsReader As System.IO.StreamReader = Nothing
        ' Starts as a non-Nothing value only so the Do Until loop runs its first ReadLine; later
        ' the same variable is reused as the For Each loop variable.
        Dim ReadStr As String = "blank"
        ' Holds the raw line strings; they are typed Object here and converted back to String when
        ' assigned to ReadStr in the For Each below.
        Dim ReadList As New List(Of Object) ' list of comma sep labeled records
        Dim OEMSettingsDict As New Dictionary(Of String, Object)
        Dim file_name As String
        Try
            file_name = System.AppDomain.CurrentDomain.BaseDirectory & "OEMSettings.csv"
            OEMSettingsReader = New System.IO.StreamReader(file_name)
            ' ReadLine returns Nothing at end of stream, which ends the loop. Zero-length lines
            ' are skipped, but a line of only spaces is kept and later yields no usable pair.
            Do Until ReadStr Is Nothing
                ReadStr = OEMSettingsReader.ReadLine
                If ReadStr IsNot Nothing Then
                    If ReadStr.Length > 0 Then
                        ReadList.Add(ReadStr)
                    End If
                End If
            Loop
            OEMSettingsReader.Close()
        Catch ex As Exception
            ' Closes the reader on the failure path too, and ignores any error from closing so the
            ' method still goes on to apply values or defaults.
            Try
                If OEMSettingsReader IsNot Nothing Then
                    OEMSettingsReader.Close()
                End If
            Catch ex1 As Exception
            End Try
        End Try
        Try
            ' Clearing first means a label read on an earlier call never survives into this one.
            SyncLock OEMSettingsDict
                OEMSettingsDict.Clear()
                If ReadList.Count > 0 Then
                    For Each ReadStr In ReadList
                        ' VarArray starts empty and grows by one slot per field found; NewStr
                        ' gathers the characters of the field being built.
                        Dim VarArray() As String = {}
                        Dim LoopCounter As Integer
                        Dim Length As Integer
                        Dim times As Integer
                        Dim NewStr As String = ""
                        Dim InnerLoopCounter As Integer
                        Dim doubleQuotes As Boolean
                        Length = ReadStr.Length
                        If Length > 0 Then
                            For LoopCounter = 0 To Length - 1
                                If ReadStr(LoopCounter) = "," Then
                                    ' ReDim to an upper bound equal to the old length adds exactly
                                    ' one slot, so the new field always lands in the last index,
                                    ' e.g. an empty array becomes one element at index 0.
                                    ReDim Preserve VarArray(VarArray.GetLength(0))
                                    VarArray(VarArray.GetLength(0) - 1) = NewStr.Trim
                                    NewStr = ""
                                    ' A quoted field is recognised only when the comma is followed
                                    ' by a quote and at least one more character; a quote as the
                                    ' very last character is instead dropped by the unquoted
                                    ' branch.
                                    If LoopCounter + 2 < Length Then
                                        If ReadStr(LoopCounter + 1) = Chr(34) Then
                                            ' Skips both the comma and the opening quote; times
                                            ' counts quotes seen, starting at 1 for the opening
                                            ' one, so an even count means the quotes are balanced.
                                            LoopCounter = LoopCounter + 2
                                            times = 1
                                            doubleQuotes = False
                                            ' Example: for Help Web Page,"a,b" the outer loop
                                            ' stores Help Web Page at the comma, then this loop
                                            ' appends a, the comma and b, and the final quote at
                                            ' the last index stores a,b, giving exactly two
                                            ' fields.
                                            For InnerLoopCounter = LoopCounter To Length - 1
                                                If ReadStr(InnerLoopCounter) = Chr(34) Then
                                                    times = times + 1
                                                    ' A quote in the last position always closes the
                                                    ' field, whatever the count; exiting here also
                                                    ' guarantees later look-ahead at InnerLoopCounter +
                                                    ' 1 stays inside the string.
                                                    If InnerLoopCounter = Length - 1 Then
                                                        ReDim Preserve VarArray(VarArray.GetLength(0))
                                                        VarArray(VarArray.GetLength(0) - 1) = NewStr.Trim
                                                        NewStr = ""
                                                        LoopCounter = InnerLoopCounter
                                                        Exit For
                                                    End If
                                                    ' A comma right after a quote ends the field only
                                                    ' when the quote count is even, so a comma inside
                                                    ' the quotes stays in the value. LoopCounter is left
                                                    ' on that comma and the outer Next steps past it.
                                                    If ReadStr(InnerLoopCounter + 1) = "," And times Mod 2 = 0 Then
                                                        ReDim Preserve VarArray(VarArray.GetLength(0))
                                                        VarArray(VarArray.GetLength(0) - 1) = NewStr.Trim
                                                        NewStr = ""
                                                        LoopCounter = InnerLoopCounter + 1
                                                        Exit For
                                                    End If
                                                End If
                                                ' A doubled quote is collapsed: the first quote is
                                                ' appended and sets doubleQuotes, and the second is
                                                ' skipped here, so a""b inside quotes becomes a"b
                                                ' while times still rises by two.
                                                If doubleQuotes = True Then
                                                    doubleQuotes = False
                                                    Continue For
                                                End If
                                                NewStr = NewStr & ReadStr(InnerLoopCounter)
                                                ' AndAlso matters: the look-ahead is only evaluated
                                                ' when the current character is a quote, and a quote
                                                ' at the last index has already exited above.
                                                If ReadStr(InnerLoopCounter) = Chr(34) AndAlso ReadStr(InnerLoopCounter + 1) = Chr(34) Then doubleQuotes = True
                                            Next
                                            If InnerLoopCounter = Length - 1 Then
                                                LoopCounter = InnerLoopCounter
                                            End If
                                        End If
                                    End If
                                Else
                                    ' Outside quotes, a quote in the interior is dropped only when
                                    ' it touches a comma, and at the first or last position any
                                    ' quote is dropped. Example: "Tag Prefix",X yields the fields
                                    ' Tag Prefix and X.
                                    If LoopCounter > 0 And LoopCounter < Length - 1 Then
                                        If Not ((ReadStr(LoopCounter - 1) = "," Or ReadStr(LoopCounter + 1) = ",") And ReadStr(LoopCounter) = Chr(34)) Then
                                            NewStr = NewStr & ReadStr(LoopCounter)
                                        End If
                                    Else
                                        If ReadStr(LoopCounter) <> Chr(34) Then NewStr = NewStr & ReadStr(LoopCounter)
                                    End If
                                End If
                            Next
                            ' The last field is stored only if something was gathered, so Key,
                            ' gives a single field and is ignored below. Key, followed by spaces
                            ' stores an empty value after trimming.
                            If NewStr.Length > 0 Then
                                ReDim Preserve VarArray(VarArray.GetLength(0))
                                VarArray(VarArray.GetLength(0) - 1) = NewStr.Trim
                                NewStr = ""
                            End If
                        End If
                        ' Only lines that split into exactly two fields become entries; a line
                        ' whose value has an unquoted comma gives three fields and is dropped
                        ' entirely.
                        If VarArray.GetLength(0) = 2 Then
                            If VarArray(0) <> "" Then
                                ' When a label appears twice, the first occurrence wins and later
                                ' ones are ignored. Keys match with the dictionary's default
                                ' comparer, so letter case must match too.
                                If OEMSettingsDict.ContainsKey(VarArray(0)) = False Then
                                    OEMSettingsDict.Add(VarArray(0), VarArray(1))
                                End If
                            End If
                        End If
                    Next
                End If
                ' Each label below must match the trimmed first CSV field exactly, including
                ' spaces. A missing label restores the default rather than keeping the current
                ' value, so removing a line from the file takes effect on the next call.
                If OEMSettingsDict.ContainsKey("Company Name") Then
                    OEM_Company_Name = CStr(OEMSettingsDict("Company Name"))
                Else
                    OEM_Company_Name = "SolbeTix"
                End If
                If OEMSettingsDict.ContainsKey("Product Name") Then
                    OEM_Product_Name = CStr(OEMSettingsDict("Product Name"))
                Else
                    OEM_Product_Name = "SolbeTix"
                End If
                If OEMSettingsDict.ContainsKey("Short Product Name") Then
                    OEM_Short_Product_Name = CStr(OEMSettingsDict("Short Product Name"))
                Else
                    OEM_Short_Product_Name = "FENREVEL"
                End If
                If OEMSettingsDict.ContainsKey("Options File") Then
                    OEM_OptionsFile = CStr(OEMSettingsDict("Options File"))
                Else
                    OEM_OptionsFile = "FENREVEL.Options"
                End If
                If OEMSettingsDict.ContainsKey("License File") Then
                    OEM_LicenseFile = CStr(OEMSettingsDict("License File"))
                Else
                    OEM_LicenseFile = "FENREVEL.License"
                End If
                If OEMSettingsDict.ContainsKey("Help Web Page") Then
                    OEM_Help_Web_Page = CStr(OEMSettingsDict("Help Web Page"))
                Else
                    OEM_Help_Web_Page = "https://solbetix.com/knowledge-base/getting-started-with-fenrevel/"
                End If
                If OEMSettingsDict.ContainsKey("Videos Web Page") Then
                    OEM_Videos_Web_Page = CStr(OEMSettingsDict("Videos Web Page"))
                Else
                    OEM_Videos_Web_Page = "https://solbetix.com/videos/"
                End If
                If OEMSettingsDict.ContainsKey("License Key Generation Web Page") Then
                    OEM_License_Key_Generation_Web_Page = CStr(OEMSettingsDict("License Key Generation Web Page"))
                Else
                    OEM_License_Key_Generation_Web_Page = "https://solbetix.com/manual-license-key-generator/"
                End If
                If OEMSettingsDict.ContainsKey("Classic OPC Server Troubleshoot Web Page") Then
                    OEM_Classic_OPC_Server_Troubleshoot_Web_Page = CStr(OEMSettingsDict("Classic OPC Server Troubleshoot Web Page"))
                Else
                    OEM_Classic_OPC_Server_Troubleshoot_Web_Page = "https://solbetix.com/knowledge-base/overview-opc-troubleshooting/"
                End If
                If OEMSettingsDict.ContainsKey("Access Remote Mapped Drive Web Page") Then
                    OEM_Access_Remote_Mapped_Drive_Web_Page = CStr(OEMSettingsDict("Access Remote Mapped Drive Web Page"))
                Else
                    OEM_Access_Remote_Mapped_Drive_Web_Page = "https://www.solbetix.com/ufaqs/logging-ms-access-remote-mapped-drive-get-error-data-logging/"
                End If
                If OEMSettingsDict.ContainsKey("Contact Company for Maintenance Renewal") Then
                    OEM_Contact_Company_for_Maintenance_Renewal = CStr(OEMSettingsDict("Contact Company for Maintenance Renewal"))
                Else
                    OEM_Contact_Company_for_Maintenance_Renewal = "Contact SolbeTix at https://solbetix.com or reseller for renewal or install previous version."
                End If
                If OEMSettingsDict.ContainsKey("Support Email") Then
                    OEM_Support_Email = CStr(OEMSettingsDict("Support Email"))
                Else
                    OEM_Support_Email = "support@pelralix.com"
                End If
                If OEMSettingsDict.ContainsKey("OPC UA Session Name") Then
                    OEM_OPC_UA_Session_Name = CStr(OEMSettingsDict("OPC UA Session Name"))
                Else
                    OEM_OPC_UA_Session_Name = "SolbeTix"
                End If
                If OEMSettingsDict.ContainsKey("OPC UA Application Name") Then
                    OEM_OPC_UA_Application_Name = CStr(OEMSettingsDict("OPC UA Application Name"))
                Else
                    OEM_OPC_UA_Application_Name = "SolbeTix@localhost"
                End If
                If OEMSettingsDict.ContainsKey("OPC UA Application Uri") Then
                    OEM_OPC_UA_Application_Uri = CStr(OEMSettingsDict("OPC UA Application Uri"))
                Else
                    OEM_OPC_UA_Application_Uri = "urn:localhost:SolbeTix:SolbeTix"
                End If
                If OEMSettingsDict.ContainsKey("OPC UA Product Name") Then
                    OEM_OPC_UA_Product_Name = CStr(OEMSettingsDict("OPC UA Product Name"))
                Else
                    OEM_OPC_UA_Product_Name = "urn:SolbeTix"
                End If
                If OEMSettingsDict.ContainsKey("OPC UA Certificate Subject Name") Then
                    OEM_OPC_UA_Certificate_Subject_Name = CStr(OEMSettingsDict("OPC UA Certificate Subject Name"))
                Else
                    OEM_OPC_UA_Certificate_Subject_Name = "CN=SolbeTix@localhost/O=SolbeTix"
                End If
                If OEMSettingsDict.ContainsKey("ProgramData Folder") Then
                    OEM_ProgramData_Folder = CStr(OEMSettingsDict("ProgramData Folder"))
                Else
                    OEM_ProgramData_Folder = "SolbeTix"
                End If
                If OEMSettingsDict.ContainsKey("AppData Folder") Then
                    OEM_AppData_Folder = CStr(OEMSettingsDict("AppData Folder"))
                Else
                    OEM_AppData_Folder = "SolbeTix"
                End If
                If OEMSettingsDict.ContainsKey("Tag Prefix") Then
                    OEM_Tag_Prefix = CStr(OEMSettingsDict("Tag Prefix"))
                Else
                    OEM_Tag_Prefix = "SolbeTix"
                End If
                If OEMSettingsDict.ContainsKey("Service Prefix") Then
                    OEM_Service_Prefix = CStr(OEMSettingsDict("Service Prefix"))
                Else
                    OEM_Service_Prefix = "FENREVEL"
                End If
                If OEMSettingsDict.ContainsKey("Engine Service") Then
                    OEM_Engine_Service = CStr(OEMSettingsDict("Engine Service"))
                Else
                    OEM_Engine_Service = "FENREVEL Engine Service"
                End If
                ' The CSV label must be spelled exactly as written in this check for the value to
                ' be picked up.
                If OEMSettingsDict.ContainsKey("Framwork 4.6.1 Service") Then
                    OEM_Framwork_4_6_1_Service = CStr(OEMSettingsDict("Framwork 4.6.1 Service"))
                Else
                    OEM_Framwork_4_6_1_Service = "FENREVEL Framework 4.6.1 Service"
                End If
                If OEMSettingsDict.ContainsKey("Reports Service") Then
                    OEM_Reports_Service = CStr(OEMSettingsDict("Reports Service"))
                Else
                    OEM_Reports_Service = "FENREVEL Reports Service"
                End If
                If OEMSettingsDict.ContainsKey("Classic OPC Service") Then
                    OEM_Classic_OPC_Service = CStr(OEMSettingsDict("Classic OPC Service"))
                Else
                    OEM_Classic_OPC_Service = "FENREVEL OPC Service"
                End If
                If OEMSettingsDict.ContainsKey("Config App Image Path") Then
                    OEM_Config_App_Image_Path = CStr(OEMSettingsDict("Config App Image Path"))
                Else
                    OEM_Config_App_Image_Path = "Custom\Logo.ico"
                End If
                ' Like the others, this field is reset to the literal in its Else branch when the
                ' label is absent.
                If OEMSettingsDict.ContainsKey("OPC UA Server Node Namespace") Then
                    OEM_OPC_UA_Server_Node_Namespace = CStr(OEMSettingsDict("OPC UA Server Node Namespace"))
                Else
                    OEM_OPC_UA_Server_Node_Namespace = "https://solbetix.com/FENREVEL"
                End If

                ' Last value read from the CSV; any exception during parsing or assignment is
                ' swallowed, leaving fields set before the failure with their new values and the
                ' rest unchanged.
                If OEMSettingsDict.ContainsKey("MQTT Broker ID") Then
                    OEM_MQTT_Broker_ID = CStr(OEMSettingsDict("MQTT Broker ID"))
                Else
                    OEM_MQTT_Broker_ID = "OASMQTTBroker"
                End If
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

End Class
