''' <summary>
''' Reads and writes the FC database that My.Settings.FcDbConnectionString names.
''' </summary>
Friend Module FcDbAdapter
	''' <summary>
	''' ExecuteScalar returns the first column of the first row read from M_クラウド設定.
	''' </summary>
	Public Function GetクラウドID() As String
		Return CStr(ExecuteScalar("SELECT クラウドID FROM M_クラウド設定"))
	End Function

	Public Function Get前回アップロード日時() As Date?
		Return GetTime("前回アップロード日時")
	End Function

	Public Sub Set前回アップロード日時(time As Date)
		SetTime("前回アップロード日時", time)
	End Sub

	''' <summary>
	''' This timestamp is kept apart from the sales one, so staff uploads and sales uploads each
	''' track their own previous time.
	''' </summary>
	Public Function Get前回アップロード日時_利用者職員() As Date?
		Return GetTime("前回アップロード日時_利用者職員")
	End Function

	Public Sub Set前回アップロード日時_利用者職員(time As Date)
		SetTime("前回アップロード日時_利用者職員", time)
	End Sub

	''' <summary>
	''' Each call opens a new connection, and the caller must dispose it.
	''' </summary>
	Friend Function OpenConnection() As SqliteConnection
		Dim connection = New SqliteConnection(My.Settings.FcDbConnectionString)
		connection.Open()
		Return connection
	End Function

	''' <summary>
	''' A NULL column gives Nothing. The column name is put straight into the SQL, and here it is
	''' only ever one of the two fixed names above.
	''' </summary>
	Private Function GetTime(column As String) As Date?
		Dim value = ExecuteScalar($"SELECT {column} FROM M_クラウド設定")
		If IsDBNull(value) Then Return Nothing
		Return CDate(value)
	End Function

	Private Sub SetTime(column As String, time As Date)
		ExecuteScalar($"UPDATE M_クラウド設定 SET {column} = @time", time)
	End Sub

	''' <summary>
	''' The time is sent as text with whole seconds, so 12:34:56.789 is stored as "12:34:56". The
	''' UPDATE has no WHERE, so it sets every row.
	''' </summary>
	Private Function ExecuteScalar(sql As String, Optional time As Date? = Nothing) As Object
		Using connection = OpenConnection(), command = connection.CreateCommand()
			command.CommandText = sql
			If time IsNot Nothing Then command.Parameters.AddWithValue("@time", time.Value.ToString("yyyy-MM-dd HH:mm:ss"))
			Return command.ExecuteScalar()
		End Using
	End Function
End Module
