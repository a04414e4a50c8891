Imports System.Web
Imports System.Web.SessionState
Imports System.IO

Namespace C1.Web.MiviToBase
    Public MustInherit Class baseImageHttpHandler : Implements IHttpHandler, IRequiresSessionState

        Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest

            Dim imgKey As String = SessionIdParameter.GetSessionId(context.Request)

            If imgKey IsNot Nothing Then
                ServeImage(context, ImageTransferMethodEnum.Session, imgKey)
            Else
                imgKey = CacheIdParameter.GetCacheId(context.Request)
                If imgKey IsNot Nothing Then
                    ServeImage(context, ImageTransferMethodEnum.Cache, imgKey)
                Else
                    imgKey = FileIdParameter.GetFileId(context.Request)
                    If imgKey IsNot Nothing Then
                        ServeImage(context, ImageTransferMethodEnum.File, imgKey)
                    End If
                End If
            End If
        End Sub

        ' Writes the image to the response stream.
        Private Sub ServeImage(ByVal context As HttpContext, ByVal method As ImageTransferMethodEnum, ByVal key As String)
            ' Return the image
            Dim buffer As Byte() = Nothing

            Dim bufferKey As String = key + "_ImageBytes"
            Dim hashKey As String = key + "_Hash"

            Dim clearOnServe As Boolean = DeleteParameter.IsDeleteRequested(context.Request)

            If method = ImageTransferMethodEnum.Session Then

                buffer = CType(context.Session(bufferKey), Byte())
                key = CType(context.Session(hashKey), String)

                ' Free up server memory
                ' (Round trips may cause a large image to persist in memory between HTTP Gets)
                If clearOnServe Then
                    Try
                        context.Session.Remove(bufferKey)
                        context.Session.Remove(hashKey)
                    Catch
                    End Try
                End If
            ElseIf method = ImageTransferMethodEnum.Cache Then
                buffer = CType(context.Cache(bufferKey), Byte())
                key = CType(context.Cache(hashKey), String)

                ' Free up server memory
                ' (Round trips may cause a large image to persist in memory between HTTP Gets)
                If clearOnServe Then
                    Try
                        context.Cache.Remove(bufferKey)
                        context.Cache.Remove(hashKey)
                    Catch
                    End Try
                End If
            ElseIf method = ImageTransferMethodEnum.File Then
                Try
                    Dim f As FileInfo = New FileInfo(context.Server.MapPath(key))
                    Dim s As Integer = CInt(f.Length)
                    ' Only images in a chart's temp folder are served or deleted.
                    If s > 0 AndAlso f.Directory.Name + "/" = baseWebChart._tempFolder Then
                        buffer = New Byte(s - 1) {}
                        Dim str As FileStream = f.OpenRead()
                        If str.Read(buffer, 0, s) <> s Then
                            buffer = Nothing
                        End If
                        str.Close()
                        If clearOnServe Then
                            f.Delete()
                        End If
                    End If
                Catch
                    buffer = Nothing
                End Try
            End If

            If buffer IsNot Nothing Then
                context.Response.Clear()

                ' Instruct the browser to cache the image
                If clearOnServe Then
                    ' Cache images on the client for 30 minutes.
                    context.Response.Cache.SetMaxAge(New TimeSpan(0, 30, 0))
                Else
                    ' When clearOnServe is set the image is only requested once
                    ' when caching is turned on the same image is requested constantly
                    context.Response.Cache.SetExpires(Nothing)
                End If

                ' Write the idempotent image buffer surrounding it with http content type.
                context.Response.ContentType = getContentType(key)
                context.Response.BinaryWrite(buffer)
                context.Response.Flush()
            End If
        End Sub

        Public ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
            Get
                Return True
            End Get
        End Property

        Public Function getContentType(ByVal key As String) As String
            Dim i As Integer = key.LastIndexOf("."c)
            If i < 0 Then
                i = 0
            End If

            Dim ext As String = key.Substring(i)

            Select Case ext
                Case ".gif"
                    Return "image/gif"
                Case ".jpg"
                    Return "image/jpeg"
                Case Else
                    Return "image/png"
            End Select
        End Function
    End Class
End Namespace
