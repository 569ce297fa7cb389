' The site that test.sh serves, and the folders it writes to.
Module Site
	''' <summary>
	''' The port comes from PORT, defaulting to 8080; the trailing slash lets relative page names
	''' resolve under the base address.
	''' </summary>
	Public ReadOnly Client As New HttpClient With {.BaseAddress = New Uri("http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("PORT"), "8080") & "/")}
	Public Const EventLogFolder As String = "/var/lib/generictx/eventlog"

	Public Function UploadPath() As String
		Dim folder As String = AppContext.BaseDirectory
		' Climbs from the test binaries' folder to the first ancestor holding src/Web.config;
		' TrimEnd makes GetDirectoryName drop the last folder rather than only a trailing slash.
		Do Until File.Exists(Path.Combine(folder, "src", "Web.config"))
			folder = Path.GetDirectoryName(folder.TrimEnd("/"c))
		Loop
		' First throws if no add element has the key UploadPath.
		Return XDocument.Load(Path.Combine(folder, "src", "Web.config")).Descendants("add").
			First(Function(setting) setting.@key = "UploadPath").@value
	End Function

	' Posts the files, named by their file names, and the fields as a multipart form
	Public Function Post(page As String, files As Dictionary(Of String, Byte()), Optional fields As Dictionary(Of String, String) = Nothing) As String
		Dim form As New MultipartFormDataContent
		Dim i As Integer = 0
		For Each upload In files
			i += 1
			' Uploads are named File1, File2 and so on in dictionary order, and the dictionary key
			' is sent as the file name.
			form.Add(New ByteArrayContent(upload.Value), "File" & i, upload.Key)
		Next
		For Each field In If(fields, New Dictionary(Of String, String))
			form.Add(New StringContent(field.Value), field.Key)
		Next
		Dim request As New HttpRequestMessage(HttpMethod.Post, page) With {.Content = form}
		request.Headers.UserAgent.ParseAdd("generictx-tests")
		Dim answer = Client.Send(request)
		' A status outside 2xx throws here, so callers only ever see the page's text.
		answer.EnsureSuccessStatusCode()
		Return answer.Content.ReadAsStringAsync().Result
	End Function
End Module
