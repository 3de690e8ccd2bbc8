Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Navigation
Imports Microsoft.Win32


Partial Public Class WizardNewGroupPage
    Inherits PageFunction(Of WizardResult)

    Dim m_NextPage As WizardNewGroupPage
    Dim m_Nr As Integer
    Dim m_Open As Boolean = False
    Dim m_Database As Database = New Database()
    Dim m_New As Boolean = True

    ''' <summary>
    ''' Sets up one wizard step: shows or hides the copy options, sets the navigation buttons from
    ''' the page number and the following page, and on page 1 preselects the group type from
    ''' data.Type. KeepAlive keeps this instance when navigating away, so a later Back returns to
    ''' the same page with its entries.
    ''' </summary>
    Public Sub New(NextPage As WizardNewGroupPage, Nummer As Integer, data As Groupdata, NewGroup As Boolean)
        InitializeComponent()
        Me.KeepAlive = True
        m_NextPage = NextPage
        m_Nr = Nummer
        Me.DataContext = data
        ' A new group has nothing to copy from, so the copy options are hidden; an existing group
        ' keeps its type fixed.
        If NewGroup Then
            chkCopyProjects.Visibility = Visibility.Collapsed
            chkCopyUsers.Visibility = Visibility.Collapsed
            chkCopyRights.Visibility = Visibility.Collapsed
        Else
            cmbTyp.IsEnabled = False
        End If


        ' Page 1 with no following page cannot go forward. A later page with a following page gets
        ' Back. The last page gets Back and Finish instead of Next. Page 1 with a following page
        ' matches no branch and keeps the XAML defaults.
        If (m_Nr = 1) And (m_NextPage Is Nothing) Then
            btnNext.IsEnabled = False
        ElseIf (Not m_NextPage Is Nothing) And (m_Nr > 1) Then
            btnBack.IsEnabled = True
        ElseIf m_NextPage Is Nothing Then
            btnBack.IsEnabled = True
            btnNext.IsEnabled = False
            btnFin.IsEnabled = True
        End If

        If m_Nr = 1 Then
            cmbTyp.Focus()
            gridData.HorizontalAlignment = HorizontalAlignment.Right
            gridData.VerticalAlignment = VerticalAlignment.Center
            Me.Title = "Gruppendaten"

            ' Defaulting to "LG" keeps ToUpper below from failing on a missing type.
            If data.Type Is Nothing Then data.Type = "LG"

            ' Matching is case-insensitive, so "sg" selects cbiSys and hides both the project and
            ' rights copy options. Unknown codes leave the combo box empty.
            Select Case data.Type.ToUpper
                Case "LG"
                    cmbTyp.SelectedItem = cbiLieg
                    chkCopyRights.Visibility = Visibility.Collapsed

                Case "KG"
                    cmbTyp.SelectedItem = cbiKont
                    chkCopyProjects.Visibility = Visibility.Collapsed

                Case "OG"
                    cmbTyp.SelectedItem = cbiOber
                    chkCopyRights.Visibility = Visibility.Collapsed

                Case "CG"
                    cmbTyp.SelectedItem = cbiKomb

                Case "SG"
                    cmbTyp.SelectedItem = cbiSys
                    chkCopyProjects.Visibility = Visibility.Collapsed
                    chkCopyRights.Visibility = Visibility.Collapsed

                Case "DOX"
                    cmbTyp.SelectedItem = cbiDox
                    chkCopyRights.Visibility = Visibility.Collapsed

                Case Else
                    cmbTyp.SelectedIndex = -1
            End Select

        End If
    End Sub

    ''' <summary>
    ''' Any edit to the name, description or type re-runs the Finish check.
    ''' </summary>
    Private Sub txt_Pruefen(sender As Object, e As EventArgs) Handles cmbTyp.SelectionChanged, cmbTyp.LostFocus, txtName.TextChanged, txtBeschr.TextChanged
        Pruefen()
    End Sub

    Private Sub Pruefen()
        ' Finish is enabled only when name, type and description are all non-empty. This overrides
        ' any state the constructor set once one of these events fires.
        If Not txtName.Text = "" And Not cmbTyp.Text = "" And Not txtBeschr.Text = "" Then
            btnFin.IsEnabled = True
        Else
            btnFin.IsEnabled = False
        End If
    End Sub

    Private Sub finishButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        OnReturn(New System.Windows.Navigation.ReturnEventArgs(Of WizardResult)(WizardResult.Finished))
    End Sub

    ''' <summary>
    ''' Passes a result coming back from a child page on to this page's caller, so Finished or
    ''' Canceled travels back through every page of the chain.
    ''' </summary>
    Sub wizardPage_Return(sender As Object, e As System.Windows.Navigation.ReturnEventArgs(Of WizardResult))
        OnReturn(e)
    End Sub

    Private Sub cancelButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        OnReturn(New System.Windows.Navigation.ReturnEventArgs(Of WizardResult)(WizardResult.Canceled))
    End Sub

    ''' <summary>
    ''' Writes the type code for the newly selected item into the DataContext, reversing the
    ''' constructor's mapping. This only happens when exactly one item was added to the selection.
    ''' </summary>
    Private Sub GetPrefix(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbTyp.SelectionChanged
        If e.AddedItems.Count = 1 Then
            Select Case e.AddedItems.Item(0).Name
                Case "cbiLieg"
                    DataContext.Type = "LG"
                Case "cbiKont"
                    DataContext.Type = "KG"
                Case "cbiOber"
                    DataContext.Type = "OG"
                Case "cbiKomb"
                    DataContext.Type = "CG"
                Case "cbiSys"
                    DataContext.Type = "SG"
                Case "cbiDox"
                    DataContext.Type = "DOX"
            End Select
        End If
    End Sub
End Class
