' Dialog for composing change-log entries: each added entry goes on top of the preview text, and
' after the user confirms, the preview replaces the file at ChangeLogLocation.
Imports System.Windows
Public Class AddToChangeLog

    Public Property ChangeLogLocation As String

    Public Sub New(location As String)
        InitializeComponent()
        ChangeLogLocation = location
    End Sub

    Private Sub Ok_Click(sender As Object, e As RoutedEventArgs) Handles btnSpeichern.Click
        If MessageBox.Show("Sind Sie sicher, dass Sie speichern möchten?", "Neuen ChangeLog-Eintrag hinzufügen?", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            ' Append is False, so the file ends up holding exactly the preview text, and anything
            ' not shown in the preview is lost.
            My.Computer.FileSystem.WriteAllText(ChangeLogLocation, txtPreview.Text, False)
            Close()
        End If
    End Sub

    Private Sub Abbrechen_Click(sender As Object, e As RoutedEventArgs) Handles btnAbbrechen.Click
        Close()
    End Sub

    Private Sub btnAddToPreview_Click(sender As Object, e As RoutedEventArgs) Handles btnAddToPreview.Click
        Dim newText As String = ""
        newText = newText & txtNewEnry.Text & vbCrLf
        newText &= txtPreview.Text
        txtPreview.Text = newText
    End Sub
End Class
