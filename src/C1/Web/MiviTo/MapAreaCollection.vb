Imports System.Drawing
Imports C1.Web.MiviToBase

Namespace C1.Web.MiviTo

    ''' <summary>
    ''' The map areas of a MiviTo: the built-in areas in their fixed order, then custom ones.
    ''' </summary>
    Public Class MapAreaCollection
        Inherits baseMapAreaCollection

        Private Shared _chartAreaNames As String() = Nothing

        Protected Overrides Sub Insert(ByVal i As Integer, ByVal name As String)
            List.Insert(i, New MapArea(name))
        End Sub

        ''' <summary>
        ''' Lays the inner chart out at the control's size, so the areas match the image even when
        ''' a stored image is reused.
        ''' </summary>
        Protected Overrides Sub RedrawChart()
            Chart.Chart.Size = New Size(CInt(Chart.Width.Value), CInt(Chart.Height.Value))
        End Sub

        Friend Overrides Function GetAreaNames() As String()
            If _chartAreaNames Is Nothing Then
                Dim names As New System.Collections.Generic.List(Of String)(MyBase.GetAreaNames())
                names.AddRange(New String() {"PlotArea", "AxisX", "AxisY", "AxisY2"})
                _chartAreaNames = names.ToArray()
            End If
            Return _chartAreaNames
        End Function

        Public Function GetByName(ByVal name As String) As MapArea
            Return CType(getByString(name), MapArea)
        End Function
    End Class

End Namespace
