Imports System.ComponentModel
Imports System.Drawing
Imports System.Web.UI
Imports C1.Win.C1Chart
Imports C1.Web.MiviToBase

Namespace C1.Web.MiviTo

    ''' <summary>
    ''' The web chart: draws its chart engine's chart and serves it as an image with a map.
    ''' </summary>
    <ToolboxData("<{0}:MiviTo runat=server></{0}:MiviTo>"), _
    ParseChildren(True), PersistChildren(False), _
    Designer(GetType(ChartDesigner))> _
    Public Class MiviTo
        Inherits baseWebChart

        Public Sub New()
            MyBase.New()
            ' getResponsePage is overridable and is called here from the constructor, so an
            ' override in a subclass runs before that subclass's own constructor has set its
            ' fields.
            _chartHandlerId = getResponsePage()
            _mapAreas.EnsureAreaOrder()
        End Sub

        ''' <summary>
        ''' These three factories supply the engine, map areas and serializer. InnerChart and the
        ''' Serializer property cast the stored objects back to C1Chart and this namespace's
        ''' Serializer, so these must keep returning those types.
        ''' </summary>
        Protected Overrides Function createChart() As C1.Win.C1ChartBase.baseChart
            Return New C1Chart()
        End Function

        Protected Overrides Function createAreas() As baseMapAreaCollection
            Return New MapAreaCollection()
        End Function

        Protected Overrides Function createSerializer() As baseSerializer
            Return New Serializer()
        End Function

        Private ReadOnly Property InnerChart() As C1Chart
            Get
                ' Every member that forwards to the engine goes through this cast; a Chart that is
                ' not a C1Chart makes it throw InvalidCastException.
                Return CType(Chart, C1Chart)
            End Get
        End Property

        Public Overrides Function SaveChartToString() As String
            ' The chart state is whatever text the inner C1Chart writes; LoadChartFromString below
            ' reads the same text back.
            Return InnerChart.SaveChartToString()
        End Function

        Public Overrides Sub LoadChartFromString(ByVal s As String)
            ' An empty string, as at Init when the markup holds no chart, keeps the chart as it is.
            If Not ChartHelpers.IsNothingOrEmpty(s) Then
                InnerChart.LoadChartFromString(s)
            End If
        End Sub

        ''' <summary>
        ''' ChartDesigner's saveToFile and loadFromFile call these two, so the design-time file
        ''' verbs and page code share one format.
        ''' </summary>
        Public Overrides Sub SaveChartToFile(ByVal Filename As String)
            InnerChart.SaveChartToFile(Filename)
        End Sub

        Public Overrides Sub LoadChartFromFile(ByVal Filename As String)
            InnerChart.LoadChartFromFile(Filename)
        End Sub

        Protected Overrides Function GetImage(ByVal imgfmt As System.Drawing.Imaging.ImageFormat, ByVal sz As Size) As System.Drawing.Image
            ' The requested format and size are passed straight to the inner chart, which draws
            ' the image.
            Return InnerChart.GetImage(imgfmt, sz)
        End Function

        Protected Overrides Function GetImageBytes(ByVal imgfmt As System.Drawing.Imaging.ImageFormat, ByVal sz As Size) As Byte()
            Dim bytes As Byte() = Nothing
            ' The drawn image is disposed as soon as it has been encoded, so the returned bytes
            ' are the only result kept. The quality in _imageQuality takes effect only when imgfmt
            ' is JPEG, because only that branch of ImageSaver.es uses it.
            Using chartImage As System.Drawing.Image = GetImage(imgfmt, sz)
                ImageSaver.es(chartImage, bytes, imgfmt, _imageQuality)
            End Using
            Return bytes
        End Function

        Protected Overrides Function getResponsePage() As String
            ' The page name stored as _chartHandlerId in the constructor. Requests for chart
            ' images go by this name to the type given by HttpHandlerType, so the two must be
            ' changed together.
            Return "MiviToImage.aspx"
        End Function

        Protected Overrides ReadOnly Property HttpHandlerType() As Type
            Get
                ' The handler type that pairs with the page name from getResponsePage.
                Return GetType(ImageHttpHandler)
            End Get
        End Property

        ''' <summary>
        ''' This always returns the assembly that defines MiviTo, whatever code makes the call.
        ''' Product details read through ICallingAssemblyProvider, as ProviderInfo.ShowAboutBox
        ''' does, therefore name this library.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Never)> _
        Public Overrides Function GetCallingAssembly() As System.Reflection.Assembly
            Return GetType(MiviTo).Assembly
        End Function

#Region " image delivery settings "
        <DefaultValue(ImageRenderMethodEnum.HttpHandler), Category("Behavior")> _
        Public Property ImageRenderMethod() As ImageRenderMethodEnum
            Get
                ' The public property type is resolved in this namespace first, while the field is
                ' typed with MiviToBase's enum. Where these are two different enums, CType
                ' converts by numeric value, so both must keep the same members in the same order;
                ' the two properties below work the same way.
                Return CType(_imageRenderMethod, ImageRenderMethodEnum)
            End Get
            Set(ByVal Value As ImageRenderMethodEnum)
                _imageRenderMethod = CType(Value, MiviToBase.ImageRenderMethodEnum)
            End Set
        End Property

        ''' <summary>
        ''' DefaultValue lets the designer leave the setting out of the markup while it equals
        ''' Session; the other settings here behave the same way with their own defaults.
        ''' </summary>
        <DefaultValue(ImageTransferMethodEnum.Session), Category("Behavior")> _
        Public Property ImageTransferMethod() As ImageTransferMethodEnum
            Get
                Return CType(_imageTransferMethod, ImageTransferMethodEnum)
            End Get
            Set(ByVal Value As ImageTransferMethodEnum)
                _imageTransferMethod = CType(Value, MiviToBase.ImageTransferMethodEnum)
            End Set
        End Property

        <DefaultValue(ImageIdGenerationEnum.Unique), Category("Behavior")> _
        Public Property ImageIdGeneration() As ImageIdGenerationEnum
            Get
                Return CType(_imageIdGeneration, ImageIdGenerationEnum)
            End Get
            Set(ByVal Value As ImageIdGenerationEnum)
                _imageIdGeneration = CType(Value, MiviToBase.ImageIdGenerationEnum)
            End Set
        End Property

        ''' <summary>
        ''' The image file name or URL: the folder of the image files and the handler, and the URL
        ''' itself with transfer None.
        ''' </summary>
        <DefaultValue(""), Category("Behavior")> _
        Public Property ImageUri() As String
            Get
                ' Where this value serves as ChartFileHandle's fileName, only the part through its
                ' last "/" is the directory. For example, "~/img/chart.png" gives "~/img/", and a
                ' value with no "/" gives an empty directory.
                Return _chartFileName
            End Get
            Set(ByVal Value As String)
                _chartFileName = Value
            End Set
        End Property
#End Region

#Region " chart parts for page code "
        ''' <summary>
        ''' These parts are hidden from the property window and from designer serialization, so they
        ''' are never written to the markup on their own. Each one returns the inner chart's live
        ''' object, so page code that changes it changes the chart that SaveChartToString writes.
        ''' </summary>
        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public ReadOnly Property ChartGroups() As ChartGroups
            Get
                Return InnerChart.ChartGroups
            End Get
        End Property

        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public ReadOnly Property ChartArea() As Area
            Get
                Return InnerChart.ChartArea
            End Get
        End Property

        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public ReadOnly Property ChartLabels() As ChartLabels
            Get
                Return InnerChart.ChartLabels
            End Get
        End Property

        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public ReadOnly Property Header() As C1.Win.C1ChartBase.baseChartRect
            Get
                Return InnerChart.Header
            End Get
        End Property

        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public ReadOnly Property Footer() As C1.Win.C1ChartBase.baseChartRect
            Get
                Return InnerChart.Footer
            End Get
        End Property

        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public ReadOnly Property Legend() As Legend
            Get
                Return InnerChart.Legend
            End Get
        End Property

        ''' <summary>
        ''' The chart state; a Value in the markup is loaded at Init.
        ''' </summary>
        <PersistenceMode(PersistenceMode.InnerProperty), _
        DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
        Public ReadOnly Property Serializer() As Serializer
            Get
                ' The only chart part persisted as an inner property. The cast holds as long as
                ' createSerializer returns this namespace's Serializer.
                Return CType(_serializer, Serializer)
            End Get
        End Property
#End Region

    End Class

End Namespace
