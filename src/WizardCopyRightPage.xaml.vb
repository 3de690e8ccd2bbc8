Imports System.Windows

''' <summary>
''' Wizard page for one rights entry. It reports Finished or Canceled to its caller through
''' OnReturn.
''' </summary>
Public Class WizardCopyRightPage
    Inherits System.Windows.Navigation.PageFunction(Of WizardResult)

    Dim m_NextPage As WizardNewGroupPage
    Dim m_Nr As Integer
    Dim m_Open As Boolean = False
    Dim m_Database As New Database
    Dim m_New As Boolean = True

    ''' <summary>
    ''' A NextPage of Nothing marks the last page. KeepAlive keeps this instance alive, so the
    ''' entered values are still there after going back.
    ''' </summary>
    Public Sub New(ByVal NextPage As WizardNewGroupPage, ByVal Nummer As Integer, ByVal data As Rightdata)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Me.KeepAlive = True
        m_NextPage = NextPage
        m_Nr = Nummer
        Me.DataContext = data
        ' A first page that has a next page keeps the XAML defaults: Back and Finish are disabled.
        If m_Nr = 1 AndAlso m_NextPage Is Nothing Then
            btnNext.IsEnabled = False
        ElseIf Not m_NextPage Is Nothing AndAlso m_Nr > 1 Then
            btnBack.IsEnabled = True
        ElseIf m_NextPage Is Nothing Then
            btnBack.IsEnabled = True
            btnNext.IsEnabled = False
            ' Finish starts out enabled here. The first text change or checkbox click rechecks it
            ' through Pruefen.
            btnFin.IsEnabled = True
        End If

        If m_Nr = 1 Then
            txtBereich.Focus()
            gridData.HorizontalAlignment = HorizontalAlignment.Right
            gridData.VerticalAlignment = VerticalAlignment.Center
            Me.Title = "Rechtedaten"
        End If

    End Sub
    Private Sub txt_Pruefen(sender As Object, e As System.EventArgs) Handles txtName.TextChanged, txtBereich.TextChanged, txtBeschr.TextChanged, chkAllowRead.Click, chkAllowWrite.Click
        Pruefen()
    End Sub

    Private Sub Pruefen()
        ' All three text fields must be non-empty. txtName has no binding, so its text never
        ' reaches Rightdata.
        If Not txtName.Text = "" AndAlso Not txtBereich.Text = "" AndAlso Not txtBeschr.Text = "" Then
            btnFin.IsEnabled = True
        Else
            btnFin.IsEnabled = False
        End If
    End Sub

    Private Sub finishButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' the wizard is finished.  You may want to do something here to let the parent know
        ' the user delimited to the wizard.  Do that by raising the OnReturn event.
        OnReturn(New System.Windows.Navigation.ReturnEventArgs(Of WizardResult)(WizardResult.Finished))
    End Sub

    ''' <summary>
    ''' Passes a return raised by a nested page on to this page's own caller.
    ''' </summary>
    Public Sub wizardPage_Return(ByVal sender As Object, ByVal e As System.Windows.Navigation.ReturnEventArgs(Of WizardResult))
        ' this page will never call the return event.  This would be done only in the wizard
        ' hosting page if, for instance a third party user control was used as an embedded wizard page.
        ' raise the event.
        OnReturn(e)
    End Sub

    Private Sub cancelButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' the wizard was canceled.  You may want to do something here to let the parent know
        ' the user delimited to the wizard.  Do that by raising the OnReturn event.
        OnReturn(New System.Windows.Navigation.ReturnEventArgs(Of WizardResult)(WizardResult.Canceled))
    End Sub
End Class
''' <summary>
''' Plain data holder for the page bindings. It raises no change notifications, so values set in
''' code after binding do not show in the page.
''' </summary>
Public Class Rightdata

    Private m_Bereich As String
    Private m_Read As Boolean
    Private m_Write As Boolean
    Private m_GroupLevel As Integer
    Private m_Beschreibung As String
    Private m_CopyGroups As Boolean

    Public Sub New()

    End Sub

    Public Property Bereich As String
        Get
            Return m_Bereich
        End Get
        Set(ByVal value As String)
            m_Bereich = value
        End Set
    End Property
    Public Property Read As Boolean
        Get
            Return m_Read
        End Get
        Set(ByVal value As Boolean)
            m_Read = value
        End Set
    End Property
    Public Property Write As Boolean
        Get
            Return m_Write
        End Get
        Set(ByVal value As Boolean)
            m_Write = value
        End Set
    End Property
    Public Property GroupLevel As Integer
        Get
            Return m_GroupLevel
        End Get
        Set(ByVal value As Integer)
            m_GroupLevel = value
        End Set
    End Property
    Public Property Beschreibung As String
        Get
            Return m_Beschreibung
        End Get
        Set(ByVal value As String)
            m_Beschreibung = value
        End Set
    End Property
    Public Property CopyGroups() As Boolean
        Get
            Return m_CopyGroups
        End Get
        Set(ByVal value As Boolean)
            m_CopyGroups = value
        End Set
    End Property

End Class
