''' <summary>
''' Maps provider numbers saved before the numbering shifted: values from FirstShiftedNumber (6)
''' upward gain one, so 6 becomes 7 and 5 stays 5.
''' </summary>
Friend Module ProviderNumbersBefore22
	Friend Const LastOptionsVersion As Integer = 129
	Friend Const LastAlarmDBVersion As Integer = 16
	Friend Const LastRecipeVersion As Integer = 25

	Friend UpgradedFromBefore22 As Boolean
	Friend LoadingDefaultsFromBefore22 As Boolean

	Friend Const FirstShiftedNumber As Integer = 6 'when database provider types were extended, numbering changed

	Friend Function ToCurrent(savedNumber As Integer) As DBProviderTypes
		If savedNumber >= FirstShiftedNumber Then
			Return savedNumber + 1
		Else
			Return savedNumber
		End If
	End Function

End Module
