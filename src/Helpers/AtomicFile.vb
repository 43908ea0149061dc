Imports System.IO
Imports System.Text

Namespace Helpers
''' <summary>
''' Provides atomic file-write operations using a write-to-temp-then-replace pattern.
''' The temporary file is written and flushed to disk before atomically replacing the
''' target via <see cref="File.Replace(String, String, String)"/>,
''' ensuring the file is never left in a partially written state.
''' </summary>
Public NotInheritable Class AtomicFile
    ''' <summary>
    ''' Only shared members; no instances.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Writes <paramref name="contents"/> to <paramref name="filePath"/> atomically.
    ''' The content is first written to a temporary file in the same directory,
    ''' flushed to disk, and then atomically moved/replaced at the target path.
    ''' </summary>
    ''' <param name="filePath">Destination file path.</param>
    ''' <param name="contents">String content to write (UTF-8 encoding).</param>
    Public Shared Sub WriteAllText(filePath As String, contents As String)
        ' The temp file sits beside the target so both are on one volume, which File.Replace
        ' requires.
        Dim fullTarget As String = Path.GetFullPath(filePath)
        ' A GUID suffix gives each write its own temp file, so concurrent writes to one target do
        ' not collide.
        Dim tempPath As String = $"{fullTarget}.{Guid.NewGuid():N}.tmp"

        Try
            ' Write content to the temp file and flush to ensure it is on disk.
            Using fs As New FileStream(tempPath, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                ' No BOM is written; leaveOpen keeps the stream open for the disk flush below.
                Using writer As New StreamWriter(fs, New UTF8Encoding(False), 4096, leaveOpen:=True)
                    writer.Write(contents)
                    writer.Flush()
                End Using
                ' Forces OS buffers to disk before the swap, so a crash afterwards cannot leave an
                ' empty target.
                fs.Flush(flushToDisk:=True)
            End Using

            ' Atomically replace (or move) the target with the temp file.
            If File.Exists(fullTarget) Then
                ' A Nothing backup name means no backup copy is kept.
                File.Replace(tempPath, fullTarget, Nothing)
            Else
                ' File.Replace needs an existing destination, so a first save moves instead.
                File.Move(tempPath, fullTarget)
            End If

        Finally
            ' Clean up the temp file if it still exists (e.g. an exception occurred).
            Try
                ' After a successful swap the temp file is gone, so this only deletes leftovers
                ' from a failure.
                If File.Exists(tempPath) Then File.Delete(tempPath)
            Catch ex As IOException
                ' Cleanup errors are logged, not thrown, so they do not mask the original
                ' exception.
                Trace.TraceWarning(ex.Message)
            Catch ex As UnauthorizedAccessException
                Trace.TraceWarning(ex.Message)
            End Try
        End Try
    End Sub
End Class
End Namespace
