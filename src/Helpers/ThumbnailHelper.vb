' Decides by extension whether a file path is an image, decodes small frozen bitmap previews for
' image files, and maps other extensions to a display icon. GetThumbnail checks that the file
' exists and passes IsImageFile before decoding. Every failure yields Nothing rather than an
' exception.
Imports System.IO
Imports System.Windows.Media.Imaging

Namespace Helpers
    ''' <summary>
    ''' Creates thumbnail previews for image files.
    ''' </summary>
    Public Class ThumbnailHelper
        Private Shared ReadOnly ImageExtensions As String() = {
            ".png", ".jpg", ".jpeg", ".bmp", ".gif", ".tiff", ".tif", ".webp"
        }

        Public Shared Function IsImageFile(filePath As String) As Boolean
            If String.IsNullOrEmpty(filePath) Then Return False
            ' Extensions are compared in lowercase, so "Photo.JPG" matches ".jpg".
            Dim ext = Path.GetExtension(filePath).ToLowerInvariant()
            Return ImageExtensions.Contains(ext)
        End Function

        ''' <summary>
        ''' Gets a thumbnail BitmapSource for the given image file.
        ''' The thumbnail is decoded at the specified pixel width for memory efficiency.
        ''' </summary>
        Public Shared Function GetThumbnail(filePath As String, maxSize As Integer) As BitmapSource
            If String.IsNullOrEmpty(filePath) OrElse Not File.Exists(filePath) Then Return Nothing
            If Not IsImageFile(filePath) Then Return Nothing

            Try
                Dim bmp As New BitmapImage()
                bmp.BeginInit()
                ' A relative path makes this Uri constructor throw, and the Catch turns that into
                ' Nothing.
                bmp.UriSource = New Uri(filePath, UriKind.Absolute)
                ' Only the width is set, so WPF scales the height to keep the aspect ratio.
                bmp.DecodePixelWidth = maxSize
                ' OnLoad reads the whole image during EndInit, so the file is not held open
                ' afterwards.
                bmp.CacheOption = BitmapCacheOption.OnLoad
                bmp.EndInit()
                ' Freezing makes the bitmap read-only and usable from threads other than the one
                ' that created it.
                bmp.Freeze()
                Return bmp
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Gets a file-type icon text for non-image files.
        ''' </summary>
        Public Shared Function GetFileTypeIcon(filePath As String) As String
            If String.IsNullOrEmpty(filePath) Then Return "📄"
            Dim ext = Path.GetExtension(filePath).ToLowerInvariant()

            Select Case ext
                ' This is the same list as ImageExtensions; the two must be kept in step so that
                ' images get both a thumbnail and this icon.
                Case ".png", ".jpg", ".jpeg", ".bmp", ".gif", ".tiff", ".tif", ".webp"
                    Return "🖼"
                Case ".mp3", ".wav", ".flac", ".ogg", ".aac"
                    Return "🎵"
                Case ".mp4", ".avi", ".mkv", ".mov", ".wmv"
                    Return "🎬"
                Case ".fbx", ".obj", ".blend", ".3ds"
                    Return "🧊"
                Case ".psd", ".ai", ".svg"
                    Return "🎨"
                Case ".ttf", ".otf", ".woff"
                    Return "🔤"
                Case ".pdf"
                    Return "📕"
                Case ".doc", ".docx", ".txt", ".rtf", ".md"
                    Return "📝"
                Case ".xls", ".xlsx", ".csv"
                    Return "📊"
                Case Else
                    Return "📄"
            End Select
        End Function
    End Class
End Namespace
