' Stand-in for the settings store of the ISH library (not served by any registry): keys and values kept in one
' XML file, <appName>.xml, in the configuration folder given to InitializeService.
Imports System.Globalization
Imports System.IO
Imports System.Xml

Namespace ISH

    ''' <summary>The program's settings: string values under string keys, loaded from and saved to one XML file.</summary>
    Public NotInheritable Class PropertyService

        Private Shared ReadOnly s_Values As New Dictionary(Of String, String)
        Private Shared s_ConfigDirectory As String
        Private Shared s_PropertiesName As String

        Private Sub New()
        End Sub

        ''' <summary>Sets the folder of the settings file (configDirectory) and its name (propertiesName & ".xml"); dataDirectory is not used.</summary>
        Public Shared Sub InitializeService(configDirectory As String, dataDirectory As String, propertiesName As String)
            s_ConfigDirectory = configDirectory
            s_PropertiesName = propertiesName
        End Sub

        Public Shared ReadOnly Property Initialized As Boolean
            Get
                Return s_ConfigDirectory IsNot Nothing
            End Get
        End Property

        Private Shared ReadOnly Property FileName As String
            Get
                Return Path.Combine(s_ConfigDirectory, s_PropertiesName & ".xml")
            End Get
        End Property

        ''' <summary>Replaces the values in memory by those of the file (none when there is no file yet).</summary>
        Public Shared Sub Load()
            s_Values.Clear()
            If Not File.Exists(FileName) Then Return
            Dim doc As New XmlDocument With {.XmlResolver = Nothing}
            doc.Load(FileName)
            For Each node As XmlElement In doc.DocumentElement.SelectNodes("Property")
                s_Values(node.GetAttribute("key")) = node.GetAttribute("value")
            Next
        End Sub

        ''' <summary>Writes all values to the file.</summary>
        Public Shared Sub Save()
            Dim settings As New XmlWriterSettings With {.Indent = True}
            Using writer = XmlWriter.Create(FileName, settings)
                writer.WriteStartDocument()
                writer.WriteStartElement("Properties")
                For Each pair In s_Values
                    writer.WriteStartElement("Property")
                    writer.WriteAttributeString("key", pair.Key)
                    writer.WriteAttributeString("value", pair.Value)
                    writer.WriteEndElement()
                Next
                writer.WriteEndElement()
                writer.WriteEndDocument()
            End Using
        End Sub

        ''' <summary>The stored text, Nothing when the key is not set.</summary>
        Public Shared Function [Get](key As String) As String
            Dim value As String = Nothing
            s_Values.TryGetValue(key, value)
            Return value
        End Function

        ''' <summary>The stored value converted to T, defaultValue when the key is not set.</summary>
        Public Shared Function [Get](Of T)(key As String, defaultValue As T) As T
            Dim value As String = Nothing
            If Not s_Values.TryGetValue(key, value) Then Return defaultValue
            If GetType(T) Is GetType(String) Then Return CType(CObj(value), T)
            If GetType(T).IsEnum Then Return CType([Enum].Parse(GetType(T), value), T)
            Return CType(Convert.ChangeType(value, GetType(T), CultureInfo.InvariantCulture), T)
        End Function

        ''' <summary>Stores the value as invariant text; Nothing removes the key.</summary>
        Public Shared Sub [Set](Of T)(key As String, value As T)
            If value Is Nothing Then
                s_Values.Remove(key)
            Else
                s_Values(key) = Convert.ToString(value, CultureInfo.InvariantCulture)
            End If
        End Sub
    End Class
End Namespace
