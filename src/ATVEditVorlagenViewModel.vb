' Backs an editor for a tree of work templates, where a root node holds one child per catalog and
' each catalog holds positions nested by their dashed number. Load builds the root and lets
' InitVorlagen read catalogs and positions in one query, hanging each row under its parent. It
' then exposes the root's children through VorlagenView for the grid. Grid adds and removes pass
' through OnCollectionChanged, which writes them into CurrentParent's children and flags removals,
' while IsDirty gates CommandSave. A save, or a confirmed reject, ends in a fresh Load that
' rebuilds the tree from the database.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Windows
Imports ISH
Imports ISH.Wpf.Common.Extensions
Imports ISH.XMLStructure
Imports ISHObjectLibrary
Imports Microsoft.Practices.Prism.Commands


Public Class ATVEditVorlagenViewModel
	Implements INotifyPropertyChanged

	Public Event Reload()
	Public ReadOnly Property CommandDeleteElement As New DelegateCommand(Of Object)(AddressOf OnDeleteElement, AddressOf OnCanDeleteElement)
	''' <summary>
	''' The item is flagged before it leaves the grid, and it stays in its parent's SubVorlagen, so
	''' the flag is what marks it as gone. The Remove also fires OnCollectionChanged, which sets the
	''' same flags again. Exceptions, such as a param that is not an Auftragsvorlage, are swallowed.
	''' </summary>
	Private Sub OnDeleteElement(ByVal param As Object)
		Try
			Dim vor As Auftragsvorlage = CType(param, Auftragsvorlage)
			vor.Deleted = True
			VorlagenView.Remove(vor)
			IsDirty = True
		Catch ex As Exception
		End Try
	End Sub
	Private Function OnCanDeleteElement(ByVal param As Object) As Boolean
		Return True
	End Function
    Public Property Vorlagen As List(Of Auftragsvorlage)
        Get
            Return m_Vorlagen
        End Get
        Set(value As List(Of Auftragsvorlage))
            m_Vorlagen = value
            OnPropertyChanged("Vorlagen")
        End Set
    End Property
    Public Property VorlagenView As ObservableCollection(Of Auftragsvorlage)
        Get
            Return m_VorlagenView
        End Get
        Set(value As ObservableCollection(Of Auftragsvorlage))
            m_VorlagenView = value
            OnPropertyChanged("VorlagenView")
        End Set
    End Property
    Public Property CurrentParent As Auftragsvorlage
        Get
            Return m_currentParent
        End Get
        Set(value As Auftragsvorlage)
            m_currentParent = value
        End Set
    End Property
    ''' <summary>
    ''' CurrentParent is the node whose children the grid shows (the root after Load). OVorlage takes
    ''' the parent's id before the new item gets a fresh TemplateID, and Katalog the catalog it
    ''' belongs to, as for a position created from the tree.
    ''' </summary>
    Public Sub OnCollectionChanged(sender As ObservableCollection(Of Auftragsvorlage), e As NotifyCollectionChangedEventArgs) Handles m_VorlagenView.CollectionChanged
        ' Only changes to the collection currently held in m_VorlagenView arrive here, since
        ' WithEvents moves the handler whenever VorlagenView is reassigned. Building a collection
        ' from a list in Load raises no Add, so loaded items are never treated as new.
        If e.Action = NotifyCollectionChangedAction.Add Then
            For Each vor As Auftragsvorlage In e.NewItems
                vor.OVorlage = CurrentParent.TemplateID.ToString()
                vor.Katalog = If(CurrentParent.Katalog = Guid.Empty, CurrentParent.TemplateID, CurrentParent.Katalog)
                CurrentParent.SubVorlagen.Add(vor)
                vor.IsAdded = True
                vor.TemplateID = Guid.NewGuid()
            Next
        ElseIf e.Action = NotifyCollectionChangedAction.Remove Then
            ' Removal from the view leaves the item in CurrentParent.SubVorlagen; only the Deleted
            ' flag marks it as gone, and PosUnique skips it for that reason.
            For Each vor As Auftragsvorlage In e.OldItems
                vor.Deleted = True
                IsDirty = True
            Next
        End If
    End Sub

    Public Property SelectedVorlage As Auftragsvorlage
        Get
            Return m_SelectedVorlage
        End Get
        Set(value As Auftragsvorlage)
            m_SelectedVorlage = value
        End Set
    End Property
    Public Property VorlageView As DataView
        Get
            Return m_VorlageView
        End Get
        Set(value As DataView)
            m_VorlageView = value
            OnPropertyChanged("VorlageView")
        End Set
    End Property


    Private m_isDirty As Boolean

    Public Property IsDirty As Boolean
        Get
            Return m_isDirty
        End Get
        Set(value As Boolean)
            m_isDirty = value
            OnPropertyChanged("IsDirty")
            ' Save's CanExecute reads IsDirty, so the command is re-queried on every change of the
            ' flag.
            CommandSave.RaiseCanExecuteChanged()
        End Set
    End Property

    Private deletedVorlagen As List(Of Auftragsvorlage) = New List(Of Auftragsvorlage)()

    Public Property ds As ISHDataSource = Database.m_DataSource
    Public Sub New()
        InitTypen()
        InitEinheiten()
        Load()
    End Sub
    ''' <summary>
    ''' Vorlagen is replaced with a new one-node list, so objects from earlier loads, and any edits
    ''' left in them, drop out of the tree.
    ''' </summary>
    Public Sub Load()
        Vorlagen = New List(Of Auftragsvorlage) From {
            New Auftragsvorlage() With {.TemplateID = Guid.Empty, .Text1 = "Alle Vorlagen"
            }
        }
        InitVorlagen()
        ' The grid starts on the catalogs, so rows added there belong to the root.
        CurrentParent = Vorlagen(0)
        ' If building the view from the root's children fails, the grid falls back to showing the
        ' root list itself.
        Try
            VorlagenView = New ObservableCollection(Of Auftragsvorlage)(Vorlagen(0).SubVorlagen)
        Catch ex As Exception
            VorlagenView = New ObservableCollection(Of Auftragsvorlage)(Vorlagen)
        End Try
        OnPropertyChanged("Vorlagen")
        ' Reload lets listeners refresh after the tree and the view have both been replaced.
        RaiseEvent Reload()
    End Sub
    Public ReadOnly Property CommandInit As New DelegateCommand(Of String)(Sub() Load())
    Public Sub InitVorlagen(Optional param As String = "")
        Try
            ' The first branch reads positions, with blank number parts turned into NULL. Its
            ' OVorlage names the parent: the catalog UID for a number without a dash, otherwise
            ' the number up to its last dash. For PosGes '1-2-3', len is 5 and reverse '3-2-1' has
            ' the dash at 2, so substring(1, 5-2) gives '1-2'. The second branch adds one row per
            ' catalog with IsOVorlage 1. Rows with a 36-character OVorlage come first, then all
            ' rows sort by number parts as integers. Because SQL Server sorts NULL first, catalogs
            ' precede their top-level positions, and '1-2' precedes '1-2-3'.
            Dim commandString As String = "select * from (select TEMPLATE_POS_UID as TemplateID
,case when POS_NR_EB0 = '' then NULL else POS_NR_EB0 end as Pos0
,case when POS_NR_EB1 = '' then NULL else POS_NR_EB1 end as Pos1
,case when POS_NR_EB2 = '' then NULL else POS_NR_EB2 end as Pos2
,case when POS_NR_EB3 = '' then NULL else POS_NR_EB3 end as Pos3
,case when POS_NR_EB4 = '' then NULL else POS_NR_EB4 end as Pos4
,case when POS_NR_GES = '' then NULL else POS_NR_GES end as PosGes
,case when temp.TEMPLATE_POS_UID is NULL then kat.NAME else Text1 end as Text1
,Text2
,Text3
,Text4
,Text5
,Text6
,AUFWAND_TYPID As TypID
,AUFWAND_WERT as Wert
,AUFWAND_EINHEITID as EinheitID
,ein.Einheit as Einheit
,AUFWAND_TARIF as Tarif
,AUFWAND_KOSTEN as Kosten
,AUFWAND_WERT_VORGABE as WertVorgabe
,case when Kosten_ID = '' then NULL else Kosten_ID end as KostenID
,0 as IsOVorlage 
,case when not POS_NR_GES like '%-%' then convert(nvarchar(max),kat.KATALOG_UID) else  substring(POS_NR_GES,1,len(POS_NR_GES) - CHARINDEX('-', reverse(POS_NR_GES))) end as OVorlage
,kat.KATALOG_UID as OKatalog
from ATV_Pos_Template temp
inner join ATV_Pos_Template_Katalog kat on temp.KATALOG_UID = kat.KATALOG_UID
left join ATV_Einheit ein on temp.AUFWAND_EINHEITID = ein.ID
UNION
select 
KATALOG_UID as TemplateID
,NULL as Pos0
,NULL as Pos1
,NULL as Pos2
,NULL as Pos3
,NULL as Pos4
,NULL as PosGes
,NAME as Text1
,NULL as Text2
,NULL as Text3
,NULL as Text4
,NULL as Text5
,NULL as Text6
,NULL As TypID
,NULL as Wert
,NULL as EinheitID
,NULL as Tarif
,NULL as Einheit
,NULL as Kosten
,NULL as WertVorgabe
,NULL as KostenID
,1 as IsOVorlage 
,'00000000-0000-0000-0000-000000000000' as OVorlage
,NULL as OKatalog
from ATV_Pos_Template_Katalog)a
order by case when LEN(OVorlage) = 36 then 0 else 1 end, cast(Pos0 As int),cast(Pos1 As int),cast(Pos2 As int),cast(Pos3 As int),cast(Pos4 As int)
"
			Dim table As DataTable = ds.RunQuery(commandString)
            If table IsNot Nothing Then
                ' VorlageView exposes the raw query rows alongside the tree.
                VorlageView = table.DefaultView
                For Each row In table.Rows
					' DBNull columns become "", 0, 0.0 or False. Catalog rows have no OKatalog, so
					' their Katalog gets the type's default.
					Dim vor As New Auftragsvorlage() With {
						.TemplateID = row("TemplateID"),
						.Pos0 = If(IsDBNull(row("Pos0")), "", row("Pos0")),
						.Pos1 = If(IsDBNull(row("Pos1")), "", row("Pos1")),
						.Pos2 = If(IsDBNull(row("Pos2")), "", row("Pos2")),
						.Pos3 = If(IsDBNull(row("Pos3")), "", row("Pos3")),
						.Pos4 = If(IsDBNull(row("Pos4")), "", row("Pos4")),
						.PosGes = If(IsDBNull(row("PosGes")), "", row("PosGes")),
						.Text1 = If(IsDBNull(row("Text1")), "", row("Text1")),
						.Text2 = If(IsDBNull(row("Text2")), "", row("Text2")),
						.Text3 = If(IsDBNull(row("Text3")), "", row("Text3")),
						.Text4 = If(IsDBNull(row("Text4")), "", row("Text4")),
						.Text5 = If(IsDBNull(row("Text5")), "", row("Text5")),
						.Text6 = If(IsDBNull(row("Text6")), "", row("Text6")),
						.TypID = If(IsDBNull(row("TypID")), 0, row("TypID")),
						.Wert = If(IsDBNull(row("Wert")), 0.0, row("Wert")),
						.EinheitID = If(IsDBNull(row("EinheitID")), 0, row("EinheitID")),
						.Einheit = If(IsDBNull(row("Einheit")), "", row("Einheit")),
						.Tarif = If(IsDBNull(row("Tarif")), 0.0, row("Tarif")),
						.Kosten = If(IsDBNull(row("Kosten")), 0.0, row("Kosten")),
						.WertVorgabe = If(IsDBNull(row("WertVorgabe")), 0.0, row("WertVorgabe")),
						.KostenID = If(IsDBNull(row("KostenID")), 0, row("KostenID")),
						.IsOVorlage = If(IsDBNull(row("IsOVorlage")), False, row("IsOVorlage")),
						.OVorlage = If(IsDBNull(row("OVorlage")), "", row("OVorlage")),
						.Katalog = If(IsDBNull(row("OKatalog")), Nothing, row("OKatalog"))
                    }
                    Dim thisvor As Auftragsvorlage = vor
                    ' The tree is built in a single pass, so a row's parent must already be
                    ' attached, which the query's ordering arranges. OVorlage is matched as a UID
                    ' or as a PosGes within the same catalog. A row whose parent is not found is
                    ' logged and left out of the tree.
                    Dim data As Auftragsvorlage = FindVorlage(thisvor.OVorlage, Vorlagen, thisvor.Katalog)
                    If data Is Nothing Then
                        LogHandler.LogInfo(GetType(ATVEditVorlagenViewModel), "Diese Vorlage referenziert etwas das nicht existiert! Text1: " + thisvor.Text1 + ", PosGes: " + thisvor.PosGes + ", TemplateID: " + thisvor.TemplateID.ToString())
                    Else
                        data.SubVorlagen.Add(thisvor)
                    End If
                    ' Both flags are cleared only after the object is filled and attached.
                    thisvor.IsDirty = False
                    thisvor.IsInitializing = False
                Next
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(ATVEditVorlagenViewModel), "Fehler beim Laden der Auftragsvorlagen", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Searches depth first from vors and returns the first node whose upper-cased TemplateID
    ''' string equals id, or whose PosGes equals id within catalog katid. It returns Nothing when
    ''' nothing matches. A matching node is returned without visiting its children, and a
    ''' non-matching node's subtree is searched before its later siblings. The upper-casing fits SQL
    ''' Server, which renders uniqueidentifier in upper case, while .NET Guid.ToString gives lower
    ''' case.
    ''' </summary>
    Public Function FindVorlage(ByVal id As String, ByVal vors As List(Of Auftragsvorlage), ByVal katid As Guid) As Auftragsvorlage
        Dim backup As Auftragsvorlage = Nothing
        For Each vor In vors
            If vor.TemplateID.ToString().ToUpper() = id Then
                Return vor
            ElseIf vor.PosGes = id AndAlso vor.Katalog = katid Then
                Return vor
            Else
                backup = FindVorlage(id, vor.SubVorlagen, katid)
                If backup IsNot Nothing Then
                    Return backup
                End If
            End If
        Next
        Return backup
    End Function
    ''' <summary>
    ''' Collects (catalog, PosGes) pairs for every position below the catalogs, deleted ones
    ''' included; the catalog level itself is not listed.
    ''' </summary>
    Public Function GetAllPos() As List(Of KeyValuePair(Of Guid, String))
        Dim backup As New List(Of KeyValuePair(Of Guid, String))()
        For Each vor In Vorlagen(0).SubVorlagen
            For Each sub_vor In vor.SubVorlagen
                backup.AddRange(GetAllSubPos(sub_vor))
            Next
        Next
        Return backup
    End Function
    ''' <summary>
    ''' Adds the node, then each child, then recurses into each grandchild. Because recursion starts
    ''' below the children, every node in the subtree appears exactly once. For example, A with
    ''' child B and grandchild C yields A, B, C.
    ''' </summary>
    Public Function GetAllSubPos(ByVal Vorlage As Auftragsvorlage) As List(Of KeyValuePair(Of Guid, String))
        Dim backup As New List(Of KeyValuePair(Of Guid, String))()
        backup.Add(New KeyValuePair(Of Guid, String)(Vorlage.Katalog, Vorlage.PosGes))
        For Each vor In Vorlage.SubVorlagen
            backup.Add(New KeyValuePair(Of Guid, String)(vor.Katalog, vor.PosGes))
            If vor.SubVorlagen IsNot Nothing AndAlso (Not vor.SubVorlagen.IsEmpty()) Then
                For Each sub_vor In vor.SubVorlagen
                    backup.AddRange(GetAllSubPos(sub_vor))
                Next
            End If
        Next
        Return backup
    End Function
	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
	''' <summary>
	''' Exceptions thrown by handlers are swallowed, so a failing listener never breaks the setter
	''' that raised the event.
	''' </summary>
	Public Sub OnPropertyChanged(ByVal Name As String)
		Try
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
		Catch ex As Exception
		End Try
	End Sub


	Public ReadOnly Property CommandSave As New DelegateCommand(Of Object)(AddressOf OnSave, AddressOf OnCanSave)
	Private Sub OnSave(ByVal param As String)
		Try
			' When CheckVorPos finds a duplicate number, OnReject offers to discard all edits.
			If Not CheckVorPos() Then
				OnReject("")
			End If
			' The root's level is saved first, then each catalog that has positions.
			Auftragsvorlage.SaveOberVorlagen(Vorlagen(0))
			For Each vor In Vorlagen(0).SubVorlagen
				If vor.SubVorlagen.Count > 0 Then
					Auftragsvorlage.SaveSubVorlagen(vor)
				End If
			Next
			MessageBox.Show("Die Vorlagen wurden erfolgreich gespeichert.", "Speichern erfolgreich", MessageBoxButton.OK, MessageBoxImage.Information)
			IsDirty = False
		Catch ex As Exception
			LogHandler.ShowError(GetType(ATVEditVorlagenViewModel), ex.Message, ex)
		End Try
		' Load runs after success and after failure alike, so the screen is rebuilt from the
		' database either way.
		Load()
	End Sub
	Private Function OnCanSave(ByVal param As String) As Boolean
		Return IsDirty
	End Function

	''' <summary>
	''' False when a position number (PosGes) occurs twice in one catalog; deleted positions and
	''' what lies below them do not count.
	''' </summary>
	Public Function CheckVorPos() As Boolean
		' One set serves all catalogs, and the key pairs the catalog with PosGes. The same number
		' may therefore repeat across catalogs but not within one. Two live '1-2' in catalog A
		' give False, while '1-2' in A and in B gives True.
		Dim seen As New HashSet(Of KeyValuePair(Of Guid, String))
		' All stops at the first catalog that fails.
		Return Vorlagen(0).SubVorlagen.All(Function(kat) PosUnique(kat.SubVorlagen, seen))
	End Function
	Private Function PosUnique(vorlagen As IEnumerable(Of Auftragsvorlage), seen As HashSet(Of KeyValuePair(Of Guid, String))) As Boolean
		For Each vor In vorlagen
			If vor.Deleted Then Continue For
			' HashSet.Add returns False when the pair is already present.
			If Not seen.Add(New KeyValuePair(Of Guid, String)(vor.Katalog, vor.PosGes)) Then Return False
			If vor.SubVorlagen IsNot Nothing AndAlso Not PosUnique(vor.SubVorlagen, seen) Then Return False
		Next
		Return True
	End Function
	Public ReadOnly Property CommandReject As New DelegateCommand(Of String)(AddressOf OnReject, AddressOf OnCanReject)
	Private Sub OnReject(ByVal param As String)
		If MsgBox("Wollen Sie die Änderungen wirklich rückgängig machen?", MsgBoxStyle.YesNo, "Änderungen verwerfen?") = MsgBoxResult.Yes Then
			' Edits are undone from the root down through CancelEdit, and the tree is then
			' reloaded from the database.
			RevertChanges(Vorlagen.First())
			IsDirty = False
			Load()
		End If
	End Sub
	Private Function OnCanReject(ByVal param As String) As Boolean
		Return True
	End Function

	Private Sub RevertChanges(ByVal vorlage As Auftragsvorlage)
		vorlage.CancelEdit()
		' Visits every descendant depth first and expects SubVorlagen to be set on each node.
		vorlage.SubVorlagen.ForEach(Sub(vor As Auftragsvorlage) RevertChanges(vor))
	End Sub

	Public m_currentParent As Auftragsvorlage
	Private m_SelectedVorlage As Auftragsvorlage
	Private m_VorlageView As DataView
	Private m_Vorlagen As List(Of Auftragsvorlage)
	Public WithEvents m_VorlagenView As ObservableCollection(Of Auftragsvorlage)
	Public Property AlleEinheiten As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)()
	''' <summary>
	''' Dictionary.Add throws on a repeated key, so running InitEinheiten or InitTypen a second time
	''' on the same instance raises an exception. In this class, both run only from the constructor.
	''' </summary>
	Public Sub InitEinheiten()
		Dim commandString As String = "select ID,Einheit from ATV_EINHEIT"
		Dim table As DataTable = ds.RunQuery(commandString)
		For Each zeile In table.Rows
			AlleEinheiten.Add(zeile("ID"), zeile("Einheit"))
		Next
	End Sub
	Public Property AlleTypen As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)()
	Public Sub InitTypen()
		Dim commandString As String = "select * from ATV_Aufwand_Typ"
		Dim table As DataTable = ds.RunQuery(commandString)
		For Each zeile In table.Rows
			AlleTypen.Add(zeile("Autoid"), zeile("Typbezeichnung"))
		Next
	End Sub
End Class
