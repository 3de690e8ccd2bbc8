' Shows a grid in a modal dialog and lets the user tick rows, returning the ticked rows to the
' caller. The constructor builds the grid, hides some of its controls, adds a "Checked" checkbox
' column and routes the grid's save button to GetElements. Callers add their own columns through
' DataGrid before ShowDialog and read Elements once it returns True. When both an app-space UID
' and a key are given, saving also copies the DOC_CATEGORIES and DOC_WORDS values of that key onto
' every ticked row's key. An optional user-status combo filters the grid through
' UserStatusChanged.
Imports System.Data
Imports System.Data.DataTable
Imports System.Data.DataRow
Imports System.Windows
Imports System.Windows.Controls

Public Class ucSelectionWindow

    Private m_DataGrid As ucDataGrid
    Private m_key As String
    Private m_appSpaceuid As String

    ''' <summary>
    ''' Filled only by GetElements with the rows that were ticked when save was pressed.
    ''' </summary>
    Private m_Elements As List(Of DataRow) = New List(Of DataRow)

    Public Property DataGrid As ucDataGrid
        Get
            Return m_DataGrid
        End Get
        Set(value As ucDataGrid)
            m_DataGrid = value
        End Set
    End Property

    Public ReadOnly Property Elements As List(Of DataRow)
        Get
            Return m_Elements
        End Get
    End Property

    Public Sub New(Type As String, ID As String, Optional userStatusFilter As Boolean = False, Optional appSpaceUID As String = "", Optional key As String = "")

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        m_appSpaceuid = appSpaceUID
        m_key = key
        If appSpaceUID = String.Empty Then
            m_DataGrid = New ucDataGrid(Type, ID, "")
        Else
            m_DataGrid = New ucDataGrid(Type, ID, appSpaceUID)
        End If
        m_DataGrid.btnReject.Visibility = Windows.Visibility.Collapsed
        ' Drops the grid's first column before the checkbox column is appended.
        m_DataGrid.dgDataGrid.Columns.RemoveAt(0)
        m_DataGrid.lblAnzahl.Visibility = Windows.Visibility.Collapsed
        m_DataGrid.lblBer.Visibility = Windows.Visibility.Collapsed
        m_DataGrid.cmbBereich.Visibility = Windows.Visibility.Collapsed

        m_DataGrid.AddColumn("", "Checked", ucDataGrid.ColumnType.CheckBox, False, "", "", "", "")
        ' Commits pending row state so the table starts unchanged after the new column is added.
        m_DataGrid.Table.AcceptChanges()

        ' The save button ends the dialog, because GetElements sets DialogResult and closes the
        ' window.
        AddHandler m_DataGrid.btnSave.Click, AddressOf GetElements


        LayoutRoot.Children.Add(m_DataGrid)
        If userStatusFilter Then
            Call LoadUserStatus()
        Else
            lUserStatus.Visibility = Windows.Visibility.Hidden
            cmbUserStatus.Visibility = Windows.Visibility.Hidden
            ' Zeroing the first row's height also removes the space the hidden filter controls
            ' would take.
            gParent.RowDefinitions(0).Height = New GridLength(0)
        End If

    End Sub

    ''' <summary>
    ''' Walks the DataView's underlying table rather than the view, so a ticked row still counts
    ''' when the status filter hides it. A Checked value of Nothing or DBNull counts as not ticked.
    ''' </summary>
    Private Sub GetElements(sender As Object, e As RoutedEventArgs)
        For Each dr As DataRow In DirectCast(m_DataGrid.dgDataGrid.ItemsSource, DataView).Table.Rows
            If Not dr Is Nothing Then
                If Not dr("Checked") Is Nothing AndAlso Not IsDBNull(dr("Checked")) Then
                    If CBool(dr("Checked")) Then
                        m_Elements.Add(dr)
                    End If
                End If
            End If
        Next


        ' Node values are copied only when both the app-space UID and the key were passed to the
        ' constructor.
        If m_appSpaceuid <> "" AndAlso m_key <> "" Then
            Dim dt As DataTable = DBLayerDOX.GetAllItemsOfNodes(Database.m_DataSource, m_appSpaceuid, m_key)

            Dim DOC_CATEGORIES As String
            Dim DOC_WORDS As String

            ' If several rows carry the same Name, the last one wins.
            For Each dr As DataRow In dt.Rows
                If dr("Name") = "DOC_CATEGORIES" Then
                    DOC_CATEGORIES = dr("Value")
                ElseIf dr("Name") = "DOC_WORDS" Then
                    DOC_WORDS = dr("Value")
                End If
            Next

            ' Creates any missing DOC_CATEGORIES or DOC_WORDS entry for each ticked key, so that
            ' both entries exist before the next loop writes the values.
            For Each element As DataRow In m_Elements
                Dim dr1 As DataTable = DBLayerDOX.GetValueOfNodes(Database.m_DataSource, m_appSpaceuid, CStr(element("KEY")), "DOC_CATEGORIES")
                Dim dr2 As DataTable = DBLayerDOX.GetValueOfNodes(Database.m_DataSource, m_appSpaceuid, CStr(element("KEY")), "DOC_WORDS")

                If dr1.Rows.Count <= 0 Then
                    CreateNodeRow("DOC_CATEGORIES", element("KEY"))
                End If
                If dr2.Rows.Count <= 0 Then
                    CreateNodeRow("DOC_WORDS", element("KEY"))
                End If
            Next
            For Each element As DataRow In m_Elements
                DBLayerDOX.UpdateValues(Database.m_DataSource, m_appSpaceuid, element("KEY"), "DOC_WORDS", DOC_WORDS)
                DBLayerDOX.UpdateValues(Database.m_DataSource, m_appSpaceuid, element("KEY"), "DOC_CATEGORIES", DOC_CATEGORIES)
            Next
        End If

        ' Makes ShowDialog return True to the caller.
        Me.DialogResult = True
        Me.Close()
    End Sub

    Public Sub CreateNodeRow(name As String, key As String)
        DBLayerDOX.CreateDoc(Database.m_DataSource, m_appSpaceuid, key, name)
    End Sub






    ''' <summary>
    ''' Builds one row per UserStates member, with its numeric value as ID and its name as Status.
    ''' An "Alle" row with ID -1 goes first, and the aktiv entry is preselected.
    ''' </summary>
    Private Sub LoadUserStatus()

        Dim dt As New DataTable("Stati")
        dt.Columns.Add("ID", GetType(Integer))
        dt.Columns.Add("Status", GetType(String))


        For Each Stat As Integer In [Enum].GetValues(GetType(UserStates))
            dt.Rows.Add(Stat, [Enum].GetName(GetType(UserStates), Stat))
        Next

        Dim dr As DataRow
        dr = dt.NewRow()
        dr("ID") = -1
        dr("Status") = "Alle"
        dt.Rows.InsertAt(dr, 0)
        dt.AcceptChanges()

        'Der Rest übernimmt der Collection Viewer
        cmbUserStatus.ItemsSource = dt.DefaultView

        cmbUserStatus.SelectedValue = CInt(UserStates.aktiv)
    End Sub

    Private Sub cmbUserStatus_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Skips the call when nothing is selected. Choosing "Alle" passes -1.
        If Not cmbUserStatus.SelectedValue Is Nothing Then
            DataGrid.UserStatusChanged(CInt(cmbUserStatus.SelectedValue))
        End If
    End Sub


End Class
