Imports System.Data.Common
Imports System.Data.SqlClient
Imports ISH.XMLStructure

''' <summary>
''' The tests' own data source: records every statement with its parameters and answers queries
''' from the tables that the test hands it.
''' </summary>
Public Class TestDataSource
    Inherits ISHDataSource

    ''' <summary>
    ''' Each call is added in order. StatementParameters holds that call's parameters at the same
    ''' index.
    ''' </summary>
    Public ReadOnly Statements As New List(Of String)
    Public ReadOnly StatementParameters As New List(Of DbParameter())
    ''' <summary>Answers RunQuery and GetValue; the default answers an empty table.</summary>
    Public Answer As Func(Of String, DataTable) = Function(sql) New DataTable
    ''' <summary>
    ''' A log of "begin", "commit" and "rollback" in call order. It records calls only and changes
    ''' nothing.
    ''' </summary>
    Public Transactions As New List(Of String)

    Private Function Record(sql As String, parameters As DbParameter()) As DataTable
        ' The statement is recorded before Answer is asked, so an answer can inspect the statement
        ' it is answering.
        Statements.Add(sql)
        ' A missing parameter array is stored as an empty one, so lookups by index never meet
        ' Nothing.
        StatementParameters.Add(If(parameters, New DbParameter() {}))
        ' An answer of Nothing is turned into an empty table.
        Return If(Answer(sql), New DataTable)
    End Function

    Public Overrides Function RunQuery(sql As String, ParamArray parameters As DbParameter()) As DataTable
        Return Record(sql, parameters)
    End Function

    Public Overrides Function ExcecuteNonQuery(sql As String, ParamArray parameters As DbParameter()) As Integer
        Record(sql, parameters)
        ' Every non-query reports one affected row.
        Return 1
    End Function

    Public Overrides Function GetValue(sql As String, ParamArray args As Object()) As Object
        Dim defaultValue As Object = Nothing
        ' The args are split into parameters and a default value. The default is returned when the
        ' answer has no rows or its first cell is DBNull.
        Dim t = Record(sql, SplitValueArgs(args, defaultValue))
        If t.Rows.Count = 0 OrElse IsDBNull(t.Rows(0)(0)) Then Return defaultValue
        Return t.Rows(0)(0)
    End Function

    Public Overrides Function ExcecuteProcedure(name As String, ParamArray parameters As DbParameter()) As DataTable
        ' A procedure is recorded under its name, like a statement.
        Return Record(name, parameters)
    End Function

    Public Overrides Function GetNewParameter(name As String, value As Object) As DbParameter
        ' A value of Nothing is sent as DBNull.Value.
        Return New SqlParameter(name, If(value, DBNull.Value))
    End Function

    Public Overrides Function OpenConnection() As Boolean
        Return True
    End Function

    Public Overrides ReadOnly Property Connection As DbConnection
        Get
            Return Nothing
        End Get
    End Property

    Public Overrides Sub BeginTransaction()
        Transactions.Add("begin")
    End Sub

    Public Overrides Sub CommitTransaction()
        Transactions.Add("commit")
    End Sub

    Public Overrides Sub RollbackTransaction()
        Transactions.Add("rollback")
    End Sub

    Public Overrides ReadOnly Property HasTransaction As Boolean
        Get
            ' True only while the last logged entry is "begin". A commit or a rollback ends it.
            Return Transactions.Count > 0 AndAlso Transactions.Last() = "begin"
        End Get
    End Property

    ''' <summary>Makes a new data source the program's data source.</summary>
    Public Shared Function Use(Optional answer As Func(Of String, DataTable) = Nothing) As TestDataSource
        Dim ds As New TestDataSource
        ' Nothing keeps the default answer, which is an empty table for every query.
        If answer IsNot Nothing Then ds.Answer = answer
        ' Replaces the program's data source, so each test calls Use before it calls Database.
        Database.m_DataSource = ds
        Return ds
    End Function

    ''' <summary>A table of the given columns and rows, as a query would answer it.</summary>
    Public Shared Function Table(columns As String, ParamArray rows As Object()()) As DataTable
        Dim t As New DataTable
        For Each c In columns.Split(","c)
            ' Names are trimmed, and the columns are untyped, so they hold strings.
            t.Columns.Add(c.Trim())
        Next
        For Each r In rows
            ' Each array supplies one row's values in column order.
            t.Rows.Add(r)
        Next
        Return t
    End Function
End Class
