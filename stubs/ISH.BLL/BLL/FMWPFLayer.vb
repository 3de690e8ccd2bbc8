' Stand-in for the ISH.BLL library (not served by any registry): FMWPFLayer keeps the column layout of a list
' ("Listenansicht": width, position, sorting of each column) in the table WPF_Listenansicht.
Imports System.ComponentModel
Imports ISH.XMLStructure

Namespace ISH.BLL

    Public NotInheritable Class FMWPFLayer

        Private Sub New()
        End Sub

        ''' <summary>The layout table; one row per application, list, column header and setting.</summary>
        Private Const EnsureTableSql As String =
            "IF OBJECT_ID(N'dbo.WPF_Listenansicht', N'U') IS NULL" & vbCrLf &
            "CREATE TABLE dbo.WPF_Listenansicht (ID int IDENTITY(1,1) PRIMARY KEY, AppName nvarchar(100) NOT NULL," &
            " ListName nvarchar(200) NOT NULL, ColumnNumber int NOT NULL, Header nvarchar(400) NOT NULL," &
            " SettingKey nvarchar(100) NOT NULL, SettingValue nvarchar(max) NULL)"

        ''' <summary>Stores one setting (Width, Index, SortDir, SortMemberPath) of a column, replacing its former value.</summary>
        Public Shared Sub SaveListenansicht(ds As ISHDataSource, application As String, listName As String, columnNumber As Integer, header As String, key As String, value As String)
            ds.ExcecuteNonQuery(EnsureTableSql)
            ds.ExcecuteNonQuery(
                "UPDATE dbo.WPF_Listenansicht SET ColumnNumber = @num, SettingValue = @value" &
                " WHERE AppName = @app AND ListName = @list AND Header = @header AND SettingKey = @key" & vbCrLf &
                "IF @@ROWCOUNT = 0" & vbCrLf &
                "INSERT INTO dbo.WPF_Listenansicht (AppName, ListName, ColumnNumber, Header, SettingKey, SettingValue)" &
                " VALUES (@app, @list, @num, @header, @key, @value)",
                ds.GetNewParameter("@app", application),
                ds.GetNewParameter("@list", listName),
                ds.GetNewParameter("@num", columnNumber),
                ds.GetNewParameter("@header", If(header, "")),
                ds.GetNewParameter("@key", key),
                ds.GetNewParameter("@value", value))
        End Sub

        ''' <summary>
        ''' Gives the columns of the grid the stored layout of the list; a column is found by its header. Answers in
        ''' appliedColumns how many columns got a stored layout.
        ''' </summary>
        Public Shared Sub ApplyListenansicht(ds As ISHDataSource, application As String, listName As String, ByRef appliedColumns As Integer, grid As ISH.Wpf.Controls.DataGrid)
            appliedColumns = 0
            ds.ExcecuteNonQuery(EnsureTableSql)
            Dim stored As DataTable = ds.RunQuery("SELECT Header, SettingKey, SettingValue FROM dbo.WPF_Listenansicht WHERE AppName = @app AND ListName = @list",
                ds.GetNewParameter("@app", application), ds.GetNewParameter("@list", listName))

            Dim settings As New Dictionary(Of String, Dictionary(Of String, String))
            For Each row As DataRow In stored.Rows
                Dim header As String = row("Header").ToString()
                If Not settings.ContainsKey(header) Then settings(header) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                settings(header)(row("SettingKey").ToString()) = If(IsDBNull(row("SettingValue")), "", row("SettingValue").ToString())
            Next
            If settings.Count = 0 Then Return

            Dim wpfGrid As System.Windows.Controls.DataGrid = grid
            Dim positions As New List(Of KeyValuePair(Of Integer, System.Windows.Controls.DataGridColumn))
            Dim sorted As New List(Of KeyValuePair(Of System.Windows.Controls.DataGridColumn, Dictionary(Of String, String)))
            For Each column As System.Windows.Controls.DataGridColumn In wpfGrid.Columns
                Dim header As String = If(column.Header Is Nothing, "", column.Header.ToString())
                Dim values As Dictionary(Of String, String) = Nothing
                If header = "" OrElse Not settings.TryGetValue(header, values) Then Continue For
                appliedColumns += 1

                Dim number As Double
                If values.ContainsKey("Width") AndAlso Double.TryParse(values("Width"), number) AndAlso number > 0 Then
                    column.Width = New System.Windows.Controls.DataGridLength(number)
                End If
                Dim index As Integer
                If values.ContainsKey("Index") AndAlso Integer.TryParse(values("Index"), index) Then
                    positions.Add(New KeyValuePair(Of Integer, System.Windows.Controls.DataGridColumn)(index, column))
                End If
                If values.ContainsKey("SortDir") Then sorted.Add(New KeyValuePair(Of System.Windows.Controls.DataGridColumn, Dictionary(Of String, String))(column, values))
            Next

            ' Positions are set from the lowest up, each kept inside the grid's range.
            For Each p In positions.OrderBy(Function(x) x.Key)
                p.Value.DisplayIndex = Math.Max(0, Math.Min(p.Key, wpfGrid.Columns.Count - 1))
            Next

            If sorted.Count > 0 Then
                wpfGrid.Items.SortDescriptions.Clear()
                For Each c As System.Windows.Controls.DataGridColumn In wpfGrid.Columns
                    c.SortDirection = Nothing
                Next
                For Each s In sorted
                    Dim direction As Integer
                    If Not Integer.TryParse(s.Value("SortDir"), direction) Then Continue For
                    Dim path As String = Nothing
                    s.Value.TryGetValue("SortMemberPath", path)
                    If String.IsNullOrEmpty(path) Then path = s.Key.SortMemberPath
                    s.Key.SortDirection = CType(direction, ListSortDirection)
                    If Not String.IsNullOrEmpty(path) Then wpfGrid.Items.SortDescriptions.Add(New SortDescription(path, CType(direction, ListSortDirection)))
                Next
            End If
        End Sub
    End Class
End Namespace
