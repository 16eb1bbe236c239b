' Builds ordered lists of ClassProperty descriptors for configuration fields, then flattens them
' for transport. Each typed Add helper maps a pType to a .NET Type through GetTypeFromPropType and
' appends a new ClassProperty to the shared m_TagProps list, so the order of the Add calls is the
' order of the list. BeginTab and EndTab append marker entries named "<Tab>" and "</Tab>" into
' that same sequence. ConvertPropertiesToArray turns a list into either an OAS_Property array or a
' nine-slot array of parallel columns, and it expands enum values into value/name/selected
' triples. ConvertPropertiesToNamesAndValues reduces a list to name/value pairs, and
' GetDefaultAlarmAndEventsConfig fills m_TagProps with a fixed set of connection fields and
' returns it.
Imports System.Globalization
Imports System.Reflection
Imports ZalreZo.ClassOASProperties
Imports BrateRa
Imports BrateRa.ClassProperty

Partial Public Class ClassOASProperties

#Region "Properties"

    ''' <summary>
    ''' Shared list that every Add*, BeginTab, EndTab and Tab call in this file writes to.
    ''' GetDefaultAlarmAndEventsConfig returns this same instance, so a caller that changes the
    ''' returned list also changes this field.
    ''' </summary>
    Friend m_TagProps As New List(Of ClassProperty)
    Private m_TempUDIProps As List(Of ClassProperty)

#End Region

    ''' <summary>
    ''' Resolves the property's Type, builds the descriptor, appends it to the end of propList and
    ''' returns that same instance so the caller can adjust it further. The typed helpers pass their
    ''' Visibility strings positionally into the binding slot.
    ''' </summary>
    Friend Function AddProp(propList As List(Of ClassProperty), name As String, displayName As String, description As String, propType As pType, defaultValue As Object, inputType As ClassProperty.ePropInputType, Optional binding As String = "", Optional unit As String = "") As ClassProperty
        Dim newProp As New ClassProperty(name, displayName, description, GetTypeFromPropType(propType), defaultValue, inputType, binding, unit)

        propList.Add(newProp)

        Return newProp
    End Function

    ''' <summary>
    ''' pType.None yields Nothing, which ConvertPropertiesToArray later reports as "blank". UInteger
    ''' and UInt32 resolve to the same UInt32 type. Enumerable resolves to System.Linq.Enumerable,
    ''' which serves only as a marker type: ConvertPropertiesToNamesAndValues recognises it by its
    ''' Name "Enumerable". Any pType not listed falls back to Object.
    ''' </summary>
    Private Function GetTypeFromPropType(propType As pType) As Type

        Select Case propType
            Case pType.None
                Return Nothing
            Case pType.String
                Return GetType(String)
            Case pType.Boolean
                Return GetType(Boolean)
            Case pType.Object
                Return GetType(Object)
            Case pType.Double
                Return GetType(Double)
            Case pType.Int16
                Return GetType(Int16)
            Case pType.Int32
                Return GetType(Int32)
            Case pType.UInt32
                Return GetType(UInt32)
            Case pType.Byte
                Return GetType(Byte)
            Case pType.UInteger
                Return GetType(UInt32)
            Case pType.UShort
                Return GetType(UShort)
            Case pType.Date
                Return GetType(DateTime)
            Case pType.StringArray
                Return GetType(String())
            Case pType.Enumerable
                Return GetType(System.Linq.Enumerable)
            Case Else
                Return GetType(Object)
        End Select

    End Function

    ''' <summary>
    ''' Passing Nothing for the ePropInputType parameter gives that enum's zero value, because
    ''' Nothing converts to a value type's default.
    ''' </summary>
    Friend Function AddBool(name As String, displayName As String, description As String, Optional defaultValue As Boolean = False, Optional Visibility As String = "") As ClassProperty
        Return AddProp(m_TagProps, name, displayName, description, pType.Boolean, defaultValue, Nothing, Visibility)
    End Function

    ''' <summary>
    ''' Overload for callers that must pick the input type. GetDefaultAlarmAndEventsConfig passes
    ''' Nothing here so that its sixth argument reaches Visibility.
    ''' </summary>
    Friend Function AddBool(name As String, displayName As String, description As String, defaultValue As Boolean, inputType As ePropInputType, Optional Visibility As String = "") As ClassProperty
        Return AddProp(m_TagProps, name, displayName, description, pType.Boolean, defaultValue, inputType, Visibility)
    End Function

    Friend Function AddStr(name As String, displayName As String, description As String, defaultValue As String, Optional Visibility As String = "") As ClassProperty
        Return AddProp(m_TagProps, name, displayName, description, pType.String, defaultValue, Nothing, Visibility)
    End Function

    ''' <summary>
    ''' The default value is the empty string rather than Nothing.
    ''' </summary>
    Friend Function AddStr(name As String, displayName As String, description As String, Optional Visibility As String = "") As ClassProperty
        Return AddProp(m_TagProps, name, displayName, description, pType.String, "", Nothing, Visibility)
    End Function

    Friend Function AddStr(name As String, displayName As String) As ClassProperty
        Return AddProp(m_TagProps, name, displayName, "", pType.String, "", Nothing)
    End Function

    Friend Function AddStr(name As String, displayName As String, description As String, defaultValue As String, inputType As ePropInputType, Optional Visibility As String = "") As ClassProperty
        Return AddProp(m_TagProps, name, displayName, description, pType.String, defaultValue, inputType, Visibility)
    End Function

    Friend Function AddStr(name As String, displayName As String, description As String, inputType As ePropInputType, Optional Visibility As String = "") As ClassProperty
        Return AddProp(m_TagProps, name, displayName, description, pType.String, "", inputType, Visibility)
    End Function

    ''' <summary>Callers that give the input type as its number (1 = TagBrowser, 20 = Password, ...).</summary>
    Friend Function AddStr(name As String, displayName As String, description As String, inputType As Integer, Optional Visibility As String = "") As ClassProperty
        ' CType does not check the number against the enum, so an integer with no named
        ' ePropInputType member still passes through as that raw value.
        Return AddStr(name, displayName, description, CType(inputType, ePropInputType), Visibility)
    End Function

    Friend Function AddInt(name As String, displayName As String, description As String, defaultValue As Int32, Optional Visibility As String = "", Optional Units As String = "") As ClassProperty
        ' Units is forwarded into the unit slot that follows binding, unlike the Bool and Str
        ' helpers, which leave unit empty.
        Return AddProp(m_TagProps, name, displayName, description, pType.Int32, defaultValue, Nothing, Visibility, Units)
    End Function

    Friend Function AddInt(name As String, displayName As String, description As String, defaultValue As Int32, inputType As ePropInputType, Optional Visibility As String = "", Optional Units As String = "") As ClassProperty
        Return AddProp(m_TagProps, name, displayName, description, pType.Int32, defaultValue, inputType, Visibility, Units)
    End Function

    Friend Function AddInt16(name As String, displayName As String, description As String, defaultValue As Int16, Optional binding As String = "", Optional unit As String = "") As ClassProperty
        Return AddProp(m_TagProps, name, displayName, description, pType.Int16, defaultValue, Nothing, binding, unit)
    End Function

    Friend Function AddInt16(name As String, displayName As String, description As String, defaultValue As Int16, inputType As ePropInputType, Optional binding As String = "", Optional unit As String = "") As ClassProperty
        Return AddProp(m_TagProps, name, displayName, description, pType.Int16, defaultValue, inputType, binding, unit)
    End Function

    Friend Function AddDouble(name As String, displayName As String, description As String, defaultValue As Double, Optional binding As String = "", Optional unit As String = "") As ClassProperty
        Return AddProp(m_TagProps, name, displayName, description, pType.Double, defaultValue, Nothing, binding, unit)
    End Function

    Friend Function AddDouble(name As String, displayName As String, description As String, defaultValue As Double, inputType As ePropInputType, Optional binding As String = "", Optional unit As String = "") As ClassProperty
        Return AddProp(m_TagProps, name, displayName, description, pType.Double, defaultValue, inputType, binding, unit)
    End Function

    Friend Function AddStrArr(name As String, displayName As String, description As String, inputType As ePropInputType, Optional binding As String = "") As ClassProperty
        ' No default is supplied, so the property's value starts as Nothing.
        Return AddProp(m_TagProps, name, displayName, description, pType.StringArray, Nothing, inputType, binding)
    End Function

    Friend Function AddEnum(name As String, displayName As String, description As String, Value As Object, Optional Visibility As String = "") As ClassProperty
        ' The value is stored as given, with the Enumerable marker type. If the value is a real
        ' enum, both converters detect that with TypeOf ... Is [Enum] before they look at the
        ' stored type. A String or a triples array is handled by the Enumerable branch of
        ' ConvertPropertiesToNamesAndValues.
        Return AddProp(m_TagProps, name, displayName, description, pType.Enumerable, Value, Nothing, Visibility)
    End Function

    Friend Function AddEnum(Of TEnum As Structure)(name As String, displayName As String, description As String, Value As TEnum, Optional Visibility As String = "") As ClassProperty
        ' Bypasses AddProp and GetTypeFromPropType, so PropType becomes the enum type itself.
        ' Value is boxed as that enum, which lets the converters expand its members. The Structure
        ' constraint does not limit TEnum to enums.
        Dim NewProp As New ClassProperty(name, displayName, description, GetType(TEnum), Value, Nothing, Visibility, "")
        m_TagProps.Add(NewProp)
        Return NewProp
    End Function

    Friend Function BeginTab(tabName As String, displayName As String, icon As String, Optional binding As String = "") As ClassProperty
        ' The argument order shifts by one slot: tabName fills the display-name slot, displayName
        ' fills the description slot, icon fills the binding slot and binding fills the unit slot.
        ' pType.None leaves PropType Nothing.
        Return AddProp(m_TagProps, "<Tab>", tabName, displayName, pType.None, "", Nothing, icon, binding)
    End Function

    Friend Function EndTab(tabName As String) As ClassProperty
        ' The closing marker carries tabName as its value with type Object.
        ' ConvertPropertiesToNamesAndValues skips only "<Tab>", so this entry appears there as the
        ' name "</Tab>" with the value tabName.
        Return AddProp(m_TagProps, "</Tab>", "", "", pType.Object, tabName, Nothing, "", "")
    End Function

    Friend Function Tab(tabName As String, displayName As String, icon As String) As TabScope
        ' Hands the shared m_TagProps list, not a copy, to the TabScope.
        Return New TabScope(Me.m_TagProps, tabName, displayName, icon)
    End Function

    Friend Function AddObject(name As String, displayName As String, description As String, inputType As ePropInputType, Optional binding As String = "") As ClassProperty
        Return AddProp(m_TagProps, name, displayName, description, pType.Object, Nothing, inputType, binding)
    End Function

    Friend Function AddObject(name As String, displayName As String, description As String, defaultValue As Object, inputType As ePropInputType, Optional binding As String = "") As ClassProperty
        Return AddProp(m_TagProps, name, displayName, description, pType.Object, defaultValue, inputType, binding)
    End Function

    Friend Function AddDate(name As String, displayName As String, description As String, Optional binding As String = "") As ClassProperty
        ' Marked DateOnly, with a default of Date.MinValue.
        Return AddProp(m_TagProps, name, displayName, description, pType.Date, Date.MinValue, ePropInputType.DateOnly, binding)
    End Function

    Friend Function AddTime(name As String, displayName As String, description As String, Optional binding As String = "") As ClassProperty
        ' New Date() equals Date.MinValue, so AddTime has the same default as AddDate and differs
        ' only by its TimeOnly input type.
        Return AddProp(m_TagProps, name, displayName, description, pType.Date, New Date(), ePropInputType.TimeOnly, binding)
    End Function

    Friend Function AddUInt32(name As String, displayName As String, description As String, defaultValue As UInt32, Optional binding As String = "") As ClassProperty
        Return AddProp(m_TagProps, name, displayName, description, pType.UInt32, defaultValue, Nothing, binding)
    End Function

    Friend Function AddByte(name As String, displayName As String, description As String, defaultValue As Byte, Optional binding As String = "") As ClassProperty
        Return AddProp(m_TagProps, name, displayName, description, pType.Byte, defaultValue, Nothing, binding)
    End Function

    Friend Function AddUShort(name As String, displayName As String, description As String, defaultValue As UShort, Optional binding As String = "") As ClassProperty
        Return AddProp(m_TagProps, name, displayName, description, pType.UShort, defaultValue, Nothing, binding)
    End Function

    Friend Function AddUInt(name As String, displayName As String, description As String, defaultValue As UInt32, Optional binding As String = "", Optional unit As String = "") As ClassProperty
        ' pType.UInteger resolves to the same UInt32 type as AddUInt32 uses, but these overloads
        ' also accept a unit and an input type.
        Return AddProp(m_TagProps, name, displayName, description, pType.UInteger, defaultValue, Nothing, binding, unit)
    End Function

    Friend Function AddUInt(name As String, displayName As String, description As String, defaultValue As UInt32, inputType As ePropInputType, Optional binding As String = "", Optional unit As String = "") As ClassProperty
        Return AddProp(m_TagProps, name, displayName, description, pType.UInteger, defaultValue, inputType, binding, unit)
    End Function


    ''' <summary>
    ''' Builds an enum-like property from plain strings, laid out as consecutive triples of ordinal,
    ''' text and selected flag. For example, {"A","B"} with SelectedItem "B" gives
    ''' {"0","A","0","1","B","1"}. Every string equal to SelectedItem is flagged, so duplicates can
    ''' yield several "1" flags. The integer ordinals and flags are converted implicitly into the
    ''' String array.
    ''' </summary>
    Public Function CreateDelayedEnumProp(ControlName As String, EnumStrings As String(), SelectedItem As String) As ClassProperty

        Dim NewProp As New ClassProperty
        Dim Index As Integer
        Dim Value = 0
        ' Three slots per string. An empty EnumStrings gives Dim TempArr(-1), which is a
        ' zero-length array.
        Dim TempArr(EnumStrings.Length * 3 - 1) As String

        NewProp.PropName = ControlName
        NewProp.PropType = GetType(System.Linq.Enumerable)
        NewProp.PropInputType = Nothing

        For Each EnumString In EnumStrings
            TempArr(Index) = Value
            Index += 1
            TempArr(Index) = EnumString
            Index += 1
            If EnumString = SelectedItem Then
                TempArr(Index) = 1
            Else
                TempArr(Index) = 0
            End If
            Index += 1
            Value += 1
        Next

        NewProp.PropValue = TempArr

        Return NewProp

    End Function

    ''' <summary>
    ''' Produces one of two shapes. With UseProtobuf, it returns one BrilaRel.OAS_Property per input
    ''' property. Otherwise, it fills parallel column arrays indexed by Loc. All arrays are sized to
    ''' Props.Count, and Loc advances once per property, so position i in every column describes
    ''' Props(i).
    ''' </summary>
    Public Function ConvertPropertiesToArray(Props As List(Of ClassProperty), Version As Int32, UseProtobuf As Boolean) As Object
        Dim TempProp As New ClassProperty
        Dim PropName(Props.Count - 1) As String
        Dim PropDescription(Props.Count - 1) As String
        Dim PropHelp(Props.Count - 1) As String
        Dim PropType(Props.Count - 1) As Type
        Dim PropTypeString(Props.Count - 1) As String
        Dim PropValue(Props.Count - 1) As Object
        Dim PropInputType(Props.Count - 1) As ePropInputType
        Dim PropBinding(Props.Count - 1) As String
        Dim PropEnumValues() As String
        Dim PropUnits(Props.Count - 1) As String
        Dim OPCPropertyList(Props.Count - 1) As BrilaRel.OAS_Property
        Dim Loc As Integer

        ' The TempProp created by New above is replaced by the loop variable on the first
        ' iteration.
        For Each TempProp In Props
            Dim OPCProp As New BrilaRel.OAS_Property

            If UseProtobuf Then
                OPCProp.Name = TempProp.PropName
                OPCProp.Description = TempProp.PropDescription
                OPCProp.Help = TempProp.PropHelp
                OPCProp.InputType = TempProp.PropInputType
                OPCProp.Binding = TempProp.PropBinding
                OPCProp.Units = TempProp.PropUnits
            Else
                PropName(Loc) = TempProp.PropName
                PropDescription(Loc) = TempProp.PropDescription
                PropHelp(Loc) = TempProp.PropHelp
                PropInputType(Loc) = TempProp.PropInputType
                PropBinding(Loc) = TempProp.PropBinding
                PropUnits(Loc) = TempProp.PropUnits
            End If
            ' Any property whose value is a real enum, such as one added by the generic AddEnum,
            ' is sent as an Enumerable triples array regardless of its stored PropType.
            If TypeOf TempProp.PropValue Is [Enum] Then

                Dim OASType = TempProp.PropValue.GetType()
                Dim test = OASType.GetMembers(BindingFlags.Static Or BindingFlags.Public)

                ' For an enum type, the public static fields are exactly its named members, in
                ' declaration order.
                Dim OASEnumNames = OASType.GetFields(BindingFlags.Static Or BindingFlags.Public)
                Dim val As String = TempProp.PropValue.ToString()

                ' ReDim Preserve allocates a new array, so the arrays already stored for earlier
                ' enum properties are not overwritten by later ones. Every slot of the new array
                ' is rewritten by the loop below.
                ReDim Preserve PropEnumValues(OASEnumNames.Length * 3 - 1)
                Dim Index As Int32 = 0
                For Each OASEnumName In OASEnumNames

                    ' For a hypothetical enum {Low = 0, High = 1} holding High, this yields
                    ' {"0","Low","0","1","High","1"}. The raw value is the underlying number,
                    ' formatted with the invariant culture.
                    PropEnumValues(Index) = Convert.ToString(OASEnumName.GetRawConstantValue, CultureInfo.InvariantCulture)
                    PropEnumValues(Index + 1) = OASEnumName.Name.ToString()
                    ' The match is by member name against ToString. A combined flags value such as
                    ' "Low, High" matches no single name and leaves every flag "0".
                    If OASEnumName.Name.ToString() = val Then
                        PropEnumValues(Index + 2) = "1"
                    Else
                        PropEnumValues(Index + 2) = "0"
                    End If

                    Index += 3

                Next

                If UseProtobuf Then
                    OPCProp.PropertyType = GetType(System.Linq.Enumerable).ToString()
                    OPCProp.OASValue = New BrilaRel.OAS_Value(PropEnumValues)
                Else
                    PropType(Loc) = GetType(System.Linq.Enumerable)
                    PropValue(Loc) = PropEnumValues
                End If

            Else
                If UseProtobuf Then
                    ' Only entries with no type, such as "<Tab>" markers from BeginTab, are given
                    ' the literal "blank".
                    If TempProp.PropType Is Nothing Then
                        OPCProp.PropertyType = "blank"
                    Else
                        OPCProp.PropertyType = TempProp.PropType.ToString
                    End If
                    OPCProp.OASValue = New BrilaRel.OAS_Value(TempProp.PropValue)
                Else
                    PropType(Loc) = TempProp.PropType
                    PropValue(Loc) = TempProp.PropValue
                End If
            End If

            ' Type names as strings are computed only for version 2 and above in array mode. Older
            ' versions receive Type objects in slot 3 instead.
            If Version >= 2 AndAlso UseProtobuf = False Then
                If PropType(Loc) Is Nothing Then
                    PropTypeString(Loc) = "blank"
                Else
                    PropTypeString(Loc) = PropType(Loc).ToString()
                End If
            End If

            If UseProtobuf Then
                OPCPropertyList(Loc) = OPCProp
            End If

            Loc += 1
        Next

        If UseProtobuf Then
            Return OPCPropertyList
        Else
            ' The array has nine slots. Indexes 0 to 7 hold name, description, help, type, value,
            ' input type, binding and units, and index 8 is left Nothing.
            Dim RetVal(8) As Object
            RetVal(0) = PropName
            RetVal(1) = PropDescription
            RetVal(2) = PropHelp
            If Version >= 2 Then
                RetVal(3) = PropTypeString
            Else
                RetVal(3) = PropType
            End If
            RetVal(4) = PropValue
            RetVal(5) = PropInputType
            RetVal(6) = PropBinding
            RetVal(7) = PropUnits
            Return RetVal
        End If

    End Function

    ''' <summary>
    ''' Both arrays get one extra slot to make room for the optional leading "Success" pair. Each
    ''' skipped "&lt;Tab&gt;" entry or failed property leaves one more unused slot at the end. For
    ''' example, three properties including one "&lt;Tab&gt;", with AddSucess True, give four slots:
    ''' "Success", two pairs, and a trailing Nothing.
    ''' </summary>
    Public Function ConvertPropertiesToNamesAndValues(Props As List(Of ClassProperty), AddSucess As Boolean) As Object()
        Dim CurProp As ClassProperty
        Dim RetVal1(Props.Count) As String
        Dim RetVal2(Props.Count) As Object
        Dim Loc As Int32 = 0

        If AddSucess Then
            RetVal1(0) = "Success"
            RetVal2(0) = "Success"
            Loc += 1
        End If

        For Each CurProp In Props
            ' Any exception drops that property silently. RetVal1(Loc) may already hold its name,
            ' but Loc is not advanced, so the next property overwrites that slot.
            Try
                If CurProp.PropName = "<Tab>" Then
                    Continue For
                End If
                RetVal1(Loc) = CurProp.PropName
                If TypeOf CurProp.PropValue Is [Enum] Then
                    ' Enum member names encode spaces as "_x_", so
                    ' AEAlarmGroupSources.Alarm_x_Source becomes "Alarm Source".
                    RetVal2(Loc) = CurProp.PropValue.ToString().Replace("_x_", " ")
                ElseIf CurProp.PropType Is Nothing Then
                    RetVal2(Loc) = CurProp.PropValue
                ElseIf CurProp.PropType.Name = "Enumerable" Then
                    If CurProp.PropValue Is Nothing Then
                        RetVal2(Loc) = ""
                    ElseIf CurProp.PropValue.GetType Is GetType(String) Then
                        RetVal2(Loc) = CurProp.PropValue
                    Else
                        Dim Vals() As String = CurProp.PropValue
                        ' Returns the text of the first triple flagged "1". For
                        ' {"0","A","0","1","B","1"}, I = 1 matches and the result is "B". If no
                        ' triple is flagged, the value slot stays Nothing.
                        For I As Int32 = 0 To Vals.Length \ 3 - 1
                            If Vals((I * 3) + 2) = "1" Then
                                RetVal2(Loc) = Vals((I * 3) + 1).Replace("_x_", " ")
                                Exit For
                            End If
                        Next
                    End If
                Else
                    RetVal2(Loc) = CurProp.PropValue
                End If
                Loc += 1
            Catch ex As Exception

            End Try
        Next

        ' Index 0 holds the names and index 1 the values, in matching positions.
        Return {RetVal1, RetVal2}

    End Function

    ''' <summary>
    ''' Appends the fields to m_TagProps without clearing it, so each call adds another full set
    ''' after whatever the list already holds. The Visibility strings refer by name to other entries
    ''' here (ClassicOPC, OPCUAAuthenticationType, AlarmGroupSource), so renaming one of those
    ''' entries leaves the strings pointing at the old name.
    ''' </summary>
    Public Function GetDefaultAlarmAndEventsConfig() As List(Of ClassProperty)

        AddBool("ClassicOPC", "Classic OPC", "Enable to define Classic OPC Alarm and Events server connection.  Disable to define OPC UA Alarm and Conditions server connection.", False)
        AddStr("Name", "Name", "The name used to identify the server connection.", "Visible,!ClassicOPC.IsChecked")
        AddStr("OPCClassicServer", "OPC Server", "Browse for the classic OPC Alarm and Events server.", ePropInputType.CAEventBrowser, "Visible,ClassicOPC.IsChecked")
        AddStr("OPCUAServerURL", "OPC UA Server Url", "The OPC UA Server to connect to.", "Visible,!ClassicOPC.IsChecked")
        AddStr("OPCUAEndPoint", "Security Profile", "The OPC UA EndPoint to connect to.", ePropInputType.OPCUAEndPoints, "Visible,!ClassicOPC.IsChecked")
        ' The generic AddEnum stores the enum type and boxed value, which ConvertPropertiesToArray
        ' expands into member triples.
        AddEnum(Of OPCUAAuthenticationTypes)("OPCUAAuthenticationType", "Authentication", "The authentication type to use in the OPC UA connection.", OPCUAAuthenticationTypes.Anonymous, "Visible,!ClassicOPC.IsChecked")
        AddStr("OPCUAUsername", "Username", "The user name for OPC UA server authentication.", "Visible,!ClassicOPC.IsChecked & OPCUAAuthenticationType.Username")
        AddStr("OPCUAPassword", "Password", "The password for OPC UA server authentication.", ePropInputType.Password, "Visible,!ClassicOPC.IsChecked & OPCUAAuthenticationType.Username")
        AddStr("OPCUAPFXCertificateFilePath", "PFX Certificate File", "The file path for the pfx certificate file to load.", ePropInputType.FileName, "Visible,!ClassicOPC.IsChecked & OPCUAAuthenticationType.Certificate")
        AddStr("OPCUAPFXCertificatePassword", "PFX Certificate Password", "The password for the pfx certificate file to load.", ePropInputType.Password, "Visible,!ClassicOPC.IsChecked & OPCUAAuthenticationType.Certificate")
        AddBool("OPCUAUseSecurity", "Enable Security", "Enable this property for the most secure connection to the server.", False, "Visible,!ClassicOPC.IsChecked")
        AddStr("OPCUADomainNameSecurityOverride", "Domain Name Override", "Override the domain name when best security is enabled.", "Visible,!ClassicOPC.IsChecked")
        AddBool("AllowInvalidCertificate", "Allow Invalid Certificate", "Overrides security verification on certificate that is invalid from a server.", False, "Visible,!ClassicOPC.IsChecked")
        AddEnum(Of OPCUAIDTypes)("IdType", "Id Type", "OPC UA Id Type.", OPCUAIDTypes.Numeric, "Visible,!ClassicOPC.IsChecked")
        AddStr("NodeId", "Node Id", "OPC UA Node Id.  Set to 2253 for Server object.", "2253", "Visible,!ClassicOPC.IsChecked")
        AddUShort("NamespaceIndex", "Namespace Index", "OPC UA Namespace Index.  Set to 0 for Server object.", 0, "Visible,!ClassicOPC.IsChecked")
        AddEnum(Of AEAlarmGroupSources)("AlarmGroupSource", "Alarm Group Source", "The Alarm Group can be a static string defined in the Static Alarm Group or dynamic set by the information from alarm received.", AEAlarmGroupSources.Alarm_x_Source, "Visible,!ClassicOPC.IsChecked")
        ' "Static_x_Name" is written in the enum's member-name form, which
        ' ConvertPropertiesToNamesAndValues would show as "Static Name".
        AddStr("AlarmGroupStaticName", "Static Alarm Group", "The Alarm Group to set for each alarm received when the Alarm Group Source is set to Static Name.", "OPC Alarm And Event", "Visible,!ClassicOPC.IsChecked & AlarmGroupSource.Static_x_Name")
        AddEnum(Of AEAlarmTypes)("AlarmType", "Alarm Type", "The alarm type to use when posting as an alarm.", AEAlarmTypes.Digital, "Visible,!ClassicOPC.IsChecked")
        AddBool("IncludeSourceNameInAlarmText", "Include Source Name In Alarm", "Include the source name in alarm text.", True, "Visible,!ClassicOPC.IsChecked")
        AddBool("IncludeConditionNameInAlarmText", "Include Condition Name In Alarm", "Include the condition name in alarm text.", True, "Visible,!ClassicOPC.IsChecked")
        AddBool("IncludeMessageInAlarmText", "Include Message In Alarm", "Include the message in alarm text.", True, "Visible,!ClassicOPC.IsChecked")
        AddBool("IncludeCurrentStateInAlarmText", "Include Current State In Alarm", "Include the current state in alarm text.", True, "Visible,!ClassicOPC.IsChecked")
        AddBool("IncludeSourceNameInDocument", "Include Source Name In Document", "Include the source name in doucment field.", False, "Visible,!ClassicOPC.IsChecked")
        AddBool("IncludeConditionNameInDocument", "Include Condition In Document", "Include the condition name in document field.", False, "Visible,!ClassicOPC.IsChecked")
        AddBool("ConditionRefresh", "Condition Refresh", "Makes call on connection to obtain all retained alarms from server.", False, "Visible,!ClassicOPC.IsChecked")
        ' No default is given, so AttributesToLog starts as Nothing.
        AddStrArr("AttributesToLog", "Attributes for Comment", "Attributes to include for alarm comment.", ePropInputType.CAEventAttributes, "Visible,ClassicOPC.IsChecked")
        ' Nothing is passed for inputType so that this six-argument call matches the overload with
        ' an explicit input type, which gives the enum's zero value. The display name contains a
        ' CR/LF line break.
        AddBool("ClassicIncludeBlankConditions", "Include Blank Conditions and" & vbCrLf & "SubConditions in AlarmID", "When a condition or subcondition is blank, still include it as an empty segment when building the AlarmID (keeps the AlarmID format consistent).", True, Nothing, "Visible,ClassicOPC.IsChecked")
        AddBool("OPCUAIncludeEvents", "Include Events", "Subscribe to OPC UA events from the server in addition to alarm conditions.", True, "Visible,!ClassicOPC.IsChecked")

        ' Returns the shared field itself, including any entries that were added before this call.
        Return m_TagProps

    End Function

End Class
