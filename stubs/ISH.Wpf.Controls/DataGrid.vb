' Stand-in for the ISH.Wpf.Controls library (not served by any registry): the ISH DataGrid and its row.
Imports System.Windows.Media
Imports WpfControls = System.Windows.Controls

Namespace ISH.Wpf.Controls

    ''' <summary>
    ''' The WPF DataGrid with the ISH event-args, enums and rows. Every ISH event is raised from the matching
    ''' WPF event, and what a handler changes (Cancel, Handled, Column, clipboard content) goes back to the grid.
    ''' </summary>
    Public Class DataGrid
        Inherits WpfControls.DataGrid

        Public Shadows Event AutoGeneratingColumn As EventHandler(Of DataGridAutoGeneratingColumnEventArgs)
        Public Shadows Event CellEditEnding As EventHandler(Of DataGridCellEditEndingEventArgs)
        Public Shadows Event BeginningEdit As EventHandler(Of DataGridBeginningEditEventArgs)
        Public Shadows Event LoadingRowDetails As EventHandler(Of DataGridRowDetailsEventArgs)
        Public Shadows Event Sorting As EventHandler(Of DataGridSortingEventArgs)
        Public Shadows Event CopyingRowClipboardContent As EventHandler(Of DataGridRowClipboardEventArgs)
        Public Shadows Event RowEditEnding As EventHandler(Of DataGridRowEditEndingEventArgs)

        Public Shared ReadOnly ColumnHeaderGridLinesVisibilityProperty As DependencyProperty =
            DependencyProperty.Register("ColumnHeaderGridLinesVisibility", GetType(WpfControls.DataGridGridLinesVisibility), GetType(DataGrid),
                                        New FrameworkPropertyMetadata(WpfControls.DataGridGridLinesVisibility.None, AddressOf OnColumnHeaderGridLinesVisibilityChanged))

        Private m_HeaderBaseStyle As Style
        Private m_HeaderBaseStyleKnown As Boolean

        Public Sub New()
            Dim baseGrid As WpfControls.DataGrid = Me
            AddHandler baseGrid.AutoGeneratingColumn, AddressOf OnBaseAutoGeneratingColumn
            AddHandler baseGrid.CellEditEnding, AddressOf OnBaseCellEditEnding
            AddHandler baseGrid.BeginningEdit, AddressOf OnBaseBeginningEdit
            AddHandler baseGrid.LoadingRowDetails, AddressOf OnBaseLoadingRowDetails
            AddHandler baseGrid.Sorting, AddressOf OnBaseSorting
            AddHandler baseGrid.CopyingRowClipboardContent, AddressOf OnBaseCopyingRowClipboardContent
            AddHandler baseGrid.RowEditEnding, AddressOf OnBaseRowEditEnding
        End Sub

        Public Shadows Property SelectionMode As DataGridSelectionMode
            Get
                Return CType(MyBase.SelectionMode, DataGridSelectionMode)
            End Get
            Set(value As DataGridSelectionMode)
                MyBase.SelectionMode = CType(value, WpfControls.DataGridSelectionMode)
            End Set
        End Property

        Public Shadows Property SelectionUnit As DataGridSelectionUnit
            Get
                Return CType(MyBase.SelectionUnit, DataGridSelectionUnit)
            End Get
            Set(value As DataGridSelectionUnit)
                MyBase.SelectionUnit = CType(value, WpfControls.DataGridSelectionUnit)
            End Set
        End Property

        Public Shadows Property RowDetailsVisibilityMode As DataGridRowDetailsVisibilityMode
            Get
                Return CType(MyBase.RowDetailsVisibilityMode, DataGridRowDetailsVisibilityMode)
            End Get
            Set(value As DataGridRowDetailsVisibilityMode)
                MyBase.RowDetailsVisibilityMode = CType(value, WpfControls.DataGridRowDetailsVisibilityMode)
            End Set
        End Property

        ''' <summary>Which grid lines the column headers draw (All, Horizontal, Vertical, None).</summary>
        Public Property ColumnHeaderGridLinesVisibility As WpfControls.DataGridGridLinesVisibility
            Get
                Return CType(GetValue(ColumnHeaderGridLinesVisibilityProperty), WpfControls.DataGridGridLinesVisibility)
            End Get
            Set(value As WpfControls.DataGridGridLinesVisibility)
                SetValue(ColumnHeaderGridLinesVisibilityProperty, value)
            End Set
        End Property

        Private Shared Sub OnColumnHeaderGridLinesVisibilityChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            DirectCast(d, DataGrid).ApplyColumnHeaderGridLines(CType(e.NewValue, WpfControls.DataGridGridLinesVisibility))
        End Sub

        Private Sub ApplyColumnHeaderGridLines(mode As WpfControls.DataGridGridLinesVisibility)
            If Not m_HeaderBaseStyleKnown Then
                m_HeaderBaseStyle = ColumnHeaderStyle
                m_HeaderBaseStyleKnown = True
            End If
            Dim right As Double = If(mode = WpfControls.DataGridGridLinesVisibility.All OrElse mode = WpfControls.DataGridGridLinesVisibility.Vertical, 1, 0)
            Dim bottom As Double = If(mode = WpfControls.DataGridGridLinesVisibility.All OrElse mode = WpfControls.DataGridGridLinesVisibility.Horizontal, 1, 0)
            Dim headerStyle As New Style(GetType(WpfControls.Primitives.DataGridColumnHeader), m_HeaderBaseStyle)
            headerStyle.Setters.Add(New Setter(WpfControls.Control.BorderThicknessProperty, New Thickness(0, 0, right, bottom)))
            headerStyle.Setters.Add(New Setter(WpfControls.Control.BorderBrushProperty, If(VerticalGridLinesBrush, Brushes.Black)))
            ColumnHeaderStyle = headerStyle
        End Sub

        Protected Overrides Function GetContainerForItemOverride() As DependencyObject
            Return New DataGridRow()
        End Function

        Private Sub OnBaseAutoGeneratingColumn(sender As Object, e As WpfControls.DataGridAutoGeneratingColumnEventArgs)
            Dim args As New DataGridAutoGeneratingColumnEventArgs(e.PropertyName, e.PropertyType, e.Column)
            args.Cancel = e.Cancel
            RaiseEvent AutoGeneratingColumn(Me, args)
            e.Column = args.Column
            e.Cancel = args.Cancel
        End Sub

        Private Sub OnBaseCellEditEnding(sender As Object, e As WpfControls.DataGridCellEditEndingEventArgs)
            Dim args As New DataGridCellEditEndingEventArgs(e.Column, e.Row, e.EditingElement, e.EditAction)
            args.Cancel = e.Cancel
            RaiseEvent CellEditEnding(Me, args)
            e.Cancel = args.Cancel
        End Sub

        Private Sub OnBaseBeginningEdit(sender As Object, e As WpfControls.DataGridBeginningEditEventArgs)
            Dim args As New DataGridBeginningEditEventArgs(e.Column, e.Row, e.EditingEventArgs)
            args.Cancel = e.Cancel
            RaiseEvent BeginningEdit(Me, args)
            e.Cancel = args.Cancel
        End Sub

        Private Sub OnBaseLoadingRowDetails(sender As Object, e As WpfControls.DataGridRowDetailsEventArgs)
            RaiseEvent LoadingRowDetails(Me, New DataGridRowDetailsEventArgs(TryCast(e.Row, DataGridRow), e.DetailsElement))
        End Sub

        Private Sub OnBaseSorting(sender As Object, e As WpfControls.DataGridSortingEventArgs)
            Dim args As New DataGridSortingEventArgs(e.Column)
            args.Handled = e.Handled
            RaiseEvent Sorting(Me, args)
            e.Handled = args.Handled
        End Sub

        Private Sub OnBaseCopyingRowClipboardContent(sender As Object, e As WpfControls.DataGridRowClipboardEventArgs)
            Dim args As New DataGridRowClipboardEventArgs(e)
            RaiseEvent CopyingRowClipboardContent(Me, args)
        End Sub

        Private Sub OnBaseRowEditEnding(sender As Object, e As WpfControls.DataGridRowEditEndingEventArgs)
            Dim args As New DataGridRowEditEndingEventArgs(e.Row, e.EditAction)
            args.Cancel = e.Cancel
            RaiseEvent RowEditEnding(Me, args)
            e.Cancel = args.Cancel
        End Sub

    End Class

    ''' <summary>The row container of the ISH DataGrid.</summary>
    Public Class DataGridRow
        Inherits WpfControls.DataGridRow

        ''' <summary>The ISH row that holds the element (a cell or details element), or Nothing.</summary>
        Public Shared Shadows Function GetRowContainingElement(element As FrameworkElement) As DataGridRow
            Dim current As DependencyObject = element
            While current IsNot Nothing
                Dim row = TryCast(current, DataGridRow)
                If row IsNot Nothing Then Return row
                Dim parent As DependencyObject = Nothing
                If TypeOf current Is Visual OrElse TypeOf current Is Media3D.Visual3D Then
                    parent = VisualTreeHelper.GetParent(current)
                End If
                If parent Is Nothing Then parent = LogicalTreeHelper.GetParent(current)
                current = parent
            End While
            Return Nothing
        End Function

    End Class

End Namespace
