' Holds the input of a dialog that creates one new status: number, name, closed and printed flags,
' and a colour kept both as an HTML string and as a brush. The view validates through
' IDataErrorInfo, which rejects a missing number or name and numbers already present in the
' database or in the table of new statuses not yet saved. The OK and cancel commands only raise
' Close, passing whether the dialog was cancelled along with this object, so the handler reads the
' entered values from it. Changing StatusNum or StatusText re-evaluates whether OK can run.
Imports ISHObjectLibrary
Imports System.ComponentModel
Imports System.Windows.Media
Imports Microsoft.Practices.Prism.Commands

Public Class NewStatusViewModel : Implements INotifyPropertyChanged, IDataErrorInfo

    ''' <summary>
    ''' m_ds is queried for saved statuses; m_dtStatuse holds new statuses not yet saved and may be
    ''' Nothing.
    ''' </summary>
    Private ReadOnly m_ds As ISH.XMLStructure.ISHDataSource
    Private ReadOnly m_dtStatuse As DataTable

#Region "Constructor"

    ''' <summary>
    ''' The colour string is stored as given, while the brush is built from it, and a string
    ''' FromHtml cannot parse gives a white brush. Setting StatusText here already uses m_CommandOK,
    ''' which works because field initializers run before the constructor body.
    ''' </summary>
    Public Sub New(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal dtStatuse As DataTable, Optional ByVal statusText As String = "", _
           Optional ByVal closed As Boolean = False, Optional ByVal printed As Boolean = False, _
           Optional ByVal color As String = "")
        m_ds = ds
        m_dtStatuse = dtStatuse

        Me.StatusText = statusText
        Me.Closed = closed
        Me.Printed = printed

        Me.Color = color

        'Zu gesetzter Farbe das
        Dim selColor As System.Drawing.Color
        Try
            selColor = System.Drawing.ColorTranslator.FromHtml(color)
        Catch ex As Exception
            selColor = System.Drawing.Color.White
        End Try
        Me.ColorBrush = New SolidColorBrush(Windows.Media.Color.FromArgb(selColor.A, _
                                                                  selColor.R, _
                                                                  selColor.G, _
                                                                  selColor.B))

    End Sub

#End Region

#Region "Properties"
    Private m_StatusNum As Nullable(Of Integer)
    Private m_StatusText As String
    Private m_Closed As Boolean
    Private m_Printed As Boolean
    Private m_Color As String

    Private m_ColorBrush As SolidColorBrush = Brushes.White

    ''' <summary>
    ''' Nothing means no number has been entered yet, which keeps OK disabled and shows a validation
    ''' message.
    ''' </summary>
    Public Property StatusNum() As Nullable(Of Integer)
        Get
            Return m_StatusNum
        End Get
        Set(ByVal value As Nullable(Of Integer))
            m_StatusNum = value
            ' Each change re-queries OnCanOK, so the OK button follows the input.
            m_CommandOK.RaiseCanExecuteChanged()
            Me.OnPropertyChanged("StatusNum")
        End Set
    End Property

    Public Property StatusText() As String
        Get
            Return m_StatusText
        End Get
        Set(ByVal value As String)
            m_StatusText = value
            m_CommandOK.RaiseCanExecuteChanged()
            Me.OnPropertyChanged("StatusText")
        End Set
    End Property
    Public Property Closed() As Boolean
        Get
            Return m_Closed
        End Get
        Set(ByVal value As Boolean)
            m_Closed = value
            Me.OnPropertyChanged("Closed")
        End Set
    End Property
    Public Property Printed() As Boolean
        Get
            Return m_Printed
        End Get
        Set(ByVal value As Boolean)
            m_Printed = value
            Me.OnPropertyChanged("Printed")
        End Set
    End Property
    Public Property Color() As String
        Get
            Return m_Color
        End Get
        Set(ByVal value As String)
            m_Color = value
            Me.OnPropertyChanged("Color")
        End Set
    End Property
    Public Property ColorBrush() As SolidColorBrush
        Get
            Return m_ColorBrush
        End Get
        Set(ByVal value As SolidColorBrush)
            m_ColorBrush = value
            Me.OnPropertyChanged("ColorBrush")
        End Set
    End Property
#End Region

    ''' <summary>
    ''' canceld is True from the cancel command and False from OK; vm is this object, from which the
    ''' handler reads the entered values.
    ''' </summary>
    Public Event Close(ByVal canceld As Boolean, ByVal vm As NewStatusViewModel)

#Region "Commands"

    Private ReadOnly m_CommandChangeColor As New DelegateCommand(Of String)(AddressOf OnChangeColor, AddressOf OnCanChangeColor)

    Public ReadOnly Property CommandChangeColor As DelegateCommand(Of String)
        Get
            Return m_CommandChangeColor
        End Get
    End Property
    Private Sub OnChangeColor(param As String)
        Dim strColorId As String
        Dim colorPicker As System.Windows.Forms.ColorDialog
        Try
            colorPicker = New System.Windows.Forms.ColorDialog
            Try
                colorPicker.Color = System.Drawing.ColorTranslator.FromHtml(Me.Color)
            Catch ex As Exception
                colorPicker.Color = System.Drawing.Color.White
            End Try

            If colorPicker.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                ' ToArgb packs alpha, red, green and blue into one integer, written as hex; e.g.
                ' opaque red gives FFFF0000, the two alpha digits are cut off, and Color becomes
                ' #FF0000. A zero value prints as just 0, so it is padded to eight digits before
                ' cutting.
                strColorId = colorPicker.Color.ToArgb.ToString("X")
                If strColorId = "0" Then
                    strColorId = "00000000"
                End If

                strColorId = strColorId.Substring(2, 6)

                ' The brush keeps the picked alpha, while the Color string holds only red, green
                ' and blue.
                Me.ColorBrush = New SolidColorBrush(Windows.Media.Color.FromArgb(colorPicker.Color.A,
                                                                   colorPicker.Color.R,
                                                                   colorPicker.Color.G,
                                                                   colorPicker.Color.B))

                Me.Color = "#" + strColorId

            End If
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(StatusEditViewModel), ex.Message, ex)
        End Try

    End Sub
    Private Function OnCanChangeColor(param As String) As Boolean
        Return True
    End Function


    Private ReadOnly m_CommandCancle As New DelegateCommand(Of String)(AddressOf OnCancle, AddressOf OnCanCancle)

    Public ReadOnly Property CommandCancle As DelegateCommand(Of String)
        Get
            Return m_CommandCancle
        End Get
    End Property
    Private Sub OnCancle(param As String)
        RaiseEvent Close(True, Me)
    End Sub
    Private Function OnCanCancle(param As String) As Boolean
        Return True
    End Function

    Private ReadOnly m_CommandOK As New DelegateCommand(Of String)(AddressOf OnOK, AddressOf OnCanOK)

    Public ReadOnly Property CommandOK As DelegateCommand(Of String)
        Get
            Return m_CommandOK
        End Get
    End Property
    Private Sub OnOK(param As String)
        RaiseEvent Close(False, Me)
    End Sub
    ''' <summary>
    ''' OK needs a number and a non-empty name; in VB a Nothing string equals String.Empty, so a
    ''' missing name also disables it. The duplicate checks in Item do not affect this result.
    ''' </summary>
    Private Function OnCanOK(param As String) As Boolean
        If Not StatusNum Is Nothing AndAlso StatusText <> String.Empty Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region

#Region "for IDataErrorInfo"
    ''' <summary>
    ''' Returns the message for the named property, or Nothing when it is valid; any other property
    ''' name counts as valid.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get

            If columnName = "StatusNum" Then
                If StatusNum Is Nothing Then 'StatusNum hasvalue 
                    Return "Bitte geben Sie eine gültige Statusnummer an."
                Else
                    ' Saved statuses are checked first: a non-empty result from GetStatusByNum
                    ' means the number is taken.
                    If ISH.BLL.FMAuftragsverwaltung.GetStatusByNum(m_ds, Me.StatusNum) <> String.Empty Then
                        Return "Status existiert bereits!"
                    Else
                        If Not m_dtStatuse Is Nothing AndAlso m_dtStatuse.Rows.Count > 0 Then
                            ' Then unsaved ones are checked; for StatusNum 5 the filter is
                            ' StatusNum=5, and any matching row counts as a duplicate.
                            Dim dr() As DataRow = m_dtStatuse.Select("StatusNum=" & Me.StatusNum.ToString)
                            If Not dr Is Nothing AndAlso dr.Length > 0 Then
                                Return "Status existiert bereits (neu noch nicht gespeichert)!"
                            End If
                        End If
                    End If
                End If

            End If


            If columnName = "StatusText" Then
                If Me.StatusText = String.Empty Then
                    Return "Bitte geben Sie einen Statusnamen an."
                End If
            End If

            Return Nothing
        End Get
    End Property

    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Return "myerror"

        End Get
    End Property
#End Region

#Region "for INotifyPropertyChanged"
    ''' <summary>
    ''' Wird aufgerufen, wenn sich ein Property ändert
    ''' </summary>
    ''' <remarks></remarks>
    Public Event PropertyChanged(ByVal obj As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Name von Property übergeben, damit sich View aktualisiert
    ''' </summary>
    ''' <param name="Name"></param>
    ''' <remarks></remarks>
    Public Sub OnPropertyChanged(ByVal Name As String)
        ' Exceptions from any PropertyChanged handler are swallowed, so the setter that raised the
        ' event still completes.
        Try
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(Name))
        Catch
        End Try
    End Sub
#End Region

End Class
