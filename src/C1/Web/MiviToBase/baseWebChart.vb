' Query-string helpers and an abstract ASP.NET image control that render a chart object to a
' bitmap and deliver it to the browser. Subclass factories create the chart, the map areas and the
' serializer. On Render the control picks a delivery path from two settings: the render method
' (binary write, manual, HTTP handler, file, ASP page) and the transfer method (session, cache,
' file, none). Image bytes go into Session or Cache under keys derived from the chart key, or into
' files, and the img URL carries a SessionID, CacheID or FileID parameter plus an optional Delete
' flag built by the helper classes. A fingerprint made from chart id, size, a hash of the
' serialized chart and the file extension decides when a stored image is stale and must be
' regenerated. View state carries the chart text and the delivery settings in a fixed ten-slot
' array, and OnInit first restores the chart from the serializer.
Imports System.ComponentModel
Imports System.Web
Imports System.Web.Caching
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing
Imports System.Drawing.Design
Imports System.Drawing.Imaging
Imports System.Reflection

Namespace C1.Web.MiviToBase

''' <summary>
''' Builds and parses the Delete=T flag that the Session, Cache and file-transfer URL builders
''' append.
''' </summary>
Friend Class DeleteParameter
    Private Shared deleteKey As String = "Delete"
    ''' <summary>
    ''' Returns an empty string when disabled, so callers can concatenate the result
    ''' unconditionally; BuildQuery(True, "&amp;") gives "&amp;Delete=T".
    ''' </summary>
    Private Shared Function BuildQuery(ByVal enabled As Boolean, ByVal separator As String) As String
        If enabled Then
            Return separator + deleteKey + "=T"
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' For URLs where the flag is the first query parameter.
    ''' </summary>
    Public Shared Function DeleteQueryStart(ByVal enabled As Boolean) As String
        Return BuildQuery(enabled, "?")
    End Function

    ''' <summary>
    ''' For URLs that already have a query string, such as the SessionID and CacheID URLs built
    ''' below.
    ''' </summary>
    Public Shared Function DeleteQueryAppend(ByVal enabled As Boolean) As String
        Return BuildQuery(enabled, "&")
    End Function

    ''' <summary>
    ''' The match ignores case, so "T", "t", "True" and "TRUE" all count. Any other value, a missing
    ''' key or a null request yields False. request.Item searches the query string, form, cookies
    ''' and server variables.
    ''' </summary>
    Public Shared Function IsDeleteRequested(ByVal request As HttpRequest) As Boolean
        Dim result As Boolean = False

        If (Not request Is Nothing) Then
            Dim value As String = request.Item(deleteKey)
            If (Not value Is Nothing) Then
                ' Invariant culture makes the lowercase comparison independent of the server
                ' culture.
                value = value.ToLower(System.Globalization.CultureInfo.InvariantCulture)
                result = (value = "t" OrElse value = "true")
            End If
        End If

        Return result
    End Function
End Class

''' <summary>
''' The id is appended as is, without URL encoding, so "abc" gives "?SessionID=abc".
''' </summary>
Friend Class SessionIdParameter
    Private Shared sessionKey As String = "SessionID"
    Public Shared Function BuildSessionIdQuery(ByVal sessionId As String) As String
        Return "?" + sessionKey + "=" + sessionId
    End Function

    ''' <summary>
    ''' Returns Nothing when the parameter is absent from the request.
    ''' </summary>
    Public Shared Function GetSessionId(ByVal request As HttpRequest) As String
        Return request.Item(sessionKey)
    End Function
End Class

Friend Class CacheIdParameter
    Private Shared cacheKey As String = "CacheID"
    ''' <summary>
    ''' Used by GetCacheImageUrl with the chart key name, giving "?CacheID=&lt;name&gt;".
    ''' </summary>
    Public Shared Function BuildCacheIdQuery(ByVal cacheId As String) As String
        Return "?" + cacheKey + "=" + cacheId
    End Function

    Public Shared Function GetCacheId(ByVal request As HttpRequest) As String
        Return request.Item(cacheKey)
    End Function
End Class

Friend Class FileIdParameter
    Private Shared fileKey As String = "FileID"
    ''' <summary>
    ''' The value is appended unencoded; GetFileTransferImageUrl passes a whole file URL here.
    ''' </summary>
    Public Shared Function BuildFileIdQuery(ByVal fileId As String) As String
        Return "?" + fileKey + "=" + fileId
    End Function

    Public Shared Function GetFileId(ByVal request As HttpRequest) As String
        Return request.Item(fileKey)
    End Function
End Class

''' <summary>
''' Subclasses supply the chart, map areas, serializer, chart persistence and bitmap generation.
''' This class decides how the finished image reaches the browser and how its settings survive
''' postbacks.
''' </summary>
Public MustInherit Class baseWebChart
    Inherits System.Web.UI.WebControls.Image
    Implements Licensing.Win.ICallingAssemblyProvider, Licensing.Win.IRuntimeSupportProvider

#Region " components "
    ' Chart in Windows Forms
    Friend _chart As C1.Win.C1ChartBase.baseChart

    ' ASP.NET Specific

    ' Chart Image format
    Friend _imageFormat As System.Drawing.Imaging.ImageFormat = System.Drawing.Imaging.ImageFormat.Png
    ' Quality for Jpeg images
    Friend _imageQuality As Integer = 85
    ' Determine how to render image attibute
    Friend _imageRenderMethod As ImageRenderMethodEnum = ImageRenderMethodEnum.HttpHandler
    ' Determine how to transfer image
    Friend _imageTransferMethod As ImageTransferMethodEnum = ImageTransferMethodEnum.Session
    ' Determine how to generate images IDs.
    Friend _imageIdGeneration As ImageIdGenerationEnum = ImageIdGenerationEnum.Unique

    ' Images expiration
    Friend _absoluteExpiry As Date = Cache.NoAbsoluteExpiration
    ''' <summary>
    ''' Used as the Cache sliding expiration and passed to fo for files. A value of zero also makes
    ''' Session URLs carry the Delete flag. It survives postbacks in view state slot 8.
    ''' </summary>
    Friend _slidingExpiry As TimeSpan = TimeSpan.FromMinutes(10)
    ''' <summary>
    ''' NotRemovable keeps Cache entries from being evicted under memory pressure, so they leave
    ''' only by expiry or explicit removal.
    ''' </summary>
    Friend _cachePriority As CacheItemPriority = CacheItemPriority.NotRemovable

    ' Temporary files folder
    Friend Shared ReadOnly _tempFolder As String = "MiviToTemp/"
    ' Chart Image ID
    Friend _chartKeyPrefix As String = String.Empty
    ' Chart Image unique ID
    Friend _chartKey As String = String.Empty
    ' Chart and Image Physical path
    Friend _chartFileName As String = String.Empty
    ' Chart and Image URL
    Friend _chartHandlerId As String = String.Empty

    'Areas
    Friend _mapAreas As baseMapAreaCollection = Nothing
    'serializer
    Friend _serializer As baseSerializer = Nothing

    ''' <summary>
    ''' Called once, in this order, from Initialize during base construction. That runs before the
    ''' derived constructor body and the derived field initializers, so these overrides must not
    ''' rely on state those set up.
    ''' </summary>
    Protected MustOverride Function createChart() As C1.Win.C1ChartBase.baseChart
    Protected MustOverride Function createAreas() As baseMapAreaCollection
    Protected MustOverride Function createSerializer() As baseSerializer
#End Region

    '' Methods for WinForms C1Chart
    Public MustOverride Function SaveChartToString() As String
    ''' <summary>
    ''' Fed from view state slot 1 in LoadViewState and from the serializer value in OnInit.
    ''' </summary>
    Public MustOverride Sub LoadChartFromString(ByVal s As String)
    Public MustOverride Sub SaveChartToFile(ByVal Filename As String)
    Public MustOverride Sub LoadChartFromFile(ByVal Filename As String)

    '' Methods for Web Chart Images.
    Protected MustOverride Function GetImageBytes(ByVal imgfmt As System.Drawing.Imaging.ImageFormat, ByVal sz As Size) As Byte()
    ''' <summary>
    ''' RenderImage calls this with the control's pixel size. The callers dispose the returned image
    ''' through Using blocks. A Nothing result skips the watermark.
    ''' </summary>
    Protected MustOverride Function GetImage(ByVal imgfmt As System.Drawing.Imaging.ImageFormat, ByVal sz As Size) As System.Drawing.Image
    Protected MustOverride Function getResponsePage() As String

    ''Runtime control cannot use RuntimeSupportLib assembly
    ''This method implemeted only at designtime.
    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Overridable Function GetRuntimeSupportInfo() As String Implements Licensing.Win.IRuntimeSupportProvider.GetRuntimeSupportInfo
        ' Always returns Nothing in the base class.
        Return Nothing
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Overridable Function GetCallingAssembly() As System.Reflection.Assembly Implements Licensing.Win.ICallingAssemblyProvider.GetCallingAssembly
        ' The base version always throws, so every concrete control has to override it.
        Throw New Exception("GetCallingAssembly() must be overriden by the derived class")
    End Function

    ''' <summary>
    ''' Returns True in the base class, so RenderImage stamps the evaluation text on every generated
    ''' image unless a subclass overrides this.
    ''' </summary>
    Friend Overridable Function ShowEvaluationWatermark() As Boolean
        Return True
    End Function

#Region " common members "
    ''' <summary>
    ''' Raised only while RenderImage has OnChartPaint attached to the inner chart's Paint event,
    ''' forwarding that event's sender and arguments.
    ''' </summary>
    <Category("Appearance"), Description("Occurs when the chart is redrawn.")> _
    Public Event Paint As System.Windows.Forms.PaintEventHandler

    Private Shared _evaluationMessage As String = "This image was generated" + vbLf + "by an evaluation version" + vbLf + "of VelteNor MiviTo"

    ''' <summary>
    ''' createAreas must not return Nothing, because its owner reference is set right away; the
    ''' areas need that link before any later call uses them.
    ''' </summary>
    Private Sub Initialize()
        _chart = createChart()
        _mapAreas = createAreas()
        _mapAreas.Chart = Me
        _serializer = createSerializer()
    End Sub

    Friend Sub New()
        Initialize()
    End Sub

    Friend Sub New(ByVal info As String)
        Initialize()
    End Sub

    Public Overrides Sub Dispose()
        MyBase.Dispose()
    End Sub

#Region " runtime components "
    ''' <summary>
    ''' The base returns an empty string, so fingerprint names then start with "_", as in
    ''' "_12c_c8_ff.png".
    ''' </summary>
    Protected Overridable ReadOnly Property chartId() As String
        Get
            Return String.Empty
        End Get
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(False)> _
    Friend ReadOnly Property Chart() As C1.Win.C1ChartBase.baseChart
        Get
            Return _chart
        End Get
    End Property

    ''' <summary>
    ''' The clickable areas of the image map, written into the markup as an inner property.
    ''' </summary>
    <PersistenceMode(PersistenceMode.InnerProperty), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property MapAreas() As baseMapAreaCollection
        Get
            Return _mapAreas
        End Get
    End Property

    ''' <summary>
    ''' Only GIF, JPEG and PNG are accepted. Any other format, including Nothing, is dropped
    ''' silently and the previous value stays.
    ''' </summary>
    <Editor(GetType(ImageFormatEditor), GetType(UITypeEditor))> _
    Public Property ImageFormat() As System.Drawing.Imaging.ImageFormat
        Get
            Return _imageFormat
        End Get
        Set(ByVal Value As System.Drawing.Imaging.ImageFormat)
            If (System.Drawing.Imaging.ImageFormat.Gif.Equals(Value) OrElse _
                System.Drawing.Imaging.ImageFormat.Jpeg.Equals(Value) OrElse _
                System.Drawing.Imaging.ImageFormat.Png.Equals(Value)) _
            Then
                _imageFormat = Value
            End If
        End Set
    End Property

    <DefaultValue(85)> _
    Public Property ImageQuality() As Integer
        Get
            Return _imageQuality
        End Get
        Set(ByVal Value As Integer)
            ' Values outside 0 to 100 are ignored. The quality is passed to ImageSaver together
            ' with the format and is stored in view state slot 6.
            If Value >= 0 AndAlso Value <= 100 Then
                _imageQuality = Value
            End If
        End Set
    End Property

#Region "Images expiration"
    ''' <summary>
    ''' Not part of SaveViewState, so a value set in code lasts only for the current control
    ''' instance. Its combination with SlidingExpiration is restricted by Cache.Insert, as noted in
    ''' GetCacheImageUrl.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(False)> _
    Public Property AbsoluteExpiration() As Date
        Get
            Return _absoluteExpiry
        End Get
        Set(ByVal Value As Date)
            _absoluteExpiry = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored in view state slot 8. It controls Cache expiry and file cleanup through fo, and the
    ''' Delete flag on Session URLs.
    ''' </summary>
    <DefaultValue("00:10:00"), Category("Caching")> _
    Public Property SlidingExpiration() As TimeSpan
        Get
            Return _slidingExpiry
        End Get
        Set(ByVal Value As TimeSpan)
            _slidingExpiry = Value
        End Set
    End Property
#End Region
#End Region

#Region "inherited from C1ChartBase"
#Region " DesignerSerializationVisibility "
    ''' <summary>
    ''' Reads and writes the inner chart rather than the Image control's style, so the base
    ''' WebControl color is never set through this property.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overrides Property BackColor() As Color
        Get
            Return Chart.BackColor
        End Get
        Set(ByVal Value As Color)
            Chart.BackColor = Value
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overrides Property ForeColor() As Color
        Get
            Return Chart.ForeColor
        End Get
        Set(ByVal Value As Color)
            Chart.ForeColor = Value
        End Set
    End Property
#End Region
#End Region

#Region " asp.net and web chart images specific"
    ''' <summary>
    ''' The slot order must match SaveViewState exactly: 0 base state, 1 chart string, 2 render
    ''' method, 3 transfer method, 4 id generation, 5 format, 6 quality, 7 file name, 8 sliding
    ''' expiry, 9 map areas. Adding a slot means changing both methods together.
    ''' </summary>
    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        If Not savedState Is Nothing Then
            Dim state As Object() = CType(savedState, Object())
            If Not state Is Nothing Then
                If Not state(0) Is Nothing Then
                    MyBase.LoadViewState(state(0))
                End If
                ' LoadViewState runs after OnInit, so on postback this chart text replaces what
                ' LoadChartState loaded from the serializer.
                LoadChartFromString(CType(state(1), String))
                _imageRenderMethod = CType(state(2), ImageRenderMethodEnum)
                _imageTransferMethod = CType(state(3), ImageTransferMethodEnum)
                _imageIdGeneration = CType(state(4), ImageIdGenerationEnum)
                ' Assigned without the GIF/JPEG/PNG check that the ImageFormat setter applies.
                _imageFormat = CType(state(5), System.Drawing.Imaging.ImageFormat)
                _imageQuality = CType(state(6), Integer)
                _chartFileName = CType(state(7), String)
                _slidingExpiry = CType(state(8), TimeSpan)

                ' Map areas
                _mapAreas.LoadViewState(state(9))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Always returns a ten-element array with the whole chart serialized, even when nothing
    ''' changed. LoadViewState depends on this layout.
    ''' </summary>
    Protected Overrides Function SaveViewState() As Object
        Dim state As Object = MyBase.SaveViewState
        Dim chartState As Object = SaveChartToString()
        Dim renderMethod As Object = _imageRenderMethod
        Dim transferMethod As Object = _imageTransferMethod
        Dim idGeneration As Object = _imageIdGeneration
        Dim format As Object = _imageFormat
        Dim quality As Object = _imageQuality
        Dim fileName As Object = _chartFileName
        Dim expiry As Object = _slidingExpiry
        ' Map areas
        Dim areas As Object = _mapAreas.SaveViewState()
        Return New Object() {state, _
                             chartState, _
                             renderMethod, _
                             transferMethod, _
                             idGeneration, _
                             format, _
                             quality, _
                             fileName, _
                             expiry, _
                             areas}
    End Function

    ''' <summary>
    ''' The map areas start tracking together with the control, so their later changes are captured
    ''' in slot 9.
    ''' </summary>
    Protected Overrides Sub TrackViewState()
        MyBase.TrackViewState()
        _mapAreas.TrackViewState()
    End Sub

#Region "DesignerSerializationVisibility"
    ''' <summary>
    ''' Hidden because Render overwrites the base ImageUrl with the generated URL whenever size is
    ''' set and the render method is neither binary write nor manual.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Overrides Property ImageUrl() As String
        Get
            Return MyBase.ImageUrl
        End Get
        Set(ByVal newImageUrl As String)
            MyBase.ImageUrl = newImageUrl
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overrides Property BorderColor() As Color
        Get
            Return MyBase.BorderColor
        End Get
        Set(ByVal newBorderColor As Color)
            MyBase.BorderColor = newBorderColor
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overrides Property BorderStyle() As System.Web.UI.WebControls.BorderStyle
        Get
            Return MyBase.BorderStyle
        End Get
        Set(ByVal newBorderStyle As System.Web.UI.WebControls.BorderStyle)
            MyBase.BorderStyle = newBorderStyle
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overrides Property BorderWidth() As Unit
        Get
            Return MyBase.BorderWidth
        End Get
        Set(ByVal newBorderWidth As Unit)
            MyBase.BorderWidth = newBorderWidth
        End Set
    End Property
#End Region

    Friend ReadOnly Property IsDesignMode() As Boolean
        Get
            ' At runtime Site is normally Nothing, so this is False. It is True only when a
            ' designer sites the control in design mode.
            Return ((Not Site Is Nothing) AndAlso (Site.DesignMode = True))
        End Get
    End Property
#Region "Image ID generation"
    ''' <summary>
    ''' Unique gives a fresh GUID key per request for HttpHandler and AspPage rendering. Otherwise a
    ''' stable key built from page and control ID is used.
    ''' </summary>
    Friend ReadOnly Property IsUniqueId() As Boolean
        Get
            Return (_imageIdGeneration = ImageIdGenerationEnum.Unique)
        End Get
    End Property

    Friend ReadOnly Property IsApplicationId() As Boolean
        Get
            Return (_imageIdGeneration = ImageIdGenerationEnum.Application)
        End Get
    End Property
#End Region
#Region "Image rendering"
    ''' <summary>
    ''' Exactly one render predicate is True for each defined ImageRenderMethodEnum value; Render
    ''' and the URL builders branch on these.
    ''' </summary>
    Friend ReadOnly Property IsHttpHandlerRender() As Boolean
        Get
            Return (_imageRenderMethod = ImageRenderMethodEnum.HttpHandler)
        End Get
    End Property

    Friend ReadOnly Property IsBinaryWriteRender() As Boolean
        Get
            Return (_imageRenderMethod = ImageRenderMethodEnum.BinaryWrite)
        End Get
    End Property

    Friend ReadOnly Property IsFileRender() As Boolean
        Get
            Return (_imageRenderMethod = ImageRenderMethodEnum.File)
        End Get
    End Property

    Friend ReadOnly Property IsAspPageRender() As Boolean
        Get
            Return (_imageRenderMethod = ImageRenderMethodEnum.AspPage)
        End Get
    End Property

    Friend ReadOnly Property IsManualRender() As Boolean
        Get
            Return (_imageRenderMethod = ImageRenderMethodEnum.Manual)
        End Get
    End Property
#End Region
#Region "Image files transfer"
    ''' <summary>
    ''' Exactly one transfer predicate is True for each defined ImageTransferMethodEnum value;
    ''' GetImageUrl checks them only after IsFileRender.
    ''' </summary>
    Friend ReadOnly Property IsSessionTransfer() As Boolean
        Get
            Return (_imageTransferMethod = ImageTransferMethodEnum.Session)
        End Get
    End Property

    Friend ReadOnly Property IsCacheTransfer() As Boolean
        Get
            Return (_imageTransferMethod = ImageTransferMethodEnum.Cache)
        End Get
    End Property

    Friend ReadOnly Property IsFileTransfer() As Boolean
        Get
            Return (_imageTransferMethod = ImageTransferMethodEnum.File)
        End Get
    End Property

    Friend ReadOnly Property IsNoTransfer() As Boolean
        Get
            Return (_imageTransferMethod = ImageTransferMethodEnum.None)
        End Get
    End Property
#End Region

    ''' <summary>
    ''' _chartKey lives only in a field and is not saved in view state, so each new control instance
    ''' computes it again on its first Render. _chartKeyPrefix is always page id, "_" and control
    ''' ID, for example "Default.aspx_Chart1".
    ''' </summary>
    Private Sub GenerateImageId()
        ' Generate an ID for the image at the first call 
        If _chartKey Is Nothing OrElse _chartKey.Length = 0 Then
            Dim pageId As String = Page.ID
            Dim pageUrl As String = Page.Request.Url.AbsolutePath

            'If the page has no ID, use the file name of the request as its ID.
            If pageId Is Nothing OrElse pageId.Length = 0 Then
                ' LastIndexOf gives -1 when there is no slash, and adding 1 then keeps the whole
                ' path. For example "/app/Default.aspx" becomes "Default.aspx".
                pageId = pageUrl.Substring(pageUrl.LastIndexOf("/"c) + 1)
            End If

            'chart Image Id, must be equal in some scenarios.
            _chartKeyPrefix = pageId + "_" + ID

            'SessionId and Session rendering are cannot be used togheter.
            'This is also true for AppId and Cacheing.
            'In this case chart must pick unique ID.
            If (IsUniqueId AndAlso (IsHttpHandlerRender OrElse IsAspPageRender)) Then
                'use unique id
                pageId = Guid.NewGuid().ToString()
                ' Strips the hyphens from the 36-character GUID text, leaving 32 hex digits. For
                ' example "3f2504e0-4f89-11d3-9a0c-0305e82c3301" becomes
                ' "3f2504e04f8911d39a0c0305e82c3301".
                _chartKey = pageId.Substring(0, 8) + pageId.Substring(9, 4) + pageId.Substring(14, 4) + pageId.Substring(19, 4) + pageId.Substring(24, 12)
            Else
                'Generate hash ID based on file path and chart id
                pageId = pageUrl + _chartKeyPrefix
                ' The same URL and control ID always give the same key, for example
                ' "Default.aspx_Chart1_" followed by the hex hash, so all users share the stored
                ' image. String.GetHashCode can differ between processes and runtimes.
                _chartKey = _chartKeyPrefix + "_" + pageId.GetHashCode().ToString("X")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Image generation happens only when Width and Height are both set and the control is outside
    ''' the designer. Otherwise the base tag renders with whatever ImageUrl it already has.
    ''' </summary>
    Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)

        Dim inDesigner As Boolean = IsDesignMode

        If (Not Width.IsEmpty AndAlso Not Height.IsEmpty AndAlso Not inDesigner) Then
            ' Binary write replaces the whole response with the image bytes and ends it before any
            ' tag, map or later markup is written.
            If IsBinaryWriteRender Then
                ' Clear drops markup already buffered, so the response holds only the image.
                ' SetExpires(MinValue) marks it as already expired, and End stops the rest of the
                ' page, which in classic ASP.NET happens by raising ThreadAbortException.
                Page.Response.Clear()

                Page.Response.Cache.SetExpires(DateTime.MinValue)
                Page.Response.ContentType = GetImageContentType()

                Page.Response.BinaryWrite(GetImageData())
                Page.Response.Flush()
                Page.Response.End()
                Return
            End If
            ' Generate an ID for the image
            GenerateImageId()
            ' In manual mode the image is stored under the prefix keys, unless transfer is None.
            ' No img tag or map is written, so the page has to emit its own markup.
            If IsManualRender Then
                If Not IsNoTransfer Then
                    GetImageUrl()
                End If
                Return
            End If
            ' Checked before any image is generated. The exception message includes the web.config
            ' snippet from GetHttpHandlerConfig.
            If IsHttpHandlerRender AndAlso (Not IsHttpHandlerRegistered()) Then
                Throw New Exception(GetHttpHandlerMissingMessage())
            End If
            ' Setting the URL after GenerateImageId matters, because the Session, Cache and file
            ' names are all derived from the key it sets.
            MyBase.ImageUrl() = GetImageUrl()
        End If

        ' The map is skipped in the designer, when all areas are empty, and for binary write.
        ' Binary write reaches this point only when Width or Height is empty.
        Dim noMap As Boolean = (inDesigner OrElse _mapAreas.AllEmpty OrElse IsBinaryWriteRender)
        If Not noMap Then
            ' Added before MyBase.Render so the attribute lands on the img tag. It must match the
            ' map name passed to RenderAreas; control ID "Chart1" gives "#Chart1_MAP".
            writer.AddAttribute("USEMAP", "#" + Me.ID + "_MAP")
        End If

        MyBase.Render(writer)

        If Not noMap Then
            _mapAreas.RenderAreas(writer, Me.ID + "_MAP")
        End If
    End Sub

    ''' <summary>
    ''' File render wins over any transfer method. After that the transfer method chooses, and None
    ''' falls back to the stored _chartFileName.
    ''' </summary>
    Friend Function GetImageUrl() As String
        If IsFileRender Then
            Return GetFileImageUrl()
        ElseIf IsSessionTransfer Then
            Return GetSessionImageUrl()
        ElseIf IsCacheTransfer Then
            Return GetCacheImageUrl()
        ElseIf IsFileTransfer Then
            Return GetFileTransferImageUrl()
        Else
            Return GetManualImageUrl()
        End If
    End Function

    ''' <summary>
    ''' Manual render keys on the prefix, giving names such as "Default.aspx_Chart1_ImageBytes" and
    ''' "Default.aspx_Chart1_Hash"; other renders key on _chartKey. Returns whether render is
    ''' manual, which tells callers not to build a URL.
    ''' </summary>
    Private Function GetImageKeys(ByRef name As String, ByRef bytesId As String, ByRef hashId As String, ByRef fileName As String) As Boolean
        Dim isManual As Boolean = IsManualRender

        If (isManual) Then
            name = _chartKeyPrefix
        Else
            name = _chartKey
        End If

        bytesId = name + "_ImageBytes"
        hashId = name + "_Hash"
        fileName = GetImageFileName()

        Return isManual
    End Function

    Private Function GetManualImageUrl() As String
        ' With no transfer method, the URL is whatever file name came back from view state slot 7.
        Return _chartFileName
    End Function

    ''' <summary>
    ''' The hashId entry holds the last fingerprint stored. The image is regenerated only when the
    ''' fingerprint changes, for example when the chart is edited or resized. For unique keys there
    ''' is never an earlier entry, so every request regenerates.
    ''' </summary>
    Private Function GetSessionImageUrl() As String
        Dim url As String = String.Empty
        Dim name As String = String.Empty
        Dim bytesId As String = String.Empty
        Dim hashId As String = String.Empty
        Dim fileName As String = String.Empty
        Dim isManual As Boolean = GetImageKeys(name, bytesId, hashId, fileName)

        ' CStr keeps a missing entry as Nothing, which counts as stale.
        Dim oldFileName As String = CStr(Page.Session.Item(hashId))
        If ((oldFileName Is Nothing) OrElse (Not oldFileName.Equals(fileName))) Then
            Dim data As Byte() = GetImageData()
            If (Not data Is Nothing) Then
                Page.Session.Item(bytesId) = data
                Page.Session.Item(hashId) = fileName
            Else
                ' When generation returns Nothing but an earlier image exists, both entries are
                ' removed and an empty URL is returned. When there was no earlier entry either,
                ' execution falls through and the URL is still built.
                If Not oldFileName Is Nothing Then
                    'Do not store null values in the Session & Cache
                    Try
                        Page.Session.Remove(bytesId)
                        Page.Session.Remove(hashId)
                    Catch ex As Exception
                    End Try
                    Return url
                End If
            End If
        End If

        If Not isManual Then
            ' The URL is the handle's kd value followed by "?SessionID=<name>"; manual render
            ' leaves it empty.
            Dim handle As New ChartFileHandle(Page, _chartFileName, String.Empty, _chartHandlerId)
            url = handle.kd + SessionIdParameter.BuildSessionIdQuery(name)
            ' The Delete flag is added when the sliding expiry is zero or keys are unique, for
            ' example "...?SessionID=3f2504e0...&Delete=T".
            url = url + DeleteParameter.DeleteQueryAppend(_slidingExpiry.Equals(TimeSpan.Zero) OrElse IsUniqueId)
        End If

        Return url
    End Function

    Private Function GetCacheImageUrl() As String
        Dim url As String = String.Empty
        Dim name As String = String.Empty
        Dim bytesId As String = String.Empty
        Dim hashId As String = String.Empty
        Dim fileName As String = String.Empty
        Dim isManual As Boolean = GetImageKeys(name, bytesId, hashId, fileName)

        ' Same fingerprint check as the Session path, but entries live in the application-wide
        ' Cache, so all users of an application key share them.
        Dim oldFileName As String = CStr(Page.Cache.Item(hashId))
        If ((oldFileName Is Nothing) OrElse (Not oldFileName.Equals(fileName))) Then
            Dim data As Byte() = GetImageData()
            If (Not data Is Nothing) Then
                ' Cache.Insert rejects an absolute expiration combined with a nonzero sliding
                ' expiration. AbsoluteExpiration must therefore stay NoAbsoluteExpiration unless
                ' SlidingExpiration is zero.
                ' Mono's Cache.Insert cannot replace a NotRemovable entry: remove the old ones first.
                Page.Cache.Remove(hashId)
                Page.Cache.Remove(bytesId)
                ' Both entries get the same expiry and priority, so the fingerprint and the bytes
                ' expire together.
                Page.Cache.Insert(hashId, fileName, Nothing, AbsoluteExpiration, SlidingExpiration, _cachePriority, Nothing)
                Page.Cache.Insert(bytesId, data, Nothing, AbsoluteExpiration, SlidingExpiration, _cachePriority, Nothing)
            Else
                If Not oldFileName Is Nothing Then
                    'Do not store null values in the Session & Cache
                    Try
                        ' Mirrors the Session path. The removal failure is swallowed and an empty
                        ' URL is returned.
                        Page.Cache.Remove(bytesId)
                        Page.Cache.Remove(hashId)
                    Catch ex As Exception
                    End Try
                    Return url
                End If
            End If
        End If

        If Not isManual Then
            Dim handle As New ChartFileHandle(Page, _chartFileName, String.Empty, _chartHandlerId)
            ' Unlike the Session URL, the Delete flag here depends only on unique ids, not on a
            ' zero sliding expiry.
            url = handle.kd + CacheIdParameter.BuildCacheIdQuery(name) + DeleteParameter.DeleteQueryAppend(IsUniqueId)
        End If

        Return url
    End Function

    ''' <summary>
    ''' HttpHandler render writes a file and serves it through the handler URL. AspPage render
    ''' throws. Any other render method reaching this point uses the plain file path of
    ''' GetFileImageUrl.
    ''' </summary>
    Private Function GetFileTransferImageUrl() As String
        If IsAspPageRender Then
            Throw New Exception("AspPage rendering cannot use file transfer.")
        End If

        If IsHttpHandlerRender Then
            Dim name As String
            If IsUniqueId Then
                ' Unique keys give each request its own file name; otherwise all requests share
                ' the prefix-based name.
                name = _chartKey
            Else
                name = _chartKeyPrefix
            End If

            Dim handle As New ChartFileHandle(Page, _chartFileName, _tempFolder, _chartHandlerId)
            Dim handlerUrl As String = handle.ke
            ' The bare file URL is the kg value followed by the key and the extension, for example
            ' ending in "Default.aspx_Chart1.png".
            Dim url As String = handle.kg + name + GetImageFileExtension()

            ' Only when ft() returns True is a file written and the handler URL formed. Otherwise
            ' the bare file URL is returned unchanged.
            If handle.ft() Then
                handle = New ChartFileHandle(Page, url, "", "")

                ' The FileID parameter carries the bare file URL itself, followed by Delete=T for
                ' unique ids.
                url = handlerUrl + FileIdParameter.BuildFileIdQuery(url) + DeleteParameter.DeleteQueryAppend(IsUniqueId)

                If IsApplicationId Then
                    'ASP.NET can use one file for all users
                    If Not handle.ki OrElse handle.fs() Then
                        SaveImageToFile(handle.kj)
                    End If
                    handle.fo(_slidingExpiry)
                Else
                    'executes each time, because chart can be changed
                    SaveImageToFile(handle.kj)
                    'No cleanup required
                End If
            End If
            Return url
        Else
            Return GetFileImageUrl()
        End If
    End Function

    ''' <summary>
    ''' The file name is the fingerprint, so a changed chart or size gets a new file. An existing
    ''' file is reused when ki is True, fr("*.*") runs before writing, and kd is returned whether or
    ''' not ft() succeeded.
    ''' </summary>
    Private Function GetFileImageUrl() As String
        Dim settings As New ChartFileHandle(Page, _chartFileName, _tempFolder, GetFileRenderName())
        If settings.ft() Then
            'Delete old files, that outdated
            settings.fr("*.*")
            If Not settings.ki Then
                SaveImageToFile(settings.kj)
            End If
            settings.fo(_slidingExpiry)
        End If
        Return settings.kd
    End Function

    Private Function GetImageFileName() As String
        ' Lowercase hex fields: chartId "", width 300, height 200, hash 255 and PNG give
        ' "_12c_c8_ff.png". A negative hash prints as its 32-bit two's complement, so -1 gives
        ' "ffffffff".
        Return String.Format("{0}_{1:x}_{2:x}_{3:x}{4}", _
            Me.chartId, _
            CInt(Me.Width.Value), _
            CInt(Me.Height.Value), _
            GetChartHash(), _
            GetImageFileExtension())
    End Function

    Private Function GetFileRenderName() As String
        ' Built with the same format as GetImageFileName, so both give identical names for the
        ' same chart state.
        Return String.Format("{0}_{1:x}_{2:x}_{3:x}{4}", _
            Me.chartId, _
            CInt(Me.Width.Value), _
            CInt(Me.Height.Value), _
            GetChartHash(), _
            GetImageFileExtension())
    End Function

    Private Function GetChartHash() As Integer
        ' Hashes the inner chart's own serialized text rather than going through the overridable
        ' SaveChartToString. Any change in that text changes the fingerprint, barring hash
        ' collisions.
        Return Me._chart.SaveChartToString.GetHashCode
    End Function

    Friend Function GetImageFileExtension() As String
        ' Returns an empty string for any format other than the three accepted ones.
        If _imageFormat.Equals(System.Drawing.Imaging.ImageFormat.Gif) Then
            Return ".gif"
        ElseIf _imageFormat.Equals(System.Drawing.Imaging.ImageFormat.Jpeg) Then
            Return ".jpg"
        ElseIf _imageFormat.Equals(System.Drawing.Imaging.ImageFormat.Png) Then
            Return ".png"
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Anything that is not GIF or JPEG is reported as PNG.
    ''' </summary>
    Friend Function GetImageContentType() As String
        If _imageFormat.Equals(System.Drawing.Imaging.ImageFormat.Gif) Then
            Return "image/gif"
        ElseIf _imageFormat.Equals(System.Drawing.Imaging.ImageFormat.Jpeg) Then
            Return "image/jpeg"
        Else
            Return "image/png"
        End If
    End Function

    Private Function GetImageData() As Byte()
        Dim bytes As Byte()
        bytes = Nothing
        ' bytes starts as Nothing, and the Session and Cache paths treat a Nothing result as no
        ' image. The rendered bitmap is disposed once encoding is done.
        Using chartImage As System.Drawing.Image = RenderImage()
            ImageSaver.es(chartImage, bytes, _imageFormat, _imageQuality)
        End Using

        Return bytes
    End Function

    Private Function RenderImage() As System.Drawing.Image
        Dim sz As Size
        ' CInt rounds the Unit values to the nearest integer, with halves going to the even
        ' neighbor, so a width of 300.5 gives 300. Percent units are read as pixel counts.
        sz = New Size(CInt(Me.Width.Value), CInt(Me.Height.Value))

        Dim chartImage As System.Drawing.Image
        ' The handler is attached only around GetImage, so Paint fires only for images generated
        ' by this control, and it is detached again so repeated renders do not stack handlers.
        AddHandler Chart.Paint, AddressOf OnChartPaint
        chartImage = Me.GetImage(Me._imageFormat, sz)
        RemoveHandler Chart.Paint, AddressOf OnChartPaint

        ' The text is drawn onto the same bitmap that is returned, before any encoding or file
        ' save.
        If Me.ShowEvaluationWatermark() AndAlso Not chartImage Is Nothing Then
            Dim imageGraphics As Graphics = Nothing
            Try
                ' Draw eval message
                imageGraphics = Graphics.FromImage(chartImage)
                DrawWatermark(imageGraphics, _evaluationMessage, sz)
            Finally
                If Not imageGraphics Is Nothing Then
                    imageGraphics.Dispose()
                End If
            End Try
        End If
        Return chartImage
    End Function

    ''' <summary>
    ''' Draws centered text over a half-transparent white box of the measured text size. With a
    ''' 300x200 area and text measuring 140x48, the box spans from (80, 76) to (220, 124).
    ''' </summary>
    Private Sub DrawWatermark(ByVal target As Graphics, ByVal text As String, ByVal area As Size)
        Dim textFont As Font = Nothing
        Dim bg As Brush = Nothing
        Dim fg As Brush = Nothing
        Dim textFormat As StringFormat = Nothing

        Try
            textFont = New Font("Arial", 10)
            fg = New SolidBrush(Color.FromArgb(128, Color.Black))
            bg = New SolidBrush(Color.FromArgb(128, Color.White))

            textFormat = New StringFormat()
            textFormat.Alignment = StringAlignment.Center
            textFormat.LineAlignment = StringAlignment.Center

            Dim textSize As SizeF = target.MeasureString(text, textFont, New PointF(CSng(area.Width / 2), CSng(area.Height / 2)), textFormat)
            target.FillRectangle(bg, ((area.Width - textSize.Width) / 2), ((area.Height - textSize.Height) / 2), textSize.Width, textSize.Height)
            target.DrawString(text, textFont, fg, New PointF(CSng(area.Width / 2), CSng(area.Height / 2)), textFormat)

        Finally
            If Not fg Is Nothing Then
                fg.Dispose()
            End If
            If Not bg Is Nothing Then
                bg.Dispose()
            End If
            If Not textFont Is Nothing Then
                textFont.Dispose()
            End If
            If Not textFormat Is Nothing Then
                textFormat.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' JPEG goes through ImageSaver.et with the quality setting. GIF and PNG use Image.Save, which
    ''' takes no quality.
    ''' </summary>
    Friend Sub SaveImageToFile(ByVal path As String)
        'create temp file
        Using chartImage As System.Drawing.Image = RenderImage()
            If _imageFormat.Equals(System.Drawing.Imaging.ImageFormat.Jpeg) Then
                ImageSaver.et(chartImage, path, _imageQuality)
            Else
                chartImage.Save(path, _imageFormat)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' IsHttpHandlerRegistered compares the configured handler type with this. With the base value
    ''' of Nothing, the FindMapping branch never reports a registered handler, so subclasses using
    ''' HttpHandler render need to override it.
    ''' </summary>
    Protected Overridable ReadOnly Property HttpHandlerType() As Type
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Finds the handler mapping by reflection. It calls the non-public FindMapping method of the
    ''' httpHandlers configuration object with verb "*" and the chart handler path. Where the section
    ''' has no FindMapping (Mono), its public Handlers are searched for the handler path. If no
    ''' mapping is found, or the mapping has another type, the handler counts as not registered.
    ''' </summary>
    Private Function IsHttpHandlerRegistered() As Boolean
        ' GetConfig returns Nothing when there is no httpHandlers section, and the method then
        ' returns False.
        Dim handlersConfig As Object = Me.Context.GetConfig("system.web/httpHandlers")
        If Not handlersConfig Is Nothing Then
            Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
            Dim findMapping As MethodInfo = handlersConfig.GetType.GetMethod("FindMapping", flags)
            If Not findMapping Is Nothing Then
                ' Looks the path up under any verb, the same path GetHttpHandlerConfig writes into
                ' its snippet.
                Dim mapping As Object = findMapping.Invoke(handlersConfig, New Object() {"*", ChartFileHandle.fq(Me._chartFileName, Me._chartHandlerId)})
                If Not mapping Is Nothing Then
                    Dim typeProperty As PropertyInfo = mapping.GetType.GetProperty("Type", flags)
                    If Not typeProperty Is Nothing Then
                        Dim handlerType As Object = typeProperty.GetValue(mapping, Nothing)
                        If (Not handlerType Is Nothing) AndAlso (handlerType.Equals(Me.HttpHandlerType)) Then
                            Return True
                        End If
                    End If
                End If
            ElseIf TypeOf handlersConfig Is System.Web.Configuration.HttpHandlersSection Then
                Dim handlerPath As String = ChartFileHandle.fq(Me._chartFileName, Me._chartHandlerId)
                For Each action As System.Web.Configuration.HttpHandlerAction In CType(handlersConfig, System.Web.Configuration.HttpHandlersSection).Handlers
                    ' Type.GetType with throwOnError False returns Nothing when the name cannot be
                    ' resolved. A name without an assembly qualifier resolves only for types in
                    ' the calling assembly or mscorlib, and the match then fails.
                    If action.Path = handlerPath AndAlso Me.HttpHandlerType.Equals(Type.GetType(action.Type, False)) Then
                        Return True
                    End If
                Next
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Together with LoadChartState, this keeps the chart round-tripping through the serializer's
    ''' Value as a string.
    ''' </summary>
    Friend Sub SaveChartState()
        ' Copy chart to view state and serialization.
        Me._serializer.Value = Me.SaveChartToString
    End Sub
    Private Sub LoadChartState()
        'Load Chart from View state.
        Me.LoadChartFromString(Me._serializer.Value)
    End Sub

    ''' <summary>
    ''' The chart is restored from the serializer before view state loading, which can replace it
    ''' again on postback.
    ''' </summary>
    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        Me.LoadChartState()
    End Sub

    ''' <summary>
    ''' Builds the handler type as namespace plus ".ImageHttpHandler", with the namespace repeated
    ''' as the assembly name. The snippet therefore resolves only when the assembly is named like
    ''' the control's namespace. wrapInSection adds the enclosing httpHandlers element.
    ''' </summary>
    Friend Function GetHttpHandlerConfig(ByVal wrapInSection As Boolean) As String
        Dim handlerPath As String = ChartFileHandle.fq(Me._chartFileName, Me._chartHandlerId)
        Dim typeNamespace As String = Me.GetType.Namespace
        Dim handlerTypeName As String = typeNamespace + ".ImageHttpHandler"
        Dim config As String = ControlChars.Tab + "<add verb=""*"" path=""" + handlerPath + """ type=""" + handlerTypeName + "," + typeNamespace + """/>" + ControlChars.Cr + ControlChars.Lf
        If wrapInSection Then
            config = "<httpHandlers>" + ControlChars.CrLf + config + "</httpHandlers>" + ControlChars.Cr + ControlChars.Lf
        End If
        Return config
    End Function

    Private Function GetHttpHandlerMissingMessage() As String
        ' Thrown from Render when HttpHandler render is chosen and the mapping check fails.
        Return ("Chart HttpHandler is not available." + ControlChars.CrLf + "To use HttpHandler render method the following lines should be added to application web.config:" + ControlChars.CrLf + Me.GetHttpHandlerConfig(True))
    End Function

    Private Sub OnChartPaint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        ' Relays the chart's Paint event to this control's subscribers during RenderImage.
        RaiseEvent Paint(sender, e)
    End Sub

    Friend Function GetFileVersion() As String
        Dim executing As [Assembly] = [Assembly].GetExecutingAssembly
        ' The assembly has to carry AssemblyFileVersionAttribute; without it DirectCast yields
        ' Nothing and reading Version throws.
        Dim versionAttribute As AssemblyFileVersionAttribute = DirectCast(Attribute.GetCustomAttribute(executing, GetType(AssemblyFileVersionAttribute), False), AssemblyFileVersionAttribute)
        Return versionAttribute.Version
    End Function

    Friend Function GetAssemblyVersion() As String
        Dim executing As [Assembly] = [Assembly].GetExecutingAssembly
        ' Version.ToString prints only the components the assembly version defines.
        Dim name As AssemblyName = executing.GetName
        Return name.Version.ToString
    End Function

#End Region
#End Region
End Class
End Namespace
