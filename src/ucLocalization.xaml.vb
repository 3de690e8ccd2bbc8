' Shows localization rows in a grid whose language columns are rebuilt from the view model. The
' constructor makes a new LocalizationViewModel the DataContext and subscribes to its
' PropertyChanged. It then calls the handler once itself, so the language columns exist before any
' change event arrives.
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows.Data
Imports ISH.Wpf.Controls

Public Class ucLocalization
    Private m_ViewModel As LocalizationViewModel

    Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem Aufruf InitializeComponent() hinzu.
        m_ViewModel = New LocalizationViewModel
        Me.DataContext = m_ViewModel

        AddHandler m_ViewModel.PropertyChanged, AddressOf OnViewModelPropertyChanged

        OnViewModelPropertyChanged(Me, New PropertyChangedEventArgs("LanguagesDiscovered"))


    End Sub

    Private Sub dgTables_AutoGeneratingColumn(sender As Object, e As ISH.Wpf.Controls.DataGridAutoGeneratingColumnEventArgs) Handles dgTables.AutoGeneratingColumn

    End Sub

    Private Sub ComboChanged(sender As Object, e As TextChangedEventArgs)
        ' The add button is enabled only while none of the four input fields reports a validation
        ' error.
        btn_AddRow.IsEnabled = Not Validation.GetHasError(ModuleSelector) AndAlso Not Validation.GetHasError(TextTypeSelector) AndAlso Not Validation.GetHasError(KeyInputField) AndAlso Not Validation.GetHasError(RsrcValue)
    End Sub

    Private Sub OnViewModelPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "LanguagesDiscovered", "Localizations"
                ' Language columns are rebuilt only when the view model reports that languages or
                ' localizations changed and a localization view exists.
                If m_ViewModel.Localizations IsNot Nothing Then

                    'Clear columns that belong to languages
                    For ii = dgTables.Columns.Count - 1 To dgTables.Columns.IndexOf(colIsDeleted) + 1 Step -1
                        ' Removal runs from the last index down so the remaining indices stay
                        ' valid. With colIsDeleted at index 3 and six columns, indices 5 and 4 are
                        ' removed, leaving the fixed columns in place.
                        dgTables.Columns.RemoveAt(ii)
                    Next

                    'Add Editable Language Columns
                    For Each datacolumn As DataColumn In m_ViewModel.Localizations.Table.Columns
                        ' Only table columns that carry the view model's IsALanguageColumn key in
                        ' their extended properties become grid columns.
                        If datacolumn.ExtendedProperties.ContainsKey(m_ViewModel.IsALanguageColumn) Then
                            For Each KDR As DataRow In m_ViewModel.Localizations.Table.Rows
                                If KDR(datacolumn.ColumnName) IsNot Nothing Then
                                    Dim tstr = KDR(datacolumn.ColumnName)
                                End If
                            Next

                            Dim c As New ISH.Wpf.Controls.DataGridTextColumn
                            With c
                                .Header = datacolumn.ColumnName
                                ' The binding path is the data column's name, so each cell edits
                                ' that language's field of its row.
                                .Binding = New Binding(datacolumn.ColumnName)
                            End With
                            dgTables.Columns.Add(c)

                        End If
                    Next
                End If
        End Select
    End Sub


End Class
