' Code-behind for the ucDOXAdmin WPF control, whose Loaded and Unloaded handlers are empty.
Imports System.Windows
Partial Public Class ucDOXAdmin
    Private Sub ucDOXAdmin_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
    End Sub
    Private Sub ucDOXAdmin_Unloaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Unloaded
    End Sub

End Class
