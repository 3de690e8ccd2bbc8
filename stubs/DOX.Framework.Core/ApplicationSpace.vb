' Stand-in for the DOX.Framework.Core library (not served by any registry): an app space with the type
' groups and object types it offers, read from ISH_DOX.TYPE_GROUPS, ISH_DOX.TYPES and ISH_DOX.SEC_ASSIGN.
Imports ISH.XMLStructure

Namespace DOX.Framework.Core

    ''' <summary>
    ''' An app space (a row of ISH_DOX.APPSPACES). Initialize loads its type groups and object types: those
    ''' assigned to it in ISH_DOX.SEC_ASSIGN (XID 5 for groups, XID 4 for types), or all of them when the
    ''' app space id is Guid.Empty.
    ''' </summary>
    Public Class ApplicationSpace
        Private Const GroupAssignXID As Integer = 5
        Private Const TypeAssignXID As Integer = 4

        Private ReadOnly m_Id As Guid

        Private ReadOnly m_RootGroups As New Dictionary(Of Guid, ObjectTypeGroup)
        Private ReadOnly m_ObjectTypes As New Dictionary(Of Guid, ObjectType)

        Public Sub New(id As Guid, name As String, tabName As String, content As String, comment As String, documentRootFolder As String,
                       icon As System.Windows.Media.ImageSource, helpLink As String, isDefault As Boolean, sort As Integer?)
            m_Id = id
        End Sub

        ''' <summary>The type groups that have no parent group among the loaded ones, by group id.</summary>
        Public ReadOnly Property RootGroups As Dictionary(Of Guid, ObjectTypeGroup)
            Get
                Return m_RootGroups
            End Get
        End Property

        ''' <summary>Every loaded object type, by type id.</summary>
        Public ReadOnly Property ObjectTypes As Dictionary(Of Guid, ObjectType)
            Get
                Return m_ObjectTypes
            End Get
        End Property

        ''' <summary>(Re)loads the groups and types from the database; groups are nested by REF_GROUP_UID.</summary>
        Public Sub Initialize(ds As ISHDataSource, container As InfrastructureContainer)
            m_RootGroups.Clear()
            m_ObjectTypes.Clear()

            Dim allGroups As New Dictionary(Of Guid, ObjectTypeGroup)
            Dim parentIds As New Dictionary(Of Guid, Guid?)
            For Each row As DataRow In LoadAssigned(ds, "SELECT g.* FROM ISH_DOX.TYPE_GROUPS AS g", "g.GROUP_UID", GroupAssignXID).Rows
                Dim groupId As Guid? = ToGuid(row("GROUP_UID"))
                If Not groupId.HasValue OrElse allGroups.ContainsKey(groupId.Value) Then Continue For
                Dim parentId As Guid? = ToGuid(ColumnValue(row, "REF_GROUP_UID"))
                allGroups.Add(groupId.Value, New ObjectTypeGroup(groupId.Value, ColumnText(row, "NAME"), ColumnText(row, "DESCRIPTION"), ColumnText(row, "COMMENT"), parentId))
                parentIds.Add(groupId.Value, parentId)
            Next
            For Each pair In allGroups
                Dim parentId As Guid? = parentIds(pair.Key)
                If parentId.HasValue AndAlso parentId.Value <> pair.Key AndAlso allGroups.ContainsKey(parentId.Value) Then
                    allGroups(parentId.Value).SubGroups.Add(pair.Key, pair.Value)
                Else
                    m_RootGroups.Add(pair.Key, pair.Value)
                End If
            Next

            For Each row As DataRow In LoadAssigned(ds, "SELECT t.TYPE_UID, t.NAME, t.GROUP_UID FROM ISH_DOX.TYPES AS t", "t.TYPE_UID", TypeAssignXID).Rows
                Dim typeId As Guid? = ToGuid(row("TYPE_UID"))
                If Not typeId.HasValue OrElse m_ObjectTypes.ContainsKey(typeId.Value) Then Continue For
                Dim type As New ObjectType(typeId.Value, ColumnText(row, "NAME"), ToGuid(row("GROUP_UID")))
                m_ObjectTypes.Add(typeId.Value, type)
                If type.GroupId.HasValue AndAlso allGroups.ContainsKey(type.GroupId.Value) Then
                    allGroups(type.GroupId.Value).Types.Add(typeId.Value, type)
                End If
            Next
        End Sub

        ''' <summary>Runs the select, limited to the rows assigned to this app space unless its id is empty.</summary>
        Private Function LoadAssigned(ds As ISHDataSource, selectSql As String, idColumn As String, xid As Integer) As DataTable
            If m_Id = Guid.Empty Then Return ds.RunQuery(selectSql)
            Dim sql As String = selectSql & vbNewLine &
                "WHERE EXISTS (SELECT 1 FROM ISH_DOX.SEC_ASSIGN AS asg WHERE asg.XID = @xid" &
                " AND UPPER(asg.Id1) = UPPER(" & idColumn & ") AND UPPER(asg.Id2) = UPPER(@appspace))"
            Return ds.RunQuery(sql, ds.GetNewParameter("@xid", xid), ds.GetNewParameter("@appspace", m_Id.ToString()))
        End Function

        Friend Shared Function ToGuid(value As Object) As Guid?
            If value Is Nothing OrElse IsDBNull(value) Then Return Nothing
            If TypeOf value Is Guid Then Return DirectCast(value, Guid)
            Dim result As Guid
            If Guid.TryParse(value.ToString(), result) Then Return result
            Return Nothing
        End Function

        Private Shared Function ColumnValue(row As DataRow, column As String) As Object
            If Not row.Table.Columns.Contains(column) Then Return Nothing
            Return row(column)
        End Function

        Private Shared Function ColumnText(row As DataRow, column As String) As String
            Dim value As Object = ColumnValue(row, column)
            If value Is Nothing OrElse IsDBNull(value) Then Return String.Empty
            Return value.ToString()
        End Function
    End Class

    ''' <summary>A type group (a row of ISH_DOX.TYPE_GROUPS) with its object types and sub-groups.</summary>
    Public Class ObjectTypeGroup
        Private ReadOnly m_Name As String
        Private ReadOnly m_Types As New Dictionary(Of Guid, ObjectType)
        Private ReadOnly m_SubGroups As New Dictionary(Of Guid, ObjectTypeGroup)

        Public Sub New(id As Guid, name As String, description As String, comment As String, parentId As Guid?)
            m_Name = name
        End Sub

        ''' <summary>The object types of this group, by type id.</summary>
        Public ReadOnly Property Types As Dictionary(Of Guid, ObjectType)
            Get
                Return m_Types
            End Get
        End Property

        Friend ReadOnly Property Name As String
            Get
                Return m_Name
            End Get
        End Property

        Friend ReadOnly Property SubGroups As Dictionary(Of Guid, ObjectTypeGroup)
            Get
                Return m_SubGroups
            End Get
        End Property
    End Class

    ''' <summary>An object type (a row of ISH_DOX.TYPES).</summary>
    Public Class ObjectType
        Private ReadOnly m_TypeId As Guid
        Private ReadOnly m_Name As String
        Private ReadOnly m_GroupId As Guid?

        Friend Sub New(typeId As Guid, name As String, groupId As Guid?)
            m_TypeId = typeId
            m_Name = name
            m_GroupId = groupId
        End Sub

        Public ReadOnly Property TypeId As Guid
            Get
                Return m_TypeId
            End Get
        End Property

        ''' <summary>The type's group (GROUP_UID); no value when the type has none.</summary>
        Public ReadOnly Property GroupId As Guid?
            Get
                Return m_GroupId
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return m_Name
            End Get
        End Property
    End Class
End Namespace
