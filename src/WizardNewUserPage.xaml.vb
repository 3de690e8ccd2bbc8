' Drives a multi-page WPF wizard for creating a user: page 1 collects personal data and saves it
' as a database row, and page 2 lists groups that can be added to or removed from that user. Pages
' are chained through the NextPage reference, and each page forwards its successor's Return result
' to its own caller, so Finish or Cancel on any page ends the whole chain. The first Next on page
' 1 inserts the row, stores the new id in the Userdata held in DataContext and builds page 2
' through Init. Later Next presses update the same row instead.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports Secure.Interface

Public Class WizardNewUserPage
    Inherits PageFunction(Of WizardResult)
    ''' <summary>
    ''' Following page. Nothing means this is the last page, which disables Next and enables Finish.
    ''' </summary>
    Private m_NextPage As WizardNewUserPage
    ''' <summary>
    ''' Page number: 1 shows the data form, 2 builds the group lists in Init, and other numbers add
    ''' no content here.
    ''' </summary>
    Private m_Nr As Integer
    ''' <summary>
    ''' Set after the first navigation to the next page, so its Return handler is attached only once
    ''' and later Next presses just go forward in the journal.
    ''' </summary>
    Private m_Open As Boolean = False
    ''' <summary>
    ''' Supplies the schema for the row that page 1 builds on Next.
    ''' </summary>
    Private m_Table As DataTable
    ''' <summary>
    ''' True until the first successful insert. After that, Next updates the same row by NewId.
    ''' </summary>
    Private m_New As Boolean = True
    ''' <summary>
    ''' Original border of txtPNR, restored when a validation error clears.
    ''' </summary>
    Private m_DefaultBrush As Brush

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Nummer sets the page's role, and table is needed only on page 1. Page 1 without a successor
    ''' enables only Finish. A later page with a successor enables Back, and a later page without
    ''' one enables Back and Finish. Page 1 with a successor keeps the markup defaults.
    ''' </summary>
    Public Sub New(ByVal NextPage As WizardNewUserPage, Nummer As Integer, data As Userdata, Optional table As DataTable = Nothing)
        InitializeComponent()
        ' Keeps this instance in the navigation journal, so Back and GoForward return to the same
        ' page with its entered values and flags.
        Me.KeepAlive = True

        m_Table = table
        m_NextPage = NextPage
        m_Nr = Nummer
        Me.DataContext = data

        ' Taken before any validation runs, so it holds the unmodified border.
        m_DefaultBrush = txtPNR.BorderBrush.Clone

        If m_Nr = 1 AndAlso m_NextPage Is Nothing Then
            btnNext.IsEnabled = False
            btnFin.IsEnabled = True

        ElseIf Not m_NextPage Is Nothing AndAlso m_Nr > 1 Then
            btnBack.IsEnabled = True

        ElseIf m_NextPage Is Nothing Then
            btnBack.IsEnabled = True
            btnNext.IsEnabled = False
            btnFin.IsEnabled = True
        End If

        ' Only page 1 loads the lookup lists. Page 2 gets its content later from Init.
        If m_Nr = 1 Then
            txtPNR.Focus()

            cmbDstnrzk.ItemsSource = Database.GetDienststellen().DefaultView()
            cmbUser.ItemsSource = Database.GetDomains().DefaultView()
            cmbOrg.ItemsSource = Database.GetOrgs().DefaultView()
            cmbLizenz.ItemsSource = Database.GetDataTableForCmbColumn("LizenzType", "").DefaultView
            cmbMandant.ItemsSource = Database.GetDataTableForCmbColumn("Mandant_ID", "").DefaultView

            gridData.HorizontalAlignment = HorizontalAlignment.Right
            gridData.VerticalAlignment = VerticalAlignment.Center
            Me.Title = "Userdaten"

            ' A tenant of 0 counts as unset and shows the first list entry. Any other value is
            ' selected by its id.
            If data.Mandant = 0 Then
                cmbMandant.SelectedIndex = 0
            Else
                cmbMandant.SelectedValue = data.Mandant
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the group assignment view for page 2 and does nothing on other pages. It must run
    ''' after NewId is known, which is why page 1 calls it right after inserting the user. It reads
    ''' NewId from this page's own DataContext, so both pages need the same Userdata object.
    ''' </summary>
    Private Sub Init()
        If m_Nr = 2 Then
            ' Copies the old user's groups first, so the lists built below already show them as
            ' assigned.
            CopyZuweisungen()

            ' Replaces the form fields from the markup with the two-column group layout.
            gridData.Children.Clear()

            Dim gridGroups As New Grid

            Dim col As New ColumnDefinition
            Dim col2 As New ColumnDefinition
            gridGroups.ColumnDefinitions.Add(col)
            gridGroups.ColumnDefinitions.Add(col2)

            Dim lblLeft As New Label() With {
                .Content = "Vorhandene Gruppen:"
            }
            lblLeft.SetValue(Grid.ColumnProperty, 0)

            gridGroups.Children.Add(lblLeft)

            Dim lblRight As New Label() With {
                .Content = "Zugewiesene Gruppen:"
            }
            lblRight.Margin = New Thickness(15, 0, 0, 0)
            lblRight.SetValue(Grid.ColumnProperty, 1)

            gridGroups.Children.Add(lblRight)

            ' Left list of groups; its button, relabelled "Hinzufügen", sends the selected rows
            ' through AddOrDelGroup.
            m_GruppenHin = New ucDataGrid("AAllGr2Us", Me.DataContext.NewId(), "")
            m_GruppenHin.lblAnzahl.Visibility = Visibility.Collapsed
            m_GruppenHin.btnSave.Content = "Hinzufügen"
            AddHandler m_GruppenHin.btnSave.Click, AddressOf btnSave_Click
            ' Drops the grid's first predefined column before adding the fixed set of columns
            ' below.
            m_GruppenHin.dgDataGrid.Columns.RemoveAt(0)
            m_GruppenHin.AddColumn("ID", "Id", ucDataGrid.ColumnType.Text, False, "", "", "", "")
            m_GruppenHin.AddColumn("Typ", "TypeName", ucDataGrid.ColumnType.Text, False, "", "", "", "")
            m_GruppenHin.AddColumn("Name", "Name", ucDataGrid.ColumnType.Text, False, "", "", "", "")
            m_GruppenHin.AddColumn("LDAPGroup", "LDAPGroup", ucDataGrid.ColumnType.Text, False, "", "", "", "")
            m_GruppenHin.AddColumn("ForceLDAPAssign", "ForceLDAPAssign", ucDataGrid.ColumnType.Text, False, "", "", "", "")
            m_GruppenHin.AddColumn("GROUPTYPE", "GROUPTYPE", ucDataGrid.ColumnType.Text, False, "", "", "", "")
            m_GruppenHin.MaxWidth = 600
            m_GruppenHin.dgDataGrid.IsReadOnly = True
            ' NaN lets WPF size the grid to its content and container.
            m_GruppenHin.Height = Double.NaN
            m_GruppenHin.Width = Double.NaN
            m_GruppenHin.SetValue(Grid.ColumnProperty, 0)
            m_GruppenHin.Margin = New Thickness(0, 23, 0, 0)
            m_GruppenHin.btnReject.Visibility = Visibility.Collapsed
            m_GruppenHin.ContextMenu = Nothing
            ' The area filter does not apply to these lists (as in ucSelectionWindow).
            m_GruppenHin.lblBer.Visibility = Visibility.Collapsed
            m_GruppenHin.cmbBereich.Visibility = Visibility.Collapsed
            gridGroups.Children.Add(m_GruppenHin)

            ' Right list of groups; its button, relabelled "Entfernen", goes through the same
            ' handler as the left list.
            m_GruppenWeg = New ucDataGrid("DAllGr2Us", Me.DataContext.NewId(), "")
            m_GruppenWeg.lblAnzahl.Visibility = Visibility.Collapsed
            m_GruppenWeg.btnSave.Content = "Entfernen"
            AddHandler m_GruppenWeg.btnSave.Click, AddressOf btnSave_Click
            m_GruppenWeg.dgDataGrid.Columns.RemoveAt(0)
            m_GruppenWeg.AddColumn("ID", "Id", ucDataGrid.ColumnType.Text, False, "", "", "", "")
            m_GruppenWeg.AddColumn("Typ", "TypeName", ucDataGrid.ColumnType.Text, False, "", "", "", "")
            m_GruppenWeg.AddColumn("Name", "Name", ucDataGrid.ColumnType.Text, False, "", "", "", "")
            m_GruppenWeg.AddColumn("LDAPGroup", "LDAPGroup", ucDataGrid.ColumnType.Text, False, "", "", "", "")
            m_GruppenWeg.AddColumn("ForceLDAPAssign", "ForceLDAPAssign", ucDataGrid.ColumnType.Text, False, "", "", "", "")
            m_GruppenWeg.AddColumn("GROUPTYPE", "GROUPTYPE", ucDataGrid.ColumnType.Text, False, "", "", "", "")
            m_GruppenWeg.dgDataGrid.IsReadOnly = True
            m_GruppenWeg.Height = Double.NaN
            m_GruppenWeg.Width = Double.NaN
            m_GruppenWeg.SetValue(Grid.ColumnProperty, 1)
            m_GruppenWeg.Margin = New Thickness(15, 23, 0, 0)
            m_GruppenWeg.MaxWidth = 600
            m_GruppenWeg.btnReject.Visibility = Visibility.Collapsed
            m_GruppenWeg.ContextMenu = Nothing
            m_GruppenWeg.lblBer.Visibility = Visibility.Collapsed
            m_GruppenWeg.cmbBereich.Visibility = Visibility.Collapsed
            gridGroups.Children.Add(m_GruppenWeg)

            gridData.Children.Add(gridGroups)

            gridData.Height = Double.NaN
            gridData.Width = Double.NaN
            Me.Title = "Gruppenzuweisung"
        End If
    End Sub

    Private m_GruppenHin As ucDataGrid
    Private m_GruppenWeg As ucDataGrid
    ''' <summary>
    ''' Shared by both list buttons: the sender picks the list whose Type is passed on. Both lists
    ''' are then refetched and reloaded, so each shows the state after the change.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs)
        If sender Is m_GruppenHin.btnSave Then
            AddOrDelGroup(m_GruppenHin)
        ElseIf sender Is m_GruppenWeg.btnSave Then
            AddOrDelGroup(m_GruppenWeg)
        End If

        m_GruppenHin.Table = Database.GetItemsSource(m_GruppenHin.Type, Me.DataContext.NewId(), "")
        m_GruppenWeg.Table = Database.GetItemsSource(m_GruppenWeg.Type, Me.DataContext.NewId(), "")
        m_GruppenHin.Reload()
        m_GruppenWeg.Reload()
    End Sub

    ''' <summary>
    ''' Applies the list's Type to every selected row, routed by group type. IX groups go through
    ''' Database.AddOrDelZuweisung and DOX groups through DBLayerDOX, while rows of any other type
    ''' are skipped silently.
    ''' </summary>
    Private Sub AddOrDelGroup(tuc As ucDataGrid)
        For Each row As DataRowView In tuc.dgDataGrid.SelectedItems
            ' ToUpper makes the match case-insensitive, so "dox" and "Dox" both reach the DOX
            ' branch.
            Select Case row("TypeName").ToString().ToUpper()
                Case "IX"
                    Database.AddOrDelZuweisung(tuc.Type, Me.DataContext.NewId, row("id"), "1")
                Case "DOX"
                    Call DBLayerDOX.AssignUser2DOXGroup(tuc.Type, CInt(Me.DataContext.NewID), CInt(row("id")))
            End Select
        Next
    End Sub


    ''' <summary>
    ''' Ends the wizard with Canceled. Earlier pages pass the result on through wizardPage_Return.
    ''' </summary>
    Private Sub cancelButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        OnReturn(New ReturnEventArgs(Of WizardResult)(WizardResult.Canceled))
    End Sub

    Private Sub backButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.NavigationService.GoBack()
    End Sub

    ''' <summary>
    ''' On page 1 the form is saved before moving on. An exception stops before navigation, so the
    ''' user stays on the page with the error text copied to the clipboard.
    ''' </summary>
    Private Sub nextButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            If m_Nr = 1 Then
                ' Built fresh from m_Table's schema on every press. Only the update path adds Id.
                Dim row As DataRow = m_Table.NewRow
                row("Name") = txtName.Text
                row("User") = cmbUser.Text
                row("PNR") = txtPNR.Text
                row("DSTNRZK") = cmbDstnrzk.Text
                row("Organisation") = cmbOrg.Text
                row("Status") = DataContext.Status
                ' An unselected licence or tenant is stored as DBNull, not as an empty string. The
                ' values are taken as they are: the "Bitte wählen" / "keine Zuweisung" entries hold
                ' DBNull, and Mandant_ID is a number column. The licence is read from the selected
                ' entry: the bound default "Bitte wählen" matches no entry but stays in SelectedValue.
                row("LizenzType") = If(cmbLizenz.SelectedItem IsNot Nothing, cmbLizenz.SelectedValue, DBNull.Value)
                row("Mandant_ID") = If(cmbMandant.SelectedValue IsNot Nothing, cmbMandant.SelectedValue, DBNull.Value)

                If m_New Then
                    Database.InsertRow(row)
                    DataContext.NewId = Database.GetLastUserId
                    m_New = False
                    ' Page 2's lists depend on the id just obtained, so page 2 is built here,
                    ' once, together with the first insert.
                    Call m_NextPage.Init()
                Else
                    ' Points at the row saved by the earlier insert, so going back and pressing
                    ' Next again edits the user rather than adding another.
                    row("Id") = DataContext.NewId
                    Database.UpdateRow(row)
                End If

            End If

            ' The first visit navigates to the page object and subscribes to its result. Later
            ' visits reuse the forward journal entry that KeepAlive retains.
            If Not m_Open Then
                AddHandler m_NextPage.Return, AddressOf wizardPage_Return
                m_Open = True
                Me.NavigationService.Navigate(m_NextPage)
            Else
                Me.NavigationService.GoForward()
            End If
        Catch ex As Exception
            If ex.InnerException IsNot Nothing Then _
                My.Computer.Clipboard.SetText(ex.InnerException.Message) _
            Else My.Computer.Clipboard.SetText(ex.Message)
            MsgBox("Es ist ein Fehler aufgetreten!" & vbCr & "Die Fehlermeldung wurde in die Zwischenablage kopiert.", MsgBoxStyle.Critical, "Fehler...")
        End Try
    End Sub

    Private Sub finishButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        OnReturn(New ReturnEventArgs(Of WizardResult)(WizardResult.Finished))
    End Sub

    ''' <summary>
    ''' Forwards the successor's result unchanged, so Finish or Cancel on the last page reaches the
    ''' wizard's original caller.
    ''' </summary>
    Public Sub wizardPage_Return(ByVal sender As Object, ByVal e As ReturnEventArgs(Of WizardResult))
        OnReturn(e)
    End Sub

    ''' <summary>
    ''' Copies each group of the user at OldId to NewId, first ordinary and then DOX groups, passing
    ''' "A" as the action code. When no groups are found, both loops do nothing.
    ''' </summary>
    Private Sub CopyZuweisungen()
        Dim ids As List(Of String) = Database.GetGroupIds(Me.DataContext.OldId)

        For Each id As String In ids
            Database.AddOrDelZuweisung("A", Me.DataContext.NewId, id, "1")
        Next

        Dim doxids As List(Of String) = Database.GetDoxGroupIds(Me.DataContext.OldId)

        For Each id As String In doxids
            Database.AddOrDelDoxGroupZuweisung("A", Me.DataContext.NewId, id)
        Next
    End Sub

    ''' <summary>
    ''' Runs on every edit of the checked fields. Pruefen first sets Next from completeness, and the
    ''' PNR and office checks below can only disable it afterwards, so this order matters.
    ''' </summary>
    Private Sub txt_Pruefen(sender As Object, e As EventArgs) Handles txtPNR.TextChanged, txtName.TextChanged,
        cmbUser.SelectionChanged, cmbUser.LostFocus, cmbDstnrzk.LostFocus, cmbDstnrzk.SelectionChanged,
        cmbOrg.SelectionChanged, cmbOrg.LostFocus, cmbLizenz.SelectionChanged
        Pruefen()
        If Not txtPNR.Text = "" AndAlso Database.PNRExists(txtPNR.Text, CType(Me.DataContext, Userdata).NewId) Then
            txtPNR.ToolTip = "Diese PNR existiert bereits."
            txtPNR.BorderBrush = Brushes.Red
            btnNext.IsEnabled = False
        ElseIf Not txtPNR.Text = "" AndAlso txtPNR.Text.Length > 10 Then
            txtPNR.ToolTip = "Diese PNR ist zu lang."
            txtPNR.BorderBrush = Brushes.Red
            btnNext.IsEnabled = False
        Else
            txtPNR.BorderBrush = m_DefaultBrush
            txtPNR.ToolTip = Nothing
        End If

        ' Runs independently of the PNR checks, so both fields can be marked at once.
        If Not cmbDstnrzk.Text = "" AndAlso cmbDstnrzk.Text.Length > 200 Then
            cmbDstnrzk.ToolTip = "Diese Dienststelle ist zu lang."
            cmbDstnrzk.BorderBrush = Brushes.Red
            btnNext.IsEnabled = False
        Else
            ' Resets to the brush saved from txtPNR, not to the combo box's own original border.
            cmbDstnrzk.BorderBrush = m_DefaultBrush
            cmbDstnrzk.ToolTip = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Next is enabled only when name, user, PNR, organisation and office are all non-empty and a
    ''' next page exists. Licence and tenant are not required.
    ''' </summary>
    Private Sub Pruefen()
        If Not txtName.Text = "" AndAlso Not cmbUser.Text = "" AndAlso
            Not txtPNR.Text = "" AndAlso Not cmbOrg.Text = "" AndAlso
            Not cmbDstnrzk.Text = "" AndAlso Not m_NextPage Is Nothing Then
            btnNext.IsEnabled = True
        Else
            btnNext.IsEnabled = False
        End If

        ' The name lookup needs a PNR, so its button is enabled only while one is entered.
        btnGetName.IsEnabled = Not txtPNR.Text = ""
    End Sub

    ''' <summary>
    ''' Runs GetValuesFromT_FMS_PERSON with the current PNR, name and office texts.
    ''' </summary>
    Private Sub btnGetName_Click(sender As Object, e As RoutedEventArgs) Handles btnGetName.Click
        Database.GetValuesFromT_FMS_PERSON(txtPNR.Text, txtName.Text, cmbDstnrzk.Text)
    End Sub

    ''' <summary>
    ''' Repeats the same lookup as btnGetName_Click once the person selector dialog closes.
    ''' </summary>
    Private Sub PersonSelector_DialogClosed(sender As Object, e As RoutedEventArgs)
        Database.GetValuesFromT_FMS_PERSON(txtPNR.Text, txtName.Text, cmbDstnrzk.Text)
    End Sub
End Class
