''' <summary>
''' Keeps a shared set of MTConnect data item type names listed as Double value types, filled by
''' SetupMTConnectDataTypes, plus TagClass, a small record pairing a tag's Id with its text Value
''' and TimeStamp.
''' </summary>
Friend Class OASMTConnect

    ''' <summary>
    ''' Each key maps to itself, so the dictionary serves as a lookup set; it stays empty until
    ''' SetupMTConnectDataTypes runs.
    ''' </summary>
    Friend Shared MTConnectDoubles As New Dictionary(Of String, Object)


    Friend Shared Sub SetupMTConnectDataTypes()

        'Do not load Events

        'Setup known Double value types
        Dim MTConnectDoubleTypes As New List(Of Object)
        With MTConnectDoubleTypes
            .Add("ACCELERATION")
            .Add("ACCUMULATED_TIME")
            .Add("ANGULAR_ACCELERATION")
            .Add("ANGULAR_VELOCITY")
            .Add("AMPERAGE")
            .Add("ANGLE")
            .Add("AXIS_FEEDRATE")
            .Add("CONCENTRATION")
            .Add("CONDUCTIVITY")
            .Add("DISPLACEMENT")
            .Add("ELECTRICAL_ENERGY")
            .Add("EQUIPMENT_TIMER")
            .Add("FILL_LEVEL")
            .Add("FLOW")
            .Add("FREQUENCY")
            .Add("LENGTH")
            .Add("LINEAR_FORCE")
            .Add("LOAD")
            .Add("MASS")
            .Add("PATH_FEEDRATE")
            .Add("PH")
            .Add("POSITION")
            .Add("POWER_FACTOR")
            .Add("PRESSURE")
            .Add("PROCESS_TIMER")
            .Add("RESISTANCE")
            .Add("ROTARY_VELOCITY")
            .Add("SOUND_LEVEL")
            .Add("SPINDLE_SPEED")
            .Add("STRAIN")
            .Add("TEMPERATURE")
            .Add("TENSION")
            .Add("TILT")
            .Add("TORQUE")
            .Add("VOLT_AMPERE")
            .Add("VOLT_AMPERE_REACTIVE")
            .Add("VELOCITY")
            .Add("VISCOSITY")
            .Add("VOLTAGE")
            .Add("WATTAGE")
        End With

        ' Locking the dictionary itself serializes this fill with any other code that locks the
        ' same object.
        SyncLock MTConnectDoubles
            For Each key As String In MTConnectDoubleTypes
                ' Add throws on a duplicate key, so the ContainsKey guard lets a second call add
                ' nothing, leaving the 40 names above.
                If Not MTConnectDoubles.ContainsKey(key) Then MTConnectDoubles.Add(key, key)
            Next
        End SyncLock
    End Sub
End Class

''' <summary>
''' Value stays text here; nothing in this class converts it to Double.
''' </summary>
Public Class TagClass
    Friend Id As String
    Friend Value As String
    Friend TimeStamp As Date

    Sub New(NewId As String, NewValue As String, NewTimeStamp As Date)
        Id = NewId
        Value = NewValue
        TimeStamp = NewTimeStamp
    End Sub

End Class
