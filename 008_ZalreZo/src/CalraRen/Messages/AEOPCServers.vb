Imports Newtonsoft.Json
Namespace CalraRen.Messages
    ''' <summary> Remote SCADA hosting settings of a server node. </summary>
    Public Class LDC
        <JsonProperty(PropertyName:="name", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public name As String
        ''' <summary> OPC Server to Enable Hosting. </summary>
        <JsonProperty(PropertyName:="Server_Node_Name", Required:=Required.Always, NullValueHandling:=NullValueHandling.Ignore)>
        Public Server As Object
        ''' <summary> Remote SCADA Hosting Name. </summary>
        <JsonProperty(PropertyName:="Remote_SCADA_Hosting_Name", Required:=Required.Always, NullValueHandling:=NullValueHandling.Ignore)>
        Public HostingName As Object
        ''' <summary> Enable SCADA Hosting. </summary>
        <JsonProperty(PropertyName:="Enable_Hosting", Required:=Required.Always, NullValueHandling:=NullValueHandling.Ignore)>
        Public EnableHosting As Object
        <JsonProperty(PropertyName:="Connected", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public Connected As Object

        ''' <summary>
        ''' Returns a two-element array: element 0 is a String() of setting names and element 1 is
        ''' an Object() of their values. Each name is added together with its value, so the two
        ''' arrays stay index-aligned. Names are member names, not the JSON property names.
        ''' </summary>
        Friend Function GetNamesAndValues() As Object()
            Dim names As New List(Of String)
            Dim values As New List(Of Object)

            ' The "name" entry is always present and always first. It is built from Server and
            ' HostingName, not taken from the name field. For example, Server "Node1" and
            ' HostingName "Host1" give "Server: Node1 Hosting Name: Host1". A member that is
            ' Nothing joins as an empty string.
            names.Add("name")
            values.Add("Server: " & CStr(Server) & " Hosting Name: " & CStr(HostingName))

            ' Server, HostingName and EnableHosting are Required.Always, so a deserialized
            ' instance has all three present and non-null. These checks only drop them on
            ' instances built in code.
            If Server IsNot Nothing Then
                names.Add("Server")
                values.Add(Server)
            End If

            If HostingName IsNot Nothing Then
                names.Add("HostingName")
                values.Add(HostingName)
            End If

            If EnableHosting IsNot Nothing Then
                names.Add("EnableHosting")
                values.Add(EnableHosting)
            End If

            Return {names.ToArray, values.ToArray}
        End Function

    End Class
    ''' <summary> OPC Servers and their settings for the Alarm Events plugin. </summary>
  Public Class AEOPCServers
    ''' <summary> Classic OPC settings. </summary>
    <JsonProperty(PropertyName:="name", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public OPCClassicServer As Object
    ''' <summary> OPC Classic Server to monitor for alarms/events. </summary>
    <JsonProperty(PropertyName:="Classic_OPC", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public ClassicOPC As Object
    ''' <summary> OPC UA Server URL. </summary>
    <JsonProperty(PropertyName:="OPC_UA_Server_URL", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public OPCUAServerURL As Object
    ''' <summary> OPC UA Server End Point </summary>
    <JsonProperty(PropertyName:="OPC_UA_EndPoint", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public OPCUAEndPoint As Object
    ''' <summary> OPC UA Authentication Type </summary>
    <JsonProperty(PropertyName:="OPCUA_Authentication_Type", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public OPCUAAuthenticationType As Object
    ''' <summary> OPC UA Username </summary>
    <JsonProperty(PropertyName:="OPCUA_Username", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public OPCUAUsername As Object
    ''' <summary> OPC UA Password </summary>
    <JsonProperty(PropertyName:="OPCUA_Password", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public OPCUAPassword As Object
    ''' <summary> OPC UA PFX Certificate File Path </summary>
    <JsonProperty(PropertyName:="OPCUA_PFX_Certificate_File_Path", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public OPCUAPFXCertificateFilePath As Object
    ''' <summary> OPC UA PFX Certificate Password </summary>
    <JsonProperty(PropertyName:="OPCUA_PFX_Certificate_Password", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public OPCUAPFXCertificatePassword As Object
    ''' <summary> OPC UA Use Security </summary>
    <JsonProperty(PropertyName:="OPC_UA_Use_Security", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public OPCUAUseSecurity As Object
    ''' <summary> OPC UA Domain Name Security Override </summary>
    <JsonProperty(PropertyName:="OPC_UA_Domain_Name_Security_Override", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public OPCUADomainNameSecurityOverride As Object
    ''' <summary> OPC UA Allow Invalid Certificate </summary>
    <JsonProperty(PropertyName:="OPC_UA_Allow_Invalid_Certificate", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public AllowInvalidCertificate As Object
    ''' <summary> Type of Identifier string.</summary>
    <JsonProperty(PropertyName:="Id_Type", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public IdType As Object
    ''' <summary> Item Identifier of the EventNotifier to start listening for events. The Id and Namespace together identify a node to start listening for events.</summary>
    <JsonProperty(PropertyName:="Node_Id", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public NodeId As Object
    ''' <summary> Namespace for the Item Identifier of the EventNotifier to start listening for events. The Id and Namespace together identify a node to start listening for events.</summary>
    <JsonProperty(PropertyName:="Namespace_Index", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public NamespaceIndex As Object

    ''' <summary> Select the Alarm Group Source (Attribute or Static) The Static Name is used if the selected Attribute ar property does not supply the Group Name. </summary>
    <JsonProperty(PropertyName:="Alarm_Group_Source", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public AlarmGroupSource As Object
    ''' <summary> Define the static alarm group name to use if the attribute version is not supplying events.
    '''   Example might be OPC_Events </summary>
    <JsonProperty(PropertyName:="Alarm_Group_Static_Name", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public AlarmGroupStaticName As Object
    ''' <summary> Alarm Type according to the driver. </summary>
    <JsonProperty(PropertyName:="Alarm_Type", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public AlarmType As Object
    ''' <summary> Include the source name in the Alarm Text. </summary>
    <JsonProperty(PropertyName:="Include_Source_Name_In_Alarm_Text", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public IncludeSourceNameInAlarmText As Object
    ''' <summary> Include the condition name in the Alarm Text. </summary>
    <JsonProperty(PropertyName:="Include_Condition_Name_In_Alarm_Text", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public IncludeConditionNameInAlarmText As Object
    ''' <summary> Include the message in the Alarm Text. </summary>
    <JsonProperty(PropertyName:="Include_Message_In_Alarm_Text", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public IncludeMessageInAlarmText As Object
    ''' <summary> Include the current state in the Alarm Text. </summary>
    <JsonProperty(PropertyName:="Include_Current_State_In_Alarm_Text", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public IncludeCurrentStateInAlarmText As Object
    ''' <summary> Include the source name in the Alarm Document. </summary>
    <JsonProperty(PropertyName:="Include_Source_Name_In_Document", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public IncludeSourceNameInDocument As Object
    ''' <summary> Include the condition name in the Alarm Document. </summary>
    <JsonProperty(PropertyName:="Include_Condition_Name_In_Document", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public IncludeConditionNameInDocument As Object
    ''' <summary> Determines when to access Conditions in the event notifier.
    '''   Subscribe at Startup will start  monitoring the EventNotifier for Events at startup.
    '''   Subscribe After Acknowledge will only start to monitor the EventNotifier after an acknowledge command is sent form an alarm summary or attribute. </summary>
    <JsonProperty(PropertyName:="Condition_Refresh", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public ConditionRefresh As Object
    ''' <summary> Selects alarm document paths that will populate online alarm values.  When the OPC server is not simply monitoring events and a client attributes are specified here,
    '''   the driver will provide the latest online values for the selected attributes to the alarm application. This will assist the alarm application in reporting conditions that are
    '''   not simply triggered by particular events. </summary>
    <JsonProperty(PropertyName:="Attributes_For_Comment", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public AttributesToLog() As String

    ''' <summary> Include Blank Condition Names and Sub Condition Names in AlarmID. </summary>
    <JsonProperty(PropertyName:="Include_Blank_Conditions_And_SubConditions_In_AlarmID", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public ClassicIncludeBlankConditions As Object

    <JsonProperty(PropertyName:="OPC_UA_Include_Events", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public OPCUAIncludeEvents As Object
    ''' <summary>
    ''' Returns a two-element array: a String() of member names and an Object() of values at
    ''' matching indexes. Every member here is optional, so only members that are not Nothing are
    ''' listed, in the order of the checks below. NullValueHandling.Ignore leaves a JSON null unset,
    ''' so an explicit null gives the same result as an omitted key. Values are added exactly as
    ''' stored, with no conversion or validation.
    ''' </summary>
    Friend Function GetNamesAndValues() As Object()
      Dim names As New List(Of String)
      Dim values As New List(Of Object)

      ' The JSON key "name" fills OPCClassicServer, so it is listed as "OPCClassicServer", not
      ' "name".
      If OPCClassicServer IsNot Nothing Then
        names.Add("OPCClassicServer")
        values.Add(OPCClassicServer)
      End If

      ' ClassicOPC comes from "Classic_OPC" and is checked separately from OPCClassicServer.
      ' Either, both or neither may be listed.
      If ClassicOPC IsNot Nothing Then
        names.Add("ClassicOPC")
        values.Add(ClassicOPC)
      End If

      If OPCUAServerURL IsNot Nothing Then
        names.Add("OPCUAServerURL")
        values.Add(OPCUAServerURL)
      End If

      If OPCUAEndPoint IsNot Nothing Then
        names.Add("OPCUAEndPoint")
        values.Add(OPCUAEndPoint)
      End If

      ' The authentication type, credential and certificate members are each listed on their own.
      ' No combination is required here, for example a username together with a password.
      If OPCUAAuthenticationType IsNot Nothing Then
        names.Add("OPCUAAuthenticationType")
        values.Add(OPCUAAuthenticationType)
      End If
      If OPCUAUsername IsNot Nothing Then
        names.Add("OPCUAUsername")
        values.Add(OPCUAUsername)
      End If
      If OPCUAPassword IsNot Nothing Then
        names.Add("OPCUAPassword")
        values.Add(OPCUAPassword)
      End If
      If OPCUAPFXCertificateFilePath IsNot Nothing Then
        names.Add("OPCUAPFXCertificateFilePath")
        values.Add(OPCUAPFXCertificateFilePath)
      End If
      If OPCUAPFXCertificatePassword IsNot Nothing Then
        names.Add("OPCUAPFXCertificatePassword")
        values.Add(OPCUAPFXCertificatePassword)
      End If
      If OPCUAUseSecurity IsNot Nothing Then
        names.Add("OPCUAUseSecurity")
        values.Add(OPCUAUseSecurity)
      End If
      If OPCUADomainNameSecurityOverride IsNot Nothing Then
        names.Add("OPCUADomainNameSecurityOverride")
        values.Add(OPCUADomainNameSecurityOverride)
      End If
      If AllowInvalidCertificate IsNot Nothing Then
        names.Add("AllowInvalidCertificate")
        values.Add(AllowInvalidCertificate)
      End If
      ' IdType, NodeId and NamespaceIndex are listed independently. NodeId and NamespaceIndex
      ' together identify the event notifier node, but nothing here requires them to arrive
      ' together.
      If IdType IsNot Nothing Then
        names.Add("IdType")
        values.Add(IdType)
      End If

      If NodeId IsNot Nothing Then
        names.Add("NodeId")
        values.Add(NodeId)
      End If

      If NamespaceIndex IsNot Nothing Then
        names.Add("NamespaceIndex")
        values.Add(NamespaceIndex)
      End If

      ' AlarmGroupStaticName is listed whether or not AlarmGroupSource is supplied. No dependency
      ' between the two is enforced here.
      If AlarmGroupSource IsNot Nothing Then
        names.Add("AlarmGroupSource")
        values.Add(AlarmGroupSource)
      End If

      If AlarmGroupStaticName IsNot Nothing Then
        names.Add("AlarmGroupStaticName")
        values.Add(AlarmGroupStaticName)
      End If

      If AlarmType IsNot Nothing Then
        names.Add("AlarmType")
        values.Add(AlarmType)
      End If

      If IncludeSourceNameInAlarmText IsNot Nothing Then
        names.Add("IncludeSourceNameInAlarmText")
        values.Add(IncludeSourceNameInAlarmText)
      End If

      If IncludeConditionNameInAlarmText IsNot Nothing Then
        names.Add("IncludeConditionNameInAlarmText")
        values.Add(IncludeConditionNameInAlarmText)
      End If

      If IncludeMessageInAlarmText IsNot Nothing Then
        names.Add("IncludeMessageInAlarmText")
        values.Add(IncludeMessageInAlarmText)
      End If

      If IncludeCurrentStateInAlarmText IsNot Nothing Then
        names.Add("IncludeCurrentStateInAlarmText")
        values.Add(IncludeCurrentStateInAlarmText)
      End If

      If IncludeSourceNameInDocument IsNot Nothing Then
        names.Add("IncludeSourceNameInDocument")
        values.Add(IncludeSourceNameInDocument)
      End If

      If IncludeConditionNameInDocument IsNot Nothing Then
        names.Add("IncludeConditionNameInDocument")
        values.Add(IncludeConditionNameInDocument)
      End If


      If ConditionRefresh IsNot Nothing Then
        names.Add("ConditionRefresh")
        values.Add(ConditionRefresh)
      End If

      ' The whole String() is added as a single value. An empty JSON array still deserializes to
      ' an array that is not Nothing, so it is listed with zero elements.
      If AttributesToLog IsNot Nothing Then
        names.Add("AttributesToLog")
        values.Add(AttributesToLog)
      End If
      If ClassicIncludeBlankConditions IsNot Nothing Then
        names.Add("ClassicIncludeBlankConditions")
        values.Add(ClassicIncludeBlankConditions)
      End If

      If OPCUAIncludeEvents IsNot Nothing Then
        names.Add("OPCUAIncludeEvents")
        values.Add(OPCUAIncludeEvents)
      End If

      Return {names.ToArray, values.ToArray}
    End Function

  End Class
End Namespace
