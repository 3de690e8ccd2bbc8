' Loads localization texts from the database into a grid-ready table with one row per resource key
' and one column per language, lets the user add entries, and writes edits back or exports the raw
' data as JSON. LoadLocalizations pivots the data, splits each key with SplitResourceKey into
' module, text type and identifier columns, and fills the lists the pickers bind to. OnLocalAdd
' appends rows to the same table. OnSaveConfig reads that table's pending changes, rebuilds each
' full key and writes one database row per key and language inside a transaction. Language columns
' are recognized by an extended property named by IsALanguageColumn, so every path that creates
' such a column must tag it.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.Serialization.Json
Imports System.Web.Script.Serialization
Imports System.Xml.Serialization
Imports AdminStudio.XMLStructure
Imports Ionic.Zip
Imports ISH.BLL
Imports ISH.Wpf.Common.UserSecurity
Imports Microsoft.Practices.Prism.Commands
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports ISH.PM.Runtime.ClientInterface


Public Class LocalizationViewModel
    Implements INotifyPropertyChanged

#Region "Constants"
    ''' <summary>
    ''' The same names appear literally in the row filter of OnLocalAdd, so renaming one here needs
    ''' the same change there.
    ''' </summary>
    Private Const ModuleColName As String = "Modul"
    Private Const TextTypColName As String = "TextTyp"
    Private Const KeyColName As String = "Schluessel"
#End Region

#Region "Attributes"
    ''' <summary>
    ''' LoadLocalizations only appends to the module and text type lists and never clears them, so a
    ''' reload keeps names found earlier, while the language list is cleared and rebuilt on each
    ''' load. Adding to or clearing these lists raises no change notification by itself.
    ''' </summary>
    Private m_ModulesDiscovered As New List(Of String)
    Private m_TextTypesDiscovered As New List(Of String)
    Private m_LanguagesDiscovered As New List(Of String)
    Private m_SelectedModule As String
    Private m_SelectedTextType As String
    Private m_SelectedLanguage As String
    Private m_InputtedKey As String
    Private m_InputtedResourceValue As String
    ''' <summary>
    ''' Key of the DataColumn extended property that marks a column as a language. LoadLocalizations
    ''' and OnLocalAdd set it, and OnSaveConfig writes only tagged columns, so an untagged language
    ''' column would never be saved.
    ''' </summary>
    Public IsALanguageColumn As String = "IsALangCol"
    Private m_SelectedCell As Object
#End Region

#Region "Getters & Setters"
    ''' <summary>
    ''' Identifiziert Module nach Namespace bevor der erste "$" auftritt, die der LocalisationKey werden wird.
    ''' </summary>
    Public Property ModulesDiscovered As List(Of String)
        Get
            Return m_ModulesDiscovered
        End Get
        Set(value As List(Of String))
            m_ModulesDiscovered = value
            OnPropertyChanged("ModulesDiscovered")
        End Set
    End Property
    ''' <summary>
    ''' Identifiziert EnumTypen wie OpBezeichnung zwischen "$" und "." als die TextTypen, die in Combination mit der Value des Enums in JournalDruck als LocalisationKey gesucht wird.
    ''' </summary>
    Public Property TextTypesDiscovered As List(Of String)
        Get
            Return m_TextTypesDiscovered
        End Get
        Set(value As List(Of String))
            m_TextTypesDiscovered = value
            OnPropertyChanged("TextTypesDiscovered")
        End Set
    End Property
    ''' <summary>
    ''' Identifiziert alle Spalten, die nicht unsere MetadatenSpalten sind.
    ''' sprich alle Sprachen
    ''' </summary>
    Public Property LanguagesDiscovered As List(Of String)
        Get
            Return m_LanguagesDiscovered
        End Get
        Set(value As List(Of String))
            m_LanguagesDiscovered = value
            OnPropertyChanged("LanguagesDiscovered")
        End Set
    End Property
    ''' <summary>
    ''' gewählte Sprache
    ''' </summary>
    Public Property SelectedLanguage As String
        Get
            Return m_SelectedLanguage
        End Get
        Set(value As String)
            m_SelectedLanguage = value
            OnPropertyChanged("SelectedLanguage")
        End Set
    End Property
    ''' <summary>
    ''' Gewählter TextTypen, Unterteilungselement in Modules
    ''' </summary>
    Public Property SelectedTextType As String
        Get
            Return m_SelectedTextType
        End Get
        Set(value As String)
            m_SelectedTextType = value
            OnPropertyChanged("SelectedTextType")
        End Set
    End Property
    ''' <summary>
    ''' LoadLocalizations presets this to the first discovered module through the backing field, so
    ''' that preset raises no change notification. OnLocalAdd uses the current value both for new
    ''' rows and for its duplicate check.
    ''' </summary>
    Public Property SelectedModule As String
        Get
            Return m_SelectedModule
        End Get
        Set(value As String)
            m_SelectedModule = value
            OnPropertyChanged("SelectedModule")
        End Set
    End Property
    ''' <summary>
    ''' Neuer Schlüssel, der hinzugefügt werden soll.
    ''' </summary>
    Public Property InputtedKey As String
        Get
            Return m_InputtedKey
        End Get
        Set(value As String)
            m_InputtedKey = value
            OnPropertyChanged("InputtedKey")
        End Set
    End Property
    ''' <summary>
    ''' Neuer Wert, der hinzugefügt werden soll.
    ''' </summary>
    Public Property InputtedResourceValue As String
        Get
            Return m_InputtedResourceValue
        End Get
        Set(value As String)
            m_InputtedResourceValue = value
            OnPropertyChanged("InputtedResourceValue")
        End Set
    End Property

    Private m_Localizations As DataView

    ''' <summary>
    ''' DefaultView of the pivoted table. Grid edits land in its Table, whose pending changes
    ''' OnSaveConfig reads, which is why the table must have AcceptChanges called after loading.
    ''' </summary>
    Public Property Localizations As DataView
        Get
            Return m_Localizations
        End Get
        Set(value As DataView)
            m_Localizations = value
            OnPropertyChanged("Localizations")
        End Set
    End Property

#End Region

    Public Sub New()
        ' Data is loaded before the commands are created, so the view is already filled when
        ' bindings first read it.
        LoadLocalizations()
        m_SaveConfig = New DelegateCommand(Of Object)(AddressOf OnSaveConfig, AddressOf OnCanSaveConfig)
        m_Reload = New DelegateCommand(Of Object)(AddressOf OnReload)
        m_CommandLocalAdd = New DelegateCommand(Of Object)(AddressOf OnLocalAdd)
        m_CommandExportAsJson = New DelegateCommand(Of Object)(AddressOf OnExportAsJson)
        ReloadCommands.Add(m_Reload)
    End Sub

    ''' <summary>
    ''' Lädt alle Daten aus DB/Daten-Dateien und erstellt Tabellen und Strukturen, um sie im gewünschten Format darzustellen.
    ''' </summary>
    Public Sub LoadLocalizations()
        Try
            ' The code below relies on this table having a ResourceKey column and an IsDeleted
            ' column, with every column after IsDeleted holding one language.
            Dim dt As DataTable = ISH.BLL.FMCommon.PivotTable(DBLayerLokalisierung.GetAllLocalizationData, "ResourceKey", "ResourceLanguage", "ResourceValue")
            ' Without data, an empty table of the flat shape is built. IsDeleted is its last
            ' column, so no language columns are found and only the UseAllLanguages cultures can
            ' fill the language list.
            If dt Is Nothing Then
                dt = New DataTable()

                dt.Columns.Add("ResourceLanguage", GetType(String))
                dt.Columns.Add("ResourceKey", GetType(String))
                dt.Columns.Add("ResourceValue", GetType(String))
                dt.Columns.Add("IsDeleted", GetType(Boolean))
            End If

            ' Rows added through OnLocalAdd then get False instead of DBNull, and OnSaveConfig
            ' writes that value as IsDeleted.
            dt.Columns("IsDeleted").DefaultValue = False

            LanguagesDiscovered.Clear()

            If dt IsNot Nothing Then

                ' Language columns are taken by position, meaning every column after IsDeleted.
                ' Each is tagged with the IsALanguageColumn property so that OnSaveConfig will
                ' write it.
                For i As Integer = dt.Columns.IndexOf(dt.Columns("IsDeleted")) + 1 To dt.Columns.Count - 1
                    If Not LanguagesDiscovered.Contains(dt.Columns(i).ColumnName) Then
                        LanguagesDiscovered.Add(dt.Columns(i).ColumnName)
                        dt.Columns(i).ExtendedProperties.Add(IsALanguageColumn, "")
                    End If
                Next

                ' With the setting on, every culture name is offered as a language even without a
                ' column, and OnLocalAdd creates the column when such a language is first used.
                ' The invariant culture has an empty name and is skipped.
                If My.Settings.UseAllLanguages Then
                    For Each niceCulture As CultureInfo In CultureInfo.GetCultures(CultureTypes.AllCultures)
                        If Not LanguagesDiscovered.Contains(niceCulture.Name) AndAlso (niceCulture.Name) IsNot String.Empty Then
                            LanguagesDiscovered.Add(niceCulture.Name)
                        End If
                    Next
                End If

                ' These helper columns are added after the language scan, so they stay untagged
                ' and out of the language list.
                dt.Columns.Add(ModuleColName, GetType(String))
                dt.Columns.Add(TextTypColName, GetType(String))
                dt.Columns.Add(KeyColName, GetType(String))

                For Each dr As DataRow In dt.Rows
                    Dim locKey As String = dr("ResourceKey")

                    Dim threePartKey = SplitResourceKey(locKey)
                    Dim moduleKey As String = threePartKey.Item1
                    Dim textTypeKey As String = threePartKey.Item2
                    Dim identifierKey As String = threePartKey.Item3

                    ' Keys without "$" or without "." give an empty module or text type. Such rows
                    ' keep the empty value, but it is not offered in the lists.
                    If Not ModulesDiscovered.Contains(moduleKey) AndAlso moduleKey IsNot String.Empty Then
                        ModulesDiscovered.Add(moduleKey)
                    End If

                    If Not TextTypesDiscovered.Contains(textTypeKey) AndAlso textTypeKey IsNot String.Empty Then
                        TextTypesDiscovered.Add(textTypeKey)
                    End If

                    dr(ModuleColName) = moduleKey
                    dr(TextTypColName) = textTypeKey
                    dr(KeyColName) = identifierKey

                Next

                ' Accepting here makes the split columns part of the original values. Otherwise
                ' every row would count as Modified and OnSaveConfig would rewrite all of them.
                dt.AcceptChanges()

                Localizations = dt.DefaultView
            End If

            ' Defaults go to the backing fields, so no notification is raised for them. Only the
            ' language list is announced below, because Clear and Add on the list raise nothing.
            If ModulesDiscovered.Count > 0 Then
                m_SelectedModule = ModulesDiscovered(0)
            End If

            If TextTypesDiscovered.Count > 0 Then
                m_SelectedTextType = TextTypesDiscovered(0)
            End If

            If LanguagesDiscovered.Count > 0 Then
                m_SelectedLanguage = LanguagesDiscovered(0)
            End If

            OnPropertyChanged("LanguagesDiscovered")
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(ucHistoryBereichVerwaltung), ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' "Journal.Print.OpBezeichnung$Key1" gives module "Journal.Print", text type "OpBezeichnung"
    ''' and identifier "Key1"; "Plain$X" gives empty module, text type "Plain" and identifier "X";
    ''' "Plain" and "A.B", without "$", are the identifier alone. With several "$", only the first
    ''' and last segments are used.
    ''' </summary>
    Private Function SplitResourceKey(ByVal resKey As String) As Tuple(Of String, String, String)

        Dim arrStr As String() = resKey.Split("$")
        Dim firstPart As String = arrStr.First()
        Dim identifierKey As String = arrStr.Last
        Dim moduleKey As String = ""
        Dim textTypeKey As String = ""

        ' LastIndexOf splits at the last dot only, so the module may itself contain dots.
        ' OnSaveConfig joins the parts back with "." and "$".
        If arrStr.Length > 1 AndAlso firstPart.Contains(".") Then
            moduleKey = firstPart.Substring(0, firstPart.LastIndexOf("."))
            textTypeKey = firstPart.Substring(firstPart.LastIndexOf(".") + 1)
        ElseIf arrStr.Length > 1 Then
            textTypeKey = firstPart
        End If

        Return New Tuple(Of String, String, String)(moduleKey, textTypeKey, identifierKey)
    End Function

    ''' <summary>
    ''' Reload Command, um das Laden aller Daten zu erzwingen, z.B. bei Zurückgehen im UI
    ''' </summary>
    Private m_Reload As DelegateCommand(Of Object)
    Public ReadOnly Property CommandReload As DelegateCommand(Of Object)
        Get
            Return m_Reload
        End Get
    End Property

    Public Sub OnReload()
        LoadLocalizations()
    End Sub

    ''' <summary>
    ''' Save Command, um Änderungen an Daten zurück in die DB zu übertragen.
    ''' </summary>
    Private m_SaveConfig As DelegateCommand(Of Object)
    Public ReadOnly Property CommandSave As DelegateCommand(Of Object)
        Get
            Return m_SaveConfig
        End Get
    End Property

    Private Function OnCanSaveConfig(param As Object) As Boolean
        'LIEBER IMMER SPEICHERN
        Return True
    End Function

    Public Sub OnSaveConfig()
        ' The transaction starts before any work, so both success paths commit and the catch rolls
        ' back. All writes of one save therefore commit or roll back together.
        Database.BeginTransaction()
        Try
            ' GetChanges returns Nothing when no row was added, edited or deleted since the last
            ' AcceptChanges.
            Dim changeTable As DataTable = Localizations.Table.GetChanges()
            If (changeTable IsNot Nothing AndAlso changeTable.Rows.Count > 0) Then

                For Each dr As DataRow In changeTable.Rows
                    Dim LanguageColumns As New List(Of String)
                    ' Only tagged language columns with a non-empty value are written, so clearing
                    ' a cell in the grid sends nothing for that language.
                    For Each dc As DataColumn In dr.Table.Columns
                        If (dc.ExtendedProperties.ContainsKey(IsALanguageColumn)) Then
                            Dim o As Object = dr(dc.ColumnName)
                            If (o IsNot DBNull.Value AndAlso o <> String.Empty) Then
                                LanguageColumns.Add(dc.ColumnName)
                            End If
                        End If
                    Next

                    ' Rebuilds the full key the way SplitResourceKey takes it apart: module
                    ' "Journal.Print", text type "OpBezeichnung" and key "Key1" give
                    ' "Journal.Print.OpBezeichnung$Key1".
                    Dim keyBuilder As String = ""
                    If dr(ModuleColName) IsNot "" Then
                        keyBuilder += dr(ModuleColName) + "."
                    End If
                    If dr(TextTypColName) IsNot "" Then
                        keyBuilder += dr(TextTypColName) + "$"
                    End If
                    keyBuilder += dr(KeyColName)
                    ' The row's IsDeleted value is written to every language row of this key.
                    Dim identifier = dr("IsDeleted")
                    For Each languageName As String In LanguageColumns

                        ' One database row per key and language: added grid rows are inserted,
                        ' modified ones are updated by language and key (or inserted where that
                        ' language has no row yet), and other row states write nothing.
                        Dim iManager As New InsertUpateManager(Database.m_DataSource, "dbo.LocalizationResources")

                        ' ResourceValue and IsDeleted are set for both insert and update.
                        ' Depending on the state chosen below, language and key become either
                        ' insert values or the WHERE filter.
                        iManager.AddDataParameter("ResourceValue", dr(languageName))
                        iManager.AddDataParameter("IsDeleted", identifier)
                        Dim state = dr.RowState
                        ' A language the key has no text in yet is inserted like an added row.
                        If state = DataRowState.Modified AndAlso Not DBLayerLokalisierung.DoesRowExist(keyBuilder, languageName) Then state = DataRowState.Added
                        Select Case state
                            Case DataRowState.Added
                                iManager.AddDataParameter("ResourceLanguage", languageName)
                                iManager.AddDataParameter("ResourceKey", keyBuilder)
                                iManager.PerformInsert()
                            Case DataRowState.Modified
                                iManager.AddWhereParameter("ResourceLanguage", languageName)
                                iManager.AddWhereParameter("ResourceKey", keyBuilder)
                                iManager.PerformUpdate()
                            Case Else
                        End Select
                    Next
                Next
                Database.CommitTransaction()
                MsgBox("Erfolgreich Gespeichert!", MsgBoxStyle.OkOnly, Nothing)
            Else
                Database.CommitTransaction()
                MsgBox("Keine lokalen Änderungen wurden vorgenommen, also wurde nichts gespeichert.", MsgBoxStyle.OkOnly, Nothing)
            End If
            ' Only after the commit: a rolled-back save keeps its edits pending for the next one.
            Localizations.Table.AcceptChanges()
        Catch ex As Exception
            Database.RollbackTransacion()
            ISH.LogHandler.ShowError(GetType(LocalizationViewModel), "Fehler beim Senden der Localization-Daten Aufgetreten:", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Command, um neue Einträge hinzuzufügen
    ''' </summary>
    Private m_CommandLocalAdd As DelegateCommand(Of Object)
    Public ReadOnly Property CommandLocalAdd As DelegateCommand(Of Object)
        Get
            Return m_CommandLocalAdd
        End Get
    End Property

    Public Sub OnLocalAdd()
        ' A language picked from the culture list may have no column yet. It is created and tagged
        ' here so that the new value gets saved.
        If Localizations.Table.Columns(SelectedLanguage) Is Nothing Then
            Localizations.Table.Columns.Add(SelectedLanguage, GetType(String)).ExtendedProperties.Add(IsALanguageColumn, "")
        End If
        Dim newRow As DataRow = Localizations.Table.NewRow
        newRow(ModuleColName) = SelectedModule
        newRow(TextTypColName) = SelectedTextType
        newRow(KeyColName) = InputtedKey
        newRow(SelectedLanguage) = InputtedResourceValue
        ' Doubling single quotes escapes them inside the DataTable filter literal, so the key
        ' O'Neil becomes 'O''Neil'. A row is added only when no row has the same key, module and
        ' text type.
        If (Localizations.Table.Select("Schluessel='" + Replace(InputtedKey, "'", "''") + "' AND Modul='" + Replace(SelectedModule, "'", "''") + "' AND TextTyp='" + Replace(SelectedTextType, "'", "''") + "'").Length = 0) Then
            Localizations.Table.Rows.Add(newRow)
        Else
            MsgBox("Key already exists")
        End If


        ' The language column and list entry are kept even when the key was a duplicate and no row
        ' was added.
        If Not LanguagesDiscovered.Contains(SelectedLanguage) Then
            LanguagesDiscovered.Add(SelectedLanguage)
        End If
        OnPropertyChanged("Localizations")
    End Sub

    Public ReadOnly Property CommandExportAsJson As DelegateCommand(Of Object)
        Get
            Return m_CommandExportAsJson
        End Get
    End Property

    Private m_CommandExportAsJson As DelegateCommand(Of Object)

    Public Sub OnExportAsJson()
        Try
            ' Exports the database contents as stored, in the flat key, language and value form
            ' rather than the grid table, so unsaved grid edits are not in the file.
            Dim exportTable As DataTable = DBLayerLokalisierung.GetAllLocalizationData

            Dim rkvConfigPath As String = ""
            ' RKVView holds paths separated by line breaks. The directory of the first existing
            ' one gives the AppData\Config folder proposed for saving; with none found, the dialog
            ' proposes just Localization.json.
            If (RKVView <> String.Empty) Then
                Dim configs As String() = RKVView.Split(vbCrLf.ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                For Each s As String In configs
                    If (File.Exists(s)) Then
                        rkvConfigPath = Path.Combine(Path.GetDirectoryName(s), "AppData\Config")
                        Exit For
                    End If
                Next
            End If

            Dim dialog As New System.Windows.Forms.SaveFileDialog()
            dialog.Filter = "Json Files|*.json"
            dialog.FileName = Path.Combine(rkvConfigPath, "Localization.json")
            Dim result As System.Windows.Forms.DialogResult = dialog.ShowDialog

            If result = System.Windows.Forms.DialogResult.OK Then
                ' Json.NET writes a DataTable as an array of objects, one per row, with the column
                ' names as keys.
                Dim json As String = Newtonsoft.Json.JsonConvert.SerializeObject(exportTable, Newtonsoft.Json.Formatting.Indented)
                ' An existing file is deleted before writing, and a cancelled dialog writes
                ' nothing.
                If System.IO.File.Exists(dialog.FileName) Then
                    System.IO.File.Delete(dialog.FileName)
                End If
                Using sw As StreamWriter = New StreamWriter(dialog.FileName)
                    sw.Write(json)

                End Using
            End If
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(LocalizationViewModel), "Fehler beim Exportieren der Lokalisierungsdaten." & vbCrLf & ex.Message, ex)
        End Try

    End Sub

#Region "Implémentation de l'INotifyPropertyChanged"

    ''' <summary>
    ''' Levée de l'événement
    ''' </summary>
    ''' <param name="propertyName"></param>
    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Evénement
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region
End Class
