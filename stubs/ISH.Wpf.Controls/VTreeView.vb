' Stand-in for the ISH.Wpf.Controls library (not served by any registry): VTreeView, a tree shown as a flat list of rows.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Media

Namespace ISH.Wpf.Controls.VTreeView

    ''' <summary>
    ''' A tree of TreeNodes shown as a list: each visible node is one row, indented by its depth, with an expander,
    ''' a check box (ShowCheckBoxes and the node's CheckBoxVisibility) and the node's DataTemplate from the resources
    ''' (or its text with FolderImage/OpenedFolderImage). Expanding a node inserts its Children below it.
    ''' </summary>
    Public Class VTreeView
        Inherits ListView

        Public Shared ReadOnly ShowCheckBoxesProperty As DependencyProperty =
            DependencyProperty.Register("ShowCheckBoxes", GetType(Boolean), GetType(VTreeView), New FrameworkPropertyMetadata(True))
        Public Shared ReadOnly ShowCheckAllOptionProperty As DependencyProperty =
            DependencyProperty.Register("ShowCheckAllOption", GetType(Boolean), GetType(VTreeView), New FrameworkPropertyMetadata(False))
        Public Shared ReadOnly IsMultiFriendlyProperty As DependencyProperty =
            DependencyProperty.Register("IsMultiFriendly", GetType(Boolean), GetType(VTreeView), New FrameworkPropertyMetadata(False))
        Public Shared ReadOnly DragAndDropEnabledProperty As DependencyProperty =
            DependencyProperty.Register("DragAndDropEnabled", GetType(Boolean), GetType(VTreeView), New FrameworkPropertyMetadata(False))
        Public Shared ReadOnly FolderImageProperty As DependencyProperty =
            DependencyProperty.Register("FolderImage", GetType(ImageSource), GetType(VTreeView), New FrameworkPropertyMetadata(Nothing))
        Public Shared ReadOnly OpenedFolderImageProperty As DependencyProperty =
            DependencyProperty.Register("OpenedFolderImage", GetType(ImageSource), GetType(VTreeView), New FrameworkPropertyMetadata(Nothing))

        Private Const Indent As Double = 16
        Private ReadOnly m_Data As VTreeViewData

        Public Sub New()
            m_Data = New VTreeViewData()
            ItemsSource = m_Data.Rows
            ItemTemplateSelector = New NodeTemplateSelector()
        End Sub

        ''' <summary>The nodes of the tree (roots and the rows shown).</summary>
        Public ReadOnly Property Data As VTreeViewData
            Get
                Return m_Data
            End Get
        End Property

        Public Property ShowCheckBoxes As Boolean
            Get
                Return CBool(GetValue(ShowCheckBoxesProperty))
            End Get
            Set(value As Boolean)
                SetValue(ShowCheckBoxesProperty, value)
            End Set
        End Property

        Public Property ShowCheckAllOption As Boolean
            Get
                Return CBool(GetValue(ShowCheckAllOptionProperty))
            End Get
            Set(value As Boolean)
                SetValue(ShowCheckAllOptionProperty, value)
            End Set
        End Property

        Public Property IsMultiFriendly As Boolean
            Get
                Return CBool(GetValue(IsMultiFriendlyProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsMultiFriendlyProperty, value)
            End Set
        End Property

        Public Property DragAndDropEnabled As Boolean
            Get
                Return CBool(GetValue(DragAndDropEnabledProperty))
            End Get
            Set(value As Boolean)
                SetValue(DragAndDropEnabledProperty, value)
            End Set
        End Property

        Public Property FolderImage As ImageSource
            Get
                Return CType(GetValue(FolderImageProperty), ImageSource)
            End Get
            Set(value As ImageSource)
                SetValue(FolderImageProperty, value)
            End Set
        End Property

        Public Property OpenedFolderImage As ImageSource
            Get
                Return CType(GetValue(OpenedFolderImageProperty), ImageSource)
            End Get
            Set(value As ImageSource)
                SetValue(OpenedFolderImageProperty, value)
            End Set
        End Property

        Protected Overrides Function GetContainerForItemOverride() As DependencyObject
            Return New VTreeViewListViewItem()
        End Function

        Protected Overrides Function IsItemItsOwnContainerOverride(item As Object) As Boolean
            Return TypeOf item Is VTreeViewListViewItem
        End Function

        Protected Overrides Sub PrepareContainerForItemOverride(element As DependencyObject, item As Object)
            MyBase.PrepareContainerForItemOverride(element, item)
            Dim container = TryCast(element, Control)
            Dim node = TryCast(item, TreeNode)
            If container Is Nothing OrElse node Is Nothing Then Return
            container.Padding = New Thickness(m_Data.GetLevel(node) * Indent, 0, 0, 0)
            If node.mShowToolTip = Visibility.Visible Then
                container.ToolTip = node.ToolTip
            Else
                container.ClearValue(ToolTipProperty)
            End If
        End Sub

        ''' <summary>The row container of a VTreeView.</summary>
        Public Class VTreeViewListViewItem
            Inherits ListViewItem

            Private Shared s_Template As ControlTemplate

            Public Sub New()
                If s_Template Is Nothing Then s_Template = CType(XamlReader.Parse(RowTemplateXaml), ControlTemplate)
                Template = s_Template
                HorizontalContentAlignment = HorizontalAlignment.Stretch
                SetBinding(VisibilityProperty, New System.Windows.Data.Binding("Visibility"))
            End Sub
        End Class

        ''' <summary>Takes the DataTemplate that the resources hold for the node's type, else the default row look.</summary>
        Private Class NodeTemplateSelector
            Inherits DataTemplateSelector

            Private Shared s_Default As DataTemplate

            Public Overrides Function SelectTemplate(item As Object, container As DependencyObject) As DataTemplate
                Dim fe = TryCast(container, FrameworkElement)
                If item IsNot Nothing AndAlso fe IsNot Nothing Then
                    Dim t = item.GetType()
                    While t IsNot Nothing
                        Dim found = TryCast(fe.TryFindResource(New DataTemplateKey(t)), DataTemplate)
                        If found IsNot Nothing Then Return found
                        t = t.BaseType
                    End While
                End If
                If s_Default Is Nothing Then s_Default = CType(XamlReader.Parse(DefaultNodeTemplateXaml), DataTemplate)
                Return s_Default
            End Function
        End Class

        Private Const XamlNamespaces As String =
            "xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation"" xmlns:x=""http://schemas.microsoft.com/winfx/2006/xaml"""

        Private Const RowTemplateXaml As String =
"<ControlTemplate " & XamlNamespaces & " TargetType=""ListViewItem"">
  <Border x:Name=""Bd"" Background=""{TemplateBinding Background}"" BorderBrush=""{TemplateBinding BorderBrush}"" BorderThickness=""{TemplateBinding BorderThickness}"" SnapsToDevicePixels=""True"">
    <DockPanel Margin=""{TemplateBinding Padding}"">
      <ToggleButton x:Name=""Expander"" DockPanel.Dock=""Left"" Width=""16"" Focusable=""False"" IsChecked=""{Binding IsExpanded, Mode=TwoWay}"">
        <ToggleButton.Template>
          <ControlTemplate TargetType=""ToggleButton"">
            <Border Background=""Transparent"">
              <Path x:Name=""Arrow"" Data=""M0,0 L4,4 L0,8 Z"" Fill=""Gray"" HorizontalAlignment=""Center"" VerticalAlignment=""Center"" RenderTransformOrigin=""0.5,0.5""/>
            </Border>
            <ControlTemplate.Triggers>
              <Trigger Property=""IsChecked"" Value=""True"">
                <Setter TargetName=""Arrow"" Property=""RenderTransform"">
                  <Setter.Value><RotateTransform Angle=""90""/></Setter.Value>
                </Setter>
              </Trigger>
            </ControlTemplate.Triggers>
          </ControlTemplate>
        </ToggleButton.Template>
      </ToggleButton>
      <CheckBox x:Name=""Check"" DockPanel.Dock=""Left"" VerticalAlignment=""Center"" Margin=""0,0,4,0"" Focusable=""False"" IsChecked=""{Binding IsChecked, Mode=TwoWay}"" Visibility=""{Binding CheckBoxVisibility}""/>
      <ContentPresenter VerticalAlignment=""{TemplateBinding VerticalContentAlignment}"" HorizontalAlignment=""{TemplateBinding HorizontalContentAlignment}""/>
    </DockPanel>
  </Border>
  <ControlTemplate.Triggers>
    <DataTrigger Binding=""{Binding HasChildren}"" Value=""False"">
      <Setter TargetName=""Expander"" Property=""Visibility"" Value=""Hidden""/>
    </DataTrigger>
    <DataTrigger Binding=""{Binding ShowCheckBoxes, RelativeSource={RelativeSource AncestorType=ListView}}"" Value=""False"">
      <Setter TargetName=""Check"" Property=""Visibility"" Value=""Collapsed""/>
    </DataTrigger>
    <Trigger Property=""IsSelected"" Value=""True"">
      <Setter TargetName=""Bd"" Property=""Background"" Value=""{DynamicResource {x:Static SystemColors.HighlightBrushKey}}""/>
      <Setter Property=""Foreground"" Value=""{DynamicResource {x:Static SystemColors.HighlightTextBrushKey}}""/>
    </Trigger>
  </ControlTemplate.Triggers>
</ControlTemplate>"

        Private Const DefaultNodeTemplateXaml As String =
"<DataTemplate " & XamlNamespaces & ">
  <StackPanel Orientation=""Horizontal"">
    <Image x:Name=""Img"" Width=""16"" Height=""16"" Margin=""0,0,4,0"" Source=""{Binding FolderImage, RelativeSource={RelativeSource AncestorType=ListView}}""/>
    <TextBlock VerticalAlignment=""Center"">
      <TextBlock.Text>
        <PriorityBinding>
          <Binding Path=""Text""/>
          <Binding Path=""Name""/>
        </PriorityBinding>
      </TextBlock.Text>
    </TextBlock>
  </StackPanel>
  <DataTemplate.Triggers>
    <DataTrigger Binding=""{Binding IsExpanded}"" Value=""True"">
      <Setter TargetName=""Img"" Property=""Source"" Value=""{Binding OpenedFolderImage, RelativeSource={RelativeSource AncestorType=ListView}}""/>
    </DataTrigger>
    <DataTrigger Binding=""{Binding HasChildren}"" Value=""False"">
      <Setter TargetName=""Img"" Property=""Visibility"" Value=""Collapsed""/>
    </DataTrigger>
  </DataTemplate.Triggers>
</DataTemplate>"

    End Class

    ''' <summary>
    ''' The nodes of a VTreeView: Items are the roots, Rows the nodes shown (roots plus the children of expanded
    ''' nodes, depth first). The rows follow IsExpanded and Children changes of every shown node.
    ''' </summary>
    Public Class VTreeViewData

        Private ReadOnly m_Roots As New List(Of TreeNode)
        Private ReadOnly m_Rows As New ObservableCollection(Of TreeNode)
        Private ReadOnly m_Levels As New Dictionary(Of TreeNode, Integer)
        Private m_Updating As Boolean

        Public ReadOnly Property Items As IEnumerable(Of TreeNode)
            Get
                Return m_Roots.AsReadOnly()
            End Get
        End Property

        Friend ReadOnly Property Rows As ObservableCollection(Of TreeNode)
            Get
                Return m_Rows
            End Get
        End Property

        Friend Function GetLevel(node As TreeNode) As Integer
            Dim level As Integer
            If m_Levels.TryGetValue(node, level) Then Return level
            Return 0
        End Function

        Public Sub ClearAll()
            For Each node In m_Levels.Keys
                RemoveHandler node.PropertyChanged, AddressOf OnNodePropertyChanged
            Next
            m_Levels.Clear()
            m_Rows.Clear()
            m_Roots.Clear()
        End Sub

        Public Sub AddRootItems(nodes As IEnumerable(Of TreeNode))
            If nodes Is Nothing Then Return
            For Each node In nodes
                If node Is Nothing Then Continue For
                m_Roots.Add(node)
                InsertRow(m_Rows.Count, node, 0)
            Next
        End Sub

        ''' <summary>Shows node at index with its expanded subtree; returns the index after the last inserted row.</summary>
        Private Function InsertRow(index As Integer, node As TreeNode, level As Integer) As Integer
            If m_Levels.ContainsKey(node) Then Return index
            m_Levels(node) = level
            AddHandler node.PropertyChanged, AddressOf OnNodePropertyChanged
            m_Rows.Insert(index, node)
            index += 1
            If node.IsExpanded Then index = InsertChildren(index, node, level + 1)
            Return index
        End Function

        Private Function InsertChildren(index As Integer, node As TreeNode, level As Integer) As Integer
            Dim children = node.Children
            If children Is Nothing Then Return index
            For Each child In children.ToArray()
                If child IsNot Nothing Then index = InsertRow(index, child, level)
            Next
            Return index
        End Function

        Private Sub RemoveDescendants(node As TreeNode)
            Dim index = m_Rows.IndexOf(node)
            If index < 0 Then Return
            Dim level = m_Levels(node)
            While index + 1 < m_Rows.Count AndAlso m_Levels(m_Rows(index + 1)) > level
                Dim row = m_Rows(index + 1)
                RemoveHandler row.PropertyChanged, AddressOf OnNodePropertyChanged
                m_Levels.Remove(row)
                m_Rows.RemoveAt(index + 1)
            End While
        End Sub

        Private Sub OnNodePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            If e.PropertyName <> "IsExpanded" AndAlso e.PropertyName <> "Children" Then Return
            ' Reading Children may make the node announce "Children" again; the outer rebuild covers that.
            If m_Updating Then Return
            Dim node = TryCast(sender, TreeNode)
            If node Is Nothing OrElse Not m_Levels.ContainsKey(node) Then Return
            m_Updating = True
            Try
                RemoveDescendants(node)
                If node.IsExpanded Then InsertChildren(m_Rows.IndexOf(node) + 1, node, m_Levels(node) + 1)
            Finally
                m_Updating = False
            End Try
        End Sub

    End Class

End Namespace
