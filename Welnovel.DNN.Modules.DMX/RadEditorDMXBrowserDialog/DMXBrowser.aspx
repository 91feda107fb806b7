<%@ Page Inherits="Welnovel.DNN.Modules.DMX.RadEditorDMXBrowserDialog.DMXBrowser" AutoEventWireup="false" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<!DOCTYPE html>
<html>
<head><title>DMX</title></head>
<body>
    <form id="frmDMXBrowser" runat="server">
        <telerik:RadFileExplorer ID="ctlFiles" runat="server" />
    </form>
</body>
</html>
