' Displays a person either as a picture or as upper-case initials built from their first and last
' name. Setting FirstName or LastName recomputes Initials through OnNameChanged. Setting
' ImageSource switches which of two named borders in the XAML is visible: the image border when an
' image exists, otherwise the initials border. Initials is a plain dependency property, so a value
' assigned to it directly is overwritten the next time either name changes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace Controls
Public Class AvatarControl
    Inherits UserControl

    ''' <summary>
    ''' With a default of Nothing the change callback does not run until an image is first set, so
    ''' the visibility the borders start with comes from the XAML.
    ''' </summary>
    Public Shared ReadOnly ImageSourceProperty As DependencyProperty =
        DependencyProperty.Register("ImageSource", GetType(ImageSource), GetType(AvatarControl),
            New PropertyMetadata(Nothing, AddressOf OnImageSourceChanged))

    Public Shared ReadOnly InitialsProperty As DependencyProperty =
        DependencyProperty.Register("Initials", GetType(String), GetType(AvatarControl),
            New PropertyMetadata(String.Empty))

    ''' <summary>
    ''' Both name properties share OnNameChanged, so a change to either one rebuilds the whole
    ''' initials string from both.
    ''' </summary>
    Public Shared ReadOnly FirstNameProperty As DependencyProperty =
        DependencyProperty.Register("FirstName", GetType(String), GetType(AvatarControl),
            New PropertyMetadata(String.Empty, AddressOf OnNameChanged))

    Public Shared ReadOnly LastNameProperty As DependencyProperty =
        DependencyProperty.Register("LastName", GetType(String), GetType(AvatarControl),
            New PropertyMetadata(String.Empty, AddressOf OnNameChanged))

    Public Property ImageSource As ImageSource
        Get
            Return CType(GetValue(ImageSourceProperty), ImageSource)
        End Get
        Set(ByVal value As ImageSource)
            SetValue(ImageSourceProperty, value)
        End Set
    End Property

    Public Property Initials As String
        Get
            Return CStr(GetValue(InitialsProperty))
        End Get
        Set(ByVal value As String)
            SetValue(InitialsProperty, value)
        End Set
    End Property

    Public Property FirstName As String
        Get
            Return CStr(GetValue(FirstNameProperty))
        End Get
        Set(ByVal value As String)
            SetValue(FirstNameProperty, value)
        End Set
    End Property

    Public Property LastName As String
        Get
            Return CStr(GetValue(LastNameProperty))
        End Get
        Set(ByVal value As String)
            SetValue(LastNameProperty, value)
        End Set
    End Property

    Private Shared Sub OnNameChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim control As AvatarControl = CType(d, AvatarControl)
        control.UpdateInitials()
    End Sub

    Private Shared Sub OnImageSourceChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim control As AvatarControl = CType(d, AvatarControl)
        control.UpdateImageVisibility()
    End Sub

    Private Sub UpdateInitials()
        ' A String.Empty default does not stop Nothing arriving through a binding or SetValue, so
        ' both parts are normalised before indexing.
        Dim first As String = If(FirstName, String.Empty)
        Dim last As String = If(LastName, String.Empty)
        Dim initialsText As String = String.Empty
        ' Only the first character of each part is used. FirstName "ada" with LastName "lovelace"
        ' yields "al", upper-cased to "AL". An empty first name with LastName "Smith" yields just
        ' "S".
        If first.Length > 0 Then initialsText += first(0)
        If last.Length > 0 Then initialsText += last(0)
        Initials = initialsText.ToUpper()
    End Sub

    Private Sub UpdateImageVisibility()
        Dim imgBorder As Border = CType(FindName("ImageBorder"), Border)
        Dim initialsBox As Border = CType(FindName("InitialsBorder"), Border)
        ' FindName returns Nothing for names outside the control's namescope, and visibility is
        ' then left as it was.
        If imgBorder IsNot Nothing AndAlso initialsBox IsNot Nothing Then
            If ImageSource IsNot Nothing Then
                imgBorder.Visibility = Visibility.Visible
                initialsBox.Visibility = Visibility.Collapsed
            Else
                imgBorder.Visibility = Visibility.Collapsed
                initialsBox.Visibility = Visibility.Visible
            End If
        End If
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub
End Class
End Namespace
