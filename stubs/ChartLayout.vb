' Stand-in for the chart engine that the project imports (outside code that can't be had): only the members the project calls.

Imports System.Drawing.Drawing2D

Namespace C1.Win.C1Chart

    Friend Structure AxisScale
        Public Min As Double
        Public Max As Double
        Public Unit As Double
    End Structure

    ''' <summary>What group 0's chart type makes of the chart: axes, one pie, or a circle.</summary>
    Friend Enum LayoutMode
        XY
        Pie
        Circular
    End Enum

    ''' <summary>
    ''' One layout of the chart at its current Size: the element rectangles, the axis scales and the
    ''' data geometry. Drawing and every geometry query use it, so they always agree.
    ''' </summary>
    Friend Class ChartLayout
        Private Const Margin As Integer = 5
        Private Const Pad As Integer = 4
        Private Const MarkerSize As Integer = 6
        Private Const Swatch As Integer = 10
        Private Const MaxTicks As Integer = 200

        Private Shared ReadOnly Palette As Color() = { _
            Color.FromArgb(31, 119, 180), Color.FromArgb(255, 127, 14), Color.FromArgb(44, 160, 44), _
            Color.FromArgb(214, 39, 40), Color.FromArgb(148, 103, 189), Color.FromArgb(140, 86, 75), _
            Color.FromArgb(227, 119, 194), Color.FromArgb(127, 127, 127), Color.FromArgb(188, 189, 34), _
            Color.FromArgb(23, 190, 207)}

        Private ReadOnly _chart As C1Chart
        Friend ReadOnly Mode As LayoutMode
        Friend HeaderRect As Rectangle
        Friend FooterRect As Rectangle
        Friend LegendRect As Rectangle
        Friend AreaRect As Rectangle
        Friend PlotRect As Rectangle
        Private ReadOnly _axisRects(2) As Rectangle
        Private ReadOnly _scales(2) As AxisScale
        Private _hasY2 As Boolean
        Private _textHeight As Integer
        Private _areaTitleHeight As Integer
        Private ReadOnly _legendEntries As New List(Of KeyValuePair(Of Point, Rectangle))
        Private ReadOnly _labelSizes As New Dictionary(Of Label, Size)
        ' Bars: the narrowest X spacing of each group, in data units.
        Private ReadOnly _barSlot(1) As Double
        ' Pie: (series, point) -> Rectangle(centreX, centreY, startAngle, sweepAngle).
        Private ReadOnly _wedges As New Dictionary(Of Point, Rectangle)
        Private _centre As Point
        Private _radius As Double
        ' Radar: number of spokes and the X value each spoke stands for.
        Private _spokes As Integer = 1
        Private _spokeValues As Double() = {0.0}

        Friend Sub New(ByVal chart As C1Chart)
            _chart = chart
            Select Case CategoryOf(Group(0).ChartType)
                Case LayoutMode.Pie : Mode = LayoutMode.Pie
                Case LayoutMode.Circular : Mode = LayoutMode.Circular
                Case Else : Mode = LayoutMode.XY
            End Select
            Using bmp As New Bitmap(1, 1)
                Using g As Graphics = Graphics.FromImage(bmp)
                    Using textFont As Font = MakeFont(False), titleFont As Font = MakeFont(True)
                        Build(g, textFont, titleFont)
                    End Using
                End Using
            End Using
        End Sub

#Region "Building"

        Private Sub Build(ByVal g As Graphics, ByVal textFont As Font, ByVal titleFont As Font)
            Dim w As Integer = _chart.Size.Width
            Dim h As Integer = _chart.Size.Height
            _textHeight = CInt(Math.Ceiling(textFont.GetHeight(g)))
            Dim top As Integer = Margin
            Dim bottom As Integer = h - Margin
            Dim right As Integer = w - Margin

            ' Header and footer take space only when visible and not blank.
            If _chart.Header.Visible AndAlso _chart.Header.Text.Length > 0 Then
                Dim sz As Size = Measure(g, _chart.Header.Text, titleFont)
                ' The header is always centred at the top and the footer at the bottom in this
                ' stub, whereas the chart library places each title by its own Compass setting.
                HeaderRect = New Rectangle((w - sz.Width - 2 * Pad) \ 2, top, sz.Width + 2 * Pad, sz.Height + 2 * Pad)
                top = HeaderRect.Bottom + Margin
            End If
            If _chart.Footer.Visible AndAlso _chart.Footer.Text.Length > 0 Then
                Dim sz As Size = Measure(g, _chart.Footer.Text, titleFont)
                FooterRect = New Rectangle((w - sz.Width - 2 * Pad) \ 2, bottom - sz.Height - 2 * Pad, sz.Width + 2 * Pad, sz.Height + 2 * Pad)
                bottom = FooterRect.Top - Margin
            End If

            ' Legend on the right: an entry for every series not excluded, of both groups.
            If _chart.Legend.Visible Then
                Dim lineH As Integer = Math.Max(_textHeight + 4, Swatch + 4)
                Dim titleH As Integer = 0
                Dim innerW As Integer = 0
                If _chart.Legend.Text.Length > 0 Then
                    Dim sz As Size = Measure(g, _chart.Legend.Text, textFont)
                    titleH = sz.Height + 4
                    innerW = sz.Width
                End If
                Dim keys As New List(Of Point)
                For gi As Integer = 0 To 1
                    Dim list As ChartDataSeriesCollection = Group(gi).ChartData.SeriesList
                    For si As Integer = 0 To list.Count - 1
                        If list(si).Display <> SeriesDisplayEnum.Exclude Then
                            keys.Add(New Point(gi, si))
                            innerW = Math.Max(innerW, Swatch + 4 + Measure(g, list(si).Label, textFont).Width)
                        End If
                    Next
                Next
                Dim lw As Integer = innerW + 2 * Pad
                Dim lh As Integer = titleH + keys.Count * lineH + 2 * Pad
                ' The legend is always put at the right edge, centred vertically in the space left
                ' by the header and footer, whereas the chart library places it by the legend's
                ' Compass setting.
                LegendRect = New Rectangle(right - lw, Math.Max(top, top + (bottom - top - lh) \ 2), lw, lh)
                For i As Integer = 0 To keys.Count - 1
                    Dim r As New Rectangle(LegendRect.X + Pad, LegendRect.Y + Pad + titleH + i * lineH, innerW, lineH)
                    _legendEntries.Add(New KeyValuePair(Of Point, Rectangle)(keys(i), r))
                Next
                right = LegendRect.Left - Margin
            End If

            AreaRect = New Rectangle(Margin, top, Math.Max(1, right - Margin), Math.Max(1, bottom - top))
            If _chart.ChartArea.Text.Length > 0 Then _areaTitleHeight = Measure(g, _chart.ChartArea.Text, textFont).Height + Pad
            Dim inner As New Rectangle(AreaRect.X, AreaRect.Y + _areaTitleHeight, AreaRect.Width, Math.Max(1, AreaRect.Height - _areaTitleHeight))

            Select Case Mode
                Case LayoutMode.XY
                    BuildXY(g, textFont, inner)
                Case LayoutMode.Pie
                    BuildPie(inner)
                Case Else
                    BuildCircular(inner)
            End Select

            For i As Integer = 0 To _chart.ChartLabels.LabelsCollection.Count - 1
                Dim lbl As Label = _chart.ChartLabels.LabelsCollection(i)
                Dim sz As Size = Measure(g, lbl.Text, textFont)
                _labelSizes(lbl) = New Size(Math.Max(8, sz.Width + 2 * Pad), sz.Height + Pad)
            Next
        End Sub

        Private Sub BuildXY(ByVal g As Graphics, ByVal textFont As Font, ByVal inner As Rectangle)
            Dim xlo As Double = Double.PositiveInfinity, xhi As Double = Double.NegativeInfinity
            Dim ylo(1) As Double, yhi(1) As Double
            For gi As Integer = 0 To 1
                ylo(gi) = Double.PositiveInfinity
                yhi(gi) = Double.NegativeInfinity
                If Not IsActive(gi) Then Continue For
                Dim grp As ChartGroup = Group(gi)
                Dim list As ChartDataSeriesCollection = grp.ChartData.SeriesList
                ' The narrowest spacing of distinct X values sets the bar slot.
                Dim xs As New List(Of Double)
                For si As Integer = 0 To list.Count - 1
                    If Not list(si).IsDrawn Then Continue For
                    For p As Integer = 0 To list(si).Length - 1
                        If IsHolePoint(grp, list(si), p) Then Continue For
                        Dim x As Double = list(si).X.GetValue(p)
                        Dim y As Double = StackedY(grp, si, p)
                        xs.Add(x)
                        xlo = Math.Min(xlo, x) : xhi = Math.Max(xhi, x)
                        ylo(gi) = Math.Min(ylo(gi), y) : yhi(gi) = Math.Max(yhi(gi), y)
                        If grp.ChartType = Chart2DTypeEnum.Bar Then
                            Dim y0 As Double = y - list(si).Y.GetValue(p)
                            If Not grp.Stacked Then y0 = 0
                            ylo(gi) = Math.Min(ylo(gi), y0) : yhi(gi) = Math.Max(yhi(gi), y0)
                        End If
                    Next
                Next
                xs.Sort()
                Dim slot As Double = Double.PositiveInfinity
                For i As Integer = 1 To xs.Count - 1
                    If xs(i) > xs(i - 1) Then slot = Math.Min(slot, xs(i) - xs(i - 1))
                Next
                If Double.IsInfinity(slot) Then slot = 1
                _barSlot(gi) = slot
                If xs.Count > 0 AndAlso grp.ChartType = Chart2DTypeEnum.Bar Then
                    xlo = Math.Min(xlo, xs(0) - slot / 2) : xhi = Math.Max(xhi, xs(xs.Count - 1) + slot / 2)
                End If
                If xs.Count > 0 AndAlso (grp.ChartType = Chart2DTypeEnum.Bar OrElse grp.ChartType = Chart2DTypeEnum.Area) Then
                    ylo(gi) = Math.Min(ylo(gi), 0) : yhi(gi) = Math.Max(yhi(gi), 0)
                End If
            Next
            _hasY2 = IsActive(1) AndAlso yhi(1) >= ylo(1)
            If Not _hasY2 Then ylo(1) = ylo(0) : yhi(1) = yhi(0)
            _scales(0) = MakeScale(Axis(0), xlo, xhi)
            _scales(1) = MakeScale(Axis(1), ylo(0), yhi(0))
            _scales(2) = MakeScale(Axis(2), ylo(1), yhi(1))

            ' Room for the tick labels: Y on the left, Y2 on the right, X below.
            Dim leftBand As Integer = 0, rightBand As Integer = 0
            For Each v As Double In Ticks(_scales(1))
                leftBand = Math.Max(leftBand, Measure(g, FormatValue(v, _scales(1).Unit), textFont).Width)
            Next
            leftBand += 10
            If _hasY2 Then
                For Each v As Double In Ticks(_scales(2))
                    rightBand = Math.Max(rightBand, Measure(g, FormatValue(v, _scales(2).Unit), textFont).Width)
                Next
                rightBand += 10
            Else
                Dim xt As List(Of Double) = Ticks(_scales(0))
                If xt.Count > 0 Then rightBand = Measure(g, FormatValue(xt(xt.Count - 1), _scales(0).Unit), textFont).Width \ 2 + 2
                rightBand = Math.Max(10, rightBand)
            End If
            Dim bottomBand As Integer = _textHeight + 10
            Dim topPad As Integer = _textHeight \ 2 + 2
            PlotRect = New Rectangle(inner.X + leftBand, inner.Y + topPad, _
                                     Math.Max(1, inner.Width - leftBand - rightBand), Math.Max(1, inner.Height - topPad - bottomBand))
            _axisRects(0) = New Rectangle(PlotRect.X, PlotRect.Bottom, PlotRect.Width, bottomBand)
            _axisRects(1) = New Rectangle(PlotRect.X - leftBand, PlotRect.Y, leftBand, PlotRect.Height)
            _axisRects(2) = New Rectangle(PlotRect.Right, PlotRect.Y, rightBand, PlotRect.Height)
        End Sub

        Private Sub BuildPie(ByVal inner As Rectangle)
            PlotRect = Deflate(inner, 8)
            _centre = New Point(PlotRect.X + PlotRect.Width \ 2, PlotRect.Y + PlotRect.Height \ 2)
            _radius = Math.Max(1, Math.Min(PlotRect.Width, PlotRect.Height) \ 2 - 2)
            For k As Integer = 0 To 2
                _scales(k) = MakeScale(Axis(k), Double.PositiveInfinity, Double.NegativeInfinity)
            Next
            ' One pie for group 0: a wedge for every positive value of every drawn series, in
            ' order, starting at 12 o'clock and going clockwise; angles rounded to whole degrees.
            Dim grp As ChartGroup = Group(0)
            Dim list As ChartDataSeriesCollection = grp.ChartData.SeriesList
            Dim total As Double = 0
            For si As Integer = 0 To list.Count - 1
                If Not list(si).IsDrawn Then Continue For
                For p As Integer = 0 To list(si).Length - 1
                    Dim v As Double = list(si).Y.GetValue(p)
                    If Not ChartDataSeries.IsHoleValue(v) AndAlso v > 0 Then total += v
                Next
            Next
            If total <= 0 OrElse Double.IsInfinity(total) Then Return
            Dim cum As Double = 0
            For si As Integer = 0 To list.Count - 1
                If Not list(si).IsDrawn Then Continue For
                For p As Integer = 0 To list(si).Length - 1
                    Dim v As Double = list(si).Y.GetValue(p)
                    If ChartDataSeries.IsHoleValue(v) OrElse v <= 0 Then Continue For
                    Dim a0 As Integer = CInt(Math.Round(cum / total * 360, MidpointRounding.AwayFromZero))
                    cum += v
                    Dim a1 As Integer = CInt(Math.Round(cum / total * 360, MidpointRounding.AwayFromZero))
                    _wedges(New Point(si, p)) = New Rectangle(_centre.X, _centre.Y, (270 + a0) Mod 360, a1 - a0)
                Next
            Next
        End Sub

        Private Sub BuildCircular(ByVal inner As Rectangle)
            PlotRect = Deflate(inner, 4)
            Dim room As Integer = _textHeight + 8
            Dim side As Integer = Math.Min(PlotRect.Width, PlotRect.Height) - 2 * room
            side = Math.Max(2, side - side Mod 2)
            Dim square As New Rectangle(PlotRect.X + (PlotRect.Width - side) \ 2, PlotRect.Y + (PlotRect.Height - side) \ 2, side, side)
            _axisRects(0) = square
            _centre = New Point(square.X + side \ 2, square.Y + side \ 2)
            _radius = side / 2.0

            ' Spokes: as many as the longest drawn radar series; their values are its X values
            ' when those strictly increase, else the point indexes.
            Dim longest As ChartDataSeries = Nothing
            For gi As Integer = 0 To 1
                If Not IsActive(gi) OrElse Group(gi).ChartType <> Chart2DTypeEnum.Radar Then Continue For
                Dim list As ChartDataSeriesCollection = Group(gi).ChartData.SeriesList
                For si As Integer = 0 To list.Count - 1
                    If list(si).IsDrawn AndAlso (longest Is Nothing OrElse list(si).Length > longest.Length) Then longest = list(si)
                Next
            Next
            If longest IsNot Nothing AndAlso longest.Length > 0 Then
                _spokes = longest.Length
                ReDim _spokeValues(_spokes - 1)
                Dim increasing As Boolean = True
                For i As Integer = 0 To _spokes - 1
                    _spokeValues(i) = longest.X.GetValue(i)
                    If ChartDataSeries.IsHoleValue(_spokeValues(i)) OrElse (i > 0 AndAlso _spokeValues(i) <= _spokeValues(Math.Max(0, i - 1))) Then increasing = False
                Next
                If Not increasing Then
                    For i As Integer = 0 To _spokes - 1
                        _spokeValues(i) = i
                    Next
                End If
            End If

            ' AxisX is the angle: a full turn in the unit of group 0's Degrees setting.
            Dim turn As Double = If(StartOf(Group(0)).Degrees, 360.0, 2 * Math.PI)
            Dim ax As Axis = Axis(0)
            _scales(0).Min = If(ax.AutoMinValue, 0.0, ax.MinValue)
            _scales(0).Max = If(ax.AutoMaxValue, turn, ax.MaxValue)
            If Group(0).ChartType = Chart2DTypeEnum.Radar Then
                _scales(0).Unit = turn / _spokes
            Else
                _scales(0).Unit = turn / 8
            End If
            If Not ax.AutoMajorValue AndAlso ax.UnitValue > 0 Then _scales(0).Unit = ax.UnitValue

            ' Radii: AxisY for group 0, AxisY2 for group 1; from 0 when no value is negative.
            Dim lo(1) As Double, hi(1) As Double
            For gi As Integer = 0 To 1
                lo(gi) = Double.PositiveInfinity
                hi(gi) = Double.NegativeInfinity
                If Not IsActive(gi) Then Continue For
                Dim grp As ChartGroup = Group(gi)
                Dim list As ChartDataSeriesCollection = grp.ChartData.SeriesList
                For si As Integer = 0 To list.Count - 1
                    If Not list(si).IsDrawn Then Continue For
                    For p As Integer = 0 To list(si).Length - 1
                        If IsHolePoint(grp, list(si), p) Then Continue For
                        Dim y As Double = StackedY(grp, si, p)
                        lo(gi) = Math.Min(lo(gi), y) : hi(gi) = Math.Max(hi(gi), y)
                    Next
                Next
                If hi(gi) >= lo(gi) AndAlso lo(gi) > 0 Then lo(gi) = 0
            Next
            If Not (hi(1) >= lo(1)) Then lo(1) = lo(0) : hi(1) = hi(0)
            _scales(1) = MakeScale(Axis(1), lo(0), hi(0))
            _scales(2) = MakeScale(Axis(2), lo(1), hi(1))
        End Sub

#End Region

#Region "Queries"

        Friend Function Scale(ByVal kind As Integer) As AxisScale
            Return _scales(kind)
        End Function

        Friend Function AxisRect(ByVal kind As Integer) As Rectangle
            Return _axisRects(kind)
        End Function

        Friend Function ElementRect(ByVal element As C1.Win.C1ChartBase.baseChartRect) As Rectangle
            If element Is _chart.Header Then Return HeaderRect
            If element Is _chart.Footer Then Return FooterRect
            If element Is _chart.Legend Then Return LegendRect
            If element Is _chart.ChartArea Then Return AreaRect
            Return Rectangle.Empty
        End Function

        Friend Function LegendEntry(ByVal grp As Integer, ByVal series As Integer) As Rectangle
            For Each e As KeyValuePair(Of Point, Rectangle) In _legendEntries
                If e.Key.X = grp AndAlso e.Key.Y = series Then Return e.Value
            Next
            Return Rectangle.Empty
        End Function

        ''' <summary>The label box, centred above its attached pixel; Empty when it can't be placed.</summary>
        Friend Function LabelRect(ByVal lbl As Label) As Rectangle
            Dim sz As Size
            If Not _labelSizes.TryGetValue(lbl, sz) Then Return Rectangle.Empty
            Dim px, py As Integer
            ' This stub always uses group 0 and picks data index or data coordinate only by
            ' whether SeriesIndex is non-negative, ignoring the label's AttachMethod and the group
            ' index in its attach data; the chart library attaches by the AttachMethod setting,
            ' which can also be plain pixel coordinates. The box is always centred above the point
            ' here rather than placed by the label's Compass setting.
            Dim a As AttachMethodData = lbl.AttachMethodData
            Dim ok As Boolean
            If a.SeriesIndex >= 0 Then
                ok = DataIndexToCoord(0, a.SeriesIndex, a.PointIndex, px, py)
            Else
                ok = DataCoordToCoord(0, a.X, a.Y, px, py)
            End If
            If Not ok Then Return Rectangle.Empty
            Return New Rectangle(px - sz.Width \ 2, py - sz.Height - 3, sz.Width, sz.Height)
        End Function

        Friend Function DataCoordToCoord(ByVal gi As Integer, ByVal x As Double, ByVal y As Double, ByRef px As Integer, ByRef py As Integer) As Boolean
            If Not IsActive(gi) OrElse Mode = LayoutMode.Pie Then Return False
            Dim fx, fy As Double
            If Mode = LayoutMode.XY Then
                fx = XToPixel(x)
                fy = YToPixel(gi + 1, y)
            Else
                Dim grp As ChartGroup = Group(gi)
                Dim angle As Double
                If grp.ChartType = Chart2DTypeEnum.Radar Then
                    angle = SpokeAngle(grp, SpokePosition(x))
                Else
                    angle = If(grp.Polar.Degrees, x * Math.PI / 180, x) + grp.Polar.GetStartRadians()
                End If
                If Not CircularPixel(grp, angle, RadiusToPixels(gi, y), fx, fy) Then Return False
            End If
            Return ToPixel(fx, fy, px, py)
        End Function

        Friend Function CoordToDataCoord(ByVal gi As Integer, ByVal px As Integer, ByVal py As Integer, ByRef x As Double, ByRef y As Double) As Boolean
            If Not IsActive(gi) OrElse Mode = LayoutMode.Pie Then Return False
            If Mode = LayoutMode.XY Then
                Dim sx As AxisScale = _scales(0), sy As AxisScale = _scales(gi + 1)
                If sx.Max = sx.Min OrElse sy.Max = sy.Min Then Return False
                Dim tx As Double = (px - PlotRect.X) / CDbl(PlotRect.Width)
                Dim ty As Double = (PlotRect.Bottom - py) / CDbl(PlotRect.Height)
                If Axis(0).Reversed Then tx = 1 - tx
                If Axis(gi + 1).Reversed Then ty = 1 - ty
                x = sx.Min + tx * (sx.Max - sx.Min)
                y = sy.Min + ty * (sy.Max - sy.Min)
                Return True
            End If
            Dim grp As ChartGroup = Group(gi)
            Dim sr As AxisScale = _scales(gi + 1)
            If sr.Max = sr.Min Then Return False
            Dim dx As Double = px - _centre.X, dy As Double = py - _centre.Y
            Dim dist As Double = Math.Sqrt(dx * dx + dy * dy) * (sr.Max - sr.Min) / _radius
            y = If(Axis(gi + 1).Reversed, sr.Max - dist, sr.Min + dist)
            Dim theta As Double
            If grp.ChartType = Chart2DTypeEnum.Radar Then
                theta = Math.Atan2(-dy, If(Axis(0).Reversed, -dx, dx)) - grp.Radar.GetStartRadians() - Math.PI / 2
                theta = Normalize(theta)
                Dim i As Integer = CInt(Math.Round(theta / (2 * Math.PI / _spokes), MidpointRounding.AwayFromZero)) Mod _spokes
                x = _spokeValues(i)
            Else
                theta = Normalize(Math.Atan2(If(Axis(0).Reversed, dy, -dy), dx) - grp.Polar.GetStartRadians())
                x = If(grp.Polar.Degrees, theta * 180 / Math.PI, theta)
            End If
            Return True
        End Function

        Friend Function DataIndexToCoord(ByVal gi As Integer, ByVal si As Integer, ByVal p As Integer, ByRef px As Integer, ByRef py As Integer) As Boolean
            Dim series As ChartDataSeries = DrawnSeries(gi, si, p)
            If series Is Nothing Then Return False
            Dim grp As ChartGroup = Group(gi)
            Select Case grp.ChartType
                Case Chart2DTypeEnum.Pie
                    Dim w As Rectangle = PieWedge(gi, si, p)
                    If w.IsEmpty Then Return False
                    Dim mid As Double = (w.Width + w.Height / 2.0) * Math.PI / 180
                    Return ToPixel(_centre.X + _radius * Math.Cos(mid), _centre.Y + _radius * Math.Sin(mid), px, py)
                Case Chart2DTypeEnum.Bar
                    Dim r As Rectangle = BarRect(gi, si, p)
                    If r.IsEmpty Then Return False
                    Dim y As Double = StackedY(grp, si, p)
                    Dim fy As Double = YToPixel(gi + 1, y)
                    Return ToPixel(r.X + r.Width / 2.0, fy, px, py)
                Case Chart2DTypeEnum.Radar
                    If IsHolePoint(grp, series, p) Then Return False
                    Dim fx, fy As Double
                    If Not CircularPixel(grp, SpokeAngle(grp, p), RadiusToPixels(gi, StackedY(grp, si, p)), fx, fy) Then Return False
                    Return ToPixel(fx, fy, px, py)
                Case Else
                    If IsHolePoint(grp, series, p) Then Return False
                    Return DataCoordToCoord(gi, series.X.GetValue(p), StackedY(grp, si, p), px, py)
            End Select
        End Function

        Friend Function DataIndexToRect(ByVal gi As Integer, ByVal si As Integer, ByVal p As Integer) As Rectangle
            If DrawnSeries(gi, si, p) Is Nothing Then Return Rectangle.Empty
            Select Case Group(gi).ChartType
                Case Chart2DTypeEnum.Pie
                    Return PieWedge(gi, si, p)
                Case Chart2DTypeEnum.Bar
                    Return BarRect(gi, si, p)
                Case Else
                    Dim px, py As Integer
                    If Not DataIndexToCoord(gi, si, p, px, py) Then Return Rectangle.Empty
                    Return New Rectangle(px - MarkerSize \ 2, py - MarkerSize \ 2, MarkerSize, MarkerSize)
            End Select
        End Function

#End Region

#Region "Geometry helpers"

        Private Function Group(ByVal gi As Integer) As ChartGroup
            Return _chart.ChartGroups(gi)
        End Function

        Private Function Axis(ByVal kind As Integer) As Axis
            Return _chart.ChartArea.AxisOf(kind)
        End Function

        ''' <summary>
        ''' Every chart type other than pie, polar and radar is laid out on X and Y axes in this
        ''' stub and drawn as lines, bars or areas, so types such as step, high-low or bubble charts
        ''' get no look of their own, unlike the chart library, which draws each of its chart types
        ''' in its own way.
        ''' </summary>
        Private Shared Function CategoryOf(ByVal t As Chart2DTypeEnum) As LayoutMode
            Select Case t
                Case Chart2DTypeEnum.Pie : Return LayoutMode.Pie
                Case Chart2DTypeEnum.Polar, Chart2DTypeEnum.Radar : Return LayoutMode.Circular
                Case Else : Return LayoutMode.XY
            End Select
        End Function

        ''' <summary>Drawn by this layout: the group fits the mode (pie: group 0 only).</summary>
        Private Function IsActive(ByVal gi As Integer) As Boolean
            If gi < 0 OrElse gi > 1 Then Return False
            If Mode = LayoutMode.Pie AndAlso gi <> 0 Then Return False
            Return CategoryOf(Group(gi).ChartType) = Mode
        End Function

        ' The series when it is drawn and the point index is in range, else Nothing.
        Private Function DrawnSeries(ByVal gi As Integer, ByVal si As Integer, ByVal p As Integer) As ChartDataSeries
            If Not IsActive(gi) Then Return Nothing
            Dim list As ChartDataSeriesCollection = Group(gi).ChartData.SeriesList
            If si < 0 OrElse si >= list.Count Then Return Nothing
            Dim s As ChartDataSeries = list(si)
            If Not s.IsDrawn OrElse p < 0 OrElse p >= s.Length Then Return Nothing
            Return s
        End Function

        ' Pie and radar points need only Y; the others need X and Y.
        Private Shared Function IsHolePoint(ByVal grp As ChartGroup, ByVal s As ChartDataSeries, ByVal p As Integer) As Boolean
            If ChartDataSeries.IsHoleValue(s.Y.GetValue(p)) Then Return True
            If grp.ChartType = Chart2DTypeEnum.Pie OrElse grp.ChartType = Chart2DTypeEnum.Radar Then Return False
            Return ChartDataSeries.IsHoleValue(s.X.GetValue(p))
        End Function

        ''' <summary>Y of a point; for stacked groups the sum of Y at that index over series 0 to si
        ''' (every series, whatever its Display; holes add nothing). NaN for a hole.</summary>
        Private Shared Function StackedY(ByVal grp As ChartGroup, ByVal si As Integer, ByVal p As Integer) As Double
            Dim list As ChartDataSeriesCollection = grp.ChartData.SeriesList
            Dim own As Double = list(si).Y.GetValue(p)
            If ChartDataSeries.IsHoleValue(own) OrElse Not grp.Stacked Then Return own
            Dim sum As Double = 0
            For k As Integer = 0 To si
                Dim v As Double = list(k).Y.GetValue(p)
                If Not ChartDataSeries.IsHoleValue(v) Then sum += v
            Next
            Return sum
        End Function

        Private Function XToPixel(ByVal x As Double) As Double
            Dim s As AxisScale = _scales(0)
            If s.Max = s.Min Then Return Double.NaN
            Dim t As Double = (x - s.Min) / (s.Max - s.Min)
            If Axis(0).Reversed Then t = 1 - t
            Return PlotRect.X + t * PlotRect.Width
        End Function

        Private Function YToPixel(ByVal kind As Integer, ByVal y As Double) As Double
            Dim s As AxisScale = _scales(kind)
            If s.Max = s.Min Then Return Double.NaN
            Dim t As Double = (y - s.Min) / (s.Max - s.Min)
            If Axis(kind).Reversed Then t = 1 - t
            Return PlotRect.Bottom - t * PlotRect.Height
        End Function

        Private Function RadiusToPixels(ByVal gi As Integer, ByVal y As Double) As Double
            Dim s As AxisScale = _scales(gi + 1)
            If s.Max = s.Min Then Return Double.NaN
            Dim d As Double = If(Axis(gi + 1).Reversed, s.Max - y, y - s.Min)
            Return d * _radius / (s.Max - s.Min)
        End Function

        ''' <summary>The angle (radians, counter-clockwise with Y up) of a fractional spoke position.</summary>
        Private Function SpokeAngle(ByVal grp As ChartGroup, ByVal position As Double) As Double
            Return grp.Radar.GetStartRadians() + Math.PI / 2 + position * 2 * Math.PI / _spokes
        End Function

        ' Which spoke an X value stands on: its index among the spoke values, interpolated between them.
        Private Function SpokePosition(ByVal x As Double) As Double
            Dim v As Double() = _spokeValues
            If v.Length < 2 Then Return If(v.Length = 1, x - v(0), x)
            Dim i As Integer = 0
            While i < v.Length - 2 AndAlso x > v(i + 1)
                i += 1
            End While
            Return i + (x - v(i)) / (v(i + 1) - v(i))
        End Function

        Private Function CircularPixel(ByVal grp As ChartGroup, ByVal angle As Double, ByVal r As Double, ByRef fx As Double, ByRef fy As Double) As Boolean
            If Double.IsNaN(r) OrElse Double.IsNaN(angle) Then Return False
            If grp.ChartType = Chart2DTypeEnum.Radar Then
                fx = _centre.X + If(Axis(0).Reversed, -1, 1) * r * Math.Cos(angle)
                fy = _centre.Y - r * Math.Sin(angle)
            Else
                fx = _centre.X + r * Math.Cos(angle)
                fy = _centre.Y + If(Axis(0).Reversed, 1, -1) * r * Math.Sin(angle)
            End If
            Return True
        End Function

        Private Shared Function ToPixel(ByVal fx As Double, ByVal fy As Double, ByRef px As Integer, ByRef py As Integer) As Boolean
            If Double.IsNaN(fx) OrElse Double.IsNaN(fy) OrElse Math.Abs(fx) > 10000000.0 OrElse Math.Abs(fy) > 10000000.0 Then Return False
            px = CInt(Math.Floor(fx + 0.5))
            py = CInt(Math.Floor(fy + 0.5))
            Return True
        End Function

        Private Shared Function Normalize(ByVal theta As Double) As Double
            theta = theta Mod (2 * Math.PI)
            If theta < 0 Then theta += 2 * Math.PI
            Return theta
        End Function

        Private Function PieWedge(ByVal gi As Integer, ByVal si As Integer, ByVal p As Integer) As Rectangle
            Dim r As Rectangle
            If gi = 0 AndAlso Mode = LayoutMode.Pie AndAlso _wedges.TryGetValue(New Point(si, p), r) Then Return r
            Return Rectangle.Empty
        End Function

        ''' <summary>A bar as drawn: unstacked bars of the drawn series side by side in 80% of the X
        ''' slot, from 0; stacked bars the whole width, from the sum of the series below.</summary>
        Private Function BarRect(ByVal gi As Integer, ByVal si As Integer, ByVal p As Integer) As Rectangle
            Dim series As ChartDataSeries = DrawnSeries(gi, si, p)
            If series Is Nothing OrElse Mode <> LayoutMode.XY Then Return Rectangle.Empty
            Dim grp As ChartGroup = Group(gi)
            If IsHolePoint(grp, series, p) Then Return Rectangle.Empty
            Dim sx As AxisScale = _scales(0)
            If sx.Max = sx.Min Then Return Rectangle.Empty
            Dim total As Double = Math.Max(1, 0.8 * _barSlot(gi) / Math.Abs(sx.Max - sx.Min) * PlotRect.Width)
            Dim cx As Double = XToPixel(series.X.GetValue(p))
            Dim y1 As Double = StackedY(grp, si, p)
            Dim y0 As Double
            Dim left As Double, width As Double
            If grp.Stacked Then
                y0 = y1 - series.Y.GetValue(p)
                left = cx - total / 2
                width = total
            Else
                Dim sy As AxisScale = _scales(gi + 1)
                y0 = Math.Max(Math.Min(sy.Min, sy.Max), Math.Min(Math.Max(sy.Min, sy.Max), 0))
                Dim drawn As New List(Of Integer)
                Dim list As ChartDataSeriesCollection = grp.ChartData.SeriesList
                For k As Integer = 0 To list.Count - 1
                    If list(k).IsDrawn Then drawn.Add(k)
                Next
                width = total / drawn.Count
                left = cx - total / 2 + drawn.IndexOf(si) * width
            End If
            Dim py0 As Double = YToPixel(gi + 1, y0), py1 As Double = YToPixel(gi + 1, y1)
            Dim l, t, r, b As Integer
            If Not ToPixel(left, Math.Min(py0, py1), l, t) OrElse Not ToPixel(left + width, Math.Max(py0, py1), r, b) Then Return Rectangle.Empty
            If r <= l Then r = l + 1
            Return New Rectangle(l, t, r - l, b - t)
        End Function

        Private Shared Function StartOf(ByVal grp As ChartGroup) As Circular
            If grp.ChartType = Chart2DTypeEnum.Radar Then Return grp.Radar
            Return grp.Polar
        End Function

        ''' <summary>Round scale over lo..hi (no data: 0..1), honouring the axis' own Min, Max and UnitMajor.</summary>
        Private Shared Function MakeScale(ByVal ax As Axis, ByVal lo As Double, ByVal hi As Double) As AxisScale
            If Not (hi >= lo) OrElse Double.IsInfinity(lo) OrElse Double.IsInfinity(hi) Then
                lo = 0 : hi = 1
            End If
            If Not ax.AutoMinValue Then lo = ax.MinValue
            If Not ax.AutoMaxValue Then hi = ax.MaxValue
            If hi = lo Then
                Dim d As Double = If(lo = 0, 1, Math.Abs(lo) * 0.1)
                If ax.AutoMaxValue Then
                    hi = lo + d
                ElseIf ax.AutoMinValue Then
                    lo = hi - d
                End If
            End If
            Dim unit As Double = NiceStep(Math.Abs(hi - lo) / 5)
            If Not ax.AutoMajorValue AndAlso ax.UnitValue > 0 AndAlso Math.Abs(hi - lo) / ax.UnitValue <= MaxTicks Then unit = ax.UnitValue
            Dim digits As Integer = Math.Max(0, Math.Min(15, 2 - CInt(Math.Floor(Math.Log10(unit)))))
            If ax.AutoMinValue Then lo = Math.Round(Math.Floor(lo / unit + 0.000000001) * unit, digits)
            If ax.AutoMaxValue Then hi = Math.Round(Math.Ceiling(hi / unit - 0.000000001) * unit, digits)
            Dim s As AxisScale
            s.Min = lo
            s.Max = hi
            s.Unit = unit
            Return s
        End Function

        Private Shared Function NiceStep(ByVal raw As Double) As Double
            If Not (raw > 0) OrElse Double.IsInfinity(raw) Then Return 1
            Dim mag As Double = Math.Pow(10, Math.Floor(Math.Log10(raw)))
            Dim n As Double = raw / mag
            If n <= 1 Then Return mag
            If n <= 2 Then Return 2 * mag
            If n <= 5 Then Return 5 * mag
            Return 10 * mag
        End Function

        Private Shared Function Ticks(ByVal s As AxisScale) As List(Of Double)
            Dim result As New List(Of Double)
            Dim lo As Double = Math.Min(s.Min, s.Max), hi As Double = Math.Max(s.Min, s.Max)
            If Not (s.Unit > 0) OrElse (hi - lo) / s.Unit > MaxTicks Then Return result
            Dim v As Double = Math.Ceiling(lo / s.Unit - 0.000000001) * s.Unit
            While v <= hi + s.Unit * 0.000000001
                result.Add(v)
                v += s.Unit
            End While
            Return result
        End Function

        Private Shared Function FormatValue(ByVal v As Double, ByVal unit As Double) As String
            Dim digits As Integer = Math.Max(0, Math.Min(15, 1 - CInt(Math.Floor(Math.Log10(unit)))))
            Return Math.Round(v, digits).ToString("G", CultureInfo.InvariantCulture)
        End Function

        Private Shared Function Deflate(ByVal r As Rectangle, ByVal by As Integer) As Rectangle
            Return New Rectangle(r.X + by, r.Y + by, Math.Max(1, r.Width - 2 * by), Math.Max(1, r.Height - 2 * by))
        End Function

        ''' <summary>
        ''' Text is always drawn at fixed pixel sizes of 11 (regular) or 13 (bold titles) in this
        ''' stub, whatever font the chart or its elements are given, while the chart library draws
        ''' each element's text in the font its style settings name.
        ''' </summary>
        Friend Shared Function MakeFont(ByVal title As Boolean) As Font
            Dim size As Single = If(title, 13.0F, 11.0F)
            Dim style As FontStyle = If(title, FontStyle.Bold, FontStyle.Regular)
            Try
                Return New Font("DejaVu Sans", size, style, GraphicsUnit.Pixel)
            Catch ex As ArgumentException
                Return New Font(FontFamily.GenericSansSerif, size, style, GraphicsUnit.Pixel)
            End Try
        End Function

        Private Shared Function Measure(ByVal g As Graphics, ByVal text As String, ByVal f As Font) As Size
            Dim h As Integer = CInt(Math.Ceiling(f.GetHeight(g)))
            If String.IsNullOrEmpty(text) Then Return New Size(0, h)
            Dim sz As SizeF = g.MeasureString(text, f)
            Return New Size(CInt(Math.Ceiling(sz.Width)), Math.Max(h, CInt(Math.Ceiling(sz.Height))))
        End Function

        ''' <summary>
        ''' Series colours here come only from a fixed ten-colour palette indexed by position, with
        ''' group 1 continuing after group 0's series, so the colour depends on how many series
        ''' group 0 has. In the chart library each series takes its colour from its own line and
        ''' symbol style settings.
        ''' </summary>
        Private Function SeriesColor(ByVal gi As Integer, ByVal si As Integer) As Color
            Dim offset As Integer = If(gi = 1, Group(0).ChartData.SeriesList.Count, 0)
            Return Palette((offset + si) Mod Palette.Length)
        End Function

#End Region

#Region "Drawing"

        Friend Sub Draw(ByVal g As Graphics)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
            Dim back As Color = If(_chart.BackColor.IsEmpty, Color.White, _chart.BackColor)
            Dim fore As Color = If(_chart.ForeColor.IsEmpty, Color.Black, _chart.ForeColor)
            Using textFont As Font = MakeFont(False), titleFont As Font = MakeFont(True), _
                  backBrush As New SolidBrush(back), foreBrush As New SolidBrush(fore), forePen As New Pen(fore), _
                  center As New StringFormat()
                center.Alignment = StringAlignment.Center
                center.LineAlignment = StringAlignment.Center
                g.Clear(back)
                If Not HeaderRect.IsEmpty Then g.DrawString(_chart.Header.Text, titleFont, foreBrush, HeaderRect, center)
                If Not FooterRect.IsEmpty Then g.DrawString(_chart.Footer.Text, titleFont, foreBrush, FooterRect, center)
                If _chart.ChartArea.Visible Then
                    If _areaTitleHeight > 0 Then
                        g.DrawString(_chart.ChartArea.Text, textFont, foreBrush, New Rectangle(AreaRect.X, AreaRect.Y, AreaRect.Width, _areaTitleHeight), center)
                    End If
                    Select Case Mode
                        Case LayoutMode.XY : DrawXY(g, textFont, foreBrush, forePen)
                        Case LayoutMode.Pie : DrawPie(g)
                        Case Else : DrawCircular(g, textFont, foreBrush, forePen, center)
                    End Select
                End If
                If Not LegendRect.IsEmpty Then DrawLegend(g, textFont, foreBrush, forePen)
                For i As Integer = 0 To _chart.ChartLabels.LabelsCollection.Count - 1
                    Dim lbl As Label = _chart.ChartLabels.LabelsCollection(i)
                    Dim r As Rectangle = LabelRect(lbl)
                    If Not lbl.Visible OrElse r.IsEmpty Then Continue For
                    g.FillRectangle(backBrush, r)
                    g.DrawRectangle(forePen, r)
                    g.DrawString(lbl.Text, textFont, foreBrush, r, center)
                Next
            End Using
        End Sub

        Private Sub DrawXY(ByVal g As Graphics, ByVal f As Font, ByVal fore As Brush, ByVal forePen As Pen)
            Using grid As New Pen(Color.Gainsboro), leftFmt As New StringFormat(), rightFmt As New StringFormat(), topFmt As New StringFormat()
                rightFmt.Alignment = StringAlignment.Far
                rightFmt.LineAlignment = StringAlignment.Center
                leftFmt.LineAlignment = StringAlignment.Center
                topFmt.Alignment = StringAlignment.Center
                ' Grid lines are drawn at every major tick whenever the plot area is visible in
                ' this stub, with no per-axis grid setting, whereas the chart library lets each
                ' axis turn its major and minor grid lines on or off.
                Dim plotVisible As Boolean = _chart.ChartArea.PlotArea.Visible
                For Each v As Double In Ticks(_scales(1))
                    Dim py As Single = CSng(YToPixel(1, v))
                    If plotVisible Then g.DrawLine(grid, PlotRect.Left, py, PlotRect.Right, py)
                    g.DrawString(FormatValue(v, _scales(1).Unit), f, fore, PlotRect.Left - 6, py, rightFmt)
                Next
                If _hasY2 Then
                    For Each v As Double In Ticks(_scales(2))
                        g.DrawString(FormatValue(v, _scales(2).Unit), f, fore, PlotRect.Right + 6, CSng(YToPixel(2, v)), leftFmt)
                    Next
                End If
                For Each v As Double In Ticks(_scales(0))
                    Dim px As Single = CSng(XToPixel(v))
                    If plotVisible Then g.DrawLine(grid, px, PlotRect.Top, px, PlotRect.Bottom)
                    g.DrawString(FormatValue(v, _scales(0).Unit), f, fore, px, PlotRect.Bottom + 5, topFmt)
                Next
                If plotVisible Then g.DrawRectangle(forePen, PlotRect)
            End Using
            Dim oldClip As Region = g.Clip
            g.SetClip(PlotRect)
            DrawAllSeries(g)
            g.Clip = oldClip
            oldClip.Dispose()
        End Sub

        Private Sub DrawPie(ByVal g As Graphics)
            Dim r As Integer = CInt(_radius)
            Dim list As ChartDataSeriesCollection = Group(0).ChartData.SeriesList
            Using edge As New Pen(Color.White, 1.5F)
                For Each pair As KeyValuePair(Of Point, Rectangle) In _wedges
                    Dim c As Color = SeriesColor(0, pair.Key.X)
                    Dim k As Integer = pair.Key.Y Mod 4
                    c = Color.FromArgb(c.R + (255 - c.R) * k \ 6, c.G + (255 - c.G) * k \ 6, c.B + (255 - c.B) * k \ 6)
                    Using b As New SolidBrush(c)
                        g.FillPie(b, _centre.X - r, _centre.Y - r, 2 * r, 2 * r, pair.Value.Width, pair.Value.Height)
                    End Using
                    g.DrawPie(edge, _centre.X - r, _centre.Y - r, 2 * r, 2 * r, pair.Value.Width, pair.Value.Height)
                Next
            End Using
        End Sub

        Private Sub DrawCircular(ByVal g As Graphics, ByVal f As Font, ByVal fore As Brush, ByVal forePen As Pen, ByVal center As StringFormat)
            Dim radar As Boolean = Group(0).ChartType = Chart2DTypeEnum.Radar
            Using grid As New Pen(Color.Gainsboro)
                If _chart.ChartArea.PlotArea.Visible Then
                    For Each v As Double In Ticks(_scales(1))
                        Dim r As Double = RadiusToPixels(0, v)
                        If Not (r > 0) Then Continue For
                        If radar Then
                            Dim pts(_spokes - 1) As PointF
                            For i As Integer = 0 To _spokes - 1
                                Dim fx, fy As Double
                                CircularPixel(Group(0), SpokeAngle(Group(0), i), r, fx, fy)
                                pts(i) = New PointF(CSng(fx), CSng(fy))
                            Next
                            If _spokes > 2 Then g.DrawPolygon(grid, pts)
                        Else
                            g.DrawEllipse(grid, CSng(_centre.X - r), CSng(_centre.Y - r), CSng(2 * r), CSng(2 * r))
                        End If
                    Next
                    If Not radar Then g.DrawEllipse(forePen, _axisRects(0))
                End If
                ' Spokes with their labels just outside the circle.
                Dim count As Integer = If(radar, _spokes, 8)
                For i As Integer = 0 To count - 1
                    Dim fx, fy, lx, ly As Double
                    Dim angle As Double
                    Dim text As String
                    If radar Then
                        angle = SpokeAngle(Group(0), i)
                        text = FormatValue(_spokeValues(i), 0.01)
                    Else
                        Dim value As Double = i * If(Group(0).Polar.Degrees, 45.0, Math.PI / 4)
                        angle = If(Group(0).Polar.Degrees, value * Math.PI / 180, value) + Group(0).Polar.GetStartRadians()
                        text = FormatValue(value, 0.01)
                    End If
                    CircularPixel(Group(0), angle, _radius, fx, fy)
                    CircularPixel(Group(0), angle, _radius + _textHeight * 0.8 + 2, lx, ly)
                    g.DrawLine(grid, _centre.X, _centre.Y, CSng(fx), CSng(fy))
                    g.DrawString(text, f, fore, CSng(lx), CSng(ly), center)
                Next
            End Using
            DrawAllSeries(g)
        End Sub

        ' Group 1 over group 0; later series over earlier ones, except in stacked groups, where
        ' series 0 comes last so each band stays visible.
        Private Sub DrawAllSeries(ByVal g As Graphics)
            For gi As Integer = 0 To 1
                If Not IsActive(gi) Then Continue For
                Dim grp As ChartGroup = Group(gi)
                Dim n As Integer = grp.ChartData.SeriesList.Count
                For k As Integer = 0 To n - 1
                    Dim si As Integer = If(grp.Stacked, n - 1 - k, k)
                    If grp.ChartData.SeriesList(si).IsDrawn Then DrawSeries(g, gi, si)
                Next
            Next
        End Sub

        ' Lines, areas, bars or radar polygons of one series, from the same geometry the queries give.
        Private Sub DrawSeries(ByVal g As Graphics, ByVal gi As Integer, ByVal si As Integer)
            Dim grp As ChartGroup = Group(gi)
            Dim series As ChartDataSeries = grp.ChartData.SeriesList(si)
            Dim c As Color = SeriesColor(gi, si)
            Using pen As New Pen(c, 2), brush As New SolidBrush(c), fill As New SolidBrush(If(grp.ChartType = Chart2DTypeEnum.Area, Lighter(c), Color.FromArgb(120, c))), dark As New Pen(Darker(c))
                If grp.ChartType = Chart2DTypeEnum.Bar Then
                    For p As Integer = 0 To series.Length - 1
                        Dim r As Rectangle = BarRect(gi, si, p)
                        If r.IsEmpty Then Continue For
                        g.FillRectangle(brush, r)
                        g.DrawRectangle(dark, r)
                    Next
                    Return
                End If
                ' Runs of consecutive points; a hole ends a run unless the series is ExcludeHoles.
                Dim runs As New List(Of List(Of Point))
                Dim run As New List(Of Point)
                For p As Integer = 0 To series.Length - 1
                    Dim px, py As Integer
                    If DataIndexToCoord(gi, si, p, px, py) Then
                        run.Add(New Point(px, py))
                    ElseIf series.Display <> SeriesDisplayEnum.ExcludeHoles AndAlso run.Count > 0 Then
                        runs.Add(run)
                        run = New List(Of Point)
                    End If
                Next
                If run.Count > 0 Then runs.Add(run)
                Select Case grp.ChartType
                    Case Chart2DTypeEnum.Radar
                        Dim pts As New List(Of Point)
                        For Each r As List(Of Point) In runs
                            pts.AddRange(r)
                        Next
                        If pts.Count > 2 AndAlso grp.Radar.Filled Then g.FillPolygon(fill, pts.ToArray())
                        If pts.Count > 2 Then g.DrawPolygon(pen, pts.ToArray())
                        If pts.Count = 2 Then g.DrawLines(pen, pts.ToArray())
                    Case Chart2DTypeEnum.Area
                        ' Each segment is filled down to Y = 0.
                        Dim baseX, baseY As Integer
                        Dim hasBase As Boolean = ToPixel(0, YToPixel(gi + 1, 0), baseX, baseY)
                        For Each r As List(Of Point) In runs
                            For i As Integer = 0 To r.Count - 2
                                If hasBase Then g.FillPolygon(fill, New Point() {r(i), r(i + 1), New Point(r(i + 1).X, baseY), New Point(r(i).X, baseY)})
                            Next
                            If r.Count > 1 Then g.DrawLines(pen, r.ToArray())
                        Next
                    Case Else
                        For Each r As List(Of Point) In runs
                            If r.Count > 1 Then g.DrawLines(pen, r.ToArray())
                        Next
                End Select
                For Each r As List(Of Point) In runs
                    For Each pt As Point In r
                        g.FillRectangle(brush, pt.X - MarkerSize \ 2, pt.Y - MarkerSize \ 2, MarkerSize, MarkerSize)
                    Next
                Next
            End Using
        End Sub

        Private Shared Function Darker(ByVal c As Color) As Color
            Return Color.FromArgb(c.R * 2 \ 3, c.G * 2 \ 3, c.B * 2 \ 3)
        End Function

        Private Shared Function Lighter(ByVal c As Color) As Color
            Return Color.FromArgb(c.R + (255 - c.R) \ 3, c.G + (255 - c.G) \ 3, c.B + (255 - c.B) \ 3)
        End Function

        Private Sub DrawLegend(ByVal g As Graphics, ByVal f As Font, ByVal fore As Brush, ByVal forePen As Pen)
            g.DrawRectangle(forePen, LegendRect)
            Using leftFmt As New StringFormat()
                leftFmt.LineAlignment = StringAlignment.Center
                If _chart.Legend.Text.Length > 0 Then
                    g.DrawString(_chart.Legend.Text, f, fore, New Rectangle(LegendRect.X + Pad, LegendRect.Y + Pad, LegendRect.Width - 2 * Pad, _textHeight + 4), leftFmt)
                End If
                For Each e As KeyValuePair(Of Point, Rectangle) In _legendEntries
                    Dim r As Rectangle = e.Value
                    Dim series As ChartDataSeries = Group(e.Key.X).ChartData.SeriesList(e.Key.Y)
                    Dim c As Color = SeriesColor(e.Key.X, e.Key.Y)
                    If series.Display = SeriesDisplayEnum.Hide Then c = Color.FromArgb(90, c)
                    Using b As New SolidBrush(c)
                        g.FillRectangle(b, r.X, r.Y + (r.Height - Swatch) \ 2, Swatch, Swatch)
                    End Using
                    g.DrawString(series.Label, f, fore, New Rectangle(r.X + Swatch + 4, r.Y, r.Width - Swatch - 4, r.Height), leftFmt)
                Next
            End Using
        End Sub

#End Region

    End Class

End Namespace
