Imports System.Windows
Imports System.Windows.Controls

Partial Public Class Main
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector

    ''' <summary>
    ''' These fields are filled by Connect while main.xaml is loaded. They stay Nothing until
    ''' InitializeComponent has run, so any code that touches them must run after that call.
    ''' </summary>
    Friend WithEvents Main As AdminStudio.Main
    ''' <summary>
    ''' Each field is declared in the same order as the connectionId that fills it, so mGrid is id 2
    ''' and cmdPrompts is id 30. Keeping that order makes a mismatch with Connect easier to spot.
    ''' </summary>
    Friend WithEvents mGrid As System.Windows.Controls.Grid
    ''' <summary>
    ''' Because these fields are WithEvents, any Handles clause on them is attached when Connect
    ''' assigns the field. Assigning a field again moves those handlers from the old object to the
    ''' new one.
    ''' </summary>
    Friend WithEvents mnuMain As System.Windows.Controls.Menu
    Friend WithEvents mnuItemLogin As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemLogout As System.Windows.Controls.MenuItem
    Friend WithEvents mnuConfig As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemDeleteDouble As System.Windows.Controls.MenuItem
    Friend WithEvents lblNotAllowed As System.Windows.Controls.Label
    Friend WithEvents UserGrid As System.Windows.Controls.Grid
    ''' <summary>
    ''' tcMain takes id 10, before the buttons and dock panels, while its tab items come later as
    ''' ids 18 to 24.
    ''' </summary>
    Friend WithEvents tcMain As System.Windows.Controls.TabControl
    Friend WithEvents btnReload As System.Windows.Controls.Button
    Friend WithEvents btnRejectAll As System.Windows.Controls.Button
    Friend WithEvents btnSaveAll As System.Windows.Controls.Button
    Friend WithEvents svMain As System.Windows.Controls.ScrollViewer
    Friend WithEvents dockUser As System.Windows.Controls.DockPanel
    Friend WithEvents dockGroups As System.Windows.Controls.DockPanel
    Friend WithEvents dockRights As System.Windows.Controls.DockPanel
    ''' <summary>
    ''' The seven tab items take ids 18 to 24 in a row. Inserting another element among them moves
    ''' every later id, including the slider and all five cmd buttons.
    ''' </summary>
    Friend WithEvents tabDOX As System.Windows.Controls.TabItem
    Friend WithEvents tabATV As System.Windows.Controls.TabItem
    Friend WithEvents tabRH As System.Windows.Controls.TabItem
    Friend WithEvents tabImEx As System.Windows.Controls.TabItem
    Friend WithEvents tabRKVConfig As System.Windows.Controls.TabItem
    Friend WithEvents tabRKVWebConfig As System.Windows.Controls.TabItem
    Friend WithEvents tabLocalization As System.Windows.Controls.TabItem
    ''' <summary>
    ''' ZoomSlider is the only Slider, with id 25 and a cast to Slider. Replacing it with another
    ''' control type in the markup means this declaration and its branch must change too.
    ''' </summary>
    Friend WithEvents ZoomSlider As System.Windows.Controls.Slider
    ''' <summary>
    ''' Friend scope lets other code in the same assembly reach these buttons directly, but only
    ''' once InitializeComponent has filled them.
    ''' </summary>
    Friend WithEvents cmdLDAPRights As System.Windows.Controls.Button
    Friend WithEvents cmdUserPreview As System.Windows.Controls.Button
    Friend WithEvents cmdDeleteUsers As System.Windows.Controls.Button
    Friend WithEvents cmdReport As System.Windows.Controls.Button
    Friend WithEvents cmdPrompts As System.Windows.Controls.Button

    ''' <summary>
    ''' This flag is set before LoadComponent. A second InitializeComponent call therefore returns
    ''' at once and does not load main.xaml onto this window again.
    ''' </summary>
    Private _contentLoaded As Boolean

    <System.Diagnostics.DebuggerNonUserCodeAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        Dim resourceLocater As System.Uri = New System.Uri("/AdminStudio;component/main.xaml", System.UriKind.Relative)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub

    ''' <summary>
    ''' This runs once for each named element while main.xaml is loaded. Each connectionId is tied
    ''' to one x:Name in that markup, so this mapping must change together with main.xaml. Adding,
    ''' removing or reordering named elements shifts the numbers.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)>
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        ' Each branch casts the target to its field's type and returns. If the element behind an
        ' id is of another type, CType throws InvalidCastException. That means the markup and this
        ' mapping no longer match.
        If (connectionId = 1) Then
            ' Id 1 is cast to this window's own class, AdminStudio.Main. Every other id is cast to
            ' a standard WPF control type.
            Me.Main = CType(target, AdminStudio.Main)
            ' Each Return ends the match. Without it, a matched id would run past the remaining
            ' tests and reach the assignment of _contentLoaded at the end of the method.
            Return
        End If
        If (connectionId = 2) Then
            ' CType of a Nothing target to a class type gives Nothing instead of throwing, so a
            ' missing element leaves the field Nothing rather than failing here.
            Me.mGrid = CType(target, System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 3) Then
            Me.mnuMain = CType(target, System.Windows.Controls.Menu)
            Return
        End If
        If (connectionId = 4) Then
            Me.mnuItemLogin = CType(target, System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 5) Then
            Me.mnuItemLogout = CType(target, System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 6) Then
            Me.mnuConfig = CType(target, System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 7) Then
            Me.mnuItemDeleteDouble = CType(target, System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 8) Then
            Me.lblNotAllowed = CType(target, System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 9) Then
            Me.UserGrid = CType(target, System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 10) Then
            ' The tests run in order from 1, so id 10 matches after nine failed comparisons and id
            ' 30 after 29. An unknown id, such as 31, fails all 30.
            Me.tcMain = CType(target, System.Windows.Controls.TabControl)
            Return
        End If
        If (connectionId = 11) Then
            Me.btnReload = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 12) Then
            Me.btnRejectAll = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 13) Then
            Me.btnSaveAll = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 14) Then
            Me.svMain = CType(target, System.Windows.Controls.ScrollViewer)
            Return
        End If
        If (connectionId = 15) Then
            ' The three dock panels take ids 15 to 17 and are cast to DockPanel, not Grid.
            Me.dockUser = CType(target, System.Windows.Controls.DockPanel)
            Return
        End If
        If (connectionId = 16) Then
            Me.dockGroups = CType(target, System.Windows.Controls.DockPanel)
            Return
        End If
        If (connectionId = 17) Then
            Me.dockRights = CType(target, System.Windows.Controls.DockPanel)
            Return
        End If
        If (connectionId = 18) Then
            Me.tabDOX = CType(target, System.Windows.Controls.TabItem)
            Return
        End If
        If (connectionId = 19) Then
            Me.tabATV = CType(target, System.Windows.Controls.TabItem)
            Return
        End If
        If (connectionId = 20) Then
            Me.tabRH = CType(target, System.Windows.Controls.TabItem)
            Return
        End If
        If (connectionId = 21) Then
            Me.tabImEx = CType(target, System.Windows.Controls.TabItem)
            Return
        End If
        If (connectionId = 22) Then
            Me.tabRKVConfig = CType(target, System.Windows.Controls.TabItem)
            Return
        End If
        If (connectionId = 23) Then
            Me.tabRKVWebConfig = CType(target, System.Windows.Controls.TabItem)
            Return
        End If
        If (connectionId = 24) Then
            Me.tabLocalization = CType(target, System.Windows.Controls.TabItem)
            Return
        End If
        If (connectionId = 25) Then
            Me.ZoomSlider = CType(target, System.Windows.Controls.Slider)
            Return
        End If
        If (connectionId = 26) Then
            ' All five cmd buttons share the Button type. If two of their ids were swapped in the
            ' markup, the casts would still pass and the fields would point at the wrong buttons.
            Me.cmdLDAPRights = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 27) Then
            Me.cmdUserPreview = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 28) Then
            Me.cmdDeleteUsers = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 29) Then
            Me.cmdReport = CType(target, System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 30) Then
            Me.cmdPrompts = CType(target, System.Windows.Controls.Button)
            ' This last Return keeps id 30 from reaching the closing assignment, the same as every
            ' other branch.
            Return
        End If
        ' Any id outside 1 to 30 lands here and marks the content as loaded. A later
        ' InitializeComponent call then returns without loading.
        Me._contentLoaded = True
    End Sub

End Class
