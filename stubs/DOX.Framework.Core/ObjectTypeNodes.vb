' Stand-in for the DOX.Framework.Core library (not served by any registry): the tree nodes that show
' type groups and object types in a VTreeView.
Imports ISH.Wpf.Controls.VTreeView

Namespace DOX.Framework.Core

    ''' <summary>
    ''' Tree node of a type group. Its children are the nodes of its sub-groups, then those of its types,
    ''' each ordered by name. A busy node is the placeholder shown while a tree loads; its templates hide
    ''' the content while IsBusyNodeVisible is True.
    ''' </summary>
    Public Class ObjectTypeGroupNode
        Inherits TreeNode

        Private ReadOnly m_Group As ObjectTypeGroup
        Private ReadOnly m_IsBusyNode As Boolean
        Private m_Children As List(Of TreeNode)

        Public Sub New(group As ObjectTypeGroup, isBusyNode As Boolean, parentNode As TreeNode)
            m_Group = group
            m_IsBusyNode = isBusyNode
            Name = group.Name
        End Sub

        Public ReadOnly Property IsBusyNodeVisible As Boolean
            Get
                Return m_IsBusyNode
            End Get
        End Property

        Public Overrides ReadOnly Property Children As ICollection(Of TreeNode)
            Get
                If m_Children Is Nothing Then UpdateChildren()
                Return m_Children
            End Get
        End Property

        Public Overrides ReadOnly Property HasChildren As Boolean
            Get
                Return m_Group.SubGroups.Count > 0 OrElse m_Group.Types.Count > 0
            End Get
        End Property

        Public Overrides Sub UpdateChildren()
            Dim children As New List(Of TreeNode)
            For Each subGroup In m_Group.SubGroups.Values.OrderBy(Function(g) g.Name)
                children.Add(New ObjectTypeGroupNode(subGroup, False, Me))
            Next
            For Each type In m_Group.Types.Values.OrderBy(Function(t) t.Name)
                children.Add(New ObjectTypeNode(type, Me))
            Next
            m_Children = children
            OnPropertyChanged("Children")
        End Sub
    End Class

    ''' <summary>Tree node of one object type; it has no children.</summary>
    Public Class ObjectTypeNode
        Inherits TreeNode

        Private ReadOnly m_Type As ObjectType
        Private ReadOnly m_Children As New List(Of TreeNode)

        Friend Sub New(type As ObjectType, parentNode As TreeNode)
            m_Type = type
            Name = type.Name
        End Sub

        Public ReadOnly Property Type As ObjectType
            Get
                Return m_Type
            End Get
        End Property

        ''' <summary>A type node is never a busy placeholder.</summary>
        Public ReadOnly Property IsBusyNodeVisible As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property Children As ICollection(Of TreeNode)
            Get
                Return m_Children
            End Get
        End Property

        Public Overrides ReadOnly Property HasChildren As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides Sub UpdateChildren()
        End Sub
    End Class
End Namespace
