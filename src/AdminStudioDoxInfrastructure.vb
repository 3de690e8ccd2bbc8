' AdminStudioDoxInfrastructure keeps one shared InfrastructureContainer, built from a data source,
' with its images loaded. ImpExpStandDateColorConverter turns a timestamp into a solid-colour
' brush according to its age.
Imports System.Windows.Data
Imports System.Globalization
Imports DOX.Framework.Core
Imports ISH.XMLStructure
Imports ISH.XMLStructure.ISHDataSource
Imports ISH.BLL
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Forms

Public Class AdminStudioDoxInfrastructure

    Private Shared m_Container As InfrastructureContainer
    Public Shared ReadOnly Property InfrastructureContainer() As InfrastructureContainer
        Get
            Return m_Container
        End Get
    End Property
    ''' <summary>
    ''' Must run before InfrastructureContainer is read, which returns Nothing until then; each call
    ''' replaces the container.
    ''' </summary>
    Public Shared Sub Initialize(ByVal ds As ISHDataSource)
        m_Container = New InfrastructureContainer
        m_Container.LoadImages(ds)
    End Sub

End Class

Public Class ImpExpStandDateColorConverter
    Implements IValueConverter

    ''' <summary>
    ''' Example: 30 minutes ago gives LimeGreen, 90 minutes ago Orange, three hours ago OrangeRed; a
    ''' future time also gives LimeGreen.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim resultColor As Windows.Media.Color = Colors.Black
        Dim tDate As Date = CType(value, Date)
        If tDate > DateAndTime.Now.AddHours(-1) Then
            resultColor = Colors.LimeGreen
        ElseIf tDate > DateAndTime.Now.AddHours(-2) Then
            resultColor = Colors.Orange
        Else
            resultColor = Colors.OrangeRed
        End If
        Dim lg As New LinearGradientBrush
        ' A gradient with one stop paints a single flat colour.
        lg.GradientStops = New GradientStopCollection({New GradientStop(resultColor, 0)})
        Return lg
    End Function

    Public Function ConvertBack(value As Object, targetTypes As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function

End Class
