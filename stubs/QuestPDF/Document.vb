' STAND-IN for QuestPDF, which is not to be used here (its licence charges larger companies).
' Only the members that Phantom Planner's ReportService calls are here. It lays out a page's
' header, content and footer on A4 pages, portrait or landscape, and writes the PDF through
' SkiaSharp's PDF document, with the text in the file as text.

Imports System.IO
Imports QuestPDF.Helpers
Imports QuestPDF.Infrastructure
Imports SkiaSharp

Namespace Global.QuestPDF

    ''' <summary>Process-wide settings.</summary>
    Public NotInheritable Class Settings
        Private Sub New()
        End Sub

        Public Shared Property License As LicenseType?
    End Class

End Namespace

Namespace Global.QuestPDF.Fluent

    ''' <summary>A document of one or more page sets, written with GeneratePdf.</summary>
    Public Class Document
        Private ReadOnly _container As New DocumentContainer()

        Private Sub New()
        End Sub

        Public Shared Function Create(handler As Action(Of DocumentContainer)) As Document
            Dim document As New Document()
            handler(document._container)
            Return document
        End Function

        ''' <summary>
        ''' Each page set repeats its header and footer on every page and flows its content
        ''' between them, starting a new page where the next piece does not fit.
        ''' </summary>
        Public Sub GeneratePdf(filePath As String)
            Using stream = File.Create(filePath), pdf = SKDocument.CreatePdf(stream)
                For Each page In _container.Pages
                    WritePages(pdf, page)
                Next
                pdf.Close()
            End Using
        End Sub

        Private Shared Sub WritePages(pdf As SKDocument, page As PageDescriptor)
            Dim size = page.PageSize
            Dim margin = page.MarginValue
            Dim width = size.Width - 2 * margin
            Dim context As New LayoutContext(page.Style, False)
            Dim header = page.HeaderContainer.Layout(width, context)
            Dim footer = page.FooterContainer.Layout(width, context)
            Dim content = page.ContentContainer.Layout(width, context)
            Dim contentTop = margin + Slice.TotalHeight(header)
            Dim footerTop = size.Height - margin - Slice.TotalHeight(footer)

            Dim index = 0
            Do
                Dim canvas = pdf.BeginPage(size.Width, size.Height)
                Slice.DrawAll(header, canvas, margin, margin)
                Slice.DrawAll(footer, canvas, margin, footerTop)
                Dim y = contentTop
                Dim placed = 0
                ' A piece taller than the whole content area still goes on a page of its own.
                While index < content.Count AndAlso (placed = 0 OrElse y + content(index).Height <= footerTop)
                    content(index).Draw.Invoke(canvas, margin, y)
                    y += content(index).Height
                    index += 1
                    placed += 1
                End While
                pdf.EndPage()
            Loop While index < content.Count
        End Sub
    End Class

    ''' <summary>What Document.Create hands out: the page sets of the document.</summary>
    Public Class DocumentContainer
        Friend ReadOnly Pages As New List(Of PageDescriptor)

        Public Sub Page(handler As Action(Of PageDescriptor))
            Dim descriptor As New PageDescriptor()
            handler(descriptor)
            Pages.Add(descriptor)
        End Sub
    End Class

    ''' <summary>One page set: its size, margin, default text style, header, content and footer.</summary>
    Public Class PageDescriptor
        Friend PageSize As PageSize = PageSizes.A4
        Friend MarginValue As Single
        Friend Style As TextStyle = TextStyle.Default
        Friend ReadOnly HeaderContainer As New Container()
        Friend ReadOnly ContentContainer As New Container()
        Friend ReadOnly FooterContainer As New Container()

        Public Sub Size(value As PageSize)
            PageSize = value
        End Sub

        Public Sub Margin(value As Single)
            MarginValue = value
        End Sub

        Public Sub DefaultTextStyle(handler As Func(Of TextStyle, TextStyle))
            Style = handler(Style)
        End Sub

        Public Function Header() As Container
            Return HeaderContainer
        End Function

        Public Function Content() As Container
            Return ContentContainer
        End Function

        Public Function Footer() As Container
            Return FooterContainer
        End Function
    End Class

End Namespace

Namespace Global.QuestPDF.Helpers

    ''' <summary>A page size in points.</summary>
    Public Class PageSize
        Public Sub New(width As Single, height As Single)
            Me.Width = width
            Me.Height = height
        End Sub

        Public ReadOnly Property Width As Single
        Public ReadOnly Property Height As Single

        ''' <summary>The same size turned on its side: the longer edge across.</summary>
        Public Function Landscape() As PageSize
            Return New PageSize(Math.Max(Width, Height), Math.Min(Width, Height))
        End Function
    End Class

    Public NotInheritable Class PageSizes
        Private Sub New()
        End Sub

        ''' <summary>210 × 297 mm.</summary>
        Public Shared ReadOnly Property A4 As New PageSize(595.28F, 841.89F)
    End Class

End Namespace
