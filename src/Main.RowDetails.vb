' Fills in the expandable row details of the user, group and rights grids and handles the buttons
' placed in them. Each details handler walks the DockPanels of the details Grid. It rebuilds the
' panel named "dPanel3" with action buttons, sets the label captions and loads the detail grids
' and project trees for the row's Id. Group rows are dispatched by TypeName and Typ, and DOX
' groups get a fresh ucDOXGroupRowDetails control instead. Every generated button routes its click
' through DetButtonClick, which records the clicked row and details Grid in m_Row and m_DetailElem
' before running the action chosen by the button's Tag.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports DOX.Module.Common
Imports ISH.BLL
Imports ISH.ObjectLibrary
Imports ISH.Wpf.Controls
Partial Public Class Main
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector

    ''' <summary>
    ''' Replaced by SelWindowCommons on every call; the window is created and centred there but not
    ''' shown.
    ''' </summary>
    Private m_SelWindow As ucSelectionWindow
    ''' <summary>
    ''' Row that holds the most recently clicked details button; set in DetButtonClick and left in
    ''' place after the action finishes.
    ''' </summary>
    Private m_Row As ISH.Wpf.Controls.DataGridRow
    ''' <summary>
    ''' Grid two levels above the clicked button, which is the details Grid holding dPanel3; it only
    ''' holds a value while DetButtonClick runs and is reset to Nothing afterwards.
    ''' </summary>
    Private m_DetailElem As System.Windows.Controls.Grid

#Region "..Details.."
    ''' <summary>
    ''' Details for a user row. Every direct child of the details Grid is cast to DockPanel, and
    ''' every panel child is cast to FrameworkElement, so the details template must contain only
    ''' such elements.
    ''' </summary>
    Private Sub UserDetailsLoad(sender As Object, e As ISH.Wpf.Controls.DataGridRowDetailsEventArgs)
        Dim g As System.Windows.Controls.Grid = e.DetailsElement
        For Each elem As System.Windows.Controls.DockPanel In g.Children
            Select Case elem.Name
                Case "dPanel3"
                    ' Clearing first stops a repeated load of the same details element from
                    ' stacking a second set of buttons.
                    elem.Children.Clear()
                    elem.Children.Add(AddButton("Gruppen hinzufügen", "ADDGr2Us"))
                    elem.Children.Add(AddButton("Gruppen entfernen", "DELGr2Us"))
                    elem.Children.Add(AddButton("DOX-Gruppen hinzufügen", "ADDDOXGr2Us"))
                    elem.Children.Add(AddButton("DOX-Gruppen entfernen", "DELDOXGr2Us"))
                    elem.Children.Add(AddButton("Projekte aktualisieren", "Refresh"))
                    ' The two command buttons still get DetButtonClick from AddButton; that
                    ' handler fills in CommandParameter before the command runs.
                    elem.Children.Add(AddButton("User benachrichtigen", "Mail", CommandSendMail))
                    elem.Children.Add(AddButton("Cloud Passwort festlegen", "CloudPassword", CommandSetCloudPassword))
                Case Else
                    For Each cChild As System.Windows.FrameworkElement In elem.Children
                        Select Case cChild.Name
                            Case "lblDet0"
                                DirectCast(cChild, System.Windows.Controls.Label).Content = "Zugewiesene Gruppen:"
                            Case "lblDet1"
                                DirectCast(cChild, System.Windows.Controls.Label).Content = "Zugewiesene Rechte:"
                            Case "dgDet0"
                                ' The Id is taken from the DataRowView's underlying DataRow and
                                ' converted to the String parameter of CreateDetailDataGrid.
                                CreateDetailDataGrid("Gr2Us", DirectCast(cChild, ISH.Wpf.Controls.DataGrid), e.Row.Item.Row.Item("Id"))
                            Case "dgDet1"
                                CreateDetailDataGrid("Ri2Us", DirectCast(cChild, ISH.Wpf.Controls.DataGrid), e.Row.Item.Row.Item("Id"))
                            Case "trvProjects"
                                CreateProjectTreeForUser(CStr(e.Row.Item.Item("Id")), DirectCast(cChild, ucProjects))
                                ' In user details the project tree is display-only, so its assign
                                ' button is hidden.
                                DirectCast(cChild, ucProjects).btnZuweisen.Visibility = Visibility.Collapsed
                        End Select
                    Next
            End Select
        Next
    End Sub


    ''' <summary>
    ''' Dispatches on the lower-cased TypeName. For "ix" rows the Typ code picks the layout, and OG
    ''' and CG share one. Any other Typ or TypeName leaves the details element unchanged.
    ''' </summary>
    Private Sub GroupDetailsLoad(sender As Object, e As ISH.Wpf.Controls.DataGridRowDetailsEventArgs)
        Dim row As ISH.Wpf.Controls.DataGridRow = e.Row
        Dim DetGrid As Grid = e.DetailsElement
        Select Case row.Item.Item("TypeName").ToString.ToLower
            Case "ix"
                Select Case row.Item.Item("Typ").ToString
                    Case "LG"
                        DetailsForLG(DetGrid, row)
                    Case "KG"
                        DetailsForKG(DetGrid, row)
                    Case "OG", "CG"
                        DetailsForCG(DetGrid, row)
                    Case "SG"
                        DetailsForSG(DetGrid, row)
                End Select
            Case "dox"
                ' The loop counts down so that RemoveAt does not shift indexes still to be
                ' visited. Unhooking the handler keeps a discarded control from still triggering
                ' reloads. After the loop exactly one new ucDOXGroupRowDetails remains attached.
                For i As Integer = DetGrid.Children.Count - 1 To 0 Step -1
                    Dim oldDetails = TryCast(DetGrid.Children(i), ucDOXGroupRowDetails)
                    If oldDetails IsNot Nothing Then
                        RemoveHandler oldDetails.GetLiegRightsFinished, AddressOf GetLiegRightsFinished
                        DetGrid.Children.RemoveAt(i)
                    End If
                Next
                Dim ucRowDetails = New ucDOXGroupRowDetails()
                AddHandler ucRowDetails.GetLiegRightsFinished, AddressOf GetLiegRightsFinished
                DetGrid.Children.Add(ucRowDetails)
        End Select

    End Sub

    ''' <summary>
    ''' Runs when a DOX details control reports completion and reloads the group data first, then
    ''' the user data.
    ''' </summary>
    Private Sub GetLiegRightsFinished()
        Me.m_Groups.Reload()
        Me.m_User.Reload()
    End Sub

    ''' <summary>
    ''' Same panel and label pattern as UserDetailsLoad, with two detail grids and no project tree.
    ''' </summary>
    Private Sub RightDetailsLoad(sender As Object, e As ISH.Wpf.Controls.DataGridRowDetailsEventArgs) 'Details für Rechte Laden
        Dim row As ISH.Wpf.Controls.DataGridRow = e.Row
        Dim g As System.Windows.Controls.Grid = e.DetailsElement
        For Each elem As System.Windows.Controls.DockPanel In g.Children
            Select Case elem.Name
                Case "dPanel3"
                    elem.Children.Clear()
                    elem.Children.Add(AddButton("Gruppen hinzufügen", "ADDGr2Ri"))
                    elem.Children.Add(AddButton("Gruppen entfernen", "DELGr2Ri"))
                Case Else
                    For Each cChild As System.Windows.FrameworkElement In elem.Children
                        Select Case cChild.Name
                            Case "lblDet0"
                                DirectCast(cChild, System.Windows.Controls.Label).Content = "Zugewiesene Gruppen:"

                            Case "lblDet1"
                                DirectCast(cChild, System.Windows.Controls.Label).Content = "Zugewiesene User:"

                            Case "dgDet0"
                                CreateDetailDataGrid("Gr2Ri", DirectCast(cChild, ISH.Wpf.Controls.DataGrid), e.Row.Item.Row.Item("Id"))

                            Case "dgDet1"
                                CreateDetailDataGrid("Us2Ri", DirectCast(cChild, ISH.Wpf.Controls.DataGrid), e.Row.Item.Row.Item("Id"))

                        End Select
                    Next
            End Select
        Next
    End Sub


#End Region

#Region "..Content.."
    ''' <summary>
    ''' Type is the relation key (for example "Gr2Us") passed with the row Id to
    ''' Database.GetDataTableForRowDetails. A result with zero rows collapses the grid, so an empty
    ''' relation takes no space, for example 0 rows gives Collapsed and 3 rows gives Visible. Row
    ''' headers are hidden by setting their width to 0.
    ''' </summary>
    Private Sub CreateDetailDataGrid(Type As String, ByRef dg As ISH.Wpf.Controls.DataGrid, Id As String)
        Dim dv As System.Data.DataView = Database.GetDataTableForRowDetails(Type, Id).DefaultView
        dg.ItemsSource = dv
        If dv.Count = 0 Then
            dg.Visibility = Visibility.Collapsed
        Else
            dg.Visibility = Visibility.Visible
        End If
        dg.RowHeaderWidth = 0
    End Sub

    ''' <summary>
    ''' Passes the group id as the first FillTree argument. The user variant below passes it second.
    ''' </summary>
    Private Sub CreateProjectTreeForGroup(GId As String, ByRef tv As ucProjects)
        tv.FillTree(GId, False)
        tv.Visibility = Visibility.Visible
    End Sub
    Private Sub CreateProjectTreeForUser(UId As String, ByRef tv As ucProjects)
        tv.FillTree(False, UId)
        tv.Visibility = Visibility.Visible
    End Sub
    ''' <summary>
    ''' Docking to Top stacks the buttons vertically in dPanel3 at a fixed 200×23 size. The Tag
    ''' string is the action key that DetButtonClick switches on. The Click handler is attached even
    ''' when a command is given.
    ''' </summary>
    Private Function AddButton(content As String, tag As String, Optional Command As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object) = Nothing) As Button
        Dim Btn As New Button
        Btn.Content = content
        Btn.Tag = tag
        Btn.SetValue(DockPanel.DockProperty, Dock.Top)
        Btn.Height = 23
        Btn.Width = 200
        If Command IsNot Nothing Then
            Btn.Command = Command
        End If
        AddHandler Btn.Click, AddressOf DetButtonClick
        Return Btn
    End Function

    ''' <summary>
    ''' LG groups show their users, areas and project tree. The area grid uses the "Be2Us" key with
    ''' the group's Id.
    ''' </summary>
    Private Sub DetailsForLG(DetGrid As Grid, Row As ISH.Wpf.Controls.DataGridRow)
        For Each elem As System.Windows.Controls.DockPanel In DetGrid.Children
            Select Case elem.Name
                Case "dPanel3"
                    elem.Children.Clear()
                    elem.Children.Add(AddButton("User hinzufügen", "ADDUs2Gr"))
                    elem.Children.Add(AddButton("User entfernen", "DELUs2Gr"))
                Case Else
                    For Each cChild As System.Windows.FrameworkElement In elem.Children
                        Select Case cChild.Name
                            Case "lblDet0"
                                DirectCast(cChild, System.Windows.Controls.Label).Content = "Zugewiesene User:"
                            Case "dgDet0"
                                CreateDetailDataGrid("Us2Gr", DirectCast(cChild, ISH.Wpf.Controls.DataGrid), Row.Item.Item("Id"))
                            Case "lblDet1"
                                DirectCast(cChild, System.Windows.Controls.Label).Content = "Zugewiesene Bereiche:"
                            Case "dgDet1"
                                CreateDetailDataGrid("Be2Us", DirectCast(cChild, ISH.Wpf.Controls.DataGrid), Row.Item.Item("Id"))
                            Case "trvProjects"
                                CreateProjectTreeForGroup(CStr(Row.Item.Item("Id")), DirectCast(cChild, ucProjects))
                        End Select
                    Next
            End Select
        Next
    End Sub
    ''' <summary>
    ''' KG layout uses three label and grid pairs (rights, users, areas) and four buttons, with no
    ''' project tree.
    ''' </summary>
    Private Sub DetailsForKG(DetGrid As Grid, Row As ISH.Wpf.Controls.DataGridRow)
        For Each elem As System.Windows.Controls.DockPanel In DetGrid.Children
            Select Case elem.Name
                Case "dPanel3"
                    elem.Children.Clear()
                    elem.Children.Add(AddButton("Rechte hinzufügen", "ADDRi2Gr"))
                    elem.Children.Add(AddButton("Rechte entfernen", "DELRi2Gr"))
                    elem.Children.Add(AddButton("User hinzufügen", "ADDUs2Gr"))
                    elem.Children.Add(AddButton("User entfernen", "DELUs2Gr"))
                Case Else
                    For Each cChild As System.Windows.FrameworkElement In elem.Children
                        Select Case cChild.Name
                            Case "lblDet0"
                                DirectCast(cChild, System.Windows.Controls.Label).Content = "Zugewiesene Rechte:"
                            Case "dgDet0"
                                CreateDetailDataGrid("Ri2Gr", DirectCast(cChild, ISH.Wpf.Controls.DataGrid), Row.Item.Item("Id"))
                            Case "lblDet1"
                                DirectCast(cChild, System.Windows.Controls.Label).Content = "Zugewiesene User:"
                            Case "dgDet1"
                                CreateDetailDataGrid("Us2Gr", DirectCast(cChild, ISH.Wpf.Controls.DataGrid), Row.Item.Item("Id"))
                            Case "lblDet2"
                                DirectCast(cChild, System.Windows.Controls.Label).Content = "Zugewiesene Bereiche:"
                            Case "dgDet2"
                                CreateDetailDataGrid("Be2Us", DirectCast(cChild, ISH.Wpf.Controls.DataGrid), Row.Item.Item("Id"))
                        End Select
                    Next
            End Select
        Next

    End Sub
    ''' <summary>
    ''' OG and CG use the KG layout and then fill the project tree in a second pass. That pass looks
    ''' at every panel, including the rebuilt dPanel3, but acts only on "trvProjects".
    ''' </summary>
    Private Sub DetailsForCG(DetGrid As Grid, Row As ISH.Wpf.Controls.DataGridRow)
        DetailsForKG(DetGrid, Row)
        For Each elem As System.Windows.Controls.DockPanel In DetGrid.Children
            For Each cChild As System.Windows.FrameworkElement In elem.Children
                Select Case cChild.Name
                    Case "trvProjects"
                        CreateProjectTreeForGroup(CStr(Row.Item.Item("Id")), DirectCast(cChild, ucProjects))
                End Select
            Next
        Next
    End Sub
    ''' <summary>
    ''' SG layout matches LG but without the project tree.
    ''' </summary>
    Private Sub DetailsForSG(DetGrid As Grid, Row As ISH.Wpf.Controls.DataGridRow)
        For Each elem As System.Windows.Controls.DockPanel In DetGrid.Children
            Select Case elem.Name
                Case "dPanel3"
                    elem.Children.Clear()
                    elem.Children.Add(AddButton("User hinzufügen", "ADDUs2Gr"))
                    elem.Children.Add(AddButton("User entfernen", "DELUs2Gr"))
                Case Else
                    For Each cChild As System.Windows.FrameworkElement In elem.Children
                        Select Case cChild.Name
                            Case "lblDet0"
                                DirectCast(cChild, System.Windows.Controls.Label).Content = "Zugewiesene User:"
                            Case "dgDet0"
                                CreateDetailDataGrid("Us2Gr", DirectCast(cChild, ISH.Wpf.Controls.DataGrid), Row.Item.Item("Id"))
                            Case "lblDet1"
                                DirectCast(cChild, System.Windows.Controls.Label).Content = "Zugewiesene Bereiche:"
                            Case "dgDet1"
                                CreateDetailDataGrid("Be2Us", DirectCast(cChild, ISH.Wpf.Controls.DataGrid), Row.Item.Item("Id"))
                        End Select
                    Next
            End Select
        Next
    End Sub
    ''' <summary>
    ''' Shared click handler for all buttons created by AddButton. It records context in fields so
    ''' that the parameterless actions can find the row and the details Grid.
    ''' </summary>
    Private Sub DetButtonClick(sender As Object, e As RoutedEventArgs)
        m_Row = ISH.Wpf.Controls.DataGridRow.GetRowContainingElement(DirectCast(sender, FrameworkElement))
        ' This is a late-bound access. For a button in dPanel3 it resolves to the details Grid
        ' that RefreshUserProjects searches.
        m_DetailElem = sender.parent.parent

        ' Dispatches on the Tag string. A Tag that matches no case does nothing apart from the
        ' field reset below.
        Select Case sender.tag
            Case "ADDGr2Us"
                AddGroup2User()
            Case "DELGr2Us"
                DelGroup2User()
            Case "ADDRi2Gr"
                AddRight2Group()
            Case "DELRi2Gr"
                DelRight2Group()
            Case "ADDUs2Gr"
                AddUser2Group()
            Case "DELUs2Gr"
                DelUser2Group()
            Case "ADDGr2Ri"
                AddGroup2Right()
            Case "DELGr2Ri"
                DelGroup2Right()
            Case "Refresh"
                RefreshUserProjects(m_DetailElem)
            Case "Mail"
                ' WPF raises Click before executing a button's Command, so the command bound in
                ' AddButton receives this row ID as its parameter.
                DirectCast(sender, Button).CommandParameter = DirectCast(m_Row.Item, System.Data.DataRowView).Item("ID")

            Case "CloudPassword"
                DirectCast(sender, Button).CommandParameter = DirectCast(m_Row.Item, System.Data.DataRowView).Item("ID")

            Case "ADDBer2Gr"
                AddBer2Gr()
            Case "DELBer2Gr"
                DelBer2Gr()
            Case "ADDDOXGr2Us"
                ' DOX assignments take the row ID directly rather than reading m_Row inside the
                ' action.
                AddDOXGroup2User(DirectCast(m_Row.Item, System.Data.DataRowView).Item("ID"))
            Case "DELDOXGr2Us"
                DelDOXGroup2User(DirectCast(m_Row.Item, System.Data.DataRowView).Item("ID"))
        End Select
        ' Clears the Grid reference once the action returns, but leaves m_Row set.
        m_DetailElem = Nothing
    End Sub
    ''' <summary>
    ''' Looks up "trvProjects" by name in the Grid's name scope and reloads it with its own GId as
    ''' the second FillTree argument, the same argument order used for user trees. Any exception is
    ''' reported in a message box instead of being propagated.
    ''' </summary>
    Private Sub RefreshUserProjects(ParentGrid As Grid)
        Try
            Dim tv As ucProjects = ParentGrid.FindName("trvProjects")
            If (tv IsNot Nothing) Then
                tv.FillTree(False, tv.GId)
            End If
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Exclamation, "Projekte aktualisieren")
        End Try
    End Sub
    ''' <summary>
    ''' Converts the user id with GetPNRbyUID, then creates the "Rechte"/"Changed" event through
    ''' PMClient. The confirmation only appears if that call returns without throwing.
    ''' </summary>
    Private Sub SendMailToUser(UID As Integer)
        ISH.PM.Runtime.ClientInterface.PMClient.CreateEventAbortExsisting(Database.m_DataSource, "Rechte", "Changed", ISH.BLL.FMCommon.GetPNRbyUID(Database.m_DataSource, UID), Nothing, 0)
        MsgBox("Die Benachrichtigung wurde erfolgreich gestartet.", MsgBoxStyle.Information, "User benachrichtigen...")
    End Sub

    ''' <summary>
    ''' Builds a selection window for the given type and id, passing the status filter flag and two
    ''' empty strings. The caller has to show m_SelWindow itself.
    ''' </summary>
    Private Sub SelWindowCommons(type As String, id As String, Optional userStatusFilter As Boolean = False)
        m_SelWindow = New ucSelectionWindow(type, id, userStatusFilter, "", "")
        m_SelWindow.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
    End Sub
#End Region


End Class
