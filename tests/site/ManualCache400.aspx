<%@ Page %>
<%@ Register TagPrefix="mv" Namespace="C1.Web.MiviTo" Assembly="C1.Web.MiviTo" %>
<html><body><form runat="server">
<mv:MiviTo ID="Chart1" runat="server" Width="400" Height="300" ImageRenderMethod="Manual" ImageTransferMethod="Cache"></mv:MiviTo>
</form></body></html>
