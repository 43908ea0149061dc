Imports Phantom_Planner.Models.Enums

Namespace Helpers

    ''' <summary>
    ''' Utility for mapping between DateTime values and pixel X positions
    ''' on the Gantt timeline, given a date range and zoom level.
    ''' </summary>
    Public Class TimelineScaleHelper

        Private _startDate As Date
        Private _endDate As Date
        Private _viewportWidthPixels As Double
        Private _scaleMode As ScaleMode
        Private _zoomLevel As Double = 1.0

        ''' <summary>First date on the timeline (inclusive).</summary>
        Public Property StartDate As Date
            Get
                Return _startDate
            End Get
            Set(value As Date)
                _startDate = value
            End Set
        End Property

        ''' <summary>Last date on the timeline (inclusive).</summary>
        Public Property EndDate As Date
            Get
                Return _endDate
            End Get
            Set(value As Date)
                _endDate = value
            End Set
        End Property

        ''' <summary>Visible width of the chart viewport in physical pixels.</summary>
        Public Property ViewportWidthPixels As Double
            Get
                Return _viewportWidthPixels
            End Get
            Set(value As Double)
                _viewportWidthPixels = value
            End Set
        End Property

        ''' <summary>Current display scale (Day, Week, Month, Quarter).</summary>
        Public Property CurrentScaleMode As ScaleMode
            Get
                Return _scaleMode
            End Get
            Set(value As ScaleMode)
                _scaleMode = value
            End Set
        End Property

        ''' <summary>User zoom multiplier. 1.0 = 100%, 0.25 = 25%, 4.0 = 400%.</summary>
        Public Property ZoomLevel As Double
            Get
                Return _zoomLevel
            End Get
            Set(value As Double)
                ' Values outside 0.25 to 4.0 are pulled to the nearest bound rather than rejected,
                ' so reading ZoomLevel back may not return what was assigned.
                If value < 0.25 Then value = 0.25
                If value > 4.0 Then value = 4.0
                _zoomLevel = value
            End Set
        End Property

        ''' <summary>Total span in days between StartDate and EndDate.</summary>
        Public ReadOnly Property TotalDays As Double
            Get
                ' An empty or inverted range counts as one day, so TotalWidth never drops to zero
                ' or below.
                If _endDate <= _startDate Then Return 1
                Return (_endDate - _startDate).TotalDays
            End Get
        End Property

        ''' <summary>
        ''' Pixels allocated per day at the current ScaleMode and ZoomLevel.
        ''' Base values tuned to typical Gantt scales.
        ''' </summary>
        Public ReadOnly Property PixelsPerDay As Double
            Get
                Dim basePpd As Double

                Select Case _scaleMode
                    Case ScaleMode.Day
                        basePpd = 40.0
                    Case ScaleMode.Week
                        basePpd = 16.0
                    Case ScaleMode.Month
                        basePpd = 4.0
                    Case ScaleMode.Quarter
                        basePpd = 1.5
                    Case Else
                        basePpd = 4.0
                End Select

                ' Zoom scales the base linearly. For example, Week at zoom 2.0 gives 16 × 2 = 32
                ' px per day, so a 30-day range is 960 px wide.
                Return basePpd * _zoomLevel
            End Get
        End Property

        ''' <summary>Total width in world pixels at the current ScaleMode and ZoomLevel.</summary>
        Public ReadOnly Property TotalWidth As Double
            Get
                Return TotalDays * PixelsPerDay
            End Get
        End Property

        ''' <summary>Converts a Date to a world X pixel offset, clamped to the timeline range.</summary>
        Public Function DateToX(d As Date) As Double
            ' Dates outside the range are clamped to the edges. XToDate has no such clamp, so the
            ' two are inverses only inside the range.
            If d < _startDate Then Return 0
            If d > _endDate Then Return TotalWidth

            Dim daysFromStart As Double = (d - _startDate).TotalDays
            Return daysFromStart * PixelsPerDay
        End Function

        ''' <summary>Converts a world X pixel offset back to a Date.</summary>
        Public Function XToDate(x As Double) As Date
            If PixelsPerDay = 0 Then Return _startDate

            Dim daysFromStart As Double = x / PixelsPerDay
            Return _startDate.AddDays(daysFromStart)
        End Function

        ''' <summary>Returns every tick boundary (label) between StartDate and EndDate, inclusive.</summary>
        Public Function GetTickDates() As List(Of Date)
            Dim ticks As New List(Of Date)()
            ' The first tick is aligned at or before StartDate, so the list can start before
            ' StartDate; DateToX draws that tick at 0.
            Dim cursor As Date = GetFirstTick(_startDate)

            While cursor <= _endDate
                ticks.Add(cursor)
                cursor = GetNextTick(cursor)
            End While

            Return ticks
        End Function

        ''' <summary>Returns every major divider boundary (line) between StartDate and EndDate, inclusive.</summary>
        Public Function GetMajorTickDates() As List(Of Date)
            Dim majorTicks As New List(Of Date)()
            Dim cursor As Date = GetFirstMajorTick(_startDate)

            While cursor <= _endDate
                majorTicks.Add(cursor)
                cursor = GetNextMajorTick(cursor)
            End While

            Return majorTicks
        End Function

        ''' <summary>Returns the first tick boundary at or before the given date for the current ScaleMode.</summary>
        Private Function GetFirstTick(d As Date) As Date
            Select Case _scaleMode
                Case ScaleMode.Day
                    Return d.Date
                Case ScaleMode.Week
                    ' DayOfWeek counts Sunday as 0. Shifting by one and wrapping sends Sunday back
                    ' six days and Wednesday back two, so every week starts on Monday.
                    Dim dow As Integer = CInt(d.DayOfWeek) - 1
                    If dow < 0 Then dow += 7
                    Return d.Date.AddDays(-dow) ' Aligns to Monday (0)
                Case ScaleMode.Month
                    Return New Date(d.Year, d.Month, 1)
                Case ScaleMode.Quarter
                    ' Integer division finds the quarter's first month. For August, (8 - 1) \ 3 =
                    ' 2, and 2 × 3 + 1 = 7, which is July.
                    Dim qStart As Integer = ((d.Month - 1) \ 3) * 3 + 1
                    Return New Date(d.Year, qStart, 1)
                Case Else
                    Return d.Date
            End Select
        End Function

        Private Function GetNextTick(d As Date) As Date
            Select Case _scaleMode
                Case ScaleMode.Day : Return d.AddDays(1)
                Case ScaleMode.Week : Return d.AddDays(7)
                ' Month and quarter ticks start on the 1st, so AddMonths keeps them on the 1st.
                Case ScaleMode.Month : Return d.AddMonths(1)
                Case ScaleMode.Quarter : Return d.AddMonths(3)
                Case Else : Return d.AddDays(1)
            End Select
        End Function

        Private Function GetFirstMajorTick(d As Date) As Date
            Select Case _scaleMode
                ' Major lines fall on month starts for Day and Week, and on year starts for Month
                ' and Quarter. The first one can fall before StartDate.
                Case ScaleMode.Day : Return New Date(d.Year, d.Month, 1)
                Case ScaleMode.Week : Return New Date(d.Year, d.Month, 1)
                Case ScaleMode.Month : Return New Date(d.Year, 1, 1)
                Case ScaleMode.Quarter : Return New Date(d.Year, 1, 1)
                Case Else : Return New Date(d.Year, d.Month, 1)
            End Select
        End Function

        Private Function GetNextMajorTick(d As Date) As Date
            Select Case _scaleMode
                Case ScaleMode.Day : Return d.AddMonths(1)
                Case ScaleMode.Week : Return d.AddMonths(1)
                Case ScaleMode.Month : Return d.AddYears(1)
                Case ScaleMode.Quarter : Return d.AddYears(1)
                Case Else : Return d.AddMonths(1)
            End Select
        End Function

        Public Function GetTickLabel(d As Date) As String
            Select Case _scaleMode
                ' Month names come from the current culture, because no format provider is passed.
                Case ScaleMode.Day : Return d.ToString("dd")
                Case ScaleMode.Week : Return d.ToString("MMM dd")
                Case ScaleMode.Month : Return d.ToString("MMM")
                ' For October, (10 - 1) \ 3 + 1 gives "Q4".
                Case ScaleMode.Quarter : Return $"Q{(d.Month - 1) \ 3 + 1}"
                Case Else : Return d.ToString("MMM dd")
            End Select
        End Function

        Public Function GetMajorTickLabel(d As Date) As String
            Select Case _scaleMode
                Case ScaleMode.Day : Return d.ToString("MMMM yyyy")
                Case ScaleMode.Week : Return d.ToString("MMMM yyyy")
                Case ScaleMode.Month : Return d.ToString("yyyy")
                Case ScaleMode.Quarter : Return d.ToString("yyyy")
                Case Else : Return d.ToString("MMMM yyyy")
            End Select
        End Function

    End Class

End Namespace
