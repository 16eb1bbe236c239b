Option Explicit On
Option Strict On
Namespace oBIXDriver


    ''' <summary>Mapping of one oBIX based alarm device onto the alarm model.</summary>
    Friend NotInheritable Class ObixAlarmMapping

        Friend Const MaxText As Integer = 254

        ''' <summary>Separates the interface, the source path and the alarm type
        ''' that compose one stable alarm id.</summary>
        Friend Const Separator As String = "_|_"


        Public Sub New()
            InterfaceName = ""
            Group = ""
            GroupChild = ""
            PriorityChild = "priority"
            DefaultPriority = 1
            NodeName = ""
        End Sub


        ''' <summary>The name of the interface, used as id part and as fallback group.</summary>
        Public Property InterfaceName As String

        ''' <summary>The alarm type of the interface.</summary>
        Public Property AlarmType As ClassFENREVELProperties.AEAlarmTypes

        ''' <summary>The option to evaluate the group of the alarms.</summary>
        Public Property GroupSource As ClassFENREVELProperties.oBIXAlarmGroupSources

        ''' <summary>The "Group" option of the configurator.</summary>
        Public Property Group As String

        ''' <summary>The "GroupChild" option of the configurator.</summary>
        Public Property GroupChild As String

        ''' <summary>The "PriorityChild" option of the configurator.</summary>
        Public Property PriorityChild As String

        ''' <summary>The "DefaultPriority" option of the configurator.</summary>
        Public Property DefaultPriority As Integer


        ''' <summary>The name this oBIX server runs under, identifies echoes of this managed server.</summary>
        Public Property NodeName As String

        ''' <summary>Declares whether an interface name was configured for oBIX.</summary>
        Public Property IsObixInterface As Func(Of String, Boolean)


        ''' <summary>The stable unique id of one alarm for one source.</summary>
        Friend Function AlarmId(source As String) As String
            ' For example, interface "Ahu", source "/obix/a/b" and type X give
            ' "Ahu_|_/obix/a/b_|_X".
            Return InterfaceName & Separator & source & Separator & AlarmType.ToString()
        End Function


        ''' <summary>True, when the record points to an alarm created by this driver.</summary>
        Friend Function IsEcho([record] As ObixAlarmRecord) As Boolean
            ' The delegate is read once, so the checked value is the one that is called.
            Dim isInterface As Func(Of String, Boolean) = IsObixInterface

            ' Without a node name or an interface check, no record is treated as an echo.
            If String.IsNullOrEmpty(NodeName) OrElse isInterface Is Nothing Then
                Return False
            End If

            Dim nodeNameObj = [record].Other("oas_origin")

            ' Only records whose origin matches this node name, ignoring case, can be echoes.
            If nodeNameObj Is Nothing OrElse nodeNameObj.IsNull OrElse
                Not String.Equals(nodeNameObj.Val, NodeName, StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If

            Dim id = FenrevelAlarmIdOf([record])

            If id Is Nothing Then
                Return False
            End If

            ' The id is split at its first separator, so an interface name containing "_|_" would
            ' not be recognised here.
            Dim sep As Integer = id.IndexOf(ObixAlarmMapping.Separator, StringComparison.Ordinal)

            ' A missing separator, or one at the start (empty interface name), means the record is
            ' not an echo.
            If sep <= 0 Then
                Return False
            End If

            ' A failing interface check counts as no echo instead of escaping to the caller.
            Try
                Return isInterface(id.Substring(0, sep))
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>The alarm id the record carries, falls back on the last segment of its uri.</summary>
        Friend Shared Function FenrevelAlarmIdOf(ByVal [record] As ObixAlarmRecord) As String
            Dim idObj = [record].Other("oas_alarmId")

            If idObj IsNot Nothing AndAlso Not idObj.IsNull AndAlso Not String.IsNullOrEmpty(idObj.Val) Then
                Return idObj.Val
            End If

            If [record].Uri Is Nothing Then
                Return Nothing
            End If

            ' For example, ".../alarms/a%20b/" loses its trailing slash and yields "a b". A bare
            ' "/" leaves an empty name and so Nothing.
            Dim path = [record].Uri.AbsolutePath.TrimEnd("/"c)
            Dim name = path.Substring(path.LastIndexOf("/"c) + 1)

            Return If(name.Length = 0, Nothing, System.Uri.UnescapeDataString(name))
        End Function


        ''' <summary>The value for the GroupSource option, falls back on the interface name.</summary>
        Friend Function GroupOf([record] As ObixAlarmRecord, ByVal source As String) As String
            Dim groupName = Me.Group

            Select Case Me.GroupSource
                Case ClassFENREVELProperties.oBIXAlarmGroupSources.Source
                    groupName = ParentPath(source)
                Case ClassFENREVELProperties.oBIXAlarmGroupSources.Child
                    Dim childObj = [record].Other(GroupChild)

                    ' A missing or null child leaves Nothing, which falls back to the interface
                    ' name below.
                    groupName = If(childObj Is Nothing OrElse childObj.IsNull, Nothing, childObj.Val)
            End Select

            ' Blank group names from any option fall back to the interface name.
            Return Cut(If(String.IsNullOrWhiteSpace(groupName), InterfaceName, groupName))
        End Function

        ''' <summary>The source path without protocol, host, query and its last, by slash separated, segment.</summary>
        Friend Shared Function ParentPath(ByVal source As String) As String
            Dim path = source
            Dim stop_pos = path.IndexOf("://", StringComparison.Ordinal)

            If stop_pos >= 0 Then
                Dim start_slash = path.IndexOf("/"c, stop_pos + 3)

                path = If(start_slash < 0, "", path.Substring(start_slash))
            End If

            Dim pos = path.IndexOfAny(New Char() {"?"c, "#"c})

            If pos >= 0 Then
                path = path.Substring(0, pos)
            End If

            path = path.Trim("/"c)

            Dim slash = path.LastIndexOf("/"c)

            Return If(slash > 0, path.Substring(0, slash), "")
        End Function

        ''' <summary>The priority of the record, falls back on the configured default.</summary>
        Friend Function PriorityOf([record] As ObixAlarmRecord) As Integer
            Dim priorityObj = [record].Other(PriorityChild)

            If priorityObj IsNot Nothing AndAlso Not priorityObj.IsNull Then
                Dim priority = priorityObj.RealValue

                ' The range check keeps CInt from overflowing; NaN and infinities fail it and take
                ' the default. CInt rounds half to even, so 2.5 gives 2.
                If priority.HasValue AndAlso priority.Value >= Integer.MinValue AndAlso priority.Value <= Integer.MaxValue Then
                    Return CInt(priority.Value)
                End If
            End If

            Return DefaultPriority
        End Function


        ''' <summary>The message or the instance display name of the record, falls back on the source.</summary>
        Friend Shared Function TextOf([record] As ObixAlarmRecord, ByVal source As String) As String
            ' The display text wins over the source display name; the source is used only when
            ' both are blank.
            Dim text = source

            If Not String.IsNullOrWhiteSpace([record].Display) Then
                text = [record].Display
            ElseIf Not String.IsNullOrWhiteSpace([record].SourceDisplayName) Then
                text = [record].SourceDisplayName
            End If

            Return Cut(text)
        End Function


        ''' <summary>The numeric value behind an alarm, false maps to zero and true to one. Records
        ''' that are no points map to zero as well.</summary>
        Friend Shared Function ValueOf([record] As ObixAlarmRecord) As Double
            If Not [record].IsPoint OrElse [record].AlarmValue Is Nothing Then
                Return 0
            End If

            Dim real = [record].AlarmValue.RealValue

            ' NaN and infinities are skipped; the boolean value then decides, and a missing one
            ' gives 0.
            If real.HasValue AndAlso Double.IsFinite(real.Value) Then
                Return real.Value
            End If

            Return If([record].AlarmValue.BoolValue.GetValueOrDefault(), 1, 0)
        End Function


        ''' <summary>The source followed by the absolute uri of the record, if the record has one.</summary>
        Friend Shared Function DocumentOf([record] As ObixAlarmRecord, ByVal source As String) As String
            Return Cut(If([record].Uri Is Nothing, source, source & " " & [record].Uri.AbsoluteUri))
        End Function


        ''' <summary>
        ''' Texts of up to 254 chars pass unchanged; a 300-char text keeps 254, or 253 when char 253
        ''' is a high surrogate. The text must not be Nothing.
        ''' </summary>
        Private Shared Function Cut(ByVal text As String) As String
            ' a high surrogate must not lose its low partner to the cut
            Return If(text.Length <= MaxText, text,
                      text.Substring(0, If(Char.IsHighSurrogate(text(253)), 253, MaxText)))
        End Function

    End Class

    ''' <summary>A source that has shown an alarm record.</summary>
    Friend NotInheritable Class ObixAlarmSourceSeen

        Friend Sub New(ByVal sourcePath As String, ByVal sourceDisplayName As String, ByVal lastSeen As System.DateTimeOffset, ByVal activePoints As Integer)
            Me.Source = sourcePath
            Me.DisplayName = sourceDisplayName
            Me.LastTimestamp = lastSeen
            Me.ActiveCount = activePoints
        End Sub


        ''' <summary>The full oBIX path of the point or the object.</summary>
        Public ReadOnly Property Source As String

        ''' <summary>The last known instance display name.</summary>
        Public ReadOnly Property DisplayName As String

        ''' <summary>The timestamp of the most recent record of this source.</summary>
        Public ReadOnly Property LastTimestamp As System.DateTimeOffset

        ''' <summary>The amount of active points of the source.</summary>
        Public ReadOnly Property ActiveCount As Integer

    End Class

End Namespace
