' Stand-in for the chart engine that the project imports (outside code that can't be had): only the members the project calls.

Imports System.Xml

Namespace C1.Win.C1Chart

    ''' <summary>
    ''' The chart: two groups of data series, the chart area with its axes and plot area, the legend,
    ''' header, footer and labels. Draws itself on a bitmap and saves/loads its settings as XML.
    ''' </summary>
    Public Class C1Chart
        Inherits C1.Win.C1ChartBase.baseChart

        Private ReadOnly _groups As ChartGroups
        Private ReadOnly _area As Area
        Private ReadOnly _legend As Legend
        Private ReadOnly _labels As ChartLabels

        Public Sub New()
            MyBase.New()
            _groups = New ChartGroups(Me)
            _area = New Area(Me)
            _legend = New Legend()
            _labels = New ChartLabels(Me)
            SetElements(_legend, _area)
        End Sub

        Public ReadOnly Property ChartGroups() As ChartGroups
            Get
                Return _groups
            End Get
        End Property

        Public Shadows ReadOnly Property ChartArea() As Area
            Get
                Return _area
            End Get
        End Property

        Public Shadows ReadOnly Property Legend() As Legend
            Get
                Return _legend
            End Get
        End Property

        Public ReadOnly Property ChartLabels() As ChartLabels
            Get
                Return _labels
            End Get
        End Property

        ''' <summary>Sets Size, lays the chart out, draws it on a new bitmap of that size, raises
        ''' Paint and returns the bitmap. The format is left to the caller's encoder.</summary>
        Public Function GetImage(ByVal fmt As System.Drawing.Imaging.ImageFormat, ByVal sz As Size) As Image
            Me.Size = sz
            Dim bmp As New Bitmap(Me.Size.Width, Me.Size.Height)
            Using g As Graphics = Graphics.FromImage(bmp)
                BuildLayout().Draw(g)
                OnPaint(New System.Windows.Forms.PaintEventArgs(g, New Rectangle(Point.Empty, Me.Size)))
            End Using
            Return bmp
        End Function

        ''' <summary>A fresh layout at the current Size; every rectangle handed out comes from one.</summary>
        Friend Function BuildLayout() As ChartLayout
            Return New ChartLayout(Me)
        End Function

        Friend Overrides Function GetElementBounds(ByVal element As C1.Win.C1ChartBase.baseChartRect) As Rectangle
            Return BuildLayout().ElementRect(element)
        End Function

#Region "Dialogs"

        ''' <summary>A form with a property grid on the chart (the stand-in has no real wizard).</summary>
        Public Sub ShowWizard()
            ShowGridDialog("Chart Wizard")
        End Sub

        ''' <summary>
        ''' Like ShowWizard, this stub opens only a bare property grid on the chart, whereas C1Chart
        ''' opens its own tabbed Chart Properties dialog.
        ''' </summary>
        Public Sub ShowProperties()
            ShowGridDialog("Chart Properties")
        End Sub

        Private Sub ShowGridDialog(ByVal title As String)
            Using f As New System.Windows.Forms.Form()
                f.Text = title
                f.Size = New Size(420, 560)
                f.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
                Dim grid As New System.Windows.Forms.PropertyGrid()
                grid.Dock = System.Windows.Forms.DockStyle.Fill
                grid.SelectedObject = Me
                f.Controls.Add(grid)
                f.ShowDialog()
            End Using
        End Sub

#End Region

#Region "Save and load"

        ''' <summary>All settings and data as XML text (the layout Size is not included).</summary>
        Public Overrides Function SaveChartToString() As String
            Dim doc As New XmlDocument()
            Dim root As XmlElement = doc.CreateElement("Chart")
            doc.AppendChild(root)
            root.SetAttribute("BackColor", ColorText(BackColor))
            root.SetAttribute("ForeColor", ColorText(ForeColor))
            AddRect(root, "Header", Header)
            AddRect(root, "Footer", Footer)
            AddRect(root, "Legend", _legend)
            Dim area As XmlElement = AddRect(root, "ChartArea", _area)
            For kind As Integer = 0 To 2
                Dim ax As Axis = _area.AxisOf(kind)
                Dim e As XmlElement = Child(area, "Axis")
                e.SetAttribute("Name", New String() {"AxisX", "AxisY", "AxisY2"}(kind))
                e.SetAttribute("Min", Num(ax.MinValue))
                e.SetAttribute("AutoMin", Bool(ax.AutoMinValue))
                e.SetAttribute("Max", Num(ax.MaxValue))
                e.SetAttribute("AutoMax", Bool(ax.AutoMaxValue))
                e.SetAttribute("UnitMajor", Num(ax.UnitValue))
                e.SetAttribute("AutoMajor", Bool(ax.AutoMajorValue))
                e.SetAttribute("Reversed", Bool(ax.Reversed))
            Next
            Dim plot As XmlElement = Child(area, "PlotArea")
            plot.SetAttribute("Visible", Bool(_area.PlotArea.Visible))
            Dim v3d As XmlElement = Child(plot, "View3D")
            v3d.SetAttribute("Depth", _area.PlotArea.View3D.Depth.ToString(CultureInfo.InvariantCulture))
            v3d.SetAttribute("Rotation", _area.PlotArea.View3D.Rotation.ToString(CultureInfo.InvariantCulture))
            v3d.SetAttribute("Elevation", _area.PlotArea.View3D.Elevation.ToString(CultureInfo.InvariantCulture))
            Dim groups As XmlElement = Child(root, "ChartGroups")
            For gi As Integer = 0 To 1
                Dim grp As ChartGroup = _groups(gi)
                Dim ge As XmlElement = Child(groups, "ChartGroup")
                ge.SetAttribute("Name", grp.Name)
                ge.SetAttribute("ChartType", grp.ChartType.ToString())
                ge.SetAttribute("Stacked", Bool(grp.Stacked))
                ge.SetAttribute("Use3D", Bool(grp.Use3D))
                Dim pe As XmlElement = Child(ge, "Polar")
                pe.SetAttribute("Start", Num(grp.Polar.Start))
                pe.SetAttribute("Degrees", Bool(grp.Polar.Degrees))
                Dim re As XmlElement = Child(ge, "Radar")
                re.SetAttribute("Start", Num(grp.Radar.Start))
                re.SetAttribute("Degrees", Bool(grp.Radar.Degrees))
                re.SetAttribute("Filled", Bool(grp.Radar.Filled))
                Dim list As ChartDataSeriesCollection = grp.ChartData.SeriesList
                For si As Integer = 0 To list.Count - 1
                    Dim se As XmlElement = Child(ge, "Series")
                    se.SetAttribute("Label", list(si).Label)
                    se.SetAttribute("Display", list(si).Display.ToString())
                    For Each pair As KeyValuePair(Of String, ChartDataArray) In list(si).Arrays()
                        Child(se, pair.Key).InnerText = pair.Value.ToText()
                    Next
                Next
            Next
            Dim labels As XmlElement = Child(root, "ChartLabels")
            Dim lc As LabelsCollection = _labels.LabelsCollection
            For li As Integer = 0 To lc.Count - 1
                Dim le As XmlElement = Child(labels, "Label")
                le.SetAttribute("Text", lc(li).Text)
                le.SetAttribute("Visible", Bool(lc(li).Visible))
                le.SetAttribute("X", Num(lc(li).AttachMethodData.X))
                le.SetAttribute("Y", Num(lc(li).AttachMethodData.Y))
                le.SetAttribute("SeriesIndex", lc(li).AttachMethodData.SeriesIndex.ToString(CultureInfo.InvariantCulture))
                le.SetAttribute("PointIndex", lc(li).AttachMethodData.PointIndex.ToString(CultureInfo.InvariantCulture))
            Next

            Dim settings As New XmlWriterSettings()
            settings.OmitXmlDeclaration = True
            settings.NewLineHandling = NewLineHandling.Entitize
            Using sw As New IO.StringWriter(CultureInfo.InvariantCulture)
                Using xw As XmlWriter = XmlWriter.Create(sw, settings)
                    doc.WriteTo(xw)
                End Using
                Return sw.ToString()
            End Using
        End Function

        ''' <summary>Replaces every setting by those of XML text from SaveChartToString. Nothing or
        ''' blank text leaves the chart as it is.</summary>
        Public Sub LoadChartFromString(ByVal s As String)
            If s Is Nothing OrElse s.Trim().Length = 0 Then Return
            Dim doc As New XmlDocument()
            doc.LoadXml(s)
            Dim root As XmlElement = doc.DocumentElement
            ResetAll()
            BackColor = ParseColor(Attr(root, "BackColor", Nothing), Color.White)
            ForeColor = ParseColor(Attr(root, "ForeColor", Nothing), Color.Black)
            ReadRect(root, "Header", Header)
            ReadRect(root, "Footer", Footer)
            ReadRect(root, "Legend", _legend)
            Dim area As XmlElement = ReadRect(root, "ChartArea", _area)
            If area IsNot Nothing Then
                For Each e As XmlElement In area.SelectNodes("Axis")
                    Dim kind As Integer = Array.IndexOf(New String() {"AxisX", "AxisY", "AxisY2"}, e.GetAttribute("Name"))
                    If kind < 0 Then Continue For
                    Dim ax As Axis = _area.AxisOf(kind)
                    ax.MinValue = ParseNum(e, "Min", 0)
                    ax.AutoMinValue = ParseBool(e, "AutoMin", True)
                    ax.MaxValue = ParseNum(e, "Max", 0)
                    ax.AutoMaxValue = ParseBool(e, "AutoMax", True)
                    ax.UnitValue = ParseNum(e, "UnitMajor", 0)
                    ax.AutoMajorValue = ParseBool(e, "AutoMajor", True)
                    ax.Reversed = ParseBool(e, "Reversed", False)
                Next
                Dim plot As XmlElement = CType(area.SelectSingleNode("PlotArea"), XmlElement)
                If plot IsNot Nothing Then
                    _area.PlotArea.Visible = ParseBool(plot, "Visible", True)
                    Dim v3d As XmlElement = CType(plot.SelectSingleNode("View3D"), XmlElement)
                    If v3d IsNot Nothing Then
                        _area.PlotArea.View3D.Depth = CInt(ParseNum(v3d, "Depth", 0))
                        _area.PlotArea.View3D.Rotation = CInt(ParseNum(v3d, "Rotation", 0))
                        _area.PlotArea.View3D.Elevation = CInt(ParseNum(v3d, "Elevation", 0))
                    End If
                End If
            End If
            Dim gi As Integer = 0
            For Each ge As XmlElement In root.SelectNodes("ChartGroups/ChartGroup")
                If gi > 1 Then Exit For
                Dim grp As ChartGroup = _groups(gi)
                If ge.HasAttribute("Name") Then grp.Name = ge.GetAttribute("Name")
                grp.ChartType = CType([Enum].Parse(GetType(Chart2DTypeEnum), Attr(ge, "ChartType", "XYPlot")), Chart2DTypeEnum)
                grp.Stacked = ParseBool(ge, "Stacked", False)
                grp.Use3D = ParseBool(ge, "Use3D", False)
                Dim pe As XmlElement = CType(ge.SelectSingleNode("Polar"), XmlElement)
                If pe IsNot Nothing Then
                    grp.Polar.Start = ParseNum(pe, "Start", 0)
                    grp.Polar.Degrees = ParseBool(pe, "Degrees", True)
                End If
                Dim re As XmlElement = CType(ge.SelectSingleNode("Radar"), XmlElement)
                If re IsNot Nothing Then
                    grp.Radar.Start = ParseNum(re, "Start", 0)
                    grp.Radar.Degrees = ParseBool(re, "Degrees", True)
                    grp.Radar.Filled = ParseBool(re, "Filled", False)
                End If
                For Each se As XmlElement In ge.SelectNodes("Series")
                    Dim series As ChartDataSeries = grp.ChartData.SeriesList.AddNewSeries()
                    series.Label = se.GetAttribute("Label")
                    series.Display = CType([Enum].Parse(GetType(SeriesDisplayEnum), Attr(se, "Display", "Show")), SeriesDisplayEnum)
                    For Each pair As KeyValuePair(Of String, ChartDataArray) In series.Arrays()
                        Dim ae As XmlNode = se.SelectSingleNode(pair.Key)
                        If ae IsNot Nothing Then pair.Value.FromText(ae.InnerText)
                    Next
                Next
                gi += 1
            Next
            For Each le As XmlElement In root.SelectNodes("ChartLabels/Label")
                Dim lbl As Label = _labels.LabelsCollection.AddNewLabel()
                lbl.Text = le.GetAttribute("Text")
                lbl.Visible = ParseBool(le, "Visible", True)
                lbl.AttachMethodData.X = ParseNum(le, "X", 0)
                lbl.AttachMethodData.Y = ParseNum(le, "Y", 0)
                lbl.AttachMethodData.SeriesIndex = CInt(ParseNum(le, "SeriesIndex", -1))
                lbl.AttachMethodData.PointIndex = CInt(ParseNum(le, "PointIndex", -1))
            Next
        End Sub

        Public Sub SaveChartToFile(ByVal path As String)
            IO.File.WriteAllText(path, SaveChartToString(), Text.Encoding.UTF8)
        End Sub

        Public Sub LoadChartFromFile(ByVal path As String)
            LoadChartFromString(IO.File.ReadAllText(path))
        End Sub

        ' Back to the settings of a new chart (the layout Size stays).
        Private Sub ResetAll()
            BackColor = Color.White
            ForeColor = Color.Black
            For Each r As C1.Win.C1ChartBase.baseChartRect In New C1.Win.C1ChartBase.baseChartRect() {Header, Footer, _legend}
                r.Visible = False
                r.Text = String.Empty
            Next
            _area.Visible = True
            _area.Text = String.Empty
            For kind As Integer = 0 To 2
                _area.AxisOf(kind).Reset()
            Next
            _area.PlotArea.Visible = True
            _area.PlotArea.View3D.Depth = 0
            _area.PlotArea.View3D.Rotation = 0
            _area.PlotArea.View3D.Elevation = 0
            For gi As Integer = 0 To 1
                Dim grp As ChartGroup = _groups(gi)
                grp.ChartType = Chart2DTypeEnum.XYPlot
                grp.Name = "Group" & gi.ToString(CultureInfo.InvariantCulture)
                grp.Stacked = False
                grp.Use3D = False
                grp.Polar.Start = 0
                grp.Polar.Degrees = True
                grp.Radar.Start = 0
                grp.Radar.Degrees = True
                grp.Radar.Filled = False
                grp.ChartData.SeriesList.Clear()
            Next
            _labels.LabelsCollection.Clear()
        End Sub

        Private Shared Function Child(ByVal parent As XmlElement, ByVal name As String) As XmlElement
            Dim e As XmlElement = parent.OwnerDocument.CreateElement(name)
            parent.AppendChild(e)
            Return e
        End Function

        Private Shared Function AddRect(ByVal parent As XmlElement, ByVal name As String, ByVal r As C1.Win.C1ChartBase.baseChartRect) As XmlElement
            Dim e As XmlElement = Child(parent, name)
            e.SetAttribute("Visible", Bool(r.Visible))
            e.SetAttribute("Text", r.Text)
            Return e
        End Function

        Private Shared Function ReadRect(ByVal parent As XmlElement, ByVal name As String, ByVal r As C1.Win.C1ChartBase.baseChartRect) As XmlElement
            Dim e As XmlElement = CType(parent.SelectSingleNode(name), XmlElement)
            If e IsNot Nothing Then
                r.Visible = ParseBool(e, "Visible", r.Visible)
                r.Text = e.GetAttribute("Text")
            End If
            Return e
        End Function

        Private Shared Function Attr(ByVal e As XmlElement, ByVal name As String, ByVal def As String) As String
            If e.HasAttribute(name) Then Return e.GetAttribute(name)
            Return def
        End Function

        Private Shared Function Num(ByVal d As Double) As String
            Return d.ToString("R", CultureInfo.InvariantCulture)
        End Function

        Private Shared Function Bool(ByVal b As Boolean) As String
            Return If(b, "true", "false")
        End Function

        Private Shared Function ParseNum(ByVal e As XmlElement, ByVal name As String, ByVal def As Double) As Double
            If Not e.HasAttribute(name) Then Return def
            Return Double.Parse(e.GetAttribute(name), NumberStyles.Float, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function ParseBool(ByVal e As XmlElement, ByVal name As String, ByVal def As Boolean) As Boolean
            If Not e.HasAttribute(name) Then Return def
            Return String.Equals(e.GetAttribute(name), "true", StringComparison.OrdinalIgnoreCase)
        End Function

        ' Named colours by name (so Color.Red comes back equal to Color.Red), others as #AARRGGBB.
        Private Shared Function ColorText(ByVal c As Color) As String
            If c.IsEmpty Then Return String.Empty
            If c.IsNamedColor Then Return c.Name
            Return "#" & c.ToArgb().ToString("X8", CultureInfo.InvariantCulture)
        End Function

        Private Shared Function ParseColor(ByVal text As String, ByVal def As Color) As Color
            If text Is Nothing Then Return def
            If text.Length = 0 Then Return Color.Empty
            If text.StartsWith("#", StringComparison.Ordinal) Then
                Return Color.FromArgb(Integer.Parse(text.Substring(1), NumberStyles.HexNumber, CultureInfo.InvariantCulture))
            End If
            Return Color.FromName(text)
        End Function

#End Region

    End Class

End Namespace
