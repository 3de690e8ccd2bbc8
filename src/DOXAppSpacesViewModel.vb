Imports System.ComponentModel

''' <summary>
''' View model for the DOX application areas (ISH_DOX.APPSPACES) and the type edits assigned to
''' the selected area; the view reloads its category tree when SelectedTypeEdit changes.
''' </summary>
Public Class DOXAppSpacesViewModel
    Implements INotifyPropertyChanged


#Region "Properties"

    Private m_AppSpaces As DataView
    Private m_SelectedAppSpace As DataRowView
    Private m_TypeEdits As DataView
    Private m_SelectedTypeEdit As DataRowView

    Public Property AppSpaces As DataView
        Set(value As DataView)
            m_AppSpaces = value
            OnPropertyChanged("AppSpaces")
        End Set
        Get
            Return m_AppSpaces
        End Get
    End Property

    Public Property SelectedAppSpace As DataRowView
        Set(ByVal Value As DataRowView)
            m_SelectedAppSpace = Value
            ' The type edits follow the area; the previous type edit belongs to the old area, so
            ' it is cleared.
            If m_SelectedAppSpace Is Nothing Then
                TypeEdits = Nothing
            Else
                TypeEdits = DBLayerDOX.GetAppSpaceTypeEdits(Database.m_DataSource, m_SelectedAppSpace("APPSPACE_UID")).DefaultView
            End If
            SelectedTypeEdit = Nothing
            OnPropertyChanged("SelectedAppSpace")
        End Set
        Get
            Return m_SelectedAppSpace
        End Get
    End Property

    ''' <summary>
    ''' Type edits of the selected area. Their KEY column ("REGION_" plus the documents region id
    ''' from Content) keys the area's document settings.
    ''' </summary>
    Public Property TypeEdits As DataView
        Set(value As DataView)
            m_TypeEdits = value
            OnPropertyChanged("TypeEdits")
        End Set
        Get
            Return m_TypeEdits
        End Get
    End Property

    Public Property SelectedTypeEdit As DataRowView
        Set(ByVal Value As DataRowView)
            m_SelectedTypeEdit = Value
            OnPropertyChanged("SelectedTypeEdit")
        End Set
        Get
            Return m_SelectedTypeEdit
        End Get
    End Property

#End Region


#Region "C'Tors"
    Public Sub New()
        LoadAppSpaces()
    End Sub
#End Region

    Friend Sub LoadAppSpaces()
        AppSpaces = DBLayerDOX.SelectAppSpaces().DefaultView
    End Sub

    Friend Sub OnSave()
        DBLayerDOX.UpdateAppSpace(m_SelectedAppSpace("APPSPACE_UID"), m_SelectedAppSpace("CONTENT").ToString, m_SelectedAppSpace("NAME"),
                                  m_SelectedAppSpace("TABNAME"), m_SelectedAppSpace("COMMENT"), m_SelectedAppSpace("DOCUMENTROOTFOLDER"),
                                  m_SelectedAppSpace("HELPLINK"))
    End Sub

    Friend Sub OnNew()
        Dim newUid As Guid = DBLayerDOX.InsertNewAppSpace()
        LoadAppSpaces()
        ' The new area ("Neu") is found by its APPSPACE_UID; the view has no fixed order.
        Dim newAppSpace As DataRowView = Nothing
        For Each appSpace As DataRowView In AppSpaces
            If String.Equals(appSpace("APPSPACE_UID").ToString, newUid.ToString, StringComparison.OrdinalIgnoreCase) Then
                newAppSpace = appSpace
                Exit For
            End If
        Next
        SelectedAppSpace = newAppSpace
    End Sub

    Friend Sub OnDelete()
        DBLayerDOX.DeleteAppSpace(m_SelectedAppSpace("APPSPACE_UID"))
        LoadAppSpaces()
        ' Clearing the area also clears its type edits.
        SelectedAppSpace = Nothing
    End Sub

#Region "INotifyPropertyChanged"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

End Class
