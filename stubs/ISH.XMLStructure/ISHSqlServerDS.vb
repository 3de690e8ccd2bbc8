' Stand-in for the SQL Server data source of the ISH.XMLStructure library (not served by any registry): a real
' System.Data.SqlClient client with one open connection and at most one transaction.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports log4net

Namespace ISH.XMLStructure

    ''' <summary>The program's SQL Server data source.</summary>
    Public Class ISHSqlServerDS
        Inherits ISHDataSource

        Private Shared ReadOnly Log As ILog = LogManager.GetLogger(GetType(ISHSqlServerDS))

        Private m_Server As String
        Private m_Database As String
        Private m_Connection As SqlConnection
        Private m_Transaction As SqlTransaction

        Public Property IntegratedSecurityBool As Boolean
        Public Property User As String
        Public Property PassWd As String
        ''' <summary>When set, the whole connection string (server, database and credentials are then ignored).</summary>
        Public Property LocalDBConnStr As String
        ''' <summary>When on, every statement is written to the log.</summary>
        Public Property DBLogEnabled As Boolean

        Public Sub New()
        End Sub

        ''' <summary>Connects with integrated security.</summary>
        Public Sub New(server As String, database As String)
            m_Server = server
            m_Database = database
            IntegratedSecurityBool = True
        End Sub

        ''' <summary>Connects with a SQL Server login.</summary>
        Public Sub New(server As String, database As String, user As String, password As String)
            m_Server = server
            m_Database = database
            Me.User = user
            PassWd = password
            IntegratedSecurityBool = False
        End Sub

        Private Function BuildConnectionString() As String
            If Not String.IsNullOrEmpty(LocalDBConnStr) Then Return LocalDBConnStr
            Dim b As New SqlConnectionStringBuilder
            b.DataSource = If(m_Server, "")
            b.InitialCatalog = If(m_Database, "")
            b.IntegratedSecurity = IntegratedSecurityBool
            If Not IntegratedSecurityBool Then
                b.UserID = If(User, "")
                b.Password = If(PassWd, "")
            End If
            Return b.ConnectionString
        End Function

        ''' <summary>The connection; created (not opened) from the current settings when there is none yet.</summary>
        Public Overrides ReadOnly Property Connection As DbConnection
            Get
                If m_Connection Is Nothing Then m_Connection = New SqlConnection(BuildConnectionString())
                Return m_Connection
            End Get
        End Property

        ''' <summary>Opens a connection from the current settings; False when that fails.</summary>
        Public Overrides Function OpenConnection() As Boolean
            If m_Connection IsNot Nothing AndAlso m_Connection.State = ConnectionState.Open Then Return True
            If m_Connection IsNot Nothing Then m_Connection.Dispose()
            m_Connection = New SqlConnection(BuildConnectionString())
            Try
                m_Connection.Open()
                Return True
            Catch ex As Exception
                Log.Error("Opening the database connection failed.", ex)
                Return False
            End Try
        End Function

        ''' <summary>The open connection; opened now when it is not (failures throw).</summary>
        Private Function OpenedConnection() As SqlConnection
            If m_Connection Is Nothing Then m_Connection = New SqlConnection(BuildConnectionString())
            If m_Connection.State <> ConnectionState.Open Then m_Connection.Open()
            Return m_Connection
        End Function

        Private Function CreateCommand(sql As String, type As CommandType, parameters As DbParameter()) As SqlCommand
            Dim cmd As SqlCommand = OpenedConnection().CreateCommand()
            cmd.CommandText = sql
            cmd.CommandType = type
            cmd.Transaction = m_Transaction
            If parameters IsNot Nothing Then
                For Each p In parameters
                    cmd.Parameters.Add(p)
                Next
            End If
            If DBLogEnabled Then
                Dim text As New Text.StringBuilder(sql)
                For Each p As SqlParameter In cmd.Parameters
                    text.Append(" | ").Append(p.ParameterName).Append("=").Append(Convert.ToString(p.Value))
                Next
                Log.Info(text.ToString())
            End If
            Return cmd
        End Function

        ''' <summary>Frees the parameters again: callers reuse them, and a parameter may belong to one command only.</summary>
        Private Shared Sub Release(cmd As SqlCommand)
            cmd.Parameters.Clear()
            cmd.Dispose()
        End Sub

        Private Function Fill(cmd As SqlCommand) As DataTable
            Dim table As New DataTable
            Try
                Using adapter As New SqlDataAdapter(cmd)
                    adapter.Fill(table)
                End Using
            Finally
                Release(cmd)
            End Try
            Return table
        End Function

        Public Overrides Function RunQuery(sql As String, ParamArray parameters As DbParameter()) As DataTable
            Return Fill(CreateCommand(sql, CommandType.Text, parameters))
        End Function

        Public Overrides Function ExcecuteNonQuery(sql As String, ParamArray parameters As DbParameter()) As Integer
            Dim cmd = CreateCommand(sql, CommandType.Text, parameters)
            Try
                Return cmd.ExecuteNonQuery()
            Finally
                Release(cmd)
            End Try
        End Function

        Public Overrides Function GetValue(sql As String, ParamArray args As Object()) As Object
            Dim defaultValue As Object = Nothing
            Dim cmd = CreateCommand(sql, CommandType.Text, SplitValueArgs(args, defaultValue))
            Dim result As Object
            Try
                result = cmd.ExecuteScalar()
            Finally
                Release(cmd)
            End Try
            If result Is Nothing OrElse TypeOf result Is DBNull Then Return defaultValue
            Return result
        End Function

        Public Overrides Function ExcecuteProcedure(name As String, ParamArray parameters As DbParameter()) As DataTable
            Return Fill(CreateCommand(name, CommandType.StoredProcedure, parameters))
        End Function

        ''' <summary>A SqlParameter; Nothing becomes DBNull.</summary>
        Public Overrides Function GetNewParameter(name As String, value As Object) As DbParameter
            Return New SqlParameter(name, If(value, DBNull.Value))
        End Function

        Public Overrides Sub BeginTransaction()
            m_Transaction = OpenedConnection().BeginTransaction()
        End Sub

        Public Overrides Sub CommitTransaction()
            If m_Transaction Is Nothing Then Throw New InvalidOperationException("There is no open transaction to commit.")
            m_Transaction.Commit()
            m_Transaction.Dispose()
            m_Transaction = Nothing
        End Sub

        ''' <summary>Rolls back the open transaction; does nothing when there is none (callers roll back in Catch blocks).</summary>
        Public Overrides Sub RollbackTransaction()
            If m_Transaction Is Nothing Then Return
            Try
                ' A transaction the server already ended has no connection any more.
                If m_Transaction.Connection IsNot Nothing Then m_Transaction.Rollback()
            Finally
                m_Transaction.Dispose()
                m_Transaction = Nothing
            End Try
        End Sub

        Public Overrides ReadOnly Property HasTransaction As Boolean
            Get
                Return m_Transaction IsNot Nothing
            End Get
        End Property
    End Class
End Namespace
