' Stand-in for the Xceed DataGrid for WPF (not served by any registry): DataGridControl, here a plain WPF DataGrid.
Namespace Global.Xceed.Wpf.DataGrid

    Public Class DataGridControl
        Inherits System.Windows.Controls.DataGrid
    End Class

End Namespace
