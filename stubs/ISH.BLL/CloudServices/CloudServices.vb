' Stand-in for the CloudServices client library (not served by any registry; its server is not here): the "cloud" is
' a local folder named by the service URL, with one subfolder per HID holding the exported files.
Imports System.IO
Imports ISH.BLL.Documents

Namespace CloudServices

    ''' <summary>The connection to the cloud folder.</summary>
    Public Class CloudServices

        ''' <summary>Document categories.</summary>
        <Flags>
        Public Enum DOC_CAT
            DOCDATA = 1
            DOT = 2
        End Enum

        ''' <summary>Document kinds.</summary>
        Public Enum DOC_WID
            AdminStudioExportDoc = 1
        End Enum

        Private m_User As String

        ''' <summary>
        ''' url names the folder: a local or file: path is the folder itself; a web address stands for the folder
        ''' CloudServices\host\path under the user's local application data.
        ''' </summary>
        Public Sub New(url As String)
            Dim uri As Uri = Nothing
            If Uri.TryCreate(If(url, ""), UriKind.Absolute, uri) AndAlso Not uri.IsFile Then
                Dim parts As New List(Of String) From {Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "CloudServices", uri.Host}
                parts.AddRange(uri.AbsolutePath.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(p) Uri.UnescapeDataString(p)))
                RootFolder = Path.Combine(parts.ToArray())
            ElseIf uri IsNot Nothing Then
                RootFolder = uri.LocalPath
            Else
                RootFolder = Path.GetFullPath(If(String.IsNullOrWhiteSpace(url), ".", url))
            End If
        End Sub

        ''' <summary>The cloud folder.</summary>
        Friend ReadOnly Property RootFolder As String

        ''' <summary>True after a successful Login.</summary>
        Friend ReadOnly Property IsLoggedIn As Boolean
            Get
                Return m_User IsNot Nothing
            End Get
        End Property

        ''' <summary>Opens the cloud folder (creating it when needed) for the user; False when it cannot be reached.</summary>
        Public Function Login(user As String, password As String) As Boolean
            Try
                Directory.CreateDirectory(RootFolder)
                m_User = If(user, "")
                Return True
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException
                m_User = Nothing
                Return False
            End Try
        End Function

        ''' <summary>Stores an export file under the HID (and the relative path); False when not logged in or the file cannot be written.</summary>
        Public Function AdminStudioExport(data As Byte(), hid As String, fileName As String, relPath As String) As Boolean
            If Not IsLoggedIn OrElse String.IsNullOrWhiteSpace(hid) OrElse String.IsNullOrWhiteSpace(fileName) Then Return False
            Try
                Dim folder As String = Path.Combine(RootFolder, hid, If(relPath, "").TrimStart("\"c, "/"c))
                Directory.CreateDirectory(folder)
                File.WriteAllBytes(Path.Combine(folder, Path.GetFileName(fileName)), data)
                Return True
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException
                Return False
            End Try
        End Function
    End Class

    ''' <summary>The dialogs of the cloud: choosing where to save an export and choosing an export to load.</summary>
    Public NotInheritable Class Dialogs

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Asks where to save an export. Answers {file name, relative path, HID, "True"} when saving may start,
        ''' {.., "False"} when it may not (no licence, cancelled), and Nothing when the cloud cannot be reached.
        ''' Without a licence nothing is asked and saving is refused.
        ''' </summary>
        Public Shared Function GetSaveDialog(service As CloudServices, user As String, password As String, fileName As String, relPath As String, hid As String, licence As Object) As String()
            If licence Is Nothing Then
                MessageBox.Show("Für das Speichern in den CloudServices liegt keine Lizenz vor.", "CloudServices", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return {"", "", "", "False"}
            End If
            If Not service.Login(user, password) Then Return Nothing

            hid = Microsoft.VisualBasic.Interaction.InputBox("HID des Elements, unter dem gespeichert wird:", "CloudServices", If(hid, ""))
            If String.IsNullOrWhiteSpace(hid) Then Return {"", "", "", "False"}
            fileName = Microsoft.VisualBasic.Interaction.InputBox("Dateiname:", "CloudServices", If(String.IsNullOrEmpty(fileName), "AdminStudioExport.xml", fileName))
            If String.IsNullOrWhiteSpace(fileName) Then Return {"", "", "", "False"}
            Return {fileName, If(relPath, ""), hid, "True"}
        End Function

        ''' <summary>
        ''' Lets the user pick a stored export and answers it as a document (name, extension, content). hid gets the
        ''' HID it was stored under; when nothing is answered, hid holds the reason (or stays Nothing when cancelled).
        ''' </summary>
        Public Shared Function GetDocumentDialog_SelectHID(service As CloudServices, user As String, password As String, categories As CloudServices.DOC_CAT, kind As CloudServices.DOC_WID, ByRef hid As String) As Document
            If Not service.Login(user, password) Then
                hid = "Die CloudServices unter " & service.RootFolder & " sind nicht erreichbar."
                Return Nothing
            End If
            Dim dialog As New Microsoft.Win32.OpenFileDialog With {
                .InitialDirectory = service.RootFolder,
                .Filter = If(kind = CloudServices.DOC_WID.AdminStudioExportDoc, "AdminStudio-Exporte (*.zip, *.xml)|*.zip;*.xml", "Alle Dateien (*.*)|*.*"),
                .Multiselect = False}
            If dialog.ShowDialog() <> True Then Return Nothing

            Dim root As String = Path.GetFullPath(service.RootFolder).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim chosen As String = Path.GetFullPath(dialog.FileName)
            If Not chosen.StartsWith(root, StringComparison.OrdinalIgnoreCase) OrElse chosen.IndexOf(Path.DirectorySeparatorChar, root.Length) < 0 Then
                hid = "Die Datei liegt nicht unter einer HID der CloudServices (" & service.RootFolder & ")."
                Return Nothing
            End If
            hid = chosen.Substring(root.Length, chosen.IndexOf(Path.DirectorySeparatorChar, root.Length) - root.Length)
            Return New Document With {
                .Name = Path.GetFileNameWithoutExtension(chosen),
                .Ext = Path.GetExtension(chosen),
                .Data = File.ReadAllBytes(chosen),
                .Hid = hid}
        End Function
    End Class
End Namespace
