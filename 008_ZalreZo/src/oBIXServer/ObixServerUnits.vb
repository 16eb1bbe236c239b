' Turns a free-form unit string into an oBIX unit qualifier URI by dictionary lookup alone. UnitOf
' trims the input and first tries the symbol table on that text as is. It then collapses
' whitespace runs to single spaces and tries the word table. The first hit is returned with Prefix
' in front, and a miss in both tables returns Nothing. The two tables are shared by every caller
' and are only read by UnitOf.
Option Strict On
Option Explicit On
Option Infer Off

Namespace oBIXServer

  ''' <summary>Maps engineering-unit symbols and words to oBIX unit qualifiers.</summary>
  ''' <remarks>
  ''' Qualifiers are URIs under <c>obix:units/</c>. Only a vocabulary mapping is
  ''' applied - a value is never converted. Unknown units yield no qualifier.
  ''' </remarks>
  Friend NotInheritable Class ObixServerUnits

    ''' <summary>
    ''' Every value in either table is prepended with this, so "kW" becomes "obix:units/kilowatt".
    ''' </summary>
    Friend Const Prefix As String = "obix:units/"

    ' Symbols are matched exactly (case-sensitive) before any words; word forms are
    ' matched case-insensitively after whitespace normalization.
    Private Shared ReadOnly s_Symbols As New Dictionary(Of String, String)(StringComparer.Ordinal) From {
      {"°F", "fahrenheit"}, {"ºF", "fahrenheit"}, {"degF", "fahrenheit"}, {"deg F", "fahrenheit"},
      {"°C", "celsius"}, {"ºC", "celsius"}, {"degC", "celsius"}, {"deg C", "celsius"}, {"K", "kelvin"},
      {"%", "percent"},
      {"psi", "pounds_per_square_inch"}, {"PSI", "pounds_per_square_inch"}, {"kPa", "kilopascal"}, {"bar", "bar"},
      {"V", "volt"}, {"A", "ampere"},
      {"W", "watt"}, {"kW", "kilowatt"}, {"kWh", "kilowatt_hour"},
      {"Hz", "hertz"}, {"rpm", "revolutions_per_minute"}, {"RPM", "revolutions_per_minute"},
      {"gpm", "gallons_per_minute"}, {"GPM", "gallons_per_minute"}, {"L/s", "liters_per_second"},
      {"l/s", "liters_per_second"},
      {"m", "meter"}, {"ft", "foot"}, {"in", "inch"}, {"mm", "millimeter"},
      {"s", "second"}, {"sec", "second"}, {"min", "minute"}, {"h", "hour"}, {"hr", "hour"},
      {"kg", "kilogram"}, {"lb", "pound"}, {"lbs", "pound"}
    }

    ''' <summary>
    ''' Keys here are lowercase with single spaces, and case is ignored. Hyphen and space forms are
    ''' different keys, which is why both "kilowatt-hour" and "kilowatt hour" are listed.
    ''' </summary>
    Private Shared ReadOnly s_Words As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
      {"fahrenheit", "fahrenheit"}, {"degrees fahrenheit", "fahrenheit"}, {"degree fahrenheit", "fahrenheit"},
      {"deg f", "fahrenheit"},
      {"celsius", "celsius"}, {"degrees celsius", "celsius"}, {"degree celsius", "celsius"}, {"deg c", "celsius"},
      {"centigrade", "celsius"}, {"kelvin", "kelvin"},
      {"percent", "percent"}, {"pct", "percent"},
      {"pounds per square inch", "pounds_per_square_inch"}, {"kilopascal", "kilopascal"}, {"kilopascals", "kilopascal"},
      {"bars", "bar"},
      {"volt", "volt"}, {"volts", "volt"}, {"amp", "ampere"}, {"amps", "ampere"}, {"ampere", "ampere"},
      {"amperes", "ampere"},
      {"watt", "watt"}, {"watts", "watt"}, {"kilowatt", "kilowatt"}, {"kilowatts", "kilowatt"},
      {"kilowatt hour", "kilowatt_hour"}, {"kilowatt hours", "kilowatt_hour"}, {"kilowatt-hour", "kilowatt_hour"},
      {"kilowatt-hours", "kilowatt_hour"},
      {"hertz", "hertz"}, {"revolutions per minute", "revolutions_per_minute"},
      {"gallons per minute", "gallons_per_minute"},
      {"liters per second", "liters_per_second"}, {"litres per second", "liters_per_second"},
      {"meter", "meter"}, {"meters", "meter"}, {"metre", "meter"}, {"metres", "meter"},
      {"foot", "foot"}, {"feet", "foot"}, {"inch", "inch"}, {"inches", "inch"},
      {"millimeter", "millimeter"}, {"millimeters", "millimeter"}, {"millimetre", "millimeter"},
      {"millimetres", "millimeter"},
      {"second", "second"}, {"seconds", "second"}, {"secs", "second"}, {"minute", "minute"},
      {"minutes", "minute"}, {"mins", "minute"}, {"hour", "hour"}, {"hours", "hour"}, {"hrs", "hour"},
      {"kilogram", "kilogram"}, {"kilograms", "kilogram"}, {"pound", "pound"}, {"pounds", "pound"}
    }

    ''' <summary>
    ''' With no instances possible, the shared UnitOf is the only way to use the tables.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Maps a unit symbol or word to its oBIX unit qualifier, or <c>Nothing</c>
    ''' when the unit has no known oBIX qualifier.</summary>
    Friend Shared Function UnitOf(ByVal units As String) As String
      ' Nothing, empty and whitespace-only input all return Nothing before any lookup.
      If String.IsNullOrWhiteSpace(units) Then Return Nothing
      Dim text As String = units.Trim
      Dim q As String = Nothing
      ' This lookup sees the trimmed text without collapsing spaces. "deg  F" with two spaces
      ' misses here, becomes "deg F" on the next line and then matches "deg f" in the word table.
      ' "k" misses this table because only "K" is listed, and it finds no word entry either.
      If s_Symbols.TryGetValue(text, q) Then Return Prefix & q
      ' The pattern \s+ also matches tabs and line breaks, so "pounds\tper square inch" still maps
      ' to pounds_per_square_inch.
      If s_Words.TryGetValue(System.Text.RegularExpressions.Regex.Replace(text, "\s+", " "), q) Then Return Prefix & q
      Return Nothing
    End Function

  End Class

End Namespace
