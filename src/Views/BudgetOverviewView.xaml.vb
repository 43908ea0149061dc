' Draws three ScottPlot charts from a BudgetOverviewViewModel: a donut from labeled values, paired
' planned and actual bars, and a cumulative spend line over dates. When the DataContext changes,
' the view subscribes to the new view model's PropertyChanged, unsubscribes from the old one and
' draws at once. After that, a change to any of the three chart data properties redraws all three
' charts. Each redraw restyles the plots, clears them and rebuilds every plottable from the
' current collections, so nothing from an earlier draw is kept.
Imports System.ComponentModel
Imports System.Windows
Imports Phantom_Planner.ViewModels

Namespace Views

    Public Class BudgetOverviewView

        Public Sub New()
            InitializeComponent()
            ' The handler is attached in the constructor so a view model assigned at any later
            ' time is picked up.
            AddHandler DataContextChanged, AddressOf OnDataContextChanged
        End Sub

        Private Sub OnDataContextChanged(sender As Object,
                                         e As DependencyPropertyChangedEventArgs)
            Dim vm = TryCast(e.NewValue, BudgetOverviewViewModel)
            If vm IsNot Nothing Then
                ' Data that is already present when binding happens raises no PropertyChanged, so
                ' the view draws immediately after subscribing.
                AddHandler vm.PropertyChanged, AddressOf OnVmPropertyChanged
                UpdateCharts(vm)
            End If
            Dim oldVm = TryCast(e.OldValue, BudgetOverviewViewModel)
            If oldVm IsNot Nothing Then
                ' Without this, a replaced view model would keep a reference to this view through
                ' its event and trigger needless redraws.
                RemoveHandler oldVm.PropertyChanged, AddressOf OnVmPropertyChanged
            End If
        End Sub

        Private Sub OnVmPropertyChanged(sender As Object,
                                        e As PropertyChangedEventArgs)
            If e.PropertyName = NameOf(BudgetOverviewViewModel.PieChartData) OrElse
               e.PropertyName = NameOf(BudgetOverviewViewModel.BarChartData) OrElse
               e.PropertyName = NameOf(BudgetOverviewViewModel.SpendOverTimeData) Then
                ' The view model is read from DataContext rather than from sender, so a redraw
                ' always uses the one currently bound.
                Dim vm = TryCast(DataContext, BudgetOverviewViewModel)
                If vm IsNot Nothing Then
                    UpdateCharts(vm)
                End If
            End If
        End Sub

        Private Sub UpdateCharts(vm As BudgetOverviewViewModel)
            ' Styling is applied before drawing on every update, not once.
            StylePlot(PieChart)
            StylePlot(BarChart)
            StylePlot(LineChart)
            UpdatePieChart(vm)
            UpdateBarChart(vm)
            UpdateLineChart(vm)
        End Sub

        Private Shared Sub StylePlot(plot As ScottPlot.WPF.WpfPlot)
            plot.Plot.FigureBackground.Color = ScottPlot.Color.FromHex("#2A2A3C")
            plot.Plot.DataBackground.Color = ScottPlot.Color.FromHex("#2A2A3C")
            plot.Plot.Axes.Color(ScottPlot.Color.FromHex("#CDD6F4"))
        End Sub

        Private Sub UpdatePieChart(vm As BudgetOverviewViewModel)
            PieChart.Plot.Clear()
            ' Null or empty data still clears and refreshes the chart, so old slices do not linger
            ' on screen.
            If vm.PieChartData Is Nothing OrElse vm.PieChartData.Count = 0 Then
                PieChart.Refresh()
                Return
            End If

            Dim values = vm.PieChartData.Select(Function(s) s.Value).ToArray()
            Dim labels = vm.PieChartData.Select(Function(s) s.Label).ToArray()

            Dim slices As New List(Of ScottPlot.PieSlice)
            Dim colors = New ScottPlot.Color() {
                ScottPlot.Color.FromHex("#CBA6F7"),
                ScottPlot.Color.FromHex("#94E2D5"),
                ScottPlot.Color.FromHex("#F38BA8"),
                ScottPlot.Color.FromHex("#FAB387"),
                ScottPlot.Color.FromHex("#89B4FA"),
                ScottPlot.Color.FromHex("#A6E3A1"),
                ScottPlot.Color.FromHex("#F9E2AF"),
                ScottPlot.Color.FromHex("#B4BEFE")
            }

            ' Colors cycle by index modulo the eight entries, so the ninth slice (i = 8) reuses
            ' the first color.
            For i = 0 To values.Length - 1
                slices.Add(New ScottPlot.PieSlice() With {
                    .Value = values(i),
                    .Label = labels(i),
                    .FillColor = colors(i Mod colors.Length)
                })
                slices(slices.Count - 1).LabelFontColor = ScottPlot.Color.FromHex("#FFFFFF")
            Next

            Dim pie = PieChart.Plot.Add.Pie(slices)
            ' Hollows the pie into a donut whose hole is half the radius.
            pie.DonutFraction = 0.5
            PieChart.Plot.Axes.Frameless()
            PieChart.Plot.HideGrid()
            PieChart.Refresh()
        End Sub

        Private Sub UpdateBarChart(vm As BudgetOverviewViewModel)
            BarChart.Plot.Clear()
            If vm.BarChartData Is Nothing OrElse vm.BarChartData.Count = 0 Then
                BarChart.Refresh()
                Return
            End If

            ' Categories are the positions 0, 1, 2 and so on. For category 2, the planned bar is
            ' centred at 1.85 and spans 1.70 to 2.00, and the actual bar is centred at 2.15 and
            ' spans 2.00 to 2.30, so the pair meets at the integer.
            Dim categories = Enumerable.Range(0, vm.BarChartData.Count).Select(Function(i) CDbl(i)).ToArray()
            Dim planned = vm.BarChartData.Select(Function(b) b.Planned).ToArray()
            Dim actual = vm.BarChartData.Select(Function(b) b.Actual).ToArray()

            Dim plannedBars As New List(Of ScottPlot.Bar)
            Dim actualBars As New List(Of ScottPlot.Bar)

            For i = 0 To categories.Length - 1
                plannedBars.Add(New ScottPlot.Bar() With {
                    .Position = categories(i) - 0.15,
                    .Value = planned(i),
                    .FillColor = ScottPlot.Color.FromHex("#CBA6F7"),
                    .Size = 0.3
                })
                actualBars.Add(New ScottPlot.Bar() With {
                    .Position = categories(i) + 0.15,
                    .Value = actual(i),
                    .FillColor = ScottPlot.Color.FromHex("#94E2D5"),
                    .Size = 0.3
                })
            Next

            ' Each series is added as its own plottable.
            BarChart.Plot.Add.Bars(plannedBars.ToArray())
            BarChart.Plot.Add.Bars(actualBars.ToArray())

            Dim labels = vm.BarChartData.Select(Function(b) b.Label).ToArray()
            ' Manual ticks place each label at the integer centre of its category, between its two
            ' bars, in place of numeric ticks.
            Dim ticks As New List(Of ScottPlot.Tick)
            For i = 0 To labels.Length - 1
                ticks.Add(New ScottPlot.Tick(categories(i), labels(i)))
            Next
            BarChart.Plot.Axes.Bottom.TickGenerator =
                New ScottPlot.TickGenerators.NumericManual(ticks.ToArray())
            BarChart.Plot.Axes.Bottom.TickLabelStyle.Rotation = 30
            BarChart.Refresh()
        End Sub

        Private Sub UpdateLineChart(vm As BudgetOverviewViewModel)
            LineChart.Plot.Clear()
            If vm.SpendOverTimeData Is Nothing OrElse vm.SpendOverTimeData.Count = 0 Then
                LineChart.Refresh()
                Return
            End If

            ' Dates become OLE Automation doubles, the numeric form that the date-time bottom axis
            ' reads.
            Dim dates = vm.SpendOverTimeData.Select(Function(p) p.PointDate.ToOADate()).ToArray()
            Dim values = vm.SpendOverTimeData.Select(Function(p) p.CumulativeAmount).ToArray()

            Dim scatter = LineChart.Plot.Add.Scatter(dates, values)
            scatter.Color = ScottPlot.Color.FromHex("#F38BA8")
            scatter.LineWidth = 2

            LineChart.Plot.Axes.DateTimeTicksBottom()
            ' The label color is set after switching the bottom axis to date ticks, so it applies
            ' to the axis actually in use.
            LineChart.Plot.Axes.Bottom.TickLabelStyle.ForeColor =
                ScottPlot.Color.FromHex("#CDD6F4")
            LineChart.Refresh()
        End Sub

    End Class

End Namespace
