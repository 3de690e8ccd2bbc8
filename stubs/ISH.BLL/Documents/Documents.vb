' Stand-in for the ISH.BLL library (not served by any registry): ISH.BLL.Documents, the documents of the DOX
' elements, kept in the table ISH_DOX.DOCUMENTS (ID, HID, NAME, EXT, MD5HASH, DATA, THUMBNAIL, CRUSER, CRDAT).
Imports System.Data.Common
Imports System.Security.Cryptography
Imports System.Xml.Linq
Imports ISH.XMLStructure

Namespace ISH.BLL.Documents

    ''' <summary>A document: its metadata (exchanged as XML) and its content and thumbnail.</summary>
    Public Class Document
        Public Property Id As Integer
        Public Property Name As String = ""
        ''' <summary>The file extension with its dot, e.g. ".zip".</summary>
        Public Property Ext As String = ""
        Public Property MD5Hash As String = ""
        Public Property Data As Byte()
        Public Property Thumbnail As Byte()
        ''' <summary>The HID of the element the document belongs to.</summary>
        Friend Property Hid As String = ""

        ''' <summary>The metadata as XML (content and thumbnail travel separately).</summary>
        Public Function ToXmlString() As String
            Return New XElement("Document",
                New XAttribute("Id", Id),
                New XAttribute("Hid", If(Hid, "")),
                New XAttribute("Name", If(Name, "")),
                New XAttribute("Ext", If(Ext, "")),
                New XAttribute("MD5Hash", If(MD5Hash, ""))).ToString()
        End Function

        ''' <summary>A document from the XML of ToXmlString (without content).</summary>
        Public Shared Function FromXmlString(xml As String) As Document
            Dim e As XElement = XElement.Parse(xml)
            Return New Document With {
                .Id = CInt(If(CType(e.Attribute("Id"), String), "0")),
                .Hid = If(CType(e.Attribute("Hid"), String), ""),
                .Name = If(CType(e.Attribute("Name"), String), ""),
                .Ext = If(CType(e.Attribute("Ext"), String), ""),
                .MD5Hash = If(CType(e.Attribute("MD5Hash"), String), "")}
        End Function

        ''' <summary>The MD5 hash of the content as hex; "" without content.</summary>
        Friend Shared Function ComputeMD5(data As Byte()) As String
            If data Is Nothing Then Return ""
            Using hasher As MD5 = MD5.Create()
                Return BitConverter.ToString(hasher.ComputeHash(data)).Replace("-", "")
            End Using
        End Function

        Friend Shared Function FromRow(row As DataRow) As Document
            Return New Document With {
                .Id = CInt(row("ID")),
                .Hid = If(IsDBNull(row("HID")), "", row("HID").ToString()),
                .Name = If(IsDBNull(row("NAME")), "", row("NAME").ToString()),
                .Ext = If(IsDBNull(row("EXT")), "", row("EXT").ToString()),
                .MD5Hash = If(IsDBNull(row("MD5HASH")), "", row("MD5HASH").ToString()),
                .Data = If(IsDBNull(row("DATA")), Nothing, CType(row("DATA"), Byte())),
                .Thumbnail = If(IsDBNull(row("THUMBNAIL")), Nothing, CType(row("THUMBNAIL"), Byte()))}
        End Function
    End Class

    Public NotInheritable Class DocumentHelper
        Private Sub New()
        End Sub

        ''' <summary>The document with that ID, with content; Nothing when there is none.</summary>
        Public Shared Function LoadDocument(id As Object, ds As ISHDataSource) As Document
            Dim table As DataTable = ds.RunQuery("SELECT ID, HID, NAME, EXT, MD5HASH, DATA, THUMBNAIL FROM ISH_DOX.DOCUMENTS WHERE ID = @id", ds.GetNewParameter("@id", id))
            If table.Rows.Count = 0 Then Return Nothing
            Return Document.FromRow(table.Rows(0))
        End Function
    End Class

    Public NotInheritable Class FMDocuments
        Private Sub New()
        End Sub

        ''' <summary>The ID of a stored document with that MD5 hash; no value when there is none.</summary>
        Public Shared Function SelectDocumentIdByMD5Hash(ds As ISHDataSource, md5Hash As String) As Integer?
            Dim value As Object = ds.GetValue("SELECT TOP 1 ID FROM ISH_DOX.DOCUMENTS WHERE MD5HASH = @md5 ORDER BY ID", ds.GetNewParameter("@md5", md5Hash))
            If value Is Nothing Then Return Nothing
            Return CInt(value)
        End Function

        ''' <summary>Stores the document as a new row (created by userId) and gives it the new ID.</summary>
        Public Shared Function InsertDocument(ds As ISHDataSource, doc As Document, userId As Integer) As Integer
            If String.IsNullOrEmpty(doc.MD5Hash) Then doc.MD5Hash = Document.ComputeMD5(doc.Data)
            Dim inserted As DataTable = ds.RunQuery(
                "DECLARE @ids TABLE (ID int); INSERT INTO ISH_DOX.DOCUMENTS (HID, NAME, EXT, MD5HASH, DATA, THUMBNAIL, CRUSER, CRDAT) OUTPUT inserted.ID INTO @ids" &
                " VALUES (@hid, @name, @ext, @md5, @data, @thumb, @user, GETDATE()); SELECT ID FROM @ids",
                ds.GetNewParameter("@hid", doc.Hid),
                ds.GetNewParameter("@name", doc.Name),
                ds.GetNewParameter("@ext", doc.Ext),
                ds.GetNewParameter("@md5", doc.MD5Hash),
                BinaryParameter(ds, "@data", doc.Data),
                BinaryParameter(ds, "@thumb", doc.Thumbnail),
                ds.GetNewParameter("@user", userId))
            doc.Id = CInt(inserted.Rows(0)(0))
            Return doc.Id
        End Function

        ''' <summary>A varbinary parameter; typed, so that a NULL is accepted by the binary column.</summary>
        Private Shared Function BinaryParameter(ds As ISHDataSource, name As String, value As Byte()) As DbParameter
            Dim p As DbParameter = ds.GetNewParameter(name, value)
            p.DbType = DbType.Binary
            p.Size = -1
            Return p
        End Function
    End Class

    ''' <summary>The licence check of the program's optional features. No licence is granted here: every request is refused.</summary>
    Public NotInheritable Class Lizenzierung
        Private Sub New()
        End Sub

        ''' <summary>The licence for the feature (e.g. "SaveExcel:Excel"); always Nothing, i.e. refused.</summary>
        Public Shared Function GetLic(feature As String) As Object
            Return Nothing
        End Function
    End Class
End Namespace
