' Code-behind for an import/export view whose grids show data tables with a "Checked" column,
' backed by an ImportExportViewModel set as DataContext. Around each view-model reload,
' BeforeReload snapshots the four data sets and the selected outer and inner tab, and AfterReload
' re-checks live rows whose key matches a row checked in the snapshot, then restores the tabs.
' AfterReload relies on BeforeReload having run first, since it reads the copies and the
' "outer;inner" index string. The grid handlers make generated columns read-only, hide Checked,
' add an app-space combo and point context-menu commands at the clicked grid's ItemsSource.
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports DOX.Framework.Core
Imports ISH.LogHandler
Imports ISH.Wpf.Controls

Public Class ucImportExport

    ''' <summary>
    ''' Snapshots written by BeforeReload and read through GetPastDataSet in AfterReload; they stay
    ''' Nothing until the first reload.
    ''' </summary>
    Dim EATVDS_Copy As DataSet = Nothing
    Dim EDOXDS_Copy As DataSet = Nothing
    Dim EDOXTemplTreeDS_Copy As DataSet = Nothing
    Dim ELocalizationDS_Copy As DataSet = Nothing
    ''' <summary>
    ''' Written by BeforeReload as "outer;inner" tab indices, e.g. "1;0" for the second outer tab
    ''' and its first inner tab, and parsed by AfterReload.
    ''' </summary>
    Dim SelectedTabItemsToRestoreAfterReload As String = ""

    Private m_ViewModel As ImportExportViewModel

    ''' <summary>
    ''' In design mode the constructor returns early, so no view model is created and m_ViewModel
    ''' stays Nothing.
    ''' </summary>
    Public Sub New()
        If ComponentModel.DesignerProperties.GetIsInDesignMode(Me) Then
            Return
        End If

        InitializeComponent()
        m_ViewModel = New ImportExportViewModel

        ' The view model raises these two events around its reload, so the snapshot is taken
        ' before and consumed after.
        AddHandler m_ViewModel.BeforeReload, AddressOf BeforeReload
        AddHandler m_ViewModel.AfterReload, AddressOf AfterReload

        DataContext = m_ViewModel
    End Sub

    ''' <summary>
    ''' DataSet.Copy copies schema and rows, so the snapshot keeps the user's Checked values after
    ''' the view model refills its sets.
    ''' </summary>
    Private Sub BeforeReload()
        Try
            'copy ds
            EATVDS_Copy = m_ViewModel.EATVDataSet.Copy
            EDOXDS_Copy = m_ViewModel.EDOXDataSet.Copy
            EDOXTemplTreeDS_Copy = m_ViewModel.EDOXTemplTreeDataSet.Copy
            ELocalizationDS_Copy = m_ViewModel.ELocalizationDataSet.Copy
            ' Casts the selected outer tab's content to TabControl to read the inner selection, so
            ' each outer tab is expected to host a TabControl.
            SelectedTabItemsToRestoreAfterReload = tbcExport.SelectedIndex.ToString + ";" + CType(CType(tbcExport.SelectedItem, TabItem).Content, TabControl).SelectedIndex.ToString
        Catch ex As Exception
            ' Any exception is only logged, so the copies and the tab string may keep values from
            ' an earlier reload.
            LogError(Me.GetType(), "Fehler vor dem Reload")
        End Try
    End Sub

    ''' <summary>
    ''' Flattens the four live data sets into one list of tables; the tables are the live instances,
    ''' so changes to their rows show in the grids.
    ''' </summary>
    Private Function GetCurrentDataSet() As List(Of DataTable)
        Dim DaTableList As New List(Of DataTable)
        Dim DataSetList As New List(Of DataSet) From {m_ViewModel.EATVDataSet, m_ViewModel.EDOXDataSet, m_ViewModel.EDOXTemplTreeDataSet, m_ViewModel.ELocalizationDataSet}

        For Each NewDataSet In DataSetList
            DaTableList.AddRange(GetDaTablez(NewDataSet))
        Next

        Return DaTableList
    End Function

    ''' <summary>
    ''' Same flattening over the snapshot copies; AfterReload pairs tables by TableName, not by
    ''' position in these lists.
    ''' </summary>
    Private Function GetPastDataSet() As List(Of DataTable)
        Dim DaTableList As New List(Of DataTable)
        Dim DataSetList As New List(Of DataSet) From {EATVDS_Copy, EDOXDS_Copy, EDOXTemplTreeDS_Copy, ELocalizationDS_Copy}

        For Each NewDataSet In DataSetList
            DaTableList.AddRange(GetDaTablez(NewDataSet))
        Next

        Return DaTableList
    End Function

    Private Sub AfterReload()
        Try
            'REMARK: Für E-Stuff werden die Einträge, die z.B. aktualisiert wurden
            '        im ViewModel dagegen nur als UNCHECKED dargestellt, jedoch
            '        NICHT aus dem DROPDOWN entfernt!! D.h. je nachdem wie die Einstellung
            '        im "cbOverwrite" wurde, wird DIESE Checkbox als unchecked oder
            '        checked angezeigt

            'All columns
            'REMARK: Wert soll angeglichen werden, wenn in den bisherigen und
            '        aktuellen Daten der Primärschlüssel bzw. der zusammengesetzte
            '        Primärschlüssel gleich ist und eine EINDEUTIGE Spalte angepasst
            '        wird. Wird z.B. der LINESEPARATOR angepasst, so kann dieser nicht
            '        mehr als Option ausgewählt werden (dient aber der eindeutigen
            '        Identifizierung der ATV). Wird dagegen z.B. der Vertragstyp geändert,
            '        so bleibt auch die ALTE ATV ohne die OPTION: "Vorhandene Einträge
            '        /Objekte überschreiben" unverändert - D.H. sie kann noch als
            '        OPTION zum Import angeboten werden und kann daso CHECKED!! eingefügt
            '        werden

            Dim gid As Guid = Guid.NewGuid
            ' A fresh GUID string acts as separator, so two key column names can be packed into
            ' one dictionary value and split again without clashing with name text.
            Dim Separator As String = gid.ToString
            ' Maps table name to key column(s); tables not listed here are skipped, so their
            ' checks are not carried over.
            Dim PrimaryKeyMappings As New Dictionary(Of String, String)
            PrimaryKeyMappings.Add("ATV_ATV_BEREICH", "ID")
            PrimaryKeyMappings.Add("ATV_ATV_EDIT", "ID")
            PrimaryKeyMappings.Add("DOX_APPSPACES", "APPSPACE_UID")
            PrimaryKeyMappings.Add("DOX_Settings", "ID")
            PrimaryKeyMappings.Add("DOX_TYPE_EDITS", "EDIT_UID")
            PrimaryKeyMappings.Add("DOX_TYPES", "TYPE_UID")
            PrimaryKeyMappings.Add("DOX_TYPE_GROUPS", "GROUP_UID")
            PrimaryKeyMappings.Add("DOT_Vorlagenbaum", "APPSPACE_UID")
            ' Composite key for localization rows: language plus resource key, split back into
            ' "ResourceLanguage" and "ResourceKey" further down.
            PrimaryKeyMappings.Add("LOC_LocalizationData", "ResourceLanguage" + Separator + "ResourceKey")

            Dim PastDaTableList As List(Of DataTable) = GetPastDataSet()
            Dim InitDaTableList As List(Of DataTable) = GetCurrentDataSet()
            Dim i As Integer = 0

            ' For each snapshot table with a key mapping, the live table with the same name is
            ' searched row by row, giving work proportional to old rows times new rows.
            For Each FixDaTable In PastDaTableList
                If PrimaryKeyMappings.ContainsKey(FixDaTable.TableName) Then
                    For Each InitDaTable In InitDaTableList
                        If FixDaTable.TableName = InitDaTable.TableName Then
                            For Each FixDaRow As DataRow In FixDaTable.Rows
                                i = i + 1
                                ' Only rows checked in the snapshot are propagated; rows unchecked
                                ' there leave the live row's Checked value as the reload set it.
                                If Not FixDaRow("Checked") = False Then
                                    For Each InitDaRow As DataRow In InitDaTable.Rows
                                        If InitDaTable.TableName = "LOC_LocalizationData" Then
                                            Dim left As String = PrimaryKeyMappings(FixDaTable.TableName).Split({Separator}, StringSplitOptions.None)(0)
                                            Dim right As String = PrimaryKeyMappings(FixDaTable.TableName).Split({Separator}, StringSplitOptions.None)(1)
                                            'PrimaryKey
                                            If InitDaRow(left) = FixDaRow(left) AndAlso InitDaRow(right) = FixDaRow(right) Then
                                                'Check
                                                InitDaRow("Checked") = True
                                                ' Stops at the first live row whose language and key
                                                ' both match, so a duplicate key in the live table
                                                ' gets only its first row checked.
                                                Exit For
                                            End If
                                        Else
                                            'PrimaryKey
                                            If InitDaRow(PrimaryKeyMappings(FixDaTable.TableName)) = FixDaRow(PrimaryKeyMappings(FixDaTable.TableName)) Then
                                                'Check
                                                InitDaRow("Checked") = True
                                                ' Same first-match rule for single-column keys, e.g.
                                                ' an old DOX_TYPES row with TYPE_UID X checks the
                                                ' first live row with TYPE_UID X.
                                                Exit For
                                            End If
                                        End If
                                    Next
                                End If
                            Next
                        End If
                    Next
                End If
            Next

            ' Tab restoring runs after the re-checking and inside the same Try, so a failure
            ' earlier in this method leaves the tab selection as the reload left it.
            Dim outerTabIndex As Integer = CInt(SelectedTabItemsToRestoreAfterReload.Split(";")(0))
            Dim tabIndex2 As Integer = CInt(SelectedTabItemsToRestoreAfterReload.Split(";")(1))
            tbcExport.SelectedIndex = outerTabIndex
            CType(CType(tbcExport.SelectedItem, TabItem).Content, TabControl).SelectedIndex = tabIndex2

        Catch ex As Exception
            LogError(Me.GetType(), "Fehler nach dem Reload")
        End Try

    End Sub

    ''' <summary>
    ''' Copies only the table references of the set into a list; the DataTables themselves are
    ''' shared with the set.
    ''' </summary>
    Private Function GetDaTablez(ByRef SourceSet As DataSet) As List(Of DataTable)
        Dim TableList As New List(Of DataTable)
        For Each Tabell As DataTable In SourceSet.Tables
            TableList.Add(Tabell)
        Next
        Return TableList
    End Function

#Region "Eventhandler"

    Private Sub dg_AutoGeneratingColumn(sender As Object, e As ISH.Wpf.Controls.DataGridAutoGeneratingColumnEventArgs)
        ' Every generated column starts read-only; the app-space combo column below is the one
        ' exception.
        e.Column.IsReadOnly = True ' Spalten sind ReadOnly

        If TypeOf sender Is ISH.Wpf.Controls.DataGrid Then
            If TypeOf CType(sender, ISH.Wpf.Controls.DataGrid).DataContext Is DataTable Then

                'DOT_Vorlagenbaum-AppSpace
                If CType(CType(sender, ISH.Wpf.Controls.DataGrid).DataContext, DataTable).TableName = "DOT_Vorlagenbaum" AndAlso e.PropertyName = "APPSPACE_UID" Then

                    ' For the template tree table, APPSPACE_UID is shown as an editable combo
                    ' listing app spaces by NAME, with the selected value bound to the row's
                    ' APPSPACE_UID.
                    Dim cmbxCol As New ExtendedComboBoxColumn
                    cmbxCol.ItemsSource = DataAppSpaces.SelectAppSpaces(Database.m_DataSource).DefaultView
                    cmbxCol.DisplayMemberPath = "NAME"
                    cmbxCol.SelectedValuePath = "APPSPACE_UID"
                    cmbxCol.SelectedValueBinding = New Binding("APPSPACE_UID")
                    cmbxCol.IsReadOnly = False
                    e.Column = cmbxCol
                End If

                'Checked-Column
                If e.PropertyName.ToLower = "checked" Then e.Cancel = True
                e.Column.Width = 200

                'Fix
                e.Column.Header = CType(CType(sender, ISH.Wpf.Controls.DataGrid).ItemsSource, DataView).Table.Columns(e.PropertyName).Caption

            End If
        End If
    End Sub

    Private Sub dgEx_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Prism's DelegateCommand does not requery by itself, so CanExecute of
        ' CommandSelectAllTypes is re-evaluated on each selection change.
        DirectCast(m_ViewModel.CommandSelectAllTypes, Microsoft.Practices.Prism.Commands.DelegateCommandBase).RaiseCanExecuteChanged()
    End Sub

    ''' <summary>
    ''' Menu items are rebound on every opening when the command is missing or the parameter is
    ''' another source, so select-all, invert and sort act on the grid that was right-clicked.
    ''' </summary>
    Private Sub dgEx_ContextMenuOpening(ByVal sender As System.Object, ByVal e As System.Windows.Controls.ContextMenuEventArgs)
        Dim MyDataGrid As ISH.Wpf.Controls.DataGrid = CType(sender, ISH.Wpf.Controls.DataGrid)
        If Not MyDataGrid.ContextMenu Is Nothing AndAlso MyDataGrid.ContextMenu.Items.Count > 0 Then
            For Each MyItem As FrameworkElement In MyDataGrid.ContextMenu.Items
                If TypeOf MyItem Is MenuItem Then
                    Dim MyMenuItem As MenuItem = CType(MyItem, MenuItem)
                    If MyMenuItem.Command Is Nothing Or
                       Not MyMenuItem.CommandParameter Is MyDataGrid.ItemsSource Then
                        ' Items are matched by Name; any other name keeps its existing command.
                        Select Case MyMenuItem.Name
                            Case "cmdSelectAll"
                                MyMenuItem.Command = m_ViewModel.CommandSelectAll
                                MyMenuItem.CommandParameter = MyDataGrid.ItemsSource
                            Case "cmdInvertSelect"
                                MyMenuItem.Command = m_ViewModel.CommandInvertSelect
                                MyMenuItem.CommandParameter = MyDataGrid.ItemsSource
                            Case "cmdSelectSort"
                                MyMenuItem.Command = m_ViewModel.CommandSort
                                MyMenuItem.CommandParameter = MyDataGrid.ItemsSource
                        End Select
                    End If
                End If
            Next
        End If
    End Sub

    Private Sub CheckBox_Checked(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub TbcDOXExport_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

    End Sub

#End Region

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)

    End Sub
End Class
