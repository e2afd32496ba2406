<%@ Page Inherits="editor_licensing_licenseCalculationBIS" %>
<!DOCTYPE html>
<html>
<head runat="server">
  <title>License calculation</title>
  <script src="../../node_modules/jquery/dist/jquery.min.js"></script>
  <script src="../../js/helpers.js"></script>
</head>
<body>
  <form runat="server">
    <asp:ScriptManager runat="server" />
    <asp:DropDownList ID="dd_customers" runat="server" />
    <asp:DropDownList ID="dd_schemes" runat="server" />
    <asp:Button ID="btn_get" runat="server" Text="Get" />
    <asp:HiddenField ID="hid_date" runat="server" />
    <div id="div_results" runat="server"></div>
    <div id="div_licenseCalculation_console" runat="server"></div>
  </form>
</body>
</html>
