''' <summary>
''' Holds one upload's current time, previous time and AllRows flag; IsFirst is true when no
''' previous time is set.
''' </summary>
Public Class UploadParameter
	Public Property CurrentUploadDateTime As DateTime
	Public Property PreviousUploadDateTime As Nullable(Of DateTime)

	Public ReadOnly Property IsFirst As Boolean
		Get
			Return PreviousUploadDateTime Is Nothing
		End Get
	End Property
	Public Property AllRows As Boolean
End Class
