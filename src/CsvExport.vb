''' <summary>
''' Exports FC database tables as CSV, zipped in memory.
''' </summary>
Friend Module CsvExport
	''' <summary>
	''' A zip holding one entry, fileBaseName.csv, with the CSV text in UTF-8.
	''' </summary>
	Public Function CompressToZipStream(fileBaseName As String, csv As String) As MemoryStream
		Dim zipStream = New MemoryStream()
		Using archive = New ZipArchive(zipStream, ZipArchiveMode.Create, True)
			Using writer = New StreamWriter(archive.CreateEntry($"{fileBaseName}.csv").Open(), Encoding.UTF8)
				writer.Write(csv)
			End Using
		End Using
		Return zipStream
	End Function

	''' <summary>
	''' The table's rows changed after PreviousUploadDateTime (every row with AllRows or IsFirst)
	''' and not after CurrentUploadDateTime, as a zipped CSV named after the table.
	''' </summary>
	Public Function ExportTableToZipStream(tableName As String, parameter As UploadParameter, ByRef logMessage As String, Optional boolValue As CsvBoolValue = CsvBoolValue.TrueFalse) As MemoryStream
		Dim csv = New StringBuilder()
		Dim rowCount = 0
		Using connection = FcDbAdapter.OpenConnection(), command = connection.CreateCommand()
			command.CommandText = $"SELECT * FROM {tableName} WHERE 更新日時 <= @current"
			command.Parameters.AddWithValue("@current", parameter.CurrentUploadDateTime)
			If Not (parameter.AllRows OrElse parameter.IsFirst) Then
				command.CommandText &= " AND 更新日時 > @previous"
				command.Parameters.AddWithValue("@previous", parameter.PreviousUploadDateTime.Value)
			End If
			Using reader = command.ExecuteReader()
				Dim fields(reader.FieldCount - 1) As String
				For i = 0 To reader.FieldCount - 1
					fields(i) = ToCsvField(reader.GetName(i))
				Next
				csv.Append(String.Join(",", fields)).Append(vbCrLf)
				While reader.Read()
					For i = 0 To reader.FieldCount - 1
						fields(i) = ToCsvField(reader, i, boolValue)
					Next
					csv.Append(String.Join(",", fields)).Append(vbCrLf)
					rowCount += 1
				End While
			End Using
		End Using
		logMessage = $"{tableName}: {rowCount}"
		Return CompressToZipStream(tableName, csv.ToString())
	End Function

	Private Function ToCsvField(reader As SqliteDataReader, i As Integer, boolValue As CsvBoolValue) As String
		Dim value = reader.GetValue(i)
		If IsDBNull(value) Then Return ""
		If TypeOf value Is Byte() Then Return Convert.ToBase64String(value)
		If reader.GetDataTypeName(i) = "BOOLEAN" Then
			If boolValue = CsvBoolValue.OneZero Then Return If(CBool(value), "1", "0")
			Return CBool(value).ToString()
		End If
		Return ToCsvField(Convert.ToString(value))
	End Function

	Private Function ToCsvField(text As String) As String
		If text.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0 Then Return text
		Return """" & text.Replace("""", """""") & """"
	End Function
End Module
