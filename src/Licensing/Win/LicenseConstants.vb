' Holds fixed strings for the licensing code: license type markers, display text, a config file
' name, product and license identifiers, web page addresses, a mail query fragment and platform
' names. The class has no methods or state, and Friend limits the constants to this assembly.
#Region "Imports"
Imports System.ComponentModel
Imports System.Security.Cryptography
#End Region

Namespace Licensing.Win
    Friend Class LicenseConstants
#Region " Helper Members "

#Region " Constants "

        ' License type markers
        Friend Const EvaluationLicenseType As String = "eval"
        ''' <summary>
        ''' License type markers are short lowercase strings, so any comparison against them depends
        ''' on this exact text.
        ''' </summary>
        Friend Const InternalLicenseType As String = "int"

        ' PM Strings
        Friend Const CompanyName As String = "Vendor Software LLC"
        Friend Const UnknownValue As String = "(unknown)"

        ' .NET app config name
        Friend Const VisualStudioConfigFile As String = "devenv.exe.config"

        ''' <summary>
        ''' Const values are compiled into each caller, so changing a GUID here requires rebuilding
        ''' every use in the assembly.
        ''' </summary>
        Friend Const ProductGuid As String = "724E8A91-AF12-4a3b-9AEB-EF89612E692E"

        Friend Const ProductId As String = "1"

        'Email
        Friend Const MailSubjectQuery As String = "?subject="

        Friend Const LicensesKeyName As String = "Licenses"
        Friend Const HomePageUrl As String = "http://www.vendor.example/default.aspx"
        Friend Const DownloadPageUrl As String = "http://www.vendor.example/Download.aspx?DownloadCode=1"
        Friend Const ProductPageUrl As String = "http://www.vendor.example/pages.aspx?pagesid=52"
        Friend Const StoreUrl As String = "http://store.vendor.example/"
        Friend Const ResellersPageUrl As String = "http://www.vendor.example/resellers.aspx?ResellerCode=1"
        Friend Const ProductInfoPageUrl As String = "http://www.vendor.example/pages.aspx?pagesID=31"
        Friend Const SupportPageUrl As String = "http://www.vendor.example/Support.aspx?SupportCode=1"
        Friend Const UserPageUrl As String = "http://www.vendor.example/userpage/DesktopDefault.aspx?tabindex=0&tabsubindex=2&tabid=9"
        Friend Const OrderPageUrl As String = "http://www.vendor.example/pages.aspx?pagesid=60"
        ''' <summary>
        ''' The user page and downloads addresses differ only in tabsubindex, 2 versus 3.
        ''' </summary>
        Friend Const UserDownloadsPageUrl As String = "http://www.vendor.example/userpage/DesktopDefault.aspx?tabindex=0&tabsubindex=3&tabid=9"

        Friend Const LicenseGuid As String = "21B11D57-9478-420e-A2B2-4C6AAEF98E46"
        Friend Const SecondaryGuid As String = "08F7D405-7096-4b5f-A288-F749B8C83E6A"

        Friend Const DotNetName As String = ".NET"
        Friend Const AspNetName As String = "ASP.NET"

#End Region

#End Region
    End Class
End Namespace
