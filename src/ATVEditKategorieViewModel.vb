' Loads order categories from the ATV_KATEGORIE table into an in-memory tree under a synthetic
' root with ID 0, and lets a WPF view edit, recolour, save or discard them. Load creates the root,
' and InitKategorien then reads each row and hangs it under the category whose ID equals its
' OKategorie, found through the recursive FindKategorie search. The root's children are then
' exposed through a filtered CollectionView. The raw rows are also kept as KategorieView, from
' which OKategorienView derives the list of possible parent categories. A save, and a confirmed
' reject, both end by calling Load again, so the tree is rebuilt from the database.
Imports ISHObjectLibrary
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports Microsoft.Practices.Prism.Commands

Public Class ATVEditKategorieViewModel : Implements INotifyPropertyChanged

#Region "Fields"
    Private m_Kategorien As List(Of Auftragskategorie)
    Public m_KategorienView As CollectionView
    Private m_SelectedKategorie As Auftragskategorie
    ''' <summary>
    ''' Default view of the table last read by InitKategorien; OKategorienView copies its table, so
    ''' this must be set before that property is read.
    ''' </summary>
    Private m_KategorieView As DataView
    Private m_isDirty As Boolean

#End Region

#Region "Properties"
    Public Property Kategorien() As List(Of Auftragskategorie)
        Get
            Return m_Kategorien
        End Get
        Set(ByVal value As List(Of Auftragskategorie))
            m_Kategorien = value
            OnPropertyChanged("Kategorien")
        End Set
    End Property

    Public Property KategorienView() As CollectionView
        Get
            Return m_KategorienView
        End Get
        Set(ByVal value As CollectionView)
            m_KategorienView = value
            OnPropertyChanged("KategorienView")
        End Set
    End Property
    ''' <summary>
    ''' Setting this raises no PropertyChanged; it is the category the colour command acts on, and
    ''' when it is Nothing, OnChangeColor ends in its error handler.
    ''' </summary>
    Public Property SelectedKategorie() As Auftragskategorie
        Get
            Return m_SelectedKategorie
        End Get
        Set(ByVal value As Auftragskategorie)
            m_SelectedKategorie = value
        End Set
    End Property

    ''' <summary>
    ''' Die Ansicht in der Auftragskategorien bezogen auf den Inhalt bereits vorselektiert wurden
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property KategorieView() As DataView
        Get
            Return m_KategorieView
        End Get
        Set(ByVal value As DataView)
            m_KategorieView = value
            OnPropertyChanged("KategorieView")
        End Set
    End Property

    ''' <summary>
    ''' Die Ansicht in der Oberkategorien bezogen auf den Inhalt bereits vorselektiert wurden
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property OKategorienView() As DataView
        Get
            ' Works on a copy, so the placeholder row added below never reaches the table behind
            ' KategorieView; every read builds a new copy and a new view.
            Dim oldData As DataTable = KategorieView.Table.Copy()
            Dim rowFound As DataRow() = oldData.Select("Kategorie = 'keine Oberkategorie'")

            ' The placeholder uses ID 0, the same ID as the root built in Load, so choosing it
            ' makes a category top-level; it is added only when no row already carries that name,
            ' and AcceptChanges marks it unchanged in the copy.
            If rowFound.Length = 0 Then
                'Add the row.
                Dim NewRow As DataRow = oldData.NewRow()
                NewRow("ID") = 0
                NewRow("Kategorie") = "keine Oberkategorie"
                NewRow("IsOKategorie") = 1
                oldData.Rows.Add(NewRow)
                oldData.AcceptChanges()
            End If

            ' Only rows flagged as parent categories are listed, by ascending ID; e.g. the
            ' placeholder 0 and rows 3 and 7 with IsOKategorie=1 appear as 0, 3, 7.
            Return New DataView(oldData, "IsOKategorie=1", "ID ASC", DataViewRowState.CurrentRows)
        End Get
        Set(ByVal value As DataView)

        End Set
    End Property

    Public Property IsDirty() As Boolean
        Get
            Return m_isDirty
        End Get
        Set(ByVal value As Boolean)
            m_isDirty = value
            OnPropertyChanged("IsDirty")
        End Set
    End Property


#End Region


#Region "Building Blocks"
    Private Property ds() As ISH.XMLStructure.ISHDataSource
    Sub New()
        ' ds must be assigned before Load, because InitKategorien queries through it.
        ds = Database.m_DataSource

        Load()
    End Sub

    Public Sub Load()

        ' The root never comes from the table; rows whose OKategorie is 0, or null, are attached
        ' under it.
        Kategorien = New List(Of Auftragskategorie)() From {New Auftragskategorie() With {.ID = 0, .Name = "Alle Kategorien", .IsDirty = False}}

        InitKategorien()

        ' The view wraps the root's direct children, so the root itself is not shown;
        ' Kategorien.First is that root, as the list is created with it as its only element.
        KategorienView = CType(CollectionViewSource.GetDefaultView(Kategorien.First.SubKategorien), CollectionView)
        ' The filter hides categories marked Deleted without removing them from the tree, so they
        ' are still in SubKategorien when saving.
        KategorienView.Filter = Function(kat) Not kat.Deleted

        ' Raised after the tree and view are rebuilt, so listeners see the new state.
        RaiseEvent Reload()
    End Sub

    Public Sub InitKategorien()
        Try
            ' Ordering by OKategorie puts top-level rows (OKategorie 0) first, so they are in the
            ' tree before rows naming them as parent; a row whose parent has not been added yet is
            ' not found by the search and is only logged, not added.
            Dim dtKategorien As DataTable = ds.RunQuery("SELECT * FROM ATV_KATEGORIE ORDER BY OKategorie ASC, ID ASC")
            If Not dtKategorien Is Nothing Then


                KategorieView = dtKategorien.DefaultView
                For Each kategorie In dtKategorien.Rows
                    Dim k As New Auftragskategorie
                    k.ID = kategorie("ID")
                    ' Null columns become defaults: an empty name, False flags, parent 0 (the
                    ' root), and Nothing for Sort and Color.
                    k.Name = If(IsDBNull(kategorie("Kategorie")), "", kategorie("Kategorie"))
                    k.IsPos = If(IsDBNull(kategorie("IsPos")), False, kategorie("IsPos"))
                    k.OKategorie = If(IsDBNull(kategorie("OKategorie")), 0, kategorie("OKategorie"))
                    k.IsOKategorie = If(IsDBNull(kategorie("IsOKategorie")), False, kategorie("IsOKategorie"))
                    k.Sort = If(IsDBNull(kategorie("Sort")), Nothing, kategorie("Sort"))
                    ' A colour string that ColorConverter cannot parse throws, which ends the
                    ' whole loop in the Catch below; categories read before that row stay in the
                    ' tree.
                    k.Color = If(IsDBNull(kategorie("Color")), Nothing, New SolidColorBrush(CType(ColorConverter.ConvertFromString(kategorie("Color").ToString()), Color)))

                    With k
                        .Bereiche = ISH.BLL.FMAuftragsverwaltung.GetAssignmentBereiche(ds, .ID, "Kategorie", "ID")

                        If .Bereiche.Rows.Count > 0 Then
                            ' The first row returned for the assignment is dropped, and
                            ' AcceptChanges then leaves the remaining rows without pending
                            ' changes.
                            .Bereiche.Rows.RemoveAt(0)
                        End If

                        .Bereiche.AcceptChanges()

                        Dim parent As Auftragskategorie = FindKategorie(.OKategorie, Kategorien)
                        If parent Is Nothing Then
                            ISH.LogHandler.LogInfo(GetType(ATVEditKategorieViewModel), "In 'ATV_KATEGORIE' ist zumindest eine Subkategorie die eine OKategorie referenziert die nicht existiert!")
                        Else
                            'Zu den Unterkategorien aufnehmen
                            parent.SubKategorien.Add(k)
                        End If
                        ' Reset after all properties are filled, so the freshly loaded category
                        ' starts as unchanged.
                        .IsDirty = False
                        .IsInitializing = False
                    End With
                Next

            End If
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(ATVEditKategorieViewModel), "Fehler beim Laden der Auftragskategorien", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Depth-first search through kats and all their SubKategorien, returning the first category
    ''' whose ID equals id, or Nothing when none matches; e.g. with root 0, children 4 and 9, and 12
    ''' under 4, searching 12 visits 0, then 4, then 12.
    ''' </summary>
    Public Function FindKategorie(id As String, kats As List(Of Auftragskategorie)) As Auftragskategorie
        Dim k As Auftragskategorie = Nothing
        For Each kategorie In kats
            If kategorie.ID = id Then Return kategorie
            k = FindKategorie(id, kategorie.SubKategorien)
            If k IsNot Nothing Then Return k
        Next
        Return k
    End Function

    Private Function GetAlleKategorien()
        Dim sQuery = ""
        sQuery = sQuery & "SELECT ID,Kategorie,IsPos,OKategorie,IsOKategorie,Sort,Color" & vbCrLf &
            "FROM ATV_Kategorie"
    End Function

#End Region

#Region "Commands"

    Private ReadOnly m_CommandChangeColor As New DelegateCommand(Of String)(AddressOf OnChangeColor, AddressOf OnCanChangeColor)
    Public ReadOnly Property CommandChangeColor As DelegateCommand(Of String)
        Get
            Return m_CommandChangeColor
        End Get
    End Property
    ''' <summary>
    ''' Opens a WinForms colour dialog preset to the selected category's colour, or white when that
    ''' colour is missing or cannot be parsed; on OK the category gets a brush with the picked ARGB
    ''' values.
    ''' </summary>
    Private Sub OnChangeColor(param As String)
        Dim strColorId As String
        Dim colorPicker As System.Windows.Forms.ColorDialog
        Try
            colorPicker = New System.Windows.Forms.ColorDialog
            Try
                colorPicker.Color = System.Drawing.ColorTranslator.FromHtml(SelectedKategorie.Color?.Color.ToString())
            Catch ex As Exception
                colorPicker.Color = System.Drawing.Color.White
            End Try

            If colorPicker.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                strColorId = colorPicker.Color.ToArgb.ToString("X")
                If strColorId = "0" Then
                    strColorId = "00000000"
                End If

                strColorId = strColorId.Substring(2, 6)

                SelectedKategorie.Color = New SolidColorBrush(Windows.Media.Color.FromArgb(colorPicker.Color.A,
                                                                    colorPicker.Color.R,
                                                                    colorPicker.Color.G,
                                                                    colorPicker.Color.B))
                ' Auftragskategorie raises no change events, so the view is refreshed to show the
                ' new colour (not while a row is being edited), and the change counts as unsaved.
                If Not CType(KategorienView, IEditableCollectionView).IsEditingItem Then KategorienView.Refresh()
                Me.IsDirty = True

            End If
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(StatusEditViewModel), ex.Message, ex)
        End Try

    End Sub
    Private Function OnCanChangeColor(param As String) As Boolean
        Return True
    End Function

#End Region


#Region "for INotifyPropertyChanged"
    ''' <summary>
    ''' Wird aufgerufen, wenn sich ein Property ändert
    ''' </summary>
    ''' <remarks></remarks>
    Public Event PropertyChanged(ByVal obj As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Name von Property übergeben, damit sich View aktualisiert
    ''' </summary>
    ''' <param name="Name"></param>
    ''' <remarks></remarks>
    Public Sub OnPropertyChanged(ByVal Name As String)
        ' Exceptions from any PropertyChanged handler are swallowed, so a failing handler cannot
        ' stop the setter that raised the event.
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
        Catch
        End Try
    End Sub
#End Region

#Region "CommandSave"

    Private ReadOnly m_CommandSave As New DelegateCommand(Of String)(AddressOf OnSave, AddressOf OnCanSave)

    Public ReadOnly Property CommandSave As DelegateCommand(Of String)
        Get
            Return m_CommandSave
        End Get
    End Property

    ''' <summary>
    ''' Saves the root's list of children, then the child list of each top-level category that has
    ''' children.
    ''' </summary>
    Private Sub OnSave(ByVal param As String)
        Try
            'Die Hauptkategorie speichern
            Auftragskategorie.SaveSubKategorien(Kategorien(0))
            'Alle Subkategorien aus der Hauptkategorie speichern

            For Each main In Kategorien(0).SubKategorien
                If main.SubKategorien.Count > 0 Then
                    Auftragskategorie.SaveSubKategorien(main)
                End If
            Next


            MessageBox.Show("Die Kategorien wurden erfolgreich gespeichert.", "Speichern erfolgreich", MessageBoxButton.OK, MessageBoxImage.Information)

            Me.IsDirty = False
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(ATVEditKategorieViewModel), ex.Message, ex)
        End Try


        ' Runs whether or not saving succeeded, so the tree is rebuilt from the database and edits
        ' that failed to save are no longer in memory.
        Load()

    End Sub

    Private Function OnCanSave(ByVal param As String) As Boolean
        Return True
    End Function
#End Region

#Region "CommandReject"

    Private ReadOnly m_CommandReject As New DelegateCommand(Of String)(AddressOf OnReject, AddressOf OnCanReject)

    Public ReadOnly Property CommandReject As DelegateCommand(Of String)
        Get
            Return m_CommandReject
        End Get
    End Property
    Private Sub OnReject(ByVal param As String)
        If MsgBox("Wollen Sie die Änderungen wirklich rückgängig machen?", MsgBoxStyle.YesNo, "Änderungen verwerfen?") = MsgBoxResult.Yes Then
            ' CancelEdit runs on every category from the root down before Load rebuilds the tree
            ' from the database.
            RevertChanges(Kategorien.First())

            'Alle Subkategorien aus der Hauptkategorie neu Laden

            Me.IsDirty = False
            Load()
            KategorienView.Refresh()
        End If
    End Sub

    Private Function OnCanReject(ByVal param As String) As Boolean
        Return True
    End Function

#End Region

#Region "Helper Methodes"

    ''' <summary>
    ''' Änderungen an den Kategorien rückgängig machen
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RevertChanges(ByVal kategorie As Auftragskategorie)

        'Wiederherstellen
        kategorie.CancelEdit()

        'Alle Subkategorien rekursiv wiederherstellen
        kategorie.SubKategorien.ForEach(
            Sub(kat)
                ' The recursion reaches every level of the tree, not only the root's direct
                ' children.
                RevertChanges(kat)
            End Sub)

    End Sub

#End Region

#Region "Events"
    ''' <summary>
    ''' Raised at the end of each Load.
    ''' </summary>
    Public Shadows Event Reload()
#End Region

End Class
