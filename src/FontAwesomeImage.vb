''' <summary>A clickable icon named by its Font Awesome key, e.g. Source="fa-trash".</summary>
Public Class FontAwesomeImage
    Inherits Button

    ''' <summary>
    ''' Because of the change callback, every way of setting Source (XAML, a binding or the setter)
    ''' updates Content and ToolTip, while the default Nothing leaves both empty.
    ''' </summary>
    Public Shared ReadOnly SourceProperty As DependencyProperty =
        DependencyProperty.Register("Source", GetType(String), GetType(FontAwesomeImage), New PropertyMetadata(Nothing, AddressOf OnSourceChanged))

    Public Property Source As String
        Get
            Return CStr(GetValue(SourceProperty))
        End Get
        Set(value As String)
            SetValue(SourceProperty, value)
        End Set
    End Property

    Private Shared Sub OnSourceChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim img = DirectCast(d, FontAwesomeImage)
        ' Only the exact, case-sensitive key "fa-trash" becomes a fixed character. Any other key
        ' is shown as its own text.
        img.Content = If(CStr(e.NewValue) = "fa-trash", ChrW(&H2715), e.NewValue)
        img.ToolTip = e.NewValue
    End Sub
End Class
