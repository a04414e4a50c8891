Imports System.Drawing

Namespace C1.Web.MiviToBase

    Friend Class ChartHelpers
        Public Const DegToRad As Double = Math.PI / 180

        Public Shared Function IsNothingOrEmpty(ByVal text As String) As Boolean
            Return text Is Nothing OrElse text.Length = 0
        End Function

        Public Shared Function RoundToInt(ByVal value As Double) As Integer
            Return CInt(Math.Round(value))
        End Function

        Public Shared Function RoundAbs(ByVal value As Double) As Integer
            Return RoundToInt(Math.Abs(value))
        End Function

        ''' <summary>
        ''' The pie-wedge polygon: the centre, then points along the arc of the ellipse with radii rx
        ''' and ry from start through start + sweep (degrees, clockwise from +X), both ends included.
        ''' </summary>
        Public Shared Function DivideEllipse(ByVal centre As Point, ByVal start As Integer, ByVal sweep As Integer, ByVal rx As Integer, ByVal ry As Integer) As Point()
            Dim steps As Integer = Math.Max(1, CInt(Math.Ceiling(Math.Abs(sweep) / 10.0)))
            Dim points(steps + 1) As Point
            points(0) = centre
            For i As Integer = 0 To steps
                Dim angle As Double = (start + sweep * i / steps) * DegToRad
                points(i + 1) = New Point(centre.X + RoundToInt(rx * Math.Cos(angle)), centre.Y + RoundToInt(ry * Math.Sin(angle)))
            Next
            Return points
        End Function
    End Class

End Namespace
