Imports System.IO
Imports Xunit

Public Class LicenseCalculationTests
  ''' <summary>
  ''' A single shared site, and so a single session cookie, serves every test in the class, so each
  ''' test sets up the sign-in state it needs.
  ''' </summary>
  Private Shared ReadOnly Site As Host = Host.Start()
  Private Const Page As String = "editor/licensing/licenseCalculationBIS.aspx"
  Private Const Customer As String = "7e57c0570e57c0570e57c0570e57c057"
  Private Const Scheme As String = "973d69c961174d7796d2042fb6ada20c"
  Private Const HardCopies As String = "handlers/licensing/licenseCalcHardCopies.ashx"
  Private Const Calculation As String = "handlers/licensing/licenseCalculation.ashx"
  Private Const Download As String = "handlers/licensing/licenseCalcDownloadPDF.ashx"

  Private Shared Function Text(response As Object()) As String
    Return System.Text.Encoding.UTF8.GetString(response(2))
  End Function

  ''' <summary>
  ''' the test customer with three requests of the scheme, two in March and one in May 2025, and its extern
  ''' scheme definitions, with a second scheme Test's Scheme, where the page reads them; signs in an agent with the right 131
  ''' </summary>
  Private Shared Sub SignInBehindLicense()
    ' The old requests are deleted first so the counts below hold however often the tests run;
    ' stored hard copies are not deleted and keep building up.
    Site.Sql("DELETE FROM ninja_keys_request_license_history WHERE CustomerGUID=@p0", Customer)
    Site.Sql("REPLACE INTO customers VALUES (@p0, 'Test Customer')", Customer)
    ' Two March dates and one in May, each with quantity 7, so March totals 7 + 7 = 14 and the May
    ' row tests the month filter.
    For Each d In {"2025-05-20 16:00:00", "2025-03-25 12:00:00", "2025-03-10 09:00:00"}
      Site.Sql("INSERT INTO ninja_keys_request_license_history (CustomerGUID, SchemeGUID, RequestType, InvoiceNumber, CustomerNumber, Quantity, LicenseKey, CreatedDate) " +
        "VALUES (@p0, @p1, 2, 'INV-T1', 'C-T1', 7, 'KEY-T1', @p2)", Customer, Scheme, d)
    Next
    ' This is the file the page reads its extern scheme definitions from; the second scheme's
    ' description holds an apostrophe to check the escaping.
    Dim xml As String = Path.Combine("C:\NinjaAutoprovAppData\", "extern_scheme_definitions.xml")
    Directory.CreateDirectory(Path.GetDirectoryName(xml))
    File.WriteAllText(xml, "<extern_schemes><Customers><Customer><CustomerGUID>" & Customer & "</CustomerGUID><ExternSchemes>" +
      "<ExternScheme><SchemeGUID>" & Scheme & "</SchemeGUID><Description>Test Scheme</Description></ExternScheme>" +
      "<ExternScheme><SchemeGUID>5ec0d5c4e3e5ec0d5c4e3e5ec0d5c4e3</SchemeGUID><Description>Test's Scheme</Description></ExternScheme></ExternSchemes></Customer></Customers></extern_schemes>")
    Site.Run("signin.axd", "guid=agent1&rights=131", True)
  End Sub

  ''' <summary>
  ''' the GUID of the hard copy of March 2025 that the calculation stores
  ''' </summary>
  Private Shared Function CalculateMarch() As String
    SignInBehindLicense()
    ' Every call stores a new hard copy, even when a copy of the same month already exists.
    Return Text(Site.Run(Calculation, "y=2025&m=3&cid=" & Customer & "&cdesc=Test%20Customer&sid=" & Scheme & "&sdesc=Test%20Scheme", True))
  End Function

  <Fact>
  Public Sub PageRefusesWithoutSessionRightOrLicense()
    Site.SignOut()
    ' With no session, the page redirects to the error page.
    Dim response As Object() = Site.Run(Page, "", True)
    Assert.Equal(302, response(0))
    Assert.Equal("/editor/builder/error.aspx", response(1))

    ' The agent signs in without right 131.
    Site.Run("signin.axd", "guid=agent1&rights=132", True)
    Assert.Equal("You are not allowed to see this page!", Text(Site.Run(Page, "", True)))

    ' The agent has right 131, but the shipped license leaves Licensing disabled.
    Site.Run("signin.axd", "guid=agent1&rights=131", False)
    Assert.Equal("You are not allowed to see this page!", Text(Site.Run(Page, "", False)))
  End Sub

  <Fact>
  Public Sub PageListsCustomersSchemesAndFirstEntries()
    SignInBehindLicense()
    Dim html As String = Text(Site.Run(Page, "", True))
    Assert.Contains("<option value=""" & Customer & """>Test Customer</option>", html)
    Assert.Contains("arrSchemes.push({ cid:'" & Customer & "', sid:'" & Scheme & "', sdesc:'Test Scheme' });", html)
    ' The earliest request, 2025-03-10, gives its month's first day.
    Assert.Contains("arrFirstEntries.push({ cid:'" & Customer & "', sid:'" & Scheme & "', date:'2025-03-01' });", html)
    ' a description with an apostrophe, local time for the first month and no hard copies of an earlier scheme
    Assert.Contains("sdesc:'Test\u0027s Scheme' });", html)
    Assert.Contains("firstDate=new Date(arrFirstEntries[i].date+'T00:00:00');", html)
    Assert.Contains("arrHardCopies = new Array(); if (data) {", html)
  End Sub

  <Fact>
  Public Sub CalculationAnswersTheHardCopysGuid()
    ' Guid.ToString("N") gives 32 lowercase hex digits with no dashes.
    Assert.Matches("^[0-9a-f]{32}$", CalculateMarch())
  End Sub

  <Fact>
  Public Sub HardCopiesListTheCalculatedMonth()
    Dim guid As String = CalculateMarch()
    ' Contains rather than an exact match, because earlier runs leave more March copies in the
    ' list.
    Assert.Contains("{""Year"":2025,""Month"":3,""GUID"":""" & guid & """}", Text(Site.Run(HardCopies, "cid=" & Customer & "&sid=" & Scheme, True)))
  End Sub

  <Fact>
  Public Sub DownloadIsThePdfOfTheMonth()
    Dim response As Object() = Site.Run(Download, "guid=" & CalculateMarch() & "&y=2025&m=3", True)
    ' All seven lines fit on the first page, since one page holds the lines from 50 down to 780 in
    ' steps of 16.
    Using pdf = UglyToad.PdfPig.PdfDocument.Open(CType(response(2), Byte()))
      Dim pdfText As String = pdf.GetPage(1).Text
      Assert.Contains("INV-T1", pdfText)
      Assert.Contains("Total quantity: 14", pdfText)
    End Using
  End Sub

  <Fact>
  Public Sub HandlersRefuseWithoutLicenseOrRight()
    SignInBehindLicense()
    For Each handler In {HardCopies, Calculation, Download}
      ' The query is empty, but the license check comes before any parameter is read.
      Dim response As Object() = Site.Run(handler, "", False)
      Assert.Equal(403, response(0))
      Assert.Empty(response(2))
    Next
    Site.Run("signin.axd", "guid=agent1&rights=132", True)
    Assert.Equal(403, Site.Run(Calculation, "", True)(0))
  End Sub

  <Fact>
  Public Sub FailedCalculationAnswersEmptyAndUnknownGuid404()
    SignInBehindLicense()
    ' "abc" fails to convert to Integer, and the handler's catch leaves the body empty.
    Assert.Equal("", Text(Site.Run(Calculation, "y=abc&m=3&cid=" & Customer & "&sid=" & Scheme, True)))
    ' This GUID has no row, so the download answers 404 once the agent passes the checks.
    Assert.Equal(404, Site.Run(Download, "guid=0123456789abcdef0123456789abcdef", True)(0))
  End Sub
End Class
