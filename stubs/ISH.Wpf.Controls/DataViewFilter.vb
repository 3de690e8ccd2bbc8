' Stand-in for the ISH.Wpf.Controls library (not served by any registry): DataViewFilter, a text filter over a DataView.
Imports System.Collections.Generic
Imports System.Windows.Controls
Imports System.Windows.Markup

Namespace ISH.Wpf.Controls

    ''' <summary>
    ''' Shows a filter box above its content. The text typed there filters the DataView given as DataSource (or, without
    ''' one, the DataView the content grid shows): a row stays when any of its columns contains the text.
    ''' HideFilter hides the box.
    ''' </summary>
    Public Class DataViewFilter
        Inherits ContentControl

        Public Shared ReadOnly DataSourceProperty As DependencyProperty =
            DependencyProperty.Register("DataSource", GetType(Object), GetType(DataViewFilter), New FrameworkPropertyMetadata(Nothing, AddressOf OnDataSourceChanged))
        Public Shared ReadOnly HideFilterProperty As DependencyProperty =
            DependencyProperty.Register("HideFilter", GetType(Boolean), GetType(DataViewFilter), New FrameworkPropertyMetadata(False, AddressOf OnHideFilterChanged))

        Private Shared s_Template As ControlTemplate

        Private m_FilterBar As FrameworkElement
        Private m_FilterBox As TextBox
        Private m_FilteredView As DataView
        Private m_BaseRowFilter As String

        Public Sub New()
            If s_Template Is Nothing Then s_Template = CType(XamlReader.Parse(TemplateXaml), ControlTemplate)
            Template = s_Template
        End Sub

        Public Property DataSource As Object
            Get
                Return GetValue(DataSourceProperty)
            End Get
            Set(value As Object)
                SetValue(DataSourceProperty, value)
            End Set
        End Property

        Public Property HideFilter As Boolean
            Get
                Return CBool(GetValue(HideFilterProperty))
            End Get
            Set(value As Boolean)
                SetValue(HideFilterProperty, value)
            End Set
        End Property

        Public Overrides Sub OnApplyTemplate()
            MyBase.OnApplyTemplate()
            If m_FilterBox IsNot Nothing Then RemoveHandler m_FilterBox.TextChanged, AddressOf OnFilterTextChanged
            m_FilterBar = TryCast(GetTemplateChild("PART_FilterBar"), FrameworkElement)
            m_FilterBox = TryCast(GetTemplateChild("PART_FilterText"), TextBox)
            If m_FilterBox IsNot Nothing Then AddHandler m_FilterBox.TextChanged, AddressOf OnFilterTextChanged
            UpdateFilterBar()
        End Sub

        Private Shared Sub OnHideFilterChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            DirectCast(d, DataViewFilter).UpdateFilterBar()
        End Sub

        Private Shared Sub OnDataSourceChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            DirectCast(d, DataViewFilter).ApplyFilter()
        End Sub

        Private Sub UpdateFilterBar()
            If m_FilterBar IsNot Nothing Then m_FilterBar.Visibility = If(HideFilter, Visibility.Collapsed, Visibility.Visible)
        End Sub

        Private Sub OnFilterTextChanged(sender As Object, e As TextChangedEventArgs)
            ApplyFilter()
        End Sub

        ''' <summary>The view to filter: DataSource, else the ItemsSource of an ItemsControl content.</summary>
        Private Function FindView() As DataView
            Dim source = DataSource
            If source Is Nothing Then
                Dim items = TryCast(Content, ItemsControl)
                If items IsNot Nothing Then source = items.ItemsSource
            End If
            If TypeOf source Is DataTable Then Return DirectCast(source, DataTable).DefaultView
            Return TryCast(source, DataView)
        End Function

        Private Sub ApplyFilter()
            Dim view = FindView()
            If view IsNot m_FilteredView Then
                ' The previous view gets its own row filter back; the new one keeps its filter as base.
                If m_FilteredView IsNot Nothing Then m_FilteredView.RowFilter = m_BaseRowFilter
                m_FilteredView = view
                m_BaseRowFilter = If(view Is Nothing, Nothing, view.RowFilter)
            End If
            If view Is Nothing OrElse view.Table Is Nothing Then Return

            Dim text = If(m_FilterBox Is Nothing, String.Empty, m_FilterBox.Text.Trim())
            Dim textFilter = BuildTextFilter(view.Table, text)
            If String.IsNullOrEmpty(textFilter) Then
                view.RowFilter = m_BaseRowFilter
            ElseIf String.IsNullOrEmpty(m_BaseRowFilter) Then
                view.RowFilter = textFilter
            Else
                view.RowFilter = "(" & m_BaseRowFilter & ") AND (" & textFilter & ")"
            End If
        End Sub

        Private Shared Function BuildTextFilter(table As DataTable, text As String) As String
            If text = String.Empty Then Return String.Empty
            Dim pattern = EscapeLikeValue(text)
            Dim parts As New List(Of String)
            For Each col As DataColumn In table.Columns
                Dim name = "[" & col.ColumnName.Replace("\", "\\").Replace("]", "\]") & "]"
                If col.DataType Is GetType(String) Then
                    parts.Add(name & " LIKE '%" & pattern & "%'")
                ElseIf col.DataType.IsPrimitive OrElse col.DataType Is GetType(Decimal) OrElse col.DataType Is GetType(DateTime) OrElse col.DataType Is GetType(Guid) Then
                    parts.Add("CONVERT(" & name & ", 'System.String') LIKE '%" & pattern & "%'")
                End If
            Next
            If parts.Count = 0 Then Return "1 = 0"
            Return String.Join(" OR ", parts)
        End Function

        ''' <summary>Quotes a value for a LIKE pattern: ' doubled, wildcard characters put in brackets.</summary>
        Private Shared Function EscapeLikeValue(value As String) As String
            Dim sb As New System.Text.StringBuilder()
            For Each c In value
                Select Case c
                    Case "*"c, "%"c, "["c, "]"c
                        sb.Append("[").Append(c).Append("]")
                    Case "'"c
                        sb.Append("''")
                    Case Else
                        sb.Append(c)
                End Select
            Next
            Return sb.ToString()
        End Function

        Private Const TemplateXaml As String =
"<ControlTemplate xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation"" xmlns:x=""http://schemas.microsoft.com/winfx/2006/xaml"" TargetType=""ContentControl"">
  <DockPanel>
    <DockPanel x:Name=""PART_FilterBar"" DockPanel.Dock=""Top"" Margin=""0,0,0,2"">
      <TextBlock Text=""Filter:"" VerticalAlignment=""Center"" Margin=""0,0,4,0""/>
      <TextBox x:Name=""PART_FilterText""/>
    </DockPanel>
    <ContentPresenter/>
  </DockPanel>
</ControlTemplate>"

    End Class

End Namespace
