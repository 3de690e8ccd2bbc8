Imports Microsoft.Practices.Prism.Commands
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Windows.Markup

''' <summary>
''' View model for editing the DOX type edit masks (ISH_DOX.TYPE_EDITS): the selected row's Content
''' is parsed into a live preview, and a parse error goes to Errors instead of a preview.
''' </summary>
Public Class DOXTypeEditsViewModel
    Implements INotifyPropertyChanged


#Region "Properties"

    ' The editors write Content straight into the row, so the preview follows the table's
    ' ColumnChanged event rather than a property setter.
    Private WithEvents m_Table As DataTable
    Private m_TypeEdits As DataView
    Private m_SelectedTypeEdit As DataRowView

    ' Held as Object, so the class has no field of a WPF type; the ContentPresenters take any
    ' content.
    Private m_Preview As Object
    ' The split view shows its own copy: one element cannot sit in two ContentPresenters.
    Private m_PreviewSplit As Object

    Private ReadOnly m_Errors As New ObservableCollection(Of EditError)

    Private m_Reload As DelegateCommand(Of Object)

    Public Property Preview As Object
        Set(ByVal Value As Object)
            m_Preview = Value
            OnPropertyChanged("Preview")
        End Set
        Get
            Return m_Preview
        End Get
    End Property

    Public Property PreviewSplit As Object
        Set(ByVal Value As Object)
            m_PreviewSplit = Value
            OnPropertyChanged("PreviewSplit")
        End Set
        Get
            Return m_PreviewSplit
        End Get
    End Property

    Public Property TypeEdits As DataView
        Set(value As DataView)
            m_TypeEdits = value
            m_Table = If(value Is Nothing, Nothing, value.Table)
            OnPropertyChanged("TypeEdits")
        End Set
        Get
            Return m_TypeEdits
        End Get
    End Property

    Public Property SelectedTypeEdit As DataRowView
        Set(ByVal Value As DataRowView)
            m_SelectedTypeEdit = Value
            ' Also clears the preview and the errors when the selection is cleared.
            UpdatePreview()
            OnPropertyChanged("SelectedTypeEdit")
        End Set
        Get
            Return m_SelectedTypeEdit
        End Get
    End Property

    ''' <summary>
    ''' Parse errors of the selected mask; each names its row and line for the double-click in the
    ''' view.
    ''' </summary>
    Public ReadOnly Property Errors As ObservableCollection(Of EditError)
        Get
            Return m_Errors
        End Get
    End Property

    Public ReadOnly Property Reload As DelegateCommand(Of Object)
        Get
            Return m_Reload
        End Get
    End Property

#End Region


#Region "C'Tors"
    Public Sub New()
        ' Unlike OnReload, a load failure here is not caught.
        LoadTypeEdits()

        'Einrichtung Reload-Command
        m_Reload = New DelegateCommand(Of Object)(AddressOf OnReload, AddressOf OnCanReload)
    End Sub
#End Region

    Private Sub LoadTypeEdits()
        TypeEdits = DBLayerDOX.SelectTypeEdits().DefaultView
    End Sub

    ''' <summary>
    ''' Selects the row with the given EDIT_UID, or nothing if the reloaded view lacks it.
    ''' </summary>
    Private Sub SelectTypeEdit(edit_uid As String)
        For Each edit As DataRowView In TypeEdits
            If String.Equals(edit("EDIT_UID").ToString, edit_uid, StringComparison.OrdinalIgnoreCase) Then
                SelectedTypeEdit = edit
                Return
            End If
        Next
        SelectedTypeEdit = Nothing
    End Sub

    ''' <summary>
    ''' Rebuilds the preview of the selected mask and replaces Errors with its parse error, if any.
    ''' </summary>
    Private Sub UpdatePreview()
        m_Errors.Clear()
        ' New masks start with an empty Content, which is not reported as an error.
        If m_SelectedTypeEdit Is Nothing OrElse m_SelectedTypeEdit("Content").ToString = String.Empty Then
            Preview = Nothing
            PreviewSplit = Nothing
            Return
        End If

        Dim errorStr As String = ""
        Dim line As Integer = 0
        Preview = CreateControl(m_SelectedTypeEdit("Content").ToString, errorStr, line)
        PreviewSplit = If(Preview Is Nothing, Nothing, CreateControl(m_SelectedTypeEdit("Content").ToString, errorStr, line))
        If Preview Is Nothing Then
            m_Errors.Add(New EditError With {.ErrorText = errorStr, .Line = line, .Edit = m_SelectedTypeEdit})
        End If
    End Sub

    Private Function CreateControl(ByVal XAML As String, ByRef errorStr As String, ByRef line As Integer) As Object
        Dim memStream As MemoryStream = New MemoryStream(Encoding.UTF8.GetBytes(XAML))
        Dim parsedControl As Object = Nothing
        Try
            ' Any root element is accepted; the view sets design mode on the split preview itself.
            parsedControl = XamlReader.Load(memStream)
        Catch e As Exception
            ' On failure Nothing is returned. The line (1-based, 0 when unknown) lets the view
            ' scroll the editors to the error.
            errorStr = e.Message
            If TypeOf e Is XamlParseException Then
                line = CType(e, XamlParseException).LineNumber
            ElseIf TypeOf e Is System.Xml.XmlException Then
                line = CType(e, System.Xml.XmlException).LineNumber
            End If
        End Try
        memStream.Close()
        memStream.Dispose()
        memStream = Nothing
        Return parsedControl
    End Function

    ''' <summary>
    ''' Every edit of the selected mask's Content re-parses the preview.
    ''' </summary>
    Private Sub m_Table_ColumnChanged(sender As Object, e As DataColumnChangeEventArgs) Handles m_Table.ColumnChanged
        If m_SelectedTypeEdit IsNot Nothing AndAlso e.Row Is m_SelectedTypeEdit.Row AndAlso
           String.Equals(e.Column.ColumnName, "Content", StringComparison.OrdinalIgnoreCase) Then
            UpdatePreview()
        End If
    End Sub

    Private Sub OnReload(param As Object)
        Try
            ' The reloaded view holds new rows, so the current mask is selected again by its
            ' EDIT_UID; unsaved edits are lost.
            Dim edit_uid As String = If(m_SelectedTypeEdit Is Nothing, "", m_SelectedTypeEdit("EDIT_UID").ToString)
            LoadTypeEdits()
            SelectTypeEdit(edit_uid)
        Catch ex As Exception
            MsgBox("Fehler beim Laden der Bearbeitungsmasken." + vbCrLf + ex.ToString, MsgBoxStyle.Exclamation, "Fehler...")
        End Try
    End Sub

    Private Function OnCanReload(param As Object) As Boolean
        Return True
    End Function

    Friend Sub OnSave()
        ' Content is saved as it stands, even while it does not parse.
        DBLayerDOX.UpdateTypeEdit(m_SelectedTypeEdit("EDIT_UID"), m_SelectedTypeEdit("Content").ToString, m_SelectedTypeEdit("NAME"))
    End Sub

    Friend Sub OnNew()
        Dim newUid As Guid = DBLayerDOX.InsertNewTypeEdit()
        LoadTypeEdits()
        ' The view is ordered by name, so the new mask ("Neu") is found by its EDIT_UID.
        SelectTypeEdit(newUid.ToString)
    End Sub

    Friend Sub OnDelete()
        DBLayerDOX.DeleteTypeEdit(m_SelectedTypeEdit("EDIT_UID"))
        LoadTypeEdits()
        ' Clearing the selection also clears the preview and the errors.
        SelectedTypeEdit = Nothing
    End Sub

#Region "INotifyPropertyChanged"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

End Class
