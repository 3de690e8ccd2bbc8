' Builds a tree of checkable nodes, each wrapping one DataRow, plus a plain settings holder for a
' group. fmsNode takes its ID, parent ID, display name and initial check state from the row, and
' picks an icon path from its ClassId. Callers link nodes through the Children list, since the
' constructor never fills it. A check change raises the per-node PropertyChanged event and, only
' on a real change, the Shared CheckedChanged event. CheckAllChildren pushes one state down a
' whole subtree.
Imports System.ComponentModel
Imports System.Collections.Generic

Public Class fmsNode
    Implements INotifyPropertyChanged
    Private m_ID As Integer
    Private m_PID As Integer
    Private m_row As DataRow
    Private m_GId As String

    Private m_Database As Database = New Database
    Private m_Children As List(Of fmsNode) = New List(Of fmsNode)
    Private m_IsChecked As Boolean
    Private m_Icon As String
    Private m_Bezeichnung As String

    ''' <summary>
    ''' Shared, so a single handler receives changes from every node; the sender argument tells
    ''' which node changed.
    ''' </summary>
    Public Shared Event CheckedChanged(sender As Object, e As EventArgs)


    Public ReadOnly Property GId As String
        Get
            Return (m_GId)
        End Get

    End Property
    Public Property Children As List(Of fmsNode)
        Get
            Return m_Children
        End Get

        Set(value As List(Of fmsNode))
            m_Children = value
        End Set
    End Property

    Public Property IsChecked As Boolean
        Get
            Return m_IsChecked
        End Get
        Set(ByVal Value As Boolean)
            ' newstate is True only when Value differs from the stored state. Setting True on an
            ' already checked node still raises PropertyChanged but not CheckedChanged.
            Dim newstate As Boolean
            If m_IsChecked = Value Then
                newstate = False
            Else
                newstate = True
            End If
            m_IsChecked = Value
            SetPropertyChanged("IsChecked")
            If newstate Then
                SetCheckedChanged()
            End If
        End Set
    End Property

    Public Property Icon As String
        Get
            Return m_Icon
        End Get
        Set(ByVal Value As String)
            m_Icon = Value
        End Set
    End Property

    Public Property Bezeichnung As String
        Get
            Return m_Bezeichnung
        End Get
        Set(ByVal Value As String)
            m_Bezeichnung = Value
        End Set
    End Property

    Public Sub New()

    End Sub

    ''' <summary>
    ''' The row must have the columns ID, ParentId, ClassId, Name and idz. The first four are
    ''' converted implicitly, so a DBNull or non-numeric value in them makes this constructor throw.
    ''' </summary>
    Public Sub New(ByVal Row As DataRow, ByVal GId As String)
        m_ID = Row("ID")
        m_PID = Row("ParentId")
        m_row = Row
        m_GId = GId

        SetIcon(Row("ClassId"))

        m_Bezeichnung = Row("Name")
        ' Any non-null idz value, whatever it holds, starts the node as checked. This sets the
        ' field directly, so no event fires during construction.
        m_IsChecked = Not IsDBNull(Row("idz"))
    End Sub

    Public ReadOnly Property ID() As Integer
        Get
            Return m_ID
        End Get
    End Property
    Public ReadOnly Property PID() As Integer
        Get
            Return m_PID
        End Get
    End Property

    Public ReadOnly Property Row() As DataRow
        Get
            Return m_row
        End Get
    End Property

    ''' <summary>
    ''' Any ClassId not listed, such as 5, falls through to the same icon as 3.
    ''' </summary>
    Private Sub SetIcon(ByVal IconId As Integer)
        Select Case IconId
            Case 2  'Liegenschaft
                m_Icon = "Images/lieg.bmp"

            Case 3  'Objekt
                m_Icon = "Images/objekt.bmp"

            Case 30  'Liegenschaft mit IX
                m_Icon = "Images/lieg_ix.bmp"

            Case 31  'Land
                m_Icon = "Images/land.bmp"

            Case 4  'Geschoss
                m_Icon = "Images/gesch.bmp"

            Case 10  'Aussenplan
                m_Icon = "Images/aussenpl.bmp"

            Case 11  'Schnitt
                m_Icon = "Images/schnitt.bmp"

            Case 12  'Ansicht
                m_Icon = "Images/ansicht.bmp"

            Case Else
                m_Icon = "Images/objekt.bmp"
        End Select
    End Sub

    ''' <summary>
    ''' Recurses depth-first and sets the parent before its children. Each node that actually
    ''' changes raises its own CheckedChanged, so checking an unchecked root with two unchecked
    ''' children raises three events.
    ''' </summary>
    Public Sub CheckAllChildren(ByVal Check As Boolean)
        IsChecked = Check
        For Each item In m_Children
            item.CheckAllChildren(Check)
        Next
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub SetPropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub
    Private Sub SetCheckedChanged()
        RaiseEvent CheckedChanged(Me, New EventArgs)
    End Sub

End Class

''' <summary>
''' Holds a group's names, its type and three copy flags, with no logic of its own.
''' </summary>
Public Class Groupdata
    Private m_Name As String
    Private m_Bezeichnung As String
    Private m_Type As String
    Private m_CopyUser As Boolean
    Private m_CopyRights As Boolean
    Private m_CopyProjects As Boolean
    Public Property Name As String
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            m_Name = Value
        End Set
    End Property
    Public Property Bezeichnung As String
        Get
            Return m_Bezeichnung
        End Get
        Set(ByVal Value As String)
            m_Bezeichnung = Value
        End Set
    End Property
    Public Property Type As String
        Get
            Return m_Type
        End Get
        Set(ByVal Value As String)
            m_Type = Value
        End Set
    End Property

    Public Property CopyUser As Boolean
        Get
            Return m_CopyUser
        End Get
        Set(ByVal Value As Boolean)
            m_CopyUser = Value
        End Set
    End Property
    Public Property CopyRights As Boolean
        Get
            Return m_CopyRights
        End Get
        Set(ByVal Value As Boolean)
            m_CopyRights = Value
        End Set
    End Property
    Public Property CopyProjects As Boolean
        Get
            Return m_CopyProjects
        End Get
        Set(ByVal Value As Boolean)
            m_CopyProjects = Value
        End Set
    End Property

    ''' <summary>
    ''' An auto-property kept apart from Type; nothing here links the two.
    ''' </summary>
    Public Property GroupType As String

End Class
