''' <summary>
''' Writes the uploader's log as timestamped lines on standard output.
''' </summary>
Friend Module LogWriter
	Public Sub WriteInfo(message As String, result As TmgUploaderResult?)
		Console.WriteLine($"{DateTime.Now:yyyy-MM-dd HH:mm:ss} {message} {result}")
	End Sub

	Public Sub WriteException(ex As Exception)
		WriteInfo(ex.ToString(), Nothing)
	End Sub
End Module
