' Map areas through a MiviTo control and MapAreas.RenderToString: no page needed.
Public Class MapAreaTests

    ''' <summary>
    ''' Builds a 400x300 chart with ID Chart1 and puts one series into Group0 for each array passed.
    ''' With no arrays, the group gets no series at all.
    ''' </summary>
    Friend Shared Function NewChart(ByVal type As Chart2DTypeEnum, ByVal ParamArray series As Double()()) As MiviTo
        Dim chart As New MiviTo()
        chart.ID = "Chart1"
        chart.Width = New System.Web.UI.WebControls.Unit(400)
        chart.Height = New System.Web.UI.WebControls.Unit(300)
        Dim grp As ChartGroup = chart.ChartGroups.Group0
        grp.ChartType = type
        For Each values As Double() In series
            ' Each new series is labelled from the list count after it is added. In VB "&" binds
            ' looser than "-", so this is "S" & (Count - 1). The first series added gives Count 1
            ' and the label S0, the second gives S1.
            Dim s As ChartDataSeries = grp.ChartData.SeriesList.AddNewSeries()
            s.Label = "S" & grp.ChartData.SeriesList.Count - 1
            s.Length = values.Length
            ' X values run 1..n, so point p always has x = p + 1. The bar test relies on this for
            ' #XVAL.
            s.X.CopyDataIn(Enumerable.Range(1, values.Length).Select(Function(i) CDbl(i)).ToArray())
            s.Y.CopyDataIn(values)
        Next
        Return chart
    End Function

    ''' <summary>
    ''' The cast reaches the collection's own members (Add, GetByName, enumeration), which the
    ''' MapAreas property type does not expose.
    ''' </summary>
    Private Shared Function Areas(ByVal chart As MiviTo) As MapAreaCollection
        Return CType(chart.MapAreas, MapAreaCollection)
    End Function

    Private Shared Function Render(ByVal chart As MiviTo) As String
        ' The map name passed here is the one the tests expect in the NAME attribute of the map
        ' tag.
        Return chart.MapAreas.RenderToString("Chart1_MAP")
    End Function

    Private Shared Function AreaTags(ByVal html As String) As String()
        ' The pattern is case-sensitive and keeps only upper-case "<AREA " tags, in document
        ' order. The map tag and any script text are not included.
        Return Regex.Matches(html, "<AREA [^>]*>").Cast(Of Match)().Select(Function(m) m.Value).ToArray()
    End Function

    Private Shared Function RectCoords(ByVal r As Rectangle) As String
        ' Formats left, top, right and bottom inside quotes. For example, Rectangle(10, 20, 30,
        ' 40) gives "10,20,40,60", because right is 10+30 and bottom is 20+40.
        Return String.Format("""{0},{1},{2},{3}""", r.Left, r.Top, r.Right, r.Bottom)
    End Function

    <Fact>
    Public Sub CustomAreasWriteTheirShapesAndEncodeAllButJavaScript()
        ' The chart has no series, and no built-in area is set, so only the two custom areas can
        ' produce tags.
        Dim chart As MiviTo = NewChart(Chart2DTypeEnum.XYPlot)
        Dim circle As New MapArea()
        circle.Shape = AreaShapeEnum.Circle
        circle.Coords = New Integer() {10, 20, 5}
        circle.HRef = "javascript:go('a&b')"
        circle.Tooltip = "A & B"
        circle.Attributes = "target=""_blank"""
        Areas(chart).Add(circle)
        Dim poly As New MapArea()
        poly.Shape = AreaShapeEnum.Polygon
        poly.Coords = New Integer() {0, 0, 9, 0, 9, 9}
        poly.HRef = "page.aspx?a=1&b=2"
        Areas(chart).Add(poly)

        ' The circle is added first, but the expected tags list the polygon first: custom areas
        ' come out in reverse order of addition.
        Dim html As String = Render(chart)

        ' The rendered text starts with a line break before the map tag. The comparison ignores
        ' case, so the tag's letter case is not checked.
        Assert.StartsWith(Environment.NewLine & "<map NAME=""Chart1_MAP"">", html, StringComparison.OrdinalIgnoreCase)
        ' HRef and Tooltip (written as TITLE) are HTML-encoded, so "&" becomes "&amp;", except for
        ' the javascript: link, which is kept as written. Attributes are appended unchanged after
        ' the other attributes.
        Assert.Equal(New String() {
            "<AREA SHAPE=poly COORDS=""0,0,9,0,9,9"" HREF=""page.aspx?a=1&amp;b=2"">",
            "<AREA SHAPE=circle COORDS=""10,20,5"" HREF=""javascript:go('a&b')"" TITLE=""A &amp; B"" target=""_blank"">"}, AreaTags(html))
    End Sub

    <Fact>
    Public Sub BuiltInAreasStayEmptyUntilSetAndHiddenElementsGiveNone()
        ' Every built-in area exists from the start, in the fixed order checked below. AllEmpty is
        ' true because none has a tooltip or link yet.
        Dim chart As MiviTo = NewChart(Chart2DTypeEnum.XYPlot, New Double() {1, 2})
        Assert.True(chart.MapAreas.AllEmpty)
        Assert.Equal(New String() {"ChartArea", "ChartData", "ChartLabel", "Header", "Footer", "Legend", "LegendItem", "PlotArea", "AxisX", "AxisY", "AxisY2"},
                     Areas(chart).Cast(Of MapArea)().Select(Function(a) a.Name).ToArray())

        ' Footer.Visible is never set. The empty result therefore shows that an invisible footer
        ' yields no area, even with a tooltip and text.
        Areas(chart).GetByName("Footer").Tooltip = "#TEXT"
        chart.Footer.Text = "hidden footer"
        Assert.Empty(AreaTags(Render(chart)))
    End Sub

    <Fact>
    Public Sub HeaderAreaCarriesItsTextAndRectangle()
        ' #TEXT is replaced by the header text, and the result is HTML-encoded, so "<2026>"
        ' becomes "&lt;2026&gt;". A token the renderer does not know, such as #UNSET, stays in the
        ' title literally.
        Dim chart As MiviTo = NewChart(Chart2DTypeEnum.XYPlot, New Double() {1, 2})
        chart.Header.Visible = True
        chart.Header.Text = "Sales <2026>"
        Areas(chart).GetByName("Header").Tooltip = "#TEXT #UNSET"

        Dim tags As String() = AreaTags(Render(chart))

        Dim r As New Rectangle(chart.Header.Location, chart.Header.Size)
        Assert.Equal(New String() {"<AREA SHAPE=rect COORDS=" & RectCoords(r) & " TITLE=""Sales &lt;2026&gt; #UNSET"">"}, tags)
    End Sub

    <Fact>
    Public Sub PlotAreaWritesTheCoordinateScriptOfEachGroup()
        ' The X axis is pinned to 0..100, so the script's linear mapping can be checked against a
        ' known data value.
        Dim chart As MiviTo = NewChart(Chart2DTypeEnum.XYPlot, New Double() {0, 10})
        chart.ChartArea.AxisX.Min = 0
        chart.ChartArea.AxisX.Max = 100
        Areas(chart).GetByName("PlotArea").HRef = "#"

        Dim html As String = Render(chart)

        Dim plot As PlotArea = chart.ChartArea.PlotArea
        Assert.Contains("<AREA SHAPE=rect COORDS=" & RectCoords(New Rectangle(plot.Location, plot.Size)) & " HREF=""#"">", html)
        ' Captures the multiplier and the offset of the x mapping in the group's JavaScript
        ' function. The character class allows a sign, a decimal point and an exponent.
        Dim m As Match = Regex.Match(html, "function Chart1_Group0_CoordToDataCoord\(x,y\)\s*\{[^}]*dp\.x=x\*([-0-9.E]+)\+([-0-9.E]+);")
        Assert.True(m.Success, html)
        Dim px As Integer, py As Integer
        ' Data point (50, 5) is turned into pixels and back through the script's formula. The
        ' 49..51 range absorbs the rounding to whole pixels.
        chart.ChartGroups.Group0.DataCoordToCoord(50, 5, px, py)
        ' Parsed with the invariant culture because the script text uses "." as its decimal
        ' separator.
        Dim dataX As Double = px * Double.Parse(m.Groups(1).Value, Globalization.CultureInfo.InvariantCulture) + Double.Parse(m.Groups(2).Value, Globalization.CultureInfo.InvariantCulture)
        Assert.InRange(dataX, 49.0, 51.0)
        ' No function is written for Group1, which holds no series in this chart.
        Assert.DoesNotContain("Group1_CoordToDataCoord", html)
    End Sub

    <Fact>
    Public Sub BarChartDataGivesOneAreaPerPointWithItsValues()
        Dim chart As MiviTo = NewChart(Chart2DTypeEnum.Bar, New Double() {10, 20, 30}, New Double() {5, 15, 25})
        ' Besides #TEXT (the series label), the tokens give the series index, the point index, and
        ' the X and Y values. For series 1, point 2 this gives the title "S1 1:2 x=3 y=25".
        Areas(chart).GetByName("ChartData").Tooltip = "#TEXT #ISERIES:#IPOINT x=#XVAL y=#YVAL"

        Dim tags As String() = AreaTags(Render(chart))

        Dim grp As ChartGroup = chart.ChartGroups.Group0
        ' Series are written last to first, so the first series lies on top.
        Dim expected As New List(Of String)
        ' Walks the series from last to first and each series' points in order, matching the order
        ' in which the renderer writes them: six tags in all.
        For s As Integer = 1 To 0 Step -1
            For p As Integer = 0 To 2
                ' The Y value is formatted with the default conversion, so 25.0 appears as "25".
                ' Each rectangle comes from the group's own DataIndexToRect, so the test does not
                ' depend on the bar layout.
                expected.Add(String.Format("<AREA SHAPE=rect COORDS={0} TITLE=""S{1} {1}:{2} x={3} y={4}"">",
                    RectCoords(grp.DataIndexToRect(s, p)), s, p, p + 1, grp.ChartData(s).Y(p)))
            Next
        Next
        Assert.Equal(expected.ToArray(), tags)
    End Sub

    <Fact>
    Public Sub PieWedgesArePolygonsFromTheCentreAlongTheRim()
        ' The values 1 and 3 total 4, so the first wedge covers a quarter of the pie and the
        ' second covers three quarters.
        Dim chart As MiviTo = NewChart(Chart2DTypeEnum.Pie, New Double() {1, 3})
        Areas(chart).GetByName("ChartData").HRef = "p#IPOINT"

        Dim tags As String() = AreaTags(Render(chart))

        ' One polygon comes out per point, in point order, which is why tags(p) can be paired with
        ' point p below.
        Assert.Equal(2, tags.Length)
        Dim grp As ChartGroup = chart.ChartGroups.Group0
        For p As Integer = 0 To 1
            ' For a pie, the test reads the wedge rectangle's X and Y as the centre: the polygon's
            ' first pair must equal them, and the radius is measured from them.
            Dim r As Rectangle = grp.DataIndexToRect(0, p)
            Dim cx As Integer, cy As Integer
            Assert.True(grp.DataIndexToCoord(0, p, cx, cy))
            Dim tag As String = tags(p)
            Assert.Contains("SHAPE=poly COORDS=""" & r.X & "," & r.Y & ",", tag)
            Assert.Contains("HREF=""p" & p & """", tag)
            Dim coords As Integer() = Regex.Match(tag, "COORDS=""([^""]*)""").Groups(1).Value.Split(","c).Select(Function(v) Integer.Parse(v)).ToArray()
            ' Every rim point lies at the wedge's radius from the centre.
            Dim radius As Double = Math.Sqrt((cx - r.X) ^ 2 + (cy - r.Y) ^ 2)
            ' Starts at index 2 to skip the centre pair. The 1.5-pixel tolerance covers rounding
            ' the rim points to integers.
            For i As Integer = 2 To coords.Length - 1 Step 2
                Assert.InRange(Math.Sqrt((coords(i) - r.X) ^ 2 + (coords(i + 1) - r.Y) ^ 2), radius - 1.5, radius + 1.5)
            Next
        Next
        ' The first wedge spans a quarter of the pie, the second three quarters.
        Assert.Equal(90, Math.Abs(grp.DataIndexToRect(0, 0).Height))
        ' Depth without elevation leaves the wedges round.
        chart.ChartArea.PlotArea.View3D.Depth = 10
        ' After Depth is changed, the same tags must come out again.
        Assert.Equal(tags, AreaTags(Render(chart)))
    End Sub

    <Fact>
    Public Sub AreaChartGivesTheFourBandsThenOneQuadPerSegment()
        ' Three points give two segments, each drawn as one quadrilateral down to the baseline.
        Dim chart As MiviTo = NewChart(Chart2DTypeEnum.Area, New Double() {1, 4, 2})
        Areas(chart).GetByName("ChartArea").Tooltip = "outside"
        Areas(chart).GetByName("ChartData").Tooltip = "#TEXT"

        Dim html As String = Render(chart)

        Dim plot As PlotArea = chart.ChartArea.PlotArea
        Dim bands As String() = AreaTags(html).Where(Function(t) t.Contains("outside")).ToArray()
        ' The ChartArea area is written as bands around the plot area. The top band runs from y 0
        ' to the plot's top, and the bottom band runs from the plot's bottom to the chart height
        ' of 300; both span the full width of 400.
        Assert.Contains("<AREA SHAPE=rect COORDS=""0,0,400," & plot.Location.Y & """ TITLE=""outside"">", bands)
        Assert.Contains("<AREA SHAPE=rect COORDS=""0," & plot.Location.Y + plot.Size.Height & ",400,300"" TITLE=""outside"">", bands)
        Dim quads As String() = AreaTags(html).Where(Function(t) t.Contains("TITLE=""S0""")).ToArray()
        Assert.Equal(2, quads.Length)
        Dim grp As ChartGroup = chart.ChartGroups.Group0
        Dim x1 As Integer, y1 As Integer, x0 As Integer, y0 As Integer
        grp.DataCoordToCoord(1, 1, x1, y1)
        grp.DataCoordToCoord(1, 0, x0, y0)
        ' The first quadrilateral starts at the top of point x=1 (y=1) and its last pair is the
        ' baseline point (1, 0), so the outline goes along the data and closes back down.
        Assert.StartsWith("<AREA SHAPE=poly COORDS=""" & x1 & "," & y1 & ",", quads(0))
        Assert.Contains("," & x0 & "," & y0 & """", quads(0))
        ' The ChartArea area itself stays built-in after the bands are written.
        Assert.False(Areas(chart).GetByName("ChartArea").IsCustom)
        ' A visible series without points adds no segment.
        Dim withEmpty As MiviTo = NewChart(Chart2DTypeEnum.Area, New Double() {1, 4, 2}, New Double() {})
        ' The second series is empty, so only S0's two segments are counted.
        Areas(withEmpty).GetByName("ChartData").Tooltip = "#TEXT"
        Assert.Equal(2, AreaTags(Render(withEmpty)).Count(Function(t) t.Contains("TITLE=""S0""")))
    End Sub

    <Fact>
    Public Sub StackedAreaSegmentsRiseOnTheSeriesBelowAndHolesAreDropped()
        ' Series 0 is flat at 1. Series 1 has a hole (NaN) at its second point.
        Dim chart As MiviTo = NewChart(Chart2DTypeEnum.Area, New Double() {1, 1, 1}, New Double() {2, Double.NaN, 2})
        Dim grp As ChartGroup = chart.ChartGroups.Group0
        ' Stacking puts series 1 on top of series 0. Its first point therefore sits at y = 1 + 2 =
        ' 3, the value checked below.
        grp.Stacked = True
        ' ExcludeHoles drops the NaN point, so points 1 and 3 of series 1 join into a single
        ' segment instead of two broken ones.
        grp.ChartData(1).Display = SeriesDisplayEnum.ExcludeHoles
        Areas(chart).GetByName("ChartData").Tooltip = "#TEXT"

        Dim quads As String() = AreaTags(Render(chart)).Where(Function(t) t.Contains("S1")).ToArray()

        ' Without the hole, points 1 and 3 of series 1 make one segment, stacked on series 0.
        Assert.Single(quads)
        Dim x As Integer, y As Integer
        grp.DataCoordToCoord(1, 3, x, y)
        Assert.StartsWith("<AREA SHAPE=poly COORDS=""" & x & "," & y & ",", quads(0))
    End Sub

    <Fact>
    Public Sub RadarAndPolarDataAreas()
        ' Two series of four points each. With Filled set, each series gives one polygon of all
        ' its points.
        Dim radar As MiviTo = NewChart(Chart2DTypeEnum.Radar, New Double() {1, 2, 3, 4}, New Double() {2, 2, 2, 2})
        radar.ChartGroups.Group0.Radar.Filled = True
        Areas(radar).GetByName("ChartData").Tooltip = "#TEXT"
        Areas(radar).GetByName("PlotArea").Tooltip = "plot"

        Dim html As String = Render(radar)

        ' One polygon of all its points per filled series.
        Dim fills As String() = AreaTags(html).Where(Function(t) t.Contains("TITLE=""S")).ToArray()
        Assert.Equal(2, fills.Length)
        ' Four points give eight numbers in the polygon's coordinate list.
        Assert.All(fills, Sub(t) Assert.Equal(8, Regex.Match(t, "COORDS=""([^""]*)""").Groups(1).Value.Split(","c).Length))
        ' The PlotArea tooltip makes the renderer write its coordinate script, whose radar form
        ' declares this array.
        Assert.Contains("var xv = new Array(", html)

        Dim polar As MiviTo = NewChart(Chart2DTypeEnum.Polar, New Double() {1, 2, 3})
        Areas(polar).GetByName("ChartData").Tooltip = "#IPOINT"
        Areas(polar).GetByName("PlotArea").Tooltip = "plot"
        html = Render(polar)
        ' Three polar points give three rectangles; the PlotArea's own rectangle is excluded by
        ' its "plot" title.
        Assert.Equal(3, AreaTags(html).Count(Function(t) t.StartsWith("<AREA SHAPE=rect") AndAlso Not t.Contains("plot")))
        Assert.Contains("var theta = Math.atan2(sinx,cosx);", html)
        Dim square As Rectangle = polar.ChartArea.AxisX.GetAxisRect()
        ' The script measures x from the centre of the X axis square. CInt rounds half to even, so
        ' a centre of 200.5 would be written as 200.
        Assert.Contains("var cosx = x-" & CInt(square.X + square.Width / 2) & ";", html)
    End Sub

    <Fact>
    Public Sub LabelAndLegendItemAreas()
        Dim chart As MiviTo = NewChart(Chart2DTypeEnum.XYPlot, New Double() {3, 4}, New Double() {5, 6})
        ' Series 1 is excluded, and only one legend item area, for series 0, is expected.
        chart.ChartGroups.Group0.ChartData(1).Display = SeriesDisplayEnum.Exclude
        Dim lbl As C1.Win.C1Chart.Label = chart.ChartLabels.LabelsCollection.AddNewLabel()
        lbl.Text = "peak"
        lbl.Visible = True
        lbl.AttachMethodData.SeriesIndex = 0
        lbl.AttachMethodData.PointIndex = 1
        ' An invisible label is added so the test can show that it produces no area.
        Dim hidden As C1.Win.C1Chart.Label = chart.ChartLabels.LabelsCollection.AddNewLabel()
        hidden.Text = "hidden"
        hidden.Visible = False
        Areas(chart).GetByName("ChartLabel").Tooltip = "#TEXT at #IPOINT"
        Areas(chart).GetByName("LegendItem").HRef = "s#ISERIES"
        chart.Legend.Visible = True

        Dim tags As String() = AreaTags(Render(chart))

        ' Exactly two tags are expected: the legend item for series 0 (HRef s0), then the visible
        ' label. The label is attached to point 1, so its title reads "peak at 1".
        Assert.Equal(New String() {
            "<AREA SHAPE=rect COORDS=" & RectCoords(chart.Legend.RectFromSeries(0, 0)) & " HREF=""s0"">",
            "<AREA SHAPE=rect COORDS=" & RectCoords(New Rectangle(lbl.Location, lbl.Size)) & " TITLE=""peak at 1"">"}, tags)
    End Sub

    <Fact>
    Public Sub CoordsConverterRoundTripsAndRejectsBadText()
        Dim converter As New C1.Web.MiviToBase.CoordsConverter()
        ' Spaces around the numbers are trimmed when parsing. Converting back joins the numbers
        ' with bare commas.
        Dim coords As Integer() = CType(converter.ConvertFrom(Nothing, Nothing, " 1, 22 ,333"), Integer())
        Assert.Equal(New Integer() {1, 22, 333}, coords)
        Assert.Equal("1,22,333", converter.ConvertTo(Nothing, Nothing, coords, GetType(String)))
        ' A new custom area has no coordinates yet.
        Assert.Equal("", converter.ConvertTo(Nothing, Nothing, New MapArea().Coords, GetType(String)))
        ' An empty element between two commas is rejected with a FormatException rather than being
        ' read as zero.
        Assert.Throws(Of FormatException)(Function() converter.ConvertFrom(Nothing, Nothing, "1,,2"))
    End Sub

End Class
