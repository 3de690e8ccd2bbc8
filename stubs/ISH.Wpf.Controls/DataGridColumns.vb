' Stand-in for the ISH.Wpf.Controls library (not served by any registry): the column classes of the ISH DataGrid.
Imports System.Collections
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Input
Imports WpfControls = System.Windows.Controls

Namespace ISH.Wpf.Controls

    ''' <summary>
    ''' Base of all ISH columns (a WPF bound column, so the WPF grid takes it). VisibilityTrigger/VisibleWhen hide a
    ''' cell's content unless the trigger value of its row equals VisibleWhen (default True).
    ''' </summary>
    Public MustInherit Class DataGridColumn
        Inherits WpfControls.DataGridBoundColumn

        Public Shared ReadOnly VisibleWhenProperty As DependencyProperty =
            DependencyProperty.Register("VisibleWhen", GetType(Object), GetType(DataGridColumn), New FrameworkPropertyMetadata(True))

        Private m_VisibilityTrigger As BindingBase
        Private m_HeaderStyleSource As Style
        Private m_HeaderStyleConverted As Style

        Shared Sub New()
            HeaderStyleProperty.OverrideMetadata(GetType(DataGridColumn), New FrameworkPropertyMetadata(Nothing, Nothing, AddressOf OnCoerceHeaderStyle))
        End Sub

        Public Property VisibilityTrigger As BindingBase
            Get
                Return m_VisibilityTrigger
            End Get
            Set(value As BindingBase)
                m_VisibilityTrigger = value
                NotifyPropertyChanged("VisibilityTrigger")
            End Set
        End Property

        Public Property VisibleWhen As Object
            Get
                Return GetValue(VisibleWhenProperty)
            End Get
            Set(value As Object)
                SetValue(VisibleWhenProperty, value)
            End Set
        End Property

        ''' <summary>Binds the element's Visibility to VisibilityTrigger compared with VisibleWhen.</summary>
        Protected Function ApplyCellVisibility(element As FrameworkElement) As FrameworkElement
            If element IsNot Nothing AndAlso m_VisibilityTrigger IsNot Nothing Then
                Dim mb As New MultiBinding With {.Converter = New VisibleWhenConverter(), .Mode = BindingMode.OneWay}
                mb.Bindings.Add(m_VisibilityTrigger)
                mb.Bindings.Add(New Binding("VisibleWhen") With {.Source = Me})
                BindingOperations.SetBinding(element, UIElement.VisibilityProperty, mb)
            End If
            Return element
        End Function

        ''' <summary>An editing element gets EditingElementStyle; a display element ElementStyle, and no input.</summary>
        Protected Sub StyleElement(element As FrameworkElement, editing As Boolean)
            If editing Then
                If EditingElementStyle IsNot Nothing Then element.Style = EditingElementStyle
            Else
                element.IsHitTestVisible = False
                element.Focusable = False
                If ElementStyle IsNot Nothing Then element.Style = ElementStyle
            End If
        End Sub

        Protected Shared Sub BindIfSet(target As DependencyObject, dp As DependencyProperty, binding As BindingBase)
            If binding Is Nothing Then
                BindingOperations.ClearBinding(target, dp)
            Else
                BindingOperations.SetBinding(target, dp, binding)
            End If
        End Sub

        Protected Overrides Sub RefreshCellContent(element As FrameworkElement, propertyName As String)
            Dim cell = TryCast(element, WpfControls.DataGridCell)
            Select Case propertyName
                Case "VisibilityTrigger", "SelectedValueBinding", "CellTemplate", "CellEditingTemplate"
                    ' These change how the cell content is built, so the content is built anew.
                    If cell IsNot Nothing Then
                        cell.Content = If(cell.IsEditing, GenerateEditingElement(cell, cell.DataContext), GenerateElement(cell, cell.DataContext))
                    End If
                Case Else
                    MyBase.RefreshCellContent(element, propertyName)
            End Select
        End Sub

        ''' <summary>
        ''' The grid's headers are WPF DataGridColumnHeader elements, so a header style written for the ISH header type
        ''' is used re-targeted to the WPF header (same setters and triggers). Without an own style the column takes
        ''' the grid's ColumnHeaderStyle, as WPF columns do.
        ''' </summary>
        Private Shared Function OnCoerceHeaderStyle(d As DependencyObject, baseValue As Object) As Object
            Dim column = DirectCast(d, DataGridColumn)
            Dim style = TryCast(baseValue, Style)
            If style Is Nothing Then
                Return If(column.DataGridOwner Is Nothing, Nothing, column.DataGridOwner.ColumnHeaderStyle)
            End If
            If style.TargetType Is Nothing OrElse style.TargetType.IsAssignableFrom(GetType(WpfControls.Primitives.DataGridColumnHeader)) Then
                Return style
            End If
            If style IsNot column.m_HeaderStyleSource Then
                Dim wpfStyle As New Style(GetType(WpfControls.Primitives.DataGridColumnHeader), style.BasedOn)
                For Each setter In style.Setters
                    wpfStyle.Setters.Add(setter)
                Next
                For Each trigger In style.Triggers
                    wpfStyle.Triggers.Add(trigger)
                Next
                column.m_HeaderStyleSource = style
                column.m_HeaderStyleConverted = wpfStyle
            End If
            Return column.m_HeaderStyleConverted
        End Function

        Private Class VisibleWhenConverter
            Implements IMultiValueConverter

            Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
                Dim value = values(0)
                Dim wanted = values(1)
                If value Is DependencyProperty.UnsetValue Then Return Visibility.Collapsed
                If Equals(value, wanted) Then Return Visibility.Visible
                If value IsNot Nothing AndAlso wanted IsNot Nothing AndAlso
                   String.Equals(value.ToString(), wanted.ToString(), StringComparison.OrdinalIgnoreCase) Then
                    Return Visibility.Visible
                End If
                Return Visibility.Collapsed
            End Function

            Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
                Throw New NotSupportedException()
            End Function
        End Class

    End Class

    ''' <summary>Shows Binding as text; edits it in a TextBox.</summary>
    Public Class DataGridTextColumn
        Inherits DataGridColumn

        Protected Overrides Function GenerateElement(cell As WpfControls.DataGridCell, dataItem As Object) As FrameworkElement
            Dim tb As New WpfControls.TextBlock With {.Margin = New Thickness(2, 0, 2, 0), .VerticalAlignment = VerticalAlignment.Center}
            If ElementStyle IsNot Nothing Then tb.Style = ElementStyle
            BindIfSet(tb, WpfControls.TextBlock.TextProperty, Binding)
            Return ApplyCellVisibility(tb)
        End Function

        Protected Overrides Function GenerateEditingElement(cell As WpfControls.DataGridCell, dataItem As Object) As FrameworkElement
            Dim box As New WpfControls.TextBox With {.BorderThickness = New Thickness(0), .Padding = New Thickness(0)}
            If EditingElementStyle IsNot Nothing Then box.Style = EditingElementStyle
            BindIfSet(box, WpfControls.TextBox.TextProperty, Binding)
            Return ApplyCellVisibility(box)
        End Function

        Protected Overrides Function PrepareCellForEdit(editingElement As FrameworkElement, editingEventArgs As RoutedEventArgs) As Object
            Dim box = TryCast(editingElement, WpfControls.TextBox)
            If box Is Nothing Then Return Nothing
            box.Focus()
            Dim original = box.Text
            Dim textArgs = TryCast(editingEventArgs, TextCompositionEventArgs)
            If textArgs IsNot Nothing Then
                ' Typing into a cell starts the edit with the typed text.
                box.Text = textArgs.Text
                box.Select(box.Text.Length, 0)
            Else
                box.SelectAll()
            End If
            Return original
        End Function

        Protected Overrides Sub CancelCellEdit(editingElement As FrameworkElement, uneditedValue As Object)
            Dim box = TryCast(editingElement, WpfControls.TextBox)
            If box IsNot Nothing Then box.Text = CStr(uneditedValue)
            MyBase.CancelCellEdit(editingElement, uneditedValue)
        End Sub
    End Class

    ''' <summary>A text column whose cells are always TextBoxes, styled with CellInnerStyle.</summary>
    Public Class ExtendedTextBoxColumn
        Inherits DataGridTextColumn

        Public Shared ReadOnly CellInnerStyleProperty As DependencyProperty =
            DependencyProperty.Register("CellInnerStyle", GetType(Style), GetType(ExtendedTextBoxColumn), New FrameworkPropertyMetadata(Nothing))

        Public Property CellInnerStyle As Style
            Get
                Return CType(GetValue(CellInnerStyleProperty), Style)
            End Get
            Set(value As Style)
                SetValue(CellInnerStyleProperty, value)
            End Set
        End Property

        Protected Overrides Function GenerateElement(cell As WpfControls.DataGridCell, dataItem As Object) As FrameworkElement
            Return GenerateEditingElement(cell, dataItem)
        End Function

        Protected Overrides Function GenerateEditingElement(cell As WpfControls.DataGridCell, dataItem As Object) As FrameworkElement
            Dim box = DirectCast(MyBase.GenerateEditingElement(cell, dataItem), WpfControls.TextBox)
            If CellInnerStyle IsNot Nothing Then box.Style = CellInnerStyle
            box.IsReadOnly = IsReadOnly
            Return box
        End Function
    End Class

    ''' <summary>Shows Binding as a check box; a click on the cell toggles it while editing.</summary>
    Public Class DataGridCheckBoxColumn
        Inherits DataGridColumn

        Public Property IsThreeState As Boolean

        Protected Overridable Function CreateCheckBox(editing As Boolean) As WpfControls.CheckBox
            Dim cb As New WpfControls.CheckBox With {.IsThreeState = IsThreeState, .HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Center}
            StyleElement(cb, editing)
            BindIfSet(cb, WpfControls.Primitives.ToggleButton.IsCheckedProperty, Binding)
            Return cb
        End Function

        Protected Overrides Function GenerateElement(cell As WpfControls.DataGridCell, dataItem As Object) As FrameworkElement
            Return ApplyCellVisibility(CreateCheckBox(False))
        End Function

        Protected Overrides Function GenerateEditingElement(cell As WpfControls.DataGridCell, dataItem As Object) As FrameworkElement
            Return ApplyCellVisibility(CreateCheckBox(True))
        End Function

        Protected Overrides Function PrepareCellForEdit(editingElement As FrameworkElement, editingEventArgs As RoutedEventArgs) As Object
            Dim cb = TryCast(editingElement, WpfControls.CheckBox)
            If cb Is Nothing Then Return Nothing
            cb.Focus()
            Dim original = cb.IsChecked
            If TypeOf editingEventArgs Is MouseButtonEventArgs OrElse
               (TypeOf editingEventArgs Is KeyEventArgs AndAlso DirectCast(editingEventArgs, KeyEventArgs).Key = Key.Space) Then
                cb.IsChecked = If(cb.IsChecked.HasValue, Not cb.IsChecked.Value, False)
            End If
            Return original
        End Function

        Protected Overrides Sub CancelCellEdit(editingElement As FrameworkElement, uneditedValue As Object)
            Dim cb = TryCast(editingElement, WpfControls.CheckBox)
            If cb IsNot Nothing Then cb.IsChecked = CType(uneditedValue, Boolean?)
            MyBase.CancelCellEdit(editingElement, uneditedValue)
        End Sub
    End Class

    ''' <summary>A check box column whose boxes are clickable without entering edit mode; a click writes the value at once.</summary>
    Public Class AutoCommitCheckBoxColumn
        Inherits DataGridCheckBoxColumn

        Public Property HorizontalAlignment As HorizontalAlignment = HorizontalAlignment.Center
        Public Property VerticalAlignment As VerticalAlignment = VerticalAlignment.Center

        Protected Overrides Function CreateCheckBox(editing As Boolean) As WpfControls.CheckBox
            Dim cb = MyBase.CreateCheckBox(True)
            cb.HorizontalAlignment = HorizontalAlignment
            cb.VerticalAlignment = VerticalAlignment
            cb.IsEnabled = Not IsReadOnly
            AddHandler cb.Click, AddressOf OnCheckBoxClick
            Return cb
        End Function

        Private Sub OnCheckBoxClick(sender As Object, e As RoutedEventArgs)
            Dim be = BindingOperations.GetBindingExpressionBase(DirectCast(sender, DependencyObject), WpfControls.Primitives.ToggleButton.IsCheckedProperty)
            If be IsNot Nothing Then be.UpdateSource()
            If DataGridOwner IsNot Nothing Then DataGridOwner.CommitEdit(WpfControls.DataGridEditingUnit.Row, True)
        End Sub

        Protected Overrides Function PrepareCellForEdit(editingElement As FrameworkElement, editingEventArgs As RoutedEventArgs) As Object
            ' The click already toggled the box itself.
            Dim cb = TryCast(editingElement, WpfControls.CheckBox)
            If cb Is Nothing Then Return Nothing
            cb.Focus()
            Return cb.IsChecked
        End Function
    End Class

    ''' <summary>Shows and edits SelectedValueBinding through a ComboBox filled from ItemsSource.</summary>
    Public Class DataGridComboBoxColumn
        Inherits DataGridColumn

        Public Shared ReadOnly ItemsSourceProperty As DependencyProperty =
            DependencyProperty.Register("ItemsSource", GetType(IEnumerable), GetType(DataGridComboBoxColumn), New FrameworkPropertyMetadata(Nothing))

        Private m_SelectedValueBinding As BindingBase

        Public Property ItemsSource As IEnumerable
            Get
                Return CType(GetValue(ItemsSourceProperty), IEnumerable)
            End Get
            Set(value As IEnumerable)
                SetValue(ItemsSourceProperty, value)
            End Set
        End Property

        Public Property SelectedValuePath As String
        Public Property DisplayMemberPath As String

        Public Property SelectedValueBinding As BindingBase
            Get
                Return m_SelectedValueBinding
            End Get
            Set(value As BindingBase)
                m_SelectedValueBinding = value
                ' Sorting and the lookups by SortMemberPath use the bound property.
                Dim b = TryCast(value, Binding)
                If String.IsNullOrEmpty(SortMemberPath) AndAlso b IsNot Nothing AndAlso b.Path IsNot Nothing Then
                    SortMemberPath = b.Path.Path
                End If
                If ClipboardContentBinding Is Nothing Then ClipboardContentBinding = value
                NotifyPropertyChanged("SelectedValueBinding")
            End Set
        End Property

        Private Function CreateComboBox(editing As Boolean) As WpfControls.ComboBox
            Dim cb As New WpfControls.ComboBox With {.SelectedValuePath = SelectedValuePath, .DisplayMemberPath = DisplayMemberPath}
            StyleElement(cb, editing)
            BindingOperations.SetBinding(cb, WpfControls.ItemsControl.ItemsSourceProperty, New Binding("ItemsSource") With {.Source = Me})
            BindIfSet(cb, WpfControls.Primitives.Selector.SelectedValueProperty, m_SelectedValueBinding)
            Return cb
        End Function

        Protected Overrides Function GenerateElement(cell As WpfControls.DataGridCell, dataItem As Object) As FrameworkElement
            Return ApplyCellVisibility(CreateComboBox(False))
        End Function

        Protected Overrides Function GenerateEditingElement(cell As WpfControls.DataGridCell, dataItem As Object) As FrameworkElement
            Return ApplyCellVisibility(CreateComboBox(True))
        End Function

        Protected Overrides Function PrepareCellForEdit(editingElement As FrameworkElement, editingEventArgs As RoutedEventArgs) As Object
            Dim cb = TryCast(editingElement, WpfControls.ComboBox)
            If cb Is Nothing Then Return Nothing
            cb.Focus()
            Return cb.SelectedValue
        End Function

        Protected Overrides Sub CancelCellEdit(editingElement As FrameworkElement, uneditedValue As Object)
            Dim cb = TryCast(editingElement, WpfControls.ComboBox)
            If cb IsNot Nothing Then cb.SelectedValue = uneditedValue
            MyBase.CancelCellEdit(editingElement, uneditedValue)
        End Sub
    End Class

    ''' <summary>The combo box column used for replaced auto-generated columns.</summary>
    Public Class ExtendedComboBoxColumn
        Inherits DataGridComboBoxColumn
    End Class

    ''' <summary>Shows the row item through CellTemplate; edits it through CellEditingTemplate (alias EditTemplate).</summary>
    Public Class DataGridTemplateColumn
        Inherits DataGridColumn

        Public Shared ReadOnly CellTemplateProperty As DependencyProperty =
            DependencyProperty.Register("CellTemplate", GetType(DataTemplate), GetType(DataGridTemplateColumn), New FrameworkPropertyMetadata(Nothing, AddressOf OnTemplateChanged))
        Public Shared ReadOnly CellEditingTemplateProperty As DependencyProperty =
            DependencyProperty.Register("CellEditingTemplate", GetType(DataTemplate), GetType(DataGridTemplateColumn), New FrameworkPropertyMetadata(Nothing, AddressOf OnTemplateChanged))

        Public Property CellTemplate As DataTemplate
            Get
                Return CType(GetValue(CellTemplateProperty), DataTemplate)
            End Get
            Set(value As DataTemplate)
                SetValue(CellTemplateProperty, value)
            End Set
        End Property

        Public Property CellEditingTemplate As DataTemplate
            Get
                Return CType(GetValue(CellEditingTemplateProperty), DataTemplate)
            End Get
            Set(value As DataTemplate)
                SetValue(CellEditingTemplateProperty, value)
            End Set
        End Property

        ''' <summary>The template used while a cell is edited (same as CellEditingTemplate).</summary>
        Public Property EditTemplate As DataTemplate
            Get
                Return CellEditingTemplate
            End Get
            Set(value As DataTemplate)
                CellEditingTemplate = value
            End Set
        End Property

        Private Shared Sub OnTemplateChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            DirectCast(d, DataGridTemplateColumn).NotifyPropertyChanged(e.Property.Name)
        End Sub

        Private Function LoadTemplate(template As DataTemplate) As FrameworkElement
            If template Is Nothing Then Return Nothing
            Dim cp As New WpfControls.ContentPresenter With {.ContentTemplate = template}
            BindingOperations.SetBinding(cp, WpfControls.ContentPresenter.ContentProperty, New Binding())
            Return ApplyCellVisibility(cp)
        End Function

        Protected Overrides Function GenerateElement(cell As WpfControls.DataGridCell, dataItem As Object) As FrameworkElement
            Return LoadTemplate(CellTemplate)
        End Function

        Protected Overrides Function GenerateEditingElement(cell As WpfControls.DataGridCell, dataItem As Object) As FrameworkElement
            Return LoadTemplate(If(CellEditingTemplate, CellTemplate))
        End Function
    End Class

End Namespace

Namespace ISH.Wpf.Controls.Primitives

    ''' <summary>The header type ISH header styles target; DataGridColumn re-targets such styles to the WPF header.</summary>
    Public Class DataGridColumnHeader
        Inherits System.Windows.Controls.Primitives.DataGridColumnHeader
    End Class

End Namespace
