' Sends data to a web server as HTTP POST requests. Each public upload first checks the cloud ID,
' then checks the local clock against the server clock, then uploads zipped CSV data one table at
' a time as multipart form data. The first result other than Success stops the sequence. The
' stored previous-upload time is saved only after every upload succeeds. Replies are JSON objects
' and count as failures when they contain an "Exception.FullString" entry.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web
Imports Newtonsoft.Json
Imports System.Collections.Specialized

''' <summary>
''' ServerError means the server reply held an exception entry, and ProviderError means a local
''' exception was caught by an upload method.
''' </summary>
Public Enum TmgUploaderResult
	Success
	CloudIdNotFound
	TimeFast
	TimeSlow
	ServerError
	ProviderError
End Enum

Public Class TmgUploader
	''' <summary>
	''' Fixed at construction and sent with the cloud-ID check and each upload; it also starts every
	''' uploaded file name.
	''' </summary>
	Private ReadOnly _cloudId As String

	Public Sub New()
		_cloudId = FcDbAdapter.GetクラウドID()
	End Sub

	''' <summary>
	''' テスト用
	''' </summary>
	Friend Sub New(クラウドID As String)
		_cloudId = クラウドID
	End Sub


#Region "売上情報アップロード"
	''' <summary>
	''' （テスト用）
	''' 売上情報と、必要なマスタをCSV出力してzip化し、Webサーバへアップロードする。
	''' 事前にローカルの設定ファイルに前回アップロード日時が指定されている必要あり。
	''' </summary>
	Public Function UploadWith売上情報(売上情報CSV As String) As TmgUploaderResult
		' Stays at its default (Success) until assigned, so the Finally block always logs the
		' value actually returned, including ProviderError from the Catch.
		Dim result As TmgUploaderResult
		Dim methodName As String = System.Reflection.MethodBase.GetCurrentMethod.Name
		LogWriter.WriteInfo($"{methodName} 開始▼", Nothing)
		Try
			result = CheckCloudId()
			If (result <> TmgUploaderResult.Success) Then
				Return result
			End If
			result = CheckTimeGap()
			If (result <> TmgUploaderResult.Success) Then
				Return result
			End If

			' A null previous time makes IsFirst true for the table exports below.
			Dim uploadParameter = New UploadParameter With {
				.PreviousUploadDateTime = FcDbAdapter.Get前回アップロード日時()
			}
			' For example, 10:15:30.750 becomes 10:15:29, and this same value is what gets saved
			' as the next run's previous time.
			uploadParameter.CurrentUploadDateTime = TruncateMilliseconds(DateTime.Now).AddSeconds(-1) ' 1秒引くことで、同一秒内の日時も翌回アップロードさせる。zipのDLC回避は運用でおｋ（一瞬で検品＆アップロードする人はやらない）


			' The caller's sales CSV is zipped as it is, while the tables after it are exported by
			' CsvExport using uploadParameter.
			result = UploadCsvZip("売上情報", uploadParameter.CurrentUploadDateTime, 売上情報CSV)
			If (result <> TmgUploaderResult.Success) Then
				Return result
			End If
			result = UploadCsvZip("M_登録情報_保険外サービス", uploadParameter)
			If (result <> TmgUploaderResult.Success) Then
				Return result
			End If
			result = UploadCsvZip("M_登録情報_居住サービス", uploadParameter)
			If (result <> TmgUploaderResult.Success) Then
				Return result
			End If
			result = UploadCsvZip("M_利用者_個人", uploadParameter)
			If (result <> TmgUploaderResult.Success) Then
				Return result
			End If
			result = UploadCsvZip("M_登録情報_職員", uploadParameter)
			If (result <> TmgUploaderResult.Success) Then
				Return result
			End If
			result = UploadCsvZip("T_バイナリ", uploadParameter)
			If (result <> TmgUploaderResult.Success) Then
				Return result
			End If


			' Reached only when every upload returned Success, so any failure leaves the stored
			' time unchanged and the next run starts from the same previous time.
			FcDbAdapter.Set前回アップロード日時(uploadParameter.CurrentUploadDateTime)
			result = TmgUploaderResult.Success
			Return result
		Catch ex As Exception
			result = TmgUploaderResult.ProviderError
			LogWriter.WriteException(ex)
			Return result
		Finally
			LogWriter.WriteInfo($"{methodName} 終了▲", result)
		End Try
	End Function
#End Region


#Region "利用者/職員情報アップロード"
	''' <summary>
	''' Runs the same sequence as the sales upload but covers only the user, staff and binary
	''' tables, and keeps its own stored previous time.
	''' </summary>
	Public Function Upload利用者職員情報(allRows As Boolean) As TmgUploaderResult
		Dim result As TmgUploaderResult
		Dim methodName As String = System.Reflection.MethodBase.GetCurrentMethod.Name
		LogWriter.WriteInfo($"{methodName} 開始▼", Nothing)
		Try
			result = CheckCloudId()
			If (result <> TmgUploaderResult.Success) Then
				Return result
			End If
			result = CheckTimeGap()
			If (result <> TmgUploaderResult.Success) Then
				Return result
			End If

			' Only this path sets AllRows, so the sales upload always exports with AllRows False.
			Dim uploadParameter = New UploadParameter With {
				.AllRows = allRows,
				.PreviousUploadDateTime = FcDbAdapter.Get前回アップロード日時_利用者職員()
			}
			uploadParameter.CurrentUploadDateTime = TruncateMilliseconds(DateTime.Now).AddSeconds(-1) ' 1秒引くことで、同一秒内の日時も翌回アップロードさせる。zipのDLC回避は運用でおｋ（一瞬で検品＆アップロードする人はやらない）

			If (result <> TmgUploaderResult.Success) Then
				Return result
			End If
			result = UploadCsvZip("M_利用者_個人", uploadParameter)
			If (result <> TmgUploaderResult.Success) Then
				Return result
			End If
			result = UploadCsvZip("M_登録情報_職員", uploadParameter)
			If (result <> TmgUploaderResult.Success) Then
				Return result
			End If
			result = UploadCsvZip("T_バイナリ", uploadParameter)
			If (result <> TmgUploaderResult.Success) Then
				Return result
			End If

			FcDbAdapter.Set前回アップロード日時_利用者職員(uploadParameter.CurrentUploadDateTime)
			result = TmgUploaderResult.Success
			Return result
		Catch ex As Exception
			result = TmgUploaderResult.ProviderError
			LogWriter.WriteException(ex)
			Return result
		Finally
			LogWriter.WriteInfo($"{methodName} 終了▲", result)
		End Try
	End Function
#End Region

#Region "Webリクエスト"
	''' <summary>
	''' Sends CloudId as a URL-encoded form body, because ParseQueryString's collection encodes its
	''' pairs in ToString.
	''' </summary>
	Public Function CheckCloudId() As TmgUploaderResult
		Dim req As HttpWebRequest = CreatePostRequest("CheckCloudId", "application/x-www-form-urlencoded")
		Using reqStream As Stream = req.GetRequestStream()
			Dim parameters = HttpUtility.ParseQueryString("")
			parameters.Add("CloudId", _cloudId)
			Dim bs As Byte() = Encoding.UTF8.GetBytes(parameters.ToString())
			reqStream.Write(bs, 0, bs.Length)
		End Using

		Dim resultDictionary = GetJsonResponse(req)
		If (Not ValidateServerResult(resultDictionary)) Then
			Return TmgUploaderResult.ServerError
		End If
		' A missing or non-boolean Success entry throws here, and inside the upload methods that
		' exception becomes ProviderError.
		If (DirectCast(resultDictionary("Success"), Boolean)) Then
			' Cloud ID存在する
			Return TmgUploaderResult.Success
		End If
		Return TmgUploaderResult.CloudIdNotFound
	End Function

	''' <summary>
	''' サーバー時刻と比較しローカル時刻に大きなずれがないことの確認
	''' </summary>
	Friend Function CheckTimeGap() As TmgUploaderResult
		' The client time is sent as a string in the current culture's format.
		Dim req As HttpWebRequest = CreatePostRequest("CheckTimeGap", "application/x-www-form-urlencoded")
		Using reqStream As Stream = req.GetRequestStream()
			Dim parameters = HttpUtility.ParseQueryString("")
			parameters.Add("ClientTime", GetNow().ToString)
			Dim bs As Byte() = Encoding.UTF8.GetBytes(parameters.ToString())
			reqStream.Write(bs, 0, bs.Length)
		End Using

		Dim resultDictionary = GetJsonResponse(req)
		If (Not ValidateServerResult(resultDictionary)) Then
			Return TmgUploaderResult.ServerError
		End If
		' Both limits are inclusive: 59 or -59 passes, 60 gives TimeFast and -60 gives TimeSlow.
		' CInt rounds a fractional value, so 59.6 becomes 60 and is rejected.
		Dim deltaSeconds As Integer = CInt(resultDictionary("ClientFastSeconds"))
		If (deltaSeconds >= 60) Then
			Return TmgUploaderResult.TimeFast
		End If
		If (deltaSeconds <= -60) Then
			Return TmgUploaderResult.TimeSlow
		End If
		Return TmgUploaderResult.Success
	End Function

	''' <summary>
	''' Zips the given CSV text under fileBaseName and hands it to the stream overload; the zip
	''' stream is disposed after the upload returns.
	''' </summary>
	Friend Function UploadCsvZip(fileBaseName As String, curUploadDate As DateTime, csv As String) As TmgUploaderResult
		Using zipStream As MemoryStream = CsvExport.CompressToZipStream(fileBaseName, csv)
			Return UploadCsvZip(fileBaseName, curUploadDate, zipStream)
		End Using
	End Function

	''' <summary>
	''' The export uses the parameter's previous time and AllRows, and the zip is sent under its
	''' CurrentUploadDateTime.
	''' </summary>
	Friend Function UploadCsvZip(tableName As String, parameter As UploadParameter) As TmgUploaderResult

		Dim logMessage As String = Nothing
		Using zipStream As MemoryStream = CsvExport.ExportTableToZipStream(tableName, parameter, logMessage)
			Return UploadCsvZip(tableName, parameter.CurrentUploadDateTime, zipStream)
		End Using
	End Function

	Friend Function UploadCsvZip(tableName As String, curUploadDate As DateTime, zipStream As MemoryStream) As TmgUploaderResult
		LogWriter.WriteInfo(tableName, Nothing)
		' The boundary is built from the current tick count in hex. boundaryBytes (CRLF, "--",
		' boundary, CRLF) separates the parts and, with its last two bytes cut off, forms the
		' closing boundary.
		Dim boundary As String = "----------------------------" + DateTime.Now.Ticks.ToString("x")
		Dim boundaryBytes As Byte() = Encoding.ASCII.GetBytes(vbCrLf + "--" + boundary + vbCrLf)
		Dim req As HttpWebRequest = CreatePostRequest("UploadCsvZip", "multipart/form-data; boundary=" + boundary)

		Dim resultDictionary As IDictionary(Of String, Object)
		' The body is built in memory first, so its exact length can be set as ContentLength
		' before the request stream is opened.
		Using bodyStream = New MemoryStream() ' Create a stream object containing multipart/formdata stream
			Dim parameters = New NameValueCollection()
			parameters.Add("CloudId", _cloudId)
			parameters.Add("UploadDate", curUploadDate.ToString)
			WriteParametersToStream(bodyStream, boundary, boundaryBytes, parameters)
			' The name is the cloud ID, the upload time as yyyyMMddHHmmss and the table name
			' joined by hyphens; WriteZipToStream adds ".zip".
			Dim fileBaseName = $"{_cloudId}-{curUploadDate:yyyyMMddHHmmss}-{tableName}"
			WriteZipToStream(bodyStream, boundaryBytes, "file", fileBaseName, zipStream)

			req.ContentLength = bodyStream.Length ' Set the length of the content

			' Write the request
			Using reqStream As Stream = req.GetRequestStream()
				bodyStream.WriteTo(reqStream)
			End Using
		End Using

		' Get the Response to request
		resultDictionary = GetJsonResponse(req)
		If (Not ValidateServerResult(resultDictionary)) Then
			Return TmgUploaderResult.ServerError
		Else
			' Debug.Assert is removed in release builds, so there any reply without an exception
			' entry counts as Success.
			Debug.Assert(DirectCast(resultDictionary("Success"), Boolean))
			Return TmgUploaderResult.Success
		End If
	End Function
#End Region

#Region "Helper"
	''' <summary>
	''' 現在時刻を取得する。テスト用に差し替えれるようにしておく。
	''' </summary>
	Friend Overridable Function GetNow() As Date
		Return DateTime.Now
	End Function

	Private Shared Function CreatePostRequest(action As String, contentType As String) As HttpWebRequest
		' The setting is joined directly to "Upload/", so it must end with a slash.
		Dim url As String = $"{My.Settings.FcTmgServerUrl}Upload/{action}"
		Console.WriteLine(url)
		Dim request As HttpWebRequest = DirectCast(WebRequest.Create(url), HttpWebRequest)
		' Set up the request properties
		request.Method = "POST"
		request.ContentType = contentType
		request.Headers.Add(HttpRequestHeader.Pragma.ToString(), "no-cache")
		' With no timeout, a server that never answers blocks the caller indefinitely.
		request.Timeout = Threading.Timeout.Infinite
		request.KeepAlive = True
		Return request
	End Function


	''' <summary>
	''' Each field is written as CRLF, "--boundary", CRLF, a Content-Disposition header, a blank
	''' line and the value. The separator written after the loop opens the file part that
	''' WriteZipToStream fills.
	''' </summary>
	Private Shared Sub WriteParametersToStream(reqStream As Stream, boundary As String, boundaryBytes As Byte(), parameters As NameValueCollection)
		Dim formFieldTemplate As String = vbCrLf + "--" + boundary + vbCrLf + "Content-Disposition: form-data; name=""{0}"";" + vbCrLf + vbCrLf + "{1}"
		' Encoded to bytes and sent it
		For Each key As String In parameters
			Dim formItem As String = String.Format(formFieldTemplate, key, parameters(key))
			Dim itembytes As Byte() = Encoding.UTF8.GetBytes(formItem)
			reqStream.Write(itembytes, 0, itembytes.Length)
		Next
		reqStream.Write(boundaryBytes, 0, boundaryBytes.Length)
	End Sub

	''' <summary>
	''' zipファイルを送るためのフィールドを追加する
	''' </summary>
	Private Shared Sub WriteZipToStream(reqStream As Stream, boundaryBytes As Byte(), formName As String, fileBaseName As String, zipStream As MemoryStream)
		' Writes the part headers and a blank line, then the raw zip bytes, then the closing
		' boundary, which must come last in the body.
		Dim template As String = "Content-Disposition: form-data; name=""{0}""; filename=""{1}""" + vbCrLf + "Content-Type: application/octet-stream" + vbCrLf + vbCrLf
		Dim header As String = String.Format(template, formName, $"{fileBaseName}.zip")
		Dim headerbytes As Byte() = Encoding.UTF8.GetBytes(header)
		reqStream.Write(headerbytes, 0, headerbytes.Length)
		' MemoryStream.WriteTo copies the whole buffer whatever the stream's current position is.
		zipStream.WriteTo(reqStream)
		' Write out the closing boundary: the boundary without its CRLF, then "--" and CRLF
		reqStream.Write(boundaryBytes, 0, boundaryBytes.Length - 2)
		reqStream.Write(Encoding.ASCII.GetBytes("--" + vbCrLf))
	End Sub

	Private Function GetJsonResponse(request As HttpWebRequest) As IDictionary(Of String, Object)
		' GetResponse throws a WebException on HTTP error statuses, and this method lets it
		' propagate to the caller.
		Using response = DirectCast(request.GetResponse(), HttpWebResponse)
			Using reader = New StreamReader(response.GetResponseStream())
				Dim strResponse = reader.ReadToEnd()
				Console.WriteLine(strResponse)
				' The reply must be a JSON object, and a literal null yields Nothing, which makes
				' ValidateServerResult throw.
				Return JsonConvert.DeserializeObject(Of IDictionary(Of String, Object))(strResponse)
			End Using
		End Using
	End Function

	''' <summary>
	''' Only the "Exception.FullString" key is checked, and its text is written to the log before
	''' the method returns False.
	''' </summary>
	Friend Overridable Function ValidateServerResult(result As IDictionary(Of String, Object)) As Boolean
		If (result.ContainsKey("Exception.FullString")) Then
			LogWriter.WriteInfo(result("Exception.FullString").ToString(), Nothing)
			Return False
		End If
		Return True
	End Function

	Private Shared Function TruncateMilliseconds(d As Date) As DateTime
		' Removes the sub-second ticks while keeping Kind, so 12:00:05.4 becomes 12:00:05.
		Return New DateTime(d.Ticks - (d.Ticks Mod TimeSpan.TicksPerSecond), d.Kind)
	End Function
#End Region
End Class
