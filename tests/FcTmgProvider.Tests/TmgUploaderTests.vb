''' <summary>
''' Runs the jobs of TmgUploader on a database made from src/FcDb.sql, against the stand-in server
''' of stubs/TmgServer on loopback.
''' </summary>
Public Class TmgUploaderTests
	Implements IDisposable

	''' <summary>
	''' The sales time is 2020-01-01 and the staff time is 2021-01-01. Row 4, dated 2099, lies after
	''' any current time and is never exported. Row 2's name holds quotes and a comma.
	''' </summary>
	Private Const Rows As String = "
INSERT INTO M_クラウド設定 VALUES ('C001', '2020-01-01 00:00:00', '2021-01-01 00:00:00');
INSERT INTO M_利用者_個人 VALUES (1, 'old', 0, '2020-01-01 00:00:00'), (2, '""A, B""', 1, '2020-06-01 00:00:00'),
	(3, NULL, NULL, '2022-06-01 00:00:00'), (4, 'future', 0, '2099-01-01 00:00:00');
INSERT INTO T_バイナリ VALUES (1, 'a.bin', x'010203', '2022-06-01 00:00:00');"
	Private Const Header As String = "ID,氏名,退所,更新日時" & vbCrLf
	Private Const Row1 As String = "1,old,False,2020-01-01 00:00:00" & vbCrLf
	''' <summary>
	''' The stored name "A, B" is quoted and its quotes are doubled, giving the CSV field """A,
	''' B""".
	''' </summary>
	Private Const Row2 As String = "2,""""""A, B"""""",True,2020-06-01 00:00:00" & vbCrLf
	''' <summary>
	''' NULL values become empty fields.
	''' </summary>
	Private Const Row3 As String = "3,,,2022-06-01 00:00:00" & vbCrLf

	''' <summary>
	''' xUnit builds a new instance for each test, so each test gets its own temporary database and
	''' upload folder.
	''' </summary>
	Private ReadOnly _folder As String = Directory.CreateTempSubdirectory().FullName
	Private ReadOnly _uploads As String = Path.Combine(_folder, "uploads")

	Public Sub New()
		MySettings.Default("FcDbConnectionString") = $"Data Source={Path.Combine(_folder, "FcDb.sqlite")}"
		Using connection = New SqliteConnection(MySettings.Default.FcDbConnectionString), command = connection.CreateCommand()
			connection.Open()
			' The schema script and the seed rows run as one batch.
			command.CommandText = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "FcDb.sql")) & Rows
			command.ExecuteNonQuery()
		End Using
		StartServer(_uploads, "C001")
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		' Pooled connections keep the database file open, so the pools must be cleared before the
		' folder can be deleted.
		SqliteConnection.ClearAllPools()
		Directory.Delete(_folder, True)
	End Sub

	<Fact>
	Public Sub UploadWith売上情報_SendsTheSalesCsvAndTheRowsOfItsRange()
		Assert.Equal(TmgUploaderResult.Success, New TmgUploader().UploadWith売上情報("伝票,金額" & vbCrLf))
		' Upload names are the cloud ID, the new previous time and the table name. The new time is
		' read back after the upload.
		Dim stamp = $"C001-{FcDbAdapter.Get前回アップロード日時():yyyyMMddHHmmss}-"
		Assert.Equal({"売上情報", "M_登録情報_保険外サービス", "M_登録情報_居住サービス", "M_利用者_個人", "M_登録情報_職員", "T_バイナリ"}.Select(Function(t) $"{stamp}{t}.zip").Order(), Uploaded())
		Assert.Equal("伝票,金額" & vbCrLf, ReadCsv($"{stamp}売上情報.zip"))
		' The previous time is 2020-01-01 and the comparison is strict, so Row1 is left out. Rows
		' 2 and 3 go, and the 2099 row does not.
		Assert.Equal(Header & Row2 & Row3, ReadCsv($"{stamp}M_利用者_個人.zip"))
	End Sub

	<Fact>
	Public Sub Upload利用者職員情報_SendsRowsSinceItsOwnTimeOrAllRows()
		Dim uploader = New TmgUploader()
		Assert.Equal(TmgUploaderResult.Success, uploader.Upload利用者職員情報(False))
		Dim stamp = $"C001-{FcDbAdapter.Get前回アップロード日時_利用者職員():yyyyMMddHHmmss}-"
		Assert.Equal({"M_利用者_個人", "M_登録情報_職員", "T_バイナリ"}.Select(Function(t) $"{stamp}{t}.zip").Order(), Uploaded())
		' The staff time is 2021-01-01, so only Row3, dated 2022, is newer.
		Assert.Equal(Header & Row3, ReadCsv($"{stamp}M_利用者_個人.zip"))
		Assert.Equal("ID,ファイル名,データ,更新日時" & vbCrLf & "1,a.bin,AQID,2022-06-01 00:00:00" & vbCrLf, ReadCsv($"{stamp}T_バイナリ.zip"))

		Assert.Equal(TmgUploaderResult.Success, uploader.Upload利用者職員情報(True))
		stamp = $"C001-{FcDbAdapter.Get前回アップロード日時_利用者職員():yyyyMMddHHmmss}-"
		' AllRows drops the lower bound, but the 2099 row still lies after the current time.
		Assert.Equal(Header & Row1 & Row2 & Row3, ReadCsv($"{stamp}M_利用者_個人.zip"))
		' A staff upload leaves the sales time as it was.
		Assert.Equal(#2020-01-01#, FcDbAdapter.Get前回アップロード日時().Value)
	End Sub

	<Fact>
	Public Sub CheckCloudId_KnowsOnlyARegisteredIdAndAnUnknownOneUploadsNothing()
		Assert.Equal(TmgUploaderResult.Success, New TmgUploader().CheckCloudId())
		StartServer(_uploads, "OTHER")
		Dim uploader = New TmgUploader()
		Assert.Equal(TmgUploaderResult.CloudIdNotFound, uploader.CheckCloudId())
		Assert.Equal(TmgUploaderResult.CloudIdNotFound, uploader.UploadWith売上情報(""))
		Assert.Equal(TmgUploaderResult.CloudIdNotFound, uploader.Upload利用者職員情報(True))
		' A missing upload folder shows that no file reached the server.
		Assert.False(Directory.Exists(_uploads))
	End Sub

	<Fact>
	Public Sub CheckTimeGap_StopsAClockAMinuteOffAndUploadsNothing()
		' Starting at the top of a second keeps the second that ClientTime drops from adding up.
		Thread.Sleep(1000 - DateTime.Now.Millisecond)
		' A clock 60 seconds fast gives ClientFastSeconds of 60.
		Assert.Equal(TmgUploaderResult.TimeFast, New ShiftedClockUploader With {.Seconds = 60}.UploadWith売上情報(""))
		Assert.Equal(TmgUploaderResult.TimeSlow, New ShiftedClockUploader With {.Seconds = -60}.Upload利用者職員情報(True))
		Assert.False(Directory.Exists(_uploads))
	End Sub

	<Fact>
	Public Sub UploadWith売上情報_KeepsThePreviousTimeOnServerAndProviderErrors()
		' An upload folder that is a file makes the server answer with Exception.FullString.
		StartServer(Path.Combine(_folder, "FcDb.sqlite"), "C001")
		Assert.Equal(TmgUploaderResult.ServerError, New TmgUploader().UploadWith売上情報(""))
		' Nothing listens on a port that has just been freed, so the request fails before any
		' server answers.
		MySettings.Default("FcTmgServerUrl") = $"http://127.0.0.1:{FreePort()}/"
		Assert.Equal(TmgUploaderResult.ProviderError, New TmgUploader().UploadWith売上情報(""))
		Assert.Equal(#2020-01-01#, FcDbAdapter.Get前回アップロード日時().Value)
	End Sub

	<Fact>
	Public Sub ExportTableToZipStream_TakesAFirstUploadUpToTheCurrentTimeAsOneZero()
		' Rows dated up to and including 2020-06-01 are Row1 and Row2, so the log counts 2.
		Dim parameter = New UploadParameter With {.CurrentUploadDateTime = #2020-06-01#}
		Dim logMessage As String = Nothing
		Using zip = New ZipArchive(CsvExport.ExportTableToZipStream("M_利用者_個人", parameter, logMessage, CsvBoolValue.OneZero)),
			reader = New StreamReader(zip.GetEntry("M_利用者_個人.csv").Open())
			Assert.Equal(Header & Row1.Replace("False", "0") & Row2.Replace("True", "1"), reader.ReadToEnd())
		End Using
		Assert.Equal("M_利用者_個人: 2", logMessage)
	End Sub

	Private Class ShiftedClockUploader
		Inherits TmgUploader
		Public Seconds As Integer

		''' <summary>
		''' Shifting the clock the uploader reports lets the time-gap check fail without changing
		''' the system clock.
		''' </summary>
		Friend Overrides Function GetNow() As Date
			Return DateTime.Now.AddSeconds(Seconds)
		End Function
	End Class

	''' <summary>
	''' Starts the stand-in on a free loopback port, waits until it listens and points the settings at it.
	''' </summary>
	Private Shared Sub StartServer(folder As String, cloudId As String)
		Dim port = FreePort()
		Dim url = $"http://127.0.0.1:{port}/"
		Dim server = New Thread(Sub() TmgServer.Program.Main({url, folder, cloudId})) With {.IsBackground = True}
		server.Start()
		' The loop tries up to 50 times, 100 ms apart, about 5 seconds in all, until a TCP connect
		' succeeds.
		For attempt = 1 To 50
			Try
				Using client = New TcpClient("127.0.0.1", port)
				End Using
				Exit For
			Catch ex As SocketException
				Thread.Sleep(100)
			End Try
		Next
		MySettings.Default("FcTmgServerUrl") = url
	End Sub

	Private Shared Function FreePort() As Integer
		Dim listener = New TcpListener(IPAddress.Loopback, 0)
		listener.Start()
		FreePort = DirectCast(listener.LocalEndpoint, IPEndPoint).Port
		listener.Stop()
	End Function

	Private Function Uploaded() As IEnumerable(Of String)
		Return Directory.GetFiles(_uploads).Select(AddressOf Path.GetFileName).Order()
	End Function

	Private Function ReadCsv(fileName As String) As String
		' Single requires the zip to hold exactly one entry.
		Using zip = ZipFile.OpenRead(Path.Combine(_uploads, fileName)), reader = New StreamReader(zip.Entries.Single().Open())
			Return reader.ReadToEnd()
		End Using
	End Function
End Class
