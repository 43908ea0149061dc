' STAND-IN for QuestPDF's layout elements (see Document.vb): containers, text, columns, tables
' and horizontal rules, with only the members that Phantom Planner's ReportService calls. Every
' element is laid out for a width into slices, the pieces that a page break may fall between.

Imports SkiaSharp

Namespace Global.QuestPDF.Infrastructure

    Public Enum LicenseType
        Community
    End Enum

    ''' <summary>A text style. Each method returns a changed copy.</summary>
    Public Class TextStyle
        Friend Shared ReadOnly [Default] As New TextStyle()

        Friend Property Size As Single = 12

        Public Function FontSize(value As Single) As TextStyle
            Return New TextStyle With {.Size = value}
        End Function
    End Class

    ''' <summary>A piece of laid-out content: its height, and how to draw it at a left and top.</summary>
    Friend Class Slice
        Public Sub New(height As Single, draw As Action(Of SKCanvas, Single, Single))
            Me.Height = height
            Me.Draw = draw
        End Sub

        Public ReadOnly Property Height As Single
        Public ReadOnly Property Draw As Action(Of SKCanvas, Single, Single)

        Public Shared Function Space(height As Single) As Slice
            Return New Slice(height, Sub(canvas, x, y)
                                     End Sub)
        End Function

        Public Shared Function TotalHeight(slices As IEnumerable(Of Slice)) As Single
            Return slices.Sum(Function(s) s.Height)
        End Function

        ''' <summary>Draws the slices one below the other.</summary>
        Public Shared Sub DrawAll(slices As IEnumerable(Of Slice), canvas As SKCanvas, x As Single, y As Single)
            For Each piece In slices
                piece.Draw.Invoke(canvas, x, y)
                y += piece.Height
            Next
        End Sub
    End Class

    ''' <summary>What an element inherits from the elements around it.</summary>
    Friend Class LayoutContext
        Public Sub New(style As TextStyle, centered As Boolean)
            Me.Style = style
            Me.Centered = centered
        End Sub

        Public ReadOnly Property Style As TextStyle
        Public ReadOnly Property Centered As Boolean
    End Class

    Public MustInherit Class Element
        Friend MustOverride Function Layout(width As Single, context As LayoutContext) As List(Of Slice)
    End Class

    ''' <summary>A place for one element; the fluent calls fill it.</summary>
    Public Class Container
        Inherits Element

        Private _child As Element

        Private Function Place(Of T As Element)(child As T) As T
            ' Each call here replaces any earlier child without complaint, whereas QuestPDF throws
            ' a DocumentComposeException when a second child is assigned to a container that
            ' already holds one.
            _child = child
            Return child
        End Function

        Public Function Text(value As String) As TextDescriptor
            Return Place(New TextDescriptor(value))
        End Function

        Public Function PaddingVertical(value As Single) As Container
            Return Place(New PaddingElement(value)).Inner
        End Function

        Public Function AlignCenter() As Container
            Return Place(New CenterElement()).Inner
        End Function

        Public Sub Column(handler As Action(Of ColumnDescriptor))
            handler(Place(New ColumnDescriptor()))
        End Sub

        Public Sub Table(handler As Action(Of TableDescriptor))
            handler(Place(New TableDescriptor()))
        End Sub

        Public Sub LineHorizontal(thickness As Single)
            Place(New LineElement(thickness))
        End Sub

        Friend Overrides Function Layout(width As Single, context As LayoutContext) As List(Of Slice)
            If _child Is Nothing Then Return New List(Of Slice)()
            Return _child.Layout(width, context)
        End Function
    End Class

    Friend Class PaddingElement
        Inherits Element

        Private ReadOnly _padding As Single

        Public Sub New(padding As Single)
            _padding = padding
        End Sub

        Public ReadOnly Property Inner As New Container()

        Friend Overrides Function Layout(width As Single, context As LayoutContext) As List(Of Slice)
            Dim slices = Inner.Layout(width, context)
            slices.Insert(0, Slice.Space(_padding))
            slices.Add(Slice.Space(_padding))
            Return slices
        End Function
    End Class

    Friend Class CenterElement
        Inherits Element

        Public ReadOnly Property Inner As New Container()

        Friend Overrides Function Layout(width As Single, context As LayoutContext) As List(Of Slice)
            Return Inner.Layout(width, New LayoutContext(context.Style, True))
        End Function
    End Class

    Friend Class LineElement
        Inherits Element

        Private ReadOnly _thickness As Single

        Public Sub New(thickness As Single)
            _thickness = thickness
        End Sub

        Friend Overrides Function Layout(width As Single, context As LayoutContext) As List(Of Slice)
            Return New List(Of Slice) From {
                New Slice(_thickness, Sub(canvas, x, y)
                                          Using paint As New SKPaint With {.Color = SKColors.Gray, .StrokeWidth = _thickness, .IsAntialias = True}
                                              canvas.DrawLine(x, y + _thickness / 2, x + width, y + _thickness / 2, paint)
                                          End Using
                                      End Sub)
            }
        End Function
    End Class

    ''' <summary>Text that wraps at spaces to the width it is given, one slice a line.</summary>
    Public Class TextDescriptor
        Inherits Element

        Private ReadOnly _text As String
        Private _size As Single?
        Private _bold As Boolean
        Private _italic As Boolean

        Friend Sub New(text As String)
            _text = If(text, String.Empty)
        End Sub

        Public Function FontSize(value As Single) As TextDescriptor
            _size = value
            Return Me
        End Function

        Public Function Bold() As TextDescriptor
            _bold = True
            Return Me
        End Function

        Public Function Italic() As TextDescriptor
            _italic = True
            Return Me
        End Function

        Friend Overrides Function Layout(width As Single, context As LayoutContext) As List(Of Slice)
            Dim font As New SKFont(Fonts.Typeface(_bold, _italic), If(_size, context.Style.Size))
            Dim lineHeight = font.Spacing
            Dim ascent = -font.Metrics.Ascent
            Dim centered = context.Centered

            Dim slices As New List(Of Slice)()
            For Each line In Wrap(_text, font, width)
                Dim runs = Fonts.Runs(line, font)
                Dim lineWidth = runs.Sum(Function(run) run.Font.MeasureText(run.Text))
                Dim offset = If(centered, Math.Max(0, (width - lineWidth) / 2), 0)
                slices.Add(New Slice(lineHeight, Sub(canvas, x, y)
                                                     Using paint As New SKPaint With {.Color = SKColors.Black, .IsAntialias = True}
                                                         Dim left = x + offset
                                                         For Each run In runs
                                                             canvas.DrawText(run.Text, left, y + ascent, run.Font, paint)
                                                             left += run.Font.MeasureText(run.Text)
                                                         Next
                                                     End Using
                                                 End Sub))
            Next
            Return slices
        End Function

        ''' <summary>
        ''' Breaks each paragraph into lines at spaces; a word wider than the whole width is broken
        ''' between characters.
        ''' </summary>
        Private Shared Iterator Function Wrap(text As String, font As SKFont, width As Single) As IEnumerable(Of String)
            For Each paragraph In text.Replace(vbCrLf, vbLf).Split(vbLf(0))
                Dim line = String.Empty
                For Each word In paragraph.Split(" "c)
                    Dim candidate = If(line.Length = 0, word, line & " " & word)
                    If Fonts.Measure(candidate, font) <= width Then
                        line = candidate
                        Continue For
                    End If
                    If line.Length > 0 Then Yield line
                    line = word
                    While line.Length > 1 AndAlso Fonts.Measure(line, font) > width
                        Dim fit = line.Length - 1
                        While fit > 1 AndAlso Fonts.Measure(line.Substring(0, fit), font) > width
                            fit -= 1
                        End While
                        Yield line.Substring(0, fit)
                        line = line.Substring(fit)
                    End While
                Next
                Yield line
            Next
        End Function
    End Class

    ''' <summary>Items one below the other, with the spacing between them.</summary>
    Public Class ColumnDescriptor
        Inherits Element

        Private ReadOnly _items As New List(Of Container)()
        Private _spacing As Single

        Public Sub Spacing(value As Single)
            _spacing = value
        End Sub

        Public Function Item() As Container
            Dim container As New Container()
            _items.Add(container)
            Return container
        End Function

        Friend Overrides Function Layout(width As Single, context As LayoutContext) As List(Of Slice)
            Dim slices As New List(Of Slice)()
            For i = 0 To _items.Count - 1
                If i > 0 AndAlso _spacing > 0 Then slices.Add(Slice.Space(_spacing))
                slices.AddRange(_items(i).Layout(width, context))
            Next
            Return slices
        End Function
    End Class

    ''' <summary>Relative column widths: each column's share of the table's width.</summary>
    Public Class ColumnsDefinitionDescriptor
        Friend ReadOnly Weights As New List(Of Single)()

        Public Sub RelativeColumn(Optional weight As Single = 1)
            Weights.Add(weight)
        End Sub
    End Class

    ''' <summary>Cells, filled left to right and wrapped into rows by the column count.</summary>
    Public Class TableCellsDescriptor
        Friend ReadOnly Cells As New List(Of Container)()

        Public Function Cell() As Container
            Dim container As New Container()
            Cells.Add(container)
            Return container
        End Function
    End Class

    ''' <summary>A table: its columns, a header row with a rule below it, and the body rows. A row never splits.</summary>
    Public Class TableDescriptor
        Inherits Element

        ''' <summary>The space kept at the right of each cell, so neighbouring cells do not touch.</summary>
        Private Const CellGap As Single = 4

        Private ReadOnly _columns As New ColumnsDefinitionDescriptor()
        Private ReadOnly _header As New TableCellsDescriptor()
        Private ReadOnly _body As New TableCellsDescriptor()

        Public Sub ColumnsDefinition(handler As Action(Of ColumnsDefinitionDescriptor))
            handler(_columns)
        End Sub

        Public Sub Header(handler As Action(Of TableCellsDescriptor))
            handler(_header)
        End Sub

        Public Function Cell() As Container
            Return _body.Cell()
        End Function

        Friend Overrides Function Layout(width As Single, context As LayoutContext) As List(Of Slice)
            Dim slices As New List(Of Slice)()
            Dim count = _columns.Weights.Count
            If count = 0 Then Return slices
            Dim total = _columns.Weights.Sum()
            Dim widths = _columns.Weights.Select(Function(w) width * w / total).ToArray()

            ' The header rows are laid out once, ahead of the body, so a page break in the body
            ' does not show them again, whereas QuestPDF repeats a table's header at the top of
            ' every page the table continues on.
            slices.AddRange(Rows(_header.Cells, widths, context))
            If _header.Cells.Count > 0 Then slices.AddRange(New LineElement(0.5F).Layout(width, context))
            slices.AddRange(Rows(_body.Cells, widths, context))
            Return slices
        End Function

        Private Shared Iterator Function Rows(cells As List(Of Container), widths As Single(), context As LayoutContext) As IEnumerable(Of Slice)
            For start = 0 To cells.Count - 1 Step widths.Length
                Dim laidOut As New List(Of List(Of Slice))()
                For column = 0 To Math.Min(widths.Length, cells.Count - start) - 1
                    laidOut.Add(cells(start + column).Layout(Math.Max(1, widths(column) - CellGap), context))
                Next
                Yield New Slice(laidOut.Max(Function(c) Slice.TotalHeight(c)),
                                Sub(canvas, x, y)
                                    For column = 0 To laidOut.Count - 1
                                        Slice.DrawAll(laidOut(column), canvas, x, y)
                                        x += widths(column)
                                    Next
                                End Sub)
            Next
        End Function
    End Class

    ''' <summary>
    ''' The typefaces of the system's default family, by weight and slant; a character that the
    ''' family lacks is drawn with a typeface that has it.
    ''' </summary>
    Friend NotInheritable Class Fonts
        Private Shared ReadOnly Cache As New Dictionary(Of (Boolean, Boolean), SKTypeface)()
        Private Shared ReadOnly Fallbacks As New Dictionary(Of (SKTypeface, Integer), SKTypeface)()

        Private Sub New()
        End Sub

        Public Shared Function Typeface(bold As Boolean, italic As Boolean) As SKTypeface
            SyncLock Cache
                Dim found As SKTypeface = Nothing
                If Not Cache.TryGetValue((bold, italic), found) Then
                    Dim style = If(bold, If(italic, SKFontStyle.BoldItalic, SKFontStyle.Bold), If(italic, SKFontStyle.Italic, SKFontStyle.Normal))
                    found = If(SKTypeface.FromFamilyName(Nothing, style), SKTypeface.Default)
                    Cache((bold, italic)) = found
                End If
                Return found
            End SyncLock
        End Function

        ''' <summary>
        ''' Splits text into runs that each keep one typeface: the font's own, or for characters
        ''' it lacks, the one the system's font manager matches to them.
        ''' </summary>
        Public Shared Function Runs(text As String, font As SKFont) As List(Of (Text As String, Font As SKFont))
            Dim result As New List(Of (Text As String, Font As SKFont))()
            Dim i = 0
            While i < text.Length
                Dim length = If(Char.IsSurrogatePair(text, i), 2, 1)
                Dim typeface = TypefaceFor(If(length = 2, Char.ConvertToUtf32(text, i), AscW(text(i))), font.Typeface)
                If result.Count > 0 AndAlso result(result.Count - 1).Font.Typeface Is typeface Then
                    result(result.Count - 1) = (result(result.Count - 1).Text & text.Substring(i, length), result(result.Count - 1).Font)
                Else
                    result.Add((text.Substring(i, length), If(typeface Is font.Typeface, font, New SKFont(typeface, font.Size))))
                End If
                i += length
            End While
            Return result
        End Function

        Public Shared Function Measure(text As String, font As SKFont) As Single
            Return Runs(text, font).Sum(Function(run) run.Font.MeasureText(run.Text))
        End Function

        Private Shared Function TypefaceFor(codepoint As Integer, primary As SKTypeface) As SKTypeface
            If primary.ContainsGlyph(codepoint) Then Return primary
            SyncLock Fallbacks
                Dim found As SKTypeface = Nothing
                If Not Fallbacks.TryGetValue((primary, codepoint), found) Then
                    Dim manager = SKFontManager.Default
                    found = manager.MatchCharacter(primary.FamilyName, primary.FontStyle, Nothing, codepoint)
                    ' A font manager without character matching (SkiaSharp's Linux build without
                    ' fontconfig) answers Nothing, so its families are searched instead.
                    If found Is Nothing Then
                        found = manager.FontFamilies.
                            Select(Function(family) manager.MatchFamily(family, primary.FontStyle)).
                            FirstOrDefault(Function(candidate) candidate IsNot Nothing AndAlso candidate.ContainsGlyph(codepoint))
                    End If
                    found = If(found, primary)
                    Fallbacks((primary, codepoint)) = found
                End If
                Return found
            End SyncLock
        End Function
    End Class

End Namespace
