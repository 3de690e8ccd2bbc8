' Stand-in for the XML key/value reader of the ISH library (not served by any registry): reads files shaped like
' <Root><Key value="..." Enabled="False"/>...</Root>, as RKVView.xml is written by the program.
Imports System.Xml

Namespace ISH

    ''' <summary>Keys and values read from the children of one XML element.</summary>
    Public Class Properties

        Private ReadOnly m_Keys As New List(Of String)
        Private ReadOnly m_Values As New Dictionary(Of String, String)

        ''' <summary>
        ''' Reads the element the reader stands on (named rootName): each child element is a key, its "value"
        ''' attribute the value. A child with Enabled="False" is kept as a key without value.
        ''' </summary>
        Public Sub ReadProperties(reader As XmlReader, rootName As String)
            If reader.MoveToContent() <> XmlNodeType.Element OrElse reader.LocalName <> rootName Then Return
            If reader.IsEmptyElement Then Return
            Dim depth As Integer = reader.Depth
            While reader.Read()
                If reader.NodeType = XmlNodeType.EndElement AndAlso reader.Depth = depth Then Exit While
                If reader.NodeType = XmlNodeType.Element AndAlso reader.Depth = depth + 1 Then
                    Dim key As String = reader.LocalName
                    Dim enabled As String = reader.GetAttribute("Enabled")
                    Dim value As String = reader.GetAttribute("value")
                    If enabled IsNot Nothing AndAlso enabled.Equals("False", StringComparison.OrdinalIgnoreCase) Then value = Nothing
                    If Not m_Values.ContainsKey(key) Then m_Keys.Add(key)
                    m_Values(key) = value
                End If
            End While
        End Sub

        ''' <summary>All keys read, in file order.</summary>
        Public ReadOnly Property Elements As IEnumerable(Of String)
            Get
                Return m_Keys
            End Get
        End Property

        ''' <summary>The value of the key; Nothing when it is disabled or unknown.</summary>
        Public Function [Get](key As String) As Object
            Dim value As String = Nothing
            m_Values.TryGetValue(key, value)
            Return value
        End Function
    End Class
End Namespace
