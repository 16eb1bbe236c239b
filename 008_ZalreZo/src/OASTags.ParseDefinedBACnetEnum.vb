' Turns text into exactly one defined member of the given enum type, throwing ArgumentException
' otherwise.
Partial Friend Class OASTags

  Private Shared Function ParseDefinedBACnetEnum(ByVal EnumType As Type, ByVal localValue As Object) As Object

    ' Strip out spaces and underscore markers
    Dim s As String = CStr(localValue)
    s = s.Replace(" ", "").Replace("_x_", "")

    ' Enum.Parse would accept a comma list as combined flags, so such input is refused first.
    If s.Contains(",") Then
      Throw New ArgumentException("""" & CStr(localValue) & """ is not a single " & EnumType.Name & " member.")
    End If

    Dim tagBits As Object = [Enum].Parse(EnumType, s, True)

    ' Parse also accepts numeric text such as "99", which fails here unless some member has that
    ' value.
    If Not [Enum].IsDefined(EnumType, tagBits) Then
      Throw New ArgumentException("""" & CStr(localValue) & """ is not a defined " & EnumType.Name & " member.")
    End If

    Return tagBits

  End Function

End Class
