' Stand-in for the DOX.Framework.Core library (not served by any registry): a validation rule that knows
' the binding it validates, so a rule can look at the bound element.
Imports System.Globalization
Imports System.Windows.Controls
Imports System.Windows.Data

Namespace DOX.Framework.Core.ValidationRules

    ''' <summary>
    ''' Base of rules that need the binding being validated. WPF passes the binding to this overload of
    ''' Validate; the rule keeps it in ExtendedBindingP and then runs the ordinary Validate.
    ''' </summary>
    Public MustInherit Class ExtendedValidationRule
        Inherits ValidationRule

        Private m_Binding As BindingExpressionBase

        ''' <summary>The binding expression under validation; its Target is the bound element.</summary>
        Protected ReadOnly Property ExtendedBindingP As BindingExpressionBase
            Get
                Return m_Binding
            End Get
        End Property

        Public Overrides Function Validate(value As Object, cultureInfo As CultureInfo, owner As BindingExpressionBase) As ValidationResult
            m_Binding = owner
            Return MyBase.Validate(value, cultureInfo, owner)
        End Function
    End Class
End Namespace
