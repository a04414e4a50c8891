' Stand-in for the chart engine that the project imports (outside code that can't be had): only the members the project calls.

Namespace C1.Win.C1ChartBase

    ''' <summary>
    ''' A titled rectangle of the chart (header, footer, legend, chart area). Location and Size are
    ''' computed from the owner's layout at its current Size; Visible and Text are settings.
    ''' </summary>
    <TypeConverter(GetType(ExpandableObjectConverter))> _
    Public Class baseChartRect
        Private _visible As Boolean
        Private _text As String = String.Empty
        Friend Owner As baseChart

        Friend Sub New(ByVal visible As Boolean)
            _visible = visible
        End Sub

        Public Property Visible() As Boolean
            Get
                Return _visible
            End Get
            Set(ByVal value As Boolean)
                _visible = value
            End Set
        End Property

        Public Property Text() As String
            Get
                Return _text
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                _text = value
            End Set
        End Property

        ''' <summary>Top-left corner in image pixels; Point.Empty when the element takes no space.</summary>
        Public ReadOnly Property Location() As Point
            Get
                Return Bounds.Location
            End Get
        End Property

        ''' <summary>Size in image pixels; Size.Empty when the element takes no space.</summary>
        Public ReadOnly Property Size() As Size
            Get
                Return Bounds.Size
            End Get
        End Property

        Private ReadOnly Property Bounds() As Rectangle
            Get
                If Owner Is Nothing Then Return Rectangle.Empty
                Return Owner.GetElementBounds(Me)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return _text
        End Function
    End Class

    ''' <summary>
    ''' The chart without its data: colours, layout size, the four titled rectangles and the Paint
    ''' event. A plain class, not a WinForms Control.
    ''' </summary>
    Public MustInherit Class baseChart
        Private _backColor As Color = Color.White
        Private _foreColor As Color = Color.Black
        Private _size As Size = New Size(300, 200)
        Private ReadOnly _header As baseChartRect
        Private ReadOnly _footer As baseChartRect
        Private _legend As baseChartRect
        Private _chartArea As baseChartRect

        ''' <summary>Raised after the chart is drawn, with the picture's Graphics and full rectangle.</summary>
        Public Event Paint As System.Windows.Forms.PaintEventHandler

        Friend Sub New()
            _header = New baseChartRect(False)
            _footer = New baseChartRect(False)
            _header.Owner = Me
            _footer.Owner = Me
        End Sub

        ''' <summary>The derived chart hands over its richer legend and chart area objects.</summary>
        Friend Sub SetElements(ByVal legend As baseChartRect, ByVal chartArea As baseChartRect)
            _legend = legend
            _chartArea = chartArea
            _legend.Owner = Me
            _chartArea.Owner = Me
        End Sub

        Public Property BackColor() As Color
            Get
                Return _backColor
            End Get
            Set(ByVal value As Color)
                _backColor = value
            End Set
        End Property

        Public Property ForeColor() As Color
            Get
                Return _foreColor
            End Get
            Set(ByVal value As Color)
                _foreColor = value
            End Set
        End Property

        ''' <summary>The size the layout is computed for (GetImage sets it). Default 300 x 200.</summary>
        Public Property Size() As Size
            Get
                Return _size
            End Get
            Set(ByVal value As Size)
                _size = New Size(Math.Max(1, value.Width), Math.Max(1, value.Height))
            End Set
        End Property

        Public ReadOnly Property Header() As baseChartRect
            Get
                Return _header
            End Get
        End Property

        Public ReadOnly Property Footer() As baseChartRect
            Get
                Return _footer
            End Get
        End Property

        Public ReadOnly Property Legend() As baseChartRect
            Get
                Return _legend
            End Get
        End Property

        Public ReadOnly Property ChartArea() As baseChartRect
            Get
                Return _chartArea
            End Get
        End Property

        Public MustOverride Function SaveChartToString() As String

        ''' <summary>The pixel rectangle of a titled element in the current layout.</summary>
        Friend MustOverride Function GetElementBounds(ByVal element As baseChartRect) As Rectangle

        Protected Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
            RaiseEvent Paint(Me, e)
        End Sub
    End Class

End Namespace
