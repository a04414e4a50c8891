<%@ Page %>
<%@ Register TagPrefix="mv" Namespace="C1.Web.MiviTo" Assembly="C1.Web.MiviTo" %>
<html><body><form runat="server">
<mv:MiviTo ID="Chart1" runat="server" Width="400" Height="300" >
<Serializer Value="&lt;Chart&gt;&lt;Header Visible=&quot;True&quot; Text=&quot;Tested header&quot;/&gt;&lt;ChartGroups&gt;&lt;ChartGroup ChartType=&quot;Bar&quot;&gt;&lt;Series Label=&quot;A&quot;&gt;&lt;X&gt;1 2 3&lt;/X&gt;&lt;Y&gt;3 5 4&lt;/Y&gt;&lt;/Series&gt;&lt;/ChartGroup&gt;&lt;/ChartGroups&gt;&lt;/Chart&gt;" />
<MapAreas>
<mv:MapArea Shape="Rectangle" Coords="1,2,30,40" HRef="more.aspx" Tooltip="More" />
<mv:MapArea Name="Header" IsCustom="False" Tooltip="#TEXT" />
</MapAreas>
</mv:MiviTo>
</form></body></html>
