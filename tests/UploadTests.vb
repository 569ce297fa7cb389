''' <summary>
''' Posts files to WebForm1.aspx and checks what appears in the upload folder that Web.config names.
''' The first test expects one new record file named by 32 uppercase hex digits, with the first
''' upload saved under that name as .XML and later ones with letters A and B appended and an
''' uppercased extension, whatever path precedes the file name, and the record holding one line per
''' form field. The second moves the folder away, expects "Failure.", and moves it back in Finally
''' even when the assertion fails.
''' </summary>
Public Class UploadTests
	Private ReadOnly xmlCase As Byte() = Encoding.UTF8.GetBytes("<case><id>7</id></case>")
	Private ReadOnly scan As Byte() = {37, 80, 68, 70, 0, 1, 255}
	Private ReadOnly notes As Byte() = Encoding.UTF8.GetBytes("notes")

	<Fact>
	Public Sub SavesEachFileUnderOneGuidWithARecordOfTheFields()
		Dim folder = UploadPath()
		Dim before = Directory.GetFiles(folder, "*.TXT")

		Dim answer = Post("WebForm1.aspx", New Dictionary(Of String, Byte()) From {{"C:\cases\case.xml", xmlCase}, {"scan.pdf", scan}, {"/home/ann/v1.2/notes", notes}},
			New Dictionary(Of String, String) From {{"numberOfFiles", "3"}, {"subject", "Smith case"}, {"comments", "two files"}})

		Assert.Equal("Success.", answer)
		Dim record = Assert.Single(Directory.GetFiles(folder, "*.TXT").Except(before))
		Dim guidName = Path.GetFileNameWithoutExtension(record)
		Assert.Matches("^[0-9A-F]{32}$", guidName)
		Assert.Equal(xmlCase, File.ReadAllBytes(Path.Combine(folder, guidName & ".XML")))
		Assert.Equal(scan, File.ReadAllBytes(Path.Combine(folder, guidName & "A.PDF")))
		Assert.Equal(notes, File.ReadAllBytes(Path.Combine(folder, guidName & "B.NOTES")))
		Assert.Equal({"Number of Files: 3", "Subject: Smith case", "Comments: two files"}, File.ReadAllLines(record))
	End Sub

	<Fact>
	Public Sub AnswersFailureWhenTheUploadFolderIsMissing()
		Dim folder = UploadPath()
		Directory.Move(folder, folder & ".away")
		Try
			Assert.Equal("Failure.", Post("WebForm1.aspx", New Dictionary(Of String, Byte()) From {{"case.xml", xmlCase}}))
		Finally
			Directory.Move(folder & ".away", folder)
		End Try
	End Sub
End Class
