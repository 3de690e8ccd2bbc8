' Stand-in for the ISH.Wpf.Controls library (not served by any registry): TreeNode, the node base class shown by VTreeView.
Imports System.Collections.Generic
Imports System.ComponentModel

Namespace ISH.Wpf.Controls.VTreeView

    ''' <summary>
    ''' A node of a VTreeView. Subclasses supply Name and usually Children/HasChildren; every state change
    ''' is announced through PropertyChanged so the tree can expand, collapse and redraw the row.
    ''' </summary>
    Public Class TreeNode
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>Visible when the row shows ToolTip as its tool tip.</summary>
        Protected Friend mShowToolTip As Visibility = Visibility.Collapsed

        Private m_Name As String
        Private m_Children As New List(Of TreeNode)
        Private m_IsChecked As Boolean
        Private m_IsExpanded As Boolean
        Private m_CheckBoxVisibility As Visibility = Visibility.Collapsed
        Private m_ToolTip As String
        Private m_Visibility As Visibility = Visibility.Visible

        Public Overridable Property Name As String
            Get
                Return m_Name
            End Get
            Set(value As String)
                m_Name = value
                OnPropertyChanged("Name")
            End Set
        End Property

        Public Overridable ReadOnly Property Children As ICollection(Of TreeNode)
            Get
                Return m_Children
            End Get
        End Property

        Public Overridable ReadOnly Property HasChildren As Boolean
            Get
                Dim c = Children
                Return c IsNot Nothing AndAlso c.Count > 0
            End Get
        End Property

        ''' <summary>Announces that Children changed, so an expanded node redraws its subtree.</summary>
        Public Overridable Sub UpdateChildren()
            OnPropertyChanged("Children")
        End Sub

        Public Property IsChecked As Boolean
            Get
                Return m_IsChecked
            End Get
            Set(value As Boolean)
                If m_IsChecked <> value Then
                    m_IsChecked = value
                    OnPropertyChanged("IsChecked")
                End If
            End Set
        End Property

        Public Property IsExpanded As Boolean
            Get
                Return m_IsExpanded
            End Get
            Set(value As Boolean)
                If m_IsExpanded <> value Then
                    m_IsExpanded = value
                    OnPropertyChanged("IsExpanded")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Visibility of the row's check box. Takes a Visibility or a Boolean (True = visible, False = collapsed).
        ''' </summary>
        Public Property CheckBoxVisibility As Object
            Get
                Return m_CheckBoxVisibility
            End Get
            Set(value As Object)
                If TypeOf value Is Boolean Then
                    m_CheckBoxVisibility = If(CBool(value), Visibility.Visible, Visibility.Collapsed)
                Else
                    m_CheckBoxVisibility = CType(value, Visibility)
                End If
                OnPropertyChanged("CheckBoxVisibility")
            End Set
        End Property

        Public Property ToolTip As String
            Get
                Return m_ToolTip
            End Get
            Set(value As String)
                m_ToolTip = value
                OnPropertyChanged("ToolTip")
            End Set
        End Property

        Public Property Visibility As Visibility
            Get
                Return m_Visibility
            End Get
            Set(value As Visibility)
                If m_Visibility <> value Then
                    m_Visibility = value
                    OnPropertyChanged("Visibility")
                End If
            End Set
        End Property

        Protected Sub OnPropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

    End Class

End Namespace
