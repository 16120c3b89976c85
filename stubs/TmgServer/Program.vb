' A stand-in for the upload web server, which can't be had here. It answers the three actions that
' TmgUploader posts to, on System.Net.HttpListener, and saves the uploaded zips in a folder.
' Arguments: the URL prefix (default http://localhost:5080/), the upload folder, the known cloud IDs.
Public Module Program
	Public Sub Main(args As String())
		Dim prefix = If(args.Length > 0, args(0), "http://localhost:5080/")
		Dim folder = If(args.Length > 1, args(1), "uploads")
		Dim cloudIds = args.Skip(2).ToList()
		Dim listener = New HttpListener()
		listener.Prefixes.Add(prefix)
		listener.Start()
		Console.WriteLine($"TmgServer stand-in on {prefix}, uploads in {folder}")
		Do
			Dim context = listener.GetContext()
			Dim request = context.Request
			Dim action = request.Url.AbsolutePath.Substring(New Uri(prefix).AbsolutePath.Length)
			Dim answer As Object = Nothing
			Try
				Dim buffer = New MemoryStream()
				request.InputStream.CopyTo(buffer)
				Dim body = buffer.ToArray()
				Dim form = HttpUtility.ParseQueryString(Encoding.UTF8.GetString(body))
				Select Case action
					Case "Upload/CheckCloudId"
						answer = New With {.Success = cloudIds.Contains(form("CloudId"))}
					Case "Upload/CheckTimeGap"
						' ClientTime has whole seconds only: rounding up takes it as the start of its second.
						answer = New With {.ClientFastSeconds = CInt(Math.Ceiling((Date.Parse(form("ClientTime")) - Date.Now).TotalSeconds))}
					Case "Upload/UploadCsvZip"
						answer = SaveUpload(request.ContentType, body, folder, cloudIds)
					Case Else
						context.Response.StatusCode = 404
				End Select
			Catch ex As Exception
				answer = New Dictionary(Of String, String) From {{"Exception.FullString", ex.ToString()}}
			End Try
			Dim json = If(answer Is Nothing, "", JsonConvert.SerializeObject(answer))
			If answer IsNot Nothing Then
				context.Response.ContentType = "application/json"
				context.Response.OutputStream.Write(Encoding.UTF8.GetBytes(json))
			End If
			context.Response.Close()
			Console.WriteLine($"{DateTime.Now:HH:mm:ss} {request.HttpMethod} {action} {context.Response.StatusCode} {json}")
		Loop
	End Sub

	''' <summary>
	''' Reads the multipart body as TmgUploader.UploadCsvZip writes it: each part opens with CRLF,
	''' "--" and the boundary, and the last is followed by the closing boundary, which ends in "--".
	''' </summary>
	Private Function SaveUpload(contentType As String, body As Byte(), folder As String, cloudIds As List(Of String)) As Object
		Dim boundary = vbCrLf & "--" & contentType.Split("boundary=")(1)
		' Latin-1 keeps every byte as one character, so the zip's bytes come back unchanged.
		Dim text = Encoding.Latin1.GetString(body)
		If Not text.EndsWith(boundary & "--" & vbCrLf) Then Throw New ArgumentException("No closing boundary")
		Dim fields = New Dictionary(Of String, String)
		Dim fileName As String = Nothing, file As Byte() = Nothing
		For Each part In text.Split(boundary)
			Dim headerEnd = part.IndexOf(vbCrLf & vbCrLf)
			If headerEnd < 0 Then Continue For
			Dim header = Encoding.UTF8.GetString(Encoding.Latin1.GetBytes(part.Substring(0, headerEnd)))
			Dim content = Encoding.Latin1.GetBytes(part.Substring(headerEnd + 4))
			Dim fileMatch = Regex.Match(header, "filename=""([^""]*)""")
			If fileMatch.Success Then
				fileName = Path.GetFileName(fileMatch.Groups(1).Value)
				file = content
			Else
				fields(Regex.Match(header, "name=""([^""]*)""").Groups(1).Value) = Encoding.UTF8.GetString(content)
			End If
		Next
		If Not cloudIds.Contains(fields("CloudId")) Then Throw New ArgumentException($"Unknown cloud ID: {fields("CloudId")}")
		Date.Parse(fields("UploadDate"))
		If file Is Nothing Then Throw New ArgumentException("No file")
		Using zip = New ZipArchive(New MemoryStream(file))
		End Using
		Directory.CreateDirectory(folder)
		IO.File.WriteAllBytes(Path.Combine(folder, fileName), file)
		Return New With {.Success = True}
	End Function
End Module
