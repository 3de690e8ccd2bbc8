' A WPF user control that shows one database table in a grid and lets the user filter, edit, add,
' delete and save its rows, and store the column layout. The constructor loads the area list into
' cmbBereich and calls FillDG, which loads m_Table through Database, builds a RowFilter from
' group, id list, status and search text, and binds the resulting m_View to dgDataGrid. Typing in
' the search box or toggling the column menu restarts a 500 ms one-shot timer, whose Elapsed
' handler queues ScrollToTop and FillDG on the UI dispatcher. BereichChanged, GruppeChanged,
' UserStatusChanged and FilterGruppen pass their choice to FillDG, which stores it in m_IDs,
' m_Gruppe and m_UserStatus, so later refreshes keep it. AddColumn reads m_Table, so it needs a
' loaded table, and it registers each column as a search target; Save writes Modified and Added
' rows and then rebuilds the view.
Imports System.Threading
Imports System.ComponentModel
Imports System.Windows.Input
Imports ISH.BLL
Imports ISH.Wpf.Controls
Imports ISH.Wpf.Common
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Timers
Imports System.Windows.Data
Imports ISH.Wpf.Controls.ColumnSelectionChangedEventArgs

''' <summary>
''' Each instance shows one item type; m_Type decides what Database loads and whether FillDG reloads
''' the table and shows a filtered copy or shows m_Table directly.
''' </summary>
Public Class ucDataGrid

    ''' <summary>
    ''' The full loaded table. It is declared WithEvents so that its Initialized event can set
    ''' TableIsInitialized.
    ''' </summary>
    Dim WithEvents m_Table As DataTable
    Dim TableIsInitialized As Boolean = False
    ''' <summary>
    ''' What the grid shows. For the types FillDG copies, this is a view over a detached, filtered
    ''' copy of m_Table, so edits land in that copy; for other types it is a view over m_Table
    ''' itself.
    ''' </summary>
    Dim m_View As DataView
    ''' <summary>
    ''' One checkable menu item per column that AddColumn creates. Its Tag holds the column's
    ''' binding path, and only checked items contribute to the search filter.
    ''' </summary>
    Dim m_Filter As New List(Of MenuItem)
    Dim m_Type As String = ""
    ''' <summary>
    ''' Debounce timer for the search. The parameterized constructor sets AutoReset to False so that
    ''' each restart fires once. Elapsed runs off the UI thread, so its handler goes through the
    ''' Dispatcher.
    ''' </summary>
    Dim WithEvents m_FilterTimer As New Timers.Timer(500)
    ''' <summary>
    ''' Lookup tables for combo-box columns, keyed by binding path. AddColumn fills them, Save
    ''' reloads them, and CellEditEnding appends typed values to them.
    ''' </summary>
    Dim m_cmbDataTables As New Dictionary(Of String, DataTable)
    ''' <summary>
    ''' Area names read from the database, sorted, with sub-area names folded into their parent name
    ''' by LoadBereiche.
    ''' </summary>
    Dim m_Bereiche As New List(Of String)
    ''' <summary>
    ''' The last id restriction as a comma list. "Alle" or an empty string means no restriction.
    ''' </summary>
    Dim m_IDs As String = ""
    Dim m_ID As String = ""
    ''' <summary>
    ''' The last group filter. "Alle", "IX", "DOX", "DOXK", "DOXH" and "" are handled specially; any
    ''' other value is matched against the Typ column.
    ''' </summary>
    Dim m_Gruppe As String = ""
    ''' <summary>
    ''' -1 means no status filter. FillDG treats an argument of -2 as "keep this value".
    ''' </summary>
    Dim m_UserStatus As Integer = -1
    ''' <summary>
    ''' Becomes the string "0", which GruppeChanged treats as "filter by the selected area".
    ''' </summary>
    Dim m_LastGroupId As String = 0
    Dim m_AppSpaceUID As String = String.Empty

#Region "SaveChangesEvent"
    ''' <summary>
    ''' When True, FillDG raises RequestSaveChanges before reloading if the shown table has pending
    ''' changes.
    ''' </summary>
    Public Property DoRequestSaveChanges As Boolean = False
    Public Event RequestSaveChanges As EventHandler
#End Region

    ''' <summary>
    ''' The filter expression FillDG composed last. It is cleared at the start of every FillDG call.
    ''' </summary>
    Dim m_FilterStr As String

    ''' <summary>
    ''' GetChanges returns Nothing when no row is Modified, so callers must check for Nothing as
    ''' well as for a missing view. Each read builds a new copy of the changed rows.
    ''' </summary>
    Public ReadOnly Property ModRows As DataTable
        Get
            Return If(m_View Is Nothing, Nothing, m_View.Table.GetChanges(DataRowState.Modified))
        End Get
    End Property

    Public ReadOnly Property NewRows As DataTable
        Get
            Return If(m_View Is Nothing, Nothing, m_View.Table.GetChanges(DataRowState.Added))
        End Get
    End Property

    Public ReadOnly Property Type As String
        Get
            Return m_Type
        End Get
    End Property

    Public ReadOnly Property View As DataView
        Get
            Return m_View
        End Get
    End Property

    ''' <summary>
    ''' Assigning a table runs FillDG. For the types FillDG reloads, that load replaces the assigned
    ''' table with the one from the database.
    ''' </summary>
    Public Property Table As DataTable
        Get
            Return m_Table
        End Get
        Set(value As DataTable)
            m_Table = value
            FillDG()
        End Set
    End Property

    Public Sub New()
        Me.InitializeComponent()
    End Sub

    ''' <summary>
    ''' Columns are not generated automatically and come only from AddColumn. LoadBereiche runs
    ''' before FillDG while TableIsInitialized is still False, so the area it selects does not yet
    ''' filter anything.
    ''' </summary>
    Public Sub New(Type As String, Optional ByVal Id As String = "", Optional appSpaceUID As String = "")
        Me.InitializeComponent()
        m_AppSpaceUID = appSpaceUID
        dgDataGrid.SelectionUnit = ISH.Wpf.Controls.DataGridSelectionUnit.FullRow
        dgDataGrid.AutoGenerateColumns = False
        m_Type = Type
        m_ID = Id
        m_FilterTimer.AutoReset = False
        dgDataGrid.RowDetailsVisibilityMode = ISH.Wpf.Controls.DataGridRowDetailsVisibilityMode.Collapsed
        dgDataGrid.RowHeaderWidth = 0
        Me.LoadBereiche()
        ' appSpaceUID goes in as DoxBereichID, the area argument of the database load.
        FillDG(, "",, appSpaceUID)
    End Sub

    ''' <summary>
    ''' Rebuilds cmbBereich as "Alle" followed by the distinct area names, and restores the earlier
    ''' selection if it still exists; otherwise "Alle" is selected.
    ''' </summary>
    Public Sub LoadBereiche()
        Dim tmpItem As String = ""


        ' Remember the current text so that it can be reselected after the list is rebuilt.
        If Me.cmbBereich.SelectedIndex <> -1 Then
            tmpItem = cmbBereich.Text
        End If

        m_Bereiche.Clear()
        cmbBereich.Items.Clear()

        Dim tmpView As DataView = Database.GetBereiche.DefaultView

        For i = 0 To tmpView.Count - 1
            m_Bereiche.Add(tmpView(i)(0))
        Next

        m_Bereiche.Sort()

        ' After sorting, a name "X_Y" directly after "X" becomes "X". The replacement is made in
        ' place, so chains fold too: A, A_1, A_2, B becomes A, A, A, B, and Distinct later leaves
        ' A and B. An "A_1" without a preceding "A" stays as it is.
        For i = 0 To m_Bereiche.Count - 1
            If m_Bereiche(i).Contains("_") AndAlso i > 0 Then
                If m_Bereiche(i - 1) = m_Bereiche(i).Substring(0, m_Bereiche(i).IndexOf("_")) Then
                    m_Bereiche(i) = m_Bereiche(i).Substring(0, m_Bereiche(i).IndexOf("_"))
                End If
            End If
        Next

        cmbBereich.Items.Add("Alle")

        For Each R In m_Bereiche.Distinct
            cmbBereich.Items.Add(R)
        Next

        If tmpItem <> "" AndAlso cmbBereich.Items.Contains(tmpItem) Then
            cmbBereich.SelectedValue = tmpItem
        Else
            cmbBereich.SelectedValue = "Alle"
        End If

    End Sub

    ''' <summary>
    ''' Stopping before starting resets the countdown, so quick keystrokes lead to a single FillDG
    ''' 500 ms after the last one.
    ''' </summary>
    Private Sub RestartFilterTimer()

        m_FilterTimer.Stop()
        m_FilterTimer.Start()

    End Sub

    ''' <summary>
    ''' Column choices only affect the search part of the filter, so refiltering is pointless while
    ''' the search box is empty.
    ''' </summary>
    Private Sub mnuFilter_Click(sender As Object, e As RoutedEventArgs) Handles mnuFilter.Click
        If txtFilter.Text <> "" Then
            RestartFilterTimer()
        End If
    End Sub

    ''' <summary>
    ''' Makes every column a search target, then refilters after the debounce delay.
    ''' </summary>
    Private Sub filterAlle_Click(sender As Object, e As RoutedEventArgs) Handles filterAlle.Click
        For Each MI In m_Filter
            MI.IsChecked = True
        Next

        RestartFilterTimer()
    End Sub

    Private Sub filterKeine_Click(sender As Object, e As RoutedEventArgs) Handles filterKeine.Click
        For Each MI In m_Filter
            MI.IsChecked = False
        Next

        RestartFilterTimer()
    End Sub

    ''' <summary>
    ''' Swaps which columns are searched and which are not.
    ''' </summary>
    Private Sub filterUmkehr_Click(sender As Object, e As RoutedEventArgs) Handles filterUmkehr.Click
        For Each MI In m_Filter
            MI.IsChecked = Not MI.IsChecked
        Next

        RestartFilterTimer()
    End Sub

    Private Sub txtFilter_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtFilter.TextChanged
        RestartFilterTimer()
    End Sub


    ''' <summary>
    ''' Ids replaces m_IDs when given, a non-empty Group replaces m_Gruppe, and userStatus replaces
    ''' m_UserStatus unless it is -2. Arguments left out keep the stored choice, which is how the
    ''' timer's bare FillDG() call keeps the current group, ids and status.
    ''' </summary>
    Private Sub FillDG(Optional ByVal Ids As List(Of String) = Nothing, Optional ByVal Group As String = "", Optional ByVal userStatus As Integer = -2, Optional ByVal DoxBereichID As String = "")



        m_FilterStr = ""
        ' For these types, and whenever no table exists yet, every call reloads from the database,
        ' so each filter change reads fresh data.
        If {"User", "Gruppen", "Rechte", "DOXGruppen", "Anwendungsbereiche", "Commands"}.Contains(m_Type) OrElse m_Table Is Nothing Then

            ' The flag is cleared while the event runs so that a handler that itself triggers
            ' FillDG does not raise the event again; it is restored afterwards. If m_View or
            ' GetChanges is Nothing, the comparison is Nothing and counts as False.
            If Me.DoRequestSaveChanges Then
                If Not m_Table Is Nothing AndAlso m_View?.Table.GetChanges()?.Rows.Count > 0 Then
                    DoRequestSaveChanges = False
                    RaiseEvent RequestSaveChanges(Me, EventArgs.Empty)
                    DoRequestSaveChanges = True
                End If
            End If

            ' This replaces m_Table, so unsaved edits in the previous view are lost unless a
            ' RequestSaveChanges handler saved them.
            m_Table = Database.GetItemsSource(m_Type, m_ID, DoxBereichID)
            ' From now on an area choice in cmbBereich filters this table (cmbBereich_SelectionChanged).
            TableIsInitialized = True

            ' For users, derived columns are added: login counts, a match against personnel data,
            ' SG admin membership and a rights analysis.
            If Me.m_Type = "User" Then

                Try

                    ' Columns added by name only have type String.
                    m_Table.Columns.Add("LoginsLast7Days")
                    m_Table.Columns.Add("LoginsLast30Days")
                    m_Table.Columns.Add("LoginsLast365Days")

                    Dim tmpLogTable As DataTable = Database.Get_Q_FM_LOG()
                    ' Log counts indexed by uid. Dictionary.Add throws on a repeated uid; the
                    ' Catch below then logs the error and leaves the remaining login cells empty.
                    Dim tmpUserList As New Dictionary(Of Integer, Tuple(Of Integer, Integer, Integer))

                    For Each ROW As DataRow In tmpLogTable.Rows

                        Dim newTuple As New Tuple(Of Integer, Integer, Integer)(ROW("cnt7"), ROW("cnt30"), ROW("cnt365"))

                        tmpUserList.Add(ROW("uid"), newTuple)

                    Next

                    ' Users without a log row keep DBNull in the three login columns.
                    For Each ROW As DataRow In m_Table.Rows
                        Dim uid As Integer = ROW("Id")

                        If tmpUserList.ContainsKey(uid) Then
                            Dim tmpData As Tuple(Of Integer, Integer, Integer) = tmpUserList(uid)

                            ROW("LoginsLast7Days") = tmpData.Item1
                            ROW("LoginsLast30Days") = tmpData.Item2
                            ROW("LoginsLast365Days") = tmpData.Item3
                        End If
                    Next

                Catch ex As Exception
                    ISH.LogHandler.LogError(GetType(ucDataGrid), "Fehler beim laden der User-Logs: ", ex)
                End Try

#Region "Personal DB vergleich"

                Try

                    ' True when the user's name and status agree with the personnel row that has
                    ' the same PNR. PNR is compared case-insensitively, because both sides are
                    ' lowercased.
                    m_Table.Columns.Add("EqualWithPersonen", GetType(Boolean))

                    Dim tmpTable As DataTable = Database.GetT_FMS_PERSON()
                    For Each row As DataRow In tmpTable.Rows
                        ' The PNR values are lowercased in the personnel table itself so that the
                        ' index keys match the lowercased lookup below.
                        row("PNR") = row("PNR").ToString.ToLower
                    Next

                    Dim tmpIndex As Dictionary(Of String, DataRow) = BuildIndex(tmpTable, "PNR")

                    For Each R As DataRow In m_Table.Rows
                        Dim tmpDataRow As DataRow = Nothing
                        Dim tmpFoundDataRow As DataRow = Nothing

                        If Not R("PNR") Is Nothing AndAlso Not R("PNR") Is DBNull.Value Then
                            If tmpIndex.TryGetValue(R("PNR").ToString.ToLower, tmpFoundDataRow) Then
                                tmpDataRow = tmpFoundDataRow
                            End If
                        End If


                        If Not tmpDataRow Is Nothing Then
                            Dim isEqual As Boolean = True
                            ' Date.MinValue stands for "no date", and each check below excludes
                            ' it.
                            Dim tmpPensDt As Date = Date.MinValue
                            Dim tmpAbwDt As Date = Date.MinValue
                            Dim tmpAusDt As Date = Date.MinValue

                            If Not tmpDataRow("PENSDT") Is Nothing AndAlso Not tmpDataRow("PENSDT") Is DBNull.Value Then
                                tmpPensDt = CDate(tmpDataRow("PENSDT"))
                            End If
                            If Not tmpDataRow("ABWBIS") Is Nothing AndAlso Not tmpDataRow("ABWBIS") Is DBNull.Value Then
                                tmpAbwDt = CDate(tmpDataRow("ABWBIS"))
                            End If
                            If Not tmpDataRow("AUSDAT") Is Nothing AndAlso Not tmpDataRow("AUSDAT") Is DBNull.Value Then
                                tmpAusDt = CDate(tmpDataRow("AUSDAT"))
                            End If

                            ' An absence counts as ongoing only when its end date lies in the
                            ' future.
                            Dim isInAbwBis = False
                            If tmpAbwDt <> Date.MinValue Then
                                If tmpAbwDt > Now Then
                                    isInAbwBis = True
                                End If
                            End If

                            ' The name must match the personnel IDENT after trimming, whatever the
                            ' status.
                            If R("Name") <> tmpDataRow("IDENT").ToString.Trim Then
                                isEqual = False
                            End If

                            ' An active user matches only if no pension date and no exit date lie
                            ' in the past and no absence is ongoing.
                            If R("Status") = UserStates.Aktiv Then

                                If tmpPensDt < Now AndAlso tmpPensDt <> Date.MinValue Then
                                    isEqual = False
                                ElseIf tmpAusDt < Now AndAlso tmpAusDt <> Date.MinValue Then
                                    isEqual = False
                                ElseIf isInAbwBis Then
                                    isEqual = False
                                End If

                            ElseIf R("Status") = UserStates.Inaktiv Then

                                ' An inactive user matches only if at least one reason applies: a
                                ' past pension date, a past exit date or an ongoing absence.
                                ' Example: inactive, AUSDAT yesterday, no other dates, so the
                                ' second test fails and isEqual stays True. Any other status is
                                ' decided by the name alone.
                                If tmpPensDt >= Now OrElse tmpPensDt = Date.MinValue Then
                                    If tmpAusDt >= Now OrElse tmpAusDt = Date.MinValue Then
                                        If Not isInAbwBis Then
                                            isEqual = False
                                        End If
                                    End If
                                End If
                            End If

                            If isEqual Then
                                R("EqualwithPersonen") = True
                            ElseIf Not isEqual Then
                                R("EqualwithPersonen") = False
                            End If
                        Else
                            ' Users without a PNR, or with a PNR missing from the personnel data,
                            ' never match.
                            R("EqualwithPersonen") = False
                        End If
                    Next

                Catch ex As Exception
                    ISH.LogHandler.LogError(GetType(ucDataGrid), "Fehler beim laden der Personaldaten: ", ex)
                End Try

#End Region


#Region "SG Admin Data"

                ' Stored as the strings "1" and "0", because the column is typed String.
                m_Table.Columns.Add("IsSGAdmin")

                Dim tmpSGAdmins As DataTable = Database.GetSGAdminUsers()


                For Each R As DataRow In m_Table.Rows
                    ' One Select expression is run per user against the admin table.
                    Dim tmpLen = tmpSGAdmins.Select("uid =" & R("Id").ToString).Count

                    If tmpLen > 0 Then
                        R("IsSGAdmin") = 1
                    Else
                        R("IsSGAdmin") = 0
                    End If

                Next

#End Region

#Region "Rights Analyse"

                m_Table.Columns.Add("HasTicketrecht")
                m_Table.Columns.Add("HasAuftragsrecht")

                Dim tmpRightsTable As DataTable = Database.GetRightsForUsers
                ' Maps each user id to all of that user's right names.
                Dim RightDict As New Dictionary(Of Integer, List(Of String))

                If tmpRightsTable IsNot Nothing Then
                    For Each R As DataRow In tmpRightsTable.Rows
                        Dim userId As Integer = R("Id")
                        Dim rightProv As String = R("ProvidedName")
                        If RightDict.ContainsKey(userId) Then
                            RightDict(userId).Add(rightProv)
                        Else
                            RightDict.Add(userId, New List(Of String) From {rightProv})
                        End If
                    Next
                End If


                For Each R As DataRow In m_Table.Rows
                    Dim tmpUserId = R("Id")
                    Dim hatSpecTicketRecht As Boolean = False
                    Dim hatSpezTicketAuftrag As Boolean = False

                    Dim ticketCount As Integer = 0
                    Dim auftagCount As Integer = 0

                    ' If the user has any right containing "ticket", only ticket rights are
                    ' counted; otherwise only rights containing "auftrag" are counted. The count
                    ' is subtracted from RightsGes. Example: rights TicketA, ticketB and Other
                    ' with RightsGes 10 give HasTicketrecht "2", HasAuftragsrecht "0" and
                    ' RightsGes "8".
                    If RightDict.ContainsKey(tmpUserId) Then

                        If RightDict(tmpUserId).Any(Function(u) u.ToLower.Contains("ticket")) Then

                            hatSpecTicketRecht = True

                            For Each right As String In RightDict(tmpUserId)
                                If right.ToLower.Contains("ticket") Then
                                    ticketCount += 1
                                End If
                            Next

                        Else
                            hatSpezTicketAuftrag = True

                            For Each right As String In RightDict(tmpUserId)
                                If right.ToLower.Contains("auftrag") Then
                                    auftagCount += 1
                                End If
                            Next

                        End If

                    End If

                    ' Without a RightsGes column, both new columns stay DBNull. Users without any
                    ' rights entry get "0" and "0" and an unchanged RightsGes.
                    If R.Table.Columns.Contains("RightsGes") Then
                        R("HasTicketrecht") = ticketCount.ToString
                        If hatSpecTicketRecht Then

                            R("RightsGes") = (CInt(R("RightsGes")) - ticketCount).ToString
                        End If
                        R("HasAuftragsrecht") = auftagCount.ToString
                        If hatSpezTicketAuftrag Then

                            R("RightsGes") = (CInt(R("RightsGes")) - auftagCount).ToString
                        End If
                    End If

                Next

#End Region

                ' The derived columns are no user changes: the loaded grid starts without pending changes.
                m_Table.AcceptChanges()

            End If

        End If


        ' Conditions are built as "x AND " and search terms as "y OR ", and the trailing connector
        ' is cut off afterwards. Example: group Admin, ids 3,5, status 1 and search "ab" on Name
        ' give "Typ = 'Admin' AND ID in (3,5) AND Status = 1 AND (CONVERT([Name],System.String)
        ' LIKE '*ab*')".
        Dim tmpFilter As String = txtFilter.Text
        Dim tmpStatusFilter As String = ""
        Dim tmpSearchFilter As String = ""

        If Not Group = "" Then
            m_Gruppe = Group
        End If

        If userStatus <> -2 Then
            m_UserStatus = userStatus
        End If

        ' "Alle" and "" add no group condition. IX and DOX filter TypeName, DOXK and DOXH filter
        ' GROUPTYPE, and any other value filters Typ. Each of these special conditions applies
        ' only when its column exists.
        If m_Gruppe <> "Alle" AndAlso m_Gruppe <> "IX" AndAlso m_Gruppe <> "DOX" AndAlso
            m_Gruppe <> "DOXK" AndAlso m_Gruppe <> "DOXH" AndAlso m_Gruppe <> "" Then

            tmpStatusFilter = "Typ = '" & m_Gruppe & "' AND "

        ElseIf m_Gruppe = "IX" Or m_Gruppe = "DOX" Then
            If m_Table.Columns.Contains("TypeName") Then

                tmpStatusFilter = "TypeName = '" & m_Gruppe & "' AND "

            End If

        ElseIf m_Gruppe = "DOXK" Or m_Gruppe = "DOXH" Then
            If m_Table.Columns.Contains("GROUPTYPE") Then
                ' DOXK maps to GROUPTYPE '1' and DOXH to '2'.
                tmpStatusFilter = "GROUPTYPE = '" & If(m_Gruppe = "DOXK", 1, 2) & "' AND "
            End If
        End If

        ' An empty list would make m_IDs empty and so remove the restriction. BereichChanged and
        ' GruppeChanged therefore pass "0" for "no items", which gives "ID in (0)" instead.
        If Not Ids Is Nothing Then
            m_IDs = ""
            For Each ID In Ids
                m_IDs &= ID & ","
            Next
            m_IDs = m_IDs.TrimEnd(","c)
        End If

        If Not m_IDs = "Alle" AndAlso Not m_IDs = String.Empty Then
            tmpStatusFilter &= "ID in (" & m_IDs & ") AND "
        End If

        ' -1 means no status filter. Tables without a Status column ignore the stored status.
        If Me.m_Table.Columns.Contains("Status") And m_UserStatus <> -1 Then
            tmpStatusFilter &= "Status = " & m_UserStatus & " AND "
        End If

        If tmpFilter <> "" Then
            For Each M In m_Filter
                If M.IsChecked AndAlso Me.m_Table.Columns.Contains(M.Tag) Then
                    Dim C As DataColumn = Me.m_Table.Columns(M.Tag)
                    If C IsNot Nothing Then
                        ' CONVERT to String lets LIKE search numeric and date columns as well.
                        ' EscapeFilterValue makes the typed text match literally.
                        tmpSearchFilter &= "CONVERT([" & C.ColumnName & "],System.String) LIKE '*" & EscapeFilterValue(tmpFilter) & "*' OR "
                    End If
                End If
            Next
        End If


        If tmpStatusFilter <> "" Or tmpSearchFilter <> "" Then

            ' The OR terms are wrapped in parentheses so that they bind as one alternative after
            ' the AND conditions.
            If tmpSearchFilter.EndsWith("OR ") Then
                tmpSearchFilter = "(" & tmpSearchFilter.Substring(0, tmpSearchFilter.Length - 3) & ")"
            End If

            tmpStatusFilter &= tmpSearchFilter

            If tmpStatusFilter.EndsWith("AND ") Then
                tmpStatusFilter = tmpStatusFilter.Substring(0, tmpStatusFilter.Length - 4)
            End If

            Try
                m_FilterStr = tmpStatusFilter
                'Filter anwenden
                If {"User", "Gruppen", "Rechte", "DOXGruppen", "Anwendungsbereiche", "Commands"}.Contains(m_Type) Then
                    ' ToTable detaches the filtered rows into a new table. AcceptChanges marks
                    ' them unchanged so that only later edits show up in ModRows and NewRows.
                    Dim tablemy = New DataView(m_Table, tmpStatusFilter, "", DataViewRowState.CurrentRows).ToTable
                    tablemy.AcceptChanges()
                    m_View = tablemy.DefaultView
                    ' The copy already holds only matching rows, but a non-empty RowFilter lets
                    ' Save warn about filtering and lets mnuNew widen the filter.
                    m_View.RowFilter = tmpStatusFilter
                Else
                    m_View = New DataView(m_Table, tmpStatusFilter, "", DataViewRowState.CurrentRows)
                    m_View.RowFilter = tmpStatusFilter
                End If

            Catch ex As Exception
                ' An invalid expression only shows a message. m_View keeps its previous value,
                ' while m_FilterStr already holds the failed expression.
                MsgBox("Beim Filtern ist ein Fehler aufgetreten!", MsgBoxStyle.Critical, "Filter...")
            End Try
        Else
            m_View = m_Table.DefaultView
            If Me.m_Table.Columns.Contains("TypeName") Then
                If m_Gruppe = "IX" Then
                    tmpStatusFilter = "TypeName = 'IX'"
                    m_View.RowFilter = tmpStatusFilter 'Filter anwenden
                ElseIf m_Gruppe = "DOX" Then
                    tmpStatusFilter = "TypeName = 'DOX'"
                    m_View.RowFilter = tmpStatusFilter 'Filter anwenden
                End If
            End If
        End If

        ' Replacing ItemsSource gives the grid a new item view, so the user's sort is copied first
        ' and added back at the end.
        Dim slist As List(Of ComponentModel.SortDescription) = dgDataGrid.Items.SortDescriptions.ToList()
        dgDataGrid.ItemsSource = m_View
        RefreshLblAnzahl()
        dgDataGrid.SelectedIndex = 0
        'Suchtimer stoppen
        m_FilterTimer.Stop()

        For Each sd As ComponentModel.SortDescription In slist
            dgDataGrid.Items.SortDescriptions.Add(sd)
        Next
    End Sub

    ''' <summary>
    ''' Single quotes are doubled, and the LIKE wildcards and brackets are wrapped in brackets so
    ''' they match literally. Example: a*b'c becomes a[*]b''c.
    ''' </summary>
    Private Shared Function EscapeFilterValue(ByVal value As String) As String
        Dim sb As New System.Text.StringBuilder(value.Length)
        For Each ch As Char In value
            Select Case ch
                Case "'"c
                    sb.Append("''")
                Case "*"c, "%"c, "["c, "]"c
                    sb.Append("["c).Append(ch).Append("]"c)
                Case Else
                    sb.Append(ch)
            End Select
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Both actions are queued on the UI thread in order, so ScrollToTop runs before the refill.
    ''' </summary>
    Private Sub TimerElapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles m_FilterTimer.Elapsed
        Me.Dispatcher.BeginInvoke(New Action(AddressOf ScrollToTop))

        Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                 FillDG()
                                             End Sub))
    End Sub

    ''' <summary>
    ''' "Alle" becomes the id list "Alle", which removes the id restriction. Otherwise the ids of
    ''' the area's items are used, or "0" when there are none. m_AppSpaceUID goes along as the area
    ''' argument of the load.
    ''' </summary>
    Public Sub BereichChanged(Bereich As String)

        Dim Ids As New List(Of String)

        If Bereich = "Alle" Then
            Ids.Add("Alle")
        Else
            Dim View As DataView = Database.GetItemsForBerChanged(Bereich, m_Type).DefaultView

            For i = 0 To View.Count - 1
                Ids.Add(View(i)("Id"))
            Next
            If Ids.Count = 0 Then
                Ids.Add("0")
            End If
        End If

        FillDG(Ids, , , m_AppSpaceUID)
    End Sub

    ''' <summary>
    ''' "0" hands over to area filtering with cmbBereich's current selection. Any other group
    ''' restricts the grid to the group's member ids, and unlike BereichChanged no area argument is
    ''' passed.
    ''' </summary>
    Public Sub GruppeChanged(ByVal GroupId As String)

        m_LastGroupId = GroupId

        Dim Ids As New List(Of String)
        Dim dt As DataTable

        If GroupId = "0" Then
            BereichChanged(CType(cmbBereich.SelectedItem, String))
            Exit Sub
        Else
            dt = Database.GetIdsForGroupChanged(GroupId)
        End If

        For Each R As DataRow In dt.Rows
            Ids.Add(R("Id"))
        Next

        If Ids.Count = 0 Then
            Ids.Add("0")
        End If

        FillDG(Ids)
    End Sub

    ''' <summary>
    ''' -1 clears the status filter; any other value except -2 filters on Status.
    ''' </summary>
    Public Sub UserStatusChanged(status As Integer)
        FillDG(, , status)
    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
    End Sub

    Private Sub btnReject_Click(sender As Object, e As RoutedEventArgs) Handles btnReject.Click
        Reject()
    End Sub

    Public Sub Reject()
        ' The edits sit in the view's table, which is a filtered copy of m_Table for the types
        ' FillDG copies.
        m_View.Table.RejectChanges()
        m_View.Table.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Writes each Modified row and then each Added row one at a time; the rows are GetChanges
    ''' copies of the view's rows. If anything was written while a filter is active, the user is
    ''' told that saved rows may no longer be visible.
    ''' </summary>
    Public Sub Save()
        Dim tmpMsg As Boolean = False


        If Not ModRows Is Nothing Then
            tmpMsg = True

            For Each R As DataRow In ModRows.Rows

                Database.UpdateRow(R)

            Next

        End If

        If Not NewRows Is Nothing Then
            tmpMsg = True

            For Each R As DataRow In NewRows.Rows

                Database.InsertRow(R)

            Next

        End If

        If tmpMsg Then
            If m_View.RowFilter <> "" Then
                'Wennn der Filter gesetzt ist
                MsgBox("Nach dem Speichern werden neue oder bearbeitete " & m_Type & " eventuell nicht mehr sichtbar sein," & vbCr &
                        "da sie der Filterung nicht mehr entsprechen.", MsgBoxStyle.Information Or MsgBoxStyle.OkOnly, "Speichern...")
            End If
        End If

        ' Reloads with an empty id and area, unlike FillDG, which passes m_ID. For the copied
        ' types, the GruppeChanged call at the end loads again anyway.
        m_Table = Database.GetItemsSource(m_Type, "", "")

        For i As Integer = 0 To m_cmbDataTables.Count - 1

            ' Each lookup table is reloaded and handed to the matching combo column. Template
            ' columns are skipped because their templates keep the source they were built with.
            m_cmbDataTables(m_cmbDataTables.Keys(i)) = Database.GetDataTableForCmbColumn(m_cmbDataTables.Keys(i), m_Table.TableName)


            For Each c As ISH.Wpf.Controls.DataGridColumn In dgDataGrid.Columns
                If c.SortMemberPath = m_cmbDataTables.Keys(i) Then
                    If Not TypeOf c Is ISH.Wpf.Controls.DataGridTemplateColumn Then
                        CType(c, ISH.Wpf.Controls.DataGridComboBoxColumn).ItemsSource = m_cmbDataTables(m_cmbDataTables.Keys(i)).DefaultView
                    End If
                End If
            Next
        Next

        ' Both the reloaded table and the old view's table are marked clean before the view is
        ' rebuilt with the stored filters.
        m_Table.AcceptChanges()
        m_View.Table.AcceptChanges()

        GruppeChanged(m_LastGroupId)
    End Sub

    ''' <summary>
    ''' Creates a column of the given kind bound to the Binding path, with Format as StringFormat,
    ''' and adds it to the grid and to the search menu. An unknown type returns Nothing and adds
    ''' nothing. DisplayMemberPath and SelectedValuePath default to Binding.
    ''' </summary>
    Public Function AddColumn(Header As String, Binding As String, Optional Type As ColumnType = ColumnType.Text, Optional ReadOnl As Boolean = False, Optional Format As String = "", Optional DisplayMemberPath As String = "", Optional SelectedValuePath As String = "", Optional ToolTip As String = "") As ISH.Wpf.Controls.DataGridColumn

        If DisplayMemberPath = String.Empty Then
            DisplayMemberPath = Binding
        End If

        If SelectedValuePath = String.Empty Then
            SelectedValuePath = Binding
        End If

        Dim tmpColumn

        Select Case Type
            Case ColumnType.Text
                tmpColumn = New ISH.Wpf.Controls.DataGridTextColumn
            Case ColumnType.CheckBox
                tmpColumn = New ISH.Wpf.Controls.AutoCommitCheckBoxColumn
                CType(tmpColumn, ISH.Wpf.Controls.AutoCommitCheckBoxColumn).HorizontalAlignment = Windows.HorizontalAlignment.Center
                CType(tmpColumn, ISH.Wpf.Controls.AutoCommitCheckBoxColumn).VerticalAlignment = Windows.VerticalAlignment.Center
                tmpColumn.IsThreeState = False
            Case ColumnType.ComboBox
                tmpColumn = New ISH.Wpf.Controls.DataGridTemplateColumn
                CType(tmpColumn, ISH.Wpf.Controls.DataGridTemplateColumn).SortMemberPath = Binding
            Case ColumnType.PersonSelect
                tmpColumn = New ISH.Wpf.Controls.DataGridTemplateColumn
                tmpColumn.CellTemplate = TryFindResource("PersonSelectorCellTemplate")
                tmpColumn.CellEditingTemplate = TryFindResource("PersonSelectorCellEditingTemplate")
            Case Else
                tmpColumn = Nothing
        End Select


        If Not tmpColumn Is Nothing Then

            Dim bin As New Binding(Binding)
            bin.StringFormat = Format

            If Type = ColumnType.CheckBox OrElse Type = ColumnType.Text Then

                ' A check box on a column that is not Boolean goes through Value2BoolConverter.
                If Type = ColumnType.CheckBox AndAlso Not m_Table.Columns(Binding).DataType.FullName = GetType(Boolean).FullName Then
                    Dim customConverter As New Value2BoolConverter
                    bin.Converter = customConverter
                End If


                'spezielle Props
                If Type = ColumnType.CheckBox AndAlso Binding = "Checked" Then
                    Me.dgDataGrid.ContextMenu = New System.Windows.Controls.ContextMenu()
                    Me.dgDataGrid.ContextMenu.Items.Add(Me.FindResource("mnuAll"))
                    Me.dgDataGrid.ContextMenu.Items.Add(Me.FindResource("mnuNone"))
                    Me.dgDataGrid.ContextMenu.Items.Add(Me.FindResource("mnuInvert"))
                End If


                tmpColumn.Binding = bin
                tmpColumn.IsReadOnly = ReadOnl

            ElseIf Type <> ColumnType.PersonSelect Then

                Try
                    m_cmbDataTables.Add(Binding, Database.GetDataTableForCmbColumn(Binding, m_Table.TableName))


                    If Binding = "Status" Then
                        ' Status replaces the template column with a combo-box column that shows
                        ' the Status text and stores the ID.
                        tmpColumn = New ISH.Wpf.Controls.DataGridComboBoxColumn

                        Dim stbl = Database.GetStatusTableForCmbColumn
                        tmpColumn.itemssource = stbl.DefaultView
                        tmpColumn.SelectedValuePath = "ID"
                        tmpColumn.DisplayMemberPath = "Status"

                        tmpColumn.SelectedValueBinding = bin

                        Dim EdElCompStyle = New Style(GetType(ComboBox))
                        EdElCompStyle.Setters.Add(New Setter(ComboBox.IsEditableProperty, Not ReadOnl))
                        tmpColumn.EditingElementStyle = EdElCompStyle

                    Else
                        ' Lookup tables with an ID column, and MANDANT_ID, get a real combo-box
                        ' column that stores the selected value.
                        If m_cmbDataTables(Binding).Columns.Contains("ID") OrElse Binding.ToLower = "MANDANT_ID".ToLower Then
                            tmpColumn = New ISH.Wpf.Controls.DataGridComboBoxColumn

                            Dim tmpTable As DataTable = m_cmbDataTables(Binding)

                            tmpColumn.itemssource = tmpTable.DefaultView
                            tmpColumn.SelectedValuePath = SelectedValuePath
                            tmpColumn.DisplayMemberPath = DisplayMemberPath

                            tmpColumn.SelectedValueBinding = bin

                            Dim EdElCompStyle = New Style(GetType(ComboBox))
                            EdElCompStyle.Setters.Add(New Setter(ComboBox.IsEditableProperty, Not ReadOnl))
                            tmpColumn.EditingElementStyle = EdElCompStyle
                        Else
                            ' Other lookups show a TextBlock and edit through a ComboBox, both
                            ' bound by Text, so a typed value that is not in the list can still be
                            ' stored. The combo box is editable unless ReadOnl is set.
                            tmpColumn.CellTemplate = New DataTemplate
                            tmpColumn.CellEditingTemplate = New DataTemplate

                            Dim tmpcb As New FrameworkElementFactory(GetType(ComboBox))
                            Dim mytb As New FrameworkElementFactory(GetType(TextBlock))
                            tmpcb.SetValue(ComboBox.ItemsSourceProperty, m_cmbDataTables(Binding).DefaultView)
                            tmpcb.SetValue(ComboBox.SelectedValuePathProperty, SelectedValuePath)
                            tmpcb.SetValue(ComboBox.DisplayMemberPathProperty, DisplayMemberPath)
                            tmpcb.SetValue(ComboBox.IsEditableProperty, Not ReadOnl)
                            tmpcb.SetValue(ComboBox.TextProperty, bin)
                            tmpColumn.CellEditingTemplate.VisualTree = tmpcb
                            mytb.SetValue(TextBlock.TextProperty, bin)
                            tmpColumn.CellTemplate.VisualTree = mytb
                        End If
                    End If
                Catch ex As Exception
                    ISH.LogHandler.LogError(Me.GetType, "Something went wrong retrieving Data for Comboboxes in Columns: " & ex.ToString)
                End Try

            End If

            tmpColumn.Header = Header
            dgDataGrid.Columns.Add(tmpColumn)

            ' The column's search entry starts checked. StaysOpenOnClick keeps the menu open so
            ' that several columns can be toggled in one go.
            Dim mi As New MenuItem
            mi.IsCheckable = True
            mi.IsChecked = True
            mi.Header = Header
            mi.Tag = Binding
            mi.StaysOpenOnClick = True

            m_Filter.Add(mi)
            Me.mnuFilter.Items.Add(mi)
        End If

        If Not tmpColumn Is Nothing Then
            If ToolTip IsNot String.Empty Then
                ' The new header style is based on the column's current header style and only adds
                ' the tooltip.
                Dim HeaderStyle As New Style(GetType(ISH.Wpf.Controls.Primitives.DataGridColumnHeader), tmpColumn.HeaderStyle)
                HeaderStyle.Setters.Add(New Setter(ToolTipService.ToolTipProperty, ToolTip))
                tmpColumn.HeaderStyle = HeaderStyle
            End If
        End If

        Return tmpColumn

    End Function

    ''' <summary>
    ''' For these types, a committed edit marks the row gray with Tag "Edited". In every other case
    ''' (a cancelled edit, or any edit when the type is not in this list) a row still in Added state
    ''' is deleted.
    ''' </summary>
    Private Sub dgDataGrid_CellEditEnding(sender As Object, e As ISH.Wpf.Controls.DataGridCellEditEndingEventArgs) Handles dgDataGrid.CellEditEnding
        Dim tmpRow As DataRow = e.Row.Item.Row
        If Not e.EditAction = ISH.Wpf.Controls.DataGridEditAction.Cancel AndAlso {"User", "Gruppen", "Rechte", "DOXGruppen", "Anwendungsbereiche", "Commands", "ATVBereiche"}.Contains(m_Type) Then

            e.Row.Background = Brushes.LightGray
            e.Row.Tag = "Edited"

            ' Applies to combo-box editors on columns that have a lookup table, except EditID.
            If (e.EditingElement.GetType Is GetType(ComboBox) AndAlso m_cmbDataTables.ContainsKey(e.Column.SortMemberPath)) And e.Column.SortMemberPath <> "EditID" Then

                Dim tmpList As New List(Of String)

                For Each DR As DataRow In m_cmbDataTables(e.Column.SortMemberPath).Rows
                    tmpList.Add(Trim(DR(e.Column.SortMemberPath).ToString))
                Next

                Dim tmpVal As String = Trim(e.EditingElement.GetValue(System.Windows.Controls.Primitives.Selector.SelectedValueProperty))
                Dim tmpCMB As ComboBox = CType(e.EditingElement, ComboBox)

                ' A typed value missing from the lookup table is added to it as a new row, with
                ' the value in the first column, so the combo box can select it.
                If tmpList.Contains(tmpVal) = False Then

                    m_cmbDataTables(e.Column.SortMemberPath).Rows.Add(tmpVal)

                    tmpCMB.ItemsSource = m_cmbDataTables(e.Column.SortMemberPath).DefaultView
                End If

                ' An empty value selects the first lookup entry.
                If tmpVal = String.Empty Then
                    tmpCMB.SelectedIndex = 0
                Else
                    tmpCMB.SelectedValue = tmpVal
                End If

            End If

        ElseIf tmpRow.RowState = DataRowState.Added Then
            tmpRow.Delete()
        End If

    End Sub

    Private Sub cmdDetails_Click(sender As Object, e As RoutedEventArgs)

        Dim Row As ISH.Wpf.Controls.DataGridRow = ISH.Wpf.Controls.DataGridRow.GetRowContainingElement(CType(sender, FrameworkElement))

        Dim cmd As Label = CType(sender, Label)

        If Not Row Is Nothing Then

            ' Details open only for loaded DataRowView rows, not for rows added but not yet saved.
            ' The label text doubles as the open/closed state.
            If cmd.Content = "+" AndAlso Row.Item.GetType Is GetType(DataRowView) AndAlso Row.Item.row.rowstate <> DataRowState.Added Then
                Row.DetailsVisibility = Visibility.Visible
                cmd.Content = "-"
            ElseIf cmd.Content = "-" Then
                Row.DetailsVisibility = Visibility.Collapsed
                cmd.Content = "+"
            End If

        End If

    End Sub

    Private Sub cmdDetails_MouseUp(sender As Object, e As MouseButtonEventArgs)
        ' Only the left button toggles the details.
        If e.ChangedButton = MouseButton.Left Then
            Me.cmdDetails_Click(sender, e)
        End If
    End Sub

    Private Sub mnuDel_Click(sender As Object, e As RoutedEventArgs)


        'Frage beim Löschen
        Dim HasZuweisung As Boolean = False

        ' Stops at the first selected item that still has assignments. Groups whose TypeName is
        ' "dox" are checked and deleted as DOXGruppen.
        For Each item As DataRowView In dgDataGrid.SelectedItems

            Dim tmpres As Boolean = False

            If m_Type = "Gruppen" Then
                If dgDataGrid.Items(dgDataGrid.SelectedIndex).row.item("TypeName") = "dox" Then
                    tmpres = Database.HasZuweisung("DOXGruppen", item("id"))
                Else
                    tmpres = Database.HasZuweisung(m_Type, item("id"))
                End If
            Else
                tmpres = Database.HasZuweisung(m_Type, item("id"))
            End If

            If tmpres = True Then
                HasZuweisung = True
                Exit For
            End If
        Next

        ' AndAlso binds tighter than OrElse, so exactly one of the two prompts is shown, depending
        ' on whether assignments exist.
        If HasZuweisung AndAlso MsgBox("Die ausgewählten " & m_Type & " besitzen noch Zuweisungen!" & vbCr &
                                       "Sollen sie wirklich gelöscht werden?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Löschen...") = MsgBoxResult.Yes OrElse
            Not HasZuweisung AndAlso MsgBox("Sollen die Ausgewählten " & m_Type & " wirklich unwiderruflich gelöscht werden?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Löschen...") = MsgBoxResult.Yes Then

            ' Each pass deletes the row at SelectedIndex. Removing it from the table also drops it
            ' from the selection, which ends the loop. Rows with a DBNull id exist only locally
            ' and are only removed. Rows.Remove detaches rather than marks Deleted, so Save has
            ' nothing to write for them.
            While dgDataGrid.SelectedItems.Count > 0
                If dgDataGrid.Items(dgDataGrid.SelectedIndex).row.item("id") IsNot DBNull.Value Then
                    If m_Type = "Gruppen" Then

                        If dgDataGrid.Items(dgDataGrid.SelectedIndex).row.item("TypeName") = "dox" Then
                            Database.DeleteItem(dgDataGrid.Items(dgDataGrid.SelectedIndex).row.item("id"), "DOXGruppen")
                        Else
                            Database.DeleteItem(dgDataGrid.Items(dgDataGrid.SelectedIndex).row.item("id"), m_Type)
                        End If


                    Else
                        Database.DeleteItem(dgDataGrid.Items(dgDataGrid.SelectedIndex).row.item("id"), m_Type)
                    End If
                End If
                'Delete selected Row from Table
                CType(dgDataGrid.ItemsSource, DataView).Table.Rows.Remove(CType(dgDataGrid.Items(dgDataGrid.SelectedIndex), DataRowView).Row)
            End While

        End If

        RefreshLblAnzahl()

    End Sub


    Private Sub mnuNew_Click(sender As Object, e As RoutedEventArgs)
        ' Abfragen, ob Neu gedrückt wurde
        If sender.header = "Neu" Then
            m_View.Table.Rows.Add(m_View.Table.NewRow)  'Neue Row

            ' The new row's ID is still empty, so the filter is widened to keep the row visible.
            If m_View.RowFilter <> "" Then
                m_View.RowFilter &= " OR ID IS NULL"
            End If

            ' Sorting is cleared so that the new row stays last, where the selection below finds
            ' it. UpdateLayout makes the grid's item list current before that.
            dgDataGrid.Items.SortDescriptions.Clear()

            For Each item In dgDataGrid.Columns
                item.SortDirection = Nothing
            Next

            Me.UpdateLayout()
            dgDataGrid.SelectedIndex = dgDataGrid.Items.Count - 1   'Die neue Row auswählen

            ' Editing starts in the third column, so the grid needs at least three columns.
            dgDataGrid.CurrentCell = New ISH.Wpf.Controls.DataGridCellInfo(dgDataGrid.SelectedItem, dgDataGrid.Columns(2))   'Editierung aktivieren

            dgDataGrid.BeginEdit() 'Editierung starten

            RefreshLblAnzahl()
        End If

    End Sub

    Private Sub RefreshLblAnzahl()
        ' Counts the items the grid shows, that is, after filtering.
        lblAnzahl.Content = "Anzahl der " & If(m_Type = String.Empty, "Elemente", m_Type) & ": " & dgDataGrid.Items.Count
    End Sub

    Private Sub mnuCopyAll_Click(sender As Object, e As RoutedEventArgs)
        dgDataGrid.SelectAll()

        ' A Copy command without a target goes to the element with keyboard focus. The selection
        ' is cleared afterwards.
        ApplicationCommands.Copy.Execute(Nothing, Nothing)

        dgDataGrid.SelectedIndex = -1
    End Sub

    Private Sub dgDataGrid_CopyingRowClipboardContent(sender As Object, e As ISH.Wpf.Controls.DataGridRowClipboardEventArgs)


        ' A leading cell without content is dropped, so copied rows start with real data.
        If e.ClipboardRowContent(0).Content Is Nothing Then
            e.ClipboardRowContent.RemoveAt(0)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the view with the last group, then applies the stored column layout.
    ''' </summary>
    Public Sub Reload()
        GruppeChanged(m_LastGroupId)

        ApplyLayout()

    End Sub

    ''' <summary>
    ''' Selects the first row. When the table has a name, the row is scrolled into view together
    ''' with colDetails. Scroll errors are ignored.
    ''' </summary>
    Public Sub ScrollToTop()
        If dgDataGrid.Items.Count > 0 Then
            dgDataGrid.UpdateLayout()
            dgDataGrid.SelectedIndex = 0
            Try
                If Not m_Table.TableName = "" Then
                    dgDataGrid.ScrollIntoView(dgDataGrid.SelectedItem, colDetails)
                Else
                    dgDataGrid.ScrollIntoView(dgDataGrid.SelectedItem)
                End If
            Catch ex As Exception

            End Try

        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the view, then selects and shows the last row; with an empty grid the index is -1
    ''' and nothing is scrolled.
    ''' </summary>
    Public Sub ScrollToEnd()
        GruppeChanged(m_LastGroupId)
        dgDataGrid.UpdateLayout()
        dgDataGrid.SelectedIndex = dgDataGrid.Items.Count - 1
        If dgDataGrid.SelectedIndex > -1 Then
            dgDataGrid.ScrollIntoView(dgDataGrid.SelectedItem)
        End If
    End Sub

    ''' <summary>
    ''' Reloads first, then selects the first row whose ID equals Id, if any row does.
    ''' </summary>
    Public Sub ScrollToItem(Id As String)
        Reload()
        For Each x As DataRowView In dgDataGrid.Items
            If x("ID") = Id Then
                Me.UpdateLayout()
                dgDataGrid.SelectedItem = x
                dgDataGrid.ScrollIntoView(x)
                Exit For
            End If
        Next
    End Sub

    Private Sub mnuSelAll_Click(sender As Object, e As RoutedEventArgs)
        dgDataGrid.SelectAll()
    End Sub

    Private Sub cmbBereich_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Area changes are ignored until FillDG has loaded m_Table from the database (or m_Table
        ' has raised Initialized).
        If TableIsInitialized = True Then
            If e.AddedItems.Count > 0 Then
                BereichChanged(e.AddedItems(0))
            End If
        End If
    End Sub

    Public Function BereichContainsElement(Id As String) As Boolean
        ' "Alle" means no area restriction, so every id counts as contained.
        ' m_IDs is a comma list; whole ids are compared, so "1" does not match "10,11".
        If Not m_IDs = "Alle" AndAlso Not m_IDs.Split(","c).Contains(Id) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' An empty Guid is treated as no area. An empty Gruppe keeps the current group, because FillDG
    ''' ignores an empty Group.
    ''' </summary>
    Public Sub FilterGruppen(Gruppe As String, Optional ByVal DoxBereichID As String = "")

        If DoxBereichID = Guid.Empty.ToString() Then
            DoxBereichID = ""
        End If

        FillDG(, Gruppe, , DoxBereichID)
    End Sub

    ''' <summary>
    ''' A DataTable raises Initialized after EndInit.
    ''' </summary>
    Private Sub m_Table_Initialized(sender As Object, e As EventArgs) Handles m_Table.Initialized
        TableIsInitialized = True
    End Sub

    Private Sub mnuAll_Click(sender As Object, e As RoutedEventArgs)
        ' Changes only the rows that m_View shows; rows hidden by the filter keep their Checked
        ' value.
        For Each R As DataRowView In m_View
            R("Checked") = True
        Next
    End Sub

    Private Sub mnuNone_Click(sender As Object, e As RoutedEventArgs)
        For Each R As DataRowView In m_View
            R("Checked") = False
        Next
    End Sub

    Private Sub mnuInvert_Click(sender As Object, e As RoutedEventArgs)
        For Each R As DataRowView In m_View
            R("Checked") = Not R("Checked")
        Next
    End Sub

    ''' <summary>
    ''' Maps each key column value to its row. Assignment through the indexer does not throw on a
    ''' repeated key; the last row wins.
    ''' </summary>
    Private Function BuildIndex(ByVal table As DataTable, ByVal keyColumnName As String) As Dictionary(Of String, DataRow)

        Dim index As New Dictionary(Of String, DataRow)(table.Rows.Count)

        For Each Row As DataRow In table.Rows
            index(CType(Row(keyColumnName), String)) = Row
        Next

        Return index

    End Function

    Private Sub btnSaveLayout_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveLayout.Click
        SaveLayout()
    End Sub

    ''' <summary>
    ''' Runs only when a connection string is set. For each column with a header, it stores width
    ''' and display index, plus sort direction as an integer and the sort path when the column is
    ''' sorted, under "Adminstudio" and m_Type. A header of Nothing compares equal to String.Empty,
    ''' so such columns are skipped.
    ''' </summary>
    Private Sub SaveLayout()

        If Not Database.ConnStr Is Nothing Then

            With dgDataGrid
                Dim i As Integer = 0
                For Each C As ISH.Wpf.Controls.DataGridColumn In .Columns
                    If C.Header <> String.Empty Then
                        ISH.BLL.FMWPFLayer.SaveListenansicht(Database.m_DataSource, "Adminstudio", m_Type, i, CStr(C.Header), "Width", CStr(C.ActualWidth))
                        ISH.BLL.FMWPFLayer.SaveListenansicht(Database.m_DataSource, "Adminstudio", m_Type, i, CStr(C.Header), "Index", CStr(C.DisplayIndex))
                        If C.SortDirection.HasValue Then
                            ISH.BLL.FMWPFLayer.SaveListenansicht(Database.m_DataSource, "Adminstudio", m_Type, i, CStr(C.Header), "SortDir", CStr(CInt(C.SortDirection.Value)))
                            ISH.BLL.FMWPFLayer.SaveListenansicht(Database.m_DataSource, "Adminstudio", m_Type, i, CStr(C.Header), "SortMemberPath", C.SortMemberPath)
                        End If
                    End If
                Next
            End With

        End If
    End Sub

    ''' <summary>
    ''' Hands the grid to ApplyListenansicht under the same "Adminstudio" and m_Type keys that
    ''' SaveLayout uses.
    ''' </summary>
    Public Sub ApplyLayout()

        Dim tmpColumn As Integer = 0
        ISH.BLL.FMWPFLayer.ApplyListenansicht(Database.m_DataSource, "Adminstudio", m_Type, tmpColumn, dgDataGrid)

    End Sub

    ''' <summary>
    ''' Chooses the column kind in AddColumn; any value outside these four makes AddColumn return
    ''' Nothing.
    ''' </summary>
    Public Enum ColumnType
        Text = 1
        CheckBox = 2
        ComboBox = 3
        PersonSelect = 4
    End Enum

End Class
