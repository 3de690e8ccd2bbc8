' User control that loads project rows from Database, builds them into a tree of fmsNode objects
' keyed by ID, and binds the root nodes to trvProjects. Either FillTree overload must run first;
' it clears the node dictionary and root list before rebuilding them. The assign button opens a
' modal window holding a second instance that reuses this instance's root list with checking
' enabled. In that window, ticking a box raises the shared fmsNode.CheckedChanged event, which
' adds or removes an assignment in the database. With checking off, clicks on boxes are reverted
' and the context menu is removed.
Imports System
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls

Public Class ucProjects

#Region "Globals"

    Private m_Table As DataTable
    Private m_GId As String
    ''' <summary>
    ''' Every loaded node, keyed by ID; the first row for an ID wins and later duplicates are
    ''' dropped.
    ''' </summary>
    Private m_fmsNodes As New Dictionary(Of Integer, fmsNode)
    ''' <summary>
    ''' Nodes whose PID is 0; this is the list the tree view binds to.
    ''' </summary>
    Private m_ParentNodes As New List(Of fmsNode)
    Private m_IsCheckAble As Boolean
    Dim m_Window As Window
    Dim m_ActItem As StackPanel

#End Region

#Region "Properties"

    Public Property GId As String
        Get
            Return m_GId
        End Get
        Set(value As String)
            m_GId = value
        End Set
    End Property

    Public Property IsCheckAble
        Get
            Return m_IsCheckAble
        End Get
        Set(value)
            m_IsCheckAble = value
        End Set
    End Property

    Public Property ParentNodes As List(Of fmsNode)
        Get
            Return m_ParentNodes
        End Get
        Set(value As List(Of fmsNode))
            m_ParentNodes = value
        End Set
    End Property

#End Region

#Region "Methods"

    Public Sub FillTree(GId As String, IsCheckAble As Boolean)
        m_IsCheckAble = IsCheckAble
        m_GId = GId

        m_Table = Database.GetProjects(GId)

        m_fmsNodes.Clear()
        m_ParentNodes.Clear()
        trvProjects.ItemsSource = Nothing

        ' The first pass registers every node, so the second pass can link a child to a parent
        ' that appears later in the table.
        For Each MyRow As DataRow In m_Table.Rows
            Dim act As New fmsNode(MyRow, GId)
            If Not m_fmsNodes.Keys.Contains(act.ID) Then m_fmsNodes.Add(act.ID, act)
        Next

        For Each nd As fmsNode In m_fmsNodes.Values
            If nd.PID = 0 AndAlso Not m_ParentNodes.Contains(nd) Then
                m_ParentNodes.Add(nd)
            End If

            ' A node whose PID is neither 0 nor a loaded ID appears nowhere in the tree. Example:
            ' rows ID 5 with PID 0 and ID 7 with PID 5 give root 5 with child 7.
            If m_fmsNodes.ContainsKey(nd.PID) Then
                m_fmsNodes(nd.PID).Children.Add(nd)
            End If
        Next
        If Not IsNothing(m_ParentNodes) Then
            Me.trvProjects.ItemsSource = m_ParentNodes
        End If
    End Sub

    ''' <summary>
    ''' Same build as the other overload, but it loads the projects for a user ID, which it keeps in
    ''' m_GId.
    ''' </summary>
    Public Sub FillTree(IsCheckAble As Boolean, UId As String)
        m_IsCheckAble = IsCheckAble
        m_GId = UId

        m_Table = Database.GetProjectsForUser(UId)

        m_fmsNodes.Clear()
        m_ParentNodes.Clear()
        trvProjects.ItemsSource = Nothing
        For Each MyRow As DataRow In m_Table.Rows
            Dim act As New fmsNode(MyRow, UId)
            If Not m_fmsNodes.Keys.Contains(act.ID) Then m_fmsNodes.Add(act.ID, act)
        Next

        For Each nd As fmsNode In m_fmsNodes.Values
            If nd.PID = 0 AndAlso Not m_ParentNodes.Contains(nd) Then
                m_ParentNodes.Add(nd)
            End If

            If m_fmsNodes.ContainsKey(nd.PID) Then
                m_fmsNodes(nd.PID).Children.Add(nd)
            End If
        Next
        If Not IsNothing(m_ParentNodes) Then
            Me.trvProjects.ItemsSource = m_ParentNodes
        End If
    End Sub


    Public Sub MakeHandler()
        ' The event is shared, so check changes on any node reach this control until DeleteHander
        ' unsubscribes.
        AddHandler fmsNode.CheckedChanged, AddressOf tvCheck_Checked
    End Sub

    Public Sub DeleteHander()
        RemoveHandler fmsNode.CheckedChanged, AddressOf tvCheck_Checked
    End Sub

#End Region


#Region "Handler"

    Private Sub btnZuweisen_Click(sender As Object, e As RoutedEventArgs)
        m_Window = New Window
        m_Window.SizeToContent = SizeToContent.WidthAndHeight
        m_Window.MinHeight = 500
        m_Window.MaxHeight = 500
        m_Window.ResizeMode = Windows.ResizeMode.NoResize
        m_Window.WindowStartupLocation = WindowStartupLocation.CenterScreen
        m_Window.Title = "Projekte zuweisen"

        Dim actGrid As New Grid
        actGrid.Height = Double.NaN
        actGrid.Width = Double.NaN

        ' The dialog's control takes m_ParentNodes instead of calling FillTree, so it shows the
        ' same node objects and check states.
        Dim actAB As New ucProjects
        actAB.MinWidth = 300
        actAB.Width = Double.NaN
        actAB.IsCheckAble = True
        actAB.trvProjects.ItemsSource = m_ParentNodes
        actAB.MakeHandler()
        actGrid.Children.Add(actAB)
        m_Window.Content = actGrid
        actAB.btnZuweisen.Visibility = Visibility.Hidden
        actAB.btnClose.Visibility = Visibility.Visible
        AddHandler actAB.btnClose.Click, AddressOf btnClose_Click

        m_Window.ShowDialog()
        ' ShowDialog blocks until the window closes; the handler is removed afterwards so a closed
        ' dialog stops writing assignments.
        actAB.DeleteHander()

    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        m_Window.Close()
    End Sub

    Private Sub StackPanel_MouseRightButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
        If Not m_IsCheckAble Then
            ' Late-bound call that clears the clicked element's context menu, so the check-all and
            ' uncheck-all items are unavailable on a read-only tree.
            sender.contextmenu = Nothing
        End If
    End Sub
    Private Sub mnuAllSubs_Click(sender As Object, e As RoutedEventArgs)
        ' The menu item's DataContext is the node it was opened on.
        DirectCast(CType(sender, FrameworkElement).DataContext, fmsNode).CheckAllChildren(True)
    End Sub

    Private Sub mnuNoneSubs_Click(sender As Object, e As RoutedEventArgs)
        DirectCast(CType(sender, FrameworkElement).DataContext, fmsNode).CheckAllChildren(False)
    End Sub

    Private Sub tvCheck_Checked(sender As Object, e As EventArgs)
        If IsCheckAble Then
            ' Late-bound: the sender is the node raising the event; checked sends "A" with its ID
            ' and GId, unchecked sends "D".
            If sender.IsChecked() Then
                Database.AddOrDelZuweisung("A", sender.ID, sender.GId, "4")
            Else
                Database.AddOrDelZuweisung("D", sender.ID, sender.GId, "4")
            End If

        End If
    End Sub

    Private Sub tvCheck_Click(sender As Object, e As RoutedEventArgs)
        If Not m_IsCheckAble Then
            ' Flips the box back after the click toggled it, so a read-only tree keeps its states.
            sender.ischecked = Not sender.ischecked
        End If
    End Sub

#End Region

End Class
