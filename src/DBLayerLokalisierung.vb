''' <summary>
''' Reads and writes the dbo.LocalizationResources table through Database.m_DataSource. It loads
''' every row with a null IsDeleted set to False, checks whether a key and language pair exists
''' using a query built from strings with quotes doubled, and imports rows from a DataSet. An import
''' updates a pair that exists, only when overriding is requested, and inserts a pair that does not.
''' </summary>
Public Class DBLayerLokalisierung

    Public Shared Function GetAllLocalizationData() As DataTable
        Dim p As String = "SELECT * FROM dbo.LocalizationResources"
        Dim table As New DataTable
        table = Database.m_DataSource.RunQuery(p)

        For Each row As DataRow In table.Rows
            ' Normalised only in the returned table; the database keeps its nulls.
            If row("IsDeleted") Is DBNull.Value OrElse row("IsDeleted") Is Nothing Then
                row("IsDeleted") = False
            End If
        Next

        Return table
    End Function
    Public Shared Function DoesRowExist(key As String, lang As String) As Boolean
        Dim query = String.Format("SELECT * FROM dbo.LocalizationResources
                              WHERE ResourceKey = '{0}' AND ResourceLanguage = '{1}'", EscapeSql(key), EscapeSql(lang))
        Dim table As New DataTable
        table = Database.m_DataSource.RunQuery(query)
        If table Is Nothing OrElse table Is DBNull.Value OrElse table.Rows.Count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Example: O'Brien becomes O''Brien, which keeps the literal closed. Nothing is returned
    ''' unchanged.
    ''' </summary>
    Private Shared Function EscapeSql(value As String) As String
        If value Is Nothing Then
            Return value
        End If
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' A missing LocalizationData table returns True with nothing done. Any exception stops the
    ''' loop and returns False, and rows written before it stay written.
    ''' </summary>
    Public Shared Function Import(importDs As DataSet, DoOverride As Boolean) As Boolean
        Try
            If importDs.Tables.Contains("LocalizationData") Then

                Dim table As DataTable = importDs.Tables("LocalizationData")
                For Each row As DataRow In table.Rows
                    ' A fresh manager per row keeps parameters from leaking between rows.
                    ' ResourceValue and IsDeleted are always sent.
                    Dim mngr = New ISH.BLL.InsertUpateManager(Database.m_DataSource, "dbo.LocalizationResources")
                    mngr.AddDataParameter("ResourceValue", row("ResourceValue"))
                    mngr.AddDataParameter("IsDeleted", row("IsDeleted"))

                    If DoesRowExist(row("ResourceKey"), row("ResourceLanguage")) Then
                        ' Without DoOverride an existing pair is skipped entirely.
                        If DoOverride Then
                            mngr.AddWhereParameter("ResourceKey", row("ResourceKey"))
                            mngr.AddWhereParameter("ResourceLanguage", row("ResourceLanguage"))
                            mngr.PerformUpdate()
                        End If
                    Else
                        ' For an insert, key and language are data columns rather than a filter.
                        mngr.AddDataParameter("ResourceKey", row("ResourceKey"))
                        mngr.AddDataParameter("ResourceLanguage", row("ResourceLanguage"))
                        mngr.PerformInsert()
                    End If
                Next

            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function


End Class
