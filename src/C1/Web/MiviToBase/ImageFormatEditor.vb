Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports System.Windows.Forms.Design

Namespace C1.Web.MiviToBase

    ''' <summary>
    ''' Drop-down editor of the chart image format: GIF, JPEG or PNG.
    ''' </summary>
    Friend Class ImageFormatEditor
        Inherits UITypeEditor

        ''' <summary>
        ''' The order matches the list items "GIF", "JPEG" and "PNG", so the same index maps a
        ''' format to its item and an item back to its format.
        ''' </summary>
        Private Shared _formats As ImageFormat() = New ImageFormat() {ImageFormat.Gif, ImageFormat.Jpeg, ImageFormat.Png}

        Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
            Return UITypeEditorEditStyle.DropDown
        End Function

        Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
            Dim service As IWindowsFormsEditorService = Nothing
            If Not provider Is Nothing Then
                service = CType(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)
            End If
            ' Without the editor service, as when no provider is given, the value comes back
            ' unchanged.
            If service Is Nothing Then
                Return value
            End If

            Dim list As New ListBox()
            list.BorderStyle = System.Windows.Forms.BorderStyle.None
            list.Items.AddRange(New Object() {"GIF", "JPEG", "PNG"})
            ' Array.IndexOf compares with Equals. A value that is none of the three formats gives
            ' -1, so nothing is selected.
            list.SelectedIndex = Array.IndexOf(_formats, value)
            ' DropDownControl blocks until CloseDropDown is called, so a click on an item ends the
            ' edit.
            AddHandler list.Click, Sub(sender As Object, e As EventArgs) service.CloseDropDown()
            service.DropDownControl(list)

            ' If the drop-down is closed with nothing selected, the original value is kept.
            If list.SelectedIndex >= 0 Then
                Return _formats(list.SelectedIndex)
            End If
            Return value
        End Function
    End Class

End Namespace
