' Lets the user browse and edit a tree of order templates (catalogues with numbered positions up
' to five levels deep) held by an ATVEditVorlagenViewModel that the view creates itself. Selecting
' a tree node shows that node's children. The context-menu handlers create and delete rows in the
' database directly through the view model's ds and then call Load to rebuild the tree. Renaming
' and grid or combo edits change only the loaded objects and set IsDirty, so those changes stay in
' memory until the view model writes them.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports ISH.Wpf.Common

Public Class ucATVVorlagen


    Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        If DataContext IsNot Nothing Then
            RemoveHandler DirectCast(DataContext, ATVEditVorlagenViewModel).Reload, AddressOf DisableBtnSave
        End If
        DataContext = New ATVEditVorlagenViewModel
        AddHandler DirectCast(DataContext, ATVEditVorlagenViewModel).Reload, AddressOf DisableBtnSave
    End Sub

    Private Sub TreeViewItem_Selected(sender As TextBlock, e As RoutedEventArgs)
        ' The TextBlock's Tag holds the node's Auftragsvorlage; its SubVorlagen are copied into a
        ' new collection, so the list shown is a snapshot of that node's children.
        Dim vorlage As Auftragsvorlage = sender.Tag
        Dim vm As ATVEditVorlagenViewModel = Me.DataContext
        vm.VorlagenView = New ObservableCollection(Of Auftragsvorlage)(vorlage.SubVorlagen)
        vm.CurrentParent = sender.Tag
    End Sub

    Private Sub Button_Loaded(sender As Object, e As RoutedEventArgs)
        ' The exact-type test excludes classes derived from Button, so only plain buttons run
        ' their command as soon as they load.
        If sender.GetType Is GetType(System.Windows.Controls.Button) Then
            Dim btn As Button = sender
            btn.Command.Execute(btn.CommandParameter)
        End If
    End Sub

    Private Sub dgKategorien_CellEditEnding(sender As Object, e As ISH.Wpf.Controls.DataGridCellEditEndingEventArgs)
        ' DataContext is typed Object, so IsDirty is resolved by late binding at run time.
        Me.DataContext.IsDirty = True
    End Sub

    ''' <summary>
    ''' The text cells are text boxes at all times, so typing into them starts no cell edit (and no
    ''' CellEditEnding); the typed text marks the change here.
    ''' </summary>
    Private Sub dgKategorien_PreviewTextInput(sender As Object, e As System.Windows.Input.TextCompositionEventArgs)
        Me.DataContext.IsDirty = True
    End Sub

    Private Sub dgKategorien_BeginningEdit(sender As Object, e As ISH.Wpf.Controls.DataGridBeginningEditEventArgs)

    End Sub

    Private Sub cmbATVBereiche_DropDownClosed(ByVal sender As Object, e As EventArgs)
    End Sub

    Private Sub btnDeleteClick(sender As Object, e As RoutedEventArgs)
    End Sub

    Private Sub txtZugewOkat_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
    End Sub

    Private Sub txtZugewOkat_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
    End Sub

    Private Sub dgKategorien_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
    End Sub

    Private Sub MenuItem_ClickDelete(sender As MenuItem, e As RoutedEventArgs)
        Dim vorlage As Auftragsvorlage = sender.Tag
        Dim vm As ATVEditVorlagenViewModel = Me.DataContext
        ' A node whose OVorlage equals the text form of Guid.Empty is treated as a whole
        ' catalogue; any other node is a single template row.
        Select Case vorlage.OVorlage
            Case Guid.Empty.ToString
                Dim SQL = ""

                ' Both deletes go in one batch: the catalogue row, then every template row filed
                ' under it. The Return that follows skips the single-row delete below.
                SQL &= "delete from ATV_Pos_Template_Katalog where KATALOG_UID = @katid" & vbNewLine
                SQL &= "delete from ATV_Pos_Template where KATALOG_UID = @katid" & vbNewLine

                Dim param = vm.ds.GetNewParameter("@katid", sender.Tag.TemplateID)

                vm.ds.RunQuery(SQL, New System.Data.Common.DbParameter() {param})
                vm.Load()
                Return
        End Select

        Dim SQL2 = ""

        SQL2 &= "delete from ATV_Pos_Template where TEMPLATE_POS_UID = @tempid" & vbNewLine
        Dim param1 = vm.ds.GetNewParameter("@tempid", sender.Tag.TemplateID)

        vm.ds.RunQuery(SQL2, New System.Data.Common.DbParameter() {param1})
        vm.Load()
    End Sub

    Private Sub MenuItem_ClickCreate(sender As MenuItem, e As RoutedEventArgs)
        Dim Vorlage As Auftragsvorlage = sender.Tag
        Dim vm As ATVEditVorlagenViewModel = Me.DataContext
        Dim newGuid = Guid.NewGuid
        ' A node with no TemplateID cannot be a parent position, so it gets a new sibling
        ' catalogue with a fixed name instead.
        If Vorlage.TemplateID = Guid.Empty Then
            Dim SQL = ""

            SQL &= "insert into ATV_Pos_Template_Katalog(KATALOG_UID,NAME)" & vbNewLine
            SQL &= "VALUES(@katid,'neuer Katalog')" & vbNewLine
            Dim param = vm.ds.GetNewParameter("@katid", newGuid)
            vm.ds.RunQuery(SQL, New System.Data.Common.DbParameter() {param})
            vm.Load()
            Return
        End If
        ' A filled Pos4 means all five levels are used, so no deeper position can be created.
        If Vorlage.Pos4 Is Nothing OrElse Vorlage.Pos4.IsEmpty Then
            Dim akt_pos = New List(Of String)
            With akt_pos
                .Add(Vorlage.Pos0)
                .Add(Vorlage.Pos1)
                .Add(Vorlage.Pos2)
                .Add(Vorlage.Pos3)
                .Add(Vorlage.Pos4)
            End With
            Dim Pos_Text = ""
            Dim Letzte_Pos As List(Of KeyValuePair(Of Guid, String))
            Dim Neue_Pos_Besatz = ""
            Dim i As Integer = 1
            Dim i2 = 0
            ' Filled levels build the prefix, e.g. "2-" then "2-3-", and i2 counts them. The first
            ' empty level takes the lowest free number. For example, with "2-3-1" and "2-3-2"
            ' already present, the candidate goes from 1 to 3, giving "2-3-3" and level 2 = "3".
            For Each value In akt_pos
                If value Is Nothing OrElse value.IsEmpty Then
                    Letzte_Pos = vm.GetAllPos()
                    Neue_Pos_Besatz = Pos_Text
                    Pos_Text &= i.ToString()
                    ' Positions are looked up under the catalogue key: the node's own TemplateID
                    ' when it is a catalogue (Katalog empty), otherwise the catalogue it belongs
                    ' to. The KeyValuePair must match on both key and text.
                    If Vorlage.Katalog = Guid.Empty Then

                        While Letzte_Pos.Contains(New KeyValuePair(Of Guid, String)(Vorlage.TemplateID, Pos_Text))
                            i += 1
                            Pos_Text = Neue_Pos_Besatz
                            Pos_Text &= i.ToString()
                        End While
                    Else
                        While Letzte_Pos.Contains(New KeyValuePair(Of Guid, String)(Vorlage.Katalog, Pos_Text))
                            i += 1
                            Pos_Text = Neue_Pos_Besatz
                            Pos_Text &= i.ToString()
                        End While
                    End If

                    ' Only the level at i2 gets the new number; deeper levels stay as they were
                    ' read, and the loop ends at this first empty level.
                    akt_pos(i2) = i.ToString
                    Exit For
                Else
                    Pos_Text &= value & "-"
                    i2 += 1
                End If
            Next
            Dim SQL2 = ""

            SQL2 &= "Insert into ATV_Pos_Template(TEMPLATE_POS_UID,KATALOG_UID,POS_NR_EB0,POS_NR_EB1,POS_NR_EB2,POS_NR_EB3,POS_NR_EB4,POS_NR_GES,TEXT1)" & vbNewLine
            SQL2 &= "VALUES(@tempid,@katid,@pos0,@pos1,@pos2,@pos3,@pos4,@posGes,'Neue Vorlage')" & vbNewLine

            Dim param1 = vm.ds.GetNewParameter("@tempid", newGuid)
            Dim param2 As System.Data.Common.DbParameter
            If Vorlage.Katalog = Guid.Empty Then
                param2 = vm.ds.GetNewParameter("@katid", Vorlage.TemplateID)
            Else
                param2 = vm.ds.GetNewParameter("@katid", Vorlage.Katalog)
            End If

            Dim param3 = vm.ds.GetNewParameter("@pos0", akt_pos(0))
            Dim param4 = vm.ds.GetNewParameter("@pos1", akt_pos(1))
            Dim param5 = vm.ds.GetNewParameter("@pos2", akt_pos(2))
            Dim param6 = vm.ds.GetNewParameter("@pos3", akt_pos(3))
            Dim param7 = vm.ds.GetNewParameter("@pos4", akt_pos(4))
            ' POS_NR_GES stores the full dotted path built above, such as "2-3-3", alongside the
            ' separate level columns.
            Dim param8 = vm.ds.GetNewParameter("@posGes", Pos_Text)

            vm.ds.RunQuery(SQL2, New System.Data.Common.DbParameter() {param1, param2, param3, param4, param5, param6, param7, param8})
            vm.Load()
            Return
        Else
            MessageBox.Show("Für dieses Element können keine Unterelemente erstellt werden", "Kein Unterelement", System.Windows.MessageBoxButton.OK)
            Return
        End If
    End Sub

    Private Sub combo_SelChanged(sender As ComboBox, e As Object)
        Me.DataContext.IsDirty = True
    End Sub

    Private Sub MenuItem_ClickEdit(sender As MenuItem, e As RoutedEventArgs)
        Dim vorlage As Auftragsvorlage = sender.Tag
        Dim vm As ATVEditVorlagenViewModel = Me.DataContext
        Dim alterText = vorlage.Text1
        ' An empty TemplateID marks the same top-level node that cannot take positions, and it
        ' cannot be renamed either.
        If vorlage.TemplateID = Guid.Empty Then
            MessageBox.Show("Dieses Element darf nicht umbenannt werden", "Kein Umbenennen", System.Windows.MessageBoxButton.OK)
            Return
        End If
        ' The popup's callback writes the entered text straight into the loaded object; unlike
        ' create and delete, no query runs here, and IsDirty is set right after the popup is
        ' shown.
        Dim popup As New ISH.BLL.TextPopup("", Sub(enteredText) vorlage.Text1 = enteredText)

        popup.Show()
        vm.IsDirty = True
    End Sub

    Private Sub DisableBtnSave()
    End Sub

End Class
