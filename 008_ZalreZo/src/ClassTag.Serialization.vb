' Writes a tag's state in two forms: named entries for .NET serialization through GetObjectData,
' and a flat positional object list through GetDataToStore. Both emit the same sequence: a format
' version of 8, the name and reference path, and the value parameter. Next, for each of the six
' alarm limits, comes a presence flag, followed by the limit only when it is set and differs from
' its default. Eight additional integers come last. The value and any stored limits supply their
' own data through ClassParameter, and both methods catch every exception and, when error logging
' is on, log it instead of throwing.
Partial Class ClassTag
    Implements System.Runtime.Serialization.ISerializable

    'Variables
    'General

    'Data

    'Alarms

#Region "Additional Log Data"
    'Added new (10-10-2019)
#End Region

    ''' <summary>
    ''' Invoked by the .NET serialization engine. The keys written here are what a reader must ask
    ''' for, so renaming one or changing the version changes what earlier or later readers find. If
    ''' anything throws midway, the error is only logged, so info may hold a partial set of entries.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData

        Try
            'Version Information
            Const TagVersionNumber As Integer = 8

            'Save Version Number
            info.AddValue("TagVersionNumber", TagVersionNumber)

            'General
            info.AddValue("Name", m_Name)
            info.AddValue("ReferencePath", m_ReferencePath)


            'Value
            info.AddValue("Value", Value, GetType(ClassParameter))

            'Check Alarms
            'High High
            Dim TempCheck As Boolean
            ' A limit counts as present only when it is not Nothing and CheckIfAlarmDefault
            ' returns False. A Nothing or default limit writes just a False flag and no limit
            ' entry, so a reader must check the Exists flag before asking for the limit key. The
            ' same rule repeats for the five limits that follow.
            If HighHighAlarmLimit Is Nothing Then
                TempCheck = False
            Else
                If HighHighAlarmLimit.CheckIfAlarmDefault() = True Then
                    TempCheck = False
                Else
                    TempCheck = True
                End If
            End If
            info.AddValue("HighHighAlarmLimitExists", TempCheck)
            If TempCheck = True Then
                info.AddValue("HighHighAlarmLimit", HighHighAlarmLimit, GetType(ClassParameter))
            End If

            'High
            If HighAlarmLimit Is Nothing Then
                TempCheck = False
            Else
                If HighAlarmLimit.CheckIfAlarmDefault() = True Then
                    TempCheck = False
                Else
                    TempCheck = True
                End If
            End If
            info.AddValue("HighAlarmLimitExists", TempCheck)
            If TempCheck = True Then
                info.AddValue("HighAlarmLimit", HighAlarmLimit, GetType(ClassParameter))
            End If

            'Low
            If LowAlarmLimit Is Nothing Then
                TempCheck = False
            Else
                If LowAlarmLimit.CheckIfAlarmDefault() = True Then
                    TempCheck = False
                Else
                    TempCheck = True
                End If
            End If
            info.AddValue("LowAlarmLimitExists", TempCheck)
            If TempCheck = True Then
                info.AddValue("LowAlarmLimit", LowAlarmLimit, GetType(ClassParameter))
            End If

            'Low Low
            If LowLowAlarmLimit Is Nothing Then
                TempCheck = False
            Else
                If LowLowAlarmLimit.CheckIfAlarmDefault() = True Then
                    TempCheck = False
                Else
                    TempCheck = True
                End If
            End If
            info.AddValue("LowLowAlarmLimitExists", TempCheck)
            If TempCheck = True Then
                info.AddValue("LowLowAlarmLimit", LowLowAlarmLimit, GetType(ClassParameter))
            End If

            'Digital Alarm
            If DigitalAlarmLimit Is Nothing Then
                TempCheck = False
            Else
                If DigitalAlarmLimit.CheckIfAlarmDefault() = True Then
                    TempCheck = False
                Else
                    TempCheck = True
                End If
            End If
            info.AddValue("DigitalAlarmLimitExists", TempCheck)
            If TempCheck = True Then
                info.AddValue("DigitalAlarmLimit", DigitalAlarmLimit, GetType(ClassParameter))
            End If

            'ROC
            If ROCAlarmLimit Is Nothing Then
                TempCheck = False
            Else
                If ROCAlarmLimit.CheckIfAlarmDefault() = True Then
                    TempCheck = False
                Else
                    TempCheck = True
                End If
            End If
            info.AddValue("ROCAlarmLimitExists", TempCheck)
            If TempCheck = True Then
                info.AddValue("ROCAlarmLimit", ROCAlarmLimit, GetType(ClassParameter))
            End If

#Region "Additional Log Data"
            'Added new (10-10-2019)
            info.AddValue("AdditionalAlarmLogDataInteger01", AdditionalAlarmLogDataInteger01)
            ' The eight additional integers are written unconditionally after all alarm entries,
            ' so every saved tag carries all eight keys.
            info.AddValue("AdditionalAlarmLogDataInteger02", AdditionalAlarmLogDataInteger02)
            info.AddValue("AdditionalAlarmLogDataInteger03", AdditionalAlarmLogDataInteger03)
            info.AddValue("AdditionalAlarmLogDataInteger04", AdditionalAlarmLogDataInteger04)
            info.AddValue("AdditionalAlarmLogDataInteger05", AdditionalAlarmLogDataInteger05)
            info.AddValue("AdditionalAlarmLogDataInteger06", AdditionalAlarmLogDataInteger06)
            info.AddValue("AdditionalAlarmLogDataInteger07", AdditionalAlarmLogDataInteger07)
            info.AddValue("AdditionalAlarmLogDataInteger08", AdditionalAlarmLogDataInteger08)
#End Region

        Catch ex As Exception
            ' When error logging is off, a failure here passes silently and the caller gets no
            ' sign that info is incomplete.
            If FENREVELLogs.m_LogErrors = True Then FENREVELLogs.LogError("ClassTag: GetObjectData: Main Exception: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Builds a flat positional list with a four-entry header. Index 0 is True as a success marker,
    ''' index 1 holds the total entry count, index 2 the version, and index 3 the count of entries
    ''' after index 0. Indexes 1 and 3 are placeholders filled at the end, once the length is known.
    ''' Nested parameters splice in their own lists, so later positions depend on those lengths and
    ''' a reader must walk the list in exactly this order.
    ''' </summary>
    Friend Function GetDataToStore() As System.Collections.Generic.List(Of Object)
        Try
            Dim ObjectList As Collections.Generic.List(Of Object) = New System.Collections.Generic.List(Of Object)


            'Version Information
            Const TagVersionNumber As Integer = 8

            ObjectList.Add(True) 'Data Order Folloeing
            ObjectList.Add(0) 'Assign Later           'Entry 1
            ObjectList.Add(TagVersionNumber) 'Save Version Number  'Entry 2

            ' TempCheck captures the index of the next entry, 3, so the placeholder added below
            ' can be overwritten at the end.
            Dim TempCheck As Integer = ObjectList.Count

            ObjectList.Add(-1)

            'General Data
            ObjectList.Add(m_Name)
            ' The value parameter's list follows the reference path; if Value is Nothing that call
            ' throws and the result becomes the one-entry failure list.
            ObjectList.Add(m_ReferencePath)

            'Value
            ObjectList.AddRange(Value.GetDataToStore())

            'Check Alarms
            'High High
            Dim TempCheckBoolean As Boolean
            ' A missing or default limit adds only a False flag; otherwise True is followed by the
            ' limit's spliced list. A reader uses the flag to decide whether the next entries
            ' belong to this limit or are the next flag.
            If HighHighAlarmLimit Is Nothing Then
                TempCheckBoolean = False
            Else
                If HighHighAlarmLimit.CheckIfAlarmDefault() = True Then
                    TempCheckBoolean = False
                Else
                    TempCheckBoolean = True
                End If
            End If
            ObjectList.Add(TempCheckBoolean)
            If TempCheckBoolean = True Then
                ObjectList.AddRange(HighHighAlarmLimit.GetDataToStore())
            End If

            'High
            If HighAlarmLimit Is Nothing Then
                TempCheckBoolean = False
            Else
                If HighAlarmLimit.CheckIfAlarmDefault() = True Then
                    TempCheckBoolean = False
                Else
                    TempCheckBoolean = True
                End If
            End If
            ObjectList.Add(TempCheckBoolean)
            If TempCheckBoolean = True Then
                ObjectList.AddRange(HighAlarmLimit.GetDataToStore())
            End If

            'Low
            If LowAlarmLimit Is Nothing Then
                TempCheckBoolean = False
            Else
                If LowAlarmLimit.CheckIfAlarmDefault() = True Then
                    TempCheckBoolean = False
                Else
                    TempCheckBoolean = True
                End If
            End If
            ObjectList.Add(TempCheckBoolean)
            If TempCheckBoolean = True Then
                ObjectList.AddRange(LowAlarmLimit.GetDataToStore())
            End If

            'Low Low
            If LowLowAlarmLimit Is Nothing Then
                TempCheckBoolean = False
            Else
                If LowLowAlarmLimit.CheckIfAlarmDefault() = True Then
                    TempCheckBoolean = False
                Else
                    TempCheckBoolean = True
                End If
            End If
            ObjectList.Add(TempCheckBoolean)
            If TempCheckBoolean = True Then
                ObjectList.AddRange(LowLowAlarmLimit.GetDataToStore())
            End If

            'Digital Alarm
            If DigitalAlarmLimit Is Nothing Then
                TempCheckBoolean = False
            Else
                If DigitalAlarmLimit.CheckIfAlarmDefault() = True Then
                    TempCheckBoolean = False
                Else
                    TempCheckBoolean = True
                End If
            End If
            ObjectList.Add(TempCheckBoolean)
            If TempCheckBoolean = True Then
                ObjectList.AddRange(DigitalAlarmLimit.GetDataToStore())
            End If

            'ROC
            If ROCAlarmLimit Is Nothing Then
                TempCheckBoolean = False
            Else
                If ROCAlarmLimit.CheckIfAlarmDefault() = True Then
                    TempCheckBoolean = False
                Else
                    TempCheckBoolean = True
                End If
            End If
            ObjectList.Add(TempCheckBoolean)
            If TempCheckBoolean = True Then
                ObjectList.AddRange(ROCAlarmLimit.GetDataToStore())
            End If

#Region "Additional Log Data"
            'Added new (10-10-2019)
            ObjectList.Add(AdditionalAlarmLogDataInteger01)
            ObjectList.Add(AdditionalAlarmLogDataInteger02)
            ObjectList.Add(AdditionalAlarmLogDataInteger03)
            ObjectList.Add(AdditionalAlarmLogDataInteger04)
            ObjectList.Add(AdditionalAlarmLogDataInteger05)
            ObjectList.Add(AdditionalAlarmLogDataInteger06)
            ObjectList.Add(AdditionalAlarmLogDataInteger07)
            ObjectList.Add(AdditionalAlarmLogDataInteger08)
#End Region

            'Find Length Of Data To Save
            ObjectList.Item(1) = ObjectList.Count

            'Set Number of elements following
            ObjectList.Item(TempCheck) = ObjectList.Count - 1

            ' Worked example: if the finished list has 40 entries, index 1 becomes 40 and index 3
            ' becomes 39. Both counts are taken after the last integer is added, so any new field
            ' must be appended before that point.
            Return ObjectList

        Catch ex As Exception
            ' On failure the caller gets a list holding only False, so index 0 tells success from
            ' failure before anything reads index 1.
            Dim ObjectList As Collections.Generic.List(Of Object) = New System.Collections.Generic.List(Of Object)
            ObjectList.Add(False)
            If FENREVELLogs.m_LogErrors = True Then FENREVELLogs.LogError("ClassParameter: GetDataToStore: Main Exception: " & ex.Message)
            Return ObjectList
        End Try

    End Function

End Class
