Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO

Namespace C1.Web.MiviToBase

    ''' <summary>
    ''' Encodes chart images: es to bytes in any format, et to a JPEG file, both at a JPEG quality.
    ''' </summary>
    Friend Class ImageSaver

        Public Shared Sub es(ByVal image As System.Drawing.Image, ByRef bytes As Byte(), ByVal format As ImageFormat, ByVal quality As Integer)
            Using stream As New MemoryStream()
                ' Only JPEG goes through the explicit encoder, so quality affects JPEG alone;
                ' every other format ignores it.
                If format.Equals(ImageFormat.Jpeg) Then
                    image.Save(stream, JpegCodec(), QualityParameters(quality))
                Else
                    image.Save(stream, format)
                End If
                ' bytes is assigned only after the save succeeds. If Save throws, the caller's
                ' array stays as it was passed in.
                bytes = stream.ToArray()
            End Using
        End Sub

        Public Shared Sub et(ByVal image As System.Drawing.Image, ByVal path As String, ByVal quality As Integer)
            ' The file is always written as JPEG at the given quality, whatever extension path
            ' has.
            image.Save(path, JpegCodec(), QualityParameters(quality))
        End Sub

        Private Shared Function JpegCodec() As ImageCodecInfo
            For Each codec As ImageCodecInfo In ImageCodecInfo.GetImageEncoders()
                ' An encoder is matched by the format GUID, and the first one found is used.
                If codec.FormatID.Equals(ImageFormat.Jpeg.Guid) Then
                    Return codec
                End If
            Next
            Return Nothing
        End Function

        Private Shared Function QualityParameters(ByVal quality As Integer) As EncoderParameters
            Dim parameters As New EncoderParameters(1)
            ' The quality parameter of Encoder.Quality must be a Long, so the Integer is widened;
            ' the usual range is 0 to 100.
            parameters.Param(0) = New EncoderParameter(Encoder.Quality, CLng(quality))
            Return parameters
        End Function
    End Class

End Namespace
