Imports C1.Win.C1Chart
Imports C1.Web.MiviToBase

Namespace C1.Web.MiviTo

    ''' <summary>
    ''' The designer of MiviTo: its verbs go to the control and to the chart's own dialogs.
    ''' </summary>
    Public Class ChartDesigner
        Inherits baseChartDesigner

        ''' <summary>
        ''' The cast expects the designed component to be a MiviTo, and every verb below reaches the
        ''' control only through it; any other component type makes CType throw
        ''' InvalidCastException.
        ''' </summary>
        Private ReadOnly Property WebChart() As MiviTo
            Get
                Return CType(Component, MiviTo)
            End Get
        End Property

        Protected Overrides ReadOnly Property Filter() As String
            Get
                ' Each pair of parts separated by "|" is a description and its pattern, so the
                ' file dialogs offer chart XML files first and all files second.
                Return "Chart files (*.xml)|*.xml|All files (*.*)|*.*"
            End Get
        End Property

        Protected Overrides Sub loadFromFile(ByVal fn As String)
            WebChart.LoadChartFromFile(fn)
        End Sub

        Protected Overrides Sub saveToFile(ByVal fn As String)
            WebChart.SaveChartToFile(fn)
        End Sub

        Protected Overrides Sub showWizard()
            CType(WebChart.Chart, C1Chart).ShowWizard()
            ' The dialog edits the inner C1Chart directly rather than the control, so ChartChanged
            ' is raised once it returns to report that the chart changed; the same holds after
            ' ShowProperties.
            ChartChanged(Me, EventArgs.Empty)
        End Sub

        Protected Overrides Sub showProperties()
            CType(WebChart.Chart, C1Chart).ShowProperties()
            ChartChanged(Me, EventArgs.Empty)
        End Sub
    End Class

End Namespace
