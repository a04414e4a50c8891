Namespace C1.Web.MiviTo
    ''' <summary>
    ''' Serves the images of MiviTo controls; web.config maps MiviToImage.aspx to it.
    ''' </summary>
    Public Class ImageHttpHandler
        Inherits MiviToBase.baseImageHttpHandler
    End Class
End Namespace
