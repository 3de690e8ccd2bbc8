' Builds an editable grid of ATV areas inside gBereiche and shows a detail control for the
' selected row in gInfo. The constructor binds four routed commands for new, save, reject and
' copy, and InitBereiche attaches them to the grid's menu, buttons and context menu. Their
' CanExecute handlers decide when those items are enabled. New and copy write straight to the
' database, reload the table and scroll to the ID from Database.GetLastATVBereichID. A reload
' delegate registered in Main.ReloadCommands refreshes the grid and tries to keep the current
' selection.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Data
Imports System.Windows.Input

Public Class ucATVBereich

    Private m_Bereiche As ucDataGrid
    Private m_mnuCopyBereich As New MenuItem
    ''' <summary>
    ''' Shared so the grid's buttons and menus can point at one command object, while each instance
    ''' handles them through its own CommandBindings, which apply only when the command is routed
    ''' through this control.
    ''' </summary>
    Public Shared ReadOnly cmdSave As New RoutedCommand("Save", GetType(Window))
    Public Shared ReadOnly cmdReject As New RoutedCommand("Reject", GetType(Window))
    Public Shared ReadOnly cmdNewBereich As New RoutedCommand("NewBereich", GetType(Window))
    Public Shared ReadOnly cmdCopyBereich As New RoutedCommand("Copy", GetType(Window))

    Public Sub New()
        ' In the designer nothing is built, so no database access happens at design time.
        If Not ComponentModel.DesignerProperties.GetIsInDesignMode(Me) Then
            Me.InitializeComponent()

            InitBereiche()

            Me.CommandBindings.Add(New CommandBinding(cmdNewBereich, AddressOf OnExecuteNewBereich, AddressOf OnCanExecuteNewBereich))
            Me.CommandBindings.Add(New CommandBinding(cmdSave, AddressOf OnExecuteSave, AddressOf OnCanExecuteSave))
            Me.CommandBindings.Add(New CommandBinding(cmdReject, AddressOf OnExecuteReject, AddressOf OnCanExecuteReject))
            Me.CommandBindings.Add(New CommandBinding(cmdCopyBereich, AddressOf OnExecuteCopy, AddressOf OnCanExecuteCopy))

            ' The global reload list keeps a reference to this instance's DoReload, so an
            ' application-wide reload also refreshes this grid.
            Main.ReloadCommands.Add(New Microsoft.Practices.Prism.Commands.DelegateCommand(AddressOf DoReload))

        End If

    End Sub

    ''' <summary>
    ''' Each AddColumn's second argument is the DataTable column it binds to; RunNewBereichWizard,
    ''' CopyBereich and DoReload rely on the names ID, Name, Sort, IsDefault and AllowNewAuftrag.
    ''' </summary>
    Private Sub InitBereiche()
        m_Bereiche = New ucDataGrid("ATVBereiche", "", "")
        m_Bereiche.AddColumn("ID", "ID", ucDataGrid.ColumnType.Text, True, "", "", "", "")
        m_Bereiche.AddColumn("Name", "Name", ucDataGrid.ColumnType.Text, False, "", "", "", "")
        m_Bereiche.AddColumn("Sortierung", "Sort", ucDataGrid.ColumnType.Text, False, "", "", "", "")
        m_Bereiche.AddColumn("Standard-Titel neuer Auftrag", "DefaultTitle", ucDataGrid.ColumnType.Text, False, "", "", "", "")
        m_Bereiche.AddColumn("Bearbeitung", "EditID", ucDataGrid.ColumnType.ComboBox, True, "", "Name", "ID", "")
        m_Bereiche.AddColumn("Standard", "IsDefault", ucDataGrid.ColumnType.CheckBox, False, "", "", "", "")
        m_Bereiche.AddColumn("neuen Auftrag erlauben", "AllowNewAuftrag", ucDataGrid.ColumnType.CheckBox, False, "", "", "", "")
        ' The grid's own area selector, its label and the details column are hidden, because here
        ' the areas themselves are the rows.
        m_Bereiche.cmbBereich.Visibility = Windows.Visibility.Hidden
        m_Bereiche.lblBer.Visibility = Windows.Visibility.Hidden
        m_Bereiche.colDetails.Visibility = Windows.Visibility.Hidden
        m_Bereiche.mnuNew.Header = "Neu"
        m_Bereiche.mnuNew.Command = cmdNewBereich
        m_Bereiche.btnSave.Command = cmdSave
        m_Bereiche.btnReject.Command = cmdReject

        m_mnuCopyBereich.Header = "Bereich kopieren"
        m_mnuCopyBereich.Command = cmdCopyBereich
        m_Bereiche.dgDataGrid.ContextMenu.Items.Add(m_mnuCopyBereich)

        ' Single selection makes SelectedItem name exactly one area for the detail view, for
        ' copying and for restoring after reload.
        m_Bereiche.dgDataGrid.SelectionMode = ISH.Wpf.Controls.DataGridSelectionMode.Single
        AddHandler m_Bereiche.dgDataGrid.SelectionChanged, AddressOf BereichSelectionChanged
        ' The delete menu item only triggers a reload from the database here.
        AddHandler m_Bereiche.mnuDel.Click, AddressOf GetLiegRightsFinished

        gBereiche.Children.Add(m_Bereiche)
        ' The table is assigned after all columns exist, and ApplyLayout runs last.
        m_Bereiche.Table = Database.GetItemsSource(m_Bereiche.Type, "", "")
        m_Bereiche.ApplyLayout()
    End Sub

    ''' <summary>
    ''' Rebuilds the detail control on every selection change but keeps the open tab: if tab index 2
    ''' was shown and another row is picked, the new control opens on index 2; with nothing selected
    ''' its DataContext is Nothing.
    ''' </summary>
    Private Sub BereichSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim sidx As Integer = 0
        If gInfo.Children.Count > 0 Then
            If TypeOf (gInfo.Children.Item(0)) Is ucATVBereichRowDetails Then
                'letzten selektierten Index speichern
                sidx = DirectCast(gInfo.Children.Item(0), ucATVBereichRowDetails).tcInfo.SelectedIndex
            End If
        End If
        gInfo.Children.Clear()
        Dim bri As New ucATVBereichRowDetails
        bri.DataContext = m_Bereiche.dgDataGrid.SelectedItem
        bri.tcInfo.SelectedIndex = sidx  'selektierten Index setzen
        gInfo.Children.Add(bri)

    End Sub

    Private Sub GetLiegRightsFinished()
        m_Bereiche.Reload()
    End Sub

    ''' <summary>
    ''' Enabled only while added or modified rows exist; deleted rows alone do not enable it.
    ''' Otherwise e.Handled stays False and routing continues.
    ''' </summary>
    Private Sub OnCanExecuteSave(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        Dim aDv As DataView = m_Bereiche.dgDataGrid.ItemsSource
        If aDv.Table.GetChanges(DataRowState.Modified Or DataRowState.Added) IsNot Nothing Then
            e.CanExecute = True
            e.Handled = True
        End If
    End Sub

    Private Sub OnExecuteSave(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            ' Save runs only when the grid reports changed rows.
            If m_Bereiche.ModRows IsNot Nothing Then
                m_Bereiche.Save()
            End If
        Catch ex As Exception
            MsgBox("Fehler beim Speichern!" & vbNewLine & vbNewLine & ex.ToString, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    Private Sub OnCanExecuteReject(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        Dim aDv As DataView = m_Bereiche.dgDataGrid.ItemsSource
        If aDv.Table.GetChanges(DataRowState.Modified Or DataRowState.Added) IsNot Nothing Then
            e.CanExecute = True
            e.Handled = True
        End If
    End Sub

    Private Sub OnExecuteReject(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        m_Bereiche.Reject()
    End Sub

    Private Sub OnCanExecuteNewBereich(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = True
        e.Handled = True
    End Sub

    Private Sub OnExecuteNewBereich(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        RunNewBereichWizard()
    End Sub

    ''' <summary>
    ''' The new row is not added to the table but inserted directly through Database.InsertRow,
    ''' using the defaults Name "Neu", empty Sort, IsDefault 0 and AllowNewAuftrag 1. The table is
    ''' then reloaded in full so the database-assigned ID appears.
    ''' </summary>
    Private Sub RunNewBereichWizard()
        Try
            Dim aDr As DataRow = m_Bereiche.Table.NewRow
            aDr.Item("Name") = "Neu"
            aDr("Sort") = ""
            aDr.Item("IsDefault") = 0
            aDr.Item("AllowNewAuftrag") = 1
            Database.InsertRow(aDr)
            m_Bereiche.Table = Database.GetItemsSource(m_Bereiche.Type, "", "")
            m_Bereiche.ScrollToItem(Database.GetLastATVBereichID)
        Catch ex As Exception
            ' The inner exception's message is preferred for the clipboard when one exists,
            ' because it usually carries the database's own error text.
            If ex.InnerException IsNot Nothing Then
                My.Computer.Clipboard.SetText(ex.InnerException.Message)
            Else
                My.Computer.Clipboard.SetText(ex.Message)
            End If
            MsgBox("Es ist ein Fehler aufgetreten!" & Chr(13) & "Die Fehlermeldung wurde in die Zwischenablage kopiert.", vbOKOnly + vbCritical, "Fehler...")
        End Try

    End Sub

    Private Sub OnCanExecuteCopy(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = True
        e.Handled = True
    End Sub

    Private Sub OnExecuteCopy(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        If m_Bereiche.dgDataGrid.SelectedItem IsNot Nothing Then
            ' The ID is read only from a DataRowView, so other item types do nothing.
            If TypeOf (m_Bereiche.dgDataGrid.SelectedItem) Is DataRowView Then
                CopyBereich(m_Bereiche.dgDataGrid.SelectedItem("ID"))
            End If
        End If
    End Sub

    Private Sub CopyBereich(bereichID As Integer)
        Try
            DBLayerATV.CopyBereich(bereichID, "")
            ' After the copy, the grid is reloaded and its table replaced, then it scrolls to the
            ' newest area ID, which is taken to be the copy.
            m_Bereiche.Reload()
            m_Bereiche.Table = Database.GetItemsSource(m_Bereiche.Type, "", "")
            m_Bereiche.ScrollToItem(Database.GetLastATVBereichID)
        Catch ex As Exception
            MsgBox("Fehler beim Kopieren eines Bereiches!" & vbNewLine & ex.ToString, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    Private Sub bReload_Click(sender As Object, e As Windows.RoutedEventArgs)
        DoReload()
    End Sub

    ''' <summary>
    ''' Before reloading, it finds the DataRowView whose ID equals the selected one and selects that
    ''' object again afterwards. For example, with ID 7 selected, the loop stops at the view row
    ''' with ID 7, Reload runs, and that row is assigned back to SelectedItem.
    ''' </summary>
    Private Sub DoReload()
        Try
            Dim dr As DataRowView = Nothing
            Dim lastID As Integer
            ' The null-conditional operators let a reload that arrives before the grid or its
            ' selection exists skip straight to Reload.
            If m_Bereiche?.dgDataGrid?.SelectedItem IsNot Nothing Then
                lastID = m_Bereiche.dgDataGrid.SelectedItem("ID")
                If m_Bereiche.View IsNot Nothing Then
                    For Each tmp As Object In m_Bereiche.View
                        If tmp("ID") = lastID Then
                            dr = tmp
                            Exit For
                        End If
                    Next
                End If
            End If
            m_Bereiche.Reload()
            If dr IsNot Nothing Then
                m_Bereiche.dgDataGrid.SelectedItem = dr
            End If
        Catch ex As Exception
            MsgBox("Fehler beim Laden der Bereiche!" & vbNewLine & ex.ToString, MsgBoxStyle.Exclamation)
        End Try

    End Sub

End Class
