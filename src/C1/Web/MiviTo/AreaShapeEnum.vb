Option Explicit On
Option Strict On 

Namespace C1.Web.MiviTo
    ' Represents the layout of an image map: circle, polygon, rectangle.
    Public Enum AreaShapeEnum
        Rectangle
        Circle
        Polygon
    End Enum

End Namespace
