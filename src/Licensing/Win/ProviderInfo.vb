Imports System.ComponentModel.Design
Imports System.Reflection
Imports System.Windows.Forms

Namespace Licensing.Win
    Friend Class ProviderInfo

        ''' <summary>
        ''' The About box: product and version of the component's calling assembly, the company,
        ''' the licence state and the product page. No licence key exists, so the state is
        ''' evaluation.
        ''' </summary>
        Friend Shared Sub ShowAboutBox(ByVal designer As ComponentDesigner)
            Dim product As String = LicenseConstants.UnknownValue
            Dim version As String = LicenseConstants.UnknownValue
            Dim provider As ICallingAssemblyProvider = TryCast(designer.Component, ICallingAssemblyProvider)
            If Not provider Is Nothing Then
                Dim calling As [Assembly] = provider.GetCallingAssembly()
                Dim attr As AssemblyProductAttribute = CType(Attribute.GetCustomAttribute(calling, GetType(AssemblyProductAttribute)), AssemblyProductAttribute)
                If Not attr Is Nothing Then
                    product = attr.Product
                End If
                version = calling.GetName().Version.ToString()
            End If

            MessageBox.Show(product + " " + version + ControlChars.CrLf + _
                            LicenseConstants.CompanyName + ControlChars.CrLf + _
                            "License: evaluation (" + LicenseConstants.EvaluationLicenseType + ")" + ControlChars.CrLf + _
                            LicenseConstants.ProductPageUrl, "About " + product)
        End Sub
    End Class
End Namespace
