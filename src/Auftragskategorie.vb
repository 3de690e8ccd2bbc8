' Models one order category with its sub-categories, records whether it changed since loading, and
' writes changed or deleted sub-categories through the data-layer calls. Setters feed a sticky
' dirty flag that stays False while IsInitializing is True, so a loader fills the object first and
' then clears IsInitializing before edits count. BeginEdit snapshots the public settable
' properties into Props by reflection, CancelEdit writes them back and EndEdit discards them.
' SaveSubKategorien walks the tree recursively, and Copy yields a detached deep copy.
Imports System.ComponentModel
Imports System.Data
Imports System.Data.Common
Imports ISH.Wpf.Common
Imports ISH.BLL

Public Class Auftragskategorie
    Implements IEditableObject
    Implements ICloneable

    Private _ID As Integer

    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property
    Private _Name As String

    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            ' An equal value passes False, which the IsDirty setter ignores, so reassigning the
            ' same name never clears an earlier change; Nothing and "" compare as equal here.
            IsDirty = If(_Name <> value, True, False)
            _Name = value
        End Set
    End Property
    Private _IsPos As Boolean

    Public Property IsPos() As Boolean
        Get
            Return _IsPos
        End Get
        Set(ByVal value As Boolean)
            IsDirty = If(_IsPos <> value, True, False)
            _IsPos = value
        End Set
    End Property

    Private _OKategorie As Integer

    Public Property OKategorie() As Integer
        Get
            Return _OKategorie
        End Get
        Set(ByVal value As Integer)
            IsDirty = If(_OKategorie <> value, True, False)
            _OKategorie = value
        End Set
    End Property
    Private _IsOKategorie As Boolean

    Public Property IsOKategorie() As Boolean
        Get
            Return _IsOKategorie
        End Get
        Set(ByVal value As Boolean)
            IsDirty = If(_IsOKategorie <> value, True, False)
            _IsOKategorie = value
        End Set
    End Property

    Private _Sort As String

    Public Property Sort() As String
        Get
            Return _Sort
        End Get
        Set(ByVal value As String)
            IsDirty = If(_Sort <> value, True, False)
            _Sort = value
        End Set
    End Property
    Private _Color As Windows.Media.SolidColorBrush

    Public Property Color() As Windows.Media.SolidColorBrush
        Get
            Return _Color
        End Get
        Set(ByVal value As Windows.Media.SolidColorBrush)
            ' Compared by reference, so a different brush object with the same color still counts
            ' as a change.
            IsDirty = If(_Color IsNot value, True, False)
            _Color = value
        End Set
    End Property

    Private _Dirty As Nullable(Of Boolean)

    Private _Deleted As Boolean = False

    Public Property Deleted() As Boolean
        Get
            Return _Deleted
        End Get
        Set(ByVal value As Boolean)
            _Deleted = value
        End Set
    End Property
    ''' <summary>
    ''' Starts True, so values set while loading or cloning leave the category clean until this is
    ''' set False.
    ''' </summary>
    Private _IsInitializing As Boolean = True

    Public Property IsInitializing() As Boolean
        Get
            Return _IsInitializing
        End Get
        Set(ByVal value As Boolean)
            _IsInitializing = value
        End Set
    End Property
    ''' <summary>
    ''' Passed to SaveBereichAssign when the category is dirty; replacing the table or editing its
    ''' rows does not set the dirty flag.
    ''' </summary>
    Private _Bereiche As DataTable

    Public Property Bereiche() As DataTable
        Get
            Return _Bereiche
        End Get
        Set(ByVal value As DataTable)
            _Bereiche = value
        End Set
    End Property
    Private _SubKategorien As New List(Of Auftragskategorie)

    Public Property SubKategorien() As List(Of Auftragskategorie)
        Get
            Return _SubKategorien
        End Get
        Set(ByVal value As List(Of Auftragskategorie))
            _SubKategorien = value
        End Set
    End Property

    Public Property IsDirty() As Boolean
        Get
            Return _Dirty.Value
        End Get
        Set(ByVal value As Boolean)
            ' True is stored, False keeps the current value, and the next line forces False while
            ' initializing. Example: during loading Name = "A" stores True and then resets it to
            ' False; after loading the same assignment leaves True.
            _Dirty = If(value, True, _Dirty)
            _Dirty = If(Not IsInitializing, _Dirty, False)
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
    Sub BeginEdit() Implements IEditableObject.BeginEdit
        ' An existing snapshot is kept, so a repeated BeginEdit keeps the first state. Reference
        ' values such as SubKategorien and Bereiche are stored as references, so changes made
        ' inside them are not undone by CancelEdit.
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

    Sub EndEdit() Implements IEditableObject.EndEdit
        ' Ending an edit always marks the category dirty, even when nothing changed. The snapshot is
        ' dropped, so the next edit takes its own and a cancel keeps what this edit committed.
        IsDirty = True
        Props = Nothing
    End Sub

    Sub CancelEdit() Implements IEditableObject.CancelEdit
        If Not Props Is Nothing Then
            Dim Pi() As System.Reflection.PropertyInfo = Me.GetType.GetProperties(System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance)
            For iter As Integer = 0 To Pi.Length - 1
                If Not (Pi(iter).GetSetMethod Is Nothing) Then
                    Dim nv As Object = Props(Pi(iter).Name)
                    Pi(iter).SetValue(Me, nv, Nothing)
                End If
            Next
            ' Restoring through the setters cannot clear the sticky flag, so it is reset on the
            ' field directly, to what it was when this edit began.
            _Dirty = Props("IsDirty")
            Props = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Children marked Deleted are deleted. Only dirty children are saved; the subtrees of all
    ''' children that are not deleted are searched further.
    ''' </summary>
    Public Shared Sub SaveSubKategorien(kategorie As Auftragskategorie)
        For Each sub_kat As Auftragskategorie In kategorie.SubKategorien
            If sub_kat.Deleted Then
                ' The sub-categories of a deleted child are not visited.
                DBLayerATV.DeleteKategorie(sub_kat.ID)
            ElseIf sub_kat.IsDirty Then
                ' Only descendants of the category passed in are written. The brush is stored as
                ' the string of its Color, or Nothing when there is no brush; dirty flags are not
                ' reset here.
                FMAuftragsverwaltung.SaveKategorie(Database.m_DataSource, sub_kat.ID, sub_kat.Name, sub_kat.IsPos, sub_kat.Sort, If(sub_kat.Color Is Nothing, Nothing, sub_kat.Color.Color.ToString), sub_kat.IsOKategorie, sub_kat.OKategorie)
                FMAuftragsverwaltung.SaveBereichAssign(Database.m_DataSource, sub_kat.ID, sub_kat.Bereiche, "Kategorie", "ID")
                SaveSubKategorien(sub_kat)
            Else
                SaveSubKategorien(sub_kat)
            End If
        Next
    End Sub
    Public Function Copy() As Auftragskategorie
        Dim kat As Auftragskategorie = Clone()
        Return kat
    End Function

    ''' <summary>
    ''' The new category is built with IsInitializing True, so it starts clean and needs that flag
    ''' cleared before edits count. Deleted and Props are not copied, the brush object is shared,
    ''' Bereiche must not be Nothing for DataTable.Copy, and sub-categories are copied recursively.
    ''' </summary>
    Private Function Clone() As Object Implements ICloneable.Clone
        Dim kat As New Auftragskategorie
        kat.ID = ID
        kat.Name = Name
        kat.IsPos = IsPos
        kat.OKategorie = OKategorie
        kat.IsOKategorie = IsOKategorie
        kat.Sort = Sort
        kat.Color = Color
        kat.Bereiche = Bereiche.Copy
        For Each sub_kat As Auftragskategorie In SubKategorien
            kat.SubKategorien.Add(sub_kat.Copy)
        Next
        Return kat
    End Function

End Class
