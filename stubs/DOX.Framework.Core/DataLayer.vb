' Stand-in for the DOX.Framework.Core library (not served by any registry): the data access helpers for
' DOX elements (ISH_DOX.PIDX), app spaces, documents and lookup ids, and the element id type HID.
Imports ISH.XMLStructure

Namespace DOX.Framework.Core

    ''' <summary>
    ''' The hierarchical id of a DOX element. A child's id is its parent's id, a "-" and its own part
    ''' (for example "10-3" is a child of "10").
    ''' </summary>
    Public Class HID
        Private Const Separator As Char = "-"c
        Private ReadOnly m_Value As String

        Public Sub New(value As String)
            m_Value = If(value, String.Empty)
        End Sub

        Public ReadOnly Property Value As String
            Get
                Return m_Value
            End Get
        End Property

        ''' <summary>The id one level up; Nothing for a root element.</summary>
        Public ReadOnly Property Parent As HID
            Get
                Dim pos As Integer = m_Value.LastIndexOf(Separator)
                If pos <= 0 Then Return Nothing
                Return New HID(m_Value.Substring(0, pos))
            End Get
        End Property

        ''' <summary>The value as a LIKE pattern that matches it literally.</summary>
        Friend Function LikeEscaped() As String
            Return m_Value.Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]")
        End Function
    End Class

    ''' <summary>Reads DOX elements (table ISH_DOX.PIDX).</summary>
    Public NotInheritable Class DataElements
        Private Sub New()
        End Sub

        ''' <summary>True when at least one element sits below the given one.</summary>
        Public Shared Function HasChilds(ds As ISHDataSource, hid As HID) As Boolean
            Dim count As Object = ds.GetValue("SELECT COUNT(*) FROM ISH_DOX.PIDX WHERE HID LIKE @hid + '-%'",
                                              ds.GetNewParameter("@hid", hid.LikeEscaped()))
            Return count IsNot Nothing AndAlso Not IsDBNull(count) AndAlso CInt(count) > 0
        End Function

        ''' <summary>The top-level elements (INTEND 0), ordered by name.</summary>
        Public Shared Function SelectRootElements(ds As ISHDataSource) As DataTable
            Return ds.RunQuery("SELECT * FROM ISH_DOX.PIDX WHERE INTEND = @intend ORDER BY NAME", ds.GetNewParameter("@intend", 0))
        End Function
    End Class

    ''' <summary>Reads the app spaces (table ISH_DOX.APPSPACES).</summary>
    Public NotInheritable Class DataAppSpaces
        Private Sub New()
        End Sub

        Public Shared Function SelectAppSpaces(ds As ISHDataSource) As DataTable
            Return ds.RunQuery("SELECT * FROM ISH_DOX.APPSPACES ORDER BY NAME")
        End Function
    End Class

    ''' <summary>Reads the documents of DOX elements (table ISH_DOX.DOCUMENTS).</summary>
    Public NotInheritable Class DataDocuments
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The documents of the element (without content), ordered by name. A non-empty nameFilter keeps only
        ''' the documents whose name contains it.
        ''' </summary>
        Public Shared Function SelectDocuments(ds As ISHDataSource, hid As String, nameFilter As String) As DataTable
            Return ds.RunQuery("SELECT ID, HID, NAME, EXT, MD5HASH, CRUSER, CRDAT FROM ISH_DOX.DOCUMENTS" &
                               " WHERE HID = @hid AND (@name = '' OR CHARINDEX(@name, NAME) > 0) ORDER BY NAME, ID",
                               ds.GetNewParameter("@hid", If(hid, String.Empty)),
                               ds.GetNewParameter("@name", If(nameFilter, String.Empty)))
        End Function
    End Class

    ''' <summary>Hands out lookup ids.</summary>
    Public NotInheritable Class DataLookup
        Private Sub New()
        End Sub

        ''' <summary>One more than the highest id in the column (1 for an empty table). Tables without a schema are in ISH_DOX.</summary>
        Public Shared Function GetNextLookupId(ds As ISHDataSource, table As String, column As String) As Integer
            Dim tableName As String = String.Join(".", table.Split("."c).Select(Function(part) QuoteName(part)))
            If Not table.Contains(".") Then tableName = "ISH_DOX." & tableName
            Dim value As Object = ds.GetValue("SELECT ISNULL(MAX(" & QuoteName(column) & "), 0) + 1 FROM " & tableName)
            If value Is Nothing OrElse IsDBNull(value) Then Return 1
            Return CInt(value)
        End Function

        Private Shared Function QuoteName(name As String) As String
            Return "[" & name.Trim().Trim("["c, "]"c).Replace("]", "]]") & "]"
        End Function
    End Class

    ''' <summary>The assignment of a group to a part of the element tree (ISH_DOX.SEC_ASSIGN, XID = scope).</summary>
    Public Class SecTreeAssignment

        ''' <summary>How much of the tree an assignment covers; the value is the XID stored in SEC_ASSIGN.</summary>
        Public Enum TreeScope
            Element = 100
            Baum = 130
            Ausgeschlossen = 140
        End Enum
    End Class
End Namespace
