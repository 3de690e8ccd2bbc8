' Maps internal table names to German display labels for WPF data bindings; Convert matches the
' bound value against a fixed set of names, where some pairs of names share one label, and
' ConvertBack does not reverse the mapping.
Imports System.Globalization
Imports System.Windows.Data

Public Class TableNameConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object,
        culture As CultureInfo) As Object Implements IValueConverter.Convert

        Dim n As Object = value
        ' The value stays typed as Object, so each equality test against a string is resolved
        ' through late binding.
        If n = "DOX_APPSPACES" OrElse n = "ATV_ATV_BEREICH" Then
            Return "Anwendungsbereiche"
        ElseIf n = "DOX_TYPE_EDITS" OrElse n = "ATV_ATV_EDIT" Then
            Return "Bearbeitungsmasken"
        ElseIf n = "DOX_TYPES" Then
            Return "Elementvorlagen"
        ElseIf n = "DOX_TYPE_GROUPS" Then
            Return "Elementgruppen"
        ElseIf n = "DOX_Settings" Then
            Return "Einstellungen"
        ElseIf n = "DOT_Vorlagenbaum" Then
            Return "Vorlagenbaum"
        ElseIf n = "DOXElements_PIDX" Then
            Return "Elemente"
        ElseIf n = "DOXElements_WICommon" Then
            Return "WI Common"
        ElseIf n = "DOXElements_Documents" Then
            Return "Dokumente"
        Else
            ' Any name not listed gets an empty label, not the raw table name.
            Return String.Empty
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object,
        culture As CultureInfo) As Object Implements IValueConverter.ConvertBack

        ' The conversion is one-way, and no table name is recovered from a label.
        Return Nothing
    End Function

End Class
