' Stand-in for the ISH.Wpf.Controls library (not served by any registry): ImageTextButton, a button with an image and a text.
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Namespace ISH.Wpf.Controls

    ''' <summary>
    ''' A button showing an image (ImageWidth x ImageHeight) followed by Text (with TextPadding), both inside
    ''' ContentMargin. Image is a key or path; a path or URI of an image file is loaded, an icon key such as
    ''' "fa-save" leaves the image area empty.
    ''' </summary>
    Public Class ImageTextButton
        Inherits Button

        Public Shared ReadOnly ContentMarginProperty As DependencyProperty =
            DependencyProperty.Register("ContentMargin", GetType(Thickness), GetType(ImageTextButton), New FrameworkPropertyMetadata(New Thickness(0)))
        Public Shared ReadOnly ImageWidthProperty As DependencyProperty =
            DependencyProperty.Register("ImageWidth", GetType(Double), GetType(ImageTextButton), New FrameworkPropertyMetadata(16.0))
        Public Shared ReadOnly ImageHeightProperty As DependencyProperty =
            DependencyProperty.Register("ImageHeight", GetType(Double), GetType(ImageTextButton), New FrameworkPropertyMetadata(16.0))
        Public Shared ReadOnly ImageProperty As DependencyProperty =
            DependencyProperty.Register("Image", GetType(String), GetType(ImageTextButton), New FrameworkPropertyMetadata(Nothing, AddressOf OnImageChanged))
        Public Shared ReadOnly TextProperty As DependencyProperty =
            DependencyProperty.Register("Text", GetType(String), GetType(ImageTextButton), New FrameworkPropertyMetadata(Nothing))
        Public Shared ReadOnly TextPaddingProperty As DependencyProperty =
            DependencyProperty.Register("TextPadding", GetType(Thickness), GetType(ImageTextButton), New FrameworkPropertyMetadata(New Thickness(0)))

        Private ReadOnly m_Image As New Image With {.Stretch = Stretch.Uniform, .VerticalAlignment = VerticalAlignment.Center}

        Public Sub New()
            Dim panel As New StackPanel With {.Orientation = Orientation.Horizontal}
            panel.SetBinding(MarginProperty, New Binding("ContentMargin") With {.Source = Me})
            m_Image.SetBinding(WidthProperty, New Binding("ImageWidth") With {.Source = Me})
            m_Image.SetBinding(HeightProperty, New Binding("ImageHeight") With {.Source = Me})
            Dim label As New TextBlock With {.VerticalAlignment = VerticalAlignment.Center}
            label.SetBinding(TextBlock.TextProperty, New Binding("Text") With {.Source = Me})
            label.SetBinding(TextBlock.PaddingProperty, New Binding("TextPadding") With {.Source = Me})
            panel.Children.Add(m_Image)
            panel.Children.Add(label)
            Content = panel
        End Sub

        Public Property ContentMargin As Thickness
            Get
                Return CType(GetValue(ContentMarginProperty), Thickness)
            End Get
            Set(value As Thickness)
                SetValue(ContentMarginProperty, value)
            End Set
        End Property

        Public Property ImageWidth As Double
            Get
                Return CDbl(GetValue(ImageWidthProperty))
            End Get
            Set(value As Double)
                SetValue(ImageWidthProperty, value)
            End Set
        End Property

        Public Property ImageHeight As Double
            Get
                Return CDbl(GetValue(ImageHeightProperty))
            End Get
            Set(value As Double)
                SetValue(ImageHeightProperty, value)
            End Set
        End Property

        Public Property Image As String
            Get
                Return CStr(GetValue(ImageProperty))
            End Get
            Set(value As String)
                SetValue(ImageProperty, value)
            End Set
        End Property

        Public Property Text As String
            Get
                Return CStr(GetValue(TextProperty))
            End Get
            Set(value As String)
                SetValue(TextProperty, value)
            End Set
        End Property

        Public Property TextPadding As Thickness
            Get
                Return CType(GetValue(TextPaddingProperty), Thickness)
            End Get
            Set(value As Thickness)
                SetValue(TextPaddingProperty, value)
            End Set
        End Property

        Private Shared Sub OnImageChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim button = DirectCast(d, ImageTextButton)
            Dim key = CStr(e.NewValue)
            button.m_Image.Source = Nothing
            If String.IsNullOrEmpty(key) OrElse Not System.IO.Path.HasExtension(key) Then Return
            Try
                button.m_Image.Source = New BitmapImage(New Uri(key, UriKind.RelativeOrAbsolute))
            Catch ex As Exception
                ' Not an image that can be loaded: the image area stays empty.
                button.m_Image.Source = Nothing
            End Try
        End Sub

    End Class

End Namespace
