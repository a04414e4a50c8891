Imports System.ComponentModel
Imports System.Drawing
Imports System.Globalization
Imports C1.Win.C1Chart
Imports C1.Web.MiviToBase

Namespace C1.Web.MiviTo
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Represents the image map area or areas at a location(X, Y).
    ''' </summary>
    ''' <remarks>
    ''' Use this class to specify the attributes of a map area for a given location.
    ''' Each location (defined through the X, Y properties) will typically represent
    ''' a particular point in the chart data, like for instance a bar in a Bar Chart.
    ''' The map area can be attached to point data, series data, or the series legend
    ''' items. Note also that the same location can be used for labels (where the text
    ''' associated with the label will become a ToolTip on the browser) and data
    ''' (where the group name associated with the chart will become the ToolTip).
    ''' Only the last item defined for such location will be rendered in the browser.
    ''' </remarks>
    ''' <example>
    ''' The following sample adds a MapArea to the bar chart actually plotting the
    ''' bars for the third series (Series2) of data so the user can hyperlink to the
    ''' data in the browser.
    '''  <code lang="VB">
    ''' Private Sub Page_Load(ByVal sender As System.Object, _
    '''                      ByVal e As System.EventArgs) _
    '''                      Handles MyBase.Load
    '''   If IsPostBack Then
    '''     'Plot dates in X axis
    '''     MiviTo1.ChartGroups(0).Stacked = False
    '''     MiviTo1.ChartGroups(0).ChartType = _
    '''       Chart2DTypeEnum.BarOverlapped
    '''     MiviTo1.ChartGroups(0).ChartData.SeriesList.AddNewSeries()
    '''     MiviTo1.ChartGroups(0).ChartData.SeriesList.AddNewSeries()
    '''
    '''     Dim rnd As New Random
    '''     Dim i As Integer
    '''     For i = 0 To MiviTo1.ChartGroups(0).ChartData.SeriesList.Count - 1
    '''       MiviTo1.ChartGroups(0).ChartData.SeriesList(i).X.Length = 12
    '''       MiviTo1.ChartGroups(0).ChartData.SeriesList(i).X.CopyDataIn( _
    '''         New DateTime() {DateTime.Parse("1/" & DateTime.Now.Year), _
    '''                         DateTime.Parse("2/" & DateTime.Now.Year), _
    '''                         DateTime.Parse("3/" & DateTime.Now.Year), _
    '''                         DateTime.Parse("4/" & DateTime.Now.Year), _
    '''                         DateTime.Parse("5/" & DateTime.Now.Year), _
    '''                         DateTime.Parse("6/" & DateTime.Now.Year), _
    '''                         DateTime.Parse("7/" & DateTime.Now.Year), _
    '''                         DateTime.Parse("8/" & DateTime.Now.Year), _
    '''                         DateTime.Parse("9/" & DateTime.Now.Year), _
    '''                         DateTime.Parse("10/" & DateTime.Now.Year), _
    '''                         DateTime.Parse("11/" & DateTime.Now.Year), _
    '''                         DateTime.Parse("12/" & DateTime.Now.Year) _
    '''         })
    '''       MiviTo1.ChartGroups(0).ChartData.SeriesList(i).Y.Length = 12
    '''       MiviTo1.ChartGroups(0).ChartData.SeriesList(i).Y.CopyDataIn( _
    '''         New Double() {rnd.Next(10, 50), rnd.Next(10, 50), rnd.Next(10, 50), _
    '''                       rnd.Next(10, 50), rnd.Next(10, 50), rnd.Next(10, 50), _
    '''                       rnd.Next(10, 50), rnd.Next(10, 50), rnd.Next(10, 50), _
    '''                       rnd.Next(10, 50), rnd.Next(10, 50), rnd.Next(10, 50), _
    '''                       rnd.Next(10, 50) _
    '''         })
    '''     Next i
    '''   End If
    '''   '
    '''   Dim mapArea2 As MapArea = new MapArea
    '''   '
    '''   mapArea2.Coords = "110,110,170,446"
    '''   mapArea2.GroupName = "Series2"
    '''   mapArea2.Shape = AreaShapeEnum.Rectangle
    '''   '
    '''   Me.MiviTo1.ChartArea.MapAreas.Add(mapArea2)
    ''' End Sub
    '''  </code>
    ''' <code lang="C#">
    ''' private void Page_Load(object sender, System.EventArgs e)
    ''' {
    '''   if (IsPostBack)
    '''   {
    '''     // Plot dates in X axis
    '''     MiviTo1.ChartGroups[0].Stacked = false;
    '''     MiviTo1.ChartGroups[0].ChartType = 
    '''       Chart2DTypeEnum.BarOverlapped;
    '''     MiviTo1.ChartGroups[0].ChartData.SeriesList.AddNewSeries();
    '''     MiviTo1.ChartGroups[0].ChartData.SeriesList.AddNewSeries();
    '''     
    '''     Random rnd = new Random();
    ''' 	  int i;
    '''     for (i = 0; i &lt; MiviTo1.ChartGroups[0].ChartData.SeriesList.Count; i++)
    '''     {
    '''       MiviTo1.ChartGroups[0].ChartData.SeriesList[i].X.Length = 12;
    '''       MiviTo1.ChartGroups[0].ChartData.SeriesList[i].X.CopyDataIn(
    '''         new DateTime[] {
    '''                        DateTime.Parse("1/" + DateTime.Now.Year),
    '''                        DateTime.Parse("2/" + DateTime.Now.Year),
    '''                        DateTime.Parse("3/" + DateTime.Now.Year),
    '''                        DateTime.Parse("4/" + DateTime.Now.Year),
    '''                        DateTime.Parse("5/" + DateTime.Now.Year),
    '''                        DateTime.Parse("6/" + DateTime.Now.Year),
    '''                        DateTime.Parse("7/" + DateTime.Now.Year),
    '''                        DateTime.Parse("8/" + DateTime.Now.Year),
    '''                        DateTime.Parse("9/" + DateTime.Now.Year),
    '''                        DateTime.Parse("10/" + DateTime.Now.Year),
    '''                        DateTime.Parse("11/" + DateTime.Now.Year),
    '''                        DateTime.Parse("12/" + DateTime.Now.Year)
    '''         }
    '''         );
    '''       MiviTo1.ChartGroups[0].ChartData.SeriesList[i].Y.Length = 12;
    '''       MiviTo1.ChartGroups[0].ChartData.SeriesList[i].Y.CopyDataIn(
    '''         new double[] {
    '''                       rnd.Next(10, 50),
    '''                       rnd.Next(10, 50),
    '''                       rnd.Next(10, 50),
    '''                       rnd.Next(10, 50),
    '''                       rnd.Next(10, 50),
    '''                       rnd.Next(10, 50),
    '''                       rnd.Next(10, 50),
    '''                       rnd.Next(10, 50),
    '''                       rnd.Next(10, 50),
    '''                       rnd.Next(10, 50),
    '''                       rnd.Next(10, 50),
    '''                       rnd.Next(10, 50),
    '''                       rnd.Next(10, 50)
    '''         }
    '''         );
    '''     }
    '''     //
    '''   }
    ''' 	//
    ''' 	MapArea mapArea2 = new MapArea();
    '''   //
    '''   mapArea2.Coords = "110,110,170,446";
    '''   mapArea2.GroupName = "Series2";
    '''   mapArea2.Shape = AreaShapeEnum.Rectangle;
    '''   //
    '''   this.MiviTo1.ChartArea.MapAreas.Add(mapArea2);
    ''' }
    '''  </code>
    ''' </example>
    ''' <seealso cref="MapAreaCollection"/>
    Public Class MapArea
        Inherits MiviToBase.baseChartMapArea

        Public Sub New()
            MyBase.New()
        End Sub

        Friend Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        '''   Specifies the shape this <see cref="MapArea"/> will draw.
        ''' </summary>
        ''' <remarks>
        ''' Valid shapes are rectangle, circle, line or polygon
        ''' </remarks>
        <DefaultValue(0)> _
        Property [Shape]() As AreaShapeEnum
            Get
                ' The cast carries only the numeric value, so each AreaShapeEnum member must have
                ' the same number as the LookupMode member it stands for in AreaShape.
                Return CType(Me.AreaShape, AreaShapeEnum)
            End Get
            Set(ByVal value As AreaShapeEnum)
                Me.AreaShape = CType(value, LookupMode)
            End Set
        End Property

        ' Sets the text and position attributes of the html area from a chart label
        Private Sub SetLabelParameters(ByVal lbl As Label)
            ' These keys keep their values until they are overwritten, so they must be set for
            ' this label before getHtmlArea is called.
            Me.TextResources("#TEXT") = lbl.Text
            Me.TextResources("#XVAL") = lbl.AttachMethodData.X
            Me.TextResources("#YVAL") = lbl.AttachMethodData.Y
            Me.TextResources("#ISERIES") = lbl.AttachMethodData.SeriesIndex
            Me.TextResources("#IPOINT") = lbl.AttachMethodData.PointIndex
        End Sub

        ''' <include file='help-en.xml' path='doc/members[@name="getLabelHtmlAreas"]/*' />
        Protected Overrides Function getLabelHtmlAreas() As String()
            ' Handles generating the label html areas for the chart
            Dim labels() As String = Nothing
            Dim chart As C1Chart = CType(Me.OwnerChart.Chart, C1Chart)
            If Not chart Is Nothing Then
                Dim cla As LabelsCollection = chart.ChartLabels.LabelsCollection
                If cla.Count > 0 Then
                    ' One slot per label, visible or not, so slot idx always belongs to label idx;
                    ' hidden labels stay String.Empty. With no labels or no chart, Nothing is
                    ' returned.
                    ReDim labels(cla.Count - 1)
                    Dim idx As Integer
                    Dim lbl As Label
                    For idx = 0 To cla.Count - 1
                        labels(idx) = String.Empty
                        lbl = cla(idx)
                        If lbl.Visible Then
                            ' Set the location
                            Me.SetLabelParameters(lbl)

                            ' Set our rectangle to match our calculated size and location
                            Me.ChartBounds = New Rectangle(lbl.Location, lbl.Size)

                            ' Retrieve the html for this area
                            Dim html As String = Me.getHtmlArea
                            If Not ChartHelpers.IsNothingOrEmpty(html) Then
                                labels(idx) = html
                            End If
                        End If
                    Next idx
                End If
            End If
            Return labels
        End Function

        ''' <summary>
        ''' True only when group 0 is Polar or Radar; the type of group 1 is not checked.
        ''' </summary>
        Private ReadOnly Property isPolarOrRadarChart() As Boolean
            Get
                Dim chart As C1Chart = CType(Me.OwnerChart.Chart, C1Chart)
                If Not chart Is Nothing Then
                    Dim type As Chart2DTypeEnum = chart.ChartGroups.Group0.ChartType
                    If Not type.Equals(Chart2DTypeEnum.Polar) AndAlso _
                       Not type.Equals(Chart2DTypeEnum.Radar) Then
                        Return False
                    Else
                        Return True
                    End If
                Else
                    Return False
                End If
            End Get
        End Property

        ' Determines the transformation matrix necessary to transform data
        ' coordinates to coordinates relative to the topleft corner of the plotarea.
        ' Returns:  the scales and offsets for x and y
        Private Function GetTransformXY(ByVal axisX As Axis, ByVal axisY As Axis, ByVal grp As ChartGroup) As PlotTransform
            ' Solves pixel = (data - offset) / scale from two known points per axis. With X data
            ' 0..100 at pixels 50..450: ScaleX = 100/400 = 0.25 and OffsetX = 100 - 0.25*450 =
            ' -12.5, so pixel 250 maps to 50. With Y data 0..10 at pixels 300..100: ScaleY =
            ' 10/-200 = -0.05 and OffsetY = 15, so pixel 200 maps to 5.
            Dim matrix As PlotTransform = PlotTransform.Empty

            Dim dp As New DataPoint(axisX.Max, axisY.Min)
            Dim dpbx As New DataPoint(axisX.Min, axisY.Min)
            Dim dpby As New DataPoint(axisX.Min, axisY.Max)

            ' A zero-width axis range, or a failed DataCoordToCoord call below, returns the
            ' all-zero transform, and the script built from it returns 0 for every pixel.
            If dp.DataX = dpbx.DataX OrElse dp.DataY = dpby.DataY Then
                Return matrix
            End If

            Dim x As Integer = 0
            Dim minX As Integer = 0
            Dim y As Integer = 0
            Dim minY As Integer = 0
            Dim dx As Integer = 0
            Dim dy As Integer = 0

            If Not grp.DataCoordToCoord(dp.DataX, dp.DataY, x, y) Then
                Return matrix
            End If
            If Not grp.DataCoordToCoord(dpbx.DataX, dpbx.DataY, minX, minY) Then
                Return matrix
            End If
            If Not grp.DataCoordToCoord(dpby.DataX, dpby.DataY, dx, dy) Then
                Return matrix
            End If
            matrix.ScaleX = (dp.DataX - dpbx.DataX) / (x - minX)
            matrix.OffsetX = dp.DataX - matrix.ScaleX * x
            matrix.ScaleY = (dpby.DataY - dpbx.DataY) / (dy - minY)
            matrix.OffsetY = dpby.DataY - matrix.ScaleY * dy

            Return matrix
        End Function

        ' Appends a script function, prefixed with the owner control id, to the transform script
        Friend Sub AddScriptFunction(ByVal TransformName As String, ByVal TransformDefinition As String)
            ' Functions accumulate in ScriptText until getChartRect clears it, so every transform
            ' built in one pass ends up in one script.
            If Me.ScriptText Is Nothing Then
                Me.ScriptText = ""
            End If
            ' TransformName carries the parameter list. For control ID "Chart1" and TransformName
            ' "G_CoordToDataCoord(x,y)" this emits "function Chart1_G_CoordToDataCoord(x,y)", then
            ' the body in braces.
            Me.ScriptText = _
                Me.ScriptText & "function " & Me.OwnerChart.ID & "_" & TransformName & vbLf & _
                "{" & vbLf & _
                TransformDefinition & _
                "}" & vbLf
        End Sub
        Private Sub tfPolarChartArea(ByVal axisX As Axis, _
                                     ByVal axisY As Axis, _
                                     ByVal grp As ChartGroup)
            Dim rect As Rectangle = Rectangle.Empty
            Dim strTheta As String = String.Empty

            ' Set up common constants inside the user created function
            Dim funcProlog As String = _
                "  // Converts coordinates relative to the image to data coordinates" & vbLf & _
                "  // of the group name specified in the function name" & vbLf & _
                "  var dp=new Object();" & vbLf & _
                "  var cosx = x-{0};" & vbLf & _
                "  var sinx = y-{1};" & vbLf & _
                "  var rad = Math.sqrt(cosx*cosx+sinx*sinx);" & vbLf & _
                "  if(rad != 0) #" & vbLf & _
                "    cosx /= rad;" & vbLf & _
                "    sinx /= {2}rad;" & vbLf & _
                "  $ else #" & vbLf & _
                "    cosx = 0;" & vbLf & _
                "    sinx = 0;" & vbLf & _
                "  $" & vbLf & _
                "  var theta = Math.atan2(sinx,cosx);" & vbLf & _
                "  var pi2 = 2.0*Math.PI;" & vbLf & _
                "  theta -= {3};" & vbLf & _
                "  theta %= pi2;" & vbLf & _
                "  if(theta < 0) theta += pi2;" & vbLf & _
                "{4}" & _
                "  rad /= {5};" & vbLf & _
                "  rad = {6};" & vbLf & _
                "  dp.x = theta;" & vbLf & _
                "  dp.y = rad;" & vbLf & _
                "  return dp;" & vbLf

            Dim strCosSinSign As String = String.Empty
            Dim lineThetaDegreeToRad As String = String.Empty
            Dim lineRadiusDirection As String = String.Empty
            Dim startRadians As Double = 0.0
            Dim radiusScaleFactor As Double = 0.0

            ' Get the plotarea rectangle
            rect = axisX.GetAxisRect()
            ' Move the axis origin to the center of the now square rectangle
            rect.X = CInt(rect.X + rect.Width / 2)
            rect.Y = CInt(rect.Y + rect.Height / 2)

            ' sinx is divided by -rad unless the X axis is reversed, turning image Y (growing
            ' downward) into a math angle that grows counter-clockwise.
            If Not axisX.Reversed Then
                strCosSinSign = "-"
            End If
            startRadians = grp.Polar.GetStartRadians()
            ' Only in degree mode does the script convert theta from radians, after the start
            ' angle has been removed.
            If grp.Polar.Degrees Then
                lineThetaDegreeToRad = "  theta *= 360.0/pi2;" & vbLf
            End If
            ' Pixels per data unit along the radius, based only on the width of the axis
            ' rectangle. With width 400 and a Y axis of 0..50, the factor is 400/100 = 4, so a
            ' click 100 px from the center gives rad 25.
            radiusScaleFactor = rect.Width / (2 * (axisY.Max - axisY.Min))
            ' A reversed Y axis counts the radius inward from Max; otherwise it counts outward
            ' from Min.
            If axisY.Reversed Then
                lineRadiusDirection = axisY.Max.ToString(CultureInfo.InvariantCulture) + "-rad"
            Else
                lineRadiusDirection = axisY.Min.ToString(CultureInfo.InvariantCulture) + "+rad"
            End If
            ' InvariantCulture keeps "." as the decimal separator in the emitted script whatever
            ' the server culture is. JavaScript % keeps the sign of a negative theta, so the
            ' prolog adds pi2 afterwards to keep theta in [0, 2*pi).
            strTheta = String.Format(CultureInfo.InvariantCulture, funcProlog, _
                                     rect.X, _
                                     rect.Y, _
                                     strCosSinSign, _
                                     startRadians, _
                                     lineThetaDegreeToRad, _
                                     radiusScaleFactor, _
                                     lineRadiusDirection)

            ' The prolog uses # and $ for JavaScript braces because String.Format would read
            ' literal braces as placeholders. The swap runs after formatting, so none of the
            ' formatted values may contain # or $.
            strTheta = strTheta.Replace("#"c, "{"c)
            strTheta = strTheta.Replace("$"c, "}"c)
            ' First the AddScriptFunction appends the constant strings
            ' and then the Imagemap class appends the mangle to each element
            ' in the transform field (PolyTransform, Series, Group...)
            AddScriptFunction(grp.Name + "_CoordToDataCoord(x,y)", strTheta)
        End Sub

        ''' <summary>
        ''' Group 0 uses AxisY and group 1 uses AxisY2; both share AxisX. A group with no series
        ''' gets no function.
        ''' </summary>
        Private Sub tfPolarsChartArea()
            Dim axisX As Axis
            Dim axisY As Axis
            Dim chart As C1Chart = CType(Me.OwnerChart.Chart, C1Chart)
            Dim grp As ChartGroup = chart.ChartGroups.Group0
            Dim theArea As Area
            theArea = Nothing
            axisX = Nothing
            axisY = Nothing

            If grp.ChartData.SeriesList.Count > 0 Then
                theArea = chart.ChartArea
                axisX = theArea.AxisX
                axisY = theArea.AxisY
                If grp.ChartType = Chart2DTypeEnum.Radar Then
                    tfRadarChartArea(axisX, axisY, grp)
                Else
                    tfPolarChartArea(axisX, axisY, grp)
                End If
            End If

            grp = chart.ChartGroups.Group1
            If grp.ChartData.SeriesList.Count > 0 Then
                If theArea Is Nothing Then
                    theArea = chart.ChartArea
                End If
                If axisX Is Nothing Then
                    axisX = theArea.AxisX
                End If
                axisY = theArea.AxisY2
                If grp.ChartType = Chart2DTypeEnum.Radar Then
                    tfRadarChartArea(axisX, axisY, grp)
                Else
                    tfPolarChartArea(axisX, axisY, grp)
                End If
            End If
        End Sub

        Private Sub tfRadarChartArea(ByVal axisX As Axis, _
                                     ByVal axisY As Axis, _
                                     ByVal grp As ChartGroup)
            Dim rect As Rectangle = Rectangle.Empty
            Dim strTheta As String = String.Empty

            ' Set up common constants inside the user created function
            Dim funcProlog As String = _
                "  // Converts coordinates relative to the image to data coordinates" & vbLf & _
                "  // of the group name specified in the function name" & vbLf & _
                "  var dp=new Object();" & vbLf & _
                "  var cosx = x - {0};" & vbLf & _
                "  var sinx = y - {1};" & vbLf & _
                "  var rad = Math.sqrt(cosx*cosx+sinx*sinx);" & vbLf & _
                "  if(rad != 0) #" & vbLf & _
                "    cosx /= {2}rad;" & vbLf & _
                "    sinx /= -rad;" & vbLf & _
                "  $ else #" & vbLf & _
                "    cosx = 0;" & vbLf & _
                "    sinx = 0;" & vbLf & _
                "  $" & vbLf & _
                "  var pi2 = 2.0*Math.PI;" & vbLf & _
                "  var theta = Math.atan2(sinx,cosx);" & vbLf & _
                "  theta -= {3};" & vbLf & _
                "  theta %= pi2;" & vbLf & _
                "  if(theta < 0) theta += pi2;" & vbLf & _
                "  var xv = new Array({4});" & vbLf & _
                "  var xval = pi2/xv.length;" & vbLf & _
                "  x = Math.floor(theta/xval);" & vbLf & _
                "  if(x < xv.length-1) #" & vbLf & _
                "    if(Math.abs(theta-x*xval) > Math.abs((x+1)*xval-theta)) x++;" & vbLf & _
                "  $ else #" & vbLf & _
                "    if(Math.abs(theta-x*xval) > Math.abs(pi2-theta)) x=0;" & vbLf & _
                "  $" & vbLf & _
                "  rad /= {5};" & vbLf & _
                "  rad = {6};" & vbLf & _
                "  dp.x = xv[x];" & vbLf & _
                "  dp.y = rad;" & vbLf & _
                "  return dp;" & vbLf

            ' The script snaps theta to the nearest spoke and returns that spoke's X value. With 6
            ' spokes each sector is about 1.047 rad: theta 0.9 snaps to spoke 1, and theta 5.9
            ' lies in the last sector but is nearer 2*pi, so it wraps to spoke 0.
            Dim strCosSinSign As String = String.Empty
            Dim lineXVals As String = String.Empty
            Dim lineRadiusDirection As String = String.Empty
            Dim startRadians As Double = 0.0
            Dim radiusScaleFactor As Double = 0.0

            ' Get the plotarea rectangle
            rect = axisX.GetAxisRect()
            ' Move the axis origin to the center of the now square rectangle
            rect.X = CInt(rect.X + rect.Width / 2)
            rect.Y = CInt(rect.Y + rect.Height / 2)

            ' Unlike the polar script, the radar script always divides sinx by -rad and flips cosx
            ' only when the X axis is reversed.
            If axisX.Reversed Then
                strCosSinSign = "-"
            End If

            ' The script's start angle includes an extra pi/2 to match the same offset added to
            ' theta_rad below, so spoke 0 lands at angle 0 in the script.
            startRadians = grp.Radar.GetStartRadians() + Math.PI / 2
            ' x values scale, pi/2 is due to radar x data points have an additional pi/2
            ' to them.  They are offset
            Dim xValsLen As Integer
            ' Number of spokes. With Max 360 and UnitMajor 60 this is 6.
            xValsLen = CInt(Math.Round(axisX.Max / axisX.UnitMajor))

            Dim theta_rad, theta_deg, absvx, cosSign As Double
            Dim cosx As Double = 0.0
            Dim sinx As Double = 0.0
            Dim radiusOffset, vx As Double
            ' The midpoint of the Y range sets how far along each spoke the sample point is
            ' placed.
            radiusOffset = (axisY.Max + axisY.Min) / 2
            absvx = axisX.UnitMajor
            theta_deg = 1.0
            If grp.Radar.Degrees Then
                theta_deg = ChartHelpers.DegToRad
            End If
            cosSign = 1.0
            If axisX.Reversed Then
                cosSign = -1.0
            End If
            ' Angle of spoke 0, in radians when Degrees is set (theta_deg = pi/180), plus the pi/2
            ' radar offset.
            theta_rad = grp.Radar.Start * theta_deg + Math.PI / 2
            For i As Integer = 0 To xValsLen - 1
                vx = theta_rad + (i * absvx * theta_deg)
                ' Image Y grows downward, hence the minus on the sine term; cosSign mirrors the
                ' spoke when the X axis is reversed.
                cosx = rect.X + cosSign * radiusOffset * Math.Cos(vx)
                sinx = rect.Y - radiusOffset * Math.Sin(vx)
                'Convert Coord to Data Coord
                grp.CoordToDataCoord(CInt(cosx), CInt(sinx), cosx, sinx)
                ' The CoordToDataCoord call above takes the rounded pixel position and leaves the
                ' data values in cosx and sinx; only the data X in cosx is written into the
                ' script's xv list.
                If (i <> 0) Then
                    lineXVals += ","
                End If
                lineXVals += cosx.ToString(CultureInfo.InvariantCulture)
            Next i

            ' Radius calculations
            Dim radiusLimit As Double
            ' Same pixels-per-unit factor as the polar script: rect.Width / (2 * Y range).
            radiusScaleFactor = rect.Width / (2 * (axisY.Max - axisY.Min))
            If axisY.Reversed Then
                radiusLimit = axisY.Max
                lineRadiusDirection = radiusLimit.ToString(CultureInfo.InvariantCulture) + "-rad"
            Else
                radiusLimit = axisY.Min
                lineRadiusDirection = radiusLimit.ToString(CultureInfo.InvariantCulture) + "+rad"
            End If

            ' Complete set all the constants to be given to the function manually
            strTheta = String.Format(CultureInfo.InvariantCulture, funcProlog, _
                                     rect.X, _
                                     rect.Y, _
                                     strCosSinSign, _
                                     startRadians, _
                                     lineXVals, _
                                     radiusScaleFactor, _
                                     lineRadiusDirection)

            strTheta = strTheta.Replace("#"c, "{"c)
            strTheta = strTheta.Replace("$"c, "}"c)
            AddScriptFunction(grp.Name + "_CoordToDataCoord(x,y)", strTheta)
        End Sub

        Private Sub tfXYChartArea()
            Dim axisX As Axis
            Dim axisY As Axis
            Dim strPolyTransform As String
            Dim theArea As Area
            Dim transStr As String
            Dim chart As C1Chart = CType(Me.OwnerChart.Chart, C1Chart)
            Dim grp As ChartGroup = chart.ChartGroups.Group0
            theArea = Nothing
            axisX = Nothing
            axisY = Nothing
            Dim matrix As PlotTransform = PlotTransform.Empty
            strPolyTransform = String.Empty
            transStr = _
                "  // Converts coordinates relative to the image to data coordinates" & vbLf & _
                "  // of the group name specified in the function name" & vbLf & _
                "  var dp=new Object();" & vbLf & _
                "  dp.x=x*{0}+{1};" & vbLf & _
                "  dp.y=y*{2}+{3};" & vbLf & _
                "  return dp;" & vbLf

            ' Pie groups and groups without series get no XY transform function.
            If grp.ChartData.SeriesList.Count > 0 AndAlso _
               Not grp.ChartType = Chart2DTypeEnum.Pie Then
                theArea = chart.ChartArea
                axisX = theArea.AxisX
                axisY = theArea.AxisY

                matrix = GetTransformXY(axisX, axisY, grp)
                strPolyTransform = String.Format(CultureInfo.InvariantCulture, transStr, _
                                                 matrix.ScaleX, _
                                                 matrix.OffsetX, _
                                                 matrix.ScaleY, _
                                                 matrix.OffsetY)

                AddScriptFunction(grp.Name + "_CoordToDataCoord(x,y)", strPolyTransform)
            End If

            grp = chart.ChartGroups.Group1
            If grp.ChartData.SeriesList.Count > 0 AndAlso _
               Not grp.ChartType = Chart2DTypeEnum.Pie Then
                If theArea Is Nothing Then
                    theArea = chart.ChartArea
                End If
                If axisX Is Nothing Then
                    axisX = theArea.AxisX
                End If
                ' Group 1 maps against AxisY2 but reuses the X axis of group 0.
                axisY = theArea.AxisY2

                matrix = GetTransformXY(axisX, axisY, grp)
                strPolyTransform = String.Format(CultureInfo.InvariantCulture, transStr, _
                                                 matrix.ScaleX, _
                                                 matrix.OffsetX, _
                                                 matrix.ScaleY, _
                                                 matrix.OffsetY)

                AddScriptFunction(grp.Name + "_CoordToDataCoord(x, y)", strPolyTransform)
            End If
        End Sub

        Private Function getChartRect() As Rectangle
            Dim chart As C1Chart = CType(Me.OwnerChart.Chart, C1Chart)
            If Not chart Is Nothing Then
                Dim plot As PlotArea = chart.ChartArea.PlotArea
                ' A hidden or missing plot area returns Rectangle.Empty and produces no transform
                ' script.
                If Not plot Is Nothing AndAlso plot.Visible Then
                    ' Set our rectangle to match our calculated size and location
                    Dim rect As Rectangle = New Rectangle(plot.Location, plot.Size)
                    ' Set up for a poly transform referece frame
                    Me.ScriptText = Nothing
                    ' ScriptText was just cleared, so the transform functions below are built
                    ' fresh on every read of ChartRect instead of being appended again.
                    If isPolarOrRadarChart Then
                        Me.ShapeKind = LookupMode.PolyTransformRect
                        rect = chart.ChartArea.AxisX.GetAxisRect()
                        tfPolarsChartArea()
                    Else
                        Me.ShapeKind = LookupMode.TotalImage
                        tfXYChartArea()
                    End If
                    Return rect
                End If
            End If
            Return Rectangle.Empty
        End Function

        Private Function getAxisRect() As Rectangle
            Dim chart As C1Chart = CType(Me.OwnerChart.Chart, C1Chart)
            If Not chart Is Nothing Then
                Dim rect As Rectangle = Rectangle.Empty
                Select Case Me.ItemName
                    Case "AxisX"
                        If isPolarOrRadarChart Then
                            Me.ShapeKind = LookupMode.PolyTransformRect
                            Dim plot As PlotArea = chart.ChartArea.PlotArea
                            rect = New Rectangle(plot.Location, plot.Size)
                        Else
                            Me.ShapeKind = LookupMode.TotalImage
                            rect = chart.ChartArea.AxisX.GetAxisRect()
                        End If
                    Case "AxisY"
                        ' On polar and radar charts the Y axes have no map rectangle, so
                        ' Rectangle.Empty is returned.
                        If Not isPolarOrRadarChart Then
                            rect = chart.ChartArea.AxisY.GetAxisRect()
                        End If
                    Case "AxisY2"
                        If Not isPolarOrRadarChart Then
                            rect = chart.ChartArea.AxisY2.GetAxisRect()
                        End If
                End Select
                Return rect
            End If

            Return Rectangle.Empty
        End Function

        ''' <summary>
        ''' Item names other than the plot area and the three axes fall back to the base class
        ''' rectangle.
        ''' </summary>
        Protected Overrides ReadOnly Property ChartRect() As Rectangle
            Get
                Select Case Me.ItemName
                    Case "PlotArea"
                        Return getChartRect()
                    Case "AxisX", "AxisY", "AxisY2"
                        Return getAxisRect()
                    Case Else
                        Return MyBase.ChartRect
                End Select
            End Get
        End Property

        Private Function is3dView(ByVal chart As C1Chart) As Boolean
            Dim v3d As View3D = chart.ChartArea.PlotArea.View3D
            Dim useDepth As Boolean = Not v3d.Depth = 0
            Dim usesRotElev As Integer = If(v3d.Rotation = 0 AndAlso v3d.Elevation = 0, 0, 1)
            ' useDepth converts to -1 when True and usesRotElev is 0 or 1, so the And gives 1 or
            ' 0: True only when the view has depth and is also rotated or elevated.
            Return useDepth And usesRotElev
        End Function

        ''' <include file='help-en.xml' path='doc/members[@name="getDataHtmlAreas"]/*' />
        Protected Overrides Function getDataHtmlAreas() As String()
            ' Handles generating the data html areas for the chart
            Dim htmlAreas() As String = Nothing
            Dim htmlExtraAreas() As String = Nothing
            Dim idxGrps As Integer = 0
            Dim idxAreas As Integer = 0
            Dim chart As C1Chart = CType(Me.OwnerChart.Chart, C1Chart)
            If Not chart Is Nothing Then
                Dim numDataAreas As Integer = 0
                Dim idxDataAreas As Integer = 0
                Dim hasArea As Boolean = False

                ' Scan the chartgroups and count the required number of data html areas
                For idxGrps = 0 To chart.ChartGroups.Count - 1
                    numDataAreas += GetDataAreasPerChartGroup(chart.ChartGroups(idxGrps))
                    If IsAreaChart(chart.ChartGroups(idxGrps)) Then hasArea = True
                Next

                ' Reserve html areas for the 4 regions around the plot area
                ' for area charts
                If hasArea Then
                    htmlExtraAreas = GetChartAreaCoords()
                    numDataAreas += htmlExtraAreas.Length
                End If

                ' Every Create... call below writes into this fixed-size array at idxDataAreas, so
                ' the counts from GetDataAreasPerChartGroup and the extra areas must cover every
                ' slot they advance. A total of zero gives an empty array.
                ReDim htmlAreas(numDataAreas - 1)

                ' The four areas around the plot come first, so the data areas start after them.
                If hasArea Then
                    For idxAreas = 0 To htmlExtraAreas.Length - 1
                        htmlAreas(idxAreas) = htmlExtraAreas(idxAreas)
                        idxDataAreas += 1
                    Next idxAreas
                End If

                ' Process the html areas in reverse order to produce the correct visual stack order
                For idxGrps = chart.ChartGroups.Count - 1 To 0 Step -1
                    Dim grp As ChartGroup = chart.ChartGroups(idxGrps)
                    Select Case grp.ChartType
                        Case Chart2DTypeEnum.Radar
                            If grp.Radar.Filled Then
                                idxDataAreas = CreateRadarFillDataAreas(htmlAreas, idxDataAreas, grp)
                            Else
                                idxDataAreas = CreateCoordinatesBasedDataAreas(htmlAreas, idxDataAreas, grp)
                            End If
                        Case Chart2DTypeEnum.Pie
                            idxDataAreas = CreatePieDataAreas(htmlAreas, idxDataAreas, grp)
                            ' Pie and bar groups get the flat areas first and then one area per
                            ' cached 3D polygon; both were counted for these types.
                            idxDataAreas = Create3DTransformedDataAreas(htmlAreas, idxDataAreas, grp)
                        Case Chart2DTypeEnum.Area
                            idxDataAreas = CreateAreaDataAreas(htmlAreas, idxDataAreas, grp)
                        Case Chart2DTypeEnum.Bar
                            idxDataAreas = CreateCoordinatesBasedDataAreas(htmlAreas, idxDataAreas, grp)
                            idxDataAreas = Create3DTransformedDataAreas(htmlAreas, idxDataAreas, grp)
                        Case Chart2DTypeEnum.XYPlot
                            ' XY plots use the 3D polygons only when the group is 3D and the view
                            ' has depth plus rotation or elevation.
                            If grp.Use3D AndAlso is3dView(chart) Then
                                idxDataAreas = Create3DTransformedDataAreas(htmlAreas, idxDataAreas, grp)
                            Else
                                idxDataAreas = CreateCoordinatesBasedDataAreas(htmlAreas, idxDataAreas, grp)
                            End If
                        Case Else
                            idxDataAreas = CreateCoordinatesBasedDataAreas(htmlAreas, idxDataAreas, grp)
                    End Select
                Next idxGrps
            End If

            Return htmlAreas
        End Function

        ''' <include file='help-en.xml' path='doc/members[@name="getLegendItemHtmlAreas"]/*' />
        Protected Overrides Function getLegendItemHtmlAreas() As String()
            ' Handles generating the legend html areas for the chart
            Dim legendItems() As String = Nothing
            Dim chart As C1Chart = CType(Me.OwnerChart.Chart, C1Chart)
            If Not chart Is Nothing AndAlso chart.Legend.Visible Then
                Dim numVisSeriesItems As Integer = 0
                Dim legendCount As Integer = 0
                Dim grpIdx As Integer = 0
                Dim seriesIdx As Integer = 0
                Dim seriesList As ChartDataSeriesCollection = Nothing

                ' We need to count the # legend entries prior to allocating the html areas
                For grpIdx = 0 To chart.ChartGroups.Count - 1
                    seriesList = chart.ChartGroups(grpIdx).ChartData.SeriesList

                    For seriesIdx = 0 To seriesList.Count - 1
                        ' The legend counts every series not set to Exclude, a looser test than
                        ' isVisSeries, so the legend and data areas can differ in which series
                        ' they include.
                        If seriesList(seriesIdx).Display <> SeriesDisplayEnum.Exclude Then
                            numVisSeriesItems += 1
                        End If
                    Next seriesIdx
                Next grpIdx

                ' With no countable series this creates an empty array. A hidden legend or missing
                ' chart returns Nothing instead.
                ReDim legendItems(numVisSeriesItems - 1)
                For grpIdx = 0 To chart.ChartGroups.Count - 1
                    seriesList = chart.ChartGroups(grpIdx).ChartData.SeriesList
                    For seriesIdx = 0 To seriesList.Count - 1
                        If seriesList(seriesIdx).Display <> SeriesDisplayEnum.Exclude Then
                            legendItems(legendCount) = String.Empty
                            Me.TextResources("#TEXT") = seriesList(seriesIdx).Label
                            ' The series index is local to its chart group, so the same #ISERIES
                            ' value can repeat across groups.
                            Me.TextResources("#ISERIES") = seriesIdx
                            Me.ChartBounds = chart.Legend.RectFromSeries(grpIdx, seriesIdx)
                            Dim html As String = Me.getHtmlArea
                            If Not ChartHelpers.IsNothingOrEmpty(html) Then
                                legendItems(legendCount) = html
                            End If
                            ' The slot advances even when no html is produced, keeping one slot
                            ' per counted legend entry.
                            legendCount += 1
                        End If
                    Next seriesIdx
                Next grpIdx
            End If
            Return legendItems
        End Function

        ' Determines whether or not a series is visible
        Private Function isVisSeries(ByVal series As ChartDataSeries) As Boolean
            ' Only Show and ExcludeHoles count as visible; every other display mode gets no data
            ' areas.
            If series.Display = SeriesDisplayEnum.Show OrElse _
                series.Display = SeriesDisplayEnum.ExcludeHoles Then
                Return True
            End If
            Return False
        End Function

        ' Finds the number of data areas required for a given chart group based
        ' upon the chart type
        Private Function GetDataAreasPerChartGroup(ByVal grp As ChartGroup) As Integer
            Dim idxSer As Integer
            Dim numDataAreas As Integer
            Dim seriesList As ChartDataSeriesCollection = grp.ChartData.SeriesList

            ' For a 3D pie, bar or area graph, this method will find the total number of polygons
            ' that would be possible in the graph so that enough images maps can be created
            ' to represent every polygon on the graph.  The polygon count is then added to
            ' the total number of html areas required for the 3d graph.
            numDataAreas = 0
            If grp.ChartType = Chart2DTypeEnum.Bar OrElse _
               grp.ChartType = Chart2DTypeEnum.Pie OrElse _
               grp.ChartType = Chart2DTypeEnum.Area Then
                ' -1 sets every BindingFlags bit, so the lookup also finds a non-public instance
                ' property. If it is absent, no 3D polygons are counted.
                Dim pcField As Reflection.PropertyInfo = grp.GetType().GetProperty("_plotCache", CType(-1, Reflection.BindingFlags))
                If Not pcField Is Nothing Then
                    Dim plotCache As Object = pcField.GetValue(grp, Nothing)
                    If Not plotCache Is Nothing Then
                        Dim getCount3D As Reflection.MethodInfo = plotCache.GetType().GetMethod("get3DPolyCount")
                        If Not getCount3D Is Nothing Then
                            numDataAreas += CType(getCount3D.Invoke(plotCache, Nothing), Integer)
                        End If
                    End If
                End If
            End If

            Select Case grp.ChartType
                Case Chart2DTypeEnum.Radar
                    For idxSer = 0 To seriesList.Count - 1
                        If isVisSeries(seriesList(idxSer)) Then
                            ' A filled radar series is one polygon, so it needs one slot however
                            ' many points it has.
                            If grp.Radar.Filled Then
                                'returns :number of visible series in the group
                                numDataAreas += 1
                            Else
                                numDataAreas += seriesList(idxSer).Length
                            End If
                        End If
                    Next idxSer
                Case Chart2DTypeEnum.Area
                    For idxSer = 0 To seriesList.Count - 1
                        If isVisSeries(seriesList(idxSer)) Then
                            ' An area series of n points has n - 1 segments between neighbours; 5
                            ' points give 4 areas, and a series without points none.
                            numDataAreas += Math.Max(seriesList(idxSer).Length - 1, 0)
                        End If
                    Next idxSer
                Case Else
                    For idxSer = 0 To seriesList.Count - 1
                        If isVisSeries(seriesList(idxSer)) Then
                            numDataAreas += seriesList(idxSer).Length
                        End If
                    Next idxSer
            End Select

            Return numDataAreas
        End Function

        ' Creates a single html area definition for the supplied series index and point index
        Private Sub CreateSingleCoordinate(ByVal series As C1.Win.C1Chart.ChartDataSeries, ByVal idxPoint As Integer)
            ' #TEXT and #ISERIES are set by the caller; this sets only the per-point values.
            Me.TextResources("#IPOINT") = idxPoint
            Me.TextResources("#XVAL") = series.X(idxPoint)
            Me.TextResources("#YVAL") = series.Y(idxPoint)
            Me.TextResources("#Y1VAL") = series.Y1(idxPoint)
            Me.TextResources("#Y2VAL") = series.Y2(idxPoint)
            Me.TextResources("#Y3VAL") = series.Y3(idxPoint)
        End Sub

        Private Sub PrepareSingleCoordConversionProperty()
            ' Polygon areas covering a whole series or segment have no single point, so the
            ' per-point keys are blanked rather than left with the last point's values.
            Me.TextResources("#IPOINT") = String.Empty
            Me.TextResources("#XVAL") = String.Empty
            Me.TextResources("#YVAL") = String.Empty
            Me.TextResources("#Y1VAL") = String.Empty
            Me.TextResources("#Y2VAL") = String.Empty
            Me.TextResources("#Y3VAL") = String.Empty
        End Sub

        ' Creates html area definitions from the rectangle of each data point
        Private Function CreateCoordinatesBasedDataAreas(ByVal htmlAreas() As String, ByVal idxAreas As Integer, ByVal grp As C1.Win.C1Chart.ChartGroup) As Integer
            ' For the coordinates area, go "backwards" to reverse series order, 
            ' so the first series is visually at the top in the image
            Dim idxSer As Integer
            Dim seriesList As ChartDataSeriesCollection = grp.ChartData.SeriesList
            For idxSer = seriesList.Count - 1 To 0 Step -1
                If isVisSeries(seriesList(idxSer)) Then

                    Me.TextResources("#TEXT") = seriesList(idxSer).Label
                    Me.TextResources("#ISERIES") = idxSer

                    Dim idxVal As Integer
                    Dim maxValues As Integer = seriesList(idxSer).Length
                    For idxVal = 0 To maxValues - 1
                        htmlAreas(idxAreas) = String.Empty
                        Dim r As Rectangle = grp.DataIndexToRect(idxSer, idxVal)
                        If Not r.IsEmpty Then
                            Me.ChartBounds = r
                            Me.ShapeKind = LookupMode.TotalImage
                            CreateSingleCoordinate(seriesList(idxSer), idxVal)
                            Dim html As String = getHtmlArea()
                            If Not ChartHelpers.IsNothingOrEmpty(html) Then
                                htmlAreas(idxAreas) = html
                            End If
                        End If
                        ' The slot advances even for an empty rectangle, so this writes exactly
                        ' Length slots per visible series, matching the count.
                        idxAreas += 1
                    Next idxVal
                End If
            Next idxSer

            Return idxAreas
        End Function


        ' Creates 3d transformed data area html definitions
        Private Function Create3DTransformedDataAreas(ByVal htmlAreas() As String, ByVal idxAreas As Integer, ByVal grp As C1.Win.C1Chart.ChartGroup) As Integer
            ' -1 means polygons of every series are emitted.
            Return Create3DTransformedDataAreas(htmlAreas, idxAreas, grp, -1)
        End Function

        ' Creates 3d transformed data area html definitions
        Private Function Create3DTransformedDataAreas(ByVal htmlAreas() As String, ByVal idxAreas As Integer, ByVal grp As C1.Win.C1Chart.ChartGroup, ByVal onlySeriesIdx As Integer) As Integer
            Dim idxPoly As Integer
            Dim seriesList As ChartDataSeriesCollection = grp.ChartData.SeriesList

            ' For chart  groups that support 3-d views, find the polygon extent of the
            ' data that has been cached.  Then find the polygon area for the chart group and
            ' find the polygon edges using methods found in the private .net assembly via reflection
            ' Using this data, create html areas for each polygon on the chart
            Dim pcField As Reflection.PropertyInfo = grp.GetType().GetProperty("_plotCache", CType(-1, Reflection.BindingFlags))
            If pcField Is Nothing Then Return idxAreas

            Dim plotCache As Object = pcField.GetValue(grp, Nothing)
            If plotCache Is Nothing Then Return idxAreas

            Dim getCount3D As Reflection.MethodInfo = plotCache.GetType().GetMethod("get3DPolyCount")
            Dim get3DIndex As Reflection.MethodInfo = plotCache.GetType().GetMethod("get3DPolyDataIndex")
            Dim get3DVals As Reflection.MethodInfo = plotCache.GetType().GetMethod("get3DPoly")
            If getCount3D Is Nothing OrElse get3DIndex Is Nothing OrElse get3DVals Is Nothing Then Return idxAreas

            Dim polyCount As Integer = CType(getCount3D.Invoke(plotCache, Nothing), Integer)

            For idxPoly = 0 To polyCount - 1
                ' Find the polygon in the chart the _plotCache identifies as polygon idxPoly.
                ' Also find the associated array data index of the bar associated with that polygon 
                Dim dataPar As Point = CType(get3DIndex.Invoke(plotCache, New Object(0) {idxPoly}), Point)
                ' Each polygon call takes its index as a one-element argument array. The point's X
                ' is the series index and its Y the point index.
                Dim planeCorners() As PointF = CType(get3DVals.Invoke(plotCache, New Object(0) {idxPoly}), PointF())
                ' A polygon without corners uses no slot.
                If planeCorners IsNot Nothing Then
                    Dim idxSeriesList As Integer = dataPar.X
                    Dim idxPointList As Integer = dataPar.Y

                    ' This draws the next polygon as determined by the _plotCache vector.
                    If onlySeriesIdx = -1 OrElse idxSeriesList = onlySeriesIdx Then
                        ' Set up the html area parameters
                        Me.TextResources("#TEXT") = seriesList(idxSeriesList).Label
                        Me.TextResources("#ISERIES") = idxSeriesList

                        ' A point index of -1 skips the per-point values, so whatever was set last
                        ' for #IPOINT, #XVAL and the Y values stays in place.
                        If idxPointList <> -1 Then
                            CreateSingleCoordinate(seriesList(idxSeriesList), idxPointList)
                        End If

                        Me.ShapeKind = LookupMode.PolyCoordOffset
                        ' The corners are flattened to x1,y1,x2,y2,..., so 4 corners give 8
                        ' integers.
                        Dim points(planeCorners.Length * 2 - 1) As Integer
                        For idxPoint As Integer = 0 To planeCorners.Length - 1
                            points(idxPoint * 2) = ChartHelpers.RoundToInt(planeCorners(idxPoint).X)
                            points(idxPoint * 2 + 1) = ChartHelpers.RoundToInt(planeCorners(idxPoint).Y)
                        Next idxPoint

                        Me.CustomCoords = points
                        Dim html As String = getHtmlArea()

                        If Not ChartHelpers.IsNothingOrEmpty(html) Then
                            htmlAreas(idxAreas) = html
                        End If
                        ' Only polygons that pass the series filter take a slot, so a per-series
                        ' call advances by that series' polygons only.
                        idxAreas += 1
                    End If
                End If
            Next idxPoly

            Return idxAreas

        End Function

        ' Returns true if the chart group is an area chart
        Private Function IsAreaChart(ByVal grp As C1.Win.C1Chart.ChartGroup) As Boolean
            Return grp.ChartType = Chart2DTypeEnum.Area
        End Function

        ' For Area charts, this method will create html area definitions for the four
        ' image regions around the plot area
        Private Function GetChartAreaCoords() As String()
            Dim plot As PlotArea
            Dim mapAreas As MapAreaCollection = CType(Me.OwnerChart.MapAreas, MapAreaCollection)
            Dim chartAreaMap As MapArea
            Dim chart As C1Chart = CType(Me.OwnerChart.Chart, C1Chart)

            plot = chart.ChartArea.PlotArea

            ' The areas around the plot use the attributes of the map area named "ChartArea".
            ' CustomFlag is set only while they are produced.
            chartAreaMap = mapAreas.GetByName("ChartArea")
            chartAreaMap.CustomFlag = True

            Dim htmlAreas(3) As String
            Dim imgAttributes(3) As Integer

            chartAreaMap.CustomCoords = imgAttributes

            ' Top band. With a 500x300 image and a 400x200 plot at (60,40), this is 0,0,500,40.
            imgAttributes(0) = 0
            imgAttributes(1) = 0
            imgAttributes(2) = CInt(Me.OwnerChart.Width.Value)
            imgAttributes(3) = plot.Location.Y
            htmlAreas(0) = chartAreaMap.getHtmlArea() ' get html area: x1,y1,x2,y2

            ' Left band: 0,0,60,300 in the same example.
            imgAttributes(0) = 0
            imgAttributes(1) = 0
            imgAttributes(2) = plot.Location.X
            imgAttributes(3) = CInt(Me.OwnerChart.Height.Value)
            htmlAreas(1) = chartAreaMap.getHtmlArea() ' get html area: x1,y1,x2,y2

            ' Right band: 460,0,500,300 in the same example.
            imgAttributes(0) = plot.Location.X + plot.Size.Width
            imgAttributes(1) = 0
            imgAttributes(2) = CInt(Me.OwnerChart.Width.Value)
            imgAttributes(3) = CInt(Me.OwnerChart.Height.Value)
            htmlAreas(2) = chartAreaMap.getHtmlArea() ' get html area: x1,y1,x2,y2

            imgAttributes(0) = 0
            ' Bottom band: 0,240,500,300 in the same example. The bands overlap at the corners.
            imgAttributes(1) = plot.Location.Y + plot.Size.Height
            imgAttributes(2) = CInt(Me.OwnerChart.Width.Value)
            imgAttributes(3) = CInt(Me.OwnerChart.Height.Value)
            htmlAreas(3) = chartAreaMap.getHtmlArea() ' get html area: x1,y1,x2,y2

            chartAreaMap.CustomFlag = False

            Return htmlAreas
        End Function

        'Creates html areas for radar chart fill areas
        Private Function CreateRadarFillDataAreas(ByVal htmlAreas() As String, _
                                                 ByVal idxAreas As Integer, _
                                                 ByVal grp As ChartGroup) As Integer

            ' Each visible series gets one polygon html area made of all its points
            Dim idxSer As Integer
            Dim pointCount As Integer
            Dim seriesList As ChartDataSeriesCollection = grp.ChartData.SeriesList

            PrepareSingleCoordConversionProperty()

            For idxSer = 0 To seriesList.Count - 1
                If isVisSeries(seriesList(idxSer)) Then ' then make fill area
                    Me.TextResources("#TEXT") = seriesList(idxSer).Label
                    Me.TextResources("#ISERIES") = idxSer
                    Dim imgAttributes() As Integer = Nothing  ' the x,y array map pairs
                    htmlAreas(idxAreas) = String.Empty ' initialize as an area not marked

                    ' Any failure leaves this slot String.Empty but still advances idxAreas, so
                    ' later areas keep their counted positions.
                    Try
                        ' For Radar Charts, we find and create an htmlarea for the Radar Chart
                        Dim PointValues() As DataPoint = getPointValues(grp, idxSer)
                        pointCount = PointValues.Length

                        ' Alternating x,y pairs: 5 points give 10 integers. A series whose points
                        ' are all holes gives an empty array.
                        ReDim imgAttributes(pointCount * 2 - 1)
                        Dim idxVal As Integer
                        For idxVal = 0 To pointCount - 1
                            grp.DataCoordToCoord( _
                                PointValues(idxVal).DataX, _
                                PointValues(idxVal).DataY, _
                                imgAttributes(idxVal * 2), _
                                imgAttributes(idxVal * 2 + 1))
                        Next idxVal
                        Me.ShapeKind = LookupMode.PolyCoordOffset

                        Me.CustomCoords = imgAttributes
                        Dim html As String = getHtmlArea()
                        If Not ChartHelpers.IsNothingOrEmpty(html) Then
                            htmlAreas(idxAreas) = html
                        End If
                    Catch ex As Exception
                    End Try
                    idxAreas += 1
                End If
            Next idxSer
            Return idxAreas
        End Function


        'Retrieve the info for Point values according to seriess
        Private Function getPointValues(ByVal group As ChartGroup, ByVal series As Integer) As DataPoint()

            Dim chartDataSeries As ChartDataSeries
            chartDataSeries = group.ChartData(series)
            Dim xVals() As Double = CType(chartDataSeries.X.CopyDataOut(GetType(Double)), Double())
            Dim yVals() As Double = CType(chartDataSeries.Y.CopyDataOut(GetType(Double)), Double())
            Dim yHelp() As Double = Nothing
            Dim points() As DataPoint = Nothing
            Dim ii As Integer = 0
            Dim isVisFilledSer As Boolean = chartDataSeries.Display = SeriesDisplayEnum.ExcludeHoles
            Dim numGood As Integer ' is loop size for points
            ' For stacked groups each point's Y becomes the running total of series 0 through this
            ' one. If series 0 has Y(2) = 3 and series 1 has Y(2) = 4, series 1 point 2 gets 7.
            ' Series shorter than the index add nothing.
            If group.Stacked Then
                'Create a yHelp array which simulates sum of point till current series
                yHelp = CType(Array.CreateInstance(GetType(Double), yVals.Length), Double())
                For ii = 0 To yVals.Length - 1
                    yHelp(ii) = 0.0
                    For s As Integer = 0 To series
                        If ii < group.ChartData(s).Length Then
                            yHelp(ii) += CDbl(group.ChartData(s).Y(ii))
                        End If
                    Next s
                Next ii
            End If

            ' When holes are excluded, copy only the points that are not holes
            ' Otherwise copy all the points in series
            If isVisFilledSer Then
                ' Two passes: count the points that are not holes, then fill an array of exactly
                ' that size. The result can be shorter than the series.
                numGood = 0
                For ii = 0 To xVals.Length - 1
                    ' The hole test uses the series' own Y values, not the stacked totals.
                    If Not (chartDataSeries.IsHole(xVals(ii)) OrElse chartDataSeries.IsHole(yVals(ii))) Then numGood += 1
                Next ii
                ReDim points(numGood - 1)

                numGood = 0
                For ii = 0 To xVals.Length - 1
                    If Not (chartDataSeries.IsHole(xVals(ii)) OrElse chartDataSeries.IsHole(yVals(ii))) Then
                        points(numGood) = New DataPoint(xVals(ii), yVals(ii))
                        ' Points is an array of structures, so this changes the stored element in
                        ' place.
                        If group.Stacked Then points(numGood).DataY = yHelp(ii)
                        numGood += 1
                    End If
                Next ii
            Else
                ReDim points(xVals.Length - 1)
                For ii = 0 To xVals.Length - 1
                    points(ii) = New DataPoint(xVals(ii), yVals(ii))
                Next ii
                If group.Stacked Then
                    For ii = 0 To xVals.Length - 1
                        points(ii).DataY = yHelp(ii)
                    Next ii
                End If
            End If
            Return points
        End Function


        ' For Area charts, this method will create html area definitions for each visible segment
        Private Function CreateAreaDataAreas(ByVal htmlAreas() As String, ByVal idxAreas As Integer, ByVal grp As C1.Win.C1Chart.ChartGroup) As Integer
            ' The x/y data ranges are used to stamp out html entries
            Dim idxSer As Integer
            Dim seriesList As ChartDataSeriesCollection = grp.ChartData.SeriesList

            ' Set up default attributes for the html map areas created for a data areas
            PrepareSingleCoordConversionProperty()

            For idxSer = 0 To seriesList.Count - 1
                ' Build up the html area definitions per chart series in reverse order
                Dim grpSer As Integer = idxSer
                ' Unstacked series are emitted last-to-first; stacked series keep their order.
                If Not grp.Stacked Then
                    grpSer = seriesList.Count - 1 - idxSer
                End If

                If isVisSeries(seriesList(grpSer)) Then
                    ' Some default html area attributes for the current series
                    Dim offX As Integer = 0
                    Dim offY As Integer = 0
                    Dim firstArea As Boolean = False
                    Dim firstOne As Boolean = True

                    ' Query whether any 3d shift is needed for a given grpSer
                    idxAreas = Create3DTransformedDataAreas(htmlAreas, idxAreas, grp, grpSer)
                    Me.TextResources("#TEXT") = seriesList(grpSer).Label
                    Me.TextResources("#ISERIES") = grpSer
                    ' Get the 4-point coordinates for the html area descriptor polygon
                    Dim pv() As DataPoint = getPointValues(grp, grpSer)
                    Dim numBars As Integer = pv.Length
                    ' Every segment is a quad of 4 points, so one 8-integer buffer is refilled for
                    ' each segment.
                    Dim imgAttributes(7) As Integer ' Always allocate the max size for the polygon html area
                    Dim idxBar As Integer
                    ' n points give n - 1 segments. A slot is used per segment even when it is
                    ' skipped for a hole or an exception.
                    For idxBar = 0 To numBars - 2
                        htmlAreas(idxAreas) = String.Empty ' initialize idxArea as unmarked
                        ' Find the datacoords for the four points to be converted
                        ' The points are strating from the lower left corner, 
                        ' going clockwise through the upper left
                        Try
                            Dim x1 As Double = pv(idxBar).DataX
                            Dim y1 As Double = pv(idxBar).DataY
                            Dim x2 As Double = pv(idxBar + 1).DataX
                            Dim y2 As Double = pv(idxBar + 1).DataY

                            If Not seriesList(grpSer).IsHole(x1) AndAlso _
                               Not seriesList(grpSer).IsHole(y1) AndAlso _
                               Not seriesList(grpSer).IsHole(x2) AndAlso _
                               Not seriesList(grpSer).IsHole(y2) Then

                                grp.DataCoordToCoord(x1, y1, imgAttributes(0), imgAttributes(1))
                                grp.DataCoordToCoord(x2, y2, imgAttributes(2), imgAttributes(3))
                                ' The quad's lower edge goes down to data Y = 0: corners run
                                ' (x1,y1), (x2,y2), (x2,0), (x1,0).
                                grp.DataCoordToCoord(x2, 0, imgAttributes(4), imgAttributes(5))
                                grp.DataCoordToCoord(x1, 0, imgAttributes(6), imgAttributes(7))

                                ' Find the offsets to factor into the computed coordinates
                                If firstOne AndAlso grp.DataIndexToCoord(grpSer, idxBar, offX, offY) Then
                                    ' The first segment whose point DataIndexToCoord can place
                                    ' sets a fixed shift for the whole series. If that call
                                    ' returns (105,80) while the computed corner is (100,84),
                                    ' every corner of every later segment moves by (5,-4).
                                    If Not (offX = imgAttributes(0) AndAlso offY = imgAttributes(1)) Then
                                        offX = offX - imgAttributes(0)
                                        offY = offY - imgAttributes(1)
                                        firstArea = True
                                    End If
                                    firstOne = False
                                End If
                                Me.ShapeKind = LookupMode.PolyCoordOffset
                                ' Without a shift the corners are used as computed.
                                If firstArea Then ' correct the fix for any 3d space offset for every point
                                    Dim kk As Integer
                                    For kk = 0 To 3
                                        imgAttributes(kk * 2) = imgAttributes(kk * 2) + offX
                                        imgAttributes(kk * 2 + 1) = imgAttributes(kk * 2 + 1) + offY
                                    Next kk
                                End If

                                ' set array coords
                                Me.CustomCoords = imgAttributes
                                Dim html As String = getHtmlArea()
                                If Not ChartHelpers.IsNothingOrEmpty(html) Then
                                    ' The area is enabled since the user has set an href or some property
                                    ' besides the rectangle transform state that needs to be output 
                                    ' to any browser generated image map
                                    htmlAreas(idxAreas) = html
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                        idxAreas += 1
                    Next idxBar
                End If
            Next idxSer
            Return idxAreas

        End Function

        ' For Pie charts, this method will create html area definitions for each visible pie wedge
        Private Function CreatePieDataAreas(ByVal htmlAreas() As String, ByVal idxAreas As Integer, ByVal grp As C1.Win.C1Chart.ChartGroup) As Integer
            ' For pie charts, the x/y vals are don't matter ... need to convert the
            ' pie slice wedge's thickness and radius to local coords, take data point       
            Dim seriesIdx As Integer
            Dim seriesList As ChartDataSeriesCollection = grp.ChartData.SeriesList
            Dim chart As C1Chart = CType(Me.OwnerChart.Chart, C1Chart)
            Dim v3d As View3D = chart.ChartArea.PlotArea.View3D

            ' Revresed the order of the drawing of the html pie areas so the pie series are
            ' stacked the same way the pie slices are drawn
            For seriesIdx = seriesList.Count - 1 To 0 Step -1
                If isVisSeries(seriesList(seriesIdx)) Then
                    Me.TextResources("#TEXT") = seriesList(seriesIdx).Label
                    Me.TextResources("#ISERIES") = seriesIdx

                    Dim idxVal As Integer
                    Dim maxValues As Integer = seriesList(seriesIdx).Length
                    For idxVal = 0 To maxValues - 1
                        htmlAreas(idxAreas) = String.Empty
                        ' A wedge with an empty rectangle, or whose point DataIndexToCoord cannot
                        ' place, keeps an empty slot.
                        Dim r As Rectangle = grp.DataIndexToRect(seriesIdx, idxVal)
                        Dim cx As Integer = -1
                        Dim cy As Integer = -1

                        If Not r.IsEmpty AndAlso grp.DataIndexToCoord(seriesIdx, idxVal, cx, cy) Then
                            CreateSingleCoordinate(seriesList(seriesIdx), idxVal)
                            ' rx is the pixel distance from the rectangle's location to the point
                            ' DataIndexToCoord returns; with r at (100,50) and that point at
                            ' (180,110) this is 100.
                            Dim rx As Integer = ChartHelpers.RoundAbs(Math.Sqrt((r.X - cx) * (r.X - cx) + (r.Y - cy) * (r.Y - cy)))
                            Dim ry As Integer = rx

                            ' Factor in the elevation if the chart has a 3d depth and an elevation
                            If v3d.Depth <> 0 AndAlso v3d.Elevation <> 0 Then
                                ' Elevation flattens the pie vertically by sin(elevation). At 30
                                ' degrees factor = 2, and with offsets -80,-60 magy = sqrt(6400 +
                                ' 4*3600) ≈ 144.2, giving rx ≈ 144 and ry ≈ 72.
                                Dim factor As Double = Math.Abs(1 / Math.Sin(v3d.Elevation * ChartHelpers.DegToRad))
                                Dim xlen As Double = r.X - cx
                                Dim ylen As Double = r.Y - cy
                                Dim magy As Double = Math.Sqrt(xlen * xlen + factor * factor * ylen * ylen)
                                ry = ChartHelpers.RoundAbs(magy / factor)
                                rx = ChartHelpers.RoundAbs(magy)
                            End If

                            ' The points from DivideEllipse are flattened into x,y pairs for the
                            ' polygon.
                            Dim vec() As Point = ChartHelpers.DivideEllipse(r.Location, r.Width, r.Height, rx, ry)
                            Dim points(vec.Length * 2 - 1) As Integer
                            For idx As Integer = 0 To vec.Length - 1
                                points(idx * 2) = vec(idx).X
                                points(idx * 2 + 1) = vec(idx).Y
                            Next idx


                            Me.ShapeKind = LookupMode.PolyCoordOffset
                            Me.CustomCoords = points
                            Dim html As String = getHtmlArea()


                            If Not ChartHelpers.IsNothingOrEmpty(html) Then
                                htmlAreas(idxAreas) = html
                            End If
                        End If
                        ' One slot per point of each visible series, used or not, matching the
                        ' count.
                        idxAreas += 1
                    Next idxVal
                End If
            Next seriesIdx

            Return idxAreas
        End Function

        ''' <summary>
        ''' Value type: copies are independent, so array elements must be changed in place.
        ''' </summary>
        Private Structure DataPoint
            Public DataX As Double
            Public DataY As Double

            Public Sub New(ByVal xd As Double, ByVal yd As Double)
                DataX = xd
                DataY = yd
            End Sub
        End Structure

        ''' <summary>
        ''' Pixel-to-data transform for one axis pair: data = pixel * Scale + Offset.
        ''' </summary>
        Private Structure PlotTransform
            Public ScaleX As Double
            Public ScaleY As Double
            Public OffsetY As Double
            Public OffsetX As Double

            ''' <summary>
            ''' The argument order is ScaleX, ScaleY, OffsetX, OffsetY, which differs from the order
            ''' the fields are declared in.
            ''' </summary>
            Public Sub New(ByVal xd As Double, ByVal yd As Double, ByVal wd As Double, ByVal hd As Double)
                ScaleX = xd
                ScaleY = yd
                OffsetX = wd
                OffsetY = hd
            End Sub

            Public Shared ReadOnly Property Empty() As PlotTransform
                Get
                    ' The all-zero transform used when no valid transform can be found.
                    Return New PlotTransform(0.0, 0.0, 0.0, 0.0)
                End Get
            End Property
        End Structure

    End Class


End Namespace
