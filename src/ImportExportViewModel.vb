Imports ISH.BLL.Documents
Imports System.ComponentModel
Imports Ionic.Zip
Imports ISH.XMLStructure
Imports Microsoft.Practices.Prism.Commands

''' <summary>
''' View model for an import/export screen. It loads configuration tables from the database into the
''' E- DataSets, where the user ticks rows through a Checked column. RowChanged handlers carry each
''' tick over to dependent rows. Export writes the ticked rows and an Info table as zipped XML.
''' Import reads such a file into the I- DataSets and writes them to the database in one
''' transaction.
''' </summary>
Public Class ImportExportViewModel
    Implements INotifyPropertyChanged

#Region "Fields"

    ''' <summary>
    ''' Name of the table holding the export's UID and creation time. GetExportInfoTable writes it,
    ''' and LoadImportData rejects any file that lacks this table or has no row in it.
    ''' </summary>
    Public Const ExportInfoTableName As String = "Info"

    ''' <summary>
    ''' Source recorded with Database.SetImport after a successful import. LoadFile stores the local
    ''' path. OnLoadCloud stores the cloud URL, the document name with its extension and the
    ''' document id, joined by semicolons.
    ''' </summary>
    Private m_ImportFile As String

    ''' <summary>
    ''' UID from the Info row of the loaded file, set only once the file has passed the IsImported
    ''' check. It is reset after a successful import, so CanExecute of the Import command turns off
    ''' again.
    ''' </summary>
    Private m_ImportExportUid As Guid?
    ''' <summary>
    ''' Creation time from the same Info row, stored with the UID when the import is recorded.
    ''' </summary>
    Private m_ImportExporDate As Date?

    Private m_ImpExpDatenstand As Date
    ''' <summary>
    ''' Time the E- DataSets were last loaded from the database. LoadDataFromDB sets it through the
    ''' ImpExpDatenstandDate property.
    ''' </summary>
    Private m_ImpExpDatenstandDate As Date

    ''' <summary>
    ''' All command fields are created once in the constructor. Their Can- delegates decide whether
    ''' the bound controls are enabled.
    ''' </summary>
    Private m_CommandExport As DelegateCommand(Of Object)
    Private m_CommandCloudExport As DelegateCommand(Of Object)
    Private m_CommandReload As DelegateCommand(Of Object)
    Private m_CommandLoadFile As DelegateCommand(Of Object)
    Private m_CommandLoadCloud As DelegateCommand(Of Object)
    Private m_CommandImport As DelegateCommand(Of Object)
    Private m_CommandSelectAllTypes As DelegateCommand(Of Object)
    Private m_CommandSelectAll As DelegateCommand(Of Object)
    Private m_CommandInvertSelect As DelegateCommand(Of Object)
    Private m_CommandSort As DelegateCommand(Of Object)

#End Region

#Region "Properties"
    ''' <summary>
    ''' E- properties hold export data read from the database and I- properties hold data read from
    ''' an import file. Each setter raises PropertyChanged, so bound views rebind when a whole
    ''' DataSet is replaced rather than edited.
    ''' </summary>
    Public Property EDOXDataSet As DataSet
        Get
            Return m_EDOXDataSet
        End Get
        Set(value As DataSet)
            m_EDOXDataSet = value
            OnPropertyChanged("EDOXDataSet")
        End Set
    End Property

    Public Property IDOXDataSet As DataSet
        Get
            Return m_IDOXDataSet
        End Get
        Set(value As DataSet)
            m_IDOXDataSet = value
            OnPropertyChanged("IDOXDataSet")
        End Set
    End Property

    Public Property EATVDataSet As DataSet
        Get
            Return m_EATVDataSet
        End Get
        Set(value As DataSet)
            m_EATVDataSet = value
            OnPropertyChanged("EATVDataSet")
        End Set
    End Property

    Public Property IATVDataSet As DataSet
        Get
            Return m_IATVDataSet
        End Get
        Set(value As DataSet)
            m_IATVDataSet = value
            OnPropertyChanged("IATVDataSet")
        End Set
    End Property

    Public Property EDOXTemplTreeDataSet As DataSet
        Get
            Return m_EDOXTemplTreeDataSet
        End Get
        Set(value As DataSet)
            m_EDOXTemplTreeDataSet = value
            OnPropertyChanged("EDOXTemplTreeDataSet")
        End Set
    End Property

    Public Property IDOXTemplTreeDataSet As DataSet
        Get
            Return m_IDOXTemplTreeDataSet
        End Get
        Set(value As DataSet)
            m_IDOXTemplTreeDataSet = value
            OnPropertyChanged("IDOXTemplTreeDataSet")
        End Set
    End Property

    Public Property ELocalizationDataSet As DataSet
        Get
            Return m_ELocalizationDataSet
        End Get
        Set(value As DataSet)
            m_ELocalizationDataSet = value
            OnPropertyChanged("ELocalizationDataSet")
        End Set
    End Property

    Public Property ILocalizationDataSet As DataSet
        Get
            Return m_ILocalizationDataSet
        End Get
        Set(value As DataSet)
            m_ILocalizationDataSet = value
            OnPropertyChanged("ILocalizationDataSet")
        End Set
    End Property

    Public Property EDOXElementsDataSet As DataSet
        Get
            Return m_EDOXElementsDataSet
        End Get
        Set(value As DataSet)
            m_EDOXElementsDataSet = value
            OnPropertyChanged("EDOXElementsDataSet")
        End Set
    End Property

    Public Property IDOXElementsDataSet As DataSet
        Get
            Return m_IDOXElementsDataSet
        End Get
        Set(value As DataSet)
            m_IDOXElementsDataSet = value
            OnPropertyChanged("IDOXElementsDataSet")
        End Set
    End Property

    ''' <summary>
    ''' Passed to DBLayerDOX.Import and DBLayerLokalisierung.Import in OnImport.
    ''' </summary>
    Public Property IsOverWriteSettingsEnabled As Boolean
    ''' <summary>
    ''' Passed to DBLayerDOX.ImportTempl in OnImport.
    ''' </summary>
    Public Property IsUpdateContinueOnExceededEnabled As Boolean

    Public ReadOnly Property CommandExport As DelegateCommand(Of Object)
        Get
            Return m_CommandExport
        End Get
    End Property

    Public ReadOnly Property CommandCloudExport As DelegateCommand(Of Object)
        Get
            Return m_CommandCloudExport
        End Get
    End Property

    Public ReadOnly Property CommandReload As DelegateCommand(Of Object)
        Get
            Return m_CommandReload
        End Get
    End Property

    Public ReadOnly Property CommandLoadFile As DelegateCommand(Of Object)
        Get
            Return m_CommandLoadFile
        End Get
    End Property

    Public ReadOnly Property CommandLoadCloud As DelegateCommand(Of Object)
        Get
            Return m_CommandLoadCloud
        End Get
    End Property

    Public ReadOnly Property CommandImport As DelegateCommand(Of Object)
        Get
            Return m_CommandImport
        End Get
    End Property

    Public ReadOnly Property CommandSelectAllTypes As DelegateCommand(Of Object)
        Get
            Return m_CommandSelectAllTypes
        End Get
    End Property

    Public ReadOnly Property CommandSelectAll As DelegateCommand(Of Object)
        Get
            Return m_CommandSelectAll
        End Get
    End Property

    Public ReadOnly Property CommandInvertSelect As DelegateCommand(Of Object)
        Get
            Return m_CommandInvertSelect
        End Get
    End Property

    Public ReadOnly Property CommandSort As DelegateCommand(Of Object)
        Get
            Return m_CommandSort
        End Get
    End Property

    ''' <summary>
    ''' Display text of the load time, day.month.year followed by 24-hour hours:minutes.
    ''' </summary>
    Public ReadOnly Property ImpExpDatenstand As String
        Get
            Return m_ImpExpDatenstandDate.ToString("dd.MM.yyyy HH:mm")
        End Get
    End Property

    ''' <summary>
    ''' The setter also announces ImpExpDatenstand, because that read-only string is derived from
    ''' this value and would otherwise stay stale.
    ''' </summary>
    Public Property ImpExpDatenstandDate As Date
        Get
            Return m_ImpExpDatenstandDate
        End Get
        Set(value As Date)
            m_ImpExpDatenstandDate = value
            OnPropertyChanged("ImpExpDatenstandDate")
            OnPropertyChanged("ImpExpDatenstand")
        End Set
    End Property
#End Region

    ''' <summary>
    ''' OnReload raises these two events around LoadDataFromDB, so listeners can react before and
    ''' after every E- DataSet is replaced.
    ''' </summary>
    Public Event BeforeReload()
    Public Event AfterReload()

    ''' <summary>
    ''' Maps TYPE_UID to its DOX_TYPE_FIELDS rows. BuildCache fills it, and TYPEChanged reads it
    ''' instead of running a Select for each change.
    ''' </summary>
    Private m_TypeFieldRows As New Dictionary(Of Guid, List(Of DataRow))
    ''' <summary>
    ''' Maps a parsed XID to its OTYP_TREE rows in DOX_IMAGES_ASSIGN. Rows whose XID is not GUID
    ''' text are grouped under Guid.Empty.
    ''' </summary>
    Private m_TypeImageRows As New Dictionary(Of Guid, List(Of DataRow))
    ''' <summary>
    ''' Maps TYPE_UID to its DOX_TYPES rows. SEC_ASSIGNChanged uses it for type assignments (XID 4).
    ''' </summary>
    Private m_TypeTypesRows As New Dictionary(Of Guid, List(Of DataRow))

    ''' <summary>
    ''' While this is False, TYPE_GROUPChanged does not push a group's tick to every type in the
    ''' group. TYPEChanged and SEC_ASSIGNChanged clear it while they set a group row. Ticking one
    ''' type therefore ticks its group without also ticking all sibling types.
    ''' </summary>
    Private m_AllowWholeGroup As Boolean = True

    Public Sub New()
        ' Runs before the commands are built, so the data is present by the time bindings first
        ' query them.
        LoadDataFromDB()

        m_CommandExport = New DelegateCommand(Of Object)(AddressOf OnExport, AddressOf OnCanExport)
        m_CommandCloudExport = New DelegateCommand(Of Object)(AddressOf OnCloudExport, AddressOf OnCanExport)
        m_CommandReload = New DelegateCommand(Of Object)(AddressOf OnReload)
        m_CommandLoadFile = New DelegateCommand(Of Object)(AddressOf OnLoadFile)
        m_CommandLoadCloud = New DelegateCommand(Of Object)(AddressOf OnLoadCloud)
        m_CommandImport = New DelegateCommand(Of Object)(AddressOf OnImport, AddressOf OnCanImport)
        m_CommandSelectAllTypes = New DelegateCommand(Of Object)(AddressOf OnSelectAllTypes, AddressOf OnCanSelectAllTypes)
        m_CommandSelectAll = New DelegateCommand(Of Object)(AddressOf OnSelectAll, AddressOf OnCanSelectAll)
        m_CommandInvertSelect = New DelegateCommand(Of Object)(AddressOf OnInvertSelect, AddressOf OnCanInvertSelect)
        m_CommandSort = New DelegateCommand(Of Object)(AddressOf OnSortAll, AddressOf OnCanSortAll)

        ReloadCommands.Add(m_CommandReload)
        ' Each tick raises PropertyChanged for ImpExpDatenstandDate although the value is
        ' unchanged. Bindings on it are therefore re-evaluated once per second as the load time
        ' ages.
        Dim oTimer As New Windows.Threading.DispatcherTimer
        AddHandler oTimer.Tick, AddressOf DateColorHelper
        oTimer.Interval = New TimeSpan(0, 0, 1)
        oTimer.Start()

    End Sub

    ''' <summary>
    ''' Loads the five export DataSets, then BuildCache, which must come after LoadDOXData because
    ''' it indexes rows of DOX_TYPES, DOX_TYPE_FIELDS and DOX_IMAGES_ASSIGN. The load time is
    ''' stamped last. An exception is shown through LogHandler and skips the remaining steps. The
    ''' time then keeps its previous value, while the DataSets loaded before the failure are already
    ''' new.
    ''' </summary>
    Private Sub LoadDataFromDB()
        Try
            LoadDOXData()
            LoadDOXTemplTreeData()
            LoadDOXElementsData()
            LoadATVData()
            LoadLocalizationData()

            BuildCache()

            ImpExpDatenstandDate = Now
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(ImportExportViewModel), ex.Message, ex)
        End Try
    End Sub

    Private m_EDOXDataSet As DataSet
    Private m_IDOXDataSet As DataSet
    Private m_EATVDataSet As DataSet
    Private m_IATVDataSet As DataSet
    Private m_EDOXTemplTreeDataSet As DataSet
    Private m_IDOXTemplTreeDataSet As DataSet
    Private m_ELocalizationDataSet As DataSet = New DataSet
    Private m_ILocalizationDataSet As DataSet = New DataSet
    Private m_EDOXElementsDataSet As DataSet
    Private m_IDOXElementsDataSet As DataSet

    ''' <summary>
    ''' Reads each DOX table for export, hooks cascade handlers on five of them and gathers them in
    ''' a DataSet named DOXExport. Every name gets the prefix "DOX_", so TYPES becomes DOX_TYPES.
    ''' That prefix is what the handlers look up and what LoadImportData routes on.
    ''' </summary>
    Private Sub LoadDOXData()
        Dim oExportDOXDataSet As New DataSet("DOXExport")
        Dim oAPPSPACES As DataTable = DBLayerDOX.SelectAPPSPACESForExport
        Dim oSettings As DataTable = DBLayerDOX.SelectSettingsForExport
        Dim oSEC_ASSIGN As DataTable = DBLayerDOX.SelectSEC_ASSIGNForExport
        Dim oTYPE_EDITS As DataTable = DBLayerDOX.SelectTYPE_EDITSForExport
        Dim oTYPE_TABLE_FIELDS As DataTable = DBLayerDOX.SelectTYPE_TABLE_FIELDSForExport
        Dim oTYPE_FIELDS As DataTable = Nothing
        ' TYPE_FIELDS is read only when TYPE_TABLE_FIELDS has no rows. TYPE_TABLE_FIELDS is still
        ' added if it has columns, so both tables can be present together. BuildCache and
        ' TYPEChanged check for each table before using it.
        If oTYPE_TABLE_FIELDS.Rows.Count = 0 Then oTYPE_FIELDS = DBLayerDOX.SelectTYPE_FIELDSForExport
        Dim oPIDX_ASSIGN_TYPES As DataTable = DBLayerDOX.SelectPIDX_ASSIGN_TYPESForExport
        Dim oTYPES As DataTable = DBLayerDOX.SelectTYPESForExport
        Dim oTYPE_GROUPS As DataTable = DBLayerDOX.SelectTYPE_GROUPSForExport
        Dim oIMAGES_ASSIGN As DataTable = DBLayerDOX.SelectIMAGES_ASSIGNForExport
        Dim oIMAGES As DataTable = DBLayerDOX.SelectIMAGESForExport
        Dim oLOOKUP_VALUES As DataTable = DBLayerDOX.SelectLookUp_ValuesForExport

        ' These handlers also fire when other handlers set rows, so ticks travel along chains: an
        ' app space sets its SEC_ASSIGN rows, those set types, and types set edits, groups, fields
        ' and images. Every handler writes a row only when its Checked differs from the source
        ' value. That check stops linked handlers, such as SEC_ASSIGN and APPSPACES, from calling
        ' each other forever.
        AddHandler oAPPSPACES.RowChanged, AddressOf APPSPACEChanged
        AddHandler oSEC_ASSIGN.RowChanged, AddressOf SEC_ASSIGNChanged
        AddHandler oTYPES.RowChanged, AddressOf TYPEChanged
        AddHandler oTYPE_GROUPS.RowChanged, AddressOf TYPE_GROUPChanged
        AddHandler oIMAGES_ASSIGN.RowChanged, AddressOf IMAGES_ASSIGNChanged

        oExportDOXDataSet.Tables.Add(oAPPSPACES)
        oExportDOXDataSet.Tables.Add(oSettings)
        oExportDOXDataSet.Tables.Add(oSEC_ASSIGN)
        oExportDOXDataSet.Tables.Add(oTYPE_EDITS)
        oExportDOXDataSet.Tables.Add(oTYPES)
        If oTYPE_FIELDS IsNot Nothing Then oExportDOXDataSet.Tables.Add(oTYPE_FIELDS)
        If oTYPE_TABLE_FIELDS.Columns.Count > 0 Then oExportDOXDataSet.Tables.Add(oTYPE_TABLE_FIELDS)
        oExportDOXDataSet.Tables.Add(oTYPE_GROUPS)
        oExportDOXDataSet.Tables.Add(oIMAGES_ASSIGN)
        oExportDOXDataSet.Tables.Add(oIMAGES)
        oExportDOXDataSet.Tables.Add(oPIDX_ASSIGN_TYPES)
        oExportDOXDataSet.Tables.Add(oLOOKUP_VALUES)


        ' Done after all the Adds, so the prefix covers every table in the set, including
        ' TYPE_FIELDS or TYPE_TABLE_FIELDS when present.
        For Each table As DataTable In oExportDOXDataSet.Tables
            table.TableName = "DOX_" & table.TableName
        Next

        EDOXDataSet = oExportDOXDataSet
    End Sub

    ''' <summary>
    ''' The template tree tables keep the names returned by DBLayerDOX. They are later looked up as
    ''' DOT_Vorlagenbaum, DOT_PIDX and DOT_Wartungsdefinitionen, and LoadImportData routes them by
    ''' the "DOT_" prefix. Only the root node table gets a handler, because
    ''' DOXTemplateRootNodeChanged sets the node rows directly.
    ''' </summary>
    Private Sub LoadDOXTemplTreeData()
        Dim oExportDOXTemplTreeDataSet As New DataSet("DOXTemplTreeExport")
        Dim oTemplates As DataTable = DBLayerDOX.SelectTemplateRootNodesForExport()
        AddHandler oTemplates.RowChanged, AddressOf DOXTemplateRootNodeChanged
        oExportDOXTemplTreeDataSet.Tables.Add(oTemplates)
        Dim oTemplateNodes As DataTable = DBLayerDOX.SelectTemplateNodesForExport()
        oExportDOXTemplTreeDataSet.Tables.Add(oTemplateNodes)
        Dim oTemplatesAssignedMTs As DataTable = DBLayerDOX.SelectTemplateAssignedMTsForExport()
        oExportDOXTemplTreeDataSet.Tables.Add(oTemplatesAssignedMTs)
        Dim oMT_Types_Grundlagen As DataTable = DBLayerDOX.SelectMT_Types_GrundlagenForExport()
        oExportDOXTemplTreeDataSet.Tables.Add(oMT_Types_Grundlagen)
        Dim oMATRIX_ASSIGN As DataTable = DBLayerDOX.SelectMatrixAssignForExport()
        oExportDOXTemplTreeDataSet.Tables.Add(oMATRIX_ASSIGN)
        EDOXTemplTreeDataSet = oExportDOXTemplTreeDataSet
    End Sub

    ''' <summary>
    ''' No prefix is added here. The table is looked up as DOXElements_PIDX, and on import it is
    ''' routed by the "DOXElements_" prefix.
    ''' </summary>
    Private Sub LoadDOXElementsData()
        Dim oExportDOXElementsDataSet As New DataSet("DOXElementsExport")
        Dim oDOXElementsPidx As DataTable = DBLayerDOX.SelectDOXElementsPidxForExport()
        AddHandler oDOXElementsPidx.RowChanged, AddressOf EDOXElements_PIDX_Changed
        oExportDOXElementsDataSet.Tables.Add(oDOXElementsPidx)

        EDOXElementsDataSet = oExportDOXElementsDataSet
    End Sub

    ''' <summary>
    ''' Tables get the prefix "ATV_" on top of their own names. The handlers therefore look up
    ''' doubled names such as ATV_ATV_BEREICH_ASSIGN and ATV_ATV_EDIT.
    ''' </summary>
    Private Sub LoadATVData()
        Dim oExportATVDataSet As New DataSet("ATVExport")
        Dim oATV_BEREICH As DataTable = DBLayerATV.SelectBereicheForExport
        Dim oATV_EDIT As DataTable = DBLayerATV.SelectBereichEditForExport
        Dim oATV_BEREICH_ASSIGN As DataTable = DBLayerATV.SelectBereichAssignForExport
        Dim oATV_COLUMNS As DataTable = DBLayerATV.SelectColumnsForExport
        Dim oATV_STATUS As DataTable = DBLayerATV.SelectStatusForExport
        Dim oATV_KATEGORIE As DataTable = DBLayerATV.SelectKategorienForExport

        AddHandler oATV_BEREICH.RowChanged, AddressOf BereichChanged
        AddHandler oATV_BEREICH_ASSIGN.RowChanged, AddressOf BereichAssignChanged

        oExportATVDataSet.Tables.Add(oATV_BEREICH)
        oExportATVDataSet.Tables.Add(oATV_EDIT)
        oExportATVDataSet.Tables.Add(oATV_BEREICH_ASSIGN)
        oExportATVDataSet.Tables.Add(oATV_COLUMNS)
        oExportATVDataSet.Tables.Add(oATV_STATUS)
        oExportATVDataSet.Tables.Add(oATV_KATEGORIE)

        For Each table As DataTable In oExportATVDataSet.Tables
            table.TableName = "ATV_" & table.TableName
        Next

        EATVDataSet = oExportATVDataSet
    End Sub

    Private Sub LoadLocalizationData()
        Dim oExportLocDataSet As New DataSet("LocalizationExport")
        Dim oLocData As DataTable = DBLayerLokalisierung.GetAllLocalizationData
        ' The Checked column is added here and every row is set to an explicit False. Each
        ' localization row thus starts unticked with a Boolean value rather than DBNull.
        oLocData.Columns.Add("Checked", GetType(Boolean))
        oLocData.TableName = "LocalizationData"
        For Each row As DataRow In oLocData.Rows
            row("Checked") = False
        Next


        oExportLocDataSet.Tables.Add(oLocData)

        ' Gives "LOC_LocalizationData", the prefix LoadImportData routes on and OnImport strips
        ' again.
        For Each table As DataTable In oExportLocDataSet.Tables
            table.TableName = "LOC_" & table.TableName
        Next

        ELocalizationDataSet = oExportLocDataSet
    End Sub

    'Baut einen Cache Dictionary auf für die schnellere Auflistung der zu importierenden Datensätze
    Private Sub BuildCache()
        m_TypeFieldRows.Clear()
        m_TypeImageRows.Clear()
        m_TypeTypesRows.Clear()

        'Typen
        Dim typeRows = (From row As DataRow In EDOXDataSet.Tables("DOX_TYPES").Rows Select row Group By typeUid = New Guid(row("TYPE_UID").ToString()) Into g = Group)
        For Each typeRow In typeRows
            m_TypeTypesRows.Add(typeRow.typeUid, typeRow.g.ToList)
        Next

        'TypeFields
        If EDOXDataSet.Tables.Contains("DOX_TYPE_FIELDS") Then
            Dim typeFieldRows = (From row As DataRow In EDOXDataSet.Tables("DOX_TYPE_FIELDS").Rows Select row Group By typeUid = New Guid(row("TYPE_UID").ToString()) Into g = Group)
            For Each typeFieldRow In typeFieldRows
                m_TypeFieldRows.Add(typeFieldRow.typeUid, typeFieldRow.g.ToList)
            Next
        End If

        'TypeImageAssign
        Dim typeImageRows = (From row As DataRow In EDOXDataSet.Tables("DOX_IMAGES_ASSIGN").Rows Where row("XKEY") = "OTYP_TREE" Select row Group By typeUid = If(Guid.TryParse(row("XID").ToString(), New Guid), New Guid(row("XID").ToString()), Guid.Empty) Into g = Group)
        For Each typeImageRow In typeImageRows
            m_TypeImageRows.Add(typeImageRow.typeUid, typeImageRow.g.ToList)
        Next


    End Sub

    ''' <summary>
    ''' Clears all import state first, so a missing, unreadable or rejected file leaves nothing to
    ''' import. A .xml file is read directly, and a .zip file only when it holds exactly one entry.
    ''' Any other extension leaves an empty DataSet, which LoadImportData rejects for lacking an
    ''' export ID. A missing file leaves oDataSet as Nothing, and LoadImportData then only refreshes
    ''' the Import command.
    ''' </summary>
    Private Sub LoadFile(ByVal file As String)
        Dim oDataSet As DataSet = Nothing
        IDOXDataSet = Nothing
        IATVDataSet = Nothing
        IDOXTemplTreeDataSet = Nothing
        ILocalizationDataSet = Nothing
        IDOXElementsDataSet = Nothing
        m_ImportExportUid = Nothing
        m_ImportExporDate = Nothing
        m_ImportFile = Nothing

        If IO.File.Exists(file) Then
            Try
                Dim oExtension As String = IO.Path.GetExtension(file).ToLower
                oDataSet = New DataSet
                If oExtension = ".xml" Then
                    oDataSet.ReadXml(file)
                ElseIf oExtension = ".zip" Then
                    Using oFile As ZipFile = ZipFile.Read(file)
                    ' A zip with several entries, or none, shows the invalid-file message. The
                    ' empty DataSet then also gets the missing-export-ID message from
                    ' LoadImportData.
                    If oFile.Entries.Count = 1 Then
                        Using oMemoryStream = New IO.MemoryStream()
                            oFile.Entries(0).Extract(oMemoryStream)
                            ' Extract leaves the stream positioned at its end, so it is rewound
                            ' before ReadXml.
                            oMemoryStream.Position = 0
                            oDataSet.ReadXml(oMemoryStream)
                        End Using
                    Else
                        MsgBox("Die angegebene Datei ist ungültig.", MsgBoxStyle.Critical)
                    End If
                    End Using

                End If
            Catch ex As Exception
                oDataSet = Nothing
                MsgBox("Die angegebene Datei ist ungültig.", MsgBoxStyle.Critical)
            End Try
        End If

        LoadImportData(oDataSet, file)
    End Sub

    ''' <summary>
    ''' Loads a file and imports it straight away, without asking the user. OnImport runs whatever
    ''' the load outcome. With nothing loaded, its Copy calls fail inside its Try, which rolls the
    ''' transaction back and shows the error.
    ''' </summary>
    Public Sub Import(ByVal file As String)
        LoadFile(file)
        OnImport(Nothing)
    End Sub

    ''' <summary>
    ''' Builds a one-row table with a new GUID and the current time. The GUID identifies this
    ''' export, so Database.IsImported can later refuse the same file a second time.
    ''' </summary>
    Private Function GetExportInfoTable() As DataTable
        Dim oTable As New DataTable(ExportInfoTableName)
        oTable.Columns.Add("UID", GetType(Guid))
        oTable.Columns.Add("CRDAT", GetType(Date))
        Dim oRow As DataRow = oTable.NewRow
        oRow("UID") = Guid.NewGuid
        oRow("CRDAT") = Now
        oTable.Rows.Add(oRow)

        Return oTable
    End Function

    ''' <summary>
    ''' Copies every table of the five E- DataSets into one set, so the filtering below does not
    ''' touch the bound data. It removes unticked rows and the Checked column, adds the Info table,
    ''' narrows the DOX tables to the ticked template roots and appends element documents. Every
    ''' copied table must have a Checked column, or Columns.Remove throws.
    ''' </summary>
    Private Function GetExportData() As DataSet
        Dim exportDataSet As New DataSet

        'Copy DataSet for export
        For Each table As DataTable In EDOXDataSet.Tables
            exportDataSet.Tables.Add(table.Copy)
        Next
        For Each table As DataTable In EATVDataSet.Tables
            exportDataSet.Tables.Add(table.Copy)
        Next
        For Each table As DataTable In EDOXTemplTreeDataSet.Tables
            exportDataSet.Tables.Add(table.Copy)
        Next
        For Each table As DataTable In EDOXElementsDataSet.Tables
            exportDataSet.Tables.Add(table.Copy)
        Next
        For Each table As DataTable In ELocalizationDataSet.Tables
            exportDataSet.Tables.Add(table.Copy)
        Next


        'remove all rows where CheckBox are not checked
        For Each table As DataTable In exportDataSet.Tables
            ' Select returns an array, so removing rows while looping over it is allowed. Rows
            ' whose Checked is DBNull do not match "Checked = 0" and are kept.
            For Each row As DataRow In table.Select("Checked = 0")
                table.Rows.Remove(row)
            Next
            table.Columns.Remove("Checked")
            table.AcceptChanges()
        Next

        'Add Export Info
        exportDataSet.Tables.Add(GetExportInfoTable)

        ' Must follow the unticked-row removal. DOT_Vorlagenbaum then holds only ticked roots, and
        ' those alone decide which groups, types and edits remain.
        GetExportData_DoxTemplates(exportDataSet)
        GetExportData_DoxElements(exportDataSet)

        Return exportDataSet
    End Function

    ''' <summary>
    ''' Builds a LIKE condition from the HIDs of the ticked template roots. The first HID becomes "
    ''' 'H1%'" and each further one adds " OR p.HID like 'H2%'". With two roots the query reads
    ''' "p.HID like 'H1%' OR p.HID like 'H2%'". Quotes in an HID are doubled for the SQL literal.
    ''' With no ticked root the string stays empty and the DOX tables are exported unnarrowed.
    ''' </summary>
    Private Sub GetExportData_DoxTemplates(ByVal exportDataSet As DataSet)
        Dim markedNodes = ""
        For Each row As DataRow In exportDataSet.Tables("DOT_Vorlagenbaum").Rows
            If markedNodes <> "" Then
                markedNodes &= " OR p.HID like '" & row("HID").ToString().Replace("'", "''") & "%'"
            Else
                markedNodes &= " '" & row("HID").ToString().Replace("'", "''") & "%'"
            End If
        Next

        If markedNodes <> String.Empty Then
            ' A recursive CTE. It starts from the groups of types that have a PIDX node under a
            ' marked root, then follows REF_GROUP_UID to add each referenced group, and that
            ' group's reference in turn. DISTINCT drops groups reached by several paths.
            Dim SQL As String = "WITH CTEGROUPS AS
                        (

                        select * from ISH_DOX.TYPE_GROUPS g
                        where g.GROUP_UID in
                        (
                            select GROUP_UID from ISH_DOX.PIDX p
                            inner join ISH_DOX.TYPES t on p.TYPE_UID = t.TYPE_UID
                            where p.HID like " & markedNodes & " 
                        )
                        UNION ALL


                        select g1.* from ISH_DOX.TYPE_GROUPS g1
                        inner join CTEGROUPS g on g1.GROUP_UID = g.REF_GROUP_UID
                        )
                        SELECT distinct * FROM CTEGROUPS"

            Dim dt = Database.m_DataSource.RunQuery(SQL)
            Dim dtTypeGroups = exportDataSet.Tables("DOX_TYPE_GROUPS")
            ' Deletes each exported group the CTE did not reach. After the earlier AcceptChanges
            ' the rows are Unchanged, so Delete only marks them and leaves the Rows collection
            ' intact during the loop. AcceptChanges below then removes them.
            For Each rowTypeGroup As DataRow In dtTypeGroups.Rows
                Dim RowFound = False
                For Each dtrow As DataRow In dt.Rows

                    If dtrow("Group_UID") = rowTypeGroup("Group_UID") Then
                        RowFound = True
                        Exit For
                    End If
                Next

                If RowFound = False Then
                    rowTypeGroup.Delete()
                End If
            Next
            dtTypeGroups.AcceptChanges()

            Dim dataTable = exportDataSet.Tables("DOX_SEC_ASSIGN")
            ' Assignment rows with XID 5, the group case in SEC_ASSIGNChanged, are kept only if
            ' id1 names a reached group. Both sides are compared as lower-case text, so a Guid
            ' value and a string holding the same UID match.
            For Each rowsec_Assign As DataRow In dataTable.Select("XID=5")
                Dim RowFound = False
                For Each dtrow As DataRow In dt.Rows

                    If dtrow("Group_UID").ToString.ToLower = rowsec_Assign("id1").ToString.ToLower Then
                        RowFound = True
                        Exit For
                    End If
                Next

                If RowFound = False Then
                    rowsec_Assign.Delete()
                End If
            Next
            dataTable.AcceptChanges()


            ' Lists each type under the marked roots with the edit UID from TYPES and the one from
            ' TYPE_EDITS. The left joins keep a type that has neither, with nulls in both columns.
            SQL = "SELECT distinct p.TYPE_UID, t.EDIT_UID [T_EDIT_UID], e.EDIT_UID [E_EDIT_UID] from ISH_DOX.PIDX p 
                    left join ISH_DOX.TYPES t on p.TYPE_UID = t.TYPE_UID
                    left join ISH_DOX.TYPE_EDITS e on p.TYPE_UID = e.TYPE_UID
                    where p.HID like " & markedNodes
            Dim oTypes = Database.m_DataSource.RunQuery(SQL)

            Dim exportDataSetTable = exportDataSet.Tables("DOX_TYPES")
            ' Keeps only the exported types found under the marked roots. The Delete and
            ' AcceptChanges pattern is the same as for groups.
            For Each rowTypes As DataRow In exportDataSetTable.Rows
                Dim RowFound = False
                For Each dtrow As DataRow In oTypes.Rows

                    If dtrow("Type_UID") = rowTypes("Type_UID") Then
                        RowFound = True
                        Exit For
                    End If
                Next

                If RowFound = False Then
                    rowTypes.Delete()
                End If
            Next
            exportDataSetTable.AcceptChanges()

            ' Assignment rows with XID 4, the type case in SEC_ASSIGNChanged, are kept only if id1
            ' names one of those types.
            For Each rowsec_Assign As DataRow In dataTable.Select("XID=4")
                Dim RowFound = False
                For Each dtrow As DataRow In oTypes.Rows

                    If dtrow("TYPE_UID").ToString.ToLower = rowsec_Assign("id1").ToString.ToLower Then
                        RowFound = True
                        Exit For
                    End If
                Next

                If RowFound = False Then
                    rowsec_Assign.Delete()
                End If
            Next
            dataTable.AcceptChanges()

            ' An edit is kept when its EDIT_UID equals either edit column of any listed type.
            Dim exportDataSetTableEdits = exportDataSet.Tables("DOX_TYPE_EDITS")
            For Each rowEdits As DataRow In exportDataSetTableEdits.Rows
                Dim RowFound = False
                For Each dtrow As DataRow In oTypes.Rows

                    If rowEdits("EDIT_UID").ToString.ToLower = dtrow("T_EDIT_UID").ToString.ToLower OrElse
                       rowEdits("EDIT_UID").ToString.ToLower = dtrow("E_EDIT_UID").ToString.ToLower Then
                        RowFound = True
                        Exit For
                    End If
                Next

                If RowFound = False Then
                    rowEdits.Delete()
                End If
            Next
            exportDataSetTableEdits.AcceptChanges()

        End If

    End Sub
    ''' <summary>
    ''' Runs only if ticked DOXElements_PIDX rows remain. Their HIDs are keyed in a dictionary, and
    ''' ToDictionary throws on a repeated HID. A second element table is narrowed to those HIDs and
    ''' added. A DOXElements_Documents table then gets one row per document of each HID, holding its
    ''' XML description, data and thumbnail.
    ''' </summary>
    Private Sub GetExportData_DoxElements(ByVal exportDataSet As DataSet)
        Dim dtDOXElementsPIDX = exportDataSet.Tables("DOXElements_PIDX")
        If exportDataSet.Tables("DOXElements_PIDX").Rows.Count > 0 Then
            Dim ht As Dictionary(Of String, DataRow) = dtDOXElementsPIDX.AsEnumerable.ToDictionary(Function(row) CStr(row("HID")))

            Dim oTbleleftover = DBLayerDOX.SelectDOXElementsWICommonForExport()
            For Each r As DataRow In oTbleleftover.Rows
                ' Delete only marks the row, so the loop over Rows continues. AcceptChanges below
                ' removes the marked rows before the table joins the export.
                If Not ht.ContainsKey(r("HID")) Then
                    r.Delete()
                End If
            Next

            ' This table is read fresh and not copied from the E- sets, so its Checked column is
            ' removed here, as the loop in GetExportData does for the others.
            oTbleleftover.Columns.Remove("Checked")
            oTbleleftover.AcceptChanges()
            exportDataSet.Tables.Add(oTbleleftover)

            Dim dtDoxElementsDocs As New DataTable("DOXElements_Documents")
            dtDoxElementsDocs.Columns.Add("HID", GetType(String))
            dtDoxElementsDocs.Columns.Add("XmlDocData", GetType(String))
            dtDoxElementsDocs.Columns.Add("DocumentData", GetType(Byte()))
            dtDoxElementsDocs.Columns.Add("Thumbnail", GetType(Byte()))

            exportDataSet.Tables.Add(dtDoxElementsDocs)
            For Each hid As String In ht.Keys
                Dim dt As DataTable = DOX.Framework.Core.DataDocuments.SelectDocuments(Database.m_DataSource, hid, "")
                For Each rw As DataRow In dt.Rows
                    Dim docLoaded = ISH.BLL.Documents.DocumentHelper.LoadDocument(rw("ID"), Database.m_DataSource)
                    Dim dr As DataRow = dtDoxElementsDocs.NewRow()

                    dr("HID") = hid
                    dr("XmlDocData") = docLoaded.ToXmlString()
                    dr("DocumentData") = docLoaded.Data
                    dr("Thumbnail") = docLoaded.Thumbnail
                    dtDoxElementsDocs.Rows.Add(dr)
                Next
            Next
        End If
    End Sub


    ''' <summary>
    ''' Accepts a DataSet only if it has a non-empty Info table and Database.IsImported does not
    ''' know its UID. It then splits the tables by name prefix into five DataSets. Tables with no
    ''' known prefix, the Info table among them, are dropped. The state fields are set only after
    ''' every copy succeeded. CanExecute is refreshed on every path, including a Nothing DataSet.
    ''' </summary>
    Private Sub LoadImportData(ByVal ds As DataSet, ByVal file As String)
        Dim oUID As Guid
        Dim oDate As Date
        If ds IsNot Nothing Then
            If ds.Tables.Contains(ExportInfoTableName) AndAlso ds.Tables(ExportInfoTableName).Rows.Count > 0 Then
                ' The UID and CRDAT are taken from the first Info row. GetExportInfoTable writes
                ' exactly one.
                oUID = ds.Tables(ExportInfoTableName).Rows(0)("UID")
                oDate = ds.Tables(ExportInfoTableName).Rows(0)("CRDAT")
                If Not Database.IsImported(oUID) Then
                    Dim oDOXDataSet As New DataSet
                    Dim oATVDataSet As New DataSet
                    Dim oDOXTemplTreeDataSet As New DataSet
                    Dim oLokalisierungDataSet As New DataSet
                    Dim oDOXElementsDataSet As New DataSet

                    For Each table As DataTable In ds.Tables
                        ' "DOX_" is tested before "DOXElements_", but the two do not collide:
                        ' "DOXElements_PIDX" has an E and not an underscore after DOX, so it
                        ' reaches the last branch.
                        If table.TableName.StartsWith("DOX_") Then
                            ' Copied, because a DataTable can belong to only one DataSet and the
                            ' tables still belong to ds.
                            oDOXDataSet.Tables.Add(table.Copy)
                        ElseIf table.TableName.StartsWith("ATV_") Then
                            oATVDataSet.Tables.Add(table.Copy)
                        ElseIf table.TableName.StartsWith("DOT_") Then
                            oDOXTemplTreeDataSet.Tables.Add(table.Copy)
                        ElseIf table.TableName.StartsWith("LOC_") Then
                            oLokalisierungDataSet.Tables.Add(table.Copy)
                        ElseIf table.TableName.StartsWith("DOXElements_") Then
                            oDOXElementsDataSet.Tables.Add(table.Copy)

                        End If
                    Next

                    IDOXDataSet = oDOXDataSet
                    IATVDataSet = oATVDataSet
                    IDOXTemplTreeDataSet = oDOXTemplTreeDataSet
                    ILocalizationDataSet = oLokalisierungDataSet
                    IDOXElementsDataSet = oDOXElementsDataSet
                    m_ImportExportUid = oUID
                    m_ImportExporDate = oDate
                    m_ImportFile = file

                    ds.Dispose()
                Else
                    MsgBox("Die angegebene Datei wurde bereits importiert.", MsgBoxStyle.Exclamation, "Import...")
                End If
            Else
                MsgBox("Die angegebene Datei besitzt keine Export-ID und kann somit nicht importiert werden.", MsgBoxStyle.Exclamation, "Import...")
            End If
        End If

        CommandImport.RaiseCanExecuteChanged()
    End Sub

#Region "Events"
    ''' <summary>
    ''' Tick handler for the constructor's timer.
    ''' </summary>
    Private Sub DateColorHelper()
        OnPropertyChanged("ImpExpDatenstandDate")
    End Sub

    ''' <summary>
    ''' Carries an app space's tick to its SEC_ASSIGN rows with XID 4, 5 or 6, its APPSPACE_ICO
    ''' image assignments, its lookup values and its settings. Each SEC_ASSIGN row set here fires
    ''' SEC_ASSIGNChanged in turn, so the space's types, groups and PIDX assignments follow.
    ''' </summary>
    Private Sub APPSPACEChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If e.Action = DataRowAction.Change Then
            For Each row As DataRow In EDOXDataSet.Tables("DOX_SEC_ASSIGN").Select("ID2='" & e.Row("APPSPACE_UID").ToString & "' AND XID in (4,5,6)")
                If row("Checked") <> e.Row("Checked") Then row("Checked") = e.Row("Checked")
            Next

            For Each row As DataRow In EDOXDataSet.Tables("DOX_IMAGES_ASSIGN").Select("XID='" & e.Row("APPSPACE_UID").ToString & "' AND XKEY='APPSPACE_ICO'")
                If row("Checked") <> e.Row("Checked") Then row("Checked") = e.Row("Checked")
            Next

            For Each row As DataRow In EDOXDataSet.Tables("DOX_LOOKUP_VALUES").Select("APPSPACE_UID='" & e.Row("APPSPACE_UID").ToString & "'")
                If row("Checked") <> e.Row("Checked") Then row("Checked") = e.Row("Checked")
            Next

            For Each row As DataRow In EDOXDataSet.Tables("DOX_Settings").Select("APPSPACE_UID='" & e.Row("APPSPACE_UID").ToString & "'")
                If row("Checked") <> e.Row("Checked") Then row("Checked") = e.Row("Checked")
            Next
        End If
    End Sub

    ''' <summary>
    ''' Dispatches on the assignment kind: 4 sets the cached type rows, 5 sets the group rows
    ''' without the whole-group cascade, and 6 sets the PIDX_ASSIGN_TYPES rows. Every case then
    ''' gives the owning app space (Id2) the same value. APPSPACEChanged passes that back to all the
    ''' space's assignments. Ticking one assignment whose space was unticked therefore ticks its
    ''' sibling assignments too.
    ''' </summary>
    Private Sub SEC_ASSIGNChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If e.Action = DataRowAction.Change Then
            Select Case e.Row("XID")
                Case 4  'TYPES
                    Dim oKey As New Guid(e.Row("Id1").ToString)
                    If m_TypeTypesRows.ContainsKey(oKey) Then
                        For Each row As DataRow In m_TypeTypesRows(oKey)
                            If row("Checked") <> e.Row("Checked") Then row("Checked") = e.Row("Checked")
                        Next
                    End If

                    For Each row As DataRow In EDOXDataSet.Tables("DOX_APPSPACES").Select("APPSPACE_UID='" & e.Row("Id2").ToString & "'")
                        If row("Checked") <> e.Row("Checked") Then row("Checked") = e.Row("Checked")
                    Next

                Case 5  'TYPEGROUPS
                    ' The group row is set with the cascade off, so ticking a group assignment
                    ' does not tick every type of that group.
                    m_AllowWholeGroup = False
                    For Each row As DataRow In EDOXDataSet.Tables("DOX_TYPE_GROUPS").Select("GROUP_UID='" & e.Row("Id1").ToString & "'")
                        If row("Checked") <> e.Row("Checked") Then row("Checked") = e.Row("Checked")
                    Next
                    m_AllowWholeGroup = True

                    For Each row As DataRow In EDOXDataSet.Tables("DOX_APPSPACES").Select("APPSPACE_UID='" & e.Row("Id2").ToString & "'")
                        If row("Checked") <> e.Row("Checked") Then row("Checked") = e.Row("Checked")
                    Next

                Case 6  'PIDX_TYPES
                    For Each row As DataRow In EDOXDataSet.Tables("DOX_PIDX_ASSIGN_TYPES").Select("ID='" & e.Row("Id1").ToString & "'")
                        If row("Checked") <> e.Row("Checked") Then row("Checked") = e.Row("Checked")
                    Next

                    For Each row As DataRow In EDOXDataSet.Tables("DOX_APPSPACES").Select("APPSPACE_UID='" & e.Row("Id2").ToString & "'")
                        If row("Checked") <> e.Row("Checked") Then row("Checked") = e.Row("Checked")
                    Next

            End Select

        End If
    End Sub

    ''' <summary>
    ''' Carries a type's tick to its edit rows (EDIT_UID and NEWEDIT_UID), its group, its fields
    ''' (from the cache), its table fields (by TABLENAME) and its OTYP_TREE image assignments. The
    ''' image assignment changes then reach DOX_IMAGES through IMAGES_ASSIGNChanged.
    ''' </summary>
    Private Sub TYPEChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If e.Action = DataRowAction.Change Then

            If Not IsDBNull(e.Row("EDIT_UID")) Then
                For Each row As DataRow In EDOXDataSet.Tables("DOX_TYPE_EDITS").Select("EDIT_UID='" & e.Row("EDIT_UID").ToString & "'")
                    If row("Checked") <> e.Row("Checked") Then row("Checked") = e.Row("Checked")
                Next
            End If

            If Not IsDBNull(e.Row("NEWEDIT_UID")) Then
                For Each row As DataRow In EDOXDataSet.Tables("DOX_TYPE_EDITS").Select("EDIT_UID='" & e.Row("NEWEDIT_UID").ToString & "'")
                    If row("Checked") <> e.Row("Checked") Then row("Checked") = e.Row("Checked")
                Next
            End If

            ' The cascade is off while the group row is set. Otherwise TYPE_GROUPChanged would
            ' give every other type of the group this type's value.
            m_AllowWholeGroup = False
            If Not IsDBNull(e.Row("GROUP_UID")) Then
                For Each row As DataRow In EDOXDataSet.Tables("DOX_TYPE_GROUPS").Select("GROUP_UID='" & e.Row("GROUP_UID").ToString & "'")
                    If row("Checked") <> e.Row("Checked") Then row("Checked") = e.Row("Checked")
                Next
            End If
            m_AllowWholeGroup = True

            Dim oKey As New Guid(e.Row("TYPE_UID").ToString)
            If m_TypeFieldRows.ContainsKey(oKey) Then
                For Each row As DataRow In m_TypeFieldRows(oKey)
                    If row("Checked") <> e.Row("Checked") Then row("Checked") = e.Row("Checked")
                Next
            End If

            If EDOXDataSet.Tables.Contains("DOX_TYPE_TABLE_FIELDS") Then
                For Each row As DataRow In EDOXDataSet.Tables("DOX_TYPE_TABLE_FIELDS").Select("TABLE_NAME='" & e.Row("TABLENAME").ToString & "'")
                    If row("Checked") <> e.Row("Checked") Then row("Checked") = e.Row("Checked")
                Next
            End If

            If m_TypeImageRows.ContainsKey(oKey) Then
                ' Same key as oKey, rebuilt from the row.
                For Each row As DataRow In m_TypeImageRows(New Guid(e.Row("TYPE_UID").ToString))
                    If row("Checked") <> e.Row("Checked") Then row("Checked") = e.Row("Checked")
                Next
            End If

        End If
    End Sub

    ''' <summary>
    ''' Runs when a group is ticked directly, with m_AllowWholeGroup True: every type with that
    ''' GROUP_UID follows. Each of those type changes runs TYPEChanged, which tries to set the group
    ''' again and is skipped because the value already matches.
    ''' </summary>
    Private Sub TYPE_GROUPChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If m_AllowWholeGroup AndAlso e.Action = DataRowAction.Change Then

            For Each row As DataRow In EDOXDataSet.Tables("DOX_TYPES").Select("GROUP_UID='" & e.Row("GROUP_UID").ToString & "'")
                If row("Checked") <> e.Row("Checked") Then row("Checked") = e.Row("Checked")
            Next

        End If
    End Sub

    ''' <summary>
    ''' Carries an image assignment's tick to the image rows whose ID equals its IMAGEID.
    ''' </summary>
    Private Sub IMAGES_ASSIGNChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If e.Action = DataRowAction.Change Then
            For Each row As DataRow In EDOXDataSet.Tables("DOX_IMAGES").Select("ID='" & e.Row("IMAGEID").ToString & "'")
                If row("Checked") <> e.Row("Checked") Then row("Checked") = e.Row("Checked")
            Next
        End If
    End Sub

    ''' <summary>
    ''' Does not use the row that changed: it recomputes from all root nodes. Each root's tick
    ''' (DBNull counts as False) goes to every DOT_PIDX node whose HID starts with the root's HID,
    ''' and to the maintenance definitions of those nodes' types. checkedTypes keeps a type's
    ''' definitions ticked once any ticked root reached it. If unticked root A is visited before
    ''' ticked root B, both containing type T, A sets T False and B sets it True. If B comes first,
    ''' T is recorded and A skips it. Either way T ends ticked.
    ''' </summary>
    Private Sub DOXTemplateRootNodeChanged(sender As Object, e As DataRowChangeEventArgs)
        If e.Action = DataRowAction.Change Then
            Dim templRootNodes = EDOXTemplTreeDataSet.Tables("DOT_Vorlagenbaum")
            Dim templTreeNodes = EDOXTemplTreeDataSet.Tables("DOT_PIDX")
            Dim templWartungsdef = EDOXTemplTreeDataSet.Tables("DOT_Wartungsdefinitionen")
            Dim checkedTypes = New HashSet(Of Guid)
            For Each templRootNode As DataRow In templRootNodes.Rows
                Dim checkedHID = templRootNode("HID").ToString()
                ' Alle Kindelemente können/müssen zur gleichen Zeit mit auf checked, da keine Gruppen definiert werden
                Dim checked As Boolean = (Not IsDBNull(templRootNode("checked")) AndAlso templRootNode("checked"))
                Dim templTreeNodesRows = templTreeNodes.Select($"HID like '{checkedHID}%'")
                For Each templTreeNode In templTreeNodesRows
                    templTreeNode("checked") = checked
                    ' The direct cast needs TYPE_UID to hold a Guid, not DBNull.
                    Dim typeUid As Guid = templTreeNode("TYPE_UID")
                    If Not checkedTypes.Contains(typeUid) Then
                        If checked Then checkedTypes.Add(typeUid)
                        For Each wartungsdefRow In templWartungsdef.Select($"TYPE_UID='{templTreeNode("TYPE_UID").ToString()}'")
                            wartungsdefRow("Checked") = checked
                        Next
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Carries a Bereich's tick to its assignment rows (BereichId) and to its edit row (EditID).
    ''' Rows with a null ID are ignored.
    ''' </summary>
    Private Sub BereichChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If e.Action = DataRowAction.Change AndAlso Not IsDBNull(e.Row("ID")) Then

            'BereichAssignment
            For Each row As DataRow In EATVDataSet.Tables("ATV_ATV_BEREICH_ASSIGN").Select("BereichId='" & e.Row("ID").ToString & "'")
                If row("Checked") <> e.Row("Checked") Then row("Checked") = e.Row("Checked")
            Next

            'Edit
            For Each row As DataRow In EATVDataSet.Tables("ATV_ATV_EDIT").Select("ID='" & e.Row("EditID").ToString & "'")
                If row("Checked") <> e.Row("Checked") Then row("Checked") = e.Row("Checked")
            Next

        End If
    End Sub


    ''' <summary>
    ''' TypeName is compared in lower case with the names of ATVBereichAssignedTyp. Column,
    ''' Kategorie and Status pass the tick to the row named by AssignedKey; Status matches on
    ''' StatusNum rather than ID. Bereich has no branch action, and an unknown name does nothing.
    ''' </summary>
    Private Sub BereichAssignChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If e.Action = DataRowAction.Change AndAlso Not IsDBNull(e.Row("TypeName")) Then
            Dim TypeName As String = e.Row("TypeName").ToString.ToLower
            If TypeName = ATVBereichAssignedTyp.Bereich.ToString.ToLower Then
                'BereichAssignBereich
            ElseIf TypeName = ATVBereichAssignedTyp.Column.ToString.ToLower Then
                'BereichAssignColumn
                For Each row As DataRow In EATVDataSet.Tables("ATV_ATV_COLUMNS").Select("ID='" & e.Row("AssignedKey").ToString & "'")
                    If row("Checked") <> e.Row("Checked") Then row("Checked") = e.Row("Checked")
                Next
            ElseIf TypeName = ATVBereichAssignedTyp.Kategorie.ToString.ToLower Then
                'BereichAssignKategory
                For Each row As DataRow In EATVDataSet.Tables("ATV_ATV_KATEGORIE").Select("ID='" & e.Row("AssignedKey").ToString & "'")
                    If row("Checked") <> e.Row("Checked") Then row("Checked") = e.Row("Checked")
                Next
            ElseIf TypeName = ATVBereichAssignedTyp.Status.ToString.ToLower Then
                'BereichAssignStatus
                For Each row As DataRow In EATVDataSet.Tables("ATV_ATV_STATUS").Select("StatusNum='" & e.Row("AssignedKey").ToString & "'")
                    If row("Checked") <> e.Row("Checked") Then row("Checked") = e.Row("Checked")
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Passes the tick to descendants, meaning rows whose HID starts with this HID followed by "-".
    ''' For "12" that matches "12-3" and "12-3-1" but not "123". Each descendant's change fires this
    ''' handler again for its own subtree, where the equal-value check ends the repeat.
    ''' </summary>
    Private Sub EDOXElements_PIDX_Changed(sender As Object, e As DataRowChangeEventArgs)
        If e.Action = DataRowAction.Change Then
            For Each row As DataRow In EDOXElementsDataSet.Tables("DOXElements_PIDX").Select($"HID LIKE '{e.Row("HID").ToString()}-%'")
                If row("Checked") <> e.Row("Checked") Then row("Checked") = e.Row("Checked")
            Next
        End If
    End Sub
#End Region

#Region "Commands"
    ''' <summary>
    ''' Asks for a target, deletes any existing file so the archive is built fresh rather than from
    ''' the old file, and writes the export XML into a single zip entry.
    ''' </summary>
    Private Sub OnExport(ByVal param As Object)
        Dim oSFD As New Windows.Forms.SaveFileDialog
        oSFD.Filter = "ZIP Dateien (*.zip)|*.zip"

        oSFD.OverwritePrompt = True

        If oSFD.ShowDialog = Windows.Forms.DialogResult.OK Then
            If IO.File.Exists(oSFD.FileName) Then IO.File.Delete(oSFD.FileName)
            Dim exportDataSet = GetExportData()
            Using oMemoryStream As New IO.MemoryStream

                ' WriteSchema keeps the column types, such as Guid, Date and byte arrays. A later
                ' ReadXml then rebuilds typed columns instead of plain strings.
                exportDataSet.WriteXml(oMemoryStream, XmlWriteMode.WriteSchema)
                oMemoryStream.Position = 0
                Using newFile As ZipFile = New ZipFile(oSFD.FileName)
                    ' The entry is named after the chosen file with ".zip" replaced by ".xml", so
                    ' Export.zip contains Export.xml.
                    newFile.AddEntry(IO.Path.GetFileName(oSFD.FileName.Replace(".zip", ".xml")), oMemoryStream)
                    newFile.Save()
                End Using
            End Using
            MsgBox("Die Daten wurden erfolgreich exportiert.", MsgBoxStyle.Information)

        End If
    End Sub

    ''' <summary>
    ''' Shared by the file and the cloud export commands.
    ''' </summary>
    Private Function OnCanExport(ByVal param As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The save dialog returns Nothing when no connection was possible. Otherwise it returns file
    ''' name, path, HID and a flag, which is "True" when an export was confirmed. The export goes
    ''' ahead only with that flag and a non-blank HID. The data is zipped in memory under
    ''' relFileName, then uploaded after a fresh login. The upload result picks the success or
    ''' failure message.
    ''' </summary>
    Private Sub OnCloudExport(ByVal param As Object)
        Dim _oCloudService = New CloudServices.CloudServices(CloudUrl)
        Dim result = CloudServices.Dialogs.GetSaveDialog(_oCloudService, CloudUser, CloudPasswort, Nothing, Nothing, Nothing, Lizenzierung.GetLic("SaveExcel:Excel"))

        If result Is Nothing Then
            MsgBox("Es konnte keine Verbindung zu den CloudServices hergestellt werden, überprüfen Sie Ihre Einstellungen.", MsgBoxStyle.Exclamation)
            Return
        End If

        Dim relFileName As String = result(0)
        Dim relPath As String = result(1)

        Dim hid As String = result(2)
        Dim newVersion As String = result(3)

        'Falls ein Export erlaubt und gestartet wurde
        If newVersion = "True" Then
            If hid Is Nothing OrElse String.IsNullOrWhiteSpace(hid) Then
                MsgBox("Es wurde keine HID ausgewählt", MsgBoxStyle.Exclamation)
                Return
            End If
            Dim exportData = GetExportData()
            Dim bytes As Byte()

            Using oMemoryStream = New IO.MemoryStream()
                exportData.WriteXml(oMemoryStream, XmlWriteMode.WriteSchema)

                Using memStream = New IO.MemoryStream()
                    Using zip = New ZipFile()
                        oMemoryStream.Position = 0
                        zip.AddEntry(relFileName, oMemoryStream)
                        zip.Save(memStream)
                    End Using
                    bytes = memStream.ToArray()
                End Using
            End Using

            _oCloudService.Login(CloudUser, CloudPasswort)
            If _oCloudService.AdminStudioExport(bytes, hid, relFileName, relPath) Then
                MsgBox("Die Daten wurden erfolgreich exportiert.", MsgBoxStyle.Information)
            Else
                MsgBox("Der Export ist fehlgeschlagen", MsgBoxStyle.Exclamation)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Raises BeforeReload, rebuilds the E- DataSets and caches, then raises AfterReload.
    ''' </summary>
    Private Sub OnReload(ByVal param As Object)
        RaiseEvent BeforeReload()

        LoadDataFromDB()

        RaiseEvent AfterReload()
    End Sub

    Private Sub OnLoadFile(ByVal param As Object)
        Dim ofd As New Windows.Forms.OpenFileDialog
        ofd.Multiselect = False
        ofd.Filter = "Export Dateien (*.xml, *.zip)|*.xml;*.zip"

        ' Single .xml or .zip file. A cancelled dialog changes nothing.
        If ofd.ShowDialog = Windows.Forms.DialogResult.OK Then LoadFile(ofd.FileName)
    End Sub

    ''' <summary>
    ''' Lets the user pick a cloud document, then reads its bytes first as a zip whose first entry
    ''' holds the XML. If anything there throws, it reads the same bytes as plain XML. On cancel the
    ''' dialog may return a message in sHID, which is shown; that Return also skips LoadImportData.
    ''' A failure outside the inner Try leaves Nothing, so LoadImportData only refreshes the Import
    ''' command.
    ''' </summary>
    Private Sub OnLoadCloud(ByVal param As Object)

        Dim oDataSet As DataSet = Nothing
        Dim _oCloudService = New CloudServices.CloudServices(CloudUrl)
        ' Builds the source string recorded on import: cloud URL, then document name with
        ' extension, then document id, separated by semicolons.
        Dim file As String = CloudUrl & ";"
        Try

            Dim sHID As String = Nothing

            Dim DocCat As CloudServices.CloudServices.DOC_CAT = CloudServices.CloudServices.DOC_CAT.DOCDATA Or CloudServices.CloudServices.DOC_CAT.DOT
            Dim DocWidth As CloudServices.CloudServices.DOC_WID = CloudServices.CloudServices.DOC_WID.AdminStudioExportDoc
            Dim doc As Document = CloudServices.Dialogs.GetDocumentDialog_SelectHID(_oCloudService, CloudUser, CloudPasswort, DocCat, DocWidth, sHID)

            If doc Is Nothing Then
                If sHID IsNot Nothing Then MsgBox(sHID, MsgBoxStyle.Exclamation)
                Return
            End If
            file &= doc.Name & doc.Ext & ";" & doc.Id

            Using oMemoryStream As New IO.MemoryStream(doc.Data)
                oDataSet = New DataSet()
                Try
                    oMemoryStream.Position = 0
                    Dim zf As ZipFile = ZipFile.Read(oMemoryStream)
                    Using entryStream = New IO.MemoryStream
                        zf(0).Extract(entryStream)
                        entryStream.Position = 0
                        oDataSet.ReadXml(entryStream)
                    End Using
                Catch ex As Exception
                    oMemoryStream.Position = 0
                    oDataSet.ReadXml(oMemoryStream)
                End Try

            End Using

        Catch ex As Exception
            oDataSet = Nothing
            MsgBox("Die angegebene Datei ist ungültig." & vbNewLine & vbNewLine & ex.ToString(), MsgBoxStyle.Critical)
        End Try

        LoadImportData(oDataSet, file)

    End Sub

    ''' <summary>
    ''' Runs all five imports in one transaction on copies of the I- DataSets; the elements set is
    ''' used as is and keeps its DOXElements_ names. Each of the five calls runs even when an
    ''' earlier one returned False. Only if all five succeed is the import recorded and committed.
    ''' After that the reload triggers run and all import state is cleared. A False result or an
    ''' exception rolls back.
    ''' </summary>
    Public Sub OnImport(ByVal param As Object)
        Dim oDb As ISHDataSource = Database.m_DataSource
        Try
            oDb.BeginTransaction()

            Dim oDOXDataSet As DataSet = IDOXDataSet.Copy
            Dim oATVDataSet As DataSet = IATVDataSet.Copy
            Dim oDOXTemplTree As DataSet = IDOXTemplTreeDataSet.Copy
            Dim oDOXElementsDataSet As DataSet = IDOXElementsDataSet()
            Dim oLocalizationDataSet As DataSet = ILocalizationDataSet.Copy

            For Each table As DataTable In oDOXDataSet.Tables
                ' Strips the four-character prefix that the routing added: DOX_TYPES becomes
                ' TYPES, ATV_ATV_EDIT becomes ATV_EDIT and LOC_LocalizationData becomes
                ' LocalizationData.
                table.TableName = table.TableName.Substring(4)
            Next
            For Each table As DataTable In oATVDataSet.Tables
                table.TableName = table.TableName.Substring(4)
            Next
            For Each table As DataTable In oDOXTemplTree.Tables
                table.TableName = table.TableName.Substring(4)
            Next
            For Each table As DataTable In oLocalizationDataSet.Tables
                table.TableName = table.TableName.Substring(4)
            Next


            Dim DOXImportResult As Boolean = DBLayerDOX.Import(oDOXDataSet, oDb, IsOverWriteSettingsEnabled)
            Dim ATVImportResult As Boolean = DBLayerATV.Import(oATVDataSet, oDb)
            Dim DOXTemplImportResult As Boolean = DBLayerDOX.ImportTempl(oDOXTemplTree, oDb, IsUpdateContinueOnExceededEnabled)
            Dim LocalizationImportResult As Boolean = DBLayerLokalisierung.Import(oLocalizationDataSet, IsOverWriteSettingsEnabled)
            Dim oDOXElementsResult As Boolean = DBLayerDOX.ImportElements(oDOXElementsDataSet, oDb)

            If DOXImportResult AndAlso ATVImportResult AndAlso DOXTemplImportResult AndAlso LocalizationImportResult AndAlso oDOXElementsResult Then
                ' Recorded inside the transaction, so the UID is marked as imported only when the
                ' data is committed with it.
                Database.SetImport(m_ImportExportUid, m_ImportFile, m_ImportExporDate)
                oDb.CommitTransaction()
                TriggerAllReloads()
                MsgBox("Die Daten wurden erfolgreich importiert.", MsgBoxStyle.Information, "Import")
                IDOXDataSet = Nothing
                IATVDataSet = Nothing
                IDOXTemplTreeDataSet = Nothing
                ILocalizationDataSet = Nothing
                IDOXElementsDataSet = Nothing
                m_ImportExportUid = Nothing
                m_ImportExporDate = Nothing
                m_ImportFile = Nothing
                m_CommandImport.RaiseCanExecuteChanged()
            Else
                oDb.RollbackTransaction()
                MsgBox("Der Import wurde abgebrochen.", MsgBoxStyle.Information, "Import")
            End If
        Catch ex As Exception
            oDb.RollbackTransaction()
            MsgBox("Beim Importieren der Daten ist ein Fehler aufgetreten." & vbNewLine & "Daten wurden nicht importiert." & vbNewLine & ex.ToString(), MsgBoxStyle.Exclamation, "Import")
            ISH.LogHandler.LogError(GetType(ImportExportViewModel), "Beim Importieren der Daten ist ein Fehler aufgetreten.", ex)
        End Try
    End Sub

    Private Function OnCanImport(ByVal param As Object) As Boolean
        ' LoadImportData sets the UID and all I- sets together, and LoadFile and OnImport clear
        ' them together. In practice this is therefore True while an accepted file is waiting to
        ' be imported.
        Return (m_ImportExportUid.HasValue AndAlso IDOXDataSet IsNot Nothing) Or IATVDataSet IsNot Nothing Or IDOXTemplTreeDataSet IsNot Nothing
    End Function

    Private Sub OnSelectAllTypes(ByVal param As Object)

    End Sub

    Private Function OnCanSelectAllTypes(ByVal param As Object) As Boolean

    End Function

    ''' <summary>
    ''' Ticks each row visible in the view, so rows hidden by its filter stay as they are. Each
    ''' assignment fires the table's cascade handlers.
    ''' </summary>
    Private Sub OnSelectAll(ByVal param As Object)
        If TypeOf param Is DataView Then
            Dim oView As DataView = param
            For Each row As DataRowView In oView
                row("Checked") = True
            Next
        End If
    End Sub

    Private Sub OnInvertSelect(ByVal param As Object)
        If TypeOf param Is DataView Then
            Dim oView As DataView = param
            For Each row As DataRowView In oView
                ' Not on a DBNull Checked throws, so the rows need a Boolean value.
                row("Checked") = Not row("Checked")
            Next
        End If
    End Sub

    ''' <summary>
    ''' Moves ticked rows to the top by rebuilding the table: rows are copied in descending Checked
    ''' order into a clone, the table is cleared and they are imported back. OrderByDescending is
    ''' stable, so rows keep their relative order within each group. The rows are new objects
    ''' afterwards, so BuildCache must repoint the caches.
    ''' </summary>
    Private Sub OnSortAll(ByVal param As Object)
        If TypeOf param Is DataView Then
            Dim oView As DataView = param
            Dim oSortedList = oView.Table.Rows.Cast(Of DataRow).OrderByDescending(Function(row) CBool(row("Checked")))
            Dim table = oView.Table.Clone
            For Each row In oSortedList
                table.ImportRow(row)
            Next

            oView.Table.Rows.Clear()

            For Each row In table.Rows
                oView.Table.ImportRow(row)
            Next
            BuildCache()

        End If
    End Sub

    Private Function OnCanSortAll(ByVal param As Object) As Boolean
        Return True
    End Function

    Private Function OnCanSelectAll(ByVal param As Object) As Boolean
        Return True
    End Function

    Private Function OnCanInvertSelect(ByVal param As Object) As Boolean
        Return True
    End Function

#End Region

#Region "PropertyChanged"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Public, so any caller can trigger a refresh by property name.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

#End Region

End Class
