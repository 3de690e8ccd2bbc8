Imports System.Windows.Navigation

''' <summary>
''' The window that hosts the wizard pages. ShowDialog answers True when the last page finished and
''' False when it was cancelled; Data is the object that the pages filled.
''' </summary>
Public Class Wizard
    Inherits NavigationWindow

    ''' <summary>
    ''' Typed as Object because each public constructor passes a different data class. The same
    ''' instance is also handed to the pages, so a caller casts Data back to the type it passed in.
    ''' </summary>
    Private ReadOnly m_Data As Object

    Public ReadOnly Property Data As Object
        Get
            Return m_Data
        End Get
    End Property

    Public Sub New(data As Userdata, table As DataTable)
        ' This wizard has two pages: the page numbered 1 receives the page numbered 2 as its first
        ' argument, whereas the other constructors pass Nothing there.
        Me.New(data, New WizardNewUserPage(New WizardNewUserPage(Nothing, 2, data, table), 1, data, table))
    End Sub

    Public Sub New(data As Groupdata, NewGroup As Boolean)
        Me.New(data, New WizardNewGroupPage(Nothing, 1, data, NewGroup))
    End Sub

    Public Sub New(data As Rightdata)
        Me.New(data, New WizardCopyRightPage(Nothing, 1, data))
    End Sub

    Public Sub New(data As DOXGroupdata)
        Me.New(data, New WizardCopyDOXGroupPage(data))
    End Sub

    ''' <summary>
    ''' Every public constructor ends here. The window navigates to the launcher rather than to
    ''' firstPage itself, so that the first page has a calling page to hand its result to.
    ''' </summary>
    Private Sub New(data As Object, firstPage As PageFunction(Of WizardResult))
        m_Data = data
        Title = "Assistent"
        Width = 640
        Height = 480
        ShowsNavigationUI = False
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        Dim launcher As New WizardLauncher(firstPage)
        AddHandler launcher.WizardReturn, AddressOf Launcher_WizardReturn
        Navigate(launcher)
    End Sub

    Private Sub Launcher_WizardReturn(result As WizardResult)
        ' Only the first result counts, because setting DialogResult closes a window shown with
        ' ShowDialog and a later return finds it already set. Finished gives True and Canceled
        ' gives False.
        If DialogResult Is Nothing Then DialogResult = (result = WizardResult.Finished)
    End Sub

    ''' <summary>
    ''' The calling page of the first wizard page: WPF hands a page function's result to the page
    ''' that navigated to it, and this one passes it on to the window, which is no page itself.
    ''' </summary>
    Private Class WizardLauncher
        Inherits PageFunction(Of WizardResult)

        Private ReadOnly m_FirstPage As PageFunction(Of WizardResult)

        Public Event WizardReturn(result As WizardResult)

        Public Sub New(firstPage As PageFunction(Of WizardResult))
            m_FirstPage = firstPage
            ' Keeps this instance in the journal, so the first page's return reaches the object
            ' that has the FirstPage_Return handler attached.
            KeepAlive = True
        End Sub

        Protected Overrides Sub Start()
            MyBase.Start()
            RemoveFromJournal = True
            ' The handler is attached before navigating, so the first page's Return is forwarded
            ' from the start.
            AddHandler m_FirstPage.Return, AddressOf FirstPage_Return
            NavigationService.Navigate(m_FirstPage)
        End Sub

        Private Sub FirstPage_Return(sender As Object, e As ReturnEventArgs(Of WizardResult))
            ' Passes the result on unchanged, and Launcher_WizardReturn maps it to DialogResult.
            RaiseEvent WizardReturn(e.Result)
        End Sub
    End Class
End Class

''' <summary>The page that asks for the name of a copied DOX group and what is copied with it.</summary>
Public Class WizardCopyDOXGroupPage
    Inherits PageFunction(Of WizardResult)

    Public Sub New(data As DOXGroupdata)
        ' The bindings below resolve their paths against this object, so the page edits the data
        ' in place and the window's Data shows the changes.
        DataContext = data
        KeepAlive = True
        Dim panel As New StackPanel With {.Margin = New Thickness(10)}
        panel.Children.Add(New Label With {.Content = "Name:"})
        panel.Children.Add(BoundTextBox("Name"))
        panel.Children.Add(New Label With {.Content = "Beschreibung:"})
        panel.Children.Add(BoundTextBox("Beschreibung"))
        panel.Children.Add(BoundCheckBox("Benutzer kopieren", "CopyUser"))
        panel.Children.Add(BoundCheckBox("Anwendungsbereiche kopieren", "CopyAppspaces"))
        panel.Children.Add(BoundCheckBox("Befehle kopieren", "CopyCommands"))
        panel.Children.Add(BoundCheckBox("HID-Zuweisungen kopieren", "CopyHidAssigns"))
        Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 10, 0, 0)}
        Dim btnCancel As New Button With {.Content = "Abbrechen", .MinWidth = 80, .Margin = New Thickness(3)}
        Dim btnFin As New Button With {.Content = "Fertig stellen", .MinWidth = 80, .Margin = New Thickness(3)}
        ' Each button ends the page function through OnReturn. The result goes to WizardLauncher
        ' and from there to the window.
        AddHandler btnCancel.Click, Sub() OnReturn(New ReturnEventArgs(Of WizardResult)(WizardResult.Canceled))
        AddHandler btnFin.Click, Sub() OnReturn(New ReturnEventArgs(Of WizardResult)(WizardResult.Finished))
        buttons.Children.Add(btnCancel)
        buttons.Children.Add(btnFin)
        panel.Children.Add(buttons)
        Content = panel
    End Sub

    Private Shared Function BoundTextBox(path As String) As TextBox
        Dim tb As New TextBox With {.Margin = New Thickness(3)}
        ' TextBox text bindings normally update on LostFocus. PropertyChanged writes every
        ' keystroke, so the data is current even when the finish button is clicked while this box
        ' still has focus.
        tb.SetBinding(TextBox.TextProperty, New Binding(path) With {.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged})
        Return tb
    End Function

    Private Shared Function BoundCheckBox(text As String, path As String) As CheckBox
        Dim cb As New CheckBox With {.Content = text, .Margin = New Thickness(3)}
        ' IsChecked keeps its default trigger, which writes back on every click.
        cb.SetBinding(CheckBox.IsCheckedProperty, New Binding(path))
        Return cb
    End Function
End Class
