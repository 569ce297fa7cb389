' The rows are those of tests/data/rows.sql, company TESTCO
Public Class ResponseTests

	''' <summary>
	''' Sends the request as the single upload "request.xml" and parses the page's answer, so an
	''' answer that is not XML fails the test here, before any assertion.
	''' </summary>
	Private Shared Function PostRequest(request As String) As XDocument
		Return XDocument.Parse(Post("Response.aspx", New Dictionary(Of String, Byte()) From {{"request.xml", Encoding.UTF8.GetBytes(request)}}))
	End Function

	<Fact>
	Public Sub AnswersEachRequestInOrderFromTheView()
		' One TXLifeRequest per policy, all for company TESTCO; the assertions below expect the
		' first three to be answered with coverage and the last two with TransType tc 0 and no
		' OLife.
		Dim policies = {"LIFE-1", "WP-1", "ADB-1", "NONE-1", "TWICE-1"}
		Dim request As New XElement("TXLife",
			New XElement("UserAuthRequest", New XElement("VendorApp",
				New XElement("VendorName", "Ceding Co"), New XElement("AppName", "Fac"), New XElement("AppVer", "2"))),
			policies.Select(Function(policy) New XElement("TXLifeRequest",
				New XElement("TransRefGUID", "ref-" & policy),
				New XElement("OLife",
					New XElement("SourceInfo", New XElement("SourceInfoName", "Ceding Co"), New XElement("SourceInfoDescription", "TESTCO")),
					New XElement("Holding", New XElement("Policy", New XElement("PolNumber", policy)))))))

		Dim answer = PostRequest(request.ToString)

		Assert.Equal("Ceding Co", answer.Root.Element("UserAuthRequest").Element("VendorApp").Element("VendorName").Value)
		Dim responses = answer.Root.Elements("TXLifeResponse").ToList
		' Answers must come back one per request and in request order, matched through
		' TransRefGUID, which is "ref-" followed by the policy number.
		Assert.Equal(policies.Select(Function(policy) "ref-" & policy), responses.Select(Function(r) r.Element("TransRefGUID").Value))
		Assert.Equal({"55206", "55207", "55210", "0", "0"}, responses.Select(Function(r) r.Element("TransType").@tc))
		Assert.Equal("Reinsurer extending an offer", responses(0).Element("TransType").Value)

		Dim life = responses(0).Element("OLife").Element("Holding").Element("Policy")
		Assert.Equal("2026-12-01", life.Element("AsOfDate").Value)
		Dim coverage = life.Element("Life").Element("Coverage")
		' The four values are compared as text in this order, so both amounts must be written with
		' exactly two decimals.
		Assert.Equal({"01", "1000000.00", "500000.00", "Life"}, {"CoverageKey", "CurrentAmt", "ReinsuredAmt", "CoverageName"}.Select(Function(name) coverage.Element(name).Value))
		Dim insured = coverage.Elements("LifeParticipant").ToList
		' Participants are numbered Party_1, Party_2 in row order, while the matching Party
		' elements with the full names sit directly under Policy, not under Coverage.
		Assert.Equal({"Party_1", "Party_2"}, insured.Select(Function(p) p.@PartyID))
		Assert.Equal("24", insured(0).Element("LifeCovStatus").@tc)
		Assert.Equal("150", insured(0).Element("PermTableRating").@Percent)
		' Only the values of FlatExtra's children are compared, in order, so their element names
		' are not checked here.
		Assert.Equal({"5.00", "3", "1"}, insured(0).Element("FlatExtra").Elements.Select(Function(e) e.Value))
		Assert.Equal({"Ann Lee", "Bob Lee"}, life.Elements("Party").Select(Function(p) p.Element("FullName").Value))

		Assert.Equal("WP", responses(1).Descendants("CoverageName").Single.Value)
		' The element must still be written once even with no flat extra, since Single fails when
		' it is missing or repeated.
		Assert.Empty(responses(1).Descendants("FlatExtra").Single.Elements)
		Assert.Equal("ADB", responses(2).Descendants("CoverageName").Single.Value)
		' The attribute must be present and empty: the attribute axis yields Nothing for a missing
		' attribute, and Nothing does not equal "".
		Assert.Equal("", responses(2).Descendants("PermTableRating").Single.@Percent)
		Assert.Null(responses(3).Element("OLife"))
		Assert.Null(responses(4).Element("OLife"))
	End Sub

	<Fact>
	Public Sub AnswersCriticalErrorAndLogsItWhenTheRequestIsNotXml()
		' Snapshot taken before the request so that the Except below leaves only the file this
		' request wrote; Assert.Single fails if none or several appear.
		Dim logged = Directory.GetFiles(EventLogFolder, "*.log", SearchOption.AllDirectories)

		Dim answer = PostRequest("this is not XML")

		Assert.Equal("TxResponseCriticalError", answer.Root.Name.LocalName)
		Assert.Equal("0", answer.Root.Element("TransExeType").@tc)
		Dim entry = File.ReadAllText(Assert.Single(Directory.GetFiles(EventLogFolder, "*.log", SearchOption.AllDirectories).Except(logged)))
		Assert.Contains("Source: FAC Error", entry)
		Assert.Contains("XmlException", entry)
	End Sub

	<Fact>
	Public Sub ClosesTheConnectionWhenARequestFailsAfterOpeningIt()
		Dim sessions = Function() CInt(Process.Start(New ProcessStartInfo("mysql", "-N -e ""SELECT COUNT(*) FROM information_schema.PROCESSLIST WHERE USER = 'generictx'""") With {.RedirectStandardOutput = True}).StandardOutput.ReadToEnd)
		' Three failing requests each open a connection; if one stayed open per request the count
		' would rise by three, while the range up to 1 allows one pooled session that these
		' requests opened first.
		Dim before = sessions()

		' no SourceInfo: the request fails after the connection is open
		For i = 1 To 3
			Dim answer = PostRequest("<TXLife><UserAuthRequest><VendorApp><VendorName>V</VendorName><AppName>A</AppName><AppVer>1</AppVer></VendorApp></UserAuthRequest>" &
				"<TXLifeRequest><TransRefGUID>ref</TransRefGUID></TXLifeRequest></TXLife>")
			' Each failure must still be answered with a critical-error document.
			Assert.Equal("TxResponseCriticalError", answer.Root.Name.LocalName)
		Next

		' a closed connection goes back to the pool and is used again
		Assert.InRange(sessions() - before, 0, 1)
	End Sub
End Class
