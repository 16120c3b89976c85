' Runs one job of TmgUploader on FcDb.sqlite in the current folder:
' check | sales <csv file> | staff [all]
Module Program
	Sub Main(args As String())
		Dim uploader = New TmgUploader()
		Dim result As TmgUploaderResult
		Select Case args(0)
			Case "check"
				result = uploader.CheckCloudId()
			Case "sales"
				result = uploader.UploadWith売上情報(IO.File.ReadAllText(args(1)))
			Case "staff"
				result = uploader.Upload利用者職員情報(args.Length > 1 AndAlso args(1) = "all")
		End Select
		Console.WriteLine(result.ToString())
	End Sub
End Module
