' Registers the editable properties for the Target tab of a Tag's configuration, which controls
' forwarding the Tag's Value to another Tag, an OPC item, Azure IoT or MQTT. Each Add call between
' BeginTab and EndTab defines one property with a key, caption, help text, default and a
' visibility condition. Those conditions refer to other properties by key, such as
' Value_TargetEnable and Value_TargetDestinationType, so renaming a key means updating every
' condition string that mentions it.
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Runtime
Imports BrateRa.ClassProperty
Imports BrateRa.ClassDefaultProperty
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography

Partial Public Class ClassOASProperties

#Region "Default Property Management"

#Region "Tags"
#Region "Target"
    Private Sub GetDefaultTagsTargetConfig(versionNumber As Integer)

        ' Opens the tab that the Add calls below fill; EndTab at the end of the method closes it,
        ' so new Target properties belong between the two calls.
        BeginTab("TabTarget", "Target", "appbar.Tag.png", "")
        AddBool("Value_TargetEnable", "Enable Write to Target", "Enables the Data Route feature to send the Tag Value to another Tag, OPC Item, or Azure IoT.
This feature Is Not required To just write To a Data Source Of the Tag Value from a client application. If the Data Source Of a Tag Is Set To something other than Value, Calculation, Tag, or Time and write occurs to the Tag the Data Source will be written to.
The Target feature is mainly used to transfer values from controller to controller, OPC Servers to other OPC Servers, Calculation results to controllers, OPC Servers, or Azure IoT. Often used for remote data transfer over the Internet from Data Source to Data Destination.", False, "")
        AddEnum(Of TargetTypes)("Value_TargetDestinationType", "Target Type", "The destination type for automated data transfer using the Data Route feature.", TargetTypes.Tag, "Visible,Value_TargetEnable.IsChecked")
        ' Shown only when the feature is enabled and the destination type is OPC; both conditions
        ' are joined with "&" in the condition string.
        AddStr("Value_TargetOPCItem", "OPC Item", "Set the OPC Item from a classic OPC DA Server for sending the Value to.", CType(8, ePropInputType), "Visible,Value_TargetEnable.IsChecked & Value_TargetDestinationType.OPC")
        AddStr("Value_TargetOPCAccessPath", "Access Path", "Set the OPC Access Path from a classic OPC DA Server.  Most OPC Servers Do Not require an Access Path.  It is very rare that the OPC Server needs this Property.", "", "Visible,Value_TargetEnable.IsChecked & Value_TargetDestinationType.OPC")
        AddDouble("Value_TargetOPCUpdateRate", "OPC Update Rate", "The OPC subscription update rate, in seconds, used when writing this Tag's Value to the destination OPC Item.", 1, "Visible,Value_TargetEnable.IsChecked & Value_TargetDestinationType.OPC", "")
        AddStr("Value_TargetTag", "Tag", "Specify a local Or remote Tag to transfer the Value to.", ePropInputType.SelectionList, "Visible,Value_TargetEnable.IsChecked & Value_TargetDestinationType.Tag")
        ' No type argument is given and the default is Nothing, so this enum has no fixed default
        ' choice.
        AddEnum("Value_TargetAzureIoTDriverInterface", "Select Driver Interface", "Select the defined Driver Interface For the Azure IoT Destination.", Nothing, "Visible,Value_TargetEnable.IsChecked & Value_TargetDestinationType.Azure_x_IoT")
        AddEnum("Value_TargetMQTTDriverInterface", "Select Driver Interface", "Select the defined Driver Interface for the MQTT Destination.", Nothing, "Visible,Value_TargetEnable.IsChecked & Value_TargetDestinationType.MQTT")
        AddStr("Value_TargetMQTTTopic", "Topic", "The topic to send the MQTT Destination.", "", "Visible,Value_TargetEnable.IsChecked & Value_TargetDestinationType.MQTT")
        ' Worked case: with Enable checked and Target Type set to MQTT, this property and the
        ' driver interface, topic, timestamp and quality properties are visible, and the OPC, Tag
        ' and Azure IoT fields are hidden.
        AddEnum(Of QosTypes)("Value_TargetMQTTQoS", "Quality Of Service", "MQTT Quality Of Service to send.", QosTypes.AtMostOnce, "Visible,Value_TargetEnable.IsChecked & Value_TargetDestinationType.MQTT")
        AddBool("Value_TargetMQTTIncludeTimeStamp", "Include Timestamp ", "Include the Timestamp of the source when sending to the MQTT Destination.", False, "Visible,Value_TargetEnable.IsChecked & Value_TargetDestinationType.MQTT")
        AddBool("Value_TargetMQTTIncludeQuality", "Include Quality", "Include the Quality of the source when sending to the MQTT Destination.", False, "Visible,Value_TargetEnable.IsChecked & Value_TargetDestinationType.MQTT")
        AddBool("Value_TargetWriteContinuously", "Write Continuously -->", "When this property is disabled writes will only occur when the source Value is different than the target value.
When this property is enabled writes will continuously be performed at the rate of Target Write Continuously Frequency even if the source Value is the same as the target value.
Note:  When this feature is changed either the source Value must change or restart the service for the parameter to take effect.", False, "Visible,Value_TargetEnable.IsChecked")
        ' Visible only when Write Continuously is also checked, and it defaults to 10 seconds. The
        ' chained Detail adds the restart note and RequiresRestart marks the property.
        AddDouble("Value_TargetWriteContinuouslyFrequency", "Frequency", "The rate at which the value is written to the destination when continuous writing is enabled.
When this property is enabled writes will continuously be performed at the rate of Target Write Continuously Frequency.", 10, "Visible,Value_TargetEnable.IsChecked & Value_TargetWriteContinuously.IsChecked", "Seconds").Detail(
        "Note: When this feature is changed either the source Value must change or restart the service for the parameter to take effect.").RequiresRestart()

        ' A label rather than an input, shown under the same condition as Frequency so the hint
        ' appears only when continuous writing is on.
        AddStr("Value_TargetInfo", "", "", "For fastest processing disable Write Continuously.", ePropInputType.PropLabel, "Visible,Value_TargetEnable.IsChecked & Value_TargetWriteContinuously.IsChecked")

        ' The "!" hides this property while Write Continuously is checked, and the "|" group
        ' limits it to OPC or Tag destinations. Worked case from its help text: with the default
        ' 0.0001, a source of 5.00005 against a target of 5.0 differs by 0.00005, so no write is
        ' made.
        AddDouble("Value_TargetDeadband", "Deadband", "For floating point values, the amount the source Value must differ from the current target value before a new value is written.", 0.0001,
                  "Visible,Value_TargetEnable.IsChecked & !Value_TargetWriteContinuously.IsChecked & (Value_TargetDestinationType.OPC | Value_TargetDestinationType.Tag)", "").Detail(
        "For floating point values this is the amount to compare with current value from target value and if within range it does not write a new value. If the source Value is different than the current Target value by more than the Float Deadband a write will occur.  The deadband is not used if Write Continuously is enabled.")


        EndTab("Target")

    End Sub
#End Region ' END Target

#End Region 'Tags


#End Region ' END Default Property Management


End Class
