' Stand-in for the data-access base class of the ISH.XMLStructure library, which no registry serves.
' Written from the program's calls: the program talks to its database only through these members.
Imports System.Data.Common

Namespace ISH.XMLStructure

    ''' <summary>The program's data source: queries, commands and one transaction at a time.</summary>
    Public MustInherit Class ISHDataSource

        ''' <summary>Runs a statement and returns its first result set (an empty table when there is none).</summary>
        Public MustOverride Function RunQuery(sql As String, ParamArray parameters As DbParameter()) As DataTable

        ''' <summary>Runs a statement that returns no rows; answers the number of rows it touched.</summary>
        Public MustOverride Function ExcecuteNonQuery(sql As String, ParamArray parameters As DbParameter()) As Integer

        ''' <summary>
        ''' The first column of the first row. Arguments that are DbParameters are the statement's parameters;
        ''' any other single argument is the value answered when the result is empty or NULL.
        ''' </summary>
        Public MustOverride Function GetValue(sql As String, ParamArray args As Object()) As Object

        Public MustOverride Function ExcecuteProcedure(name As String, ParamArray parameters As DbParameter()) As DataTable

        Public MustOverride Function GetNewParameter(name As String, value As Object) As DbParameter

        Public MustOverride Function OpenConnection() As Boolean

        Public MustOverride ReadOnly Property Connection As DbConnection

        Public MustOverride Sub BeginTransaction()
        Public MustOverride Sub CommitTransaction()
        Public MustOverride Sub RollbackTransaction()
        Public MustOverride ReadOnly Property HasTransaction As Boolean

        ''' <summary>True when the database holds the settings of the language-model prompts (table T_LLLM_PROMPTS).</summary>
        Public Overridable Function IsLLLMConfigured() As Boolean
            Dim t As DataTable = RunQuery("SELECT COUNT(*) FROM sys.tables WHERE name = @name", GetNewParameter("@name", "T_LLLM_PROMPTS"))
            Return t.Rows.Count > 0 AndAlso CInt(t.Rows(0)(0)) > 0
        End Function

        ''' <summary>Splits the arguments of GetValue into parameters and a default value.</summary>
        Protected Shared Function SplitValueArgs(args As Object(), ByRef defaultValue As Object) As DbParameter()
            Dim list As New List(Of DbParameter)
            defaultValue = Nothing
            If args IsNot Nothing Then
                For Each a In args
                    If TypeOf a Is DbParameter Then list.Add(DirectCast(a, DbParameter)) Else defaultValue = a
                Next
            End If
            Return list.ToArray()
        End Function
    End Class
End Namespace
