' Stand-in for the Microsoft ReportViewer for Windows Forms (not served by any registry): ReportViewer, LocalReport,
' ReportDataSource and ReportParameter of Microsoft.Reporting.WinForms. No report definition is rendered: the viewer keeps
' the local report with its data sources and parameters, and RefreshReport lists them (report name, parameters and the
' row count of each data source) in a label.
Imports System.Collections
Imports System.Collections.ObjectModel
Imports System.Text
Imports System.Windows.Forms

Namespace Global.Microsoft.Reporting.WinForms

    ''' <summary>A named data set handed to a report.</summary>
    Public Class ReportDataSource

        Public Sub New(name As String, dataSourceValue As Object)
            Me.Name = name
            Me.Value = dataSourceValue
        End Sub

        Friend ReadOnly Property Name As String
        Friend ReadOnly Property Value As Object
    End Class

    ''' <summary>A named parameter value handed to a report.</summary>
    Public Class ReportParameter

        Public Sub New(name As String, value As String)
            Me.Name = name
            Me.Value = value
        End Sub

        Friend ReadOnly Property Name As String
        Friend ReadOnly Property Value As String
    End Class

    ''' <summary>A report processed on the client: its definition (an embedded resource name), data sources and parameters.</summary>
    Public Class LocalReport

        Private ReadOnly m_DataSources As New Collection(Of ReportDataSource)
        Private ReadOnly m_Parameters As New List(Of ReportParameter)

        Public ReadOnly Property DataSources As Collection(Of ReportDataSource)
            Get
                Return m_DataSources
            End Get
        End Property

        ''' <summary>Name of the embedded .rdlc resource that defines the report.</summary>
        Public Property ReportEmbeddedResource As String

        Public Property EnableExternalImages As Boolean

        ''' <summary>Sets a parameter; a parameter of the same name is replaced.</summary>
        Public Sub SetParameters(parameter As ReportParameter)
            m_Parameters.RemoveAll(Function(p) String.Equals(p.Name, parameter.Name, StringComparison.OrdinalIgnoreCase))
            m_Parameters.Add(parameter)
        End Sub

        Friend ReadOnly Property Parameters As List(Of ReportParameter)
            Get
                Return m_Parameters
            End Get
        End Property
    End Class

    ''' <summary>The viewer control. It shows a plain summary of its local report when RefreshReport is called.</summary>
    Public Class ReportViewer
        Inherits Control

        Private m_LocalReport As New LocalReport
        Private ReadOnly m_Summary As New Label With {.Dock = DockStyle.Fill, .AutoSize = False}

        Public Sub New()
            Controls.Add(m_Summary)
        End Sub

        Public ReadOnly Property LocalReport As LocalReport
            Get
                Return m_LocalReport
            End Get
        End Property

        ''' <summary>Discards the local report (definition, data sources, parameters) and the shown summary.</summary>
        Public Sub Reset()
            m_LocalReport = New LocalReport
            m_Summary.Text = ""
        End Sub

        ''' <summary>Shows the report name, its parameters and the row count of each data source.</summary>
        Public Sub RefreshReport()
            Dim sb As New StringBuilder
            If String.IsNullOrEmpty(m_LocalReport.ReportEmbeddedResource) Then
                sb.AppendLine("(kein Bericht)")
            Else
                sb.AppendLine("Bericht: " & m_LocalReport.ReportEmbeddedResource)
            End If
            For Each p As ReportParameter In m_LocalReport.Parameters
                sb.AppendLine("Parameter " & p.Name & " = " & p.Value)
            Next
            For Each ds As ReportDataSource In m_LocalReport.DataSources
                sb.AppendLine("Datenquelle " & ds.Name & ": " & RowCount(ds.Value) & " Zeilen")
            Next
            m_Summary.Text = sb.ToString()
        End Sub

        Private Shared Function RowCount(value As Object) As Integer
            If value Is Nothing Then Return 0
            If TypeOf value Is DataTable Then Return DirectCast(value, DataTable).Rows.Count
            If TypeOf value Is ICollection Then Return DirectCast(value, ICollection).Count
            Dim n As Integer = 0
            If TypeOf value Is IEnumerable Then
                For Each item As Object In DirectCast(value, IEnumerable)
                    n += 1
                Next
            End If
            Return n
        End Function
    End Class

End Namespace
