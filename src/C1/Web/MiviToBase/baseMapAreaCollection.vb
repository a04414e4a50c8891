' Models the clickable regions of a web chart image and turns them into an HTML image map with
' optional script. baseChartMapArea items live in a baseMapAreaCollection. Inserting an item gives
' it the owner chart, which fixes whether it is custom and freezes a built-in area's name and
' shape. Its coordinates come either from the chart's element bounds or from user-set values.
' RenderAreas calls RedrawChart, then writes each non-empty area's AREA tags inside a MAP element,
' followed by a script block built from the areas' ScriptText. View state, the designer and the
' collection editor all find areas by name and rely on EnsureAreaOrder to keep the built-in names
' at the front in a fixed order.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports System.Collections
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Design
Imports System.Windows.Forms
Imports System.Text
Imports System.IO

Namespace C1.Web.MiviToBase

    ''' <summary>
    ''' Provides a common interface for MiviTo and C1WebMap
    ''' </summary>
    <TypeConverter(GetType(ExpandableObjectConverter))> _
    Public MustInherit Class baseMapArea
        Implements IStateManager

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Initializes a new instance of the <see cref="baseMapArea">baseMapArea</see> class.
        ''' </summary>
        '''-----------------------------------------------------------------------------
        Public Sub New()
        End Sub

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Initializes a new instance of the <see cref="baseMapArea">baseMapArea</see> class.
        ''' </summary>
        ''' <param name="name">Area name.</param>
        '''-----------------------------------------------------------------------------
        Protected Sub New(ByVal name As String)
            ' The name set here is the key that LoadViewState checks and that the collection's
            ' getByString searches by.
            ItemName = name
        End Sub

        ''' <summary>
        ''' Returns the Resources instance itself, so entries that getRect stores (such as "#TEXT")
        ''' are visible when the HTML builders resolve HRef, Tooltip and Attributes through
        ''' getString.
        ''' </summary>
        Friend ReadOnly Property TextResources() As TextLookup
            Get
                Return Resources
            End Get
        End Property

        ' properties
        Friend HrefValue As String = String.Empty
        Friend TooltipValue As String = String.Empty
        Friend AttributesValue As String = String.Empty
        Friend ItemName As String = String.Empty
        ''' <summary>
        ''' Defaults to rect; _htmlShape also writes "rect" for any value it does not list.
        ''' </summary>
        Friend ShapeKind As LookupMode = LookupMode.rect
        Friend Resources As TextLookup = New TextLookup()

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Populates a <see cref="baseMapArea">baseMapArea</see> from a stored collection.
        ''' </summary>
        ''' <param name="savedState">The <see cref="object">object</see> to be used to populate the <see cref="baseMapArea">baseMapArea</see>.</param>
        '''-----------------------------------------------------------------------------
        Public Overridable Sub LoadViewState(ByVal savedState As Object) Implements IStateManager.LoadViewState
            ' A Nothing state leaves the current values untouched.
            If Not savedState Is Nothing Then
                Dim myState() As Object = CType(savedState, Object())
                ' The saved array is applied only when its name slot exactly matches this area's
                ' ItemName, so state saved for a different area is ignored rather than copied
                ' over.
                If Not myState(0) Is Nothing AndAlso CType(myState(0), String) = ItemName Then
                    HrefValue = CType(myState(1), String)
                    TooltipValue = CType(myState(2), String)
                    AttributesValue = CType(myState(3), String)
                End If
            End If
        End Sub

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Stores a <see cref="baseMapArea">baseMapArea</see> to be saved as a collection of <see cref="object">objects</see>.
        ''' </summary>
        ''' <returns>A collection <see cref="object">object</see> to be saved.</returns>
        '''-----------------------------------------------------------------------------
        Public Overridable Function SaveViewState() As Object Implements IStateManager.SaveViewState
            ' Dim myState(3) makes four slots (0 to 3); the layout name, href, tooltip, attributes
            ' must stay in step with LoadViewState and with the collection's name check on slot 0.
            ' Shape and coordinates are not part of view state.
            Dim myState(3) As Object

            myState(0) = ItemName
            myState(1) = HrefValue
            myState(2) = TooltipValue
            myState(3) = AttributesValue

            Return myState
        End Function

        Dim _isTracking As Boolean = False

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Indicates whether or not the <see cref="baseMapArea">baseMapArea</see> is tracking its view state changes.
        ''' </summary>
        '''-----------------------------------------------------------------------------
        Public Overridable ReadOnly Property IsTrackingViewState() As Boolean Implements IStateManager.IsTrackingViewState
            Get
                Return _isTracking
            End Get
        End Property

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Begins tracking of view state changes for a <see cref="baseMapArea">baseMapArea</see>.
        ''' </summary>
        '''-----------------------------------------------------------------------------
        Public Overridable Sub TrackViewState() Implements IStateManager.TrackViewState
            ' Tracking only sets the flag; the property setters do not consult it.
            _isTracking = True
        End Sub

        ' properties
        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Gets or sets HREF attribute of area.
        ''' </summary>
        '''-----------------------------------------------------------------------------
        <MapAreaProperty(), RefreshProperties(RefreshProperties.Repaint), DefaultValue("")> _
        Public Property HRef() As String
            Get
                Return HrefValue
            End Get
            Set(ByVal Value As String)
                HrefValue = Value
            End Set
        End Property

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Gets or sets text that is displayed as tooltip in browser.
        ''' </summary>
        '''-----------------------------------------------------------------------------
        <MapAreaProperty(), RefreshProperties(RefreshProperties.Repaint), DefaultValue("")> _
        Public Property Tooltip() As String
            Get
                Return TooltipValue
            End Get
            Set(ByVal Value As String)
                TooltipValue = Value
            End Set
        End Property

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Gets or sets additional attributes for &lt;AREA&gt; html tag.
        ''' </summary>
        '''-----------------------------------------------------------------------------
        <DefaultValue(""), RefreshProperties(RefreshProperties.Repaint), MapAreaProperty()> _
        Public Property Attributes() As String
            Get
                Return AttributesValue
            End Get
            Set(ByVal Value As String)
                AttributesValue = Value
            End Set
        End Property

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Indicates whether collection item contains meaningful data.
        ''' </summary>
        '''-----------------------------------------------------------------------------
        <MapAreaProperty(), _
            DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden) _
        > _
            Public Overridable ReadOnly Property IsEmpty() As Boolean
            Get
                ' Empty means all three strings have zero length; for example Tooltip "x" with
                ' blank HRef and Attributes makes the area non-empty.
                Return Not (HRef.Length <> 0 OrElse Tooltip.Length <> 0 OrElse Attributes.Length <> 0)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return ItemName
        End Function

        ''' <summary>
        ''' The base returns Nothing, so a plain baseMapArea yields no coordinates and getHtmlArea
        ''' produces an empty string for it.
        ''' </summary>
        Friend Overridable ReadOnly Property _Coords() As Integer()
            Get
                Return Nothing
            End Get
        End Property

#Region " HTML generation "

        Private ReadOnly Property _htmlShape() As String
            Get
                Select Case ShapeKind
                    Case LookupMode.circle
                        Return "circle"
                    Case LookupMode.poly
                        Return "poly"
                    Case LookupMode.rect
                        Return "rect"
                    Case Else
                        Return "rect"
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Joins the coordinates with commas and wraps them in double quotes, for example
        ''' {10,20,110,70} becomes "10,20,110,70" with quotes. Nothing gives an empty string, which
        ''' getHtmlArea treats as "no area". A zero-length array gives just the two quote
        ''' characters.
        ''' </summary>
        Private ReadOnly Property _htmlCoords() As String
            Get
                Dim res As String = String.Empty
                Dim myCoords As Integer() = _Coords
                If Not myCoords Is Nothing Then
                    For i As Integer = 0 To myCoords.Length - 1
                        If i <> 0 Then
                            res &= ","
                        End If
                        res &= myCoords(i).ToString
                    Next
                    Return """" & res & """"
                Else
                    Return res
                End If
            End Get
        End Property

        ''' <summary>
        ''' The text is resolved through TextResources and then HTML-encoded, unless it contains
        ''' "javascript:" anywhere (a case-sensitive match), in which case it is written unencoded.
        ''' The leading space lets the result be appended straight after the COORDS value.
        ''' </summary>
        Private ReadOnly Property _htmlHref() As String
            Get
                If Not ChartHelpers.IsNothingOrEmpty(HRef) Then
                    Dim hrefText As String = TextResources.getString(HRef)
                    If hrefText.IndexOf("javascript:") < 0 Then
                        hrefText = HttpUtility.HtmlEncode(hrefText)
                    End If
                    Return " HREF=""" & hrefText & """"
                End If
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' Tooltip text is always HTML-encoded after resolution and is written as the TITLE
        ''' attribute.
        ''' </summary>
        Private ReadOnly Property _htmlTooltip() As String
            Get
                If Not ChartHelpers.IsNothingOrEmpty(Tooltip) Then
                    Dim tooltipText As String = TextResources.getString(Tooltip)
                    tooltipText = HttpUtility.HtmlEncode(tooltipText)
                    Return " TITLE=""" & tooltipText & """"
                End If
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' Extra attributes are written raw after resolution, with no encoding, because they are
        ''' meant to be attribute markup themselves.
        ''' </summary>
        Private ReadOnly Property _htmlAttr() As String
            Get
                If Not ChartHelpers.IsNothingOrEmpty(Attributes) Then
                    Return " " & TextResources.getString(Attributes)
                End If
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' Builds one AREA tag in the order shape, coords, href, title, extra attributes. With a
        ''' 10,20 100x50 rect and all three strings blank, the result is &lt;AREA SHAPE=rect
        ''' COORDS="10,20,110,70"&gt;. No coordinates means no tag.
        ''' </summary>
        Protected Function getHtmlArea() As String
            ' Coordinates are computed first, and for built-in areas this runs getRect, which
            ' stores "#TEXT" before the href, tooltip and attribute strings are resolved in the
            ' Format arguments.
            Dim pos As String = _htmlCoords
            If Not ChartHelpers.IsNothingOrEmpty(pos) Then
                Return String.Format("<AREA SHAPE={0} COORDS={1}{2}{3}{4}>", _
                    _htmlShape, _
                    pos, _
                    _htmlHref, _
                    _htmlTooltip, _
                    _htmlAttr _
                )
            Else
                Return String.Empty
            End If
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Lets the property grid and markup edit an Integer() as a comma-separated string, such as
    ''' "10,20,5".
    ''' </summary>
    Public Class CoordsConverter
        Inherits TypeConverter

        Public Sub New()

        End Sub

        Public Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
            If sourceType Is GetType(String) Then
                Return True
            End If
            Return MyBase.CanConvertFrom(context, sourceType)
        End Function

        Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
            If TypeOf (value) Is String Then
                Dim source As String = CType(value, String)
                ' Splits on commas and parses each piece with Integer.Parse, which allows
                ' surrounding spaces. For example "10, 20,5" gives {10,20,5}. An empty string or a
                ' non-numeric piece makes Parse throw. The culture argument is not passed on.
                Dim vals As String() = source.Split(New Char() {","c})
                ' The upper bound vals.Length - 1 gives exactly one integer per piece.
                Dim res(vals.Length - 1) As Integer
                For i As Integer = 0 To res.Length - 1
                    res(i) = Integer.Parse(vals(i))
                Next
                Return res
            End If
            Return MyBase.ConvertFrom(context, culture, value)
        End Function

        Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
            ' Only String targets are handled here; any other destination goes to the base
            ' converter.
            If destinationType Is GetType(String) Then
                ' Values are joined with commas and no spaces, the inverse of ConvertFrom; an
                ' empty array or none gives an empty string.
                Dim source As Integer() = CType(value, Integer())
                Dim res As String = String.Empty
                If source Is Nothing Then Return res
                Dim i As Integer
                For i = 0 To source.Length - 1
                    If i = 0 Then
                        res &= source(i).ToString
                    Else
                        res &= "," & source(i).ToString
                    End If
                Next
                Return res
            End If
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function

    End Class

    ''' <summary>
    ''' Provides a common interface for area on chart image for MiviTo
    ''' (see also baseMapArea which serves same purpose for C1WebMap)
    ''' </summary>
    Public MustInherit Class baseChartMapArea
        Inherits baseMapArea

        ''' <summary>
        ''' Set through OwnerChart when the area is inserted into a baseMapAreaCollection; once set,
        ''' IsCustom no longer changes, and Name and AreaShape change only for custom areas.
        ''' </summary>
        Private m_chart As baseWebChart = Nothing

        ' rect coords of the area
        Friend ChartBounds As Rectangle = Rectangle.Empty

        ''' <summary>
        ''' Used verbatim as the coordinates of custom areas, and also of built-in areas whose shape
        ''' is poly.
        ''' </summary>
        Friend CustomCoords As Integer() = Nothing

        ' this flag indicates whether area will be displayed for super-standard areas such as
        ' header, legend, data etc, and also allows to change area coordinates and shape
        ' for custom areas
        Friend CustomFlag As Boolean = True

        ''' <summary>
        ''' RenderAreas gathers this per area into the script block written after the MAP element,
        ''' which only happens when a map name is given.
        ''' </summary>
        Friend ScriptText As String = Nothing

        ''' <summary>
        ''' These three producers return several AREA strings at once. GetHtmlAreas calls them for
        ''' the names "ChartLabel", "ChartData" and "LegendItem".
        ''' </summary>
        Protected MustOverride Function getLabelHtmlAreas() As String()
        Protected MustOverride Function getDataHtmlAreas() As String()
        Protected MustOverride Function getLegendItemHtmlAreas() As String()

        ''' <summary>
        ''' The named constructor makes a built-in area (CustomFlag False). The parameterless one
        ''' keeps the field's True default, so areas created that way are custom.
        ''' </summary>
        Friend Sub New(ByVal name As String)
            MyBase.New(name)
            CustomFlag = False
        End Sub
        Public Sub New()
        End Sub

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Gets or sets whether area is may be modified by user.
        ''' </summary>
        '''-----------------------------------------------------------------------------
        <DefaultValue(True), _
        Browsable(False) _
        > _
        Public Property IsCustom() As Boolean
            Get
                Return CustomFlag
            End Get
            Set(ByVal Value As Boolean)
                ' Because writes are accepted only while no owner is attached, the value set
                ' before Add decides whether Add appends the area or replaces a built-in one of
                ' the same name.
                If m_chart Is Nothing Then CustomFlag = Value
            End Set
        End Property

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Gets or sets area shape.
        ''' </summary>
        '''-----------------------------------------------------------------------------
        Friend Property AreaShape() As LookupMode
            Get
                Return ShapeKind
            End Get
            Set(ByVal Value As LookupMode)
                ' Checks IsCustom, which reads the same CustomFlag that Name's setter uses. A
                ' built-in area's shape can therefore change only before it joins a collection.
                If (IsCustom OrElse m_chart Is Nothing) Then ShapeKind = Value
            End Set
        End Property

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Gets area internal name.
        ''' </summary>
        '''-----------------------------------------------------------------------------
        Public Property Name() As String
            Get
                Return ItemName
            End Get
            Set(ByVal Value As String)
                If (CustomFlag OrElse m_chart Is Nothing) Then ItemName = Value
            End Set
        End Property

        ''' <summary>
        ''' The collection's OnInsert sets this. Besides locking edits, it gates _Coords, so an area
        ''' outside any collection yields no coordinates and renders no AREA.
        ''' </summary>
        Friend Property OwnerChart() As baseWebChart
            Get
                Return m_chart
            End Get
            Set(ByVal Value As baseWebChart)
                m_chart = Value
            End Set
        End Property

        Friend Overrides ReadOnly Property _Coords() As Integer()
            Get
                ' Returning before ChartRect matters, because ChartRect dereferences m_chart for
                ' the header, footer, legend and chart area.
                If m_chart Is Nothing Then Return Nothing

                ' Custom areas use their stored coordinates whatever the shape, and no chart
                ' bounds are consulted.
                If CustomFlag Then Return CustomCoords

                Dim rect As Rectangle
                Dim ints As Integer() = Nothing

                ' A poly takes its points from CustomCoords, so the chart rectangle is not looked
                ' up for it.
                If ShapeKind.Equals(LookupMode.poly) Then
                    rect = Rectangle.Empty
                Else
                    rect = ChartRect
                End If

                Select Case ShapeKind
                    ' A rect yields left, top, right and bottom. For Location (10,20) and Size
                    ' 100x50 the result is {10,20,110,70}.
                    Case LookupMode.rect
                        If Not rect.IsEmpty Then
                            ints = CType(Array.CreateInstance(GetType(Integer), 4), Integer())
                            ints(0) = rect.Location.X
                            ints(1) = rect.Location.Y
                            ints(2) = rect.Location.X + rect.Size.Width
                            ints(3) = rect.Location.Y + rect.Size.Height
                        End If
                    Case LookupMode.poly
                        ints = CustomCoords
                    ' A circle is derived from the bounding rectangle. The width and height are
                    ' halved, X and Y move to the centre, and the smaller half becomes the radius.
                    ' For (10,20,100,50) this gives {60,45,25}. Odd sizes go through a Double and
                    ' round to even, so 101 halves to 50 and 103 to 52.
                    Case LookupMode.circle
                        If Not rect.IsEmpty Then
                            rect.Width = rect.Width / 2
                            rect.Height = rect.Height / 2
                            rect.X = rect.X + rect.Width
                            rect.Y = rect.Y + rect.Height
                            If rect.Height < rect.Width Then
                                rect.Width = rect.Height
                            End If
                            Dim res(2) As Integer
                            res(0) = rect.X
                            res(1) = rect.Y
                            res(2) = rect.Width
                            ints = res
                        Else
                            ints = Nothing
                        End If
                End Select

                ' A shape value matching none of the cases leaves ints as Nothing, so no AREA is
                ' produced.
                Return ints
            End Get
        End Property

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Gets or sets area hot zone coordinates of a custom area.
        ''' </summary>
        ''' <remarks>
        ''' Coords property for circle consists of x and y coordinates of circle center and radius
        ''' Coords property for rect consists of x and y coordinates of rectangle upper-left corner and lower-right corner
        ''' Coords property for poly consists of x and y coordinates of polygon point, for multiple points x1, y1, x2, y2...
        ''' </remarks>
        '''-----------------------------------------------------------------------------
        <TypeConverter(GetType(CoordsConverter))> _
        Public Property Coords() As Integer()
            Get
                ' Built-in areas expose no Coords, and their setter ignores input, because their
                ' position comes from the chart.
                If CustomFlag Then Return CustomCoords
                Return Nothing
            End Get
            Set(ByVal Value As Integer())
                If CustomFlag Then CustomCoords = Value
            End Set
        End Property

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Indicates whether collection item contains meaningful data.
        ''' </summary>
        '''-----------------------------------------------------------------------------
        Public Overrides ReadOnly Property IsEmpty() As Boolean
            Get
                ' A custom area never reports empty, so RemoveEmptyAreas never drops it and
                ' RenderAreas always asks it for HTML. Built-in areas are empty until HRef,
                ' Tooltip or Attributes is set.
                If IsCustom Then Return False
                Return MyBase.IsEmpty
            End Get
        End Property

        ''' <summary>
        ''' Maps the built-in names to bounds. The four chart elements go through getRect, the
        ''' multi-item names use ChartBounds, and any other name gets Rectangle.Empty, which yields
        ''' no rect or circle coordinates.
        ''' </summary>
        Protected Overridable ReadOnly Property ChartRect() As Rectangle
            Get
                Select Case ItemName
                    Case "Header"
                        Return getRect(m_chart.Chart.Header)
                    Case "Footer"
                        Return getRect(m_chart.Chart.Footer)
                    Case "Legend"
                        Return getRect(m_chart.Chart.Legend)
                    Case "ChartArea"
                        Return getRect(m_chart.Chart.ChartArea)
                    Case "ChartLabels", "ChartLabel", "ChartData", "LegendItem"
                        Return ChartBounds
                    Case Else
                        Return Rectangle.Empty
                End Select
            End Get
        End Property

        ''' <summary>
        ''' An invisible element gives an empty rectangle and therefore no AREA. A visible one also
        ''' stores its text under "#TEXT" in TextResources as a side effect, before its bounds are
        ''' returned.
        ''' </summary>
        Private Function getRect(ByVal r As C1.Win.C1ChartBase.baseChartRect) As Rectangle
            If r.Visible Then
                TextResources("#TEXT") = r.Text
                Return New Rectangle(r.Location, r.Size)
            End If
            Return Rectangle.Empty
        End Function

#Region " HTML generation "

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Gets HTML representation of Area element
        ''' </summary>
        '''-----------------------------------------------------------------------------
        Friend Overridable Function GetHtmlAreas() As String()
            ' Dispatches on Name. The three multi-item names delegate to the derived producers,
            ' and every other name gets a one-element array.
            Select Case Name
                Case "ChartLabel"
                    Return getLabelHtmlAreas()
                Case "ChartData"
                    Return getDataHtmlAreas()
                Case "LegendItem"
                    Return getLegendItemHtmlAreas()
                Case Else
                    Dim res(0) As String
                    ' Built-in single areas are always written as rectangles, whatever AreaShape
                    ' holds.
                    If Not IsCustom Then ShapeKind = LookupMode.rect
                    ' This may be an empty string when there are no coordinates; RenderAreas skips
                    ' empty entries.
                    res(0) = getHtmlArea()
                    Return res
            End Select
        End Function

#End Region

    End Class

    ''' <summary>
    '''Provides a common collection for <see cref="baseMapArea"></see>s.
    ''' </summary>
    <Editor(GetType(MapAreaCollectionEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    Public MustInherit Class baseMapAreaCollection
        Inherits CollectionBase
        Implements IStateManager

        ''' <summary>
        ''' A reference to the parent container
        ''' </summary>
        Friend Chart As baseWebChart = Nothing

        ''' <summary>
        ''' EnsureAreaOrder calls this with a missing built-in name and the index it must occupy.
        ''' </summary>
        Protected MustOverride Sub Insert(ByVal i As Integer, ByVal name As String)
        ''' <summary>
        ''' RenderAreas calls this before any area's coordinates are read.
        ''' </summary>
        Protected MustOverride Sub RedrawChart()

        ''' <summary>
        ''' The order of these names sets the leading positions that EnsureAreaOrder enforces. The
        ''' array is shared by every collection.
        ''' </summary>
        Private Shared _superAreaNames As String() = New String() {"ChartArea", "ChartData", "ChartLabel", "Header", "Footer", "Legend", "LegendItem"}

        Protected Overrides Sub OnInsert(ByVal index As Integer, ByVal value As Object)
            ' A value of any other type makes this cast throw, so only baseChartMapArea items or
            ' Nothing get past this point.
            Dim mapArea As baseChartMapArea = CType(value, baseChartMapArea)
            If Not mapArea Is Nothing Then
                ' Attaching the owner is what locks IsCustom and, for built-in areas, Name and
                ' AreaShape.
                mapArea.OwnerChart = Chart
            End If
            ' The owner is attached before the base hook runs. Add's RemoveAt/Insert replacement
            ' also passes through here, so replacing areas get their owner too.
            MyBase.OnInsert(index, value)
        End Sub

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Populates a <see cref="baseMapAreaCollection">baseMapAreaCollection</see> from a stored collection.
        ''' </summary>
        ''' <param name="savedState">The <see cref="object">object</see> to be used to populate the <see cref="baseMapAreaCollection">baseMapAreaCollection</see>.</param>
        '''-----------------------------------------------------------------------------
        Public Overridable Sub LoadViewState(ByVal savedState As Object) Implements IStateManager.LoadViewState
            ' Each saved entry is matched by name against areas already present. Entries whose
            ' name is not found are dropped, no areas are created, and the order of the saved
            ' array does not matter.
            If Not savedState Is Nothing Then
                Dim myState() As Object = CType(savedState, Object())
                Dim o As Object
                For Each o In myState
                    If Not o Is Nothing AndAlso TypeOf (o) Is Object() Then
                        Dim myState2() As Object = CType(o, Object())
                        ' Slot 0 must hold the name as a String, matching the layout of
                        ' baseMapArea.SaveViewState.
                        If Not myState2(0) Is Nothing AndAlso TypeOf (myState2(0)) Is String Then
                            Dim name As String = CStr(myState2(0))
                            Dim m As baseChartMapArea = getByString(name)
                            If Not m Is Nothing Then
                                m.LoadViewState(o)
                            End If
                        End If
                    End If
                Next
            End If
        End Sub

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Stores a <see cref="baseMapAreaCollection">baseMapAreaCollection</see> to be saved as a collection of <see cref="object">objects</see>.
        ''' </summary>
        ''' <returns>A collection <see cref="object">object</see> to be saved.</returns>
        '''-----------------------------------------------------------------------------
        Public Overridable Function SaveViewState() As Object Implements IStateManager.SaveViewState
            ' Saves one four-slot array per area in list order. Each item is cast to
            ' baseChartMapArea, so any other item type would throw here.
            Dim areaCount As Integer = Me.Count
            Dim myState() As Object = CType(Array.CreateInstance(GetType(Object), areaCount), Object())
            Dim i As Integer
            Dim m As baseChartMapArea
            For i = 0 To areaCount - 1
                m = CType(Me.List(i), baseChartMapArea)
                myState(i) = m.SaveViewState
            Next
            Return myState
        End Function

        Dim _isTracking As Boolean = False

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Indicates whether or not theis <see cref="baseMapAreaCollection">baseMapAreaCollection</see> has been modified after a web page postback.
        ''' </summary>
        '''-----------------------------------------------------------------------------
        Public Overridable ReadOnly Property IsTrackingViewState() As Boolean Implements IStateManager.IsTrackingViewState
            Get
                Return _isTracking
            End Get
        End Property

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Indicates that the <see cref="baseMapAreaCollection">baseMapAreaCollection</see> should track modifications so they can be stored in view state after a postback.
        ''' </summary>
        '''-----------------------------------------------------------------------------
        Public Overridable Sub TrackViewState() Implements IStateManager.TrackViewState
            ' Only the areas present now start tracking; areas added later keep their flag off.
            _isTracking = True
            Dim item As baseChartMapArea
            For Each item In Me
                item.TrackViewState()
            Next
        End Sub

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Adds a custom area at the end; a built-in area takes the place of the one of its name.
        ''' The page parser fills the collection from markup through Add and the indexer.
        ''' </summary>
        '''-----------------------------------------------------------------------------
        Public Function Add(ByVal area As baseChartMapArea) As Integer
            ' Custom areas are always appended. A built-in area replaces the first existing area
            ' with the same name at that index, or is appended if there is none. For example, with
            ' [ChartArea, ChartData], adding a built-in "ChartData" replaces index 1 and returns
            ' 1.
            Dim old As baseChartMapArea = Nothing
            If Not area.IsCustom Then
                old = getByString(area.Name)
            End If
            If old Is Nothing Then
                Return List.Add(area)
            End If
            ' RemoveAt and then Insert at the same index keeps every other item's position
            ' unchanged.
            Dim i As Integer = List.IndexOf(old)
            List.RemoveAt(i)
            List.Insert(i, area)
            Return i
        End Function

        ''' <summary>
        ''' The cast throws for any item that is not a baseChartMapArea.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As Integer) As baseChartMapArea
            Get
                Return CType(List(index), baseChartMapArea)
            End Get
        End Property

        ''' <summary>
        ''' Overridable, so a derived collection can supply its own set and order of built-in names.
        ''' </summary>
        Friend Overridable Function GetAreaNames() As String()
            Return _superAreaNames
        End Function

        ''' <summary>
        ''' Method restores properties which had wrong values
        ''' </summary>
        Friend Sub EnsureAreaOrder()
            ' The designer calls this right after persisting, to bring back the empty built-in
            ' areas that RemoveEmptyAreas dropped just before, so markup holds only areas with
            ' data. For example, [Header, X] (X custom) becomes [ChartArea, ChartData, ChartLabel,
            ' Header, Footer, Legend, LegendItem, X].
            Dim super As String() = GetAreaNames()
            Dim i As Integer
            Dim m As baseMapArea
            For i = 0 To super.Length - 1
                m = getByString(super(i))
                If m Is Nothing Then
                    Insert(i, super(i))
                ElseIf Not (Me.List.IndexOf(m) = i) Then
                    Me.List.Remove(m)
                    Me.List.Insert(i, m)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Method removes all CLEARED custom areas
        ''' </summary>
        Friend Sub RemoveEmptyAreas()
            ' Works in two passes, marking empty areas by index first and removing them
            ' afterwards, so removals cannot shift items the scan has not reached. An empty
            ' collection gives a zero-length array and both loops are skipped.
            Dim i As Integer
            Dim tr(Count - 1) As baseMapArea
            For i = 0 To Count - 1
                ' Items that are not baseMapArea leave their slot as Nothing and are kept.
                If TypeOf (Me.List(i)) Is baseMapArea Then
                    Dim m As baseMapArea = CType(Me.List(i), baseMapArea)
                    If m.IsEmpty Then
                        tr(i) = m
                    Else
                        tr(i) = Nothing
                    End If
                End If
            Next
            For i = 0 To Count - 1
                If Not tr(i) Is Nothing Then
                    Me.List.Remove(tr(i))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Method detects empty collection due to fact that get_Items() can't be called
        ''' from inside constructor
        ''' </summary>
        Friend ReadOnly Property AllEmpty() As Boolean
            Get
                ' True for an empty collection too. Custom areas are never empty, so any custom
                ' area makes this False.
                Dim i As Integer
                For i = 0 To Count - 1
                    If TypeOf (Me.List(i)) Is baseMapArea Then
                        Dim m As baseChartMapArea = CType(Me.List(i), baseChartMapArea)
                        If Not m.IsEmpty Then
                            Return False
                        End If
                    End If
                Next
                Return True
            End Get
        End Property

        ''' <summary>
        ''' A linear search that returns the first match or Nothing. The comparison is
        ''' case-sensitive under the invariant culture, so "header" does not find "Header".
        ''' </summary>
        Protected Function getByString(ByVal name As String) As baseChartMapArea
            Dim i As Integer
            For i = 0 To Count - 1
                If TypeOf (Me.List(i)) Is baseMapArea Then
                    Dim m As baseChartMapArea = CType(Me.List(i), baseChartMapArea)
                    If [String].Compare(m.Name, name, False, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                        Return m
                    End If
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' The script block is written only when at least one entry is non-empty. Each entry is
        ''' split on line feeds and written line by line, with a blank line after each entry. The
        ''' block is wrapped in HTML comment markers.
        ''' </summary>
        Private Sub _renderJavaScriptMaps(ByVal stream As HtmlTextWriter, ByVal map As String())
            If Not (map Is Nothing) AndAlso map.Length > 0 Then
                Dim i As Integer = 0
                Dim doIt As Boolean = False
                For i = 0 To map.Length - 1
                    If Not (map(i) Is Nothing) AndAlso map(i).Length > 0 Then
                        doIt = True
                        Exit For
                    End If
                Next
                If doIt Then
                    stream.WriteLine()
                    stream.AddAttribute("Language", "javascript")
                    stream.RenderBeginTag(HtmlTextWriterTag.Script)
                    stream.WriteLineNoTabs("<!--")
                    For i = 0 To map.Length - 1
                        Dim jsMap As String = map(i)
                        ' Entries that are Nothing are skipped.
                        If Not (jsMap Is Nothing) AndAlso map.Length > 0 Then
                            Dim lines As String() = jsMap.Split(New Char() {Chr(10)})
                            Dim z As Integer
                            For z = 0 To lines.Length - 1
                                stream.WriteLine(lines(z))
                            Next
                            stream.WriteLine()
                        End If
                    Next
                    stream.WriteLineNoTabs(" // -->")
                    stream.RenderEndTag()
                    stream.WriteLine()
                End If

            End If
        End Sub

        Friend Sub RenderAreas(ByVal stream As HtmlTextWriter, ByVal mapName As String)
            ' Run before any area's coordinates are read.
            RedrawChart()
            ' Without a map name, only the AREA tags are written, with no MAP wrapper and no
            ' script block.
            Dim putName As Boolean = Not ChartHelpers.IsNothingOrEmpty(mapName)

            If putName Then
                stream.WriteLine()
                stream.AddAttribute("NAME", mapName)
                stream.RenderBeginTag(HtmlTextWriterTag.Map)
            End If
            ' Indexed by list position, so the script order follows the collection order even
            ' though the areas are visited in reverse.
            Dim jsMaps As String() = CType(Array.CreateInstance(GetType(String), Count), String())
            jsMaps.Initialize()
            Dim first As Boolean = True
            Dim i As Integer
            ' Visits the areas from last to first, so AREA tags come out in reverse list order.
            ' Custom areas, kept after the built-ins by EnsureAreaOrder, are therefore written
            ' before the chart-element areas and take precedence where areas overlap.
            For i = Count - 1 To 0 Step -1
                If TypeOf (Me.List(i)) Is baseMapArea Then
                    Dim m As baseChartMapArea = CType(Me.List(i), baseChartMapArea)
                    ' Empty areas contribute neither tags nor script.
                    If Not m.IsEmpty Then
                        Dim map As String() = m.GetHtmlAreas()
                        jsMaps(i) = m.ScriptText
                        If Not (map Is Nothing) Then
                            Dim j As Integer
                            For j = 0 To map.Length - 1
                                If Not ChartHelpers.IsNothingOrEmpty(map(j)) Then
                                    ' A line break goes between tags only, never before the first
                                    ' one.
                                    If first Then
                                        first = False
                                    Else
                                        stream.WriteLine()
                                    End If
                                    stream.Write(map(j))
                                End If
                            Next
                        End If
                    End If
                End If
            Next
            ' The script follows the closing MAP tag and appears only for a named map.
            If putName Then
                stream.RenderEndTag()
                _renderJavaScriptMaps(stream, jsMaps)
            End If
        End Sub

        ''' <summary>
        ''' Renders into a string. Both writers are closed in Finally even when rendering throws,
        ''' and the exception then propagates without a result.
        ''' </summary>
        Friend Function RenderToString(ByVal mapName As String) As String
            Dim res As String
            Dim w1 As System.IO.StringWriter = Nothing
            Dim w As HtmlTextWriter = Nothing
            Try
                w1 = New System.IO.StringWriter
                w = New HtmlTextWriter(w1)
                RenderAreas(w, mapName)
                res = w1.ToString()
            Finally
                If Not (w Is Nothing) Then w.Close()
                If Not (w1 Is Nothing) Then w1.Close()
            End Try
            Return res
        End Function

    End Class

#Region " TypeEditor for MapArea "

    '''-----------------------------------------------------------------------------
    ''' Editor type for mapArea objects
    '''-----------------------------------------------------------------------------
    Friend Class MapAreaCollectionEditor
        Inherits CollectionEditor

        '''-----------------------------------------------------------------------------
        ''' <summary>
        '''   Initializes a new instance of the <see cref="MapAreaCollectionEditor">MapAreaCollectionEditor</see> class.
        ''' </summary>
        ''' <param name="type">The specific type of Collection this editor is to edit.</param>
        '''-----------------------------------------------------------------------------
        Public Sub New(ByVal type As Type)
            MyBase.New(type)
        End Sub

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Returns whether or not the specified object can be removed from the collection.
        ''' </summary>
        ''' <param name="obj">An <see cref="object">object</see> to remove.</param>
        ''' <returns>true if the specified object can be removed from the collection, and false if it cannot be removed.</returns>
        '''-----------------------------------------------------------------------------
        Protected Overrides Function CanRemoveInstance(ByVal obj As Object) As Boolean
            ' Only custom areas can be removed in the editor; built-in areas and any other objects
            ' cannot.
            If TypeOf (obj) Is baseChartMapArea Then
                Dim m As baseChartMapArea = CType(obj, baseChartMapArea)
                If m.IsCustom Then
                    Return True
                End If
            End If
            Return False
        End Function

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Gets a value indicating whether multiple page editors can be opened at the same time for multiple selected objects.
        ''' </summary>
        ''' <returns>true if multiple page editors can be opened for multiple selected objects, or false if they cannot.</returns>
        '''-----------------------------------------------------------------------------
        Protected Overrides Function CanSelectMultipleInstances() As Boolean
            ' With single selection, SelectedObjectsChanged can decide the filter from
            ' SelectedObject alone.
            Return False
        End Function

        Private Shared defAttrs As System.ComponentModel.AttributeCollection

        ''' <summary>
        ''' The default filter shows only properties marked with MapAreaPropertyAttribute, which in
        ''' this code are HRef, Tooltip, Attributes and IsEmpty.
        ''' </summary>
        Shared Sub New()
            Dim arr(0) As Attribute
            arr(0) = New MapAreaPropertyAttribute
            defAttrs = New System.ComponentModel.AttributeCollection(arr)
        End Sub

        ''' <summary>
        ''' Set by CreateCollectionForm; the selection handler reads it.
        ''' </summary>
        Dim propGrid As PropertyGrid = Nothing

        ''' <summary>
        ''' Creates a new cillection form
        ''' </summary>
        ''' <returns>CollectionForm</returns>
        Protected Overrides Function CreateCollectionForm() As CollectionForm
            ' Finds the base form's child controls by their names. It hides the up and down
            ' buttons, leaving ordering to EnsureAreaOrder, and filters the property grid. If no
            ' name matches, the form is left as it is.
            Dim cf As CollectionForm = MyBase.CreateCollectionForm()
            Dim c As System.Windows.Forms.Control
            For Each c In cf.Controls
                Select Case c.Name
                    Case "upButton", "downButton"
                        c.Visible = False
                    Case "propertyBrowser"
                        propGrid = CType(c, PropertyGrid)
                        propGrid.BrowsableAttributes = defAttrs
                        AddHandler propGrid.SelectedObjectsChanged, AddressOf SelectedObjectsChanged
                End Select
            Next
            Return cf
        End Function

        ''' <summary>
        ''' A custom area gets an unfiltered grid, so Coords, Name and the other properties appear.
        ''' A built-in area sees only the marked properties.
        ''' </summary>
        Private Sub SelectedObjectsChanged(ByVal sender As Object, ByVal e As EventArgs)
            If TypeOf (propGrid.SelectedObject) Is baseChartMapArea Then
                Dim ma As baseChartMapArea = CType(propGrid.SelectedObject, baseChartMapArea)
                If ma.IsCustom Then
                    propGrid.BrowsableAttributes = Nothing
                Else
                    propGrid.BrowsableAttributes = defAttrs
                End If
            End If
        End Sub

        ''' <summary>
        ''' Method edits existing collection
        ''' </summary>
        ''' <param name="context">ITypeDescriptorContext</param>
        ''' <param name="provider">IServiceProvider</param>
        ''' <param name="value">Object</param>
        ''' <returns></returns>
        Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
            ' Restores any missing built-in areas and their order before the editor opens.
            If TypeOf (value) Is baseMapAreaCollection Then
                Dim areas As baseMapAreaCollection = CType(value, baseMapAreaCollection)
                areas.EnsureAreaOrder()
            End If
            Return MyBase.EditValue(context, provider, value)
        End Function

    End Class

#End Region

End Namespace
