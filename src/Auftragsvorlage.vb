' Represents an order template entry in a tree, which SaveOberVorlagen writes as a catalog and
' SaveVorlagenR writes as a position whose number is split into five segments, Pos0 to Pos4. The
' segment setters rebuild the joined number in PosGes and push the parent's new segments down to
' every sub-position. The PosGes and Text1 setters keep the display text PosText in step. Setters
' feed a sticky dirty flag that stays False while IsInitializing is True, and BeginEdit and
' CancelEdit snapshot and restore public properties by reflection. SaveSubVorlagen and
' SaveVorlagenR write positions recursively to ATV_Pos_Template, and Copy duplicates one entry's
' own values.
Imports System.ComponentModel
Imports System.Data
Imports System.Data.Common
Imports ISH.Wpf.Common
Imports ISH.BLL

Public Class Auftragsvorlage
    Implements IEditableObject
    Implements ICloneable
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Any exception thrown by a handler is caught and discarded, so a failing listener cannot
    ''' abort the setter that raised the event. Within this class it is raised only for PosGes,
    ''' Text1, EinheitID and IsEditable.
    ''' </summary>
    Public Sub OnPropertyChanged(Name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
        Catch ex As Exception
        End Try
    End Sub
    Private _Deleted As Boolean

    Public Property Deleted() As Boolean
        Get
            Return _Deleted
        End Get
        Set(ByVal value As Boolean)
            _Deleted = value
        End Set
    End Property
    Private _IsInitializing As Boolean = True

    Public Property IsInitializing() As Boolean
        Get
            Return _IsInitializing
        End Get
        Set(ByVal value As Boolean)
            _IsInitializing = value
        End Set
    End Property
    Private _Bereiche As DataTable

    Public Property Bereiche() As DataTable
        Get
            Return _Bereiche
        End Get
        Set(ByVal value As DataTable)
            _Bereiche = value
        End Set
    End Property
    ''' <summary>
    ''' True once OVorlage is set; because this property has no setter, the OVorlage setter
    ''' announces its change.
    ''' </summary>
    Public ReadOnly Property IsEditable() As Boolean
        Get
            Return Not IsNothing(OVorlage)
        End Get
    End Property

    ''' <summary>
    ''' Starts False, so reading IsDirty always finds a value.
    ''' </summary>
    Private _Dirty As Nullable(Of Boolean) = False

    Public Property IsDirty() As Boolean
        Get
            Return _Dirty.Value
        End Get
        Set(ByVal value As Boolean)
            ' True is stored and False keeps the current value. The next line then forces False
            ' while IsInitializing is True, so values assigned during loading or cloning never
            ' make the entry dirty.
            _Dirty = If(value, True, _Dirty)
            _Dirty = If(Not IsInitializing, _Dirty, False)
        End Set
    End Property

    ''' <summary>
    ''' Makes the save methods insert the entry instead of updating it; Deleted is checked before
    ''' this flag.
    ''' </summary>
    Private _IsAdded As Boolean = False

    Public Property IsAdded() As Boolean
        Get
            Return _IsAdded
        End Get
        Set(ByVal value As Boolean)
            _IsAdded = value
        End Set
    End Property

    ''' <summary>
    ''' Row key: TEMPLATE_POS_UID for a position, and KATALOG_UID for an entry handled by
    ''' SaveOberVorlagen.
    ''' </summary>
    Private _TemplateID As Guid

    Public Property TemplateID() As Guid
        Get
            Return _TemplateID
        End Get
        Set(ByVal value As Guid)
            _TemplateID = value
        End Set
    End Property
    ''' <summary>
    ''' Written to Kosten_ID on save, but changing it does not mark the entry dirty.
    ''' </summary>
    Private _KostenID As String

    Public Property KostenID() As String
        Get
            Return _KostenID
        End Get
        Set(ByVal value As String)
            _KostenID = value
        End Set
    End Property
    Private _Pos0 As String

    Public Property Pos0() As String
        Get
            Return _Pos0
        End Get
        Set(ByVal value As String)
            ' The field is stored before ChangeSubVorlagenPos runs, so the list it builds holds
            ' the new value. Each sub-position's segment is then overwritten through its own
            ' setter, which carries the change further down. Example: a parent going from 2-3 to
            ' 4-3 sets Pos0 = "4" on each child, so a child 2-3-5 becomes 4-3-5.
            If _Pos0 <> value Then
                _Pos0 = value
                ChangeSubVorlagenPos(Me, 0)
                IsDirty = True
            End If
            _Pos0 = value
            ' Runs on every assignment, changed or not, and writes the field directly, so the
            ' PosGes setter, its change event and the PosText rebuild are not triggered from here.
            _PosGes = OnPosChanged()

        End Set
    End Property
    Private _Pos1 As String

    Public Property Pos1() As String
        Get
            Return _Pos1
        End Get
        Set(ByVal value As String)
            If _Pos1 <> value Then
                _Pos1 = value
                ChangeSubVorlagenPos(Me, 1)
                IsDirty = True
            End If
            _Pos1 = value
            _PosGes = OnPosChanged()
        End Set
    End Property
    Private _Pos2 As String

    Public Property Pos2() As String
        Get
            Return _Pos2
        End Get
        Set(ByVal value As String)
            If _Pos2 <> value Then
                _Pos2 = value
                ChangeSubVorlagenPos(Me, 2)
                IsDirty = True
            End If
            _Pos2 = value
            _PosGes = OnPosChanged()
        End Set
    End Property
    Private _Pos3 As String

    Public Property Pos3() As String
        Get
            Return _Pos3
        End Get
        Set(ByVal value As String)
            If _Pos3 <> value Then
                _Pos3 = value
                ChangeSubVorlagenPos(Me, 3)
                IsDirty = True
            End If
            _Pos3 = value
            _PosGes = OnPosChanged()
        End Set
    End Property
    Private _Pos4 As String

    Public Property Pos4() As String
        Get
            Return _Pos4
        End Get
        Set(ByVal value As String)
            If _Pos4 <> value Then
                _Pos4 = value
                ChangeSubVorlagenPos(Me, 4)
                IsDirty = True
            End If
            _Pos4 = value
            _PosGes = OnPosChanged()

        End Set
    End Property
    Private _PosGes As String

    Public Property PosGes() As String
        Get
            Return _PosGes
        End Get
        Set(ByVal value As String)
            ' Also rebuilds PosText. When PosGes is Nothing or empty it is just Text1, or "" when
            ' Text1 is Nothing; otherwise number and text are joined by a space, so "1-3" with
            ' Text1 "Pump" gives "1-3 Pump".
            IsDirty = If(_PosGes <> value, True, False)
            _PosGes = value
            If _PosGes Is Nothing OrElse _PosGes.IsEmpty Then
                _PosText = If(_Text1, "")
            Else
                _PosText = _PosGes & " " & _Text1
            End If
            OnPropertyChanged("PosGes")
        End Set
    End Property
    Private _PosText As String

    Public Property PosText() As String
        Get
            Return _PosText
        End Get
        Set(ByVal value As String)
            ' A direct assignment neither marks the entry dirty nor gets saved by SaveVorlagenR,
            ' and the next PosGes or Text1 assignment overwrites it.
            _PosText = value
        End Set
    End Property
    Private _Text1 As String

    Public Property Text1() As String
        Get
            Return _Text1
        End Get
        Set(ByVal value As String)
            ' Rebuilds PosText the same way as the PosGes setter, so whichever of the two is
            ' assigned last leaves it current.
            IsDirty = If(_Text1 <> value, True, False)
            _Text1 = value
            If _PosGes Is Nothing OrElse _PosGes.IsEmpty Then
                _PosText = If(_Text1, "")
            Else
                _PosText = _PosGes & " " & _Text1
            End If
            OnPropertyChanged("Text1")
        End Set
    End Property
    Private _Text2 As String

    Public Property Text2() As String
        Get
            Return _Text2
        End Get
        Set(ByVal value As String)
            IsDirty = If(_Text2 <> value, True, False)
            _Text2 = value
        End Set
    End Property
    Private _Text3 As String

    Public Property Text3() As String
        Get
            Return _Text3
        End Get
        Set(ByVal value As String)
            IsDirty = If(_Text3 <> value, True, False)
            _Text3 = value
        End Set
    End Property
    Private _Text4 As String

    Public Property Text4() As String
        Get
            Return _Text4
        End Get
        Set(ByVal value As String)
            IsDirty = If(_Text4 <> value, True, False)
            _Text4 = value
        End Set
    End Property
    Private _Text5 As String

    Public Property Text5() As String
        Get
            Return _Text5
        End Get
        Set(ByVal value As String)
            IsDirty = If(_Text5 <> value, True, False)
            _Text5 = value
        End Set
    End Property
    Private _Text6 As String

    Public Property Text6() As String
        Get
            Return _Text6
        End Get
        Set(ByVal value As String)
            IsDirty = If(_Text6 <> value, True, False)
            _Text6 = value
        End Set
    End Property
    Private _TypID As Integer

    Public Property TypID() As Integer
        Get
            Return _TypID
        End Get
        Set(ByVal value As Integer)
            IsDirty = If(TypID <> value, True, False)
            _TypID = value
        End Set
    End Property
    Private _Typ As String

    Public Property Typ() As String
        Get
            Return _Typ
        End Get
        Set(ByVal value As String)
            ' Not saved or copied and does not mark the entry dirty; only TypID is written.
            _Typ = value
        End Set
    End Property

    Private _Wert As Double

    Public Property Wert() As Double
        Get
            Return _Wert
        End Get
        Set(ByVal value As Double)
            IsDirty = If(_Wert <> value, True, False)
            _Wert = value
        End Set
    End Property
    Private _EinheitID As Integer

    Public Property EinheitID() As Integer
        Get
            Return _EinheitID
        End Get
        Set(ByVal value As Integer)
            IsDirty = If(_EinheitID <> value, True, False)
            _EinheitID = value
            OnPropertyChanged("EinheitID")
        End Set
    End Property
    Private _Tarif As Double

    Public Property Tarif() As Double
        Get
            Return _Tarif
        End Get
        Set(ByVal value As Double)
            IsDirty = If(_Tarif <> value, True, False)
            _Tarif = value
        End Set
    End Property

    Private _Kosten As Double

    Public Property Kosten() As Double
        Get
            Return _Kosten
        End Get
        Set(ByVal value As Double)
            IsDirty = If(_Kosten <> value, True, False)
            _Kosten = value
        End Set
    End Property

    Private _WertVorgabe As Double

    Public Property WertVorgabe() As Double
        Get
            Return _WertVorgabe
        End Get
        Set(ByVal value As Double)
            IsDirty = If(_WertVorgabe <> value, True, False)
            _WertVorgabe = value
        End Set
    End Property
    Private _IsOVorlage As Boolean

    Public Property IsOVorlage() As Boolean
        Get
            Return _IsOVorlage
        End Get
        Set(ByVal value As Boolean)
            _IsOVorlage = value
        End Set
    End Property

    Private _OVorlage As String

    Public Property OVorlage() As String
        Get
            Return _OVorlage
        End Get
        Set(ByVal value As String)
            _OVorlage = value
            OnPropertyChanged("IsEditable")
        End Set
    End Property
    Private _Color As Windows.Media.SolidColorBrush
    ''' <summary>
    ''' For a position, written to KATALOG_UID only when the position is inserted; updates leave
    ''' that column as it is, and Copy does not carry the value over.
    ''' </summary>
    Private _Katalog As Guid

    Public Property Katalog() As Guid
        Get
            Return _Katalog
        End Get
        Set(ByVal value As Guid)
            _Katalog = value
        End Set
    End Property
    Private _Kostenstelle As String

    Public Property Kostenstelle() As String
        Get
            Return _Kostenstelle
        End Get
        Set(ByVal value As String)
            IsDirty = If(_Kostenstelle <> value, True, False)
            _Kostenstelle = value
        End Set
    End Property
    Private _Einheit As String

    Public Property Einheit() As String
        Get
            Return _Einheit
        End Get
        Set(ByVal value As String)
            IsDirty = If(_Einheit <> value, True, False)
            _Einheit = value
        End Set
    End Property

    ''' <summary>
    ''' For an entry passed to SaveOberVorlagen the children are written as catalogs; for positions
    ''' they are sub-positions, and changes in Pos0 to Pos4 are pushed into them.
    ''' </summary>
    Private _SubVorlagen As New List(Of Auftragsvorlage)

    Public Property SubVorlagen() As List(Of Auftragsvorlage)
        Get
            Return _SubVorlagen
        End Get
        Set(ByVal value As List(Of Auftragsvorlage))
            _SubVorlagen = value
        End Set
    End Property

    Private _Props As Object

    Public Property Props() As Object
        Get
            Return _Props
        End Get
        Set(ByVal value As Object)
            _Props = value
        End Set
    End Property

    ''' <summary>
    ''' Joins the set segments in order with "-" and then drops the trailing separator. Example:
    ''' Pos0 "1", Pos1 Nothing and Pos2 "3" build "1-3-" and return "1-3".
    ''' </summary>
    Private Function OnPosChanged() As String
        Dim ges As New List(Of String)
        ges.Add(Pos0)
        ges.Add(Pos1)
        ges.Add(Pos2)
        ges.Add(Pos3)
        ges.Add(Pos4)
        Dim ret As String = ""
        For Each s In ges
            If s IsNot Nothing AndAlso Not s.IsEmpty Then
                ret += s & "-"
            End If
        Next
        If ret.IsEmpty Then
            Return ret
        End If
        Return ret.Substring(0, ret.Length - 1)
    End Function

    Sub BeginEdit() Implements IEditableObject.BeginEdit
        ' An existing snapshot is kept, so a second BeginEdit before EndEdit or CancelEdit does
        ' not replace the state to return to. Reference values such as SubVorlagen and Bereiche
        ' are stored as references, so changes inside them are not undone.
        If Props Is Nothing Then
            Dim Pi() As System.Reflection.PropertyInfo = Me.GetType.GetProperties(System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance)
            Props = New Hashtable(Pi.Length - 1)
            For iter As Integer = 0 To Pi.Length - 1
                If Not (Pi(iter).GetSetMethod Is Nothing) Then
                    Dim nv As Object = Pi(iter).GetValue(Me, Nothing)
                    Props.Add(Pi(iter).Name, nv)
                End If
            Next
        End If
    End Sub

    Sub CancelEdit() Implements IEditableObject.CancelEdit
        If Not Props Is Nothing Then
            Dim Pi() As System.Reflection.PropertyInfo = Me.GetType.GetProperties(System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance)
            For iter As Integer = 0 To Pi.Length - 1
                If Not (Pi(iter).GetSetMethod Is Nothing) Then
                    Dim nv As Object = Props(Pi(iter).Name)
                    ' Values go back through the setters, so restoring Pos0 to Pos4 pushes
                    ' segments to the sub-positions again. Restoring IsDirty this way can set the
                    ' flag but never clears one set during the edit.
                    Pi(iter).SetValue(Me, nv, Nothing)
                End If
            Next
            Props = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The snapshot is dropped, so a later BeginEdit takes its own and CancelEdit keeps what this edit
    ''' committed.
    ''' </summary>
    Sub EndEdit() Implements IEditableObject.EndEdit
        Props = Nothing
    End Sub
    ''' <summary>
    ''' Handles direct children only. Deleted and IsAdded win over Dirty, so an entry flagged
    ''' deleted or added is removed or inserted even when it is also dirty.
    ''' </summary>
    Public Shared Sub SaveOberVorlagen(vorlage As Auftragsvorlage)
        For Each sub_vor As Auftragsvorlage In vorlage.SubVorlagen
            If sub_vor.Deleted Then
                ' The catalog key is bound as its string form, and this statement removes only the
                ' catalog row.
                Dim kat_uid As DbParameter = Database.m_DataSource.GetNewParameter("@katid", sub_vor.TemplateID.ToString)
                Database.m_DataSource.RunQuery("delete from ATV_Pos_Template_Katalog where KATALOG_UID = @katid", kat_uid)
            ElseIf sub_vor.IsAdded Then
                ' Text1 is the only value passed besides the key, both on insert and on save; the
                ' flags are not reset after writing.
                FMAuftragsverwaltung.InsertNewKatalog(Database.m_DataSource, sub_vor.TemplateID, sub_vor.Text1)
            ElseIf sub_vor.IsDirty Then
                FMAuftragsverwaltung.SaveKatalog(Database.m_DataSource, sub_vor.TemplateID, sub_vor.Text1)
            End If
        Next
    End Sub
    Public Shared Sub SaveSubVorlagen(vorlage As Auftragsvorlage)
        For Each sub_vor As Auftragsvorlage In vorlage.SubVorlagen
            ' The entry passed in is not written; each direct child is written together with its
            ' whole subtree.
            SaveVorlagenR(sub_vor)
        Next
    End Sub
    ''' <summary>
    ''' Writes one position and then its sub-positions. A deleted position is deleted, an added one
    ''' inserted into its catalog, a changed one updated; ID 0 (none, as loaded from NULL) is stored as
    ''' NULL.
    ''' </summary>
    Public Shared Sub SaveVorlagenR(vor As Auftragsvorlage)
        Dim ds = Database.m_DataSource
        ' The loop below still visits the sub-positions of a deleted position, so each of them is
        ' deleted, inserted or updated according to its own flags.
        If vor.Deleted Then
            ds.ExcecuteNonQuery("delete from ATV_Pos_Template where TEMPLATE_POS_UID = @tempid", ds.GetNewParameter("@tempid", vor.TemplateID))
        ElseIf vor.IsAdded OrElse vor.IsDirty Then
            ' One parameter array serves both statements, and the update uses every parameter
            ' except @katid, so a position's KATALOG_UID is set only on insert.
            Dim params As DbParameter() = {
                ds.GetNewParameter("@tempid", vor.TemplateID), ds.GetNewParameter("@katid", vor.Katalog),
                ds.GetNewParameter("@pos0", vor.Pos0), ds.GetNewParameter("@pos1", vor.Pos1), ds.GetNewParameter("@pos2", vor.Pos2),
                ds.GetNewParameter("@pos3", vor.Pos3), ds.GetNewParameter("@pos4", vor.Pos4), ds.GetNewParameter("@posges", vor.PosGes),
                ds.GetNewParameter("@text1", vor.Text1), ds.GetNewParameter("@text2", vor.Text2), ds.GetNewParameter("@text3", vor.Text3),
                ds.GetNewParameter("@text4", vor.Text4), ds.GetNewParameter("@text5", vor.Text5), ds.GetNewParameter("@text6", vor.Text6),
                ds.GetNewParameter("@typid", If(vor.TypID = 0, DBNull.Value, CObj(vor.TypID))), ds.GetNewParameter("@wert", vor.Wert),
                ds.GetNewParameter("@einheitid", If(vor.EinheitID = 0, DBNull.Value, CObj(vor.EinheitID))), ds.GetNewParameter("@tarif", vor.Tarif),
                ds.GetNewParameter("@kosten", vor.Kosten), ds.GetNewParameter("@wertvorgabe", vor.WertVorgabe), ds.GetNewParameter("@kostenid", vor.KostenID)}
            If vor.IsAdded Then
                ds.ExcecuteNonQuery("insert into ATV_Pos_Template(TEMPLATE_POS_UID,KATALOG_UID,POS_NR_EB0,POS_NR_EB1,POS_NR_EB2,POS_NR_EB3,POS_NR_EB4,POS_NR_GES,TEXT1,TEXT2,TEXT3,TEXT4,TEXT5,TEXT6," &
                                    "AUFWAND_TYPID,AUFWAND_WERT,AUFWAND_EINHEITID,AUFWAND_TARIF,AUFWAND_KOSTEN,AUFWAND_WERT_VORGABE,Kosten_ID) " &
                                    "values (@tempid,@katid,@pos0,@pos1,@pos2,@pos3,@pos4,@posges,@text1,@text2,@text3,@text4,@text5,@text6,@typid,@wert,@einheitid,@tarif,@kosten,@wertvorgabe,@kostenid)", params)
            Else
                ds.ExcecuteNonQuery("update ATV_Pos_Template set POS_NR_EB0=@pos0,POS_NR_EB1=@pos1,POS_NR_EB2=@pos2,POS_NR_EB3=@pos3,POS_NR_EB4=@pos4,POS_NR_GES=@posges," &
                                    "TEXT1=@text1,TEXT2=@text2,TEXT3=@text3,TEXT4=@text4,TEXT5=@text5,TEXT6=@text6,AUFWAND_TYPID=@typid,AUFWAND_WERT=@wert," &
                                    "AUFWAND_EINHEITID=@einheitid,AUFWAND_TARIF=@tarif,AUFWAND_KOSTEN=@kosten,AUFWAND_WERT_VORGABE=@wertvorgabe,Kosten_ID=@kostenid " &
                                    "where TEMPLATE_POS_UID = @tempid", params)
            End If
        End If
        ' Runs for every position, whatever its flags, and only after the position's own row, so a
        ' parent row is always written before its children. Flags stay as they are after saving.
        For Each sub_vor As Auftragsvorlage In vor.SubVorlagen
            SaveVorlagenR(sub_vor)
        Next
    End Sub
    Public Function Copy() As Auftragsvorlage
        Dim voerlage As Auftragsvorlage = Clone()
        Return voerlage
    End Function

    ''' <summary>
    ''' Collects the entry's current five segments and applies them to each direct child; deeper
    ''' levels follow through the children's own Pos setters.
    ''' </summary>
    Public Sub ChangeSubVorlagenPos(vorlage As Auftragsvorlage, pos As Integer)
        Dim ges As New List(Of String)
        ges.Add(vorlage.Pos0)
        ges.Add(vorlage.Pos1)
        ges.Add(vorlage.Pos2)
        ges.Add(vorlage.Pos3)
        ges.Add(vorlage.Pos4)
        For Each old As Auftragsvorlage In vorlage.SubVorlagen
            ChangeSubVorlagenPosR(old, pos, ges)
        Next
    End Sub

    Public Sub ChangeSubVorlagenPosR(vorlage As Auftragsvorlage, pos As Integer, PosList As List(Of String))
        ' Finds the first of segments 0 to 3 where the child differs from the parent and copies
        ' the parent's segments up to and including that one, keeping the child's deeper segments.
        ' Example: with parent 2-4 and child 2-3-5, Pos0 matches and Pos1 differs, so the child
        ' gets 2 and 4 and becomes 2-4-5. Nothing and "" compare as equal.
        If vorlage.Pos0 <> PosList(0) Then
            vorlage.Pos0 = PosList(0)
            Exit Sub
        End If
        If vorlage.Pos1 <> PosList(1) Then
            vorlage.Pos0 = PosList(0)
            vorlage.Pos1 = PosList(1)
            Exit Sub
        End If
        If vorlage.Pos2 <> PosList(2) Then
            vorlage.Pos0 = PosList(0)
            vorlage.Pos1 = PosList(1)
            vorlage.Pos2 = PosList(2)
            Exit Sub
        End If
        If vorlage.Pos3 <> PosList(3) Then
            vorlage.Pos0 = PosList(0)
            vorlage.Pos1 = PosList(1)
            vorlage.Pos2 = PosList(2)
            vorlage.Pos3 = PosList(3)
            Exit Sub
        End If
        ' Reached only when segments 0 to 3 all match; then Pos4 is taken from the parent too,
        ' replacing the child's own Pos4.
        vorlage.Pos0 = PosList(0)
        vorlage.Pos1 = PosList(1)
        vorlage.Pos2 = PosList(2)
        vorlage.Pos3 = PosList(3)
        vorlage.Pos4 = PosList(4)
    End Sub


    ''' <summary>
    ''' Copies this entry's own values into a fresh instance with the same TemplateID. Because the
    ''' copy is built with IsInitializing True, it starts clean. Katalog, Typ, Bereiche, OVorlage,
    ''' IsOVorlage, the Deleted and IsAdded flags and the sub-positions are not carried over.
    ''' PosText is rebuilt by the PosGes and then the Text1 assignment, so it ends up built from
    ''' both copied values.
    ''' </summary>
    Private Function Clone() As Object Implements ICloneable.Clone
        Dim vorlage As New Auftragsvorlage
        vorlage.TemplateID = TemplateID
        vorlage.Pos0 = Pos0
        vorlage.Pos1 = Pos1
        vorlage.Pos2 = Pos2
        vorlage.Pos3 = Pos3
        vorlage.Pos4 = Pos4
        vorlage.PosGes = PosGes
        vorlage.Text1 = Text1
        vorlage.Text2 = Text2
        vorlage.Text3 = Text3
        vorlage.Text4 = Text4
        vorlage.Text5 = Text5
        vorlage.Text6 = Text6
        vorlage.TypID = TypID
        vorlage.Wert = Wert
        vorlage.EinheitID = EinheitID
        vorlage.Tarif = Tarif
        vorlage.Kosten = Kosten
        vorlage.WertVorgabe = WertVorgabe
        vorlage.KostenID = KostenID
        vorlage.Einheit = Einheit
        vorlage.Kostenstelle = Kostenstelle
        Return vorlage
    End Function
End Class
