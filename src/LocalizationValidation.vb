' A WPF validation rule whose check depends on the Name of the bound target element.
' moduleselector rejects "$"; texttypeselector rejects "$" and "."; keyinputfield rejects empty
' values and "$"; languageselector and rsrcvalue reject empty values. Targets with any other name
' always pass.
Imports DOX.Framework.Core.ValidationRules
Imports DOX.Framework.Core
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls

Public Class LocalizationValidation
    Inherits ExtendedValidationRule

    Public Overrides Function Validate(ByVal value As Object,
           ByVal cultureInfo As CultureInfo) As ValidationResult

        Dim initialResult As New System.Windows.Controls.ValidationResult(True, Nothing)
        ' All failures return this one result and message.
        Dim invalidResult As New ValidationResult(False, "Shits fucked")


        '********************************** für moduleselector
        If ElemIs("moduleselector") AndAlso value <> Nothing Then
            'ist module selector
            If value.ToString.Contains("$") Then
                initialResult = invalidResult
            End If
        End If

        '********************************** für texttypeselector
        If ElemIs("texttypeselector") AndAlso value <> Nothing Then
            If value.ToString.Contains("$") OrElse value.ToString.Contains(".") Then
                initialResult = invalidResult
            End If
        End If

        '********************************** für keyinputfield
        If ElemIs("keyinputfield") Then
            ' Example: "key$1" and "" are both invalid for the key field.
            If value = Nothing OrElse value.ToString.Contains("$") OrElse value.ToString = String.Empty Then
                initialResult = invalidResult
            End If
        End If

        '********************************** für languageselector
        If ElemIs("languageselector") Then
            If value = Nothing OrElse value.ToString = String.Empty Then
                initialResult = invalidResult
            End If
        End If

        '********************************** für rsrcvalue
        If ElemIs("rsrcvalue") Then
            If value = Nothing OrElse value.ToString = String.Empty Then
                initialResult = invalidResult
            End If
        End If

        Return initialResult
    End Function

    ''' <summary>
    ''' Lowercases the element's Name before comparing, so callers must pass lowercase names. A
    ''' target that is not a FrameworkElement never matches.
    ''' </summary>
    Private Function ElemIs(ByVal Name As String) As Boolean
        Dim result As Boolean = False
        If TypeOf (Me.ExtendedBindingP.Target) Is FrameworkElement Then
            If CType(Me.ExtendedBindingP.Target, FrameworkElement).Name.ToLower = Name Then
                result = True
            End If
        End If
        Return result
    End Function

End Class
