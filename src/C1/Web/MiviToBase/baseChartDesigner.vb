Option Strict Off
Option Explicit On 

Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Design
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Web.UI.Design
Imports System.ComponentModel.Design

#Region " IMPORTANT NOTES "
' 1) To use this file, add a reference to System.Design.dll
'    and "Imports System.Web.UI.Design" to your web user control project.
#End Region

Namespace C1.Web.MiviToBase
    '''-----------------------------------------------------------------------------
    ''' Control designer for MiviTo
    '''-----------------------------------------------------------------------------
    Public MustInherit Class baseChartDesigner
        Inherits System.Web.UI.Design.ControlDesigner

        Private webchart As baseWebChart
        ''' <summary>
        ''' While False, ChartChanged raises no component-changed notification; it is cleared during
        ''' rendering and file loading.
        ''' </summary>
        Private update As Boolean = True
        Private _id As String = String.Empty
        Private _imgid As Integer = 0
        ''' <summary>
        ''' getId cycles the image counter from 0 up to this value, so at most 11 temp image names
        ''' are used per designer.
        ''' </summary>
        Private _maximages As Integer = 10

        Protected MustOverride Sub loadFromFile(ByVal fn As String)
        Protected MustOverride Sub saveToFile(ByVal fn As String)
        Protected MustOverride Sub showWizard()
        Protected MustOverride Sub showProperties()

        Protected Overridable ReadOnly Property Filter() As String
            Get
                Return String.Empty
            End Get
        End Property

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Get whether the control to be designed can be resized.
        ''' </summary>
        '''-----------------------------------------------------------------------------
        Public Overrides ReadOnly Property AllowResize() As Boolean
            Get
                Return True
            End Get
        End Property

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Gets a value indicating whether the control requires the Load event
        ''' to be completed before obtaining design time HTML.
        ''' </summary>
        ''' <value></value>
        ''' <returns>Boolean value indicating whether the control
        ''' requires the Load event to be completed before obtaining design time HTML.</returns>
        '''-----------------------------------------------------------------------------
        Public Overrides ReadOnly Property DesignTimeHtmlRequiresLoadComplete() As Boolean
            Get
                Return True
            End Get
        End Property

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Gets or sets the value indicating whether or not to generate code for
        ''' the control during code serialization.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>
        ''' Overrides the value of the ShouldCodeSerialize property in the base class.
        ''' Returns true to indicate that the properties, of the control, should be
        ''' persisted in code obtained by serializing an instance of this control to a
        ''' text stream.
        ''' </remarks>
        '''-----------------------------------------------------------------------------
        Public Overrides Property ShouldCodeSerialize() As Boolean
            Get
                ' Serialization is always requested; assigned values are ignored.
                Return True
            End Get
            Set(ByVal Value As Boolean)
            End Set
        End Property

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Constructs Designer-Time HTML for the control.
        ''' </summary>
        ''' <returns>Design time HTML for the control.</returns>
        ''' <remarks>
        '''     When the GetDesignTimeHTML method is called, the control overriding this
        '''     function should attempt to render itself in a best effort way even if
        '''     an exception has been thrown.
        '''     If appropriate, derived controls (controls deriving from ContainerControl or 
        '''     UserControl, or for some specific controls) should also override the 
        '''     GetEmptyDesignTimeHtml and GetErrorDesignTimeHtml methods.
        ''' </remarks>
        '''-----------------------------------------------------------------------------
        Public Overrides Function GetDesignTimeHtml() As String
            Try
                ' Changes made while the image is saved and the control renders would otherwise
                ' mark the document as modified.
                update = False
                ' The chart image is written to a temp file and ImageUrl pointed at it before
                ' rendering, so the designer shows the current chart.
                saveFile()
                Return MyBase.GetDesignTimeHtml() ' Here the renderer is called
            Catch
                ' Any rendering failure shows the placeholder rather than the error HTML.
                Return GetEmptyDesignTimeHtml()
            Finally
                ' Restored even when rendering fails.
                update = True
            End Try
        End Function

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Gets the design-time HTML to display if the control's rendering throws exceptions.
        ''' </summary>
        ''' <returns>Design-time HTML to display if rendering fails.</returns>
        ''' <remarks>
        ''' Controls implementing frames require special handling when rendering fails at design-time. Provide the
        ''' failure HTML by overriding this method.
        ''' </remarks>
        '''-----------------------------------------------------------------------------
        Protected Overrides Function GetEmptyDesignTimeHtml() As String
            Return CreatePlaceHolderDesignTimeHtml("MiviTo control")
        End Function

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Constructs design-time HTML that displays an error.
        ''' </summary>
        ''' <returns>The design-time HTML that displays an error</returns>
        ''' <remarks>This method is used during design time when an exception was thrown by the component. It
        ''' constructs a design-time HTML string that will be displayed in place of the control.</remarks>
        '''-----------------------------------------------------------------------------
        Protected Overrides Function GetErrorDesignTimeHtml(ByVal e As Exception) As String
            Return CreatePlaceHolderDesignTimeHtml("There was an error rendering the control.<br>Check to make sure all properties are valid.")
        End Function

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Handles control serialization, depending on update flag.
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks>
        ''' During web design mode, this function calls OnComponentChanged(),
        ''' depending on if the update flag is enabled. This prohibits control serialization
        ''' while being viewed in the browser, which in turn prevents errors when changes
        ''' are made to the control.
        ''' </remarks>
        '''-----------------------------------------------------------------------------
        Protected Sub ChartChanged(ByVal sender As Object, ByVal e As EventArgs)
            If update Then
                RaiseComponentChanged(Nothing, Nothing, Nothing)
            End If
        End Sub

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Add menu item for ProviderInfo dialog.
        ''' </summary>
        '''-----------------------------------------------------------------------------
        Private Sub doAbout(ByVal sender As Object, ByVal e As EventArgs)
            Licensing.Win.ProviderInfo.ShowAboutBox(Me)
        End Sub

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Load chart description from file.
        ''' </summary>
        '''-----------------------------------------------------------------------------
        Private Sub doLoad(ByVal sender As Object, ByVal e As EventArgs)
            Dim fd As New OpenFileDialog
            fd.Filter = Filter
            fd.FilterIndex = 1
            fd.RestoreDirectory = True
            fd.Title = "Load chart description from file"

            If fd.ShowDialog() = DialogResult.OK Then
                ' Changes raised while loading are suppressed and replaced by one notification
                ' afterwards.
                update = False
                loadFromFile(fd.FileName)
                update = True
                RaiseComponentChanged(Nothing, Nothing, Nothing)
            End If
        End Sub

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Save chart description to file.
        ''' </summary>
        '''-----------------------------------------------------------------------------
        Private Sub doSave(ByVal sender As Object, ByVal e As EventArgs)
            Dim fd As New SaveFileDialog
            fd.Filter = Filter
            fd.FilterIndex = 1
            fd.RestoreDirectory = True
            fd.Title = "Save chart description to file"

            If fd.ShowDialog() = DialogResult.OK Then
                saveToFile(fd.FileName)
            End If
        End Sub

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Copies the HttpHandler configuration string of the chart to the clipboard,
        ''' either with or without HTML tags.
        ''' </summary>
        ''' <param name="withTags">Boolean flag that indicates whether or not to copy
        ''' the string to the clipboard with HTML tags.
        ''' </param>
        '''-----------------------------------------------------------------------------
        Private Sub doHandlerString(ByVal withTags As Boolean)
            Dim chart As baseWebChart = Nothing
            If TypeOf (Component) Is baseWebChart Then
                chart = CType(Component, baseWebChart)
            End If
            If Not (chart Is Nothing) Then
                ' False means the clipboard data is not kept after the process exits.
                System.Windows.Forms.Clipboard.SetDataObject(chart.GetHttpHandlerConfig(withTags), False)
            End If
        End Sub

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Add menu item for ToClipboard dialog.
        ''' </summary>
        '''-----------------------------------------------------------------------------
        Private Sub doHttpHandlerStringToClipboard(ByVal sender As Object, ByVal e As EventArgs)
            doHandlerString(False)
        End Sub

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Invokes chart wizard
        ''' </summary>
        '''-----------------------------------------------------------------------------
        Private Sub doWizard(ByVal sender As Object, ByVal e As EventArgs)
            showWizard()
        End Sub

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Invokes chart property pages
        ''' </summary>
        '''-----------------------------------------------------------------------------
        Private Sub doPropPages(ByVal sender As Object, ByVal e As EventArgs)
            showProperties()
        End Sub

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Add menu item for ToClipboard with tags dialog
        ''' </summary>
        '''-----------------------------------------------------------------------------
        Private Sub doHttpHandlerStringToClipboardWithTags(ByVal sender As Object, ByVal e As EventArgs)
            doHandlerString(True)
        End Sub

        ''' <summary>
        ''' The path joins the temp folder, the rotating id and the chart's image extension.
        ''' </summary>
        Private Function getTempFile(ByVal chart As baseWebChart) As String
            Dim temp As String = System.IO.Path.GetTempPath()
            Return String.Format("{0}/{1}{2}", temp, getId(), chart.GetImageFileExtension())
        End Function

        Private Function getId() As String
            If _id = String.Empty Then
                ' The id is created once per designer from the current ticks in hex; the format
                ' adds a second underscore after the prefix. Every temp image of this designer
                ' shares it.
                _id = String.Format("{0}_{1:x}", "c1cd_", System.DateTime.Now.Ticks)
            End If
            ' The counter runs from 0 to _maximages inclusive and then wraps, so names are reused:
            ' the one ending "_10" is followed by the one ending "_0".
            If _imgid > _maximages Then
                _imgid = 0
            End If
            Dim result As String = String.Format("{0}_{1}", _id, _imgid)
            _imgid = _imgid + 1
            Return result
        End Function

        Private Sub saveFile()
            If Not (webchart Is Nothing) Then
                Dim name As String = getTempFile(webchart)
                webchart.SaveImageToFile(name)
                webchart.ImageUrl = name
            End If
        End Sub

        Protected Sub cleanup()
            ' Without an id no temp image was saved, and an empty pattern would match every file.
            If _id = String.Empty Then
                Return
            End If
            Dim temp As String = System.IO.Path.GetTempPath()
            Dim info As New System.IO.DirectoryInfo(temp)
            Dim i As System.IO.FileInfo
            For Each i In info.GetFiles(_id & "*.*")
                i.Delete()
            Next
        End Sub

        Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
            ' Temp images from this designer are deleted before the base disposal.
            cleanup()
            MyBase.Dispose(Disposing)
        End Sub

        '''-----------------------------------------------------------------------------
        ''' <summary>
        ''' Initializes the designer with a component.
        ''' </summary>
        ''' <param name="component">The IComponent that the designer will reference.</param>
        ''' <remarks>
        ''' Sets up the designer verbs of the control.
        ''' </remarks>
        '''-----------------------------------------------------------------------------
        Public Overrides Sub Initialize(ByVal component As System.ComponentModel.IComponent)
            MyBase.Initialize(component)

            Dim t As Type = GetType(baseWebChart)
            ' The About verb takes its product name from the assembly that defines baseWebChart.
            Dim attr As AssemblyProductAttribute = CType(Attribute.GetCustomAttribute(Assembly.GetAssembly(t), GetType(AssemblyProductAttribute)), AssemblyProductAttribute)
            Verbs.Add(New DesignerVerb("About " & attr.Product & "...", New EventHandler(AddressOf doAbout)))

            Verbs.Add(New DesignerVerb("Chart Wizard... ", New EventHandler(AddressOf doWizard)))
            Verbs.Add(New DesignerVerb("Load Chart... ", New EventHandler(AddressOf doLoad)))
            Verbs.Add(New DesignerVerb("Save Chart... ", New EventHandler(AddressOf doSave)))
            Verbs.Add(New DesignerVerb("Chart Properties... ", New EventHandler(AddressOf doPropPages)))
            Verbs.Add(New DesignerVerb("HttpHandler string to clipboard", New EventHandler(AddressOf doHttpHandlerStringToClipboard)))
            Verbs.Add(New DesignerVerb("HttpHandler string to clipboard (tagged)", New EventHandler(AddressOf doHttpHandlerStringToClipboardWithTags)))

            ' Components of other types get the verbs but no image saving or area persistence.
            webchart = Nothing
            If TypeOf (component) Is baseWebChart Then
                webchart = CType(component, baseWebChart)
            End If
        End Sub

        Public Overrides Function GetPersistInnerHtml() As String
            If Not (webchart Is Nothing) Then
                ' Empty built-in areas are dropped and the chart state saved before the base class
                ' serializes the inner HTML, so the markup holds only areas with data.
                webchart._mapAreas.RemoveEmptyAreas()
                webchart.SaveChartState()
            End If
            Dim m As String = MyBase.GetPersistInnerHtml()
            If Not (webchart Is Nothing) Then
                ' Afterwards every built-in area is restored in its fixed slot for further
                ' editing.
                webchart._mapAreas.EnsureAreaOrder()
            End If
            Return m
        End Function

    End Class
End Namespace
