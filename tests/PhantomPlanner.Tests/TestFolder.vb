Imports System.IO

''' <summary>A temporary folder for one test, deleted with its contents on Dispose.</summary>
Public NotInheritable Class TestFolder
    Implements IDisposable

    Public ReadOnly Property Root As String = Directory.CreateTempSubdirectory("phantom-tests-").FullName

    Public Function PathOf(name As String) As String
        Return Path.Combine(Root, name)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Root, True)
    End Sub
End Class
