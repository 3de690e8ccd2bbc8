' Lets a user edit XAML form definitions stored in the database. Edits holds the rows from
' DBLayerATV.SelectEdits, and SelectedEdit chooses one row whose "Content" column flows into
' Source. Source is parsed into a live Preview control. A successful parse writes the text back
' into the row; a failed parse sets XamlError, which swaps Preview to a shared error control bound
' to XamlError. The setters cascade, so one assignment to SelectedEdit raises change notifications
' for Source, XamlError and Preview as well. OnSave, OnNew and OnDelete push changes to the
' database and reload the list.
Imports Microsoft.Practices.Prism
Imports Microsoft.Practices.Unity
Imports Microsoft.Practices.Prism.Commands
Imports System.ComponentModel
Imports System.Windows.Markup
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Text

Public Class ATVEditViewModel
    Implements INotifyPropertyChanged


#Region "Properties"

    Private m_Edits As DataView
    Private m_Preview As FrameworkElement
    Private m_SelectedEdit As DataRowView
    Private m_Source As String

    Private m_XamlError As String

    Private m_ReloadEdits As DelegateCommand(Of Object)

    ''' <summary>
    ''' Built once in the constructor and reused for every parse failure.
    ''' </summary>
    Private m_ErrorPreview As UserControl

    Public Property Preview As FrameworkElement
        Set(ByVal Value As FrameworkElement)
            m_Preview = Value
            OnPropertyChanged("Preview")
        End Set
        Get
            Return m_Preview
        End Get
    End Property

    Public Property Edits As DataView
        Set(value As DataView)
            m_Edits = value
            OnPropertyChanged("Edits")
        End Set
        Get
            Return m_Edits
        End Get
    End Property

    Public Property Source As String
        Set(value As String)
            m_Source = value
            Dim errorStr As String = ""
            ' Preview is assigned before XamlError; on failure the XamlError setter then replaces
            ' the Nothing preview with the error control, so this order matters.
            Preview = CreateControl(Source, errorStr)
            If Not Preview Is Nothing Then
                XamlError = ""
                ' Only text that parses reaches the row, so the DataView always holds the last
                ' valid XAML for the selected edit.
                m_SelectedEdit("Content") = Source
            Else
                XamlError = errorStr
            End If
            OnPropertyChanged("Source")
        End Set
        Get
            Return m_Source
        End Get
    End Property

    Public Property SelectedEdit As DataRowView
        Set(ByVal Value As DataRowView)
            m_SelectedEdit = Value
            If m_SelectedEdit Is Nothing Then
                ' The empty Source fails to parse, which briefly sets XamlError; the next two
                ' lines reset the error and the preview.
                Source = ""
                XamlError = ""
                Preview = Nothing
            Else
                ' Loading goes through the Source setter, so the row's content is parsed at once
                ' and written back to the same row.
                Source = m_SelectedEdit("Content")
            End If
            OnPropertyChanged("SelectedEdit")
        End Set
        Get
            Return m_SelectedEdit
        End Get
    End Property

    Public Property XamlError As String
        Set(value As String)
            m_XamlError = value
            ' Clearing the message does not restore a preview; callers set Preview themselves.
            If Not m_XamlError = String.Empty Then
                Preview = m_ErrorPreview
            End If
            OnPropertyChanged("XamlError")
        End Set
        Get
            Return m_XamlError
        End Get
    End Property

    Public ReadOnly Property ReloadEdits As DelegateCommand(Of Object)
        Get
            Return m_ReloadEdits
        End Get
    End Property

#End Region


#Region "C'Tors"
    Public Sub New()
        LoadEdits()

        'ErrorPreview zum Laden erstellen
        Dim errorLabel As New TextBox
        errorLabel.Foreground = System.Windows.Media.Brushes.Red
        errorLabel.FontFamily = New FontFamily("Arial")
        errorLabel.FontSize = 11
        errorLabel.FontWeight = FontWeights.Bold
        ' NaN lets the TextBox size itself to its content and container.
        errorLabel.Width = Double.NaN
        errorLabel.Height = Double.NaN

        ' The binding has no explicit source, so it resolves against the TextBox's inherited
        ' DataContext.
        Dim b As New Binding("XamlError")
        errorLabel.SetBinding(TextBox.TextProperty, b)
        m_ErrorPreview = New UserControl
        m_ErrorPreview.Content = errorLabel

        'Einrichtung Reload-Command
        m_ReloadEdits = New DelegateCommand(Of Object)(AddressOf OnReloadEdits, AddressOf OnCanReloadEdits)
        ReloadCommands.Add(m_ReloadEdits)

        m_Container = New UnityContainer()

        Dim bootstrapper As Bootstrapper = New myBoot()
        bootstrapper.Run()
    End Sub
#End Region

    Private Sub LoadEdits()
        Edits = DBLayerATV.SelectEdits().DefaultView
    End Sub

    ''' <summary>
    ''' Encodes the text as UTF-8 and parses it with XamlReader.Load. The root must be a
    ''' UserControl, otherwise the cast throws. Any exception is caught: its full text goes into
    ''' errorStr and Nothing is returned. On success errorStr is left untouched, so the caller must
    ''' preset it.
    ''' </summary>
    Private Function CreateControl(ByVal XAML As String, ByRef errorStr As String) As UserControl
        Dim memStream As MemoryStream = New MemoryStream(Encoding.UTF8.GetBytes(XAML))
        Dim parsedControl As UserControl = Nothing
        Try
            parsedControl = CType(XamlReader.Load(memStream), UserControl)
            DesignerProperties.SetIsInDesignMode(parsedControl, True)
        Catch e As Exception
            errorStr = e.ToString
        End Try
        memStream.Close()
        memStream.Dispose()
        memStream = Nothing
        Return parsedControl
    End Function

    ''' <summary>
    ''' Load failures are reported in a message box rather than propagated. Each reload replaces
    ''' Edits with a fresh DataView.
    ''' </summary>
    Private Sub OnReloadEdits(param As Object)
        Try
            LoadEdits()
        Catch ex As Exception
            MsgBox("Fehler beim Laden der Bearbeitungsmasken." + vbCrLf + ex.ToString, MsgBoxStyle.Exclamation, "Fehler...")
        End Try
    End Sub

    Private Function OnCanReloadEdits(param As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Requires a selected edit. It stores Source rather than the row's Content, so the text in the
    ''' editor is saved even if it failed to parse.
    ''' </summary>
    Friend Sub OnSave()
        DBLayerATV.UpdateEdit(m_SelectedEdit("ID"), Source, m_SelectedEdit("Name"))
    End Sub

    ''' <summary>
    ''' Example: if the reloaded view holds IDs 3, 7 and 12, the row with ID 12 is selected. First
    ''' throws if the view is empty.
    ''' </summary>
    Friend Sub OnNew()
        DBLayerATV.InsertNewEdit()
        LoadEdits()
        ' The view is sorted by name; the newly inserted edit is the one with the highest ID.
        SelectedEdit = Edits.Cast(Of DataRowView).OrderByDescending(Function(r) CInt(r("ID"))).First()
    End Sub

    ''' <summary>
    ''' Requires a selected edit; clearing the selection afterwards also resets Source, XamlError
    ''' and Preview.
    ''' </summary>
    Friend Sub OnDelete()
        DBLayerATV.DeleteEdit(m_SelectedEdit("ID"))
        LoadEdits()
        SelectedEdit = Nothing
    End Sub

#Region "INotifyPropertyChanged"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

#Region "Zusatz-ViewModels"

    Private m_Container As UnityContainer

#End Region
End Class
