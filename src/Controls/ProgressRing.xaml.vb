' Draws a circular progress arc for a 0–100 percentage, with an optional percentage label. Changes
' to Progress, StrokeWidth or ShowPercentage, as well as Loaded and SizeChanged, all lead into
' UpdateArc. UpdateArc rebuilds the arc geometry from scratch each time, using the control's
' current actual size. The arc starts at twelve o'clock and runs clockwise. It is inset by half
' the stroke width so the stroke stays within the square set by the smaller of width and height.
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes

Namespace Controls
Public Class ProgressRing
    Inherits UserControl

    Public Shared ReadOnly ProgressProperty As DependencyProperty =
        DependencyProperty.Register("Progress", GetType(Double), GetType(ProgressRing),
            New PropertyMetadata(0.0, AddressOf OnProgressChanged))

    Public Shared ReadOnly StrokeWidthProperty As DependencyProperty =
        DependencyProperty.Register("StrokeWidth", GetType(Double), GetType(ProgressRing),
            New PropertyMetadata(3.0, AddressOf OnProgressChanged))

    Public Shared ReadOnly ShowPercentageProperty As DependencyProperty =
        DependencyProperty.Register("ShowPercentage", GetType(Boolean), GetType(ProgressRing),
            New PropertyMetadata(True, AddressOf OnProgressChanged))

    Public Property Progress As Double
        Get
            Return CDbl(GetValue(ProgressProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(ProgressProperty, value)
        End Set
    End Property

    Public Property StrokeWidth As Double
        Get
            Return CDbl(GetValue(StrokeWidthProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(StrokeWidthProperty, value)
        End Set
    End Property

    Public Property ShowPercentage As Boolean
        Get
            Return CBool(GetValue(ShowPercentageProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(ShowPercentageProperty, value)
        End Set
    End Property

    Private Shared Sub OnProgressChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim control As ProgressRing = CType(d, ProgressRing)
        control.UpdateArc()
    End Sub

    Public Sub New()
        InitializeComponent()
        ' Property callbacks can fire before layout, while ActualWidth is still 0 and UpdateArc
        ' returns early, so these two events redraw once a real size exists.
        AddHandler Me.Loaded, Sub(s, e) UpdateArc()
        AddHandler Me.SizeChanged, Sub(s, e) UpdateArc()
    End Sub

    Private Sub UpdateArc()
        Dim arcShape As Path = CType(FindName("ArcPath"), Path)
        Dim percentLabel As TextBlock = CType(FindName("PercentText"), TextBlock)

        If arcShape Is Nothing Then Return

        ' Out-of-range values are only clamped for drawing: 150 draws as 100 and -5 as 0, while
        ' the Progress property keeps its raw value.
        Dim clampedProgress As Double = Math.Max(0, Math.Min(100, Progress))
        Dim diameter As Double = Math.Min(ActualWidth, ActualHeight)

        If diameter <= 0 Then Return

        ' Taking off the stroke width keeps the centred stroke inside the diameter. A 40 px
        ' control with a 4 px stroke gets radius 18 about the centre (20, 20).
        Dim radius As Double = (diameter - StrokeWidth) / 2
        Dim centerX As Double = diameter / 2
        Dim centerY As Double = diameter / 2

        If percentLabel IsNot Nothing Then
            ' The label is set before the zero check, so 0% still shows text while the arc is
            ' cleared. CInt rounds rather than truncates, so 99.6 shows as 100%.
            percentLabel.Text = If(ShowPercentage, $"{CInt(clampedProgress)}%", String.Empty)
        End If

        If clampedProgress <= 0 Then
            arcShape.Data = Nothing
            Return
        End If

        Dim sweepAngle As Double = (clampedProgress / 100.0) * 360.0
        ' A full 360° sweep would put the end point on the start point, and an ArcSegment between
        ' identical points draws nothing, so 100% is drawn as 359.99°.
        If sweepAngle >= 360.0 Then sweepAngle = 359.99

        ' -90° is the top of the circle because screen y grows downward. For example, 25% sweeps
        ' 90° and ends at 0°, the rightmost point (38, 20) of a 40 px ring with radius 18.
        Dim startAngle As Double = -90.0
        Dim endAngle As Double = startAngle + sweepAngle

        Dim startRad As Double = startAngle * Math.PI / 180.0
        Dim endRad As Double = endAngle * Math.PI / 180.0

        Dim startPoint As New Point(centerX + radius * Math.Cos(startRad),
                                     centerY + radius * Math.Sin(startRad))
        Dim endPoint As New Point(centerX + radius * Math.Cos(endRad),
                                   centerY + radius * Math.Sin(endRad))

        ' The large-arc flag chooses between the two arcs joining the same end points. Past 180°,
        ' as at 75% (270°), the longer arc is the one needed.
        Dim isLargeArc As Boolean = sweepAngle > 180.0
        Dim arcSize As New Size(radius, radius)

        Dim figure As New PathFigure()
        figure.StartPoint = startPoint
        figure.IsClosed = False

        Dim segment As New ArcSegment()
        segment.Point = endPoint
        segment.Size = arcSize
        segment.IsLargeArc = isLargeArc
        segment.SweepDirection = SweepDirection.Clockwise

        figure.Segments.Add(segment)

        Dim arcGeometry As New PathGeometry()
        arcGeometry.Figures.Add(figure)
        arcShape.Data = arcGeometry
    End Sub
End Class
End Namespace
