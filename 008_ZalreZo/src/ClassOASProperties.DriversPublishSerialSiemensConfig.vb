' Registers the default property definitions for a driver configuration: settings for publishing
' tag data to brokers and Snowflake, serial port settings with a failover copy, and Siemens PLC
' addressing. Each method calls the class's Add helpers with a key, a display label, a
' description, usually a default value, and a condition string beginning "Visible," that combines
' Driver choices and other properties' states, such as Publish_Selected_Tags.IsChecked or
' Publish_Type.Continuous, with &, | and !. Those conditions name keys and enum members as plain
' text, so renaming a key or enum member means updating every condition string that mentions it.
' Several conditions use keys that these methods never add, such as Driver, EnableFailover,
' Schema_Type, OutputFormat and Kafka_EnableSchemaRegistry, so those keys must exist in the same
' property set.
Imports System.IO.Ports
Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports Google.Protobuf.WellKnownTypes
Imports BrateRa.ModbusDriver
Imports ZalreZo.OPCUA
Imports ZalreZo.ClassOASProperties

Partial Public Class ClassOASProperties


    ''' <summary>
    ''' Registers the publish group in display-related order. Most conditions OR Driver.Snowflake
    ''' into the Publish_Selected_Tags test, so for Snowflake these settings show without the
    ''' toggle. The Boolean-as-number, one-topic, topic id and payload fields omit that OR, so they
    ''' need the toggle checked for every driver.
    ''' </summary>
    Private Sub GetDefaultDriversPublishConfig(Version As Integer)
        ' The toggle itself lists only the four broker drivers and not Snowflake, which is why
        ' later conditions add "| Driver.Snowflake" rather than relying on this box being checked.
        AddBool("Publish_Selected_Tags", "Publish Selected Tags", "Publish selected tags from local or remote " & OEMSettings.OEM_Engine_Service, False, "Visible,Driver.Azure_x_IoT | Driver.AWS_x_IoT_x_Gateway | Driver.MQTT | Driver.Kafka")
        ' The Sparkplug B filter properties are added here, after the toggle and before
        ' Publish_Type, so they fall between them in registration order.
        GetDefaultDriversSparkplugBPublishFiltersConfig(Version)
        ' Publish_Type decides which of the next settings appear. Continuous shows
        ' Publish_Interval and Publish_On_Startup. Event_x_Driven shows the trigger tag and
        ' digital trigger type. Specific_x_Time_x_of_x_Day shows Publish_Time_of_Day. For example,
        ' MQTT with the toggle checked and Event Driven selected hides the interval and shows the
        ' trigger fields.
        AddEnum(Of PublishTypes)("Publish_Type", "Publish Type", "Continuous: Publish data at the specified interval. The minimum publish is 100 nanoseconds." & vbCrLf &
                                                                            "Event Driven: Publish data when the Publish Trigger Tag value transitions. The trigger can be a Boolean set to transition from False to True, True to False, or Both. The trigger can also come from an Integer tag that will trigger the logging anytime the value changes and the value is non-zero." & vbCrLf &
                                                                            "Specific Time of Day: Publish occurs at the specified Time Of Day.",
                                                                            PublishTypes.Continuous, "Visible,(Publish_Selected_Tags.IsChecked | Driver.Snowflake) & (Driver.Azure_x_IoT | Driver.AWS_x_IoT_x_Gateway | Driver.MQTT | Driver.Kafka | Driver.Snowflake)")
        ' Uses the AddStr overload that takes an input type instead of a default value, so the
        ' trigger tag starts empty and offers tag autocomplete. Detail is chained onto the
        ' property that AddStr returns.
        AddStr("Publish_Trigger_Tag", "Trigger Tag", "Tag whose change drives an Event Driven publish.", BrateRa.ClassProperty.ePropInputType.ModelOnlyAttributeTagAutoComplete, "Visible,(Publish_Selected_Tags.IsChecked | Driver.Snowflake) & Publish_Type.Event_x_Driven & (Driver.Azure_x_IoT | Driver.AWS_x_IoT_x_Gateway | Driver.MQTT | Driver.Kafka | Driver.Snowflake)").Detail("A Boolean tag can trigger on transition from False to True, True to False, or both. An Integer tag triggers whenever its value changes to a non-zero value.")
        AddEnum(Of EventPublishTypes)("Publish_Digital_Trigger_Type", "Digital Trigger Type", "A Boolean Tag can be defined to trigger with transition from False to True, True to False, or both.  An Integer Tag can also be used to Trigger the logging when its value changes and is not a value of 0.", EventPublishTypes.False_x_to_x_True, "Visible,(Publish_Selected_Tags.IsChecked | Driver.Snowflake) & Publish_Type.Event_x_Driven & (Driver.Azure_x_IoT | Driver.AWS_x_IoT_x_Gateway | Driver.MQTT | Driver.Kafka | Driver.Snowflake)")
        AddTime("Publish_Time_of_Day", "Time of Day", "The time to publish when the Publish Type is set to Specific Time of Day.", "Visible,(Publish_Selected_Tags.IsChecked | Driver.Snowflake) & Publish_Type.Specific_x_Time_x_of_x_Day & (Driver.Azure_x_IoT | Driver.AWS_x_IoT_x_Gateway | Driver.MQTT | Driver.Kafka | Driver.Snowflake)")
        ' Default of 10 applies only when Publish_Type is Continuous. The trailing "Seconds"
        ' argument is the unit shown with the number.
        AddDouble("Publish_Interval", "Publish Interval", "The rate to publish all changed values.", 10, "Visible,(Publish_Selected_Tags.IsChecked | Driver.Snowflake) & Publish_Type.Continuous & (Driver.Azure_x_IoT | Driver.AWS_x_IoT_x_Gateway | Driver.MQTT | Driver.Kafka | Driver.Snowflake)", "Seconds")
        AddBool("Publish_On_Startup", "Publish On Startup", "Will publish values immediately on startup.", True, "Visible,(Publish_Selected_Tags.IsChecked | Driver.Snowflake) & Publish_Type.Continuous & (Driver.Azure_x_IoT | Driver.AWS_x_IoT_x_Gateway | Driver.MQTT | Driver.Kafka | Driver.Snowflake)")
        ' From here on, Azure IoT is gated by Schema_Type.None in many conditions, while AWS,
        ' MQTT, Kafka and Snowflake are not. Choosing an Azure schema type therefore hides these
        ' value-handling options for Azure only.
        AddBool("Publish_Latest_Value_Only", "Publish Latest Value Only", "When enabled only the latest value of each tag is published.  When disabled all value changes are published.", True, "Visible,(Publish_Selected_Tags.IsChecked | Driver.Snowflake) & (Driver.Azure_x_IoT & Schema_Type.None | Driver.AWS_x_IoT_x_Gateway | Driver.MQTT | Driver.Kafka | Driver.Snowflake)")
        ' Snowflake is absent from this condition, and the toggle is required, so Snowflake never
        ' shows this option.
        AddBool("Publish_Boolean_As_Number", "Publish Boolean As Number", "When enabled the value that is published for Booleans will be 1 or 0 instead of true or false.", False, "Visible,Publish_Selected_Tags.IsChecked & (Driver.Azure_x_IoT | Driver.AWS_x_IoT_x_Gateway | Driver.MQTT | Driver.Kafka)")
        ' The choice made here drives the visibility of Override_Value_Hold_Time and
        ' Value_When_Bad below. Default None leaves both hidden.
        AddEnum(Of OverrideValueTypes)("Override_Value_When_Bad_Type", "Override Value When Bad", "Value to send when the data quality of a tag is bad." & vbCrLf &
"None: The bad data quality will be sent in the payload with no delay." & vbCrLf &
"Do Not Send: The tag will not be included in the payload when the data quality is bad." & vbCrLf &
"Set To Value: The value will be forced to the value defined in Value When Bad when the data quality is bad." & vbCrLf &
"Hold Last Value: The last good value will be held for the time specified in Override Value Time." & vbCrLf &
"Hold Then Set: The last good value will be held for the time specified in Override Value Time.  After the hold time expires the value will be forced to the value defined in Value When Bad when the data quality is bad.", OverrideValueTypes.None, "Visible,(Publish_Selected_Tags.IsChecked | Driver.Snowflake) & (Driver.Azure_x_IoT & Schema_Type.None | Driver.AWS_x_IoT_x_Gateway | Driver.MQTT | Driver.Kafka | Driver.Snowflake)")
        ' Worked cases: Hold Then Set shows this 60-second hold time and Value_When_Bad (default
        ' 0). Hold Last Value shows only the hold time. Set To Value shows only Value_When_Bad.
        ' None and Do Not Send show neither.
        AddDouble("Override_Value_Hold_Time", "Override Time", "The time to hold the last good value before publishing a value as bad quality.", 60, "Visible,(Publish_Selected_Tags.IsChecked | Driver.Snowflake) & (Override_Value_When_Bad_Type.Hold_x_Last_x_Value | Override_Value_When_Bad_Type.Hold_x_Then_x_Set) & (Driver.Azure_x_IoT & Schema_Type.None | Driver.AWS_x_IoT_x_Gateway | Driver.MQTT | Driver.Kafka | Driver.Snowflake)", "Seconds")
        AddDouble("Value_When_Bad", "Value When Bad", "The value to set when Override Value When Bad is enabled and the quality is bad.", 0, "Visible,(Publish_Selected_Tags.IsChecked | Driver.Snowflake) & (Override_Value_When_Bad_Type.Set_x_To_x_Value | Override_Value_When_Bad_Type.Hold_x_Then_x_Set) & (Driver.Azure_x_IoT & Schema_Type.None | Driver.AWS_x_IoT_x_Gateway | Driver.MQTT | Driver.Kafka | Driver.Snowflake)", "")
        AddBool("Include_All_Tags_Each_Publish", "Include All Tags Each Publish", "Include all tags selected every time published even if they have not changed since the last publish.", False, "Visible,(Publish_Selected_Tags.IsChecked | Driver.Snowflake) & (Driver.Azure_x_IoT & Schema_Type.None | Driver.AWS_x_IoT_x_Gateway | Driver.MQTT | Driver.Kafka | Driver.Snowflake)")
        ' The "-->" label pairs this checkbox with Include_Tags_Time. That next property has a
        ' blank label and description and appears only while this box is checked.
        AddBool("Include_Tags_For_Period", "Include Tags For Period -->", "Include all tag values in each publish for a specified time period, and then remove from further publishing.", False, "Visible,(Publish_Selected_Tags.IsChecked | Driver.Snowflake) & (Driver.Azure_x_IoT & Schema_Type.None | Driver.AWS_x_IoT_x_Gateway | Driver.MQTT | Driver.Kafka | Driver.Snowflake)")
        ' Period length for Include_Tags_For_Period, defaulting to 1 second.
        AddDouble("Include_Tags_Time", "", "", 1, "Visible,(Publish_Selected_Tags.IsChecked | Driver.Snowflake) & Include_Tags_For_Period.IsChecked & (Driver.Azure_x_IoT & Schema_Type.None | Driver.AWS_x_IoT_x_Gateway | Driver.MQTT | Driver.Kafka | Driver.Snowflake)", "Seconds")
        ' Defaults to True. Many later conditions require it for Azure, AWS and MQTT. The Kafka
        ' branches either ignore it or, for the payload timestamp fields, require it to be off.
        AddBool("Publish_All_Tags_As_One_Topic", "Publish All Tags As One Topic", "When enabled all tag values are sent together as one topic.  When disabled each tag is sent as an individual topic where the id defined for each tag is the topic id.", True, "Visible,Publish_Selected_Tags.IsChecked & (Driver.Azure_x_IoT & Schema_Type.None | Driver.AWS_x_IoT_x_Gateway | Driver.MQTT | Driver.Kafka)")

        ' Visibility splits by driver. Snowflake shows this limit whatever
        ' Publish_All_Tags_As_One_Topic is. Azure (with Schema_Type.None), AWS, MQTT and Kafka
        ' show it only when one-topic publishing is on. Default is 1000.
        AddInt("MaxTagsPerPublish", "Max Tags Per Publish", "The maximum number of tags to include in each transmission.  If the number of tag values to publish exceeds this limit, several transmissions are sent instead of one." & vbCrLf &
"For Kafka, 0 means no limit: all of a pass's values for a topic go in one message." & vbCrLf &
"For Snowflake this caps the rows in a single append request, alongside Max Request Bytes.  Raise it to send fewer, larger requests over an expensive or high latency link; lower it to reduce the size of each one.", 1000, BrateRa.ClassProperty.ePropInputType.NumericBox, "Visible,(Publish_Selected_Tags.IsChecked | Driver.Snowflake) & (Publish_All_Tags_As_One_Topic.IsChecked & (Driver.Azure_x_IoT & Schema_Type.None | Driver.AWS_x_IoT_x_Gateway | Driver.MQTT | Driver.Kafka) | Driver.Snowflake)", "")
        ' Kafka shows the topic id whether or not one-topic publishing is on, while Azure, AWS and
        ' MQTT need it on. Snowflake never shows it. Default "oas_tags".
        AddStr("Publish_Topic_ID", "Publish Topic Id", "The identifier for the topic to publish all tag values to." & vbCrLf &
"For MQTT and Kafka, with Publish All Tags As One Topic on, this can be a topic pattern: with a variable in braces, each tag is published to the topic the pattern gives it, and tags that share a topic share a message.  Text with no variable is one topic, published exactly as written.  Max Tags Per Publish then limits each topic's message." & vbCrLf &
"MQTT: topic levels are separated by '/', such as plant/{groupPathSlash} or oas/{property:Line}/data." & vbCrLf &
"Kafka: a topic may hold only letters, digits, '.', '_' and '-', up to 249 characters, so separate levels with '.' rather than '/', such as oas.{groupPath} or oas.{tagId}.  A tag whose topic breaks that is not published and is logged.  Topics built from {tagId} work whatever the tags are named, when each tag's Id in Tags To Publish uses only those characters.  With a Schema Registry, a pattern needs a Schema Subject Name.", "oas_tags", "Visible,Publish_Selected_Tags.IsChecked & (Publish_All_Tags_As_One_Topic.IsChecked & (Driver.Azure_x_IoT & Schema_Type.None | Driver.AWS_x_IoT_x_Gateway | Driver.MQTT) | Driver.Kafka)")
        ' Only Azure IoT with one-topic publishing and Schema_Type.None shows this option. Default
        ' True.
        AddBool("Publish_Include_Topic_Id", "Include Topic Id", "Include the topic identifier in the payload.", True, "Visible,Publish_Selected_Tags.IsChecked & Publish_All_Tags_As_One_Topic.IsChecked & Driver.Azure_x_IoT & Schema_Type.None")
        ' Uses the four-argument AddStr overload with no default value, so the payload name starts
        ' blank. MQTT shows it only with OutputFormat.Default.
        AddStr("Publish_Payload_Name", "Payload Name", "The optional identifier for the entire payload that is published.  Leave blank to not included this identifier.", "Visible,Publish_Selected_Tags.IsChecked & Publish_All_Tags_As_One_Topic.IsChecked & (Driver.Azure_x_IoT & Schema_Type.None | Driver.AWS_x_IoT_x_Gateway | Driver.MQTT & OutputFormat.Default)")
        ' The payload timestamp settings here and in the next four properties share one condition
        ' tail. It holds either for one-topic publishing on Azure, AWS or
        ' MQTT-with-Default-format, or for Kafka with Default format, one-topic off and no schema
        ' registry. For example, Kafka with one-topic on hides them, and Kafka with one-topic off
        ' and registry off shows them.
        AddBool("Publish_Include_Payload_Timestamp", "Include Payload Timestamp -->", "Include a timestamp for the payload.", False, "Visible,Publish_Selected_Tags.IsChecked & (Publish_All_Tags_As_One_Topic.IsChecked & (Driver.Azure_x_IoT | Driver.AWS_x_IoT_x_Gateway | Driver.MQTT & OutputFormat.Default) | Driver.Kafka & OutputFormat.Default & !Publish_All_Tags_As_One_Topic.IsChecked & !Kafka_EnableSchemaRegistry.IsChecked)")
        ' Only appears once Include Payload Timestamp is checked, adding that timestamp beside
        ' every value.
        AddBool("Publish_Include_Payload_Timestamp_In_Each_Value", "Include In Each Value", "Include the payload timestamp with each value.", False, "Visible,Publish_Selected_Tags.IsChecked & Publish_Include_Payload_Timestamp.IsChecked & (Publish_All_Tags_As_One_Topic.IsChecked & (Driver.Azure_x_IoT | Driver.AWS_x_IoT_x_Gateway | Driver.MQTT & OutputFormat.Default) | Driver.Kafka & OutputFormat.Default & !Publish_All_Tags_As_One_Topic.IsChecked & !Kafka_EnableSchemaRegistry.IsChecked)")
        AddStr("Publish_Payload_Timestamp_Id", "Payload Timestamp Id", "The identifier for the payload timestamp.", "timestamp", "Visible,Publish_Selected_Tags.IsChecked & Publish_Include_Payload_Timestamp.IsChecked & (Publish_All_Tags_As_One_Topic.IsChecked & (Driver.Azure_x_IoT | Driver.AWS_x_IoT_x_Gateway | Driver.MQTT & OutputFormat.Default) | Driver.Kafka & OutputFormat.Default & !Publish_All_Tags_As_One_Topic.IsChecked & !Kafka_EnableSchemaRegistry.IsChecked)")
        ' Format field below is shown only when this is Custom. ISO_x_8601 is the default.
        AddEnum(Of TimestampTypes)("Publish_Payload_Timestamp_Type", "Payload Timestamp Type -->", "The type of date and time for the payload timestamp.", TimestampTypes.ISO_x_8601, "Visible,Publish_Selected_Tags.IsChecked & Publish_Include_Payload_Timestamp.IsChecked & (Publish_All_Tags_As_One_Topic.IsChecked & (Driver.Azure_x_IoT | Driver.AWS_x_IoT_x_Gateway | Driver.MQTT & OutputFormat.Default) | Driver.Kafka & OutputFormat.Default & !Publish_All_Tags_As_One_Topic.IsChecked & !Kafka_EnableSchemaRegistry.IsChecked)")
        ' Default is a .NET custom date format with six fractional-second digits (microseconds).
        ' It applies only when the payload timestamp type is Custom.
        AddStr("Publish_Payload_Timestamp_Format", "Format", "The format of the payload timestamp.", "yyyy-MM-dd HH:mm:ss.ffffff", "Visible,Publish_Selected_Tags.IsChecked & Publish_Include_Payload_Timestamp.IsChecked & Publish_Payload_Timestamp_Type.Custom & (Publish_All_Tags_As_One_Topic.IsChecked & (Driver.Azure_x_IoT | Driver.AWS_x_IoT_x_Gateway | Driver.MQTT & OutputFormat.Default) | Driver.Kafka & OutputFormat.Default & !Publish_All_Tags_As_One_Topic.IsChecked & !Kafka_EnableSchemaRegistry.IsChecked)")
        ' This payload-id trio has no Kafka branch, so Kafka never shows these fields. The name
        ' and id fields also require this checkbox.
        AddBool("Publish_Include_Payload_Id", "Include Payload Id", "Include an identifier for the payload.", False, "Visible,Publish_Selected_Tags.IsChecked & Publish_All_Tags_As_One_Topic.IsChecked & (Driver.Azure_x_IoT | Driver.AWS_x_IoT_x_Gateway | Driver.MQTT & OutputFormat.Default)")
        AddStr("Publish_Payload_Id_Name", "Payload Id Name", "The name of identifier field for the payload.", "id", "Visible,Publish_Selected_Tags.IsChecked & Publish_Include_Payload_Id.IsChecked & Publish_All_Tags_As_One_Topic.IsChecked & (Driver.Azure_x_IoT | Driver.AWS_x_IoT_x_Gateway | Driver.MQTT & OutputFormat.Default)")
        AddStr("Publish_Payload_Id", "Payload Id", "The identifier for the payload.", "data", "Visible,Publish_Selected_Tags.IsChecked & Publish_Include_Payload_Id.IsChecked & Publish_All_Tags_As_One_Topic.IsChecked & (Driver.Azure_x_IoT | Driver.AWS_x_IoT_x_Gateway | Driver.MQTT & OutputFormat.Default)")
        ' Values Id and Publish Tag Id show for Kafka with Default format and no schema registry,
        ' whether or not one-topic publishing is on. Azure, AWS and MQTT need one-topic
        ' publishing.
        AddStr("Publish_Values_Id", "Values Id", "The identifier for the values array.", "values", "Visible,Publish_Selected_Tags.IsChecked & (Publish_All_Tags_As_One_Topic.IsChecked & (Driver.Azure_x_IoT & Schema_Type.None | Driver.AWS_x_IoT_x_Gateway | Driver.MQTT & OutputFormat.Default) | Driver.Kafka & OutputFormat.Default & !Kafka_EnableSchemaRegistry.IsChecked)")
        ' Detail and Example are chained onto the returned property to document the pipe-separated
        ' form.
        AddStr("Publish_Tag_Id", "Publish Tag Id", "The identifier for each tag that is published.", "id", "Visible,Publish_Selected_Tags.IsChecked & (Publish_All_Tags_As_One_Topic.IsChecked & (Driver.Azure_x_IoT & Schema_Type.None | Driver.AWS_x_IoT_x_Gateway | Driver.MQTT & OutputFormat.Default) | Driver.Kafka & OutputFormat.Default & !Kafka_EnableSchemaRegistry.IsChecked)").Detail("Use | to separate multiple identifiers.").Example("id1|id2|id3")
        ' Value, quality and timestamp identifiers share one driver gate. Azure needs
        ' Schema_Type.None, AWS shows unconditionally, and MQTT and Kafka need
        ' OutputFormat.Default, with Kafka also requiring the schema registry off.
        AddStr("Publish_Value_Id", "Publish Value Id", "The identifier for each value that is published.", "value", "Visible,Publish_Selected_Tags.IsChecked & (Driver.Azure_x_IoT & Schema_Type.None | Driver.AWS_x_IoT_x_Gateway | (Driver.MQTT | Driver.Kafka & !Kafka_EnableSchemaRegistry.IsChecked) & OutputFormat.Default)")
        ' "-->" pairs this checkbox with Publish_Quality_Id, which only appears while it is
        ' checked.
        AddBool("Publish_Include_Quality", "Include Quality -->", "Include the quality with each tag value that is published.", True, "Visible,Publish_Selected_Tags.IsChecked & (Driver.Azure_x_IoT & Schema_Type.None | Driver.AWS_x_IoT_x_Gateway | (Driver.MQTT | Driver.Kafka & !Kafka_EnableSchemaRegistry.IsChecked) & OutputFormat.Default)")
        AddStr("Publish_Quality_Id", "Id", "The identifier for the quality that is published.", "quality", "Visible,Publish_Selected_Tags.IsChecked & Publish_Include_Quality.IsChecked & (Driver.Azure_x_IoT & Schema_Type.None | Driver.AWS_x_IoT_x_Gateway | (Driver.MQTT | Driver.Kafka & !Kafka_EnableSchemaRegistry.IsChecked) & OutputFormat.Default)")
        ' Paired with Publish_Timestamp_Id, which needs this box checked.
        AddBool("Publish_Include_Timestamp", "Include Timestamp -->", "Include the timestamp with each tag value that is published.", True, "Visible,Publish_Selected_Tags.IsChecked & (Driver.Azure_x_IoT & Schema_Type.None | Driver.AWS_x_IoT_x_Gateway | (Driver.MQTT | Driver.Kafka & !Kafka_EnableSchemaRegistry.IsChecked) & OutputFormat.Default)")
        AddStr("Publish_Timestamp_Id", "Id", "The identifier for the timestamps that is published.", "timestamp", "Visible,Publish_Selected_Tags.IsChecked & Publish_Include_Timestamp.IsChecked & (Driver.Azure_x_IoT & Schema_Type.None | Driver.AWS_x_IoT_x_Gateway | (Driver.MQTT | Driver.Kafka & !Kafka_EnableSchemaRegistry.IsChecked) & OutputFormat.Default)")
        ' Adds an extra branch. Kafka with Default format and the schema registry on shows the
        ' timestamp type even though Publish_Include_Timestamp is hidden for that setup. For
        ' example, Kafka plus registry shows this type, and also the format field when the type is
        ' Custom.
        AddEnum(Of TimestampTypes)("Publish_Timestamp_Type", "Timestamp Type -->", "The type of date and time to publish for each timestamp.", TimestampTypes.ISO_x_8601, "Visible,Publish_Selected_Tags.IsChecked & (Publish_Include_Timestamp.IsChecked & (Driver.Azure_x_IoT & Schema_Type.None | Driver.AWS_x_IoT_x_Gateway | (Driver.MQTT | Driver.Kafka) & OutputFormat.Default) | Driver.Kafka & OutputFormat.Default & Kafka_EnableSchemaRegistry.IsChecked)")
        ' Visible only when the timestamp type is Custom, under the same driver branches as the
        ' type itself.
        AddStr("Publish_Timestamp_Format", "Format", "The format of the timestamp.", "yyyy-MM-dd HH:mm:ss.ffffff", "Visible,Publish_Selected_Tags.IsChecked & Publish_Timestamp_Type.Custom & (Publish_Include_Timestamp.IsChecked & (Driver.Azure_x_IoT & Schema_Type.None | Driver.AWS_x_IoT_x_Gateway | (Driver.MQTT | Driver.Kafka) & OutputFormat.Default) | Driver.Kafka & OutputFormat.Default & Kafka_EnableSchemaRegistry.IsChecked)")

        ' The tag list uses the ObjectNet input type. It shows for Snowflake regardless of the
        ' toggle, and for the four broker drivers only with the toggle checked.
        AddObject("Tags_To_Publish", "Tags To Publish", "List of local and remote tags to publish." & vbCrLf &
"id is the topic to publish when Publish All Tags As One Topic is disabled." & vbCrLf &
"Use | to separate multiple identifiers." & vbCrLf &
"Example: id1|id2|id3", BrateRa.ClassProperty.ePropInputType.ObjectNet, "Visible,(Publish_Selected_Tags.IsChecked | Driver.Snowflake) & (Driver.Azure_x_IoT | Driver.AWS_x_IoT_x_Gateway | Driver.MQTT | Driver.Kafka | Driver.Snowflake)")
    End Sub

    ''' <summary>
    ''' Registers the primary serial settings, shown for Modbus over a serial connection or for
    ''' CANBus. Both branches add the same two keys with the same conditions, so stored settings
    ''' carry a port number and a port name on every OS.
    ''' </summary>
    Private Sub GetDefaultDriversSerialConfig(Version As Integer)
        ' Only the labels differ by platform. On Windows the number is labelled as the serial port
        ' and the name as the Linux port. Elsewhere the number is labelled as the Windows port and
        ' the name as the serial port.
        If OASSystem.WinOS Then
            AddInt("SerialPortNumber", "Serial Port Number", "The serial port number to use for Windows.", 1, BrateRa.ClassProperty.ePropInputType.NumericBox, "Visible,(Driver.Modbus & Connection.Serial) | Driver.CANBus",
            "")
            AddStr("SerialPortName", "Linux Port Name", "The serial port name to use for Linux.", "/dev/ttyS0", "Visible,(Driver.Modbus & Connection.Serial) | Driver.CANBus")
        Else
            AddInt("SerialPortNumber", "Windows Port Number", "The serial port number to use for Windows.", 1, BrateRa.ClassProperty.ePropInputType.NumericBox, "Visible,(Driver.Modbus & Connection.Serial) | Driver.CANBus",
            "")
            AddStr("SerialPortName", "Serial Port Name", "The serial port name to use for Linux.", "/dev/ttyS0", "Visible,(Driver.Modbus & Connection.Serial) | Driver.CANBus")
        End If
        ' Defaults of 9600 baud, no parity, 8 data bits, one stop bit and RTS off give the usual
        ' 8N1 framing.
        AddEnum(Of BaudRateTypes)("BaudRate", "Baud Rate", "Baud rate to use for the serial port connection.", BaudRateTypes.Baud_x_Rate_x_9600, "Visible,(Driver.Modbus & Connection.Serial) | Driver.CANBus")
        AddEnum(Of ParityTypes)("Parity", "Parity", "Parity to use for the serial port connection.", ParityTypes.None, "Visible,(Driver.Modbus & Connection.Serial) | Driver.CANBus")
        AddEnum(Of DataBitsTypes)("DataBits", "Data Bits", "Data Bits to use for the serial port connection.", DataBitsTypes.Data_x_Bits_x_8, "Visible,(Driver.Modbus & Connection.Serial) | Driver.CANBus")
        AddEnum(Of StopBitsTypes)("StopBits", "Stop Bits", "Stop Bits to use for the serial port connection.", StopBitsTypes.One, "Visible,(Driver.Modbus & Connection.Serial) | Driver.CANBus")
        AddBool("RTSEnable", "RTS Enable", "Enable Request To Send control for the serial port connection.", False, "Visible,(Driver.Modbus & Connection.Serial) | Driver.CANBus")

    End Sub

    ''' <summary>
    ''' Registers the failover copy of the serial settings, with the same defaults as the primary
    ''' ones. These need EnableFailover checked, and for Modbus they also need ModbusType.Master,
    ''' which the primary serial settings do not. No OS branch is used here, so labels stay fixed.
    ''' </summary>
    Private Sub GetDefaultDriversSerialFailoverConfig(Version As Integer)
        AddInt("Failover_SerialPortNumber", "Failover Port Number", "The serial port number to use for Windows when in failover mode.", 1, BrateRa.ClassProperty.ePropInputType.NumericBox, "Visible,EnableFailover.IsChecked & ((Driver.Modbus & Connection.Serial & ModbusType.Master) | Driver.CANBus)",
            "")
        ' Default "/dev/ttyS0" matches the primary SerialPortName default.
        AddStr("Failover_SerialPortName", "Failover Port Name", "The serial port name to use for Linux when in failover mode.", "/dev/ttyS0", "Visible,EnableFailover.IsChecked & ((Driver.Modbus & Connection.Serial & ModbusType.Master) | Driver.CANBus)")
        AddEnum(Of BaudRateTypes)("Failover_BaudRate", "Failover Baud Rate", "Baud rate to use for the serial port connection when in failover mode.", BaudRateTypes.Baud_x_Rate_x_9600, "Visible,EnableFailover.IsChecked & ((Driver.Modbus & Connection.Serial & ModbusType.Master) | Driver.CANBus)")
        AddEnum(Of ParityTypes)("Failover_Parity", "Failover Parity", "Parity to use for the serial port connection when in failover mode.", ParityTypes.None, "Visible,EnableFailover.IsChecked & ((Driver.Modbus & Connection.Serial & ModbusType.Master) | Driver.CANBus)")
        AddEnum(Of DataBitsTypes)("Failover_DataBits", "Failover Data Bits", "Data Bits to use for the serial port connection when in failover mode.", DataBitsTypes.Data_x_Bits_x_8, "Visible,EnableFailover.IsChecked & ((Driver.Modbus & Connection.Serial & ModbusType.Master) | Driver.CANBus)")
        AddEnum(Of StopBitsTypes)("Failover_StopBits", "Failover Stop Bits", "Stop Bits to use for the serial port connection when in failover mode.", StopBitsTypes.One, "Visible,EnableFailover.IsChecked & ((Driver.Modbus & Connection.Serial & ModbusType.Master) | Driver.CANBus)")
        AddBool("Failover_RTSEnable", "Failover RTS Enable", "Enable Request To Send control for the serial port connection when in failover mode.", False, "Visible,EnableFailover.IsChecked & ((Driver.Modbus & Connection.Serial & ModbusType.Master) | Driver.CANBus)")
    End Sub

    ''' <summary>
    ''' Siemens connection type defaults to an S7_x_1500 processor over a PC link.
    ''' </summary>
    Private Sub GetDefaultDriversSiemensConfig(Version As Integer)
        AddEnum(Of SiemensProcessorTypes)("SiemensProcessorType", "Processor Type", "Siemens Processor Type", SiemensProcessorTypes.S7_x_1500, "Visible,Driver.Siemens")
        AddEnum(Of SiemensLinkTypes)("SiemensLinkType", "Link Type", "Siemens Link Type", SiemensLinkTypes.PC, "Visible,Driver.Siemens")
        ' Shown only for the S7_x_200 processor, with a blank label and description. The guidance
        ' text is passed in the argument position that other AddStr calls use for the default,
        ' together with a TextEditor input type.
        AddStr("SiemensS7_200", "", "", "Append Local TSAP, Remote TSAP to IP Address." & vbCrLf &
"Example: 192.168.0.200,1000,1000", BrateRa.ClassProperty.ePropInputType.TextEditor, "Visible,Driver.Siemens & SiemensProcessorType.S7_x_200")
    End Sub

    ''' <summary>
    ''' Rack and slot show for every Siemens processor type, including S7_x_200, where the TSAP text
    ''' appears alongside them.
    ''' </summary>
    Private Sub GetDefaultDriversSiemensRackSlotConfig(Version As Integer)

        ' Rack defaults to 0 and slot to 1. Together they address the CPU.
        AddInt("SiemensRack", "Rack", "Rack number where the target Siemens CPU is mounted.", 0, BrateRa.ClassProperty.ePropInputType.NumericBox, "Visible,Driver.Siemens", "").Detail("Used with CPU Slot to address the controller. Most S7-300/1200/1500 CPUs use rack 0.")
        AddInt("SiemensSlot", "CPU Slot", "CPU Slot number", 1, BrateRa.ClassProperty.ePropInputType.NumericBox, "Visible,Driver.Siemens", "")

    End Sub

    ''' <summary>
    ''' Failover rack and slot take the same 0 and 1 defaults as the primary ones. They need
    ''' EnableFailover checked as well as the Siemens driver.
    ''' </summary>
    Private Sub GetDefaultDriversSiemensFailoverConfig(Version As Integer)
        AddInt("Failover_SiemensRack", "Failover Rack", "Rack number when in failover mode.", 0, BrateRa.ClassProperty.ePropInputType.NumericBox, "Visible,EnableFailover.IsChecked & Driver.Siemens", "")
        AddInt("Failover_SiemensSlot", "Failover CPU Slot", "CPU Slot number when in failover mode.", 1, BrateRa.ClassProperty.ePropInputType.NumericBox, "Visible,EnableFailover.IsChecked & Driver.Siemens", "")
    End Sub

End Class
