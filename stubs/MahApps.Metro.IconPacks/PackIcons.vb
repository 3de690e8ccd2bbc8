' Stand-in for the MahApps.Metro.IconPacks library (not served by any registry): the icon controls PackIconMaterial,
' PackIconFontAwesome, PackIconOcticons and PackIconModern with their Kind enums. Each draws a plain glyph for its Kind
' (an arrow for the arrow kinds, otherwise the kind's name or number), scaled to its size, in its Foreground.
Imports System.Globalization
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace Global.MahApps.Metro.IconPacks

    Public Enum PackIconMaterialKind
        None = 0
    End Enum

    Public Enum PackIconFontAwesomeKind
        None = 0
    End Enum

    Public Enum PackIconOcticonsKind
        None = 0
    End Enum

    Public Enum PackIconModernKind
        None = 0
        ArrowLeft
        ArrowRight
    End Enum

    ''' <summary>Common drawing of the icon controls: the glyph of the kind, centred and scaled to the control.</summary>
    Public MustInherit Class PackIconControl
        Inherits Control

        Private Const DefaultSize As Double = 16

        Protected Sub New()
            AddHandler IsEnabledChanged, Sub(s, e) InvalidateVisual()
        End Sub

        ''' <summary>The text drawn for the current kind; empty draws nothing.</summary>
        Protected MustOverride Function GetGlyph() As String

        ''' <summary>Clockwise rotation of the glyph in degrees.</summary>
        Protected Overridable Function GetAngle() As Double
            Return 0
        End Function

        Protected Shared Function GlyphOf(kind As [Enum]) As String
            Select Case kind.ToString()
                Case "None" : Return ""
                Case "ArrowLeft" : Return ChrW(&H2190)
                Case "ArrowRight" : Return ChrW(&H2192)
                Case Else : Return kind.ToString()
            End Select
        End Function

        Protected Overrides Function MeasureOverride(constraint As Size) As Size
            Return New Size(Math.Min(DefaultSize, constraint.Width), Math.Min(DefaultSize, constraint.Height))
        End Function

        Protected Overrides Sub OnRender(dc As DrawingContext)
            Dim w As Double = ActualWidth
            Dim h As Double = ActualHeight
            If w <= 0 OrElse h <= 0 Then Return
            ' A transparent background makes the whole area react to the mouse, not only the glyph's strokes.
            dc.DrawRectangle(Brushes.Transparent, Nothing, New Rect(0, 0, w, h))

            Dim glyph As String = GetGlyph()
            If String.IsNullOrEmpty(glyph) Then Return

            Dim brush As Brush = If(IsEnabled, Foreground, Brushes.Gray)
            Dim typeface As New Typeface(FontFamily, FontStyle, FontWeight, FontStretch)
            Dim dpi As Double = VisualTreeHelper.GetDpi(Me).PixelsPerDip
            Dim unit As New FormattedText(glyph, CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, typeface, 1.0, brush, dpi)
            Dim emSize As Double = Math.Min(h / unit.Height, w / unit.WidthIncludingTrailingWhitespace)
            If emSize <= 0 OrElse Double.IsInfinity(emSize) OrElse Double.IsNaN(emSize) Then Return
            Dim text As New FormattedText(glyph, CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, typeface, emSize, brush, dpi)

            dc.PushTransform(New RotateTransform(GetAngle(), w / 2, h / 2))
            dc.DrawText(text, New Point((w - text.WidthIncludingTrailingWhitespace) / 2, (h - text.Height) / 2))
            dc.Pop()
        End Sub
    End Class

    ''' <summary>An icon control whose Kind is of the enum TKind.</summary>
    Public MustInherit Class PackIconControl(Of TKind As Structure)
        Inherits PackIconControl

        Public Shared ReadOnly KindProperty As DependencyProperty = DependencyProperty.Register("Kind", GetType(TKind),
            GetType(PackIconControl(Of TKind)), New FrameworkPropertyMetadata(New TKind(), FrameworkPropertyMetadataOptions.AffectsRender))

        Public Property Kind As TKind
            Get
                Return CType(GetValue(KindProperty), TKind)
            End Get
            Set(value As TKind)
                SetValue(KindProperty, value)
            End Set
        End Property

        Protected Overrides Function GetGlyph() As String
            Return GlyphOf(CType(CObj(Kind), [Enum]))
        End Function
    End Class

    Public Class PackIconMaterial
        Inherits PackIconControl(Of PackIconMaterialKind)
    End Class

    Public Class PackIconFontAwesome
        Inherits PackIconControl(Of PackIconFontAwesomeKind)

        Public Shared ReadOnly RotationProperty As DependencyProperty = DependencyProperty.Register("Rotation", GetType(Double),
            GetType(PackIconFontAwesome), New FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.AffectsRender))

        ''' <summary>Clockwise rotation of the icon in degrees.</summary>
        Public Property Rotation As Double
            Get
                Return CDbl(GetValue(RotationProperty))
            End Get
            Set(value As Double)
                SetValue(RotationProperty, value)
            End Set
        End Property

        Protected Overrides Function GetAngle() As Double
            Return Rotation
        End Function
    End Class

    Public Class PackIconOcticons
        Inherits PackIconControl(Of PackIconOcticonsKind)
    End Class

    Public Class PackIconModern
        Inherits PackIconControl(Of PackIconModernKind)
    End Class

End Namespace
