' Renders a licensing calculation page that lets a user pick a customer and scheme and then builds
' a month-by-month grid of downloadable results in the browser. On init, _initPage loads the
' session, sets the show and edit rights, runs DoCalculation, and then LoadJS. LoadJS binds the
' customer dropdown and emits client script with customer/scheme pairs, first-entry dates and
' handlers. When the button is clicked, the script fetches stored copies through
' LoadJS_AjaxHardCopies' ajax call, fills arrHardCopies, and only then calls doCalculation.
' doCalculation walks each month from the first entry up to the current month, asking a server
' handler for any month it has no GUID for.
Option Explicit On
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports HelpersAutoprov
Imports HelpersObnorelPublic
Imports SharedLibraries
Partial Class editor_licensing_licenseCalculationBIS
  Inherits System.Web.UI.Page


#Region "local declarations"
  Private Class Structures
#Region "custom structures"
    ''' <summary>
    ''' One license request history row, filled by GET_DATA_History; the query selects columns with
    ''' these same names, RequestMonth being the first day of CreatedDate's month.
    ''' </summary>
    Public Class History
      Public Property RequestType As Enums.ServiceRequestType
      Public Property InvoiceNumber As String
      Public Property CustomerNumber As String
      Public Property Quantity As Integer
      Public Property LicenseKey As String
      Public Property CreatedDate As DateTime
      Public Property RequestMonth As DateTime
    End Class
#End Region
  End Class


#End Region


#Region "session"
  ''' <summary>
  ''' Loaded from the "SessionVariables" session item in _initPage; later code reads vars.agent, so
  ''' a missing session redirects first.
  ''' </summary>
  Protected vars As SessionVars
#End Region


#Region "page init and rights"
  ''' <summary>
  ''' Guard so the body of _initPage runs at most once per page instance.
  ''' </summary>
  Private pPageInitialized As Boolean = False
  Private pLicense As AutoprovLibs.ServerLicense.Lic
  Private pIsWwwMyProvisioningSuperAdmin As Boolean = False
  Private pRightShow As Boolean = False
  Private pRightEdit As Boolean = False
  ''' <summary>
  ''' initializes page constants and view
  ''' </summary>
  ''' <remarks>database connection must be open in order not to throw an exception
  ''' </remarks>
  Private Sub _initPage()
    If (pPageInitialized) Then Exit Sub
    pPageInitialized = True

    vars = Session.Item("SessionVariables")
    If vars Is Nothing OrElse vars.agent.GUID = "" Then Response.Redirect("../../editor/builder/error.aspx")

    pLicense = HelpersAutoprov.Application.GetApplicationGlobalVariable("AppVarName_License")
    With vars.agent
      ' Each right needs licensing to be enabled in the application license and the agent to hold
      ' that right; VB's And evaluates both sides.
      pRightShow = pLicense.Licensing.Enabled And HelpersObnorelPublic.PageRights.HasRight(vars.agent, 131)
      pRightEdit = pLicense.Licensing.Enabled And HelpersObnorelPublic.PageRights.HasRight(vars.agent, 132)

      HelpersObnorelPublic.PageRights.HasPageRights(vars.agent, pRightShow, pRightEdit, "You are not allowed to see this page!", Nothing)
      pIsWwwMyProvisioningSuperAdmin = HelpersAutoprov.Common.IsGlobalAldeVanSuperAdmin(pLicense.customerGUID, .AgentType)


      ' DoCalculation runs before LoadJS, and LoadJS reads dd_customers, dd_schemes, btn_get and
      ' div_results ClientIDs into the emitted script.
      DoCalculation()
      LoadJS()

    End With

  End Sub
  Protected Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
    _initPage()
  End Sub
#End Region

  ''' <summary>
  ''' Returns every history row of one scheme, ascending by CreatedDate, so element 0 is the
  ''' earliest request.
  ''' </summary>
  Private Function GET_DATA_History(ByVal SchemeGUID As String) As List(Of Structures.History)
    Dim tbl As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.NinjaKeysLicenseHistory)
    Dim fields As String
    fields += "RequestType"
    fields += ", InvoiceNumber, CustomerNumber"
    fields += ", Quantity, LicenseKey"
    ' RequestMonth truncates CreatedDate to its month, e.g. a March row yields the text
    ' 'YYYY-3-01', parsed back to the first of March.
    fields += ", CreatedDate, STR_TO_DATE(CONCAT(YEAR(CreatedDate), '-', MONTH(CreatedDate), '-01'), '%Y-%m-%d') AS RequestMonth"
    ' Backslashes and single quotes are doubled because the GUID is spliced into a quoted literal
    ' in the WHERE text.
    Dim whereClause As String = String.Format("SchemeGUID='{0}'", Replace(Replace(SchemeGUID, "\", "\\"), "'", "''"))
    Dim dt As DataTable = HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(tbl, fields, "CreatedDate", SQL2.OrderBY.ASC, whereClause, 0)
    Return HelpersObnorelPublic.Data.DataTableToList(Of Structures.History)(dt)
  End Function
  Private Sub DoCalculation()

    Dim Scheme_Guid As String = "973d69c961174d7796d2042fb6ada20c"

    Dim dtHistory As List(Of Structures.History) = GET_DATA_History(Scheme_Guid)
    ' An empty list means nothing to calculate; later lines index dtHistory(0).
    If (dtHistory.Count = 0) Then
      '...this scheme has no licensing requests
      '...Or the selected customer num/scheme quid doesn't exist
      Exit Sub
    End If

    Dim firstDate As DateTime = dtHistory(0).CreatedDate
    ' First of the current month minus one second, i.e. the last second of the previous month, so
    ' the running month is excluded.
    Dim dateEnd As DateTime = (New DateTime(Today.Year, Today.Month, 1)).AddSeconds(-1)

    ' Distinct request months: grouping by RequestMonth and taking each group's key keeps one
    ' entry per month, in the ascending order of first appearance.
    Dim historyMonths As ArrayList = New ArrayList(
      dtHistory.GroupBy(Function(h) h.RequestMonth).Select(Function(g) g.FirstOrDefault()).Select(Function(h) h.RequestMonth).ToArray()
    )

    Dim startMonth As Integer, endMonth As Integer
    ' Per year the month range is clipped at both ends: firstDate in October of year Y and dateEnd
    ' in February of Y+2 give Y 10–12, Y+1 1–12, Y+2 1–2.
    For y = firstDate.Year To dateEnd.Year
      startMonth = IIf(y = firstDate.Year, firstDate.Month, 1)
      endMonth = IIf(y = dateEnd.Year, dateEnd.Month, 12)
    Next


  End Sub
  Private Sub LoadJS()
    Dim js As New System.Text.StringBuilder, nl As String = Environment.NewLine

#Region "customers and schemes"
    Dim ex As Exception = Nothing
    Dim strExternSchemeDefinitionsPath As String = System.IO.Path.Combine("C:\NinjaAutoprovAppData\", "extern_scheme_definitions.xml")
    ' ex receives any read error from ReadTextData; the XML root element is "extern_schemes".
    Dim externSchemeDefinitions As AutoprovLibs.v2.Structures.ExternSchemesDefinition = HelpersObnorelPublic.Data.XMLtoGeneric(Of AutoprovLibs.v2.Structures.ExternSchemesDefinition)(HelpersObnorelPublic.InOut.ReadTextData(strExternSchemeDefinitionsPath, ex), "extern_schemes", Nothing)

    ' Customers with requests, plus a blank first item so the client checks see '' until a real
    ' customer is chosen.
    With dd_customers
      .DataSource = AutoprovLibs.v2.Queries.Licensing.GetRequestCustomers()
      .DataTextField = "Company"
      .DataValueField = "GUID"
      .DataBind()
      .Items.Insert(0, New ListItem("", ""))
    End With

    ' Global, so the ajax success code and doCalculation share it; it is reset on each lookup.
    js.Append(nl + "var arrHardCopies = new Array();")
    js.Append(nl + "var arrSchemes = new Array();")
    For Each cust In externSchemeDefinitions.Customers
      For Each sch In cust.ExternSchemes
        ' Only the description is JavaScript-encoded; both GUIDs are written as they are.
        js.AppendFormat(nl + "arrSchemes.push({{ cid:'{0}', sid:'{1}', sdesc:'{2}' }});", cust.CustomerGUID, sch.SchemeGUID, System.Web.HttpUtility.JavaScriptStringEncode(sch.Description))
      Next
    Next

    ' Earliest history entry for each customer/scheme pair, the start of the client month loop.
    Dim sql As String = "SELECT CustomerGUID, SchemeGUID, MIN(CreatedDate) AS FirstEntry " + _
      "FROM ninja_keys_request_license_history " + _
      "GROUP BY CustomerGUID, SchemeGUID"

    Dim dtb As DataTable = HelpersObnorelPublic.SQL2.GetDataTable(sql)
    js.Append(nl + "var arrFirstEntries = new Array();")
    For Each row As DataRow In dtb.Rows
      ' Formatted to the first of the month, so a mid-month FirstEntry still starts the loop at a
      ' month boundary.
      js.AppendFormat(nl + "arrFirstEntries.push({{ cid:'{0}', sid:'{1}', date:'{2}' }});", row("CustomerGUID"), row("SchemeGUID"), Format(row("FirstEntry"), "yyyy-MM-01"))
    Next
#End Region

    js.Append(nl + "$(function(){")
    js.AppendFormat(nl + "  var dd_schemes = $('#{0}');", dd_schemes.ClientID)
    ' Changing the customer rebuilds the scheme list with a blank option and only the schemes
    ' whose cid matches.
    js.AppendFormat(nl + "  $('#{0}').change(function(e){{", dd_customers.ClientID)
    js.Append(nl + "            dd_schemes.empty();")
    js.Append(nl + "            dd_schemes.append( $('<option/>') );")
    js.Append(nl + "            for (var i=0; i<arrSchemes.length; i++) if (arrSchemes[i].cid == $(this).val()) dd_schemes.append( $('<option/>').val(arrSchemes[i].sid).html(arrSchemes[i].sdesc) );")
    js.Append(nl + "        });")
    ' The click validates both selections and clears old year divs; the ajax emitted next calls
    ' doCalculation only on success.
    js.AppendFormat(nl + "  $('#{0}').click(function(e){{", btn_get.ClientID)
    js.Append(nl + "            e.preventDefault();")
    js.AppendFormat(nl + "      if ( $('#{0}').val()=='' ) {{ akDialogShow('Select a customer first!', false); return; }}", dd_customers.ClientID)
    js.AppendFormat(nl + "      if ( $('#{0}').val()=='' ) {{ akDialogShow('Select a scheme for calculation!', false); return; }}", dd_schemes.ClientID)
    js.AppendFormat(nl + "      $('#{0} div').remove();", div_results.ClientID)
    LoadJS_AjaxHardCopies(js)
    js.Append(nl + "        });")

    js.Append(nl + "});")
    Dim dateFirstDay As Date = Today

    js.Append(nl + "function doCalculation(){")
    js.AppendFormat(nl + "  var cid = $('#{0}').val(), cdesc = $('#{0} option:selected').text();", dd_customers.ClientID)
    js.AppendFormat(nl + "  var sid = $('#{0}').val(), sdesc = $('#{0} option:selected').text();", dd_schemes.ClientID)
    js.Append(nl + "    var firstDate=null;")
    ' Appending 'T00:00:00' makes the browser parse local time; a bare date string would parse as
    ' UTC and could land on the previous day.
    js.Append(nl + "    for (var i=0; i<arrFirstEntries.length; i++) if (cid==arrFirstEntries[i].cid && sid==arrFirstEntries[i].sid) firstDate=new Date(arrFirstEntries[i].date+'T00:00:00');")
    js.Append(nl + "    if (firstDate==null) return;")
    js.AppendFormat(nl + "  var $results = $('#{0}');", div_results.ClientID)
    js.Append(nl + "        var calcDate = firstDate;")
    ' JavaScript months are zero-based, hence Month - 1; server month 6 gives new Date(Y, 5, 1),
    ' so while(calcDate<dateEnd) stops before the current month.
    js.AppendFormat(nl + "  var dateEnd = new Date({0}, {1}, 1);", dateFirstDay.Year, dateFirstDay.Month - 1)
    js.AppendFormat(nl + "  var uri_download = '{0}';", Me.ResolveUrl("~/handlers/licensing/licenseCalcDownloadPDF.ashx"))
    ' The {0} {1} {2} placeholders are filled per month with guid, year and month at the href
    ' assignment.
    js.Append(nl + "        uri_download += '?guid={0}&y={1}&m={2}'")
    js.Append(nl + "        while(calcDate<dateEnd) {")
    js.Append(nl + "            var calcYear = calcDate.getFullYear();")
    js.Append(nl + "            var calcMonth = calcDate.getMonth()+1;")
    ' One div per year, prepended so later years sit on top; its table holds 12 cells, and month m
    ' goes in cell index m-1.
    js.Append(nl + "            var selector_div_result = 'div.div_result_' + calcYear;")
    js.Append(nl + "            var selector_div_month_td = selector_div_result + ' table td:eq('+ parseInt(calcMonth-1) +')';")
    js.Append(nl + "            if ( $results.find(selector_div_result).length == 0 ) {")
    js.Append(nl + "                var $result = $('<div/>').addClass('div_result_'+calcYear).prependTo($results);")
    js.Append(nl + "                $result.append( $('<div/>').html(calcYear) );")
    js.Append(nl + "                $result.append( $('<table><tr><td/><td/><td/><td/><td/><td/><td/><td/><td/><td/><td/><td/></tr></table>') );")
    js.Append(nl + "            }")
    js.Append(nl + "            $(selector_div_month_td).addClass('td_loading');")
    js.Append(nl + "            var $link = $('<a/>').prependTo($(selector_div_month_td));")
    ' A GUID from the preloaded hard copies wins; otherwise the handler is called for that month.
    js.Append(nl + "            var guid = get_guid_from_array(calcYear, calcMonth);")
    js.Append(nl + "            if (!guid || guid.length==0) {")
    js.Append(nl + "                guid = get_guid_from_handler(calcYear, calcMonth, cid, cdesc, sid, sdesc);")
    js.Append(nl + "            }")
    ' A non-empty GUID gives a PDF icon and a 'MM.YYYY' label linked to the download handler, e.g.
    ' month 3 shows '03.' plus the year; otherwise only the label and td_error.
    js.Append(nl + "            if (guid.length>0) {")
    js.AppendFormat(nl + "          $link.append( $('<div/>').append( $('<img/>').attr('src', '{0}') ) );", Me.ResolveUrl(Consts.URLs.Images.Icons.x48.pdf))
    js.Append(nl + "                $link.append( $('<div/>').html( '{0}{1}.{2}'.format(calcMonth<10?'0':'', calcMonth, calcYear) ) );")
    js.Append(nl + "                $link.attr('href', uri_download.format(guid, calcYear, calcMonth));")
    js.Append(nl + "                $link.attr('target', '_blank')")
    js.Append(nl + "            } else {")
    js.Append(nl + "                $link.append( $('<div/>').html( '{0}{1}.{2}'.format(calcMonth<10?'0':'', calcMonth, calcYear) ) );")
    js.Append(nl + "                $(selector_div_month_td).addClass('td_error');")
    js.Append(nl + "            }")
    js.Append(nl + "            $(selector_div_month_td).removeClass('td_loading');")
    ' calcDate always sits on day 1, so adding one month never overflows past a short month.
    js.Append(nl + "            calcDate.setMonth(calcDate.getMonth()+1);")
    js.Append(nl + "        }")
    js.Append(nl + "}")

    ' Falls through to undefined when no entry matches, which doCalculation's !guid check treats
    ' as missing.
    js.Append(nl + "function get_guid_from_array(y, m){")
    js.Append(nl + "    for (var i=0; i<arrHardCopies.length; i++) if (arrHardCopies[i].y==y && arrHardCopies[i].m==m) return arrHardCopies[i].guid;")
    js.Append(nl + "}")

    ' async:false makes responseText available on return, so each missing month blocks the loop
    ' until the handler answers.
    js.Append(nl + "function get_guid_from_handler(y, m, cid, cdesc, sid, sdesc){")
    js.Append(nl + "    return $.ajax({")
    js.Append(nl + "        type: 'GET',")
    js.Append(nl + "        async: false,")
    js.AppendFormat(nl + "  url: '{0}',", Me.ResolveUrl("~/handlers/licensing/licenseCalculation.ashx"))
    js.Append(nl + "        data: { y:y, m:m, cid:cid, cdesc:cdesc, sid:sid, sdesc:sdesc }")
    js.Append(nl + "    }).responseText;")
    js.Append(nl + "}")


    ' The fixed key keeps a second registration under the same type from adding the block again;
    ' True wraps it in script tags.
    ScriptManager.RegisterClientScriptBlock(Me.Page, Me.Page.GetType(), "js_editor_licensing_licenseCalculation", js.ToString(), True)
  End Sub

  ''' <summary>
  ''' Appends the lookup of stored copies for the chosen customer and scheme; its success code
  ''' rebuilds arrHardCopies from the returned Year/Month/GUID items, then calls doCalculation so
  ''' the month loop sees them.
  ''' </summary>
  Private Sub LoadJS_AjaxHardCopies(ByRef js As Text.StringBuilder)
    Dim nl As String = Environment.NewLine

    Dim urlAjaxHandler As String = Me.ResolveUrl("~/handlers/licensing/licenseCalcHardCopies.ashx")
    Dim ajaxData As String = String.Format("cid:$('#{0}').val(), sid:$('#{1}').val()", dd_customers.ClientID, dd_schemes.ClientID)

    Dim onSuccess As String, onError As String, jsOnSuccess As New Text.StringBuilder()

    onSuccess = ""
    onError = ""
    jsOnSuccess.Append("arrHardCopies = new Array(); if (data) {")
    jsOnSuccess.Append("  for (var i=0; i<data.length; i++) arrHardCopies.push({ y:data[i].Year, m:data[i].Month, guid:data[i].GUID })")
    jsOnSuccess.Append("}")
    jsOnSuccess.Append("doCalculation();")
    js.AppendLine()
    js.Append(HelpersObnorelPublic.jQuery.jQueryAjax(urlAjaxHandler, 10, ajaxData, jsOnSuccess.ToString(), onSuccess, onError))
    js.AppendLine()
  End Sub


End Class
