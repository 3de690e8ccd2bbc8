' Lists the rows from Database.SelectFehlendeLiegenschaften in a grid with their count, and on
' create passes each row's Name and RKV_KEY to Database.InsertLGGroup, then confirms and closes.
Imports System.Windows

Public Class WCreateLG

    Private m_ItemsSource As DataView
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        m_ItemsSource = Database.SelectFehlendeLiegenschaften().DefaultView

        dgLG.ItemsSource = m_ItemsSource
        lblCount.Content = m_ItemsSource.Count

    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub btnCreate_Click(sender As Object, e As RoutedEventArgs) Handles btnCreate.Click
        ' Walks the same view the grid shows, so rows are inserted in its current order.
        For Each Row As DataRowView In m_ItemsSource
            Database.InsertLGGroup(CStr(Row("Name")), CStr(Row("RKV_KEY")))
        Next
        MsgBox("Die Liegenschaftsgruppen wurden erfolgreich angelegt.", MsgBoxStyle.Information, "Liegenschaftsgruppen anlegen...")
        Me.Close()
    End Sub
End Class
