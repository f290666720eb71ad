' Stand-in for the LiveCharts.Wpf package, which no registry here serves (see the README). It holds
' only the members LorleTro calls. CartesianChart draws each LineSeries' points as one polyline in
' its area, scaled by its first X and Y axes' MinValue and MaxValue: no labels, tooltips or
' animation.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Media

Namespace LiveCharts
    Public Class ChartValues(Of T)
        Inherits List(Of T)
    End Class
End Namespace

Namespace LiveCharts.Defaults
    Public Class ObservablePoint
        Public Property X As Double
        Public Property Y As Double
    End Class
End Namespace

Namespace LiveCharts.Wpf
    Public Class DefaultGeometries
        Public Shared ReadOnly None As Geometry = Nothing
    End Class

    Public Class Separator
        Public Property [Step] As Double
        Public Property StrokeThickness As Double
    End Class

    Public Class Axis
        ''' <summary>
        ''' Both bounds start at 0 here and are never fitted to the data, unlike LiveCharts, where
        ''' an unset NaN bound scales automatically.
        ''' </summary>
        Public Property MinValue As Double
        Public Property MaxValue As Double
        Public Property Title As String
        Public Property Foreground As Brush
        Public Property FontSize As Double
        Public Property FontFamily As FontFamily
        Public Property LabelsRotation As Double
        Public Property Labels As IList(Of String)
        Public Property LabelFormatter As Func(Of Double, String)
        Public Property Separator As Separator
    End Class

    Public Class LineSeries
        Public Property Values As IEnumerable(Of Defaults.ObservablePoint)
        Public Property Stroke As Brush
        Public Property Fill As Brush
        Public Property StrokeThickness As Double
        Public Property LineSmoothness As Double
        Public Property PointGeometry As Geometry
    End Class

    Public Class CartesianChart
        Inherits FrameworkElement

        Public ReadOnly Property Series As New ObservableCollection(Of LineSeries)
        Public ReadOnly Property AxisX As New ObservableCollection(Of Axis)
        Public ReadOnly Property AxisY As New ObservableCollection(Of Axis)
        Public Property DisableAnimations As Boolean
        Public Property Hoverable As Boolean
        Public Property DataTooltip As Object

        Public Sub New()
            AddHandler Series.CollectionChanged, Sub() InvalidateVisual()
            AddHandler AxisX.CollectionChanged, Sub() InvalidateVisual()
            AddHandler AxisY.CollectionChanged, Sub() InvalidateVisual()
        End Sub

        Protected Overrides Sub OnRender(dc As DrawingContext)
            If AxisX.Count = 0 OrElse AxisY.Count = 0 Then Return
            Dim x As Axis = AxisX(0)
            Dim y As Axis = AxisY(0)
            For Each line As LineSeries In Series
                Dim geometry As New StreamGeometry()
                Using context As StreamGeometryContext = geometry.Open()
                    Dim first As Boolean = True
                    For Each p As Defaults.ObservablePoint In line.Values
                        Dim pt As New Point((p.X - x.MinValue) / (x.MaxValue - x.MinValue) * ActualWidth,
                                            (1 - (p.Y - y.MinValue) / (y.MaxValue - y.MinValue)) * ActualHeight)
                        If first Then
                            context.BeginFigure(pt, False, False)
                            first = False
                        Else
                            ' Points join by straight segments, and Fill, LineSmoothness and
                            ' PointGeometry are ignored, whereas LiveCharts curves the line by
                            ' LineSmoothness, fills beneath it with Fill and marks each point.
                            context.LineTo(pt, True, False)
                        End If
                    Next
                End Using
                dc.DrawGeometry(Nothing, New Pen(line.Stroke, line.StrokeThickness), geometry)
            Next
        End Sub
    End Class
End Namespace
