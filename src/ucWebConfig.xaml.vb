' Edits the Name and Value entries of the WebConfig table through a view model bound as
' DataContext, with all database access going through Database.m_DataSource. Saving walks the rows
' of the view model's table. Rows with a null or empty name or value are removed from the grid
' only. A row whose ID has no stored value is inserted, and the row re-read from the database
' replaces it in the grid. Other rows are updated only when their name or value differs from the
' database.
Imports System.Data.Common
Imports System.Windows
Imports System.Windows.Markup
Imports ISH.XMLStructure

Public Class ucWebConfig

#Region "Class Members"
    Private m_ViewModel As RKVWebConfigViewModel
#End Region


#Region "Methods"

    Public Sub New()
        InitializeComponent()

        m_ViewModel = New RKVWebConfigViewModel()

        Me.DataContext = m_ViewModel
    End Sub

    Public Shared Function GetWebConfigData() As Object
        Dim oDatabase = Database.m_DataSource
        Dim dt = New DataTable
        Dim sql = "SELECT * FROM WebConfig"
        Return oDatabase.RunQuery(sql)
    End Function

    ''' <summary>
    ''' Errors are shown in a message box and not rethrown, so a save keeps going with the remaining
    ''' rows.
    ''' </summary>
    Public Sub UpdateWebConfig2Db(ByVal id As Integer, ByVal name As String, ByVal value As String)
        Dim ds = Database.m_DataSource
        Dim ssql As String = String.Empty
        Dim List As List(Of DbParameter) = New List(Of DbParameter)
        ssql = "UPDATE WebConfig SET [Name] = @name, [Value] = @value WHERE ID = @id"
        List.Add(ds.GetNewParameter("@name", name))
        List.Add(ds.GetNewParameter("@value", value))
        List.Add(ds.GetNewParameter("@id", id))
        Try
            ds.ExcecuteNonQuery(ssql, List.ToArray)
        Catch ex As Exception
            MsgBox("Beim Aktualisieren einer Web-Config ist ein Fehler aufgetreten!" + vbCr + ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnSaveChanges(sender As Object, e As RoutedEventArgs)
        Dim ds = Database.m_DataSource
        Dim oTableAfterChange As DataTable = GetWebConfigData()
        Dim webConfId As Integer = 0
        Dim rowsToRemove As New List(Of DataRow)
        ' Copies the rows into a list first, because InsertWebConfigEntry adds rows to this same
        ' table during the loop, and adding to a collection that is being enumerated would throw.
        Dim rows = New List(Of DataRow)(m_ViewModel.ConfigDefaultView.Table.Rows.Cast(Of DataRow))
        For Each row In rows
            'cross check if any field is null or empty
            If (DBNull.Value.Equals(row.ItemArray(1))) OrElse (DBNull.Value.Equals(row.ItemArray(2))) OrElse (row.ItemArray(2) = "") OrElse (row.ItemArray(1) = "") Then
                'remove row from table, as a name or value is empty
                rowsToRemove.Add(row)
                webConfId -= 1
            Else
                Dim id As Integer = 0
                ' A row added in the grid has a DBNull ID, which reads as Nothing here, so id
                ' stays 0. GetWebConfigValue(0) then returns "" unless a row with ID 0 exists,
                ' which sends the row down the insert path.
                Dim nullableId As Nullable(Of Integer) = row.Field(Of Integer?)(0)
                If (nullableId.HasValue) Then
                    id = row.Field(Of Integer)(0)
                End If

                Dim name As String = row.ItemArray(1).ToString
                Dim value As String = row.ItemArray(2).ToString
                Dim dbValue As String = GetWebConfigValue(id)
                Dim newRow As Boolean = False

                ' An existing row whose stored Value is empty also takes this path.
                If String.IsNullOrEmpty(dbValue) Then
                    InsertWebConfigEntry(name, value)
                    newRow = True
                Else
                    If dbValue <> value OrElse name <> GetWebConfigName(id) Then
                        UpdateWebConfig2Db(id, name, value)
                    End If
                End If

                ' InsertWebConfigEntry has already appended a copy read back from the database
                ' with its new ID. The original row is dropped so the entry appears only once.
                If newRow Then
                    rowsToRemove.Add(row)
                End If
            End If
        Next

        ' Removal waits until after the loop so the list being walked is not changed.
        For Each dr In rowsToRemove
            m_ViewModel.ConfigDefaultView.Table.Rows.Remove(dr)
        Next

        ' Shown even when an insert or update failed, since those errors are caught inside the
        ' helpers.
        MsgBox("Erfolgreich Gespeichert", MsgBoxStyle.Information)
    End Sub

    Private Function GetWebConfigValue(ByVal id As Integer) As String
        Dim ds = Database.m_DataSource
        Dim sql = "SELECT [Value] FROM WebConfig WHERE ID = @id"
        Dim args(0) As DbParameter
        args(0) = ds.GetNewParameter("@id", id)
        Dim dt = ds.RunQuery(sql, args)
        ' An empty string means there is no such ID, and btnSaveChanges treats that as a new
        ' entry.
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)("Value").ToString
        Else
            Return ""
        End If
    End Function

    Private Function GetWebConfigName(ByVal id As Integer) As String
        Dim ds = Database.m_DataSource
        Dim sql = "SELECT [Name] FROM WebConfig WHERE ID = @id"
        Dim args(0) As DbParameter
        args(0) = ds.GetNewParameter("@id", id)
        Dim dt = ds.RunQuery(sql, args)
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)("Name").ToString
        Else
            Return ""
        End If
    End Function

    Private Sub InsertWebConfigEntry(ByVal name As String, ByVal value As String)
        Dim ds = Database.m_DataSource
        Dim sql = "INSERT INTO WebConfig ([Name], [Value]) VALUES (@name, @value)"
        Dim args(1) As DbParameter

        args(0) = ds.GetNewParameter("@name", name)
        args(1) = ds.GetNewParameter("@value", value)

        Try
            ' The inserted row is read back only after the insert succeeds. A failed insert adds
            ' nothing to the grid.
            ds.ExcecuteNonQuery(sql, args)

            'Get newly inserted row..
            Dim newRow As DataRow = GetNewlyInsertedRow()
            'Add row to table!
            m_ViewModel.ConfigDefaultView.Table.Rows.Add(newRow)
        Catch ex As Exception
            MsgBox("Beim Hinzufügen einer Web-Config ist ein Fehler aufgetreten!" + vbCr + ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Function GetNewlyInsertedRow() As DataRow
        Dim ds = Database.m_DataSource
        ' Takes the row with the highest ID as the one just inserted.
        Dim sql = "SELECT TOP 1 * FROM WebConfig ORDER BY ID DESC"
        ' Built from the view model's table so the copied ItemArray matches its columns. If the
        ' query finds nothing, an unfilled row is returned and still added.
        Dim newRow As DataRow = m_ViewModel.ConfigDefaultView.Table.NewRow()

        Dim dt = ds.RunQuery(sql)
        If dt.Rows.Count > 0 Then
            newRow.ItemArray = dt.Rows(0).ItemArray
        End If
        Return newRow
    End Function
#End Region

End Class
