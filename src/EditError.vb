' Holds one error for an edit mask: its message, the line it refers to, and the data row of the
' edit it belongs to.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows.Controls
Imports DOX.Framework.Core.Client
Imports DOX.Framework.Core.Modules
Imports DOX.Module.Common.ViewModels
Imports DOX.Module.Common.Views
Imports DOX.Module.Common.Views.Search
Imports log4net
Imports Xceed.Wpf.Toolkit.PropertyGrid
Imports System.Xml

Public Class EditError
    Public Property ErrorText As String
    ''' <summary>
    ''' Line number that the double-click handler in ucDOXTypeEdits scrolls both editors to.
    ''' </summary>
    Public Property Line As Integer
    Public Property Edit As DataRowView
End Class
