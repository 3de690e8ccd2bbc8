' Stand-in for the ISH.Wpf.Controls library (not served by any registry): enums, cell info and event-args types of the ISH DataGrid.
Imports System.Collections.Generic
Imports WpfControls = System.Windows.Controls

Namespace ISH.Wpf.Controls

    ' The enums carry the same values as their WPF twins, so the grid converts them one to one.

    Public Enum DataGridSelectionMode
        [Single] = WpfControls.DataGridSelectionMode.Single
        Extended = WpfControls.DataGridSelectionMode.Extended
    End Enum

    Public Enum DataGridSelectionUnit
        Cell = WpfControls.DataGridSelectionUnit.Cell
        FullRow = WpfControls.DataGridSelectionUnit.FullRow
        CellOrRowHeader = WpfControls.DataGridSelectionUnit.CellOrRowHeader
    End Enum

    Public Enum DataGridRowDetailsVisibilityMode
        Collapsed = WpfControls.DataGridRowDetailsVisibilityMode.Collapsed
        Visible = WpfControls.DataGridRowDetailsVisibilityMode.Visible
        VisibleWhenSelected = WpfControls.DataGridRowDetailsVisibilityMode.VisibleWhenSelected
    End Enum

    Public Enum DataGridEditAction
        Cancel = WpfControls.DataGridEditAction.Cancel
        Commit = WpfControls.DataGridEditAction.Commit
    End Enum

    ''' <summary>A cell address (item and column); converts to the WPF cell info the grid's CurrentCell takes.</summary>
    Public Structure DataGridCellInfo
        Private ReadOnly m_Item As Object
        Private ReadOnly m_Column As WpfControls.DataGridColumn

        Public Sub New(item As Object, column As WpfControls.DataGridColumn)
            m_Item = item
            m_Column = column
        End Sub

        Public Shared Widening Operator CType(info As DataGridCellInfo) As WpfControls.DataGridCellInfo
            Return New WpfControls.DataGridCellInfo(info.m_Item, info.m_Column)
        End Operator
    End Structure

    Public Class DataGridAutoGeneratingColumnEventArgs
        Inherits WpfControls.DataGridAutoGeneratingColumnEventArgs

        Public Sub New(propertyName As String, propertyType As Type, column As WpfControls.DataGridColumn)
            MyBase.New(propertyName, propertyType, column)
        End Sub
    End Class

    Public Class DataGridCellEditEndingEventArgs
        Inherits WpfControls.DataGridCellEditEndingEventArgs

        Public Sub New(column As WpfControls.DataGridColumn, row As WpfControls.DataGridRow, editingElement As FrameworkElement, editAction As WpfControls.DataGridEditAction)
            MyBase.New(column, row, editingElement, editAction)
        End Sub

        Public Shadows ReadOnly Property Row As DataGridRow
            Get
                Return TryCast(MyBase.Row, DataGridRow)
            End Get
        End Property

        Public Shadows ReadOnly Property EditAction As DataGridEditAction
            Get
                Return CType(MyBase.EditAction, DataGridEditAction)
            End Get
        End Property
    End Class

    Public Class DataGridBeginningEditEventArgs
        Inherits WpfControls.DataGridBeginningEditEventArgs

        Public Sub New(column As WpfControls.DataGridColumn, row As WpfControls.DataGridRow, editingEventArgs As RoutedEventArgs)
            MyBase.New(column, row, editingEventArgs)
        End Sub
    End Class

    Public Class DataGridRowDetailsEventArgs
        Inherits WpfControls.DataGridRowDetailsEventArgs

        Public Sub New(row As DataGridRow, detailsElement As FrameworkElement)
            MyBase.New(row, detailsElement)
        End Sub

        Public Shadows ReadOnly Property Row As DataGridRow
            Get
                Return TryCast(MyBase.Row, DataGridRow)
            End Get
        End Property
    End Class

    Public Class DataGridSortingEventArgs
        Inherits WpfControls.DataGridSortingEventArgs

        Public Sub New(column As WpfControls.DataGridColumn)
            MyBase.New(column)
        End Sub
    End Class

    ''' <summary>Clipboard content of one row; changes to ClipboardRowContent go straight into the copy.</summary>
    Public Class DataGridRowClipboardEventArgs
        Inherits EventArgs

        Private ReadOnly m_Source As WpfControls.DataGridRowClipboardEventArgs

        Friend Sub New(source As WpfControls.DataGridRowClipboardEventArgs)
            m_Source = source
        End Sub

        Public ReadOnly Property ClipboardRowContent As List(Of WpfControls.DataGridClipboardCellContent)
            Get
                Return m_Source.ClipboardRowContent
            End Get
        End Property
    End Class

    Public Class DataGridRowEditEndingEventArgs
        Inherits WpfControls.DataGridRowEditEndingEventArgs

        Public Sub New(row As WpfControls.DataGridRow, editAction As WpfControls.DataGridEditAction)
            MyBase.New(row, editAction)
        End Sub

        Public Shadows ReadOnly Property Row As DataGridRow
            Get
                Return TryCast(MyBase.Row, DataGridRow)
            End Get
        End Property
    End Class

    ''' <summary>Raised-with type of the grid's column selection; src only imports it.</summary>
    Public Class ColumnSelectionChangedEventArgs
        Inherits EventArgs
    End Class

End Namespace
