' Carries the seven colours used to draw a menu button, fixed at construction and exposed only
' through read-only properties.
Namespace WinForms

    Friend NotInheritable Class DRAVOLIOMenuButtonChrome

        ''' <summary>
        ''' All seven parameters share one type and are matched by position, so passing two of them
        ''' in swapped order compiles without complaint but assigns colours to the wrong parts.
        ''' </summary>
        Friend Sub New(
            fillTop As Color,
            fillBottom As Color,
            border As Color,
            wash As Color,
            text As Color,
            glyph As Color,
            focusRing As Color
        )
            Me.FillTop = fillTop
            Me.FillBottom = fillBottom
            Me.Border = border
            Me.Wash = wash
            Me.Text = text
            Me.Glyph = glyph
            Me.FocusRing = focusRing
        End Sub

        Friend ReadOnly Property FillTop As Color

        Friend ReadOnly Property FillBottom As Color

        Friend ReadOnly Property Border As Color

        Friend ReadOnly Property Wash As Color

        Friend ReadOnly Property Text As Color

        Friend ReadOnly Property Glyph As Color

        Friend ReadOnly Property FocusRing As Color

    End Class

End Namespace
