<%@ Page %>
<%@ Register TagPrefix="mv" Namespace="C1.Web.MiviTo" Assembly="C1.Web.MiviTo" %>
<html>
<head><title>MiviTo example</title></head>
<body>
<form runat="server">
<mv:MiviTo ID="Chart1" runat="server" Width="500" Height="300">
<Serializer Value="&lt;Chart&gt;&lt;Header Visible=&quot;True&quot; Text=&quot;Quarterly sales&quot;/&gt;&lt;Legend Visible=&quot;True&quot;/&gt;&lt;ChartGroups&gt;&lt;ChartGroup ChartType=&quot;Bar&quot;&gt;&lt;Series Label=&quot;2025&quot;&gt;&lt;X&gt;1 2 3 4&lt;/X&gt;&lt;Y&gt;12 18 15 22&lt;/Y&gt;&lt;/Series&gt;&lt;Series Label=&quot;2026&quot;&gt;&lt;X&gt;1 2 3 4&lt;/X&gt;&lt;Y&gt;14 16 21 25&lt;/Y&gt;&lt;/Series&gt;&lt;/ChartGroup&gt;&lt;/ChartGroups&gt;&lt;/Chart&gt;" />
<MapAreas>
<mv:MapArea Shape="Rectangle" Coords="0,0,120,30" HRef="Default.aspx" Tooltip="Reload the chart" />
<mv:MapArea Name="ChartData" IsCustom="False" Tooltip="#TEXT, quarter #XVAL: #YVAL" />
</MapAreas>
</mv:MiviTo>
</form>
</body>
</html>
