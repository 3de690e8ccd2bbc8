' Makes the virtual tree view create AdminStudioVTreeViewItem containers for its items, a subclass
' that adds no members.
Imports System.Windows
Imports ISH.Wpf.Controls.VTreeView

Public Class AdminStudioVTree
  Inherits ISH.Wpf.Controls.VTreeView.VTreeView

  ''' <summary>
  ''' WPF's ItemsControl calls this override whenever it needs a fresh container for an item.
  ''' </summary>
  Protected Overrides Function GetContainerForItemOverride() As DependencyObject
    Return New AdminStudioVTreeViewItem()
  End Function
End Class


Public Class AdminStudioVTreeViewItem
  Inherits VTreeView.VTreeViewListViewItem
End Class
