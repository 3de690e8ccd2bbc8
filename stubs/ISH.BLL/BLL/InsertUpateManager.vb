' Stand-in for the ISH.BLL library (not served by any registry): InsertUpateManager builds one parameterised
' INSERT or UPDATE for a table from the column values and conditions it is given and runs it through the data source.
Imports System.Data.Common
Imports ISH.XMLStructure

Namespace ISH.BLL

    ''' <summary>Collects column values (AddDataParameter) and conditions (AddWhereParameter) for one table.</summary>
    Public Class InsertUpateManager

        Private ReadOnly m_DataSource As ISHDataSource
        Private ReadOnly m_TableName As String
        Private ReadOnly m_Data As New List(Of KeyValuePair(Of String, Object))
        Private ReadOnly m_Where As New List(Of KeyValuePair(Of String, Object))

        Public Sub New(ds As ISHDataSource, tableName As String)
            m_DataSource = ds
            m_TableName = tableName
        End Sub

        ''' <summary>A column to write: a value of the INSERT, or a SET of the UPDATE.</summary>
        Public Sub AddDataParameter(column As String, value As Object)
            m_Data.Add(New KeyValuePair(Of String, Object)(column, value))
        End Sub

        ''' <summary>A condition of the UPDATE: the column equals the value (NULL matches IS NULL).</summary>
        Public Sub AddWhereParameter(column As String, value As Object)
            m_Where.Add(New KeyValuePair(Of String, Object)(column, value))
        End Sub

        ''' <summary>Inserts one row from the data columns; answers the number of rows written.</summary>
        Public Function PerformInsert() As Integer
            If m_Data.Count = 0 Then Throw New InvalidOperationException("No column was given for the INSERT into " & m_TableName & ".")
            Dim parameters As New List(Of DbParameter)
            Dim columns As New List(Of String)
            Dim values As New List(Of String)
            For i As Integer = 0 To m_Data.Count - 1
                columns.Add(QuoteName(m_Data(i).Key))
                values.Add("@d" & i)
                parameters.Add(m_DataSource.GetNewParameter("@d" & i, m_Data(i).Value))
            Next
            Dim sql As String = "INSERT INTO " & m_TableName & " (" & String.Join(", ", columns) & ") VALUES (" & String.Join(", ", values) & ")"
            Return m_DataSource.ExcecuteNonQuery(sql, parameters.ToArray())
        End Function

        ''' <summary>Updates the data columns of the rows that meet every condition; answers the number of rows changed.</summary>
        Public Function PerformUpdate() As Integer
            If m_Data.Count = 0 Then Throw New InvalidOperationException("No column was given for the UPDATE of " & m_TableName & ".")
            ' Without a condition the statement would change every row of the table.
            If m_Where.Count = 0 Then Throw New InvalidOperationException("The UPDATE of " & m_TableName & " has no condition.")
            Dim parameters As New List(Of DbParameter)
            Dim sets As New List(Of String)
            For i As Integer = 0 To m_Data.Count - 1
                sets.Add(QuoteName(m_Data(i).Key) & " = @d" & i)
                parameters.Add(m_DataSource.GetNewParameter("@d" & i, m_Data(i).Value))
            Next
            Dim conditions As New List(Of String)
            For i As Integer = 0 To m_Where.Count - 1
                Dim value As Object = m_Where(i).Value
                If value Is Nothing OrElse TypeOf value Is DBNull Then
                    conditions.Add(QuoteName(m_Where(i).Key) & " IS NULL")
                Else
                    conditions.Add(QuoteName(m_Where(i).Key) & " = @w" & i)
                    parameters.Add(m_DataSource.GetNewParameter("@w" & i, value))
                End If
            Next
            Dim sql As String = "UPDATE " & m_TableName & " SET " & String.Join(", ", sets) & " WHERE " & String.Join(" AND ", conditions)
            Return m_DataSource.ExcecuteNonQuery(sql, parameters.ToArray())
        End Function

        Private Shared Function QuoteName(column As String) As String
            Return "[" & column.Replace("]", "]]") & "]"
        End Function
    End Class
End Namespace
