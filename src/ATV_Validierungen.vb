' WPF binding helpers for editing order categories and templates. Value converters turn a
' category's area table into a comma-separated list, look up a category's number and name in a
' table loaded from the database, and invert or AND-combine booleans. Two validation rules run on
' a binding group: the first time they see an item they store a copy and accept it, and later runs
' compare against that copy. For categories, each changed setting is checked against existing
' orders in ATV_Auftrag. The checks set flags that Validate resets at its start and then turns
' into a message, a result and the save button's enabled state, so btnSave and dgKat must be set
' and dgKat's DataContext must be the edit view model before validation runs.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Markup
Imports System.Windows.Automation
Imports ISH.Wpf.Controls
Imports System.Text
Imports DOX.Framework.Core

Public Class cBereiche
    Implements IValueConverter

    ''' <summary>
    ''' Expects a DataTable and joins column index 1 of the rows with assigned = 1 using ", ", so
    ''' rows named Nord and Süd give "Nord, Süd". With no assigned rows the loop never runs and the
    ''' result is Nothing, not an empty string.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        Dim temp As DataRow() = CType(value, DataTable).Select("assigned = 1")
        Dim BereicheText As String = Nothing

        For Each zeile As DataRow In temp
            ' VB treats Nothing as an empty string in this comparison, so the separator is skipped
            ' only before the first name.
            If BereicheText <> Nothing Then BereicheText += ", "

            BereicheText += zeile.Item(1)
        Next

        Return BereicheText
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack

    End Function
End Class

Public Class cInverseBooleanConverter
    Implements IValueConverter
#Region "IValueConverter Members"

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return Not CBool(value)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function

#End Region
End Class

Public Class cKategorien
    Implements IValueConverter

    Dim Kategorien As DataTable = Nothing
    ''' <summary>
    ''' The category table is read once per converter instance, so categories added to the database
    ''' later appear only in a new instance.
    ''' </summary>
    Public Sub New()
        Dim SQL As String = ""

        SQL += "SELECT ID, Kategorie" & vbNewLine
        SQL += " FROM ATV_Kategorie" & vbNewLine

        Kategorien = Database.m_DataSource.RunQuery(SQL)
    End Sub
    ''' <summary>
    ''' The bound value is passed to Elem as an Integer ID. A found category yields its ID and name
    ''' joined by a space, so ID 5 named Wartung gives "5 Wartung"; an unknown ID yields an empty
    ''' string.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim KategorieNr As Object = value
        Dim Kategorie As String = ""

        If Elem(KategorieNr, 0) IsNot Nothing Then
            Kategorie = Elem(KategorieNr, 0) + " " + Elem(KategorieNr, 1)
        End If

        Return Kategorie
    End Function
    ''' <summary>
    ''' Filters the cached table by ID and returns column 0 (ID) or column 1 (Kategorie) as text, or
    ''' Nothing when no row matches. If an ID appears twice, the first matching row is used.
    ''' </summary>
    Private Function Elem(tID As Integer, tIDOrName As Integer) As String
        Dim res As String = ""
        Dim Zeilen As DataRow() = Kategorien.Select(String.Format("ID = {0}", tID))

        If Zeilen.Length = 0 Then
            res = Nothing
        Else
            res = Zeilen.FirstOrDefault()(tIDOrName).ToString
        End If
        Elem = res
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack

    End Function
End Class

Public Class cInverseAndBooleansToBooleanConverter
    Implements IMultiValueConverter

#Region "IMultiValueConverter Members"

    ''' <summary>
    ''' Logical AND over the bound values: any Boolean False gives False, values that are not
    ''' Boolean are skipped, and an empty array gives True.
    ''' </summary>
    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        If values.Length > 0 Then
            For Each value As Object In values
                If TypeOf value Is Boolean Then
                    If Not CBool(value) Then
                        Return False
                    End If
                End If
            Next
        End If
        Return True
    End Function

    Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

#End Region

End Class

Public Class ValidationATVVor
    Inherits ValidationRule

    Public Property ValidationPositive As Boolean = True
    Public Property ErrorText As String = ""
    Public Property IsCurrenlyUsed As Boolean = False
    Public Property IsOKatItself As Boolean = False
    Public Property IsSubkat As Boolean = False
    Public Property ATVVors As New Dictionary(Of Auftragsvorlage, Auftragsvorlage)

    Public Property btnSave As ImageTextButton
    Public Property dgKat As ISH.Wpf.Controls.DataGrid

    ''' <summary>
    ''' Accepts a template the first time it is validated and stores a copy under it as the key.
    ''' Every later validation of the same key returns an invalid result with no error content. The
    ''' flags reset here are not read anywhere else in this class.
    ''' </summary>
    Public Overrides Function Validate(value As Object, cultureInfo As CultureInfo) As ValidationResult
        ErrorText = ""
        ValidationPositive = True
        IsCurrenlyUsed = False
        IsOKatItself = False

        Dim Vorlage As Auftragsvorlage = GetSelectedVorlage(value)
        Dim ViewModel As ATVEditVorlagenViewModel = dgKat.DataContext

        If Not ATVVors.ContainsKey(Vorlage) Then
            ATVVors.Add(Vorlage, CType(Vorlage.Copy(), Auftragsvorlage))

            Return New ValidationResult(True, Nothing)
        Else
            Return New ValidationResult(False, Nothing)
        End If

    End Function

    ''' <summary>
    ''' The rule must run on a BindingGroup, whose first item is taken as the edited template.
    ''' </summary>
    Private Function GetSelectedVorlage(value As BindingGroup) As Auftragsvorlage
        Return value.Items(0)
    End Function


End Class

Public Class ValidationATVKat
        Inherits ValidationRule

    Public Property ValidationPositive As Boolean = True
    Public Property ErrorText As String = ""
    Public Property IsCurrenlyUsed As Boolean = False
    Public Property IsOKatItself As Boolean = False
    Public Property IsSubkat As Boolean = False
    ''' <summary>
    ''' Maps each category to a copy made on its first validation. Nothing in this class replaces
    ''' that copy, so later runs always compare against the state first seen.
    ''' </summary>
    Public Property ATVKats As New Dictionary(Of Auftragskategorie, Auftragskategorie)

    Public Property btnSave As ImageTextButton
    Public Property dgKat As ISH.Wpf.Controls.DataGrid

    ''' <summary>
    ''' On first sight the category is stored and accepted. On later runs, each setting that differs
    ''' from the copy gets its own check, and the Bereiche tables are compared cell by cell. The
    ''' collected flags then decide the result: if valid, the save button is enabled only when the
    ''' view model is dirty; if invalid, the button is disabled and the joined messages are
    ''' returned.
    ''' </summary>
    Public Overrides Function Validate(value As Object, cultureInfo As CultureInfo) As ValidationResult
        ' All flags are reset on every run because the check methods only set them and never clear
        ' them.
        ErrorText = ""
        ValidationPositive = True
        IsCurrenlyUsed = False
        IsOKatItself = False
        IsSubkat = False

        Dim Kategorie As Auftragskategorie = GetSelectedKategorie(value)
        Dim ViewModel As ATVEditKategorieViewModel = dgKat.DataContext


        If Not ATVKats.ContainsKey(Kategorie) Then
            ATVKats.Add(Kategorie, CType(Kategorie.Copy(), Auftragskategorie))

            Return New ValidationResult(True, Nothing)
        Else
            If Kategorie.IsPos <> ATVKats.Item(Kategorie).IsPos Then
                ValidatePosToggling(Kategorie)
            End If
            If Kategorie.IsOKategorie <> ATVKats.Item(Kategorie).IsOKategorie Then
                ValidateIsOKatToggling(Kategorie)
            End If
            If Kategorie.OKategorie <> ATVKats.Item(Kategorie).OKategorie Then
                    ValidateOKatAssign(Kategorie)
            End If

            Dim SameBereicheItems = True

            ' Any exception during the cell comparison counts as a change. For example, the
            ' current table may have more rows than the stored one, which puts an index out of
            ' range.
            Try
                For Each row As DataRow In Kategorie.Bereiche.Rows
                    For Each col As DataColumn In Kategorie.Bereiche.Columns
                        Dim RowIndex As Integer = row.Table.Rows.IndexOf(row)
                        Dim ColIndex As Integer = col.Table.Columns.IndexOf(col)
                        If Kategorie.Bereiche.AsEnumerable()(RowIndex)(ColIndex) <> ATVKats.Item(Kategorie).Bereiche.AsEnumerable()(RowIndex)(ColIndex) Then
                            SameBereicheItems = False
                        End If
                    Next
                Next
            Catch ex As Exception
                SameBereicheItems = False
            End Try

            If Not SameBereicheItems Then
                ValidateBereicheAssign(Kategorie)
            End If

            ' Messages are joined by line breaks in a fixed order: in use, then itself a parent,
            ' then subcategory.
            If IsCurrenlyUsed Then
                ErrorText += "Die Kategorie wird momentan benützt"
            End If
            If IsOKatItself Then
                If ErrorText <> String.Empty Then ErrorText += vbNewLine
                ErrorText += "Die Kategorie ist selbst eine Oberkategorie"
            End If
            If IsSubkat Then
                If ErrorText <> String.Empty Then ErrorText += vbNewLine
                ErrorText += "Die Kategorie ist eine Subketegorie"
            End If

            If ValidationPositive Then
                If ViewModel.IsDirty Then
                    btnSave.IsEnabled = True
                Else
                    btnSave.IsEnabled = False
                End If

                Return New ValidationResult(True, Nothing)
            Else
                btnSave.IsEnabled = False

                Return New ValidationResult(False, ErrorText)
            End If
        End If

    End Function

    ''' <summary>
    ''' The IsPos change is refused when any order with this category has IsPos = 1.
    ''' </summary>
    Private Sub ValidatePosToggling(ATVKat As Auftragskategorie)
        Dim PosTogglingIsValid = False

        'Ist eine verwendete Sparte angekreuzt
        If IsKatUsed(ATVKat.ID, True) Then
            PosTogglingIsValid = False
        Else
            PosTogglingIsValid = True
        End If


        If Not PosTogglingIsValid Then
            ValidationPositive = False
            IsCurrenlyUsed = True
        End If
    End Sub

    ''' <summary>
    ''' A change to IsOKategorie is refused when any order uses the category or when it has a parent
    ''' (OKategorie not 0). Use takes precedence, so a used subcategory reports only IsCurrenlyUsed.
    ''' </summary>
    Private Sub ValidateIsOKatToggling(ATVKat As Auftragskategorie)
        Dim IsOKatIsValid = False
        Dim IsUsed As Boolean = IsKatUsed(ATVKat.ID)

        'Wird aktuell benützt
        If IsUsed OrElse ATVKat.OKategorie <> 0 Then
            IsOKatIsValid = False
            If IsUsed Then
                IsCurrenlyUsed = True
            Else
                IsSubkat = True
            End If
        Else
            IsOKatIsValid = True
        End If


        If Not IsOKatIsValid Then
            ValidationPositive = False
        End If
    End Sub

    ''' <summary>
    ''' Checks every area that is currently unassigned, not only the ones just cleared. If any order
    ''' uses this category with such an area, the rule fails as in use.
    ''' </summary>
    Private Sub ValidateBereicheAssign(ATVKat As Auftragskategorie)
        Dim LoescheZeilen As DataRow() = ATVKat.Bereiche.Select("assigned = 0")
        Dim KatID As Integer = ATVKat.ID
        Dim NotValid As Boolean = False

        For Each zeile As DataRow In LoescheZeilen
            Dim BereichID = zeile.Item("id")
            Dim IsUsed As Boolean = IsKatUsed(KatID, , BereichID)

            'Wird aktuell benützt
            If IsUsed Then
                NotValid = True
            End If

        Next

        If NotValid Then
            ValidationPositive = False
            IsCurrenlyUsed = True
        End If
    End Sub

    ''' <summary>
    ''' A change of parent is refused for a category that is itself a parent, and otherwise for a
    ''' category used by any order.
    ''' </summary>
    Private Sub ValidateOKatAssign(ATVKat As Auftragskategorie)
        Dim OKatAssignIsPositive = False


        If ATVKat.IsOKategorie Then 'Oberkategorien dürfen keiner Oberkategorien zugewiesen werden -> Zweistufigkeit aufheben
            OKatAssignIsPositive = False
            IsOKatItself = True
        Else
            If IsKatUsed(ATVKat.ID) Then
                OKatAssignIsPositive = False
                IsCurrenlyUsed = True
            Else
                OKatAssignIsPositive = True
            End If
        End If


        If Not OKatAssignIsPositive Then
            ValidationPositive = False
        End If
    End Sub

    Private Function GetSelectedKategorie(value As BindingGroup) As Auftragskategorie
        Return value.Items(0)
    End Function

    ''' <summary>
    ''' Counts orders in ATV_Auftrag for the category, optionally narrowed further. IsPos adds the
    ''' filter IsPos = 1 only when True; False means no IsPos filter at all. For example,
    ''' IsKatUsed(7, True) counts rows with Kategorie = 7 and IsPos = 1. Both filter values are
    ''' Integers, so only digits enter the SQL text.
    ''' </summary>
    Private Function IsKatUsed(KategorieID As Integer, Optional IsPos As Boolean = False, Optional Bereich As Integer? = Nothing) As Boolean
        Dim Used As Boolean = False

        Dim SqlText As String = "SELECT COUNT(Kategorie)"
        SqlText += "FROM ATV_Auftrag" & vbNewLine
        SqlText += "where Kategorie = " & KategorieID.ToString & vbNewLine
        If IsPos Then
            SqlText += " and IsPos = " & If(IsPos, "1", "0") & vbNewLine
        End If
        If Bereich IsNot Nothing Then
            SqlText += " and Bereich = " & Bereich.ToString & vbNewLine
        End If

        ' The count is in the first cell of the single result row, and any count above 0 means the
        ' category is in use.
        If Database.m_DataSource.RunQuery(SqlText).Rows(0).Item(0) > 0 Then
            Used = True
        End If

        Return Used
    End Function
End Class
