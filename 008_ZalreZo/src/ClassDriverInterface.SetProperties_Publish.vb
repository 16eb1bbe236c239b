' Applies one named publish setting to the driver's private fields, dispatching on the property
' name string. Most settings are assigned straight from the untyped value, so any conversion to a
' field's type happens at that assignment. Enumerated settings are upper-cased and matched against
' several accepted spellings. The tag list is rebuilt from a flat array of string pairs. The
' Version argument matters only for the time-of-day setting, where it decides whether a Date or a
' colon-separated string is expected.
Imports System.IO.Ports
Imports System.Management
Imports System.Net.Mail
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports Avro.Generic
Imports Confluent.Kafka
Imports Confluent.Kafka.SyncOverAsync
Imports Confluent.SchemaRegistry
Imports Confluent.SchemaRegistry.Serdes
Imports HarmonyHub
Imports Microsoft.Azure.Amqp
Imports Microsoft.Azure.Devices
Imports Microsoft.Azure.Devices.Client
Imports Microsoft.Azure.Devices.Shared
Imports MongoDB.Driver
Imports MQTTnet
Imports MQTTnet.Client
Imports Newtonsoft.Json
Imports NModbus
Imports NModbus.Device
Imports BrateRa.Azure
Imports BrateRa.Opc
Imports BrateRa.Webserver
Imports BrateRa
Imports FenrevelFileTransfer = BrateRa.Ftp.Ftp_Services.FenrevelFileTransfer
Imports OpcDa = BrateRa.Opc.OpcDa
Imports OpcUA = BrateRa.Opc.OpcUA
Imports ZalreZo.ClassHarmonyHub
Imports SparkplugBLibrary.Sparkplug
Imports System.ComponentModel.DataAnnotations
Imports System.Runtime.CompilerServices
Imports BrateRa.FenrevelClasses.ClassCustomizableDataFormat
Imports NormeTra.UaBase

Partial Public Class ClassDriverInterface
    Implements IDriverInterface
    Implements ISerializable

#Region "Implements"

#Region "Methods"

    ''' <summary>
    ''' Version describes the format of the stored value rather than the property, so callers
    ''' loading older saved settings must pass the version they were saved with.
    ''' </summary>
    Private Sub SetProperties_Publish(PropertyName As String, Value As Object, Version As Integer)


        ' There is no Case Else, so an unrecognised property name leaves every field unchanged
        ' without any error.
        Select Case PropertyName
            Case "MaxTagsPerPublish"
                ' Plain settings such as this one are stored as given. Whatever type the caller
                ' passes must be assignable to the field's declared type.
                m_MaxTagsPerPublish = Value

            Case "WriteLatestValueOnly"
                m_WriteLatestValueOnly = Value
            Case "ReadAfterWrite"
                m_ReadAfterWrite = Value
            Case "SingleWrite"
                m_SingleWrite = Value
            Case "Publish_SpB_Group_ID_Filter"
                m_Publish_SpB_Group_ID_Filter = Value
            Case "Publish_SpB_Edge_Node_ID_Filter"
                m_Publish_SpB_Edge_Node_ID_Filter = Value
            Case "Publish_SpB_Device_ID_Filter"
                m_Publish_SpB_Device_ID_Filter = Value
            Case "Publish_Selected_Tags"
                m_Publish_Selected_Tags = Value
            Case "Tags_To_Publish"
                ' TryCast gives Nothing for anything other than a string array. In that case Tags
                ' stays empty and the stored list is replaced by an empty result, clearing any
                ' earlier selection.
                Dim test As String() = TryCast(Value, String())
                Dim Tags As List(Of ClassTagNamesWithAlias) = New List(Of ClassTagNamesWithAlias)
                If test IsNot Nothing Then
                    ' Integer division pairs the elements and drops a trailing odd one. With 5
                    ' strings the bound is 5\2-1 = 1, so pairs (0,1) and (2,3) are used and
                    ' element 4 is ignored. An empty array gives -1 and the loop does not run.
                    For i As Integer = 0 To test.GetLength(0) \ 2 - 1
                        ' Element 2i goes to the constructor's first argument and element 2i+1 to
                        ' its second, so the flat array must keep that alternating order.
                        Tags.Add(New ClassTagNamesWithAlias(test((i * 2)), test((i * 2 + 1))))
                    Next
                End If
                ' The collapsed array replaces the previous list entirely rather than merging with
                ' it.
                m_Tags_To_Publish = ClassPublishTagRules.CollapseDuplicates(Tags.ToArray)
            Case "Publish_Payload_Name"
                m_Publish_Payload_Name = Value
            Case "Publish_Include_Payload_Timestamp"
                m_Publish_Include_Payload_Timestamp = Value
            Case "Publish_Include_Payload_Timestamp_In_Each_Value"
                m_Publish_Include_Payload_Timestamp_In_Each_Value = Value
            Case "Publish_Payload_Timestamp_Id"
                m_Publish_Payload_Timestamp_Id = Value
            Case "Publish_Payload_Timestamp_Type"
                ' Upper-casing makes the match case-insensitive, so "Unix ms" maps like "UNIX MS".
                ' A string matching no case leaves the previous timestamp type in place.
                Select Case CStr(Value).ToUpper
                    Case "CUSTOM"
                        m_Publish_Payload_Timestamp_Type = ClassFENREVELProperties.TimestampTypes.Custom
                    ' Each enum value accepts a spaced display form, an "_X_" form mirroring the
                    ' enum member name, and a plain underscore form. For example, "iso_x_8601"
                    ' becomes "ISO_X_8601" and matches here.
                    Case "ISO 8601", "ISO_X_8601", "ISO_8601"
                        m_Publish_Payload_Timestamp_Type = ClassFENREVELProperties.TimestampTypes.ISO_x_8601
                    Case "TICKS"
                        m_Publish_Payload_Timestamp_Type = ClassFENREVELProperties.TimestampTypes.Ticks
                    Case "UNIX"
                        m_Publish_Payload_Timestamp_Type = ClassFENREVELProperties.TimestampTypes.Unix
                    ' Matching is on the whole string, so "UNIX" and "UNIX MS" never collide even
                    ' though one begins with the other.
                    Case "UNIX MS", "UNIX_X_MS", "UNIX_MS"
                        m_Publish_Payload_Timestamp_Type = ClassFENREVELProperties.TimestampTypes.Unix_x_ms
                End Select
            Case "Publish_Payload_Timestamp_Format"
                m_Publish_Payload_Timestamp_Format = Value
            Case "Publish_Include_Payload_Id"
                m_Publish_Include_Payload_Id = Value
            Case "Publish_Payload_Id_Name"
                m_Publish_Payload_Id_Name = Value
            Case "Publish_Payload_Id"
                m_Publish_Payload_Id = Value
            Case "Publish_Values_Id"
                m_Publish_Values_Id = Value
            Case "Publish_Tag_Id"
                m_Publish_Tag_Id = Value
            Case "Publish_Value_Id"
                m_Publish_Value_Id = Value
            Case "Publish_Include_Quality"
                m_Publish_Include_Quality = Value
            Case "Publish_Quality_Id"
                m_Publish_Quality_Id = Value
            Case "Publish_Include_Timestamp"
                m_Publish_Include_Timestamp = Value
            Case "Publish_Timestamp_Id"
                m_Publish_Timestamp_Id = Value
            Case "Publish_Timestamp_Type"
                ' Uses the same spellings as the payload timestamp type above, but sets the
                ' timestamp format used for individual values.
                Select Case CStr(Value).ToUpper
                    Case "CUSTOM"
                        m_Publish_Timestamp_Type = ClassFENREVELProperties.TimestampTypes.Custom
                    Case "ISO 8601", "ISO_X_8601", "ISO_8601"
                        m_Publish_Timestamp_Type = ClassFENREVELProperties.TimestampTypes.ISO_x_8601
                    Case "TICKS"
                        m_Publish_Timestamp_Type = ClassFENREVELProperties.TimestampTypes.Ticks
                    Case "UNIX"
                        m_Publish_Timestamp_Type = ClassFENREVELProperties.TimestampTypes.Unix
                    Case "UNIX MS", "UNIX_X_MS", "UNIX_MS"
                        m_Publish_Timestamp_Type = ClassFENREVELProperties.TimestampTypes.Unix_x_ms
                End Select
            Case "Publish_Timestamp_Format"
                m_Publish_Timestamp_Format = Value
            Case "Publish_Interval"
                m_Publish_Interval = Value
            Case "Publish_On_Startup"
                m_Publish_On_Startup = Value
            Case "Publish_Latest_Value_Only"
                m_Publish_Latest_Value_Only = Value
            Case "Publish_Boolean_As_Number"
                m_Publish_Boolean_As_Number = Value
            Case "Override_Value_When_Bad_Type"
                ' Only the spaced and "_X_" spellings are accepted here. A plain underscore form
                ' such as "DO_NOT_SEND" matches nothing and leaves the field unchanged.
                Select Case CStr(Value).ToUpper
                    Case "DO NOT SEND", "DO_X_NOT_X_SEND"
                        m_Override_Value_When_Bad_Type = ClassFENREVELProperties.OverrideValueTypes.Do_x_Not_x_Send
                    Case "HOLD LAST VALUE", "HOLD_X_LAST_X_VALUE"
                        m_Override_Value_When_Bad_Type = ClassFENREVELProperties.OverrideValueTypes.Hold_x_Last_x_Value
                    Case "NONE"
                        m_Override_Value_When_Bad_Type = ClassFENREVELProperties.OverrideValueTypes.None
                    Case "SET TO VALUE", "SET_X_TO_X_VALUE"
                        m_Override_Value_When_Bad_Type = ClassFENREVELProperties.OverrideValueTypes.Set_x_To_x_Value
                    Case "HOLD THEN SET", "HOLD_X_THEN_X_SET"
                        m_Override_Value_When_Bad_Type = ClassFENREVELProperties.OverrideValueTypes.Hold_x_Then_x_Set
                End Select
            Case "Override_Value_Hold_Time"
                m_Override_Value_Hold_Time = Value
            Case "Value_When_Bad"
                m_Value_When_Bad = Value
            Case "Publish_All_Tags_As_One_Topic"
                m_Publish_All_Tags_As_One_Topic = Value
            Case "Publish_Topic_ID"
                m_Publish_Topic_ID = Value
            Case "Publish_Include_Topic_Id"
                m_Publish_Include_Topic_Id = Value
            Case "Include_All_Tags_Each_Publish"
                m_Include_All_Tags_Each_Publish = Value
            Case "Include_Tags_For_Period"
                m_Include_Tags_For_Period = Value
            Case "Include_Tags_Time"
                m_Include_Tags_Time = Value
            Case "Publish_Type"
                ' Uses the same three-spelling scheme. Unknown text keeps the earlier publish
                ' type.
                Select Case CStr(Value).ToUpper
                    Case "CONTINUOUS"
                        m_Publish_Type = ClassFENREVELProperties.PublishTypes.Continuous
                    Case "EVENT DRIVEN", "EVENT_X_DRIVEN", "EVENT_DRIVEN"
                        m_Publish_Type = ClassFENREVELProperties.PublishTypes.Event_x_Driven
                    Case "SPECIFIC TIME OF DAY", "SPECIFIC_X_TIME_X_OF_X_DAY", "SPECIFIC_TIME_OF_DAY"
                        m_Publish_Type = ClassFENREVELProperties.PublishTypes.Specific_x_Time_x_of_x_Day
                End Select
            Case "Publish_Trigger_Tag"
                m_Publish_Trigger_Tag = Value
            Case "Publish_Digital_Trigger_Type"
                ' Selects which transition of the trigger tag causes an event-driven publish.
                ' Unmatched text leaves the previous choice.
                Select Case CStr(Value).ToUpper
                    Case "BOTH"
                        m_Publish_Digital_Trigger_Type = ClassFENREVELProperties.EventPublishTypes.Both
                    Case "FALSE TO TRUE", "FALSE_X_TO_X_TRUE", "FALSE_TO_TRUE"
                        m_Publish_Digital_Trigger_Type = ClassFENREVELProperties.EventPublishTypes.False_x_to_x_True
                    Case "TRUE TO FALSE", "TRUE_X_TO_X_FALSE", "TRUE_TO_FALSE"
                        m_Publish_Digital_Trigger_Type = ClassFENREVELProperties.EventPublishTypes.True_x_to_x_False
                End Select
            Case "Publish_Time_of_Day"
                ' From version 2 the value must be a Date. Only its clock part is kept, so a Date
                ' reading 14:30:00 stores a TimeSpan of 14:30:00 whatever its calendar day.
                If Version >= 2 Then
                    Dim dt As Date = CType(Value, Date)
                    m_Publish_Time_of_Day = dt.TimeOfDay
                Else
                    ' Older versions are handled only when the value is a String. Any other type
                    ' leaves the stored time unchanged.
                    If Value.GetType Is GetType(String) Then
                        Dim dt As TimeSpan
                        Try
                            ' Parts are read as hours, minutes and seconds in that order. Any
                            ' parts beyond the third are ignored.
                            Dim vals() As String = CType(Value, String).Split(":", StringSplitOptions.None)
                            Dim h As Integer = 0
                            Dim n As Integer = 0
                            Dim s As Integer = 0
                            ' Missing parts default to zero, so "7" gives 07:00:00 and "7:15"
                            ' gives 07:15:00.
                            If vals.GetLength(0) > 0 Then h = Convert.ToInt32(vals(0))
                            If vals.GetLength(0) > 1 Then n = Convert.ToInt32(vals(1))
                            If vals.GetLength(0) > 2 Then s = Convert.ToInt32(vals(2))
                            ' The parts are summed as durations rather than validated, so
                            ' out-of-range parts roll over. "1:90" gives 1 hour plus 90 minutes,
                            ' which is 02:30:00.
                            dt = TimeSpan.FromHours(h)
                            dt = dt.Add(TimeSpan.FromMinutes(n))
                            dt = dt.Add(TimeSpan.FromSeconds(s))
                        Catch ex As Exception
                            ' Any part that is not a valid integer, including an empty string
                            ' (which Convert.ToInt32 rejects), resets the time to midnight rather
                            ' than keeping the previous setting.
                            dt = TimeSpan.FromHours(0)
                        End Try
                        ' The assignment sits after the Try, so in the string branch the field is
                        ' always overwritten, either with the parsed time or with midnight.
                        m_Publish_Time_of_Day = dt

                    End If
                End If
        End Select

    End Sub

#End Region

#End Region

End Class
