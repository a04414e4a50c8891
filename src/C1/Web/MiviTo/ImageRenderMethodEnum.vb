Namespace C1.Web.MiviTo

    ''' <summary>
    '''  Specifies how the Web client requests the image.
    ''' </summary>
    Public Enum ImageRenderMethodEnum

        ''' <summary>
        ''' Flat file storage
        ''' </summary>
        File

        ''' <summary>
        ''' Generates html that embeds an HttpHandler whose source redirects binary 
        ''' stream of fetched image.
        ''' </summary>
        HttpHandler

        ''' <summary>
        ''' Instruct browser to load chart control by calling Response.BinaryWrite
        ''' </summary>
        BinaryWrite

        ''' <summary>
        ''' Generate html that redirects to a an Asp.net page
        ''' </summary>
        AspPage

        ''' <summary>
        '''  Programmatically fetch the url using the ImageId.
        ''' </summary>
        Manual

    End Enum

    ''' <summary>
    '''  Values describe where re-dimensioned images are stored or if they remain on the server to be referenced
    '''  by the browser.
    ''' </summary>
    Public Enum ImageTransferMethodEnum

        ''' <summary>
        '''  Images are stored in Session object and transferred in the response stream.
        ''' </summary>
        Session

        ''' <summary>
        '''  Images are stored in Application object and transferred in the response stream.
        ''' </summary>
        Cache

        ''' <summary>
        '''  File refered to by "Request.ApplicationPath + \temp" is created on web server.
        ''' </summary>
        File

        ''' <summary>
        '''  Dimensioned images stremed internally (in ASP.NET pipeline).
        ''' </summary>
        None
    End Enum

End Namespace

Namespace C1.Web.MiviToBase

    ''' <summary>
    '''  Specifies if the GUID should be created once or each time on 
    '''  Redraw.
    ''' </summary>
    Friend Enum ImageIdGenerationEnum

        ''' <summary>
        ''' Generate Guid once in constructor
        ''' </summary>
        Unique

        ''' <summary>
        ''' Generate Guid each time
        ''' </summary>
        Application

    End Enum

    ''' <summary>
    '''  Specifies how the Web client requests the image.
    ''' </summary>
    Friend Enum ImageRenderMethodEnum

        ''' <summary>
        ''' Flat file storage
        ''' </summary>
        File

        ''' <summary>
        ''' Generates html that embeds an HttpHandler whose source redirects binary 
        ''' stream of fetched image.
        ''' </summary>
        HttpHandler

        ''' <summary>
        ''' Instruct browser to load chart control by calling Response.BinaryWrite
        ''' </summary>
        BinaryWrite

        ''' <summary>
        ''' Generate html that redirects to a an Asp.net page
        ''' </summary>
        AspPage

        ''' <summary>
        '''  Programmatically fetch the url using the ImageId.
        ''' </summary>
        Manual

    End Enum

    ''' <summary>
    '''  Values describe where re-dimensioned images are stored or if they remain on the server to be referenced
    '''  by the browser.
    ''' </summary>
    Friend Enum ImageTransferMethodEnum

        ''' <summary>
        '''  Images are stored in Session object and transferred in the response stream.
        ''' </summary>
        Session

        ''' <summary>
        '''  Images are stored in Application object and transferred in the response stream.
        ''' </summary>
        Cache

        ''' <summary>
        '''  File refered to by "Request.ApplicationPath + \temp" is created on web server.
        ''' </summary>
        File

        ''' <summary>
        '''  Dimensioned images stremed internally (in ASP.NET pipeline).
        ''' </summary>
        None
    End Enum

    ''' <summary>
    ''' No values are given, so Primary is 0, Secondary is 1 and Tertiary is 2. An unset LookupMode
    ''' field or variable therefore reads as Primary.
    ''' </summary>
    Friend Enum LookupMode
        ''' <summary>
        ''' Inserting or reordering members changes the numbers of the members after it. That alters
        ''' the meaning of any value already stored or compared as an integer.
        ''' </summary>
        Primary
        Secondary
        Tertiary
        rect = Primary
        circle = Secondary
        poly = Tertiary
        TotalImage = rect
        PolyTransformRect = rect
        PolyCoordOffset = poly
    End Enum

End Namespace
