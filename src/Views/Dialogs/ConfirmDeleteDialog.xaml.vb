Imports System.Windows

Namespace Views.Dialogs

''' <summary>
''' A themed, reusable confirmation dialog that replaces the default Windows
''' MessageBox (which always shows the XP-style error icon).
'''
''' Usage:
'''   Dim dlg As New ConfirmDeleteDialog("Delete Expense", "…", "Delete") With {.Owner=Me}
'''   If dlg.ShowDialog() = True Then DeleteItem()
''' </summary>
Public Class ConfirmDeleteDialog

    Public Sub New(title As String, message As String, Optional confirmText As String = "Delete", Optional showCancel As Boolean = True)
        InitializeComponent()
        TitleText.Text    = title
        MessageText.Text  = message
        Me.Title          = title
        ConfirmButton.Content = confirmText
        ' Collapsed rather than Hidden frees the button's space, leaving a single-button notice
        ' when showCancel is False.
        CancelButton.Visibility = If(showCancel, Visibility.Visible, Visibility.Collapsed)
    End Sub

    Private Sub DeleteButton_Click(sender As Object, e As RoutedEventArgs)
        ' Setting DialogResult closes the window and becomes the True that ShowDialog returns.
        DialogResult = True
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
    End Sub

End Class
End Namespace
