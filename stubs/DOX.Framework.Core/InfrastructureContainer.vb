' Stand-in for the DOX.Framework.Core library (not served by any registry): the container of the DOX
' infrastructure, which holds the images the DOX tables assign to types, groups and app spaces.
Imports ISH.XMLStructure

Namespace DOX.Framework.Core

    ''' <summary>Shared DOX infrastructure; the program fills it once through LoadImages.</summary>
    Public Class InfrastructureContainer

        ''' <summary>Image data by assignment, keyed "XID|XKEY" (upper case).</summary>
        Private ReadOnly m_Images As New Dictionary(Of String, Byte())(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Reads every image assignment (ISH_DOX.IMAGES_ASSIGN joined to ISH_DOX.IMAGES) and keeps the image data.</summary>
        Public Sub LoadImages(ds As ISHDataSource)
            m_Images.Clear()
            Dim sql As String = "SELECT ia.XID AS ASSIGN_XID, ia.XKEY AS ASSIGN_XKEY, i.* FROM ISH_DOX.IMAGES_ASSIGN AS ia" & vbNewLine &
                                "INNER JOIN ISH_DOX.IMAGES AS i ON ia.IMAGEID = i.ID"
            Dim table As DataTable = ds.RunQuery(sql)
            ' The image data is the table's binary column.
            Dim dataColumn As DataColumn = Nothing
            For Each column As DataColumn In table.Columns
                If column.DataType Is GetType(Byte()) Then
                    dataColumn = column
                    Exit For
                End If
            Next
            If dataColumn Is Nothing Then Return
            For Each row As DataRow In table.Rows
                If IsDBNull(row(dataColumn)) Then Continue For
                Dim key As String = row("ASSIGN_XID").ToString() & "|" & row("ASSIGN_XKEY").ToString()
                m_Images(key) = DirectCast(row(dataColumn), Byte())
            Next
        End Sub
    End Class
End Namespace
