' STAND-IN for ScottPlot.WPF's WpfPlot control (the package ScottPlot.WPF is not served). It
' renders its ScottPlot.Plot through the served ScottPlot package at the control's current size
' and shows the image; it redraws when its size changes. Only what Phantom Planner uses is here.

Imports System.IO
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Namespace ScottPlot.WPF

    Public Class WpfPlot
        Inherits Border

        Private ReadOnly _image As New System.Windows.Controls.Image With {.Stretch = Stretch.Fill}

        Public ReadOnly Property Plot As New Global.ScottPlot.Plot()

        Public Sub New()
            Child = _image
            AddHandler SizeChanged, Sub(sender, e) Refresh()
        End Sub

        ''' <summary>Renders the plot at the control's current size and shows it.</summary>
        Public Sub Refresh()
            Dim width = CInt(Math.Floor(ActualWidth))
            Dim height = CInt(Math.Floor(ActualHeight))
            If width < 1 OrElse height < 1 Then Return

            Dim bitmap As New BitmapImage()
            Using stream As New MemoryStream(Plot.GetImageBytes(width, height, Global.ScottPlot.ImageFormat.Png))
                bitmap.BeginInit()
                bitmap.CacheOption = BitmapCacheOption.OnLoad
                bitmap.StreamSource = stream
                bitmap.EndInit()
            End Using
            bitmap.Freeze()
            _image.Source = bitmap
        End Sub
    End Class

End Namespace
