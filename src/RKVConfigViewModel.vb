' Edits the RKVView settings: loads the known config entries from the database, marks those set in
' an RKVView.xml file found next to one of the paths in RKVView, and writes the chosen entries
' back to that file. LoadConfigData finds the file, reads its values and builds a sorted view with
' helper columns for the grid. OnSaveConfig writes the checked and previously present entries to
' the same path and then reloads. The path is kept in a Shared field, so every instance saves to
' the path found by the latest load.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.IO
Imports System.Windows.Controls.Primitives
Imports System.Xml
Imports ISH.BLL
Imports Microsoft.Practices.Prism.Commands

Public Class RKVConfigViewModel
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' LoadConfigData sets this even when the file does not exist yet, so a later save creates the
    ''' file. An empty path makes OnSaveConfig do nothing.
    ''' </summary>
    Private Shared m_RKVConfigPath As String = ""

    Private m_ConfigDefaultView As System.Data.DataView

    Public Property ConfigDefaultView As DataView
        Get
            Return m_ConfigDefaultView
        End Get
        Set(value As DataView)
            m_ConfigDefaultView = value
            OnPropertyChanged("ConfigDefaultView")
        End Set
    End Property

    Private m_Reload As DelegateCommand(Of Object)
    Public ReadOnly Property CommandReload As DelegateCommand(Of Object)
        Get
            Return m_Reload
        End Get
    End Property
    Private m_SaveConfig As DelegateCommand(Of Object)
    Public ReadOnly Property CommandSave As DelegateCommand(Of Object)
        Get
            Return m_SaveConfig
        End Get
    End Property

    Public Sub New()
        LoadConfigData()
        m_SaveConfig = New DelegateCommand(Of Object)(AddressOf OnSaveConfig)
        m_Reload = New DelegateCommand(Of Object)(AddressOf OnReload)

        ReloadCommands.Add(m_Reload)
    End Sub

    Sub LoadConfigData()
        ' The view is cleared first, so with an empty RKVView nothing is shown and OnSaveConfig
        ' returns early.
        ConfigDefaultView = Nothing

        If (RKVView <> String.Empty) Then
            Dim props As New ISH.Properties
            Try
                Dim configs As String() = RKVView.Split(vbCrLf.ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                m_RKVConfigPath = m_RKVConfigPath.Replace("& vbCrLf", "") ' etwas hässlich
                For Each s As String In configs
                    ' Only the first listed path that exists is used, and
                    ' AppData\Config\RKVView.xml is appended to its directory.
                    If (File.Exists(s)) Then
                        m_RKVConfigPath = Path.Combine(New FileInfo(s).Directory.FullName, "AppData\Config\RKVView.xml")

                        If (File.Exists(m_RKVConfigPath) = True) Then
                            Using reader As New XmlTextReader(m_RKVConfigPath)
                                ' With no XmlResolver, external DTDs and entities are not fetched
                                ' while reading.
                                reader.XmlResolver = Nothing
                                ' Reading stops at the first start element, the root, and
                                ' ReadProperties is given the reader there to read the RKVView
                                ' entries.
                                While (reader.Read)
                                    If (reader.IsStartElement) Then
                                        props.ReadProperties(reader, "RKVView")
                                        Exit While
                                    End If
                                End While
                                Exit For
                            End Using
                        Else
                            MsgBox(String.Format("Die Konfiguration ""{0}"" konnte nicht gefunden werden!", m_RKVConfigPath), MsgBoxStyle.Exclamation)
                            Exit For
                        End If
                    End If
                Next
            Catch ex As Exception
                ' After a failure, props holds only what was read before it, and the table below
                ' is still built, leaving unmatched entries unchecked.
                MsgBox("Fehler beim Laden der Config-Einträge!", MsgBoxStyle.Exclamation)
            End Try

            Dim table As DataTable = Database.GetConfigEntries()

            Dim colValue As New DataColumn("Value", GetType(String))
            colValue.DefaultValue = DBNull.Value
            Dim colDisabled As New DataColumn("Disabled", GetType(Boolean))
            colDisabled.DefaultValue = DBNull.Value
            Dim colChecked As New DataColumn("Checked", GetType(Boolean))
            colChecked.DefaultValue = False
            Dim colWholeName As New DataColumn("WholeName", GetType(String))
            Dim colPluginName As New DataColumn("PluginName", GetType(String))
            Dim colPropertyName As New DataColumn("PropertyName", GetType(String))

            table.Columns.Add(colValue)
            table.Columns.Add(colDisabled)
            table.Columns.Add(colChecked)
            table.Columns.Add(colWholeName)
            table.Columns.Add(colPluginName)
            table.Columns.Add(colPropertyName)

            For Each r As DataRow In table.Rows
                For Each key As String In props.Elements
                    ' Names are matched case-insensitively. A found value checks the row and a
                    ' Nothing value marks it disabled, while rows not in the file keep Disabled as
                    ' DBNull and Checked as False.
                    If (r("Name").ToString.ToLower = key.ToLower) Then
                        Dim v As Object = props.Get(key)
                        r("Value") = v
                        r("Checked") = (v IsNot Nothing)
                        r("Disabled") = (v Is Nothing)
                        Exit For
                    End If
                Next
                r("WholeName") = r("Name")
                ' WholeName keeps the full name for saving, while Name is cut to plugin and
                ' property. For example, "RKVView.Plugin.Prop.Extra" gives PluginName "Plugin",
                ' PropertyName "Prop" and Name "Plugin.Prop".
                Dim s() As String = r("Name").ToString.Replace("RKVView.", "").Split(".")
                r("PluginName") = s(0)
                If (s.Count > 1) Then
                    r("PropertyName") = s(1)
                    r("Name") = s(0) & "." & s(1)
                Else
                    r("Name") = s(0)
                End If
            Next

            ' Accepting makes the filled-in columns the original values, so only user edits show
            ' as changes.
            table.AcceptChanges()
            ConfigDefaultView = table.DefaultView
            ConfigDefaultView.Sort = "PluginName, PropertyName"
        End If
    End Sub

    Public Sub OnSaveConfig()
        If (ConfigDefaultView Is Nothing OrElse m_RKVConfigPath = String.Empty) Then
            Return
        End If
        Dim changes As DataTable = ConfigDefaultView.Table.Clone

        For Each r As DataRow In ConfigDefaultView.Table.Rows
            ' Checked rows are kept, and so are unchecked rows whose Disabled is not DBNull, which
            ' are the entries matched in the file. Rows never in the file and left unchecked are
            ' dropped.
            If (r("Checked") = True) Then
                changes.ImportRow(r)
            ElseIf (Not IsDBNull(r("Disabled")) AndAlso r("Checked") = False) Then
                If (r("Disabled") = True OrElse r("Disabled") = False) Then
                    changes.ImportRow(r)
                End If
            End If
        Next

        Dim setts As New XmlWriterSettings
        setts.Indent = True

        ' The whole file is rewritten, checked entries first, each as an element named by
        ' WholeName with a value attribute. Unchecked entries get Enabled="False".
        Using writer As XmlWriter = XmlWriter.Create(m_RKVConfigPath, setts)
            writer.WriteStartDocument()
            writer.WriteStartElement("RKVView")
            For Each r As DataRow In changes.Select("", "Checked desc,WholeName")
                writer.WriteStartElement(r("WholeName").ToString)
                writer.WriteAttributeString("value", r("Value").ToString)
                If r("Checked") = False Then
                    writer.WriteAttributeString("Enabled", "False")
                End If
                writer.WriteEndElement()
            Next
            writer.WriteEndElement()
            writer.WriteEndDocument()
            writer.Close()
        End Using
        ' Reloading reads the written file back, so the grid shows what was saved.
        LoadConfigData()
    End Sub
    Public Sub OnReload()
        LoadConfigData()
    End Sub

    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
