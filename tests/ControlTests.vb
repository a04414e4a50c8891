Imports System.Drawing.Imaging
Imports System.IO

' The control itself, without a page: image format and quality, the watermark, the Paint event,
' view state and chart state, and the area collection editor.
Public Class ControlTests

    ''' <summary>
    ''' Exposes the protected SaveViewState and LoadViewState so a test can take the control's view
    ''' state out and feed it into a second instance.
    ''' </summary>
    Private Class StateChart
        Inherits MiviTo
        Public Function SaveState() As Object
            Return SaveViewState()
        End Function
        Public Sub LoadState(ByVal state As Object)
            LoadViewState(state)
        End Sub
    End Class

    ''' <summary>
    ''' Exposes the protected CanRemoveInstance of the area collection editor; the constructor hands
    ''' the base the MapAreaCollection type it edits.
    ''' </summary>
    Private Class EditorProbe
        Inherits C1.Web.MiviToBase.MapAreaCollectionEditor
        Public Sub New()
            MyBase.New(GetType(MapAreaCollection))
        End Sub
        Public Function CanRemove(ByVal area As Object) As Boolean
            Return CanRemoveInstance(area)
        End Function
    End Class

    ''' <summary>
    ''' Saves through a temporary file and reads it back, so each test sees exactly the bytes the
    ''' control wrote; the file is deleted before returning.
    ''' </summary>
    Private Shared Function SaveImage(ByVal chart As MiviTo) As Byte()
        Dim file As String = Path.GetTempFileName()
        chart.SaveImageToFile(file)
        Dim bytes As Byte() = System.IO.File.ReadAllBytes(file)
        System.IO.File.Delete(file)
        Return bytes
    End Function

    <Fact>
    Public Sub ImageFormatAndQualityKeepToGifJpegPngAndZeroToHundred()
        Dim chart As MiviTo = MapAreaTests.NewChart(Chart2DTypeEnum.Bar, New Double() {1, 2, 3})
        ' Bmp is not among the accepted formats and 101 is past the top of the quality range, so
        ' neither is taken; the asserts expect Png and 85 instead.
        chart.ImageFormat = ImageFormat.Bmp
        chart.ImageQuality = 101
        Assert.Equal(ImageFormat.Png, chart.ImageFormat)
        Assert.Equal(85, chart.ImageQuality)
        ' 0x89 is the first byte of the PNG signature.
        Assert.Equal(&H89, SaveImage(chart)(0))

        chart.ImageFormat = ImageFormat.Gif
        ' GIF files begin with the ASCII text GIF8.
        Assert.Equal("GIF8", Text.Encoding.ASCII.GetString(SaveImage(chart), 0, 4))

        chart.ImageFormat = ImageFormat.Jpeg
        chart.ImageQuality = 0
        Dim low As Byte() = SaveImage(chart)
        chart.ImageQuality = 100
        Dim high As Byte() = SaveImage(chart)
        ' FF D8 is the JPEG start-of-image marker.
        Assert.Equal(New Byte() {&HFF, &HD8}, low.Take(2).ToArray())
        ' Quality 0 must give under half the bytes of quality 100; the message shows both lengths
        ' if it fails.
        Assert.True(low.Length < high.Length / 2, low.Length & " vs " & high.Length)
    End Sub

    <Fact>
    Public Sub EveryImageCarriesTheEvaluationWatermarkAtItsCentre()
        Dim chart As MiviTo = MapAreaTests.NewChart(Chart2DTypeEnum.Bar, New Double() {1, 2, 3})
        chart.BackColor = Color.Black
        ' The plain image comes straight from the inner chart at 400 by 300, and the marked image
        ' is what the control saves; the loops below compare them pixel by pixel over that size.
        Dim plain As Bitmap = CType(CType(chart.Chart, C1Chart).GetImage(ImageFormat.Png, New Size(400, 300)), Bitmap)
        Dim marked As New Bitmap(New MemoryStream(SaveImage(chart)))

        Dim changed As Integer = 0
        For x As Integer = 0 To 399
            For y As Integer = 0 To 299
                If plain.GetPixel(x, y).ToArgb() <> marked.GetPixel(x, y).ToArgb() Then
                    changed += 1
                    ' Every differing pixel must fall within 120 pixels of the centre column 200,
                    ' so x is in 80..320; y must be within 40 of row 150, so y is in 110..190.
                    Assert.InRange(x, 200 - 120, 200 + 120)
                    Assert.InRange(y, 150 - 40, 150 + 40)
                End If
            Next
        Next
        ' Over 1000 changed pixels shows the mark is really drawn and not just a few stray pixels.
        Assert.True(changed > 1000, changed.ToString())
    End Sub

    <Fact>
    Public Sub PaintFiresOncePerImageWithItsGraphics()
        Dim chart As MiviTo = MapAreaTests.NewChart(Chart2DTypeEnum.XYPlot)
        Dim painted As Integer = 0
        ' The handler counts calls and fills a red 10 by 10 square at the origin.
        AddHandler chart.Paint, Sub(sender As Object, e As System.Windows.Forms.PaintEventArgs)
                                    painted += 1
                                    e.Graphics.FillRectangle(Brushes.Red, 0, 0, 10, 10)
                                End Sub
        Dim image As New Bitmap(New MemoryStream(SaveImage(chart)))
        Assert.Equal(1, painted)
        ' Pixel (5, 5) lies inside that square, which proves the handler's Graphics drew into the
        ' saved image.
        Assert.Equal(Color.Red.ToArgb(), image.GetPixel(5, 5).ToArgb())
        ' The handler is wired only while the control draws.
        CType(chart.Chart, C1Chart).GetImage(ImageFormat.Png, New Size(40, 30))
        ' Drawing the inner chart directly must not raise Paint a second time.
        Assert.Equal(1, painted)
    End Sub

    <Fact>
    Public Sub ViewStateKeepsTheChartTheSettingsAndTheAreas()
        Dim before As New StateChart()
        before.Header.Visible = True
        before.Header.Text = "kept"
        before.ChartGroups.Group0.ChartData.SeriesList.AddNewSeries().Y.CopyDataIn(New Double() {4, 5})
        before.ImageRenderMethod = ImageRenderMethodEnum.File
        before.ImageTransferMethod = ImageTransferMethodEnum.Cache
        before.ImageIdGeneration = ImageIdGenerationEnum.Application
        before.ImageFormat = ImageFormat.Gif
        before.ImageQuality = 40
        before.ImageUri = "images/"
        before.SlidingExpiration = TimeSpan.FromMinutes(3)
        CType(before.MapAreas, MapAreaCollection).GetByName("Legend").HRef = "legend.aspx"
        Dim formatter As New System.Web.UI.ObjectStateFormatter()
        ' Passing the state through ObjectStateFormatter and back checks that it survives real
        ' serialization, not just being handed on as the same object.
        Dim state As Object = formatter.Deserialize(formatter.Serialize(before.SaveState()))

        Dim after As New StateChart()
        after.LoadState(state)

        ' Comparing the saved chart strings covers the header and the added series in one check.
        Assert.Equal(before.SaveChartToString(), after.SaveChartToString())
        Assert.Equal("kept", after.Header.Text)
        Assert.Equal(ImageRenderMethodEnum.File, after.ImageRenderMethod)
        Assert.Equal(ImageTransferMethodEnum.Cache, after.ImageTransferMethod)
        Assert.Equal(ImageIdGenerationEnum.Application, after.ImageIdGeneration)
        Assert.Equal(ImageFormat.Gif, after.ImageFormat)
        Assert.Equal(40, after.ImageQuality)
        Assert.Equal("images/", after.ImageUri)
        Assert.Equal(TimeSpan.FromMinutes(3), after.SlidingExpiration)
        Assert.Equal("legend.aspx", CType(after.MapAreas, MapAreaCollection).GetByName("Legend").HRef)
    End Sub

    <Fact>
    Public Sub ChartStateRoundTripsThroughFilesAndAnEmptyStringKeepsIt()
        Dim source As MiviTo = MapAreaTests.NewChart(Chart2DTypeEnum.Pie, New Double() {1, 2}, New Double() {3})
        source.Footer.Text = "saved"
        Dim file As String = Path.GetTempFileName()
        source.SaveChartToFile(file)

        Dim target As New MiviTo()
        target.LoadChartFromFile(file)
        System.IO.File.Delete(file)
        Assert.Equal(source.SaveChartToString(), target.SaveChartToString())
        Assert.Equal(Chart2DTypeEnum.Pie, target.ChartGroups.Group0.ChartType)

        ' An empty string is ignored, so the chart loaded from the file stays as it was.
        target.LoadChartFromString(String.Empty)
        Assert.Equal(source.SaveChartToString(), target.SaveChartToString())
        ' Loading the string of a fresh control replaces the chart and leaves no series.
        target.LoadChartFromString(New MiviTo().SaveChartToString())
        Assert.Equal(0, target.ChartGroups.Group0.ChartData.SeriesList.Count)
    End Sub

    <Fact>
    Public Sub AreaEditorRemovesOnlyCustomAreasAndPutsBuiltInOnesBack()
        Dim chart As New MiviTo()
        Dim areas As MapAreaCollection = CType(chart.MapAreas, MapAreaCollection)
        Dim custom As New MapArea()
        areas.Add(custom)
        Dim editor As New EditorProbe()
        Assert.True(editor.CanRemove(custom))
        ' A built-in area such as Header cannot be removed by the editor.
        Assert.False(editor.CanRemove(areas.GetByName("Header")))

        Dim legend As MapArea = areas.GetByName("Legend")
        ' Removes the area at index 0 and the Legend, then appends Legend at the end, so the
        ' collection is both missing an area and out of order before the editor runs.
        areas.RemoveAt(0)
        CType(areas, System.Collections.IList).Remove(legend)
        areas.Add(legend)
        editor.EditValue(Nothing, Nothing, areas)

        ' After EditValue the built-in areas are back in their fixed order, and the custom area,
        ' whose name is empty, comes last.
        Assert.Equal(New String() {"ChartArea", "ChartData", "ChartLabel", "Header", "Footer", "Legend", "LegendItem", "PlotArea", "AxisX", "AxisY", "AxisY2", ""},
                     areas.Cast(Of MapArea)().Select(Function(a) a.Name).ToArray())
        ' The existing Legend object is kept in place and not replaced by a new one.
        Assert.Same(legend, areas.GetByName("Legend"))
        ' The ChartArea that was put back is a built-in area, not a custom one.
        Assert.False(areas.GetByName("ChartArea").IsCustom)
    End Sub
End Class
