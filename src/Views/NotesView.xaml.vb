Namespace Views
    ''' <summary>
    ''' Code-behind for the Notes view. Minimal wrapper, all logic in NotesViewModel.
    ''' </summary>
    Partial Public Class NotesView

        ''' <summary>
        ''' The UserControl base class comes from the partial generated from the XAML root.
        ''' </summary>
        Public Sub New()
            InitializeComponent()
        End Sub

    End Class
End Namespace
