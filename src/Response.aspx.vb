Imports System.Xml
Imports System.Data
Imports System.Data.OleDb
Imports System.Configuration

''' <summary>
''' Code-behind for the page that answers TXLife requests: it reads an uploaded XML request, looks
''' up each policy in a database view, and writes back a TXLife XML response, or a short
''' critical-error XML document if anything fails.
''' </summary>
Public Class response
	Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

	'This call is required by the Web Form Designer.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub

	'NOTE: The following placeholder declaration is required by the Web Form Designer.
	Private designerPlaceholderDeclaration As System.Object

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: This method call is required by the Web Form Designer
		'Do not modify it using the code editor.
		InitializeComponent()
	End Sub


#End Region

	''' <summary>
	''' Runs the whole exchange in one pass: it parses the upload, echoes the vendor details, runs
	''' one parameterised query per TXLifeRequest, and builds one TXLifeResponse per request.
	''' Nothing is written until every request has been handled, so a failure at any step yields
	''' only the error document from the Catch block.
	''' </summary>
	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' OVERVIEW
		' 
		'	1.		Load the incoming request and read the VendorApp information
		'
		'	2.		For each TXLifeRequest, query the database by SourceInfoDescription and PolNumber
		'			and build a TXLifeResponse element in the response document
		'				a.	No single matching record: TransType/@tc = 0
		'				b.	Otherwise: TransType is set from the coverage status code
		'
		'	3.		Close the database connection and write the response document
		'

		' Database connection, closed in the Finally whether or not the request succeeds
		Dim oleconTXLifeData As OleDbConnection = Nothing

		' Error Handler
		Try

			' LOAD INCOMING XML REQUEST INTO MEMORY
			Dim xmldoc_request As New XmlDocument
			' With no resolver, the parser does not fetch external DTDs or entities that the
			' uploaded document refers to.
			xmldoc_request.XmlResolver = Nothing
			' The request must arrive as a posted file field named File1. If that field is absent,
			' Files returns Nothing and the InputStream access throws, which sends control to the
			' Catch block.
			xmldoc_request.Load(Me.Request.Files("File1").InputStream)
			' END LOAD INCOMING XML REQUEST INTO MEMORY

			' SET UP RESPONSE DOCUMENT (xmldoc_response)------------------------------------------------------------------------
			Dim xmldoc_response As New XmlDocument

			' Declaration of variables
			Dim s_VendorName As String
			Dim s_AppName As String
			Dim s_AppVersion As String
			' These values are refilled from each TXLifeRequest inside the loop. s_TransExeCode
			' and s_TransExeText are also cleared again for each single-match request, so nothing
			' carries over between requests.
			Dim s_TransRefGUID As String
			Dim s_TransExeCode As String
			Dim s_TransExeText As String
			Dim s_SourceInfoName As String
			Dim s_SourceInfoDesc As String
			Dim s_HoldingID As String

			' Typed as XmlElement so that For Each casts each node it gets from SelectNodes. The
			' XPath below only selects elements, so the cast holds.
			Dim xnd_mynode As XmlElement

			' SelectSingleNode returns Nothing when a path is missing, so a request without any
			' one of these three VendorApp elements throws here and ends in the error document.
			s_VendorName = xmldoc_request.SelectSingleNode("/TXLife/UserAuthRequest/VendorApp/VendorName").InnerText
			s_AppName = xmldoc_request.SelectSingleNode("/TXLife/UserAuthRequest/VendorApp/AppName").InnerText
			s_AppVersion = xmldoc_request.SelectSingleNode("/TXLife/UserAuthRequest/VendorApp/AppVer").InnerText

			' Load xmldoc_response XML file
			xmldoc_response.LoadXml("<?xml version=""1.0"" ?><TXLife></TXLife>")

			' The VendorApp values are echoed back under TXLife/UserAuthRequest/VendorApp, in the
			' same place they held in the request.
			Dim xel_vendorapp As XmlElement
			xel_vendorapp = xmldoc_response.CreateElement("VendorApp")
			xel_vendorapp.AppendChild(xmldoc_response.CreateElement("VendorName"))
			xel_vendorapp.AppendChild(xmldoc_response.CreateElement("AppName"))
			xel_vendorapp.AppendChild(xmldoc_response.CreateElement("AppVer"))

			' The children were appended just above, so these relative lookups always find them.
			xel_vendorapp.SelectSingleNode("VendorName").InnerText = s_VendorName
			xel_vendorapp.SelectSingleNode("AppName").InnerText = s_AppName
			xel_vendorapp.SelectSingleNode("AppVer").InnerText = s_AppVersion

			Dim xel_UserAuthRequest As XmlElement
			xel_UserAuthRequest = xmldoc_response.CreateElement("UserAuthRequest")
			xel_UserAuthRequest.AppendChild(xel_vendorapp)
			xmldoc_response.DocumentElement.AppendChild(xel_UserAuthRequest)

			' Set up database connection
			oleconTXLifeData = New OleDbConnection(ConfigurationSettings.AppSettings("Response_DBConnection"))
			' Open the connection
			oleconTXLifeData.Open()

			' Set up command based on connection
			Dim olecmdTXLifeData As New OleDbCommand
			' Associate the command object with a connection
			olecmdTXLifeData.Connection = oleconTXLifeData
			' Plain text with positional ? markers: OleDb binds parameters by their order of
			' addition, not by name.
			olecmdTXLifeData.CommandType = CommandType.Text

			Dim daDataAdapter As OleDbDataAdapter
			' The adapter keeps this same command object as its SelectCommand. Changing
			' CommandText and Parameters inside the loop therefore changes what each later Fill
			' runs.
			daDataAdapter = New OleDbDataAdapter(olecmdTXLifeData)

			' Both start empty. If a matched record has no coverage status, the code stays "" and
			' the conversion below maps it to its default.
			s_TransExeCode = ""
			s_TransExeText = ""

			' Each TXLifeRequest yields exactly one TXLifeResponse, appended in the order of the
			' requests. If the request has no TXLifeRequest elements, the output holds only
			' UserAuthRequest.
			For Each xnd_mynode In xmldoc_request.SelectNodes("/TXLife/TXLifeRequest")

				' A missing TransRefGUID, SourceInfoName, SourceInfoDescription or PolNumber
				' throws here and abandons the whole response, including responses already built
				' for earlier requests. Values are trimmed before they are used in the query and
				' echoed back.
				s_TransRefGUID = xnd_mynode.SelectSingleNode("TransRefGUID").InnerText.Trim
				s_SourceInfoName = xnd_mynode.SelectSingleNode("OLife/SourceInfo/SourceInfoName").InnerText.Trim
				s_SourceInfoDesc = xnd_mynode.SelectSingleNode("OLife/SourceInfo/SourceInfoDescription").InnerText.Trim
				s_HoldingID = xnd_mynode.SelectSingleNode("OLife/Holding/Policy/PolNumber").InnerText.Trim

				' Only the view name comes from configuration and is joined into the SQL text;
				' both lookup values go in as parameters.
				olecmdTXLifeData.CommandText = "SELECT * FROM " & _
				ConfigurationSettings.AppSettings("Response_DBView") & _
				" WHERE COMPANY_IDENTIFIER = ? AND CEDING_COMPANY_APP_NO = ?"
				' The command is reused on every pass. Without Clear, parameters would pile up,
				' and the third and fourth ones would follow the first two, which would stay bound
				' to the first request's values.
				olecmdTXLifeData.Parameters.Clear()
				' Order matters: SourceInfoDescription fills the first ? (COMPANY_IDENTIFIER) and
				' PolNumber fills the second (CEDING_COMPANY_APP_NO).
				olecmdTXLifeData.Parameters.Add(New OleDbParameter("?", s_SourceInfoDesc))
				olecmdTXLifeData.Parameters.Add(New OleDbParameter("?", s_HoldingID))

				' Open a dataset
				' ---------------------------------------------------
				Dim ds As New Data.DataSet
				' The connection is already open, so Fill leaves it open. The result set lands in
				' Tables(0), which exists even when no rows match.
				daDataAdapter.Fill(ds)
				' ---------------------------------------------------

				' Set up XmlElement called TXLifeResponse to be inline with the TXLifeRequest
				Dim xel_TXLifeResponse As XmlElement
				xel_TXLifeResponse = xmldoc_response.CreateElement("TXLifeResponse")
				xel_TXLifeResponse.AppendChild(xmldoc_response.CreateElement("TransRefGUID"))
				xel_TXLifeResponse.AppendChild(xmldoc_response.CreateElement("TransType"))
				xel_TXLifeResponse.AppendChild(xmldoc_response.CreateElement("TransExeDate"))
				xel_TXLifeResponse.AppendChild(xmldoc_response.CreateElement("TransExeTime"))

				' The tc attribute must exist before the XPath "TransType/@tc" below can find it
				' and set its value.
				xel_TXLifeResponse.SelectSingleNode("TransType").Attributes.SetNamedItem(xmldoc_response.CreateAttribute("tc"))

				xel_TXLifeResponse.SelectSingleNode("TransRefGUID").InnerText = s_TransRefGUID
				xel_TXLifeResponse.SelectSingleNode("TransType").InnerText = "FAC Response"
				' These starting values are always replaced: the no-match branch sets its own text
				' with tc 0, and the match branch sets them from TransExeCodeConversion.
				xel_TXLifeResponse.SelectSingleNode("TransType/@tc").Value = "2"

				' Server local time, captured once so that the date and time fields agree.
				Dim dtmNow As DateTime = Now()
				' Month and day are padded to two digits and the year is not: month 3, day 7 gives
				' "-03-07".
				xel_TXLifeResponse.SelectSingleNode("TransExeDate").InnerText = dtmNow.Year.ToString & "-" & dtmNow.Month.ToString.PadLeft(2, "0") & "-" & dtmNow.Day.ToString.PadLeft(2, "0")
				xel_TXLifeResponse.SelectSingleNode("TransExeTime").InnerText = dtmNow.Hour.ToString.PadLeft(2, "0") & ":" & dtmNow.Minute.ToString.PadLeft(2, "0") & ":" & dtmNow.Second.ToString.PadLeft(2, "0")

				' Only exactly one matching row produces detail. Zero rows, or two or more for the
				' same company and application number, both give tc 0 with contact text and no
				' OLife element.
				If ds.Tables.Item(0).Rows.Count < 1 Or ds.Tables.Item(0).Rows.Count > 1 Then
					xel_TXLifeResponse.SelectSingleNode("TransType").InnerText = "Please contact [your company name and/or number here] for a response on this case."
					xel_TXLifeResponse.SelectSingleNode("TransType/@tc").Value = "0"
				Else
					s_TransExeCode = ""
					s_TransExeText = ""
					Dim drow As System.Data.DataRow
					drow = ds.Tables(0).Rows(0)

					'----------------------------------------------------------------------------------------------------
					' Build the response elements from the matching record
					'----------------------------------------------------------------------------------------------------
					Dim xel_sourceinfo As XmlElement
					Dim xel_sourceinfoname As XmlElement
					Dim xel_sourceinfodesc As XmlElement

					' SourceInfo is echoed from the request values, not read from the database
					' row.
					xel_sourceinfo = xmldoc_response.CreateElement("SourceInfo")
					xel_sourceinfoname = xmldoc_response.CreateElement("SourceInfoName")
					xel_sourceinfodesc = xmldoc_response.CreateElement("SourceInfoDescription")

					xel_sourceinfoname.InnerText = s_SourceInfoName
					xel_sourceinfodesc.InnerText = s_SourceInfoDesc
					xel_sourceinfo.AppendChild(xel_sourceinfoname)
					xel_sourceinfo.AppendChild(xel_sourceinfodesc)

					Dim xel_olife As XmlElement
					xel_olife = xmldoc_response.CreateElement("OLife")
					xel_olife.AppendChild(xel_sourceinfo)

					Dim xel_policy As XmlElement
					xel_policy = xmldoc_response.CreateElement("Policy")

					Dim xel_polnumber As XmlElement

					xel_polnumber = xmldoc_response.CreateElement("PolNumber")
					xel_polnumber.InnerText = s_HoldingID
					xel_policy.AppendChild(xel_polnumber)
					' Clearing the local does not detach the element; it stays a child of Policy.
					xel_polnumber = Nothing

					Dim xel_asofdate As XmlElement
					xel_asofdate = xmldoc_response.CreateElement("AsOfDate")
					' NullClean turns database nulls into empty text, so missing columns appear as
					' empty elements rather than being left out.
					xel_asofdate.InnerText = NullClean(drow.Item("AsOfDate"))
					xel_policy.AppendChild(xel_asofdate)
					xel_asofdate = Nothing

					Dim xel_asoftime As XmlElement
					xel_asoftime = xmldoc_response.CreateElement("AsOfTime")
					xel_asoftime.InnerText = NullClean(drow.Item("AsOfTime"))
					xel_policy.AppendChild(xel_asoftime)
					xel_asoftime = Nothing

					Dim xel_life As XmlElement
					xel_life = xmldoc_response.CreateElement("Life")

					' The Life coverage block appears only when CovLife_Status is not null. WP and
					' ADB below follow the same pattern. Each one that is present overwrites
					' s_TransExeCode, so the status finally reported comes from the last present
					' coverage in the order Life, WP, ADB.
					If Not (IsDBNull(drow.Item("CovLife_Status"))) Then
						s_TransExeCode = NullClean(drow.Item("CovLife_StatusTcCode"))

						Dim xel_flatextra As XmlElement
						' FlatExtra is always attached to the participant. It only gets child
						' elements when a flat extra amount is present, otherwise it stays empty.
						xel_flatextra = xmldoc_response.CreateElement("FlatExtra")

						If Not (IsDBNull(drow.Item("CovLife_FlatExtraAmount"))) Then
							' AppendChild returns the node it appended, so InnerText is set on the
							' new child element in the same statement.
							xel_flatextra.AppendChild(xmldoc_response.CreateElement("FlatAmount")).InnerText = NullClean(drow.Item("CovLife_FlatExtraAmount"))
							xel_flatextra.AppendChild(xmldoc_response.CreateElement("FlatExtraYears")).InnerText = NullClean(drow.Item("CovLife_FlatExtraYears"))
							xel_flatextra.AppendChild(xmldoc_response.CreateElement("FlatExtraPT")).InnerText = NullClean(drow.Item("CovLife_FlatExtraPT"))
						End If

						Dim xel_lifeparticipant_1_Life As XmlElement
						xel_lifeparticipant_1_Life = xmldoc_response.CreateElement("LifeParticipant")
						' SetNamedItem returns the attribute node it added, so the chained Value
						' assignment sets PartyID on it.
						xel_lifeparticipant_1_Life.Attributes.SetNamedItem(xmldoc_response.CreateAttribute("PartyID")).Value = "Party_1"

						xel_lifeparticipant_1_Life.AppendChild(xmldoc_response.CreateElement("LifeParticipantRoleCode")).InnerText = "Primary Insured"
						xel_lifeparticipant_1_Life.AppendChild(xmldoc_response.CreateElement("LifeCovStatus")).InnerText = NullClean(drow.Item("CovLife_Status"))
						xel_lifeparticipant_1_Life.AppendChild(xmldoc_response.CreateElement("ApprovedAmt")).InnerText = NullClean(drow.Item("CovLife_ApprovedAmount"))
						' The rating goes into the Percent attribute set below, not into the
						' element text.
						xel_lifeparticipant_1_Life.AppendChild(xmldoc_response.CreateElement("PermTableRating")).InnerText = ""
						xel_lifeparticipant_1_Life.AppendChild(xmldoc_response.CreateElement("ReinsurerComments")).InnerText = NullClean(drow.Item("ReinsurerComments"))

						' These attributes are added after the children exist, by finding each
						' child again through a relative XPath.
						xel_lifeparticipant_1_Life.SelectSingleNode("LifeParticipantRoleCode").Attributes.SetNamedItem(xmldoc_response.CreateAttribute("tc")).Value = "1"
						xel_lifeparticipant_1_Life.SelectSingleNode("PermTableRating").Attributes.SetNamedItem(xmldoc_response.CreateAttribute("Percent")).Value = NullClean(drow.Item("CovLife_MortalityFactor"))
						xel_lifeparticipant_1_Life.SelectSingleNode("LifeCovStatus").Attributes.SetNamedItem(xmldoc_response.CreateAttribute("tc")).Value = NullClean(drow.Item("CovLife_StatusTcCode"))

						xel_lifeparticipant_1_Life.AppendChild(xel_flatextra)

						xel_flatextra = Nothing

						Dim xel_covlife As XmlElement
						xel_covlife = xmldoc_response.CreateElement("Coverage")
						' CoverageKey is fixed per coverage type: 01 for Life, 02 for WP, 03 for
						' ADB.
						xel_covlife.AppendChild(xmldoc_response.CreateElement("CoverageKey")).InnerText = "01"
						xel_covlife.AppendChild(xmldoc_response.CreateElement("CurrentAmt")).InnerText = NullClean(drow.Item("CovLife_OriginalFaceAmount"))
						xel_covlife.AppendChild(xmldoc_response.CreateElement("ReinsuredAmt")).InnerText = NullClean(drow.Item("CovLife_ReinsuredAmount"))
						xel_covlife.AppendChild(xmldoc_response.CreateElement("CoverageName")).InnerText = "Life"
						xel_covlife.AppendChild(xel_lifeparticipant_1_Life)
						xel_lifeparticipant_1_Life = Nothing

						'------------------------------------------------------------------------------------------
						' Insert the "Other Insured" information
						' --------------------------------------
						If NullClean(drow.Item("Party2_LastName")) <> "" Then

							' The second participant carries only its role code and PartyID. Its
							' names and ID go in the Party_2 element built further down.
							Dim xel_lifeparticipant_2_Life As XmlElement
							xel_lifeparticipant_2_Life = xmldoc_response.CreateElement("LifeParticipant")
							xel_lifeparticipant_2_Life.Attributes.SetNamedItem(xmldoc_response.CreateAttribute("PartyID")).Value = "Party_2"

							xel_lifeparticipant_2_Life.AppendChild(xmldoc_response.CreateElement("LifeParticipantRoleCode")).InnerText = "Other Insured"

							xel_lifeparticipant_2_Life.SelectSingleNode("LifeParticipantRoleCode").Attributes.SetNamedItem(xmldoc_response.CreateAttribute("tc")).Value = "2"

							xel_covlife.AppendChild(xel_lifeparticipant_2_Life)

							xel_lifeparticipant_2_Life = Nothing
						End If

						' Each present coverage becomes a Coverage child of the single Life
						' element, which is created even when no coverage is present.
						xel_life.AppendChild(xel_covlife)
						xel_covlife = Nothing


					End If


					' Same structure as the Life block, fed from the CovWP columns and keyed 02.
					If Not (IsDBNull(drow.Item("CovWP_Status"))) Then
						s_TransExeCode = NullClean(drow.Item("CovWP_StatusTcCode"))

						Dim xel_flatextra As XmlElement
						xel_flatextra = xmldoc_response.CreateElement("FlatExtra")

						If Not (IsDBNull(drow.Item("CovWP_FlatExtraAmount"))) Then
							xel_flatextra.AppendChild(xmldoc_response.CreateElement("FlatAmount")).InnerText = NullClean(drow.Item("CovWP_FlatExtraAmount"))
							xel_flatextra.AppendChild(xmldoc_response.CreateElement("FlatExtraYears")).InnerText = NullClean(drow.Item("CovWP_FlatExtraYears"))
							xel_flatextra.AppendChild(xmldoc_response.CreateElement("FlatExtraPT")).InnerText = NullClean(drow.Item("CovWP_FlatExtraPT"))
						End If

						Dim xel_lifeparticipantWP_1 As XmlElement
						xel_lifeparticipantWP_1 = xmldoc_response.CreateElement("LifeParticipant")
						xel_lifeparticipantWP_1.Attributes.SetNamedItem(xmldoc_response.CreateAttribute("PartyID")).Value = "Party_1"

						' The role code text here is "PrimaryInsured", while the Life block writes
						' "Primary Insured"; the tc value is 1 in both.
						xel_lifeparticipantWP_1.AppendChild(xmldoc_response.CreateElement("LifeParticipantRoleCode")).InnerText = "PrimaryInsured"
						xel_lifeparticipantWP_1.AppendChild(xmldoc_response.CreateElement("LifeCovStatus")).InnerText = NullClean(drow.Item("CovWP_Status"))
						xel_lifeparticipantWP_1.AppendChild(xmldoc_response.CreateElement("ApprovedAmt")).InnerText = NullClean(drow.Item("CovWP_ApprovedAmount"))
						xel_lifeparticipantWP_1.AppendChild(xmldoc_response.CreateElement("PermTableRating")).InnerText = ""
						xel_lifeparticipantWP_1.AppendChild(xmldoc_response.CreateElement("ReinsurerComments")).InnerText = NullClean(drow.Item("ReinsurerComments"))

						xel_lifeparticipantWP_1.SelectSingleNode("LifeParticipantRoleCode").Attributes.SetNamedItem(xmldoc_response.CreateAttribute("tc")).Value = "1"
						xel_lifeparticipantWP_1.SelectSingleNode("PermTableRating").Attributes.SetNamedItem(xmldoc_response.CreateAttribute("Percent")).Value = NullClean(drow.Item("CovWP_MortalityFactor"))
						xel_lifeparticipantWP_1.SelectSingleNode("LifeCovStatus").Attributes.SetNamedItem(xmldoc_response.CreateAttribute("tc")).Value = NullClean(drow.Item("CovWP_StatusTcCode"))

						xel_lifeparticipantWP_1.AppendChild(xel_flatextra)
						xel_flatextra = Nothing

						Dim xel_covWP As XmlElement
						xel_covWP = xmldoc_response.CreateElement("Coverage")
						xel_covWP.AppendChild(xmldoc_response.CreateElement("CoverageKey")).InnerText = "02"
						xel_covWP.AppendChild(xmldoc_response.CreateElement("CurrentAmt")).InnerText = NullClean(drow.Item("CovWP_OriginalFaceAmount"))
						xel_covWP.AppendChild(xmldoc_response.CreateElement("ReinsuredAmt")).InnerText = NullClean(drow.Item("CovWP_ReinsuredAmount"))
						xel_covWP.AppendChild(xmldoc_response.CreateElement("CoverageName")).InnerText = "WP"
						xel_covWP.AppendChild(xel_lifeparticipantWP_1)
						xel_lifeparticipantWP_1 = Nothing

						'------------------------------------------------------------------------------------------
						' Insert the "Other Insured" information
						' --------------------------------------
						If NullClean(drow.Item("Party2_LastName")) <> "" Then

							Dim xel_lifeparticipant_2_Life As XmlElement
							xel_lifeparticipant_2_Life = xmldoc_response.CreateElement("LifeParticipant")
							xel_lifeparticipant_2_Life.Attributes.SetNamedItem(xmldoc_response.CreateAttribute("PartyID")).Value = "Party_2"

							xel_lifeparticipant_2_Life.AppendChild(xmldoc_response.CreateElement("LifeParticipantRoleCode")).InnerText = "Other Insured"

							xel_lifeparticipant_2_Life.SelectSingleNode("LifeParticipantRoleCode").Attributes.SetNamedItem(xmldoc_response.CreateAttribute("tc")).Value = "2"

							xel_covWP.AppendChild(xel_lifeparticipant_2_Life)

							xel_lifeparticipant_2_Life = Nothing
						End If

						xel_life.AppendChild(xel_covWP)
						xel_covWP = Nothing


					End If


					' -----------------------ADB------------
					If Not (IsDBNull(drow.Item("CovADB_Status"))) Then
						' Same structure again from the CovADB columns, keyed 03. Because it comes
						' last, a present ADB status decides the reported code.
						s_TransExeCode = NullClean(drow.Item("CovADB_StatusTcCode"))

						Dim xel_flatextra As XmlElement
						xel_flatextra = xmldoc_response.CreateElement("FlatExtra")

						If Not (IsDBNull(drow.Item("CovADB_FlatExtraAmount"))) Then
							xel_flatextra.AppendChild(xmldoc_response.CreateElement("FlatAmount")).InnerText = NullClean(drow.Item("CovADB_FlatExtraAmount"))
							xel_flatextra.AppendChild(xmldoc_response.CreateElement("FlatExtraYears")).InnerText = NullClean(drow.Item("CovADB_FlatExtraYears"))
							xel_flatextra.AppendChild(xmldoc_response.CreateElement("FlatExtraPT")).InnerText = NullClean(drow.Item("CovADB_FlatExtraPT"))
						End If

						Dim xel_lifeparticipantADB_1 As XmlElement
						xel_lifeparticipantADB_1 = xmldoc_response.CreateElement("LifeParticipant")
						xel_lifeparticipantADB_1.Attributes.SetNamedItem(xmldoc_response.CreateAttribute("PartyID")).Value = "Party_1"
						xel_lifeparticipantADB_1.AppendChild(xmldoc_response.CreateElement("LifeParticipantRoleCode")).InnerText = "PrimaryInsured"
						xel_lifeparticipantADB_1.AppendChild(xmldoc_response.CreateElement("LifeCovStatus")).InnerText = NullClean(drow.Item("CovADB_Status"))
						xel_lifeparticipantADB_1.AppendChild(xmldoc_response.CreateElement("ApprovedAmt")).InnerText = NullClean(drow.Item("CovADB_ApprovedAmount"))
						xel_lifeparticipantADB_1.AppendChild(xmldoc_response.CreateElement("PermTableRating")).InnerText = ""
						xel_lifeparticipantADB_1.AppendChild(xmldoc_response.CreateElement("ReinsurerComments")).InnerText = NullClean(drow.Item("ReinsurerComments"))
						xel_lifeparticipantADB_1.SelectSingleNode("LifeParticipantRoleCode").Attributes.SetNamedItem(xmldoc_response.CreateAttribute("tc")).Value = "1"
						xel_lifeparticipantADB_1.SelectSingleNode("PermTableRating").Attributes.SetNamedItem(xmldoc_response.CreateAttribute("Percent")).Value = NullClean(drow.Item("CovADB_MortalityFactor"))
						xel_lifeparticipantADB_1.SelectSingleNode("LifeCovStatus").Attributes.SetNamedItem(xmldoc_response.CreateAttribute("tc")).Value = NullClean(drow.Item("CovADB_StatusTcCode"))


						xel_lifeparticipantADB_1.AppendChild(xel_flatextra)
						xel_flatextra = Nothing

						Dim xel_covADB As XmlElement
						xel_covADB = xmldoc_response.CreateElement("Coverage")
						xel_covADB.AppendChild(xmldoc_response.CreateElement("CoverageKey")).InnerText = "03"
						xel_covADB.AppendChild(xmldoc_response.CreateElement("CurrentAmt")).InnerText = NullClean(drow.Item("CovADB_OriginalFaceAmount"))
						xel_covADB.AppendChild(xmldoc_response.CreateElement("ReinsuredAmt")).InnerText = NullClean(drow.Item("CovADB_ReinsuredAmount"))
						xel_covADB.AppendChild(xmldoc_response.CreateElement("CoverageName")).InnerText = "ADB"
						xel_covADB.AppendChild(xel_lifeparticipantADB_1)
						xel_lifeparticipantADB_1 = Nothing

						'------------------------------------------------------------------------------------------
						' Insert the "Other Insured" information
						' --------------------------------------
						If NullClean(drow.Item("Party2_LastName")) <> "" Then

							Dim xel_lifeparticipant_2_Life As XmlElement
							xel_lifeparticipant_2_Life = xmldoc_response.CreateElement("LifeParticipant")
							xel_lifeparticipant_2_Life.Attributes.SetNamedItem(xmldoc_response.CreateAttribute("PartyID")).Value = "Party_2"

							xel_lifeparticipant_2_Life.AppendChild(xmldoc_response.CreateElement("LifeParticipantRoleCode")).InnerText = "Other Insured"

							xel_lifeparticipant_2_Life.SelectSingleNode("LifeParticipantRoleCode").Attributes.SetNamedItem(xmldoc_response.CreateAttribute("tc")).Value = "2"

							xel_covADB.AppendChild(xel_lifeparticipant_2_Life)

							xel_lifeparticipant_2_Life = Nothing
						End If

						xel_life.AppendChild(xel_covADB)
						xel_covADB = Nothing


					End If
					' End ADB Code-----------------
					xel_policy.AppendChild(xel_life)
					' Life now sits under Policy after PolNumber, AsOfDate and AsOfTime, so the
					' child order of Policy is fixed by the order of these appends.
					xel_life = Nothing

					' Party_1 is always emitted for a matched record. Null name or ID columns give
					' empty elements.
					Dim xel_person As XmlElement
					xel_person = xmldoc_response.CreateElement("Person")
					xel_person.AppendChild(xmldoc_response.CreateElement("FirstName")).InnerText = NullClean(drow.Item("Party1_FirstName"))
					xel_person.AppendChild(xmldoc_response.CreateElement("LastName")).InnerText = NullClean(drow.Item("Party1_LastName"))
					Dim xel_party As XmlElement
					xel_party = xmldoc_response.CreateElement("Party")
					xel_party.AppendChild(xmldoc_response.CreateElement("PartyKey")).InnerText = "01"
					xel_party.AppendChild(xmldoc_response.CreateElement("FullName")).InnerText = NullClean(drow.Item("Party1_FullName"))
					xel_party.AppendChild(xmldoc_response.CreateElement("GovtID")).InnerText = NullClean(drow.Item("Party1_GovtID"))
					' The id value matches the PartyID attribute on the Party_1 LifeParticipant
					' elements, which ties coverage participants to parties.
					xel_party.Attributes.SetNamedItem(xmldoc_response.CreateAttribute("id")).Value = "Party_1"
					xel_party.AppendChild(xel_person)
					xel_person = Nothing
					xel_policy.AppendChild(xel_party)
					xel_party = Nothing

					' This test uses IsDBNull, while the participant blocks test for
					' NullClean(...) <> "". A last name that is empty but not null therefore adds
					' a Party_2 element with no Party_2 participant.
					If Not (IsDBNull(drow.Item("Party2_LastName"))) Then
						Dim xel_person_2 As XmlElement
						xel_person_2 = xmldoc_response.CreateElement("Person")
						xel_person_2.AppendChild(xmldoc_response.CreateElement("FirstName")).InnerText = NullClean(drow.Item("Party2_FirstName"))
						xel_person_2.AppendChild(xmldoc_response.CreateElement("LastName")).InnerText = NullClean(drow.Item("Party2_LastName"))
						Dim xel_party_2 As XmlElement
						xel_party_2 = xmldoc_response.CreateElement("Party")
						xel_party_2.AppendChild(xmldoc_response.CreateElement("PartyKey")).InnerText = "02"
						xel_party_2.AppendChild(xmldoc_response.CreateElement("FullName")).InnerText = NullClean(drow.Item("Party2_FullName"))
						xel_party_2.AppendChild(xmldoc_response.CreateElement("GovtID")).InnerText = NullClean(drow.Item("Party2_GovtID"))
						xel_party_2.Attributes.SetNamedItem(xmldoc_response.CreateAttribute("id")).Value = "Party_2"
						xel_party_2.AppendChild(xel_person_2)
						xel_person_2 = Nothing
						xel_policy.AppendChild(xel_party_2)
						xel_party_2 = Nothing
					End If

					' OLIFE
					' HOLDING	/TXLife/TXLifeResponse/OLife/Holding
					Dim xel_holding As XmlElement
					' The result nests as OLife/Holding/Policy, with SourceInfo as the first child
					' of OLife.
					xel_holding = xmldoc_response.CreateElement("Holding")
					xel_holding.AppendChild(xel_policy)
					xel_policy = Nothing
					xel_olife.AppendChild(xel_holding)
					xel_holding = Nothing

					xel_TXLifeResponse.AppendChild(xel_olife)
					xel_olife = Nothing

					' ****************************************************************************************************
					' Call the conversion function which converts the status codes into "55XXX" codes within the TransType element
					' ****************************************************************************************************
					Call TransExeCodeConversion(s_TransExeCode, s_TransExeText)
					' The status code gathered from the coverages is mapped to its response code
					' and text, replacing the placeholder TransType set earlier.
					xel_TXLifeResponse.SelectSingleNode("TransType").InnerText = s_TransExeText
					xel_TXLifeResponse.SelectSingleNode("TransType/@tc").Value = s_TransExeCode

					' ****************************************************************************************************

				End If

				' Appended on both branches, so every TXLifeRequest gets a response entry.
				xmldoc_response.DocumentElement.AppendChild(xel_TXLifeResponse)
				xel_TXLifeResponse = Nothing

				' A new DataSet is created and filled on each pass, so each one is released here.
				ds.Dispose()

			Next

			' Closed before writing; the Finally block closes it again, which is allowed on an
			' already closed OleDbConnection.
			oleconTXLifeData.Close()
			' InnerXml includes the XML declaration kept by LoadXml above.
			Response.Write(xmldoc_response.InnerXml)
			xmldoc_response = Nothing

		Catch ex As Exception
			' Collects the caller's details and the full exception into one text block for the
			' Windows Event Log under the source "FAC Error".
			Dim strException As String = ""
			Dim strResult As String
			Dim dtmNow As DateTime

			strException = strException & "USER INFORMATION" & ControlChars.NewLine
			strException = strException & "----------------" & ControlChars.NewLine
			strException = strException & "Username:       " & Request.ServerVariables("LOGON_USER").ToString.Trim & ControlChars.NewLine
			strException = strException & "IP Address:     " & Request.ServerVariables("REMOTE_ADDR").ToString.Trim & ControlChars.NewLine
			' Appending "" turns a missing user agent (Nothing) into an empty string before Trim
			' is called.
			strException = strException & "User Agent:     " & (Request.ServerVariables("HTTP_USER_AGENT") & "").Trim & ControlChars.NewLine
			strException = strException & ControlChars.NewLine

			strException = strException & "EXCEPTION INFORMATION" & ControlChars.NewLine
			strException = strException & "---------------------" & ControlChars.NewLine
			strException = strException & "Time:           " & Now & ControlChars.NewLine
			strException = strException & "Trace:          " & ControlChars.NewLine & ex.ToString & ControlChars.NewLine

			' Log to Windows Event Log
			System.Diagnostics.EventLog.WriteEntry("FAC Error", strException & ControlChars.NewLine, EventLogEntryType.Error)

			' The time stamp is taken again here, separately from any stamp in the main path.
			dtmNow = Now()
			strResult = ""
			strResult = strResult & "<?xml version=" & ControlChars.Quote & "1.0" & ControlChars.Quote & " ?>" & ControlChars.NewLine
			strResult = strResult & "<TxResponseCriticalError>" & ControlChars.NewLine
			strResult = strResult & ControlChars.Tab & "<TransExeDate>" & dtmNow.Year.ToString & "-" & dtmNow.Month.ToString.PadLeft(2, "0") & "-" & dtmNow.Day.ToString.PadLeft(2, "0") & "</TransExeDate>" & ControlChars.NewLine
			strResult = strResult & ControlChars.Tab & "<TransExeTime>" & dtmNow.Hour.ToString.PadLeft(2, "0") & ":" & dtmNow.Minute.ToString.PadLeft(2, "0") & ":" & dtmNow.Second.ToString.PadLeft(2, "0") & "</TransExeTime>" & ControlChars.NewLine
			' The error document uses its own root, TxResponseCriticalError, and a TransExeType
			' element with tc 0, unlike the TXLife shape of a normal response.
			strResult = strResult & ControlChars.Tab & "<TransExeType tc=" & ControlChars.Quote & "0" & ControlChars.Quote & ">Please contact Example Reinsurance at 555-010-0199 for a response on this case.</TransExeType>" & ControlChars.NewLine
			strResult = strResult & "</TxResponseCriticalError>" & ControlChars.NewLine

			' The normal document is written only as the last real step of the Try, so a failure
			' before that point sends only this error document to the caller.
			Response.Write(strResult)

		Finally
			' The connection can still be Nothing if the failure came before it was created, for
			' example while parsing the upload.
			If Not oleconTXLifeData Is Nothing Then oleconTXLifeData.Close()
		End Try

	End Sub

	''' <summary>
	''' Rewrites both ByRef arguments in place. The code in psTransExeCode picks a response code and
	''' its text: "24" gives 55206, "35" gives 55207, and "22", "" or any other value gives 55210.
	''' Trim lets a padded database value such as " 24 " still match.
	''' </summary>
	Private Sub TransExeCodeConversion(ByRef psTransExeCode As String, ByRef psTransExeText As String)

		Select Case psTransExeCode.Trim
			Case "24"
				psTransExeCode = "55206"
				psTransExeText = "Reinsurer extending an offer"
			Case "35"
				psTransExeCode = "55207"
				psTransExeText = "Reinsurer prefer to decline"
			Case "22"
				psTransExeCode = "55210"
				psTransExeText = "Reinsurer status pending"
			Case Else
				psTransExeCode = "55210"
				psTransExeText = "Reinsurer status pending"
		End Select

	End Sub

	''' <summary>
	''' Turns a database null into "" and converts any other column value with CStr, so every value
	''' placed into XML text or an attribute is a string.
	''' </summary>
	Private Function NullClean(ByVal psValue As Object) As String

		If IsDBNull(psValue) Then
			Return ""
		Else
			Return CStr(psValue)
		End If

	End Function

End Class
