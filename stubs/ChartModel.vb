' Stand-in for the chart engine that the project imports (outside code that can't be had): only the members the project calls.

Namespace C1.Win.C1Chart

    ''' <summary>
    ''' This stub defines only six chart types, and other types of the real Chart2DTypeEnum, such as
    ''' HiLo, Candle, Bubble, Step and Gantt, have no member here, so a group can't be set to them.
    ''' </summary>
    Public Enum Chart2DTypeEnum
        XYPlot = 0
        Bar = 1
        Area = 2
        Pie = 3
        Polar = 4
        Radar = 5
    End Enum

    ''' <summary>Show: drawn and in the legend. Hide: in the legend only. Exclude: neither.
    ''' ExcludeHoles: drawn with the holes left out (lines join across them).</summary>
    Public Enum SeriesDisplayEnum
        Show = 0
        Hide = 1
        Exclude = 2
        ExcludeHoles = 3
    End Enum

#Region "Data"

    ''' <summary>One column of numbers (X, Y, Y1, Y2 or Y3) of a series, stored as doubles.</summary>
    Public Class ChartDataArray
        Private _values As New List(Of Double)

        ''' <summary>The value at index as a Double; an index outside 0..Length-1 reads Double.NaN (a hole).</summary>
        Default Public Property Item(ByVal index As Integer) As Object
            Get
                If index < 0 OrElse index >= _values.Count Then Return Double.NaN
                Return _values(index)
            End Get
            Set(ByVal value As Object)
                If index < 0 OrElse index >= _values.Count Then Throw New IndexOutOfRangeException()
                _values(index) = ToDouble(value)
            End Set
        End Property

        ''' <summary>Number of values; growing pads with 0, shrinking drops the tail.</summary>
        Public Property Length() As Integer
            Get
                Return _values.Count
            End Get
            Set(ByVal value As Integer)
                If value < 0 Then value = 0
                If value < _values.Count Then
                    _values.RemoveRange(value, _values.Count - value)
                Else
                    While _values.Count < value
                        _values.Add(0.0)
                    End While
                End If
            End Set
        End Property

        ''' <summary>Replaces the values by those of an array (or other enumerable) of numbers or
        ''' DateTime (stored as OLE Automation dates); Length becomes the array's length.</summary>
        Public Sub CopyDataIn(ByVal data As Object)
            Dim list As New List(Of Double)
            If TypeOf data Is IEnumerable AndAlso Not TypeOf data Is String Then
                For Each v As Object In CType(data, IEnumerable)
                    list.Add(ToDouble(v))
                Next
            ElseIf data IsNot Nothing Then
                list.Add(ToDouble(data))
            End If
            _values = list
        End Sub

        ''' <summary>A new array of element type t (Double when t is Nothing) holding the values.</summary>
        Public Function CopyDataOut(ByVal t As Type) As Object
            If t Is Nothing Then t = GetType(Double)
            Dim result As Array = Array.CreateInstance(t, _values.Count)
            For i As Integer = 0 To _values.Count - 1
                Dim v As Double = _values(i)
                If t Is GetType(Double) OrElse t Is GetType(Object) Then
                    result.SetValue(v, i)
                ElseIf t Is GetType(DateTime) Then
                    result.SetValue(DateTime.FromOADate(v), i)
                Else
                    result.SetValue(Convert.ChangeType(v, t, CultureInfo.InvariantCulture), i)
                End If
            Next
            Return result
        End Function

        Friend Function GetValue(ByVal index As Integer) As Double
            If index < 0 OrElse index >= _values.Count Then Return Double.NaN
            Return _values(index)
        End Function

        Friend Shared Function ToDouble(ByVal value As Object) As Double
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return Double.NaN
            If TypeOf value Is DateTime Then Return CType(value, DateTime).ToOADate()
            Return Convert.ToDouble(value, CultureInfo.InvariantCulture)
        End Function

        Friend Function ToText() As String
            Dim parts(_values.Count - 1) As String
            For i As Integer = 0 To _values.Count - 1
                parts(i) = _values(i).ToString("R", CultureInfo.InvariantCulture)
            Next
            Return String.Join(" ", parts)
        End Function

        Friend Sub FromText(ByVal text As String)
            _values = New List(Of Double)
            If text Is Nothing Then Return
            For Each p As String In text.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                _values.Add(Double.Parse(p, NumberStyles.Float, CultureInfo.InvariantCulture))
            Next
        End Sub
    End Class

    <TypeConverter(GetType(ExpandableObjectConverter))> _
    Public Class ChartDataSeries
        ''' <summary>The value that marks a hole (Double.NaN is a hole too).</summary>
        Friend Const HoleValue As Double = Double.MaxValue

        Private _label As String = String.Empty
        Private _display As SeriesDisplayEnum = SeriesDisplayEnum.Show
        Private ReadOnly _x As New ChartDataArray
        Private ReadOnly _y As New ChartDataArray
        Private ReadOnly _y1 As New ChartDataArray
        Private ReadOnly _y2 As New ChartDataArray
        Private ReadOnly _y3 As New ChartDataArray

        Public Property Label() As String
            Get
                Return _label
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                _label = value
            End Set
        End Property

        Public Property Display() As SeriesDisplayEnum
            Get
                Return _display
            End Get
            Set(ByVal value As SeriesDisplayEnum)
                _display = value
            End Set
        End Property

        ''' <summary>The number of points: the longer of X and Y. Setting it resizes X, Y and Y1 to Y3.</summary>
        Public Property Length() As Integer
            Get
                Return Math.Max(_x.Length, _y.Length)
            End Get
            Set(ByVal value As Integer)
                _x.Length = value
                _y.Length = value
                _y1.Length = value
                _y2.Length = value
                _y3.Length = value
            End Set
        End Property

        Public ReadOnly Property X() As ChartDataArray
            Get
                Return _x
            End Get
        End Property

        Public ReadOnly Property Y() As ChartDataArray
            Get
                Return _y
            End Get
        End Property

        Public ReadOnly Property Y1() As ChartDataArray
            Get
                Return _y1
            End Get
        End Property

        Public ReadOnly Property Y2() As ChartDataArray
            Get
                Return _y2
            End Get
        End Property

        Public ReadOnly Property Y3() As ChartDataArray
            Get
                Return _y3
            End Get
        End Property

        ''' <summary>True for Nothing, Double.NaN and Double.MaxValue (the hole value).</summary>
        Public Function IsHole(ByVal value As Object) As Boolean
            Dim d As Double
            Try
                d = ChartDataArray.ToDouble(value)
            Catch ex As Exception
                Return False
            End Try
            Return IsHoleValue(d)
        End Function

        Friend Shared Function IsHoleValue(ByVal d As Double) As Boolean
            Return Double.IsNaN(d) OrElse d = HoleValue
        End Function

        ''' <summary>Drawn: Show or ExcludeHoles.</summary>
        Friend ReadOnly Property IsDrawn() As Boolean
            Get
                Return _display = SeriesDisplayEnum.Show OrElse _display = SeriesDisplayEnum.ExcludeHoles
            End Get
        End Property

        Friend Iterator Function Arrays() As IEnumerable(Of KeyValuePair(Of String, ChartDataArray))
            Yield New KeyValuePair(Of String, ChartDataArray)("X", _x)
            Yield New KeyValuePair(Of String, ChartDataArray)("Y", _y)
            Yield New KeyValuePair(Of String, ChartDataArray)("Y1", _y1)
            Yield New KeyValuePair(Of String, ChartDataArray)("Y2", _y2)
            Yield New KeyValuePair(Of String, ChartDataArray)("Y3", _y3)
        End Function

        Public Overrides Function ToString() As String
            Return _label
        End Function
    End Class

    Public Class ChartDataSeriesCollection
        Private ReadOnly _items As New List(Of ChartDataSeries)

        Public ReadOnly Property Count() As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As ChartDataSeries
            Get
                Return _items(index)
            End Get
        End Property

        ''' <summary>Adds an empty series labelled "Series" + its index ("Series0", "Series1"...).</summary>
        Public Function AddNewSeries() As ChartDataSeries
            Dim s As New ChartDataSeries
            s.Label = "Series" & _items.Count.ToString(CultureInfo.InvariantCulture)
            _items.Add(s)
            Return s
        End Function

        Friend Sub Clear()
            _items.Clear()
        End Sub
    End Class

    <TypeConverter(GetType(ExpandableObjectConverter))> _
    Public Class ChartData
        Private ReadOnly _seriesList As New ChartDataSeriesCollection

        Public ReadOnly Property SeriesList() As ChartDataSeriesCollection
            Get
                Return _seriesList
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As ChartDataSeries
            Get
                Return _seriesList(index)
            End Get
        End Property
    End Class

#End Region

#Region "Groups"

    ''' <summary>The angle settings of a polar chart: Start in degrees (Degrees True, the default) or radians.</summary>
    <TypeConverter(GetType(ExpandableObjectConverter))> _
    Public Class Circular
        Private _start As Double
        Private _degrees As Boolean = True

        Public Property Start() As Double
            Get
                Return _start
            End Get
            Set(ByVal value As Double)
                _start = value
            End Set
        End Property

        Public Property Degrees() As Boolean
            Get
                Return _degrees
            End Get
            Set(ByVal value As Boolean)
                _degrees = value
            End Set
        End Property

        Public Function GetStartRadians() As Double
            If _degrees Then Return _start * Math.PI / 180.0
            Return _start
        End Function
    End Class

    Public Class Radar
        Inherits Circular
        Private _filled As Boolean

        Public Property Filled() As Boolean
            Get
                Return _filled
            End Get
            Set(ByVal value As Boolean)
                _filled = value
            End Set
        End Property
    End Class

    Public Class ChartGroups
        Private ReadOnly _groups(1) As ChartGroup

        Friend Sub New(ByVal owner As C1Chart)
            _groups(0) = New ChartGroup(owner, 0)
            _groups(1) = New ChartGroup(owner, 1)
        End Sub

        ''' <summary>Always 2.</summary>
        Public ReadOnly Property Count() As Integer
            Get
                Return 2
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As ChartGroup
            Get
                If index < 0 OrElse index > 1 Then Throw New ArgumentOutOfRangeException("index")
                Return _groups(index)
            End Get
        End Property

        Public ReadOnly Property Group0() As ChartGroup
            Get
                Return _groups(0)
            End Get
        End Property

        Public ReadOnly Property Group1() As ChartGroup
            Get
                Return _groups(1)
            End Get
        End Property
    End Class

    <TypeConverter(GetType(ExpandableObjectConverter))> _
    Public Class ChartGroup
        Private ReadOnly _owner As C1Chart
        Private ReadOnly _index As Integer
        Private _chartType As Chart2DTypeEnum = Chart2DTypeEnum.XYPlot
        Private _name As String
        Private _stacked As Boolean
        Private _use3D As Boolean
        Private ReadOnly _polar As New Circular
        Private ReadOnly _radar As New Radar
        Private ReadOnly _chartData As New ChartData

        Friend Sub New(ByVal owner As C1Chart, ByVal index As Integer)
            _owner = owner
            _index = index
            _name = "Group" & index.ToString(CultureInfo.InvariantCulture)
        End Sub

        Friend ReadOnly Property Index() As Integer
            Get
                Return _index
            End Get
        End Property

        Public Property ChartType() As Chart2DTypeEnum
            Get
                Return _chartType
            End Get
            Set(ByVal value As Chart2DTypeEnum)
                _chartType = value
            End Set
        End Property

        Public Property Name() As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                _name = value
            End Set
        End Property

        Public Property Stacked() As Boolean
            Get
                Return _stacked
            End Get
            Set(ByVal value As Boolean)
                _stacked = value
            End Set
        End Property

        Public Property Use3D() As Boolean
            Get
                Return _use3D
            End Get
            Set(ByVal value As Boolean)
                _use3D = value
            End Set
        End Property

        Public ReadOnly Property Polar() As Circular
            Get
                Return _polar
            End Get
        End Property

        Public ReadOnly Property Radar() As Radar
            Get
                Return _radar
            End Get
        End Property

        Public ReadOnly Property ChartData() As ChartData
            Get
                Return _chartData
            End Get
        End Property

        ''' <summary>Data coordinates to image pixels (AxisY for group 0, AxisY2 for group 1). False
        ''' for a pie, a group the chart does not draw in its mode, NaN input or a zero axis range.</summary>
        Public Function DataCoordToCoord(ByVal x As Double, ByVal y As Double, ByRef px As Integer, ByRef py As Integer) As Boolean
            Return _owner.BuildLayout().DataCoordToCoord(_index, x, y, px, py)
        End Function

        ''' <summary>Image pixels to data coordinates; the inverse of DataCoordToCoord (radar: x is
        ''' the nearest spoke's value).</summary>
        Public Function CoordToDataCoord(ByVal px As Integer, ByVal py As Integer, ByRef x As Double, ByRef y As Double) As Boolean
            Return _owner.BuildLayout().CoordToDataCoord(_index, px, py, x, y)
        End Function

        ''' <summary>The pixel of a data point as drawn (bar: middle of the value end; pie: rim point
        ''' at the wedge's mid-angle). False for holes, undrawn series and out of range indexes.</summary>
        Public Function DataIndexToCoord(ByVal series As Integer, ByVal point As Integer, ByRef px As Integer, ByRef py As Integer) As Boolean
            Return _owner.BuildLayout().DataIndexToCoord(_index, series, point, px, py)
        End Function

        ''' <summary>Bar: the bar; XYPlot/Area/Polar/Radar: the 6x6 marker; Pie: Rectangle(centreX,
        ''' centreY, startAngle, sweepAngle) in whole degrees clockwise from +X. Empty when not drawn.</summary>
        Public Function DataIndexToRect(ByVal series As Integer, ByVal point As Integer) As Rectangle
            Return _owner.BuildLayout().DataIndexToRect(_index, series, point)
        End Function

        Public Overrides Function ToString() As String
            Return _name
        End Function
    End Class

#End Region

#Region "Area, axes, legend"

    <TypeConverter(GetType(ExpandableObjectConverter))> _
    Public Class Axis
        Private ReadOnly _owner As C1Chart
        Private ReadOnly _kind As Integer
        Friend MinValue As Double
        Friend MaxValue As Double
        Friend UnitValue As Double
        Friend AutoMinValue As Boolean = True
        Friend AutoMaxValue As Boolean = True
        Friend AutoMajorValue As Boolean = True
        Private _reversed As Boolean

        ''' <summary>kind: 0 = X, 1 = Y, 2 = Y2.</summary>
        Friend Sub New(ByVal owner As C1Chart, ByVal kind As Integer)
            _owner = owner
            _kind = kind
        End Sub

        Friend Sub Reset()
            MinValue = 0
            MaxValue = 0
            UnitValue = 0
            AutoMinValue = True
            AutoMaxValue = True
            AutoMajorValue = True
            _reversed = False
        End Sub

        ''' <summary>The axis minimum: scaled to the data while AutoMin; setting it clears AutoMin.</summary>
        Public Property Min() As Double
            Get
                Return _owner.BuildLayout().Scale(_kind).Min
            End Get
            Set(ByVal value As Double)
                MinValue = value
                AutoMinValue = False
            End Set
        End Property

        ''' <summary>The axis maximum: scaled to the data while AutoMax; setting it clears AutoMax.</summary>
        Public Property Max() As Double
            Get
                Return _owner.BuildLayout().Scale(_kind).Max
            End Get
            Set(ByVal value As Double)
                MaxValue = value
                AutoMaxValue = False
            End Set
        End Property

        ''' <summary>The tick step: chosen from the range while AutoMajor; setting it clears AutoMajor.</summary>
        Public Property UnitMajor() As Double
            Get
                Return _owner.BuildLayout().Scale(_kind).Unit
            End Get
            Set(ByVal value As Double)
                UnitValue = value
                AutoMajorValue = False
            End Set
        End Property

        Public Property Reversed() As Boolean
            Get
                Return _reversed
            End Get
            Set(ByVal value As Boolean)
                _reversed = value
            End Set
        End Property

        ''' <summary>XY charts: the label band below (X), left of (Y) or right of (Y2) the plot area.
        ''' Polar/Radar: AxisX gives the square holding the circle, Y and Y2 Empty. Pie: Empty.</summary>
        Public Function GetAxisRect() As Rectangle
            Return _owner.BuildLayout().AxisRect(_kind)
        End Function
    End Class

    <TypeConverter(GetType(ExpandableObjectConverter))> _
    Public Class View3D
        Private _depth As Integer
        Private _rotation As Integer
        Private _elevation As Integer

        Public Property Depth() As Integer
            Get
                Return _depth
            End Get
            Set(ByVal value As Integer)
                _depth = value
            End Set
        End Property

        Public Property Rotation() As Integer
            Get
                Return _rotation
            End Get
            Set(ByVal value As Integer)
                _rotation = value
            End Set
        End Property

        Public Property Elevation() As Integer
            Get
                Return _elevation
            End Get
            Set(ByVal value As Integer)
                _elevation = value
            End Set
        End Property
    End Class

    <TypeConverter(GetType(ExpandableObjectConverter))> _
    Public Class PlotArea
        Private ReadOnly _owner As C1Chart
        Private _visible As Boolean = True
        Private ReadOnly _view3D As New View3D

        Friend Sub New(ByVal owner As C1Chart)
            _owner = owner
        End Sub

        Public ReadOnly Property Location() As Point
            Get
                Return _owner.BuildLayout().PlotRect.Location
            End Get
        End Property

        Public ReadOnly Property Size() As Size
            Get
                Return _owner.BuildLayout().PlotRect.Size
            End Get
        End Property

        Public Property Visible() As Boolean
            Get
                Return _visible
            End Get
            Set(ByVal value As Boolean)
                _visible = value
            End Set
        End Property

        Public ReadOnly Property View3D() As View3D
            Get
                Return _view3D
            End Get
        End Property
    End Class

    Public Class Area
        Inherits C1.Win.C1ChartBase.baseChartRect
        Private ReadOnly _axisX As Axis
        Private ReadOnly _axisY As Axis
        Private ReadOnly _axisY2 As Axis
        Private ReadOnly _plotArea As PlotArea

        Friend Sub New(ByVal owner As C1Chart)
            MyBase.New(True)
            _axisX = New Axis(owner, 0)
            _axisY = New Axis(owner, 1)
            _axisY2 = New Axis(owner, 2)
            _plotArea = New PlotArea(owner)
        End Sub

        Public ReadOnly Property AxisX() As Axis
            Get
                Return _axisX
            End Get
        End Property

        Public ReadOnly Property AxisY() As Axis
            Get
                Return _axisY
            End Get
        End Property

        Public ReadOnly Property AxisY2() As Axis
            Get
                Return _axisY2
            End Get
        End Property

        Public ReadOnly Property PlotArea() As PlotArea
            Get
                Return _plotArea
            End Get
        End Property

        Friend Function AxisOf(ByVal kind As Integer) As Axis
            If kind = 0 Then Return _axisX
            If kind = 1 Then Return _axisY
            Return _axisY2
        End Function
    End Class

    Public Class Legend
        Inherits C1.Win.C1ChartBase.baseChartRect

        Friend Sub New()
            MyBase.New(False)
        End Sub

        ''' <summary>The rectangle of a series' legend entry as drawn; Empty when the legend is hidden,
        ''' the series is excluded or does not exist.</summary>
        Public Function RectFromSeries(ByVal group As Integer, ByVal series As Integer) As Rectangle
            Dim chart As C1Chart = TryCast(Owner, C1Chart)
            If chart Is Nothing Then Return Rectangle.Empty
            Return chart.BuildLayout().LegendEntry(group, series)
        End Function
    End Class

#End Region

#Region "Labels"

    <TypeConverter(GetType(ExpandableObjectConverter))> _
    Public Class AttachMethodData
        Private _x As Double
        Private _y As Double
        Private _seriesIndex As Integer = -1
        Private _pointIndex As Integer = -1

        Public Property X() As Double
            Get
                Return _x
            End Get
            Set(ByVal value As Double)
                _x = value
            End Set
        End Property

        Public Property Y() As Double
            Get
                Return _y
            End Get
            Set(ByVal value As Double)
                _y = value
            End Set
        End Property

        ''' <summary>When 0 or more, the label sits at point PointIndex of this series of group 0;
        ''' otherwise (default -1) at data coordinates X, Y of group 0.</summary>
        Public Property SeriesIndex() As Integer
            Get
                Return _seriesIndex
            End Get
            Set(ByVal value As Integer)
                _seriesIndex = value
            End Set
        End Property

        Public Property PointIndex() As Integer
            Get
                Return _pointIndex
            End Get
            Set(ByVal value As Integer)
                _pointIndex = value
            End Set
        End Property
    End Class

    <TypeConverter(GetType(ExpandableObjectConverter))> _
    Public Class Label
        Private ReadOnly _owner As C1Chart
        Private _text As String = String.Empty
        Private _visible As Boolean = True
        Private ReadOnly _attach As New AttachMethodData

        Friend Sub New(ByVal owner As C1Chart)
            _owner = owner
        End Sub

        Public Property Text() As String
            Get
                Return _text
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                _text = value
            End Set
        End Property

        Public Property Visible() As Boolean
            Get
                Return _visible
            End Get
            Set(ByVal value As Boolean)
                _visible = value
            End Set
        End Property

        Public ReadOnly Property AttachMethodData() As AttachMethodData
            Get
                Return _attach
            End Get
        End Property

        ''' <summary>Top-left of the label box, centred above its attached pixel; Point.Empty when the
        ''' attachment can't be placed.</summary>
        Public ReadOnly Property Location() As Point
            Get
                Return _owner.BuildLayout().LabelRect(Me).Location
            End Get
        End Property

        Public ReadOnly Property Size() As Size
            Get
                Return _owner.BuildLayout().LabelRect(Me).Size
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return _text
        End Function
    End Class

    Public Class LabelsCollection
        Private ReadOnly _owner As C1Chart
        Private ReadOnly _items As New List(Of Label)

        Friend Sub New(ByVal owner As C1Chart)
            _owner = owner
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As Label
            Get
                Return _items(index)
            End Get
        End Property

        ''' <summary>Adds a visible label with empty text attached to data coordinates (0, 0).</summary>
        Public Function AddNewLabel() As Label
            Dim l As New Label(_owner)
            _items.Add(l)
            Return l
        End Function

        Friend Sub Clear()
            _items.Clear()
        End Sub
    End Class

    <TypeConverter(GetType(ExpandableObjectConverter))> _
    Public Class ChartLabels
        Private ReadOnly _labels As LabelsCollection

        Friend Sub New(ByVal owner As C1Chart)
            _labels = New LabelsCollection(owner)
        End Sub

        Public ReadOnly Property LabelsCollection() As LabelsCollection
            Get
                Return _labels
            End Get
        End Property
    End Class

#End Region

End Namespace
