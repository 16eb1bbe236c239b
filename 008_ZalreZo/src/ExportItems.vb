''' <summary>
''' Holds a flat set of independent on/off switches, one Boolean field per named item, and nothing
''' else. There are no methods, properties or constructors, so a new instance starts with every
''' switch off, and code elsewhere in the same assembly turns individual switches on by assigning
''' the fields directly. Because the class is a reference type, every variable pointing at the same
''' instance sees the same switches, and a change made through one is visible through all. The class
''' applies no rules between switches, so related ones can be set in any combination.
''' </summary>
Public Class ExportItems

    ''' <summary>
    ''' Every field here uses an explicit False initializer, which matches the default for Boolean.
    ''' Code that needs a different starting state must assign it after construction, since nothing
    ''' in the class does so.
    ''' </summary>
    Friend Data_Type As Boolean = False

    ''' <summary>
    ''' Value and Quality are separate switches; turning one on leaves the other unchanged, so each
    ''' must be set on its own.
    ''' </summary>
    Friend Value As Boolean = False

    Friend Quality As Boolean = False

    ''' <summary>
    ''' The three bitmask switches are independent: BitmaskCompress or Bitmask can be True while
    ''' EnableBitmask stays False, because the class checks nothing when a field is assigned.
    ''' </summary>
    Friend EnableBitmask As Boolean = False

    Friend BitmaskCompress As Boolean = False

    Friend Bitmask As Boolean = False

    Friend Gain As Boolean = False

    Friend Offset As Boolean = False

    Friend High_Range As Boolean = False

    Friend Low_Range As Boolean = False

    Friend Limit_Writes As Boolean = False

    Friend Out_Of_Range As Boolean = False

    ''' <summary>
    ''' Read_Only_Value and Write_Only_Value may both be True at once; no field guards against that
    ''' combination.
    ''' </summary>
    Friend Read_Only_Value As Boolean = False

    Friend Write_Only_Value As Boolean = False

    Friend Source As Boolean = False

    Friend ParameterSourceSystem As Boolean = False

    Friend SystemDrive As Boolean = False

    Friend SNMPOid As Boolean = False

    Friend SNMPWriteType As Boolean = False

    ''' <summary>
    ''' The oBIX group, like every other prefixed group below, is only a naming convention. The
    ''' class has no grouping structure, so code that wants to turn a whole group on must assign
    ''' each field in it by name.
    ''' </summary>
    Friend oBIX_Href As Boolean = False

    Friend oBIX_Field As Boolean = False

    Friend oBIX_ValueChild As Boolean = False

    Friend oBIX_WriteMethod As Boolean = False

    Friend oBIX_WriteOperation As Boolean = False

    Friend oBIX_OverrideDuration As Boolean = False

    Friend Simulation_Rate As Boolean = False

    Friend Simulation_Type As Boolean = False

    Friend OPC_Item As Boolean = False

    Friend Tag_Client_Item As Boolean = False

    Friend UDP_Client_Item As Boolean = False

    ''' <summary>
    ''' The bad-quality switches and Tag_For_Source_On_Bad_Quality are plain fields with no link
    ''' between them. For example, setting Default_Value_On_Bad_Quality to True leaves
    ''' Default_Value_Type_On_Bad_Quality False unless it is set too.
    ''' </summary>
    Friend Source_Values_On_Bad_Quality As Boolean = False

    Friend Override_OPC_Quality_On_Bad_Quality As Boolean = False

    Friend Default_Value_Type_On_Bad_Quality As Boolean = False

    Friend Default_Value_On_Bad_Quality As Boolean = False

    Friend Tag_For_Source_On_Bad_Quality As Boolean = False

    Friend Is_Trend_Point As Boolean = False

    Friend Time_Stamp_Offset_Hours As Boolean = False

    Friend Desc As Boolean = False

    Friend Set_Alarm_Text As Boolean = False

    Friend Set_Alarm_Text_Tag As Boolean = False

    Friend Set_Alarm_Text_Calculation As Boolean = False

    Friend Text_Append_True As Boolean = False

    Friend Text_Append_False As Boolean = False

    Friend Units As Boolean = False

    Friend Document As Boolean = False

    ''' <summary>
    ''' Friend access limits reading and writing these fields to code in the same assembly; outside
    ''' it the class exposes no readable switches at all.
    ''' </summary>
    Friend TagID As Boolean = False

    Friend OPC_Update_Rate As Boolean = False

    Friend OPC_Access_Path As Boolean = False

    Friend OPC_Enumerated As Boolean = False

    Friend OPC_Enumerated_Values As Boolean = False

    Friend Use_Enumerated_Index As Boolean = False

    Friend Enumerated_Index As Boolean = False

    Friend Keep_OPC_Item_On_Scan As Boolean = False

    Friend Enable_Device_Read As Boolean = False

    Friend Device_Read_Tag As Boolean = False

    Friend OPC_Enable_Comm As Boolean = False

    Friend OPC_Enable_Comm_Tag As Boolean = False

    Friend Driver_Interface As Boolean = False

    Friend Driver_Interface_Polling_Rate As Boolean = False

    Friend Driver_Interface_Keep_Item_On_Scan As Boolean = False

    Friend Driver_Interface_Enable_Device_Read As Boolean = False

    Friend Driver_Interface_Device_Read_Tag As Boolean = False

    Friend Driver_Interface_Enable_Comm As Boolean = False

    Friend Driver_Interface_Enable_Comm_Tag As Boolean = False

    Friend Quality_Stats_Reset_By_Tag As Boolean = False

    Friend Quality_Stats_Reset_Tag As Boolean = False

    Friend UDI As Boolean = False

    ''' <summary>
    ''' MTConnect_Data_Type is a different field from Data_Type, Modbus_Data_Type,
    ''' AB_Logix_Data_Type and Siemens_Data_Type, so setting one of these type switches has no
    ''' effect on the others.
    ''' </summary>
    Friend MTConnect_Data_Type As Boolean = False

    Friend MTConnect_Id As Boolean = False

    Friend MTConnect_Name As Boolean = False

    Friend MTConnect_Type As Boolean = False

    Friend MTConnect_Sub_Type As Boolean = False

    Friend MTConnect_Category As Boolean = False

    Friend MTConnect_Statistic As Boolean = False

    Friend MTConnect_Representation As Boolean = False

    Friend MTConnect_Native_Units As Boolean = False

    Friend MTConnect_Units As Boolean = False

    Friend MTConnect_Native_Scale As Boolean = False

    Friend MTConnect_Significant_Digits As Boolean = False

    Friend MTConnect_Sample_Rate As Boolean = False

    Friend MTConnect_Coordinate_System As Boolean = False

    ''' <summary>
    ''' These are plain fields rather than properties, so an assignment runs no code and raises no
    ''' change notification. Any caller that needs to know about a change must track it itself.
    ''' </summary>
    Friend BACnet_DeviceInstance As Boolean = False

    Friend BACnet_ObjectType As Boolean = False

    Friend BACnet_ObjectInstance As Boolean = False

    Friend BACnet_Property As Boolean = False

    Friend BACnet_PropertyNumber As Boolean = False

    Friend BACnet_ArrayIndex As Boolean = False

    Friend BACnet_WritePriority As Boolean = False

    Friend BACnet_UseCOV As Boolean = False

    Friend BACnet_ReleaseAfter As Boolean = False

    ''' <summary>
    ''' Each pair such as UseTagValueForTableName and TagForTableName is two separate switches;
    ''' turning on the Use switch does not turn on the matching Tag switch.
    ''' </summary>
    Friend TableName As Boolean = False

    Friend UseTagValueForTableName As Boolean = False

    Friend TagForTableName As Boolean = False

    Friend FieldName As Boolean = False

    Friend FieldDataType As Boolean = False

    Friend WhereString As Boolean = False

    Friend UseTagValueForWhereString As Boolean = False

    Friend TagForWhereString As Boolean = False

    Friend OrderByString As Boolean = False

    Friend UseTagValueForOrderByString As Boolean = False

    Friend TagForOrderByString As Boolean = False

    Friend Modbus_Memory_Type As Boolean = False

    Friend Modbus_Device_Address As Boolean = False

    Friend Modbus_Data_Type As Boolean = False

    Friend Modbus_Address As Boolean = False

    Friend Modbus_Bit_Position As Boolean = False

    Friend Modbus_Number_Of_Words_For_String As Boolean = False

    Friend Modbus_Max_Words_Per_Packet As Boolean = False

    Friend Modbus_Max_Bits_Per_Packet As Boolean = False

    Friend Modbus_Little_Endian As Boolean = False

    Friend Modbus_Word_Swap As Boolean = False

    Friend Modbus_Byte_Swap As Boolean = False

    Friend Modbus_Zero_Based_Addressing As Boolean = False

    Friend CANBus_Block_Number As Boolean = False

    Friend CANBus_Index As Boolean = False

    Friend CANBus_Block_Type As Boolean = False

    Friend AB_Logix_Data_Type As Boolean = False

    Friend AB_Address As Boolean = False

    Friend Siemens_Address As Boolean = False

    Friend Siemens_Data_Type As Boolean = False

    Friend Siemens_String_Length As Boolean = False

    Friend Array_Length As Boolean = False

    Friend Kafka_Topic As Boolean = False

    ''' <summary>
    ''' Client and host SpB switches are distinct fields with matching suffixes; setting
    ''' SpB_Client_Group_ID leaves SpB_Host_Group_ID False.
    ''' </summary>
    Friend SpB_Client_Group_ID As Boolean = False

    Friend SpB_Client_Edge_Node_ID As Boolean = False

    Friend SpB_Client_Device_ID As Boolean = False

    Friend SpB_Client_Metric_Name As Boolean = False

    Friend SpB_Host_Group_ID As Boolean = False

    Friend SpB_Host_Edge_Node_ID As Boolean = False

    Friend SpB_Host_Device_ID As Boolean = False

    Friend SpB_Host_Metric_Name As Boolean = False

    Friend MQTT_Topic As Boolean = False

    Friend MQTT_QoS As Boolean = False

    Friend MQTT_Topic_Timeout As Boolean = False

    Friend MQTT_Include_TimeStamp As Boolean = False

    Friend MQTT_Include_Quality As Boolean = False

    Friend AWS_IoT_Gateway_Topic As Boolean = False

    Friend AWS_IoT_Gateway_Topic_Timeout As Boolean = False

    Friend AWS_IoT_Gateway_Include_TimeStamp As Boolean = False

    Friend AWS_IoT_Gateway_Include_Quality As Boolean = False

    Friend OPCUA_IdType As Boolean = False

    Friend OPCUA_Structure_Conversion As Boolean = False

    Friend OPCUA_NodeID As Boolean = False

    Friend OPCUA_Namespace As Boolean = False

    Friend OPCUA_Register_NodeID As Boolean = False

    Friend OPCUA_Queue_Size As Boolean = False

    Friend OPCUA_Discard_Oldest As Boolean = False

    Friend OPCUA_Sampling_Interval As Boolean = False

    Friend OPCUA_Data_Change_Trigger As Boolean = False

    Friend OPCUA_Deadband_Type As Boolean = False

    Friend OPCUA_Deadband As Boolean = False

    Friend Trim_At_First_Null As Boolean = False

    Friend Reset_Value As Boolean = False

    Friend Reset_Time_Delay As Boolean = False

    ''' <summary>
    ''' The alarm-enable switches below are independent of one another, so Alarm_Enable_Tag can be
    ''' True while Alarm_Enable is False.
    ''' </summary>
    Friend Alarm_Enable As Boolean = False

    Friend Alarm_Enable_With_Tag As Boolean = False

    Friend Alarm_Enable_Tag As Boolean = False

    Friend Alarm_Enable_With_Tag_On_False As Boolean = False

    Friend Latch_Enable As Boolean = False

    Friend Daily_Time_Range_Disable As Boolean = False

    Friend Daily_Time_Range_Disable_Start_Hour As Boolean = False

    Friend Daily_Time_Range_Disable_Start_Minute As Boolean = False

    Friend Daily_Time_Range_Disable_End_Hour As Boolean = False

    Friend Daily_Time_Range_Disable_End_Minute As Boolean = False

    Friend Date_Range_Disable As Boolean = False

    Friend Date_Range_Disable_Start As Boolean = False

    Friend Date_Range_Disable_End As Boolean = False

    Friend ROC_Alarm_Type As Boolean = False

    Friend Log_As_Event As Boolean = False

    Friend Alarm_Priority As Boolean = False

    Friend Alarm_Group As Boolean = False

    Friend Sample_Rate As Boolean = False

    Friend Alarm_Delay_Time As Boolean = False

    Friend Alarm_Deadband As Boolean = False

    Friend Calculation As Boolean = False

    Friend JSONStructure As Boolean = False

    Friend JSONStructureFromTag As Boolean = False

    Friend JSONStructureTag As Boolean = False

    Friend KeysAndTags As Boolean = False

    ''' <summary>
    ''' Target_Enable does not gate the Target fields that follow; each Target switch keeps whatever
    ''' value was last assigned to it, whatever Target_Enable holds.
    ''' </summary>
    Friend Target_Enable As Boolean = False

    Friend Target_Destination_Type As Boolean = False

    Friend Target_Tag As Boolean = False

    Friend Target_Azure_IoT_Driver_Interface As Boolean = False

    Friend Target_MQTT_Driver_Interface As Boolean = False

    Friend Target_MQTT_Topic As Boolean = False

    Friend Target_MQTT_QoS As Boolean = False

    Friend Target_MQTT_Include_TimeStamp As Boolean = False

    Friend Target_MQTT_Include_Quality As Boolean = False

    Friend Target_OPC_Item As Boolean = False

    Friend Target_OPC_Access_Path As Boolean = False

    Friend Target_OPC_Update_Rate As Boolean = False

    Friend Target_Deadband As Boolean = False

    Friend Target_Write_Continuously As Boolean = False

    Friend Target_Write_Continuously_Frequency As Boolean = False

    Friend Enable_Alarm_Ack As Boolean = False

    Friend Alarm_Ack_Groups As Boolean = False

    Friend Time_On_And_Count_Enable As Boolean = False

    Friend Time_On_And_Count_Current_Day_Reset_Hour As Boolean = False

    Friend Time_On_And_Count_Current_Day_Reset_Minute As Boolean = False

    Friend Time_On_Units As Boolean = False

    Friend Time_On_And_Count_Period_1_Minutes As Boolean = False

    Friend Time_On_And_Count_Period_2_Minutes As Boolean = False

    Friend Reset_Time_On_And_Count As Boolean = False

    Friend Reset_Time_On_And_Count_Tag As Boolean = False

    ''' <summary>
    ''' Total_Enable likewise does not gate the Total switches. For example, Total_Reset_Tag can be
    ''' True while Total_Enable and Total_Reset_By_Tag are both False.
    ''' </summary>
    Friend Total_Enable As Boolean = False

    Friend Total_Active As Boolean = False

    Friend Total_Active_By_Tag As Boolean = False

    Friend Total_Active_Tag As Boolean = False

    Friend Total_Sample_Rate As Boolean = False

    Friend Total_Gain As Boolean = False

    Friend Total_Gain_By_Tag As Boolean = False

    Friend Total_Gain_Tag As Boolean = False

    Friend Total_Initial As Boolean = False

    Friend Total_Reset_Daily As Boolean = False

    Friend Total_Reset_Monthly As Boolean = False

    Friend Total_Reset_Hour As Boolean = False

    Friend Total_Reset_Minute As Boolean = False

    Friend Total_Reset_By_Tag As Boolean = False

    ''' <summary>
    ''' Total_Reset_Tag is the last switch. A new switch added after it starts False whether it is
    ''' given a False initializer or left at the Boolean default, and existing callers see it as off
    ''' until they assign it.
    ''' </summary>
    Friend Total_Reset_Tag As Boolean = False

End Class
