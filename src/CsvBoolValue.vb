''' <summary>
''' Lists two ways of writing a boolean value, TrueFalse and OneZero.
''' </summary>
Public Enum CsvBoolValue
	TrueFalse
	OneZero
End Enum
