' Builds a lazily loaded tree node for an HID hierarchy, with a checkbox that writes the node's
' assignment for one group to the database through DBLayerDOX. Two shared caches serve all nodes:
' HidAssignDic holds assignments per group and is read by each constructor, and TempTree holds the
' child rows fetched per parent HID. Reading Children calls UpdateChildren once, which queries the
' database only the first time an HID is expanded and then builds fresh nodes for the current
' group. Ticking the checkbox assigns scope 130 and unticking removes the assignment, while Assign
' and UnAssign set a chosen scope with the change handler muted.
Imports System.Windows
Imports MahApps.Metro.IconPacks
Imports ISH.Wpf.Controls
Imports ISH.XMLStructure
Imports DOX.Framework.Core
Public Class HIDNode
    Inherits VTreeView.TreeNode
    Private m_ds As ISHDataSource
    Private m_HID As String
    Private m_RKVId As String
    Private m_AssignXID As Integer
    ''' <summary>
    ''' Maps group id to a map of HID to scope. The first node built with a group id above zero
    ''' loads it, and nothing here reloads it; assignment changes made here update it. All nodes share it.
    ''' </summary>
    Public Shared HidAssignDic As Dictionary(Of Integer, Dictionary(Of String, SecTreeAssignment.TreeScope))
    ''' <summary>
    ''' Nothing here clears this cache, so later expansions of the same HID reuse the first query's
    ''' rows even after the database changes.
    ''' </summary>
    Private Shared m_TempTree As New Dictionary(Of String, List(Of HIDNode))
    Public Shared ReadOnly Property TempTree As Dictionary(Of String, List(Of HIDNode))
        Get
            Return m_TempTree
        End Get
    End Property
    Private m_Children As List(Of VTreeView.TreeNode)
    Public Overrides ReadOnly Property Children As ICollection(Of VTreeView.TreeNode)
        Get
            If m_Children Is Nothing Then
                UpdateChildren()
            End If
            Return m_Children
        End Get
    End Property
    Public Overrides ReadOnly Property HasChildren As Boolean
        Get
            ' Each read queries the data source instead of m_Children, so an expander can show
            ' before any children are loaded.
            Return DataElements.HasChilds(m_ds, New HID(m_HID))
        End Get
    End Property

    Public ReadOnly Property HID As String
        Get
            Return m_HID
        End Get
    End Property
    Public ReadOnly Property RKVId As String
        Get
            Return m_RKVId
        End Get
    End Property
    Private _Name As String
    Public Overrides Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property
    Private _Text As String
    Public Property Text As String
        Get
            Return _Text
        End Get
        Set(value As String)
            _Text = value
        End Set
    End Property
    ''' <summary>
    ''' The value is stored as Integer, so a string set here is converted on assignment; the three
    ''' notifications keep the text and icon bindings in step.
    ''' </summary>
    Public Property AssignXID As String
        Get
            Return m_AssignXID
        End Get
        Set(value As String)
            m_AssignXID = value
            OnPropertyChanged("AssignXID")
            OnPropertyChanged("AssignButtonContent")
            OnPropertyChanged("AssignXID_Text")
        End Set
    End Property
    Public ReadOnly Property AssignXID_Text As String
        Get
            ' Only 100, 130, 140 and 0 are mapped; any other code matches no Case and the getter
            ' returns Nothing.
            Select Case m_AssignXID
                Case 100
                    Return "Element"
                Case 130
                    Return "Baum"
                Case 140
                    Return "Ausgeschlossen"
                Case 0
                    Return "Keine Zuweisung"
            End Select
        End Get
    End Property
    Public ReadOnly Property AssignButtonContent As FrameworkElement
        Get
            ' Uses the same four codes as AssignXID_Text, and for any other code it returns
            ' Nothing.
            Select Case m_AssignXID
                Case 100
                    Return New PackIconMaterial With {.Kind = CType(612, PackIconMaterialKind)}
                Case 130
                    Return New PackIconFontAwesome With {.Kind = CType(152, PackIconFontAwesomeKind), .Rotation = 90}
                Case 140
                    Return New PackIconOcticons With {.Kind = CType(175, PackIconOcticonsKind)}
                Case 0
                    Return New PackIconOcticons With {.Kind = PackIconOcticonsKind.None}
            End Select
        End Get
    End Property
    Public Sub New(ds As ISHDataSource, Name As String, HID As String, GroupID As Integer, Intend As Integer, RKVId As String)
        m_ds = ds
        Me.Name = Name
        m_HID = HID
        ' For example, Name "Root" with HID "A1" gives the text "Root (A1)".
        Me.Text = Name & " (" & m_HID & ")"
        m_RKVId = RKVId
        m_Intend = Intend
        m_GroupID = GroupID
        ' With a group id of zero or less, no lookup happens and AssignXID keeps its default of 0
        ' without raising a notification.
        If GroupID > 0 Then
            If HidAssignDic Is Nothing Then
                Dim dt As DataTable = DBLayerDOX.GetHIDAssigns
                HidAssignDic = New Dictionary(Of Integer, Dictionary(Of String, SecTreeAssignment.TreeScope))
                For Each Row As DataRow In dt.Rows
                    Dim GruppenID As Object = Row("ID1")
                    Dim TreeHID As Object = Row("ID2")
                    Dim AssignXID As Object = Row("XID")
                    ' If the table holds the same group and HID more than once, the first row's
                    ' XID wins and later rows are skipped.
                    If HidAssignDic.ContainsKey(GruppenID) = False Then
                        HidAssignDic.Add(GruppenID, New Dictionary(Of String, SecTreeAssignment.TreeScope))
                    End If
                    If HidAssignDic(GruppenID).ContainsKey(TreeHID) = False Then
                        HidAssignDic(GruppenID).Add(TreeHID, CType(AssignXID, SecTreeAssignment.TreeScope))
                    End If
                Next
            End If
            ' An HID with no stored row for this group gets 0, shown as no assignment.
            If HidAssignDic.ContainsKey(GroupID) AndAlso
                HidAssignDic(GroupID).ContainsKey(HID) Then
                AssignXID = HidAssignDic(GroupID)(HID)
            Else
                AssignXID = 0
            End If
        End If
        CheckBoxVisibility = True
        ' The flag is set last, so the property changes made during construction cannot reach the
        ' database through HIDNode_PropertyChanged.
        m_IsInitialized = True
        ToolTip = "(" & Me.HID & ") " & Me.Name
        mShowToolTip = Visibility.Visible
    End Sub

    Private m_Intend As Integer
    Private m_GroupID As Integer
    Private m_IsInitialized As Boolean = False
    Private m_EventsEnabled As Boolean = True
    Private Sub HIDNode_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles Me.PropertyChanged
        If m_IsInitialized AndAlso m_EventsEnabled Then
            If e.PropertyName = "IsChecked" Then
                If IsChecked Then
                    ' Ticking through the UI always stores scope 130, whatever scope the node had
                    ' before, and StoreScope keeps the shared cache in step with the database.
                    DBLayerDOX.AssignHID(HID, m_GroupID, 130)
                    StoreScope(130)
                Else
                    DBLayerDOX.UnassignHID(HID, m_GroupID)
                    StoreScope(0)
                End If
            End If
            If e.PropertyName = "IsExpanded" Then
                If IsExpanded Then
                    ' Raising Children makes the view read the property, which loads the children
                    ' on the first expansion.
                    OnPropertyChanged("Children")
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Events are muted around IsChecked because otherwise the handler would write again; for
    ''' example, Assign(140) would be overwritten by scope 130.
    ''' </summary>
    Public Sub Assign(XID As Integer)
        DBLayerDOX.AssignHID(HID, m_GroupID, XID)
        StoreScope(XID)
        AssignXID = XID
        m_EventsEnabled = False
        IsChecked = True
        m_EventsEnabled = True
    End Sub
    Public Sub UnAssign()
        DBLayerDOX.UnassignHID(HID, m_GroupID)
        StoreScope(0)
        AssignXID = 0
        ' Muting stops the handler from sending a second UnassignHID for the same HID.
        m_EventsEnabled = False
        IsChecked = False
        m_EventsEnabled = True
    End Sub
    Private Sub StoreScope(XID As Integer)
        ' If no node with a group id above zero has been built, the cache was never loaded and
        ' there is nothing to update.
        If HidAssignDic Is Nothing Then Return
        If Not HidAssignDic.ContainsKey(m_GroupID) Then
            HidAssignDic.Add(m_GroupID, New Dictionary(Of String, SecTreeAssignment.TreeScope))
        End If
        ' Scope 0 means no assignment, so the entry is removed instead of being stored.
        If XID = 0 Then
            HidAssignDic(m_GroupID).Remove(HID)
        Else
            HidAssignDic(m_GroupID)(HID) = CType(XID, SecTreeAssignment.TreeScope)
        End If
    End Sub
    Public Overrides Sub UpdateChildren()
        m_Children = New List(Of VTreeView.TreeNode)
        ' Only the first expansion of an HID queries the database, at level m_Intend + 1; a row
        ' that fails to build is logged and skipped, and the rest still load.
        If Not m_TempTree.ContainsKey(HID) Then
            m_TempTree.Add(HID, New List(Of HIDNode))
            Dim dt As DataTable = DBLayerDOX.SelectPIDXChildren(m_HID, m_Intend + 1)

            For Each Row As DataRow In dt.Rows
                Try
                    Dim newNode As New HIDNode(m_ds, Row("NAME").ToString, Row("HID"), m_GroupID, m_Intend + 1, Row("RKV_ID").ToString)
                    m_TempTree(HID).Add(newNode)
                Catch ex As Exception
                    ISH.LogHandler.LogError(GetType(HIDNode), ex.Message, ex)
                End Try
            Next
        End If
        ' Fresh copies give each parent its own checkbox state and its own assignment lookup for
        ' m_GroupID, even though the cached template nodes are shared.
        For Each Element As HIDNode In m_TempTree(HID)
            Dim childNode As New HIDNode(m_ds, Element.Name, Element.HID, m_GroupID, m_Intend + 1, Element.RKVId)
            m_Children.Add(childNode)
        Next
        OnPropertyChanged("Children")
    End Sub

End Class
