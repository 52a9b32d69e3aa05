' Turns a visual style and a button's interaction flags into the finished colours that the surface
' painter and content drawing use. Base colours come from blending toolbar, control and text theme
' colours. State blocks then run in a fixed order (selected, hovered, pressed, disabled), and each
' later block overwrites or further blends what the earlier ones set. Alpha values are tracked
' separately and joined to the colours only when the palette is built.
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Components

    Friend NotInheritable Class DRAVOLIOMediaButtonPaletteResolver

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns Nothing when style is Nothing, so callers must handle a missing palette. State
        ''' is a structure, so its flags default to False when unset.
        ''' </summary>
        Friend Shared Function Resolve(style As DRAVOLIOMediaVisualStyle, state As DRAVOLIOMediaButtonState) As DRAVOLIOMediaButtonPalette

            Dim toolbar As DRAVOLIOMediaRegionTheme
            Dim control As DRAVOLIOMediaControlTheme
            Dim text As DRAVOLIOMediaTextTheme
            Dim accent As SKColor
            Dim topFill As SKColor
            Dim bottomFill As SKColor
            Dim stroke As SKColor
            Dim innerStroke As SKColor
            Dim icon As SKColor
            Dim label As SKColor
            Dim topAlpha As Byte
            Dim bottomAlpha As Byte
            Dim strokeAlpha As Byte
            Dim innerAlpha As Byte
            Dim shadowAlpha As Byte
            Dim iconAlpha As Byte
            Dim labelAlpha As Byte

            If style Is Nothing Then Return Nothing

            toolbar = style.Toolbar
            control = style.Control
            text = style.Text
            accent = toolbar.Accent

            ' Resting colours: fills lean toward the control fill, the stroke picks up a little
            ' accent, and the icon picks up more accent than the label does.
            topFill = ColorMath.Mix(toolbar.SurfaceTop, control.Fill, 0.36F)
            bottomFill = ColorMath.Mix(toolbar.SurfaceMid, control.Fill, 0.30F)
            stroke = ColorMath.Mix(toolbar.BorderOuter, accent, 0.16F)
            innerStroke = ColorMath.Mix(toolbar.BorderInner, toolbar.Sheen, 0.48F)
            icon = ColorMath.Mix(text.Secondary, accent, 0.42F)
            label = ColorMath.Mix(text.Primary, text.Secondary, 0.30F)

            ' Resting alphas. The top fill is more opaque than the bottom, which adds to the
            ' top-to-bottom gradient.
            topAlpha = 226
            bottomAlpha = 206
            strokeAlpha = 96
            innerAlpha = 54
            shadowAlpha = 10
            iconAlpha = 208
            labelAlpha = 214

            ' Selected only deepens the fills and stroke slightly toward the accent. Because hover
            ' and press run afterwards, a selected button that is hovered gets both tints, but
            ' hover's alphas replace selected's.
            If state.Selected Then
                topFill = ColorMath.Mix(topFill, accent, 0.035F)
                bottomFill = ColorMath.Mix(bottomFill, accent, 0.045F)
                stroke = ColorMath.Mix(stroke, accent, 0.18F)
                topAlpha = 236
                bottomAlpha = 216
                strokeAlpha = 116
            End If

            ' Hover also tints the icon and raises every alpha, including the inner stroke and
            ' shadow.
            If state.Hovered Then
                topFill = ColorMath.Mix(topFill, accent, 0.05F)
                bottomFill = ColorMath.Mix(bottomFill, accent, 0.06F)
                stroke = ColorMath.Mix(stroke, accent, 0.24F)
                icon = ColorMath.Mix(icon, accent, 0.08F)
                topAlpha = 244
                bottomAlpha = 226
                strokeAlpha = 126
                innerAlpha = 68
                shadowAlpha = 12
                iconAlpha = 226
                labelAlpha = 226
            End If

            ' Press rebuilds both fills from the toolbar's mid and bottom surfaces instead of
            ' blending further, which drops any selected or hover tint on the fills. The stroke
            ' still builds on earlier blends. Shadow alpha 0 makes the painter skip the elevation
            ' pass, and icon and label alphas keep the hover values if hover was also set.
            If state.Pressed Then
                topFill = ColorMath.Mix(toolbar.SurfaceMid, accent, 0.04F)
                bottomFill = ColorMath.Mix(toolbar.SurfaceBottom, accent, 0.06F)
                stroke = ColorMath.Mix(stroke, accent, 0.26F)
                topAlpha = 204
                bottomAlpha = 188
                strokeAlpha = 104
                innerAlpha = 48
                shadowAlpha = 0
            End If

            ' Disabled runs last and replaces every fill, stroke, icon and label colour and alpha,
            ' so no other flag is visible on a disabled button.
            If Not state.Enabled Then
                topFill = ColorMath.Mix(toolbar.SurfaceTop, toolbar.SurfaceMid, 0.55F)
                bottomFill = ColorMath.Mix(toolbar.SurfaceMid, toolbar.SurfaceBottom, 0.45F)
                stroke = toolbar.BorderOuter
                innerStroke = toolbar.BorderInner
                icon = ColorMath.Mix(text.Disabled, accent, 0.16F)
                label = text.Disabled
                topAlpha = 148
                bottomAlpha = 132
                strokeAlpha = 54
                innerAlpha = 28
                shadowAlpha = 0
                iconAlpha = 146
                labelAlpha = 150
            End If

            ' Highlight, BottomShade and SideRim depend only on Enabled. IconShadow and
            ' LabelShadow are always fully transparent. A zero alpha here makes the matching
            ' painter pass return early.
            Return New DRAVOLIOMediaButtonPalette() With {
                .TopFill = ColorMath.WithAlpha(topFill, topAlpha),
                .BottomFill = ColorMath.WithAlpha(bottomFill, bottomAlpha),
                .Stroke = ColorMath.WithAlpha(stroke, strokeAlpha),
                .InnerStroke = ColorMath.WithAlpha(innerStroke, innerAlpha),
                .Highlight = ColorMath.WithAlpha(toolbar.Sheen, If(state.Enabled, CByte(62), CByte(24))),
                .Shadow = ColorMath.WithAlpha(toolbar.Shadow, shadowAlpha),
                .BottomShade = ColorMath.WithAlpha(toolbar.Shadow, If(state.Enabled, CByte(12), CByte(0))),
                .SideRim = ColorMath.WithAlpha(toolbar.Sheen, If(state.Enabled, CByte(20), CByte(8))),
                .IconShadow = ColorMath.WithAlpha(toolbar.Shadow, CByte(0)),
                .LabelShadow = ColorMath.WithAlpha(toolbar.Shadow, CByte(0)),
                .Icon = ColorMath.WithAlpha(icon, iconAlpha),
                .Label = ColorMath.WithAlpha(label, labelAlpha)
            }

        End Function

    End Class

End Namespace
