' Stand-in for the ISH.BLL library (not served by any registry): the helper modules of ISH.BLL and
' ISH.BLL.Extensions (TryAdd on dictionaries, which .NET Framework 4.8 lacks, and EndsWithIgnoreCase).
Imports System.Runtime.CompilerServices

Namespace ISH.BLL

    Public Module StringFunctions
        ''' <summary>True when text ends with ending, ignoring case; Nothing counts as "".</summary>
        Public Function EndsWithIgnoreCase(text As String, ending As String) As Boolean
            Return If(text, "").EndsWith(If(ending, ""), StringComparison.OrdinalIgnoreCase)
        End Function
    End Module
End Namespace

Namespace ISH.BLL.Extensions

    Public Module DictionaryExtensions
        ''' <summary>Adds the entry when the key is not there yet; answers whether it was added.</summary>
        <Extension>
        Public Function TryAdd(Of TKey, TValue)(dictionary As IDictionary(Of TKey, TValue), key As TKey, value As TValue) As Boolean
            If dictionary.ContainsKey(key) Then Return False
            dictionary.Add(key, value)
            Return True
        End Function

        ''' <summary>Adds a new, empty value under the key when the key is not there yet; answers whether it was added.</summary>
        <Extension>
        Public Function TryAdd(Of TKey, TValue As New)(dictionary As IDictionary(Of TKey, TValue), key As TKey) As Boolean
            If dictionary.ContainsKey(key) Then Return False
            dictionary.Add(key, New TValue())
            Return True
        End Function
    End Module
End Namespace
