Imports System.Web
Imports PdfSharpCore.Drawing
Imports PdfSharpCore.Pdf
Imports HelpersObnorelPublic
Imports SharedLibraries

''' <summary>
''' The handlers that the license calculation page calls. They serve whom the page serves: a signed-in
''' agent with right 131 on a license whose Licensing is enabled; anyone else gets 403 and no body.
''' </summary>
Public MustInherit Class licenseCalcHandler
  Implements IHttpHandler, SessionState.IRequiresSessionState

  Public ReadOnly Property IsReusable As Boolean = False Implements IHttpHandler.IsReusable

  Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
    Dim vars As SessionVars = context.Session("SessionVariables")
    Dim license As AutoprovLibs.ServerLicense.Lic = HelpersAutoprov.Application.GetApplicationGlobalVariable("AppVarName_License")
    If vars Is Nothing OrElse vars.agent.GUID = "" OrElse Not (license.Licensing.Enabled And PageRights.HasRight(vars.agent, 131)) Then
      context.Response.StatusCode = 403
    Else
      Process(context.Request, context.Response)
    End If
  End Sub

  Protected MustOverride Sub Process(request As HttpRequest, response As HttpResponse)
End Class

''' <summary>
''' the stored hard copies of customer cid and scheme sid, as JSON items {Year, Month, GUID}
''' </summary>
Public Class licenseCalcHardCopies
  Inherits licenseCalcHandler

  Protected Overrides Sub Process(request As HttpRequest, response As HttpResponse)
    Dim dt As DataTable = SQL2.GetDataTable("SELECT Year, Month, GUID FROM ninja_keys_license_hard_copies WHERE CustomerGUID=@p0 AND SchemeGUID=@p1", request("cid"), request("sid"))
    response.ContentType = "application/json"
    response.Write(New Script.Serialization.JavaScriptSerializer().Serialize(dt.Rows.Cast(Of DataRow).Select(Function(r) New With {.Year = r("Year"), .Month = r("Month"), .GUID = r("GUID")})))
  End Sub
End Class

''' <summary>
''' calculates month m of year y for customer cid and scheme sid into a PDF, stores it as a hard copy
''' and answers its GUID; on a failure an empty body
''' </summary>
Public Class licenseCalculation
  Inherits licenseCalcHandler

  Protected Overrides Sub Process(request As HttpRequest, response As HttpResponse)
    Try
      Dim y As Integer = request("y"), m As Integer = request("m"), total As Integer = 0
      Dim dt As DataTable = SQL2.GetDataTable("SELECT CreatedDate, RequestType, InvoiceNumber, CustomerNumber, LicenseKey, Quantity FROM ninja_keys_request_license_history " +
        "WHERE CustomerGUID=@p0 AND SchemeGUID=@p1 AND YEAR(CreatedDate)=@p2 AND MONTH(CreatedDate)=@p3 ORDER BY CreatedDate", request("cid"), request("sid"), y, m)
      Dim lines As New List(Of String) From {"License calculation " & m.ToString("00") & "." & y, "Customer: " & request("cdesc"), "Scheme: " & request("sdesc"), ""}
      For Each r As DataRow In dt.Rows
        lines.Add(String.Join("   ", Format(r("CreatedDate"), "dd.MM.yyyy"), [Enum].ToObject(GetType(Enums.ServiceRequestType), r("RequestType")), r("InvoiceNumber"), r("CustomerNumber"), r("LicenseKey"), r("Quantity")))
        total += r("Quantity")
      Next
      lines.Add("Total quantity: " & total)

      Dim doc As New PdfDocument, gfx As XGraphics = Nothing, top As Integer = 800, font As New XFont("DejaVu Sans", 10)
      For Each line In lines
        If top > 780 Then gfx = XGraphics.FromPdfPage(doc.AddPage()) : top = 50
        gfx.DrawString(line, font, XBrushes.Black, 40, top)
        top += 16
      Next
      ' PdfDocument.Save needs a seekable stream.
      Dim pdf As New System.IO.MemoryStream
      doc.Save(pdf)

      Dim guid As String = System.Guid.NewGuid().ToString("N")
      SQL2.GetDataTable("INSERT INTO ninja_keys_license_hard_copies (GUID, CustomerGUID, SchemeGUID, Year, Month, PDF) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
        guid, request("cid"), request("sid"), y, m, pdf.ToArray())
      response.Write(guid)
    Catch ex As Exception
      ' The page marks the month as an error.
    End Try
  End Sub
End Class

''' <summary>
''' the PDF of hard copy guid, named after year y and month m; an unknown guid answers 404
''' </summary>
Public Class licenseCalcDownloadPDF
  Inherits licenseCalcHandler

  Protected Overrides Sub Process(request As HttpRequest, response As HttpResponse)
    Dim dt As DataTable = SQL2.GetDataTable("SELECT PDF FROM ninja_keys_license_hard_copies WHERE GUID=@p0", request("guid"))
    If dt.Rows.Count = 0 Then
      response.StatusCode = 404
      Exit Sub
    End If
    response.ContentType = "application/pdf"
    response.AddHeader("Content-Disposition", String.Format("inline; filename=license_{0}_{1}.pdf", request("y"), request("m")))
    response.BinaryWrite(dt.Rows(0)("PDF"))
  End Sub
End Class
