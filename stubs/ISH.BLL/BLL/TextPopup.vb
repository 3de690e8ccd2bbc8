' Stand-in for the ISH.BLL library (not served by any registry): TextPopup, a small window that asks for one text
' and hands it to the caller when OK is pressed.
Imports System.Windows.Controls

Namespace ISH.BLL

    Public Class TextPopup
        Inherits Window

        Private ReadOnly m_TextBox As New TextBox With {.Margin = New Thickness(8), .MinWidth = 280}
        Private ReadOnly m_OnOk As Action(Of String)

        ''' <summary>A window with text as the starting text; OK gives the entered text to onOk and closes.</summary>
        Public Sub New(text As String, onOk As Action(Of String))
            m_OnOk = onOk
            m_TextBox.Text = text
            Title = "Text eingeben"
            SizeToContent = SizeToContent.WidthAndHeight
            ResizeMode = ResizeMode.NoResize
            WindowStartupLocation = WindowStartupLocation.CenterScreen

            Dim ok As New Button With {.Content = "OK", .IsDefault = True, .MinWidth = 80, .Margin = New Thickness(8, 0, 8, 8), .HorizontalAlignment = HorizontalAlignment.Right}
            AddHandler ok.Click, AddressOf OkClick
            Dim panel As New StackPanel
            panel.Children.Add(m_TextBox)
            panel.Children.Add(ok)
            Content = panel
            AddHandler Loaded, Sub() m_TextBox.Focus()
        End Sub

        Private Sub OkClick(sender As Object, e As RoutedEventArgs)
            If m_OnOk IsNot Nothing Then m_OnOk(m_TextBox.Text)
            Close()
        End Sub
    End Class
End Namespace
