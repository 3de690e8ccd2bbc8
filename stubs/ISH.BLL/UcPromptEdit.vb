' Stand-in for the maker's prompt library editor (the language-model prompts of the database), which no
' registry serves: a plain editor of the table T_LLLM_PROMPTS (ID, NAME, PROMPT) that ISHDataSource.IsLLLMConfigured looks for.
Imports System.Windows.Controls
Imports ISH.XMLStructure

Namespace ISH.BLL

    ''' <summary>Lists the prompts, lets them be edited and added, and saves the changes.</summary>
    Public Class UcPromptEdit
        Inherits UserControl

        Private ReadOnly m_ds As ISHDataSource
        Private ReadOnly m_Grid As New System.Windows.Controls.DataGrid With {.AutoGenerateColumns = True, .CanUserAddRows = True}
        Private m_Table As DataTable

        Public Sub New(ds As ISHDataSource)
            m_ds = ds
            Dim btnSave As New Button With {.Content = "Speichern", .Margin = New Thickness(3)}
            AddHandler btnSave.Click, Sub() Save()
            Dim panel As New DockPanel
            DockPanel.SetDock(btnSave, Dock.Bottom)
            panel.Children.Add(btnSave)
            panel.Children.Add(m_Grid)
            Content = panel
            Load()
        End Sub

        Private Sub Load()
            m_Table = m_ds.RunQuery("SELECT ID, NAME, PROMPT FROM T_LLLM_PROMPTS ORDER BY NAME")
            m_Grid.ItemsSource = m_Table.DefaultView
        End Sub

        Private Sub Save()
            For Each row As DataRow In m_Table.Rows
                Select Case row.RowState
                    Case DataRowState.Added
                        m_ds.ExcecuteNonQuery("INSERT INTO T_LLLM_PROMPTS (NAME, PROMPT) VALUES (@name, @prompt)",
                                              m_ds.GetNewParameter("@name", row("NAME")), m_ds.GetNewParameter("@prompt", row("PROMPT")))
                    Case DataRowState.Modified
                        m_ds.ExcecuteNonQuery("UPDATE T_LLLM_PROMPTS SET NAME = @name, PROMPT = @prompt WHERE ID = @id",
                                              m_ds.GetNewParameter("@name", row("NAME")), m_ds.GetNewParameter("@prompt", row("PROMPT")),
                                              m_ds.GetNewParameter("@id", row("ID")))
                End Select
            Next
            Load()
        End Sub
    End Class
End Namespace
