Namespace C1.Web.MiviTo
    ''' <summary>
    ''' Holds the chart state of a MiviTo in its markup.
    ''' </summary>
    Public Class Serializer
        Inherits MiviToBase.baseSerializer
    End Class
End Namespace
