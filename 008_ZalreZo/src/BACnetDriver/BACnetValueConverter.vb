' Converts values between the BACnet stack's decoded BacnetValue lists and OAS tag values, in both
' directions, using shared members only and the invariant culture throughout. Reads enter at
' ToOasValue, which hands the list to ConvertValues; that rejects errors, renders multi-element
' lists as JSON text, and sends a single value by its application tag to Numeric, to the date
' helpers or to ToText. Writes enter at ToBacnetValue, which takes the BACnet tag from the object
' type for two property identifiers and otherwise from the tag last seen on a read. The JSON
' builders recurse through nested lists and COV subscriptions.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Text
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO.BACnet

Namespace BACnetDriver

   Public NotInheritable Class BACnetValueConverter

      ''' <summary>
      ''' Exact double for 2^63. Long.MaxValue is 2^63-1, which has no exact double, so the Integer
      ''' range test keeps the upper bound exclusive.
      ''' </summary>
      Private Const TwoPow63 As Double = 9.223372036854776E+18 ' 2 ^ 63
      ''' <summary>
      ''' Every parse and format uses this, so "." is the decimal point and month names are English
      ''' whatever the machine's locale.
      ''' </summary>
      Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

      ''' <summary>
      ''' Private so the class is never instantiated; every member is Shared.
      ''' </summary>
      Private Sub New()
      End Sub

      ''' <summary>
      ''' Checks whether <paramref name="v"/> is a BACnet <c>Error</c> return,
      ''' which most stacks hand back as a value carrying a <see cref="BacnetError"/>.
      ''' </summary>
      Public Shared Function IsErrorValue(v As BacnetValue, ByRef description As String) As Boolean
         ' Cleared first so a False return never leaves a caller's old text in place.
         description = ""
         ' Any tag other than ERROR returns False, whatever the value object holds.
         If v.Tag <> BacnetApplicationTags.BACNET_APPLICATION_TAG_ERROR Then Return False
         If TypeOf v.Value Is BacnetError Then
            Dim e As BacnetError = CType(v.Value, BacnetError)
            ' Joins the enum names of class and code with " / ". An ERROR tag without a
            ' BacnetError object gets the generic text instead.
            description = e.error_class.ToString() & " / " & e.error_code.ToString()
         Else
            description = "BACnet error"
         End If
         Return True
      End Function

      ''' <summary>Converts a decoded BACnet value list into an OAS data value.</summary>
      Public Shared Function ToOasValue(values As IList(Of BacnetValue), target As BACnetTargetType) As BACnetConversionResult
         ' A Nothing list and an empty list are told apart: only the empty one can still succeed.
         If values Is Nothing Then Return BACnetConversionResult.Bad("device returned no value", -1)
         If values.Count = 0 Then
            ' An empty list carries no values; a String tag gets an empty JSON array.
            If target = BACnetTargetType.String OrElse target = BACnetTargetType.Other Then _
               Return New BACnetConversionResult("[]", -1, True, "")
            Return BACnetConversionResult.Bad("property is an empty list; use a String tag", -1)
         End If
         ' Captured before the Try so the Catch can name the first element's tag.
         Dim first As BacnetValue = values(0)
         Try
            Return ConvertValues(values, target)
         Catch ex As Exception
            ' Any exception from the Convert calls, such as FormatException, InvalidCastException
            ' or OverflowException, comes back as a Bad result carrying the first element's tag
            ' number, so callers never need their own handler.
            Return BACnetConversionResult.Bad("cannot convert " & TagName(first.Tag) & " value: " & ex.Message, CInt(first.Tag))
         End Try
      End Function

      ''' <summary>Core conversion of a decoded value list.</summary>
      Private Shared Function ConvertValues(values As IList(Of BacnetValue), target As BACnetTargetType) As BACnetConversionResult
         Dim desc As String = ""
         ' Only the first element is checked for an error, and the list is assumed non-empty;
         ' ToOasValue guarantees that before calling.
         If IsErrorValue(values(0), desc) Then Return BACnetConversionResult.Bad("device returned error " & desc, CInt(values(0).Tag))

         ' A multi element value goes whole to a String tag as a JSON array string;
         ' a number tag needs a single value.
         If values.Count > 1 Then
            ' The whole list becomes JSON text, e.g. two REALs 1.5 and 2 give "[1.5,2]", tagged
            ' with the first element's tag number.
            If target = BACnetTargetType.String OrElse target = BACnetTargetType.Other Then Return New BACnetConversionResult(ToJsonArray(values), CInt(values(0).Tag), True, "")
            Return BACnetConversionResult.Bad("property is an array; set Array Index or use a String tag", CInt(values(0).Tag))
         End If

         Dim v As BacnetValue = values(0)
         Dim tagNum As Integer = CInt(v.Tag)
         Select Case v.Tag
            Case BacnetApplicationTags.BACNET_APPLICATION_TAG_NULL
               ' NULL never succeeds, whatever the target type.
               Return BACnetConversionResult.Bad("device returned NULL", tagNum)

            Case BacnetApplicationTags.BACNET_APPLICATION_TAG_BOOLEAN
               ' Booleans reach Numeric as 1.0 or 0.0, with "True" or "False" as the text a String
               ' tag would get.
               Dim b As Boolean = Convert.ToBoolean(v.Value, Inv)
               Return Numeric(If(b, 1.0, 0.0), target, v.Tag, b.ToString())

            Case BacnetApplicationTags.BACNET_APPLICATION_TAG_UNSIGNED_INT,
                 BacnetApplicationTags.BACNET_APPLICATION_TAG_SIGNED_INT,
                 BacnetApplicationTags.BACNET_APPLICATION_TAG_ENUMERATED
               ' Integers and enumerations are widened to Double. The text comes from the raw
               ' value, so a String tag keeps the full digits even where the double cannot.
               Return Numeric(Convert.ToDouble(v.Value, Inv), target, v.Tag, Convert.ToString(v.Value, Inv))

            Case BacnetApplicationTags.BACNET_APPLICATION_TAG_REAL,
                 BacnetApplicationTags.BACNET_APPLICATION_TAG_DOUBLE
               Dim d As Double = ToDouble(v.Value)
               Return Numeric(d, target, v.Tag, d.ToString("R", Inv))

            Case BacnetApplicationTags.BACNET_APPLICATION_TAG_DATE,
                 BacnetApplicationTags.BACNET_APPLICATION_TAG_TIME,
                 BacnetApplicationTags.BACNET_APPLICATION_TAG_DATETIME,
                 BacnetApplicationTags.BACNET_APPLICATION_TAG_TIMESTAMP
               ' A DateTime target succeeds only when TryToDate finds a complete instant; the
               ' failure message embeds ToText's rendering.
               If target = BACnetTargetType.DateTime Then
                  Dim dt As DateTime
                  If TryToDate(v.Value, dt) Then Return New BACnetConversionResult(CObj(dt), tagNum, True, "")
                  Return BACnetConversionResult.Bad("cannot convert " & TagName(v.Tag) & " " & ToText(v) & " to a DateTime", tagNum)
               End If
               ' Other is treated like String here, as in every branch of ConvertValues.
               If target = BACnetTargetType.String OrElse target = BACnetTargetType.Other Then Return New BACnetConversionResult(ToText(v), tagNum, True, "")
               Return BACnetConversionResult.Bad(TagName(v.Tag) & " needs a String or DateTime tag", tagNum)

            Case Else
               ' Octet String, Character String, Bit String and all other types
               If target = BACnetTargetType.String OrElse target = BACnetTargetType.Other Then Return New BACnetConversionResult(ToText(v), tagNum, True, "")
               Return BACnetConversionResult.Bad(TagName(v.Tag) & " needs a String tag", tagNum)
         End Select
      End Function

      ''' <summary>Converts a device number into an OAS value of the <paramref name="target"/> type.</summary>
      Private Shared Function Numeric(d As Double, target As BACnetTargetType, tag As BacnetApplicationTags, text As String) As BACnetConversionResult
         Dim tagNum As Integer = CInt(tag)
         Select Case target
            Case BACnetTargetType.Boolean
               ' NaN is the only number refused for Boolean; any other non-zero value, including
               ' infinity, reads as True.
               If Double.IsNaN(d) Then Return BACnetConversionResult.Bad(TagName(tag) & " value NaN does not fit a Boolean tag", tagNum)
               Return New BACnetConversionResult(CObj(d <> 0), tagNum, True, "")
            Case BACnetTargetType.Integer
               ' Halves round away from zero: 2.5 gives 3 and -2.5 gives -3.
               Dim r As Double = Math.Round(d, MidpointRounding.AwayFromZero)
               ' Written with Not so that NaN, which fails both comparisons, is refused too.
               ' Infinities and anything at or above 2^63 fail, so CLng never overflows.
               If Not (r >= -TwoPow63) OrElse Not (r < TwoPow63) Then Return BACnetConversionResult.Bad(TagName(tag) & " value " & text & " does not fit an Integer tag", tagNum)
               Return New BACnetConversionResult(CObj(CLng(r)), tagNum, True, "")
            ' Other gets the raw double here, while the date branch and the Else branch above give
            ' it text.
            Case BACnetTargetType.Double, BACnetTargetType.Other
               Return New BACnetConversionResult(CObj(d), tagNum, True, "")
            Case BACnetTargetType.String
               Return New BACnetConversionResult(text, tagNum, True, "")
            Case Else
               ' Reached for a DateTime target and any other target value not listed.
               Return BACnetConversionResult.Bad(TagName(tag) & " value cannot fill a DateTime tag", tagNum)
         End Select
      End Function

      ''' <summary>Reads a decoded REAL as a double.</summary>
      Private Shared Function ToDouble(raw As Object) As Double
         If TypeOf raw Is Single Then
            Dim f As Single = CSng(raw)
            ' A finite Single goes through its shortest round-trip text, so 0.1F becomes the
            ' double 0.1 instead of the widened 0.100000001490116.
            If Single.IsFinite(f) Then Return Double.Parse(f.ToString("R", Inv), NumberStyles.Float, Inv)
            ' NaN and the infinities widen directly and keep their value.
            Return f
         End If
         ' Any other type, such as a boxed Double or an integer, goes through Convert with
         ' invariant parsing if it is text.
         Return Convert.ToDouble(raw, Inv)
      End Function

      Private Shared Function TagName(tag As BacnetApplicationTags) As String
         ' Strips the library's enum prefix, e.g. BACNET_APPLICATION_TAG_REAL gives "REAL".
         Return tag.ToString().Replace("BACNET_APPLICATION_TAG_", "")
      End Function

      Private Shared Function ToText(v As BacnetValue) As String
         Dim raw As Object = v.Value
         ' A Nothing value renders as an empty string for every tag.
         If raw Is Nothing Then Return ""
         ' A date or time case whose TryToDate fails falls out of the Select to the generic
         ' handling below, ending in Convert.ToString.
         Select Case v.Tag
            Case BacnetApplicationTags.BACNET_APPLICATION_TAG_DATE
               Dim dt As DateTime
               If TryToDate(raw, dt) Then Return dt.ToString("yyyy-MM-dd", Inv)
            Case BacnetApplicationTags.BACNET_APPLICATION_TAG_TIME
               Dim dt As DateTime
               ' Hundredths come out as two fraction digits, e.g. 13:05:07 with 45 hundredths
               ' gives "13:05:07.45".
               If TryToDate(raw, dt) Then Return dt.ToString("HH:mm:ss.ff", Inv)
            Case BacnetApplicationTags.BACNET_APPLICATION_TAG_DATETIME,
                 BacnetApplicationTags.BACNET_APPLICATION_TAG_TIMESTAMP
               Dim dt As DateTime
               If TryToDate(raw, dt) Then Return dt.ToString("yyyy-MM-dd HH:mm:ss.ff", Inv)
            Case BacnetApplicationTags.BACNET_APPLICATION_TAG_REAL,
                 BacnetApplicationTags.BACNET_APPLICATION_TAG_DOUBLE
               Return ToDouble(raw).ToString("R", Inv)
         End Select
         Dim octets As Byte() = TryCast(raw, Byte())
         ' Bytes become uppercase hex with no separators, e.g. {&H0A, &HFF} gives "0AFF".
         If octets IsNot Nothing Then Return Convert.ToHexString(octets)
         Dim asList As IList(Of BacnetValue) = TryCast(raw, IList(Of BacnetValue))
         ' A list nested in a value is rendered recursively as a JSON array.
         If asList IsNot Nothing Then Return ToJsonArray(asList)
         If TypeOf raw Is BacnetCOVSubscription Then
            Dim fields As New StringBuilder()
            AppendCovSubscription(fields, DirectCast(raw, BacnetCOVSubscription))
            Return fields.ToString()
         End If
         Return Convert.ToString(raw, Inv)
      End Function

      ''' <summary>
      ''' Reads a BACnet date or date time value as a <see cref="DateTime"/>.
      ''' </summary>
      Private Shared Function TryToDate(raw As Object, ByRef result As DateTime) As Boolean
         result = DateTime.MinValue
         If raw Is Nothing Then Return False
         ' A value that the stack already decoded to DateTime is taken as it is.
         If TypeOf raw Is DateTime Then
            result = CType(raw, DateTime)
            Return True
         End If
         If TypeOf raw Is BacnetDate Then Return TryFromBacnetDate(CType(raw, BacnetDate), result)
         If TypeOf raw Is BacnetTime Then
            Dim t As TimeSpan
            If Not TryFromBacnetTime(CType(raw, BacnetTime), t) Then Return False
            ' A bare time is placed on DateTime.MinValue's day, so only the time-of-day part means
            ' anything.
            result = DateTime.MinValue.Add(t)
            Return True
         End If
         If TypeOf raw Is BacnetDateTime Then
            Dim dt As BacnetDateTime = CType(raw, BacnetDateTime)
            Dim d As DateTime, t As TimeSpan
            ' Both halves must be valid; one bad part fails the whole value.
            If Not TryFromBacnetDate(dt.Date, d) OrElse Not TryFromBacnetTime(dt.Time, t) Then Return False
            result = d.Add(t)
            Return True
         End If
         If TypeOf raw Is BacnetGenericTime Then
            ' A partial time (unknown components) has no single instant.
            Dim generic As BacnetGenericTime = CType(raw, BacnetGenericTime)
            If generic.PartialTime.HasValue Then Return False
            ' Only DATETIME and TIME stamps carry a clock value; any other stamp tag is refused.
            If generic.Tag <> BacnetTimestampTags.TIME_STAMP_DATETIME AndAlso
               generic.Tag <> BacnetTimestampTags.TIME_STAMP_TIME Then Return False
            result = generic.Time
            Return True
         End If
         Dim s As String = TryCast(raw, String)
         ' As a last resort a string is parsed with the invariant culture; any other type fails.
         Return s IsNot Nothing AndAlso DateTime.TryParse(s, Inv, DateTimeStyles.None, result)
      End Function

      Private Shared Function TryFromBacnetDate(d As BacnetDate, ByRef result As DateTime) As Boolean
         result = DateTime.MinValue
         ' Year 255 and months outside 1 to 12 are refused before the DateTime constructor could
         ' throw.
         If d.year = 255 OrElse d.month < 1 OrElse d.month > 12 OrElse d.day < 1 Then Return False
         ' The stored year counts from 1900, e.g. 100 gives 2000.
         Dim yyyy As Integer = 1900 + d.year
         ' Checks the day against the real month length, so February 30 or April 31 is refused
         ' rather than throwing.
         If d.day > DateTime.DaysInMonth(yyyy, d.month) Then Return False
         result = New DateTime(yyyy, d.month, d.day)
         Return True
      End Function

      Private Shared Function TryFromBacnetTime(t As BacnetTime, ByRef result As TimeSpan) As Boolean
         result = TimeSpan.Zero
         ' Any hour, minute or second above its clock range fails the whole time.
         If t.hour > 23 OrElse t.minute > 59 OrElse t.second > 59 Then Return False
         ' Hundredths above 99 are dropped to 0 rather than failing the time.
         Dim hh As Integer = If(t.hundredths <= 99, CInt(t.hundredths), 0)
         ' Hundredths become milliseconds, e.g. 45 hundredths give 450 ms.
         result = New TimeSpan(0, t.hour, t.minute, t.second, hh * 10)
         Return True
      End Function

      ''' <summary>Serializes a decoded value list as a JSON array string.</summary>
      Private Shared Function ToJsonArray(values As IList(Of BacnetValue)) As String
         Dim sb As New StringBuilder()
         AppendJsonArray(sb, values)
         Return sb.ToString()
      End Function

      Private Shared Sub AppendJsonArray(sb As StringBuilder, values As IList(Of BacnetValue))
         ' Writes straight into the shared builder so nested lists and COV objects can recurse
         ' without building new strings.
         sb.Append("["c)
         For i As Integer = 0 To values.Count - 1
            If i > 0 Then sb.Append(","c)
            Dim e As BacnetValue = values(i)
            Select Case e.Tag
               Case BacnetApplicationTags.BACNET_APPLICATION_TAG_NULL
                  sb.Append("null")
               Case BacnetApplicationTags.BACNET_APPLICATION_TAG_BOOLEAN
                  ' JSON needs lowercase true and false, unlike Boolean.ToString.
                  sb.Append(If(Convert.ToBoolean(e.Value, Inv), "true", "false"))
               Case BacnetApplicationTags.BACNET_APPLICATION_TAG_UNSIGNED_INT,
                    BacnetApplicationTags.BACNET_APPLICATION_TAG_SIGNED_INT,
                    BacnetApplicationTags.BACNET_APPLICATION_TAG_ENUMERATED,
                    BacnetApplicationTags.BACNET_APPLICATION_TAG_REAL,
                    BacnetApplicationTags.BACNET_APPLICATION_TAG_DOUBLE
                  AppendJsonNumber(sb, ToDouble(e.Value))
               Case Else
                  Dim nested As IList(Of BacnetValue) = TryCast(e.Value, IList(Of BacnetValue))
                  If nested IsNot Nothing Then
                     AppendJsonArray(sb, nested)
                  ElseIf TypeOf e.Value Is BacnetCOVSubscription Then
                     AppendCovSubscription(sb, DirectCast(e.Value, BacnetCOVSubscription))
                  Else
                     ' Anything else, such as strings, dates and octets, is written as a quoted
                     ' string of its ToText rendering.
                     AppendJsonString(sb, ToText(e))
                  End If
            End Select
         Next i
         sb.Append("]"c)
      End Sub

      ''' <summary>
      ''' Serializes a COV subscription value: the BACnet address of the recipient
      ''' device, its process identifier, the monitored object and property, the
      ''' arrayIndex of the monitored property reference, the confirmed flag, and
      ''' the remaining lifetime and increment.
      ''' </summary>
      Private Shared Sub AppendCovSubscription(sb As StringBuilder, s As BacnetCOVSubscription)
         sb.Append("{""recipient"":")
         AppendJsonString(sb, RecipientText(s.Recipient))
         sb.Append(",""processId"":").Append(s.subscriptionProcessIdentifier.ToString(Inv))
         sb.Append(",""object"":")
         ' The identifier's own ToString is quoted, so its exact shape comes from the library
         ' type.
         AppendJsonString(sb, s.monitoredObjectIdentifier.ToString())
         sb.Append(",""property"":").Append(s.monitoredProperty.propertyIdentifier.ToString(Inv))
         ' UInteger.MaxValue marks "no array index", so the key is left out rather than printed
         ' with that number.
         If s.monitoredProperty.propertyArrayIndex <> UInteger.MaxValue Then
            sb.Append(",""arrayIndex"":").Append(s.monitoredProperty.propertyArrayIndex.ToString(Inv))
         End If
         sb.Append(",""confirmed"":").Append(If(s.IssueConfirmedNotifications, "true", "false"))
         sb.Append(",""timeRemaining"":").Append(s.TimeRemaining.ToString(Inv))
         ' A zero increment is left out entirely, so readers must treat a missing covIncrement as
         ' zero.
         If s.COVIncrement <> 0F Then
            sb.Append(",""covIncrement"":")
            AppendJsonNumber(sb, Double.Parse(s.COVIncrement.ToString("R", Inv), Inv))
         End If
         sb.Append("}"c)
      End Sub

      ''' <summary>
      ''' Renders the COV recipient address. A remote recipient is shown as its
      ''' network number and the hexadecimal MAC address.
      ''' </summary>
      Private Shared Function RecipientText(address As BacnetAddress) As String
         If address Is Nothing Then Return ""
         ' A remote network station is shown as network number and hexadecimal
         ' address; otherwise BacnetAddress.ToString() applies.
         If address.net <> 0 Then
            ' e.g. network 5 with address bytes {&H0A, &H01} gives "5:0A01"; a missing address
            ' gives "5:".
            Dim mac As String = If(address.adr Is Nothing, "", Convert.ToHexString(address.adr))
            Return address.net.ToString(Inv) & ":" & mac
         End If
         Return address.ToString()
      End Function

      Private Shared Sub AppendJsonNumber(sb As StringBuilder, d As Double)
         ' JSON has no NaN or infinity literals, so these are written as quoted invariant text
         ' such as "NaN".
         If Double.IsNaN(d) OrElse Double.IsInfinity(d) Then
            AppendJsonString(sb, d.ToString(Inv))
         Else
            sb.Append(d.ToString("R", Inv))
         End If
      End Sub

      Private Shared Sub AppendJsonString(sb As StringBuilder, s As String)
         sb.Append(""""c)
         For Each c As Char In s
            Select Case c
               ' Quotes and backslashes get a backslash, and the five common control characters
               ' get their short escapes.
               Case """"c : sb.Append("\""")
               Case "\"c : sb.Append("\\")
               Case ControlChars.Lf : sb.Append("\n")
               Case ControlChars.Cr : sb.Append("\r")
               Case ControlChars.Tab : sb.Append("\t")
               Case ControlChars.Back : sb.Append("\b")
               Case ControlChars.FormFeed : sb.Append("\f")
               Case Else
                  If AscW(c) < 32 Then
                     sb.Append("\u").Append(AscW(c).ToString("x4", Inv))
                  Else
                     sb.Append(c)
                  End If
            End Select
         Next c
         sb.Append(""""c)
      End Sub

      ''' <summary>
      ''' True when the write type of Present_Value or Relinquish_Default is fixed
      ''' by the object type rather than by the last read: analog, binary and
      ''' multi-state objects always write REAL, ENUMERATED and UNSIGNED_INT.
      ''' </summary>
      Public Shared Function UsesObjectTypeRule(objectType As BacnetObjectTypes, propertyId As UInteger) As Boolean
         ' Only the two property identifiers 85 and 104 can use the object-type rule; every other
         ' property returns False at once.
         If propertyId <> 85UI AndAlso propertyId <> 104UI Then Return False
         Return ObjectTypeWriteTag(objectType).HasValue
      End Function

      Private Shared Function ObjectTypeWriteTag(objectType As BacnetObjectTypes) As BacnetApplicationTags?
         ' Nine object types map to a fixed tag; Nothing for any other type sends writes to the
         ' last-observed-tag path.
         Select Case objectType
            Case BacnetObjectTypes.OBJECT_ANALOG_INPUT, BacnetObjectTypes.OBJECT_ANALOG_OUTPUT, BacnetObjectTypes.OBJECT_ANALOG_VALUE
               Return BacnetApplicationTags.BACNET_APPLICATION_TAG_REAL
            Case BacnetObjectTypes.OBJECT_BINARY_INPUT, BacnetObjectTypes.OBJECT_BINARY_OUTPUT, BacnetObjectTypes.OBJECT_BINARY_VALUE
               Return BacnetApplicationTags.BACNET_APPLICATION_TAG_ENUMERATED
            Case BacnetObjectTypes.OBJECT_MULTI_STATE_INPUT, BacnetObjectTypes.OBJECT_MULTI_STATE_OUTPUT, BacnetObjectTypes.OBJECT_MULTI_STATE_VALUE
               Return BacnetApplicationTags.BACNET_APPLICATION_TAG_UNSIGNED_INT
            Case Else
               Return Nothing
         End Select
      End Function

      ''' <summary>
      ''' Builds the BACnet value for a write of <paramref name="value"/>.
      ''' </summary>
      Public Shared Function ToBacnetValue(value As Object, objectType As BacnetObjectTypes,
                                           lastObservedTag As BacnetApplicationTags?,
                                           Optional propertyId As UInteger = 85UI) As BacnetValue
         ' DBNull is refused like Nothing, so an empty OAS value never reaches a device.
         If value Is Nothing OrElse TypeOf value Is System.DBNull Then
            Throw New ArgumentNullException("value", "A BACnet write needs a value; an empty value is not written.")
         End If
         If UsesObjectTypeRule(objectType, propertyId) Then
            Select Case ObjectTypeWriteTag(objectType).Value
               Case BacnetApplicationTags.BACNET_APPLICATION_TAG_REAL
                  ' Convert.ToSingle narrows a double, so digits beyond single precision are lost.
                  Return New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_REAL, Convert.ToSingle(value, Inv))
               Case BacnetApplicationTags.BACNET_APPLICATION_TAG_ENUMERATED
                  ' Binary objects write ENUMERATED 1 or 0, taken from ToBool's reading of text,
                  ' numbers and booleans.
                  Return New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_ENUMERATED, If(ToBool(value), CObj(1UI), 0UI))
               Case Else
                  ' Convert.ToUInt32 rounds halves to even (2.5 gives 2, 3.5 gives 4) and throws
                  ' OverflowException for negative values.
                  Return New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_UNSIGNED_INT, Convert.ToUInt32(value, Inv))
            End Select
         End If

         ' Any other object type writes the type last read for this property.
         If Not lastObservedTag.HasValue Then
            ' Without a read the tag is unknown, so the write is refused instead of guessing a
            ' type.
            Throw New InvalidOperationException("The property has not been read yet, so its BACnet data type is unknown; read it once before writing.")
         End If
         Select Case lastObservedTag.Value
            Case BacnetApplicationTags.BACNET_APPLICATION_TAG_BOOLEAN
               Return New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_BOOLEAN, ToBool(value))
            Case BacnetApplicationTags.BACNET_APPLICATION_TAG_UNSIGNED_INT,
                 BacnetApplicationTags.BACNET_APPLICATION_TAG_ENUMERATED
               ' UNSIGNED_INT and ENUMERATED both write a UInt32 under the tag that was last read.
               Return New BacnetValue(lastObservedTag.Value, Convert.ToUInt32(value, Inv))
            Case BacnetApplicationTags.BACNET_APPLICATION_TAG_SIGNED_INT
               Return New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_SIGNED_INT, Convert.ToInt32(value, Inv))
            Case BacnetApplicationTags.BACNET_APPLICATION_TAG_REAL
               Return New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_REAL, Convert.ToSingle(value, Inv))
            Case BacnetApplicationTags.BACNET_APPLICATION_TAG_DOUBLE
               Return New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_DOUBLE, Convert.ToDouble(value, Inv))
            Case BacnetApplicationTags.BACNET_APPLICATION_TAG_CHARACTER_STRING
               Return New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_CHARACTER_STRING, Convert.ToString(value, Inv))
            Case BacnetApplicationTags.BACNET_APPLICATION_TAG_DATE
               ' A date write keeps only the calendar day; any time part is cut.
               Return New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_DATE, ToCalendarDate(value))
            Case BacnetApplicationTags.BACNET_APPLICATION_TAG_TIME
               ' A time write keeps only the time of day, placed on DateTime.MinValue.
               Return New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_TIME, ToTimeOfDay(value))
            Case BacnetApplicationTags.BACNET_APPLICATION_TAG_OCTET_STRING
               Return New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_OCTET_STRING, ToOctets(value))
            Case BacnetApplicationTags.BACNET_APPLICATION_TAG_BIT_STRING
               ' A BacnetBitString passes through unchanged; anything else is trimmed text handed
               ' to the library's parser.
               Return New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_BIT_STRING,
                                      If(TypeOf value Is BacnetBitString, value, BacnetBitString.Parse(Convert.ToString(value, Inv).Trim())))
            Case Else
               ' Every tag not listed, including NULL and ERROR, is refused.
               Throw New NotSupportedException("Writing BACnet " & TagName(lastObservedTag.Value) & " values is not supported.")
         End Select
      End Function

      Private Shared Function ToBool(value As Object) As Boolean
         ' A real Boolean skips all text handling.
         If TypeOf value Is Boolean Then Return CBool(value)
         Dim text As String = Convert.ToString(value, Inv).Trim()
         Dim n As Double
         ' Numeric text wins: "0" and "0.0" are False, "2" and "-1" are True. NaN is skipped here
         ' and then fails the word match below.
         If Double.TryParse(text, NumberStyles.Float, Inv, n) AndAlso Not Double.IsNaN(n) Then Return (n <> 0)
         ' Words match in any letter case after trimming, e.g. "ON" is True.
         Select Case text.ToLowerInvariant()
            Case "true", "active", "on" : Return True
            Case "false", "inactive", "off" : Return False
            Case Else
               Throw New FormatException("'" & text & "' is not a binary value; use true/false, active/inactive, on/off or a number.")
         End Select
      End Function

      Private Shared Function ToCalendarDate(value As Object) As DateTime
         If TypeOf value Is DateTime Then Return CType(value, DateTime).Date
         ' Text is parsed with the invariant culture, which reads "1/2/2000" as month 1, day 2.
         Return DateTime.Parse(Convert.ToString(value, Inv), Inv, DateTimeStyles.None).Date
      End Function

      Private Shared Function ToTimeOfDay(value As Object) As DateTime
         ' A DateTime keeps only its time of day, and a TimeSpan is placed on DateTime.MinValue
         ' unchanged.
         If TypeOf value Is DateTime Then Return DateTime.MinValue.Add(CType(value, DateTime).TimeOfDay)
         If TypeOf value Is TimeSpan Then Return DateTime.MinValue.Add(CType(value, TimeSpan))
         Dim text As String = Convert.ToString(value, Inv).Trim()
         ' A time of day is a clock position, never a calendar day: read "1:05"
         ' as 01:05, not as the month 1, day 5 of the invariant culture.
         Dim tod As TimeSpan
         ' Accepted only when the span is under one day and not negative; other text, including
         ' text without a colon, falls through to DateTime.Parse.
         If text.Contains(":"c) AndAlso TimeSpan.TryParse(text, Inv, tod) AndAlso tod >= TimeSpan.Zero AndAlso tod < TimeSpan.FromDays(1) Then
            Return DateTime.MinValue.Add(tod)
         End If
         ' The fallback keeps only the time part of whatever DateTime.Parse reads and throws
         ' FormatException on text it cannot read.
         Return DateTime.MinValue.Add(DateTime.Parse(text, Inv, DateTimeStyles.None).TimeOfDay)
      End Function

      Private Shared Function ToOctets(value As Object) As Byte()
         Dim raw As Byte() = TryCast(value, Byte())
         ' A byte array is returned as given.
         If raw IsNot Nothing Then Return raw
         ' Dashes, colons and spaces are removed first, so "0A-FF", "0a:ff" and "0A FF" all give
         ' {&H0A, &HFF}; an odd digit count throws FormatException.
         Return Convert.FromHexString(Convert.ToString(value, Inv).Replace("-", "").Replace(":", "").Replace(" ", ""))
      End Function

   End Class

End Namespace
