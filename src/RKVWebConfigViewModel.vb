' Loads the WebConfig database table into a bindable view and builds a catalogue of the setting
' names declared as public constants on FMWebLayer.WebConfig. The constructor runs
' GetWebConfigData and exposes the table's DefaultView through ConfigDefaultView, whose setter
' raises PropertyChanged so a bound view picks up a replaced view.
' GetAllAvailableWebConfigSettings gets its names and descriptions from
' GetStringsFromClassConstants and writes one row per constant, filling only NAME and DESCRIPTION.
Imports System.ComponentModel
Imports System.Reflection
Imports ISH.BLL
Imports ISH.BLL.Extensions

Public Class RKVWebConfigViewModel
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private m_ConfigDefaultView As DataView
    ''' <summary>
    ''' The setter raises PropertyChanged on every assignment, even when the same view is assigned
    ''' again.
    ''' </summary>
    Public Property ConfigDefaultView As DataView
        Get
            Return m_ConfigDefaultView
        End Get
        Set(value As DataView)
            m_ConfigDefaultView = value
            OnPropertyChanged("ConfigDefaultView")
        End Set
    End Property

    Public Sub New()
        Dim MyData As DataTable = GetWebConfigData()
        ' GetWebConfigData has no declared return type, so its result is converted to DataTable at
        ' run time.
        ConfigDefaultView = MyData.DefaultView
    End Sub

    Public Shared Function GetAllAvailableWebConfigSettings()
        Dim dtWebConfig As New DataTable
        dtWebConfig.Columns.Add("NAME", GetType(System.String))
        dtWebConfig.Columns.Add("CURRENT_VALUE", GetType(System.String))
        dtWebConfig.Columns.Add("DEFAULT_VALUE", GetType(System.String))
        dtWebConfig.Columns.Add("DESCRIPTION", GetType(System.String))
        dtWebConfig.Columns.Add("IS_SET", GetType(System.String))

        For Each tItem In GetStringsFromClassConstants(GetType(FMWebLayer.WebConfig))
            Dim dr As DataRow = dtWebConfig.NewRow
            ' NAME holds the constant's value, not its field name: a constant declared as X =
            ' "Foo" produces a row named "Foo".
            dr("NAME") = tItem.Key
            dr("CURRENT_VALUE") = ""
            dr("DEFAULT_VALUE") = ""
            dr("DESCRIPTION") = tItem.Value
            dr("IS_SET") = ""
            dtWebConfig.Rows.Add(dr)
        Next

        Return dtWebConfig

    End Function

    Public Shared Function GetStringsFromClassConstants(ByVal type As Type) As Dictionary(Of String, String)
        Dim fcs As New ArrayList
        For Each field As System.Reflection.FieldInfo In type.GetFields(System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.FlattenHierarchy)
            ' Literal and not init-only matches Const fields only, so Shared ReadOnly fields are
            ' skipped.
            If field.IsLiteral AndAlso Not field.IsInitOnly Then fcs.Add(field)
        Next

        Dim result As New Dictionary(Of String, String)
        For Each fi In CType(fcs.ToArray(GetType(System.Reflection.FieldInfo)), System.Reflection.FieldInfo())
            ' Constants without a DescriptionAttribute get an empty description.
            Dim Attrib As System.ComponentModel.DescriptionAttribute = fi.GetCustomAttribute(Of System.ComponentModel.DescriptionAttribute)()
            Dim description = If(Attrib Is Nothing, "", Attrib.Description)
            ' TryAdd keeps the first description when two constants share a value, so duplicate
            ' values produce a single row.
            result.TryAdd(CStr(fi.GetValue(Nothing)), description)
        Next
        Return result
    End Function

    Public Shared Function GetWebConfigData()
        Dim ds As ISH.XMLStructure.ISHDataSource = Database.m_DataSource
        Dim newTable As New DataTable
        Dim sSQL = "SELECT * FROM WebConfig"
        Return ds.RunQuery(sSQL)
    End Function

    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

End Class
