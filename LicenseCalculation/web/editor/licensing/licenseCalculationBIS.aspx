<%@ Page Language="C#" Inherits="editor_licensing_licenseCalculationBIS" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Licence calculation</title>
    <script src="../../js/jquery.min.js"></script>
    <script src="../../js/common.js"></script>
    <style>
        div[class^=div_result_] table td { width: 64px; height: 80px; border: 1px solid #ccc; text-align: center; vertical-align: top; }
        td.td_loading { background: #ffd; }
        td.td_error { background: #fdd; }
    </style>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <div>
            Customer <asp:DropDownList ID="dd_customers" runat="server" />
            Scheme <asp:DropDownList ID="dd_schemes" runat="server" />
            <asp:Button ID="btn_get" runat="server" Text="Get" />
            <asp:HiddenField ID="hid_date" runat="server" />
        </div>
        <div id="div_results" runat="server"></div>
        <div id="div_licenseCalculation_console" runat="server"></div>
    </form>
</body>
</html>
