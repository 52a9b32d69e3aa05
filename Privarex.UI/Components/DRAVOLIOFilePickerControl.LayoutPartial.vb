' Places the picker's child controls inside the content area for the current DPI. LayoutChildren
' asks DRAVOLIOFilePickerLayoutBuilder for a set of pixel rectangles, stores them in _layout for
' the renderer, and hands each child its rectangle. The two footer buttons are instead sized here
' from fixed design measurements. Every rectangle is converted from pixels to logical units, by
' dividing by the DPI, before it reaches a child.
Imports SkiaSharp

Imports Privarex.UI.Controls
Imports Privarex.UI.General
Imports Privarex.UI.Values

Namespace Components
    Partial Public NotInheritable Class DRAVOLIOFilePickerControl

        Private Sub LayoutChildren(boundsPx As SKRect, dpi As Single, Optional layoutScale As Single = 1.0F)
            Dim safeDpi As Single = PixelSnap.SafeDpi(dpi)
            _layout = DRAVOLIOFilePickerLayoutBuilder.Build(boundsPx, safeDpi, IsSaveMode, layoutScale)

            SetControlLogicalBounds(_navigationBar, _layout.NavigationBarRect, safeDpi)
            If _browser IsNot Nothing Then SetControlLogicalBounds(_browser, _layout.BrowserRect, safeDpi)

            LayoutFooterButtons(_layout.ButtonsBarRect, safeDpi, layoutScale)

            SetControlLogicalBounds(_footerLabel, _layout.FooterLabelRect, safeDpi)

            If _fileNameBox IsNot Nothing Then
                _fileNameBox.Visible = IsSaveMode
                SetControlLogicalBounds(_fileNameBox, _layout.FileNameBoxRect, safeDpi)
            End If
        End Sub

        ''' <summary>
        ''' Lays out the primary and Cancel buttons side by side from the left of the button bar.
        ''' Sizes are design values times DPI times layoutScale, with layoutScale clamped to
        ''' 0.62–1.22. For example, DPI 1.5 and scale 1 give a margin of 27, a gap of 15, a height
        ''' of 63 and a width of 177 px. Height is capped at the bar height. If two buttons plus the
        ''' gap don't fit, they share the space: a 300 px bar leaves 246 px, so each button becomes
        ''' (246 − 15) / 2 = 115.5 px wide, and never less than 1 px.
        ''' </summary>
        Private Sub LayoutFooterButtons(buttonsAreaPx As SKRect, dpi As Single, Optional layoutScale As Single = 1.0F)
            Dim safeDpi As Single = PixelSnap.SafeDpi(dpi)
            Dim scale As Single = safeDpi * Math.Max(0.62F, Math.Min(1.22F, layoutScale))

            Dim outerMarginPx As Single = 18.0F * scale
            Dim buttonGapPx As Single = 10.0F * scale
            Dim buttonHeightPx As Single = 42.0F * scale
            Dim buttonWidthPx As Single = 118.0F * scale

            Dim leftStartPx As Single = buttonsAreaPx.Left + outerMarginPx
            Dim rightEndPx As Single = buttonsAreaPx.Right - outerMarginPx
            Dim availableWidthPx As Single = Math.Max(1.0F, rightEndPx - leftStartPx)

            If buttonHeightPx > buttonsAreaPx.Height Then
                buttonHeightPx = buttonsAreaPx.Height
            End If

            If (buttonWidthPx * 2.0F + buttonGapPx) > availableWidthPx Then
                buttonWidthPx = (availableWidthPx - buttonGapPx) / 2.0F

                If buttonWidthPx < 1.0F Then
                    buttonWidthPx = 1.0F
                End If
            End If

            Dim primaryLeftPx As Single = leftStartPx
            Dim buttonTopPx As Single = buttonsAreaPx.MidY - buttonHeightPx / 2.0F
            Dim primaryRect As New SKRect(primaryLeftPx, buttonTopPx, primaryLeftPx + buttonWidthPx, buttonTopPx + buttonHeightPx)
            Dim cancelRect As New SKRect(primaryRect.Right + buttonGapPx, buttonTopPx, primaryRect.Right + buttonGapPx + buttonWidthPx, buttonTopPx + buttonHeightPx)

            SetControlLogicalBounds(_primaryButton, primaryRect, safeDpi)
            SetControlLogicalBounds(_cancelButton, cancelRect, safeDpi)
        End Sub

        Private Sub SetControlLogicalBounds(ctrl As DRAVOLIOControlBase, rectPx As SKRect, dpi As Single)
            ApplyChildLogicalBounds(ctrl, rectPx, dpi)
        End Sub

        Private Sub ApplyChildLogicalBounds(ctrl As DRAVOLIOControlBase, rectPx As SKRect, dpi As Single)
            If ctrl Is Nothing Then
                Return
            End If

            Dim safeDpi As Single = PixelSnap.SafeDpi(dpi)

            ' An empty or inverted rectangle clears the child's bounds instead of passing a
            ' negative size on.
            If rectPx.IsEmpty OrElse rectPx.Width <= 0F OrElse rectPx.Height <= 0F Then
                ctrl.SetLocalLayoutBoundsInternal(SKRect.Empty)
                Return
            End If

            ' Converts pixels to logical units; at DPI 1.5 the rectangle (30, 60, 330, 120)
            ' becomes (20, 40, 220, 80).
            ctrl.SetLocalLayoutBoundsInternal(
                New SKRect(rectPx.Left / safeDpi,
                           rectPx.Top / safeDpi,
                           rectPx.Right / safeDpi,
                           rectPx.Bottom / safeDpi))
        End Sub
    End Class

End Namespace
