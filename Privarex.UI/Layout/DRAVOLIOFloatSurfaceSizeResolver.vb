Imports SkiaSharp

Namespace Layout

    ''' <summary>
    ''' Standard sizes of the float surfaces from DRAVOLIOFloatSurfaceSizeTokens, in logical units:
    ''' the preferred size, held between the minimum and maximum and never wider or taller than the
    ''' kind's share of the available size. FillWidth takes the whole share of the width.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFloatSurfaceSizeResolver

        ''' <summary>
        ''' Holds one float surface kind's sizing numbers. TokensFor fills it, and
        ''' ResolveStandardSurface reads it.
        ''' </summary>
        Private Structure SurfaceTokens
            Friend PreferredWidth As Single
            Friend PreferredHeight As Single
            Friend MinWidth As Single
            Friend MinHeight As Single
            Friend MaxWidth As Single
            Friend MaxHeight As Single
            Friend WidthRatio As Single
            Friend HeightRatio As Single
            ''' <summary>
            ''' ContentInset has no fallback in TokensFor, so it stays at the structure default of 0
            ''' unless a kind sets it. Only DropDownMenu and DropDownList set it.
            ''' </summary>
            Friend ContentInset As Single
            Friend VisualOverflow As Single
        End Structure

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The result is computed from the kind's tokens, availableSize and the intent. The size
        ''' follows the order cap, then clamp, then the optional FillWidth override.
        ''' </summary>
        Friend Shared Function ResolveStandardSurface(kind As DRAVOLIOFloatSurfaceKind,
                                                      context As DRAVOLIOSizeContext,
                                                      availableSize As SKSize,
                                                      intent As DRAVOLIOSize) As DRAVOLIOSizeResult
            Dim tokens = TokensFor(kind)
            Dim normalizedIntent = DRAVOLIOSize.Normalize(intent)
            ' Each cap is the kind's maximum, lowered to its ratio share of the available length.
            ' For example, an available width of 1000 with a ratio of 0.5 and an infinite maximum
            ' gives a cap of 500.
            Dim capWidth = ResolveCap(availableSize.Width, tokens.WidthRatio, tokens.MaxWidth)
            Dim capHeight = ResolveCap(availableSize.Height, tokens.HeightRatio, tokens.MaxHeight)

            ' The preferred size is first raised to the minimum and then cut to the cap. For
            ' example, a preferred 300 with a minimum of 200 and a cap of 150 gives 150.
            Dim width = Clamp(tokens.PreferredWidth, tokens.MinWidth, capWidth)
            Dim height = Clamp(tokens.PreferredHeight, tokens.MinHeight, capHeight)
            Dim fillWidth = normalizedIntent.Kind = DRAVOLIOSizeIntentKind.FillWidth
            ' FillWidth uses the whole width cap, but only when that cap is finite. With an
            ' infinite cap (no usable width and no MaxWidth), the width stays at the clamped
            ' preferred value.
            If fillWidth AndAlso Not Single.IsInfinity(capWidth) Then width = capWidth

            ' The reported minimum is cut to the desired size, so it never exceeds it when the cap
            ' has shrunk the surface. The reported maximum is the cap pair and may be infinite.
            Return New DRAVOLIOSizeResult(
                New SKSize(width, height),
                New SKSize(Math.Min(tokens.MinWidth, width), Math.Min(tokens.MinHeight, height)),
                New SKSize(capWidth, capHeight),
                fillWidth,
                False,
                New DRAVOLIOLayoutInset(tokens.ContentInset),
                New DRAVOLIOLayoutInset(tokens.VisualOverflow),
                DRAVOLIOLayoutInset.Empty,
                False,
                normalizedIntent)
        End Function

        ''' <summary>
        ''' The standard size of the kind converted to pixels and centred in availableBoundsPx;
        ''' SKRect.Empty when the area is unusable.
        ''' </summary>
        Friend Shared Function ResolveCenteredBoundsPixel(kind As DRAVOLIOFloatSurfaceKind,
                                                          availableBoundsPx As SKRect,
                                                          dpi As Single,
                                                          intent As DRAVOLIOSize,
                                                          density As DRAVOLIOControlDensity) As SKRect
            ' Areas of 1 px or less in either direction give no bounds at all, instead of a
            ' degenerate rectangle.
            If availableBoundsPx.IsEmpty OrElse availableBoundsPx.Width <= 1.0F OrElse availableBoundsPx.Height <= 1.0F Then Return SKRect.Empty
            ' A floor of 0.01 keeps the division below from dividing by zero or by a negative
            ' value.
            Dim safeDpi = Math.Max(0.01F, dpi)
            ' dpi acts as a pixels-per-logical-unit factor. For example, 1500 px at 1.5 gives 1000
            ' logical units.
            Dim availableLogical As New SKSize(availableBoundsPx.Width / safeDpi, availableBoundsPx.Height / safeDpi)
            Dim context As New DRAVOLIOSizeContext(availableLogical, density, safeDpi, Nothing)
            Dim result = ResolveStandardSurface(kind, context, availableLogical, intent)
            ' The logical size is multiplied back by the same safeDpi, so pixels and logical units
            ' stay consistent both ways.
            Return CenterPixel(result.DesiredSize, availableBoundsPx, safeDpi)
        End Function

        ''' <summary>
        ''' A logical size scaled to pixels, fitted into the area and centred in it.
        ''' </summary>
        Friend Shared Function CenterPixel(sizeLogical As SKSize, availableBoundsPx As SKRect, dpi As Single) As SKRect
            ' Each side is cut to the area, so the returned rectangle never spills outside
            ' availableBoundsPx, even when the logical size exceeds it.
            Dim width = Math.Min(availableBoundsPx.Width, sizeLogical.Width * dpi)
            Dim height = Math.Min(availableBoundsPx.Height, sizeLogical.Height * dpi)
            ' A zero desired size, or one that scales below 2 px, ends here as SKRect.Empty.
            If width <= 1.0F OrElse height <= 1.0F Then Return SKRect.Empty
            ' The leftover space is split evenly on both sides. For example, a left of 100, an
            ' area width of 1000 and a width of 600 give a left of 300.
            Dim left = availableBoundsPx.Left + (availableBoundsPx.Width - width) / 2.0F
            Dim top = availableBoundsPx.Top + (availableBoundsPx.Height - height) / 2.0F
            Return New SKRect(left, top, left + width, top + height)
        End Function

        Private Shared Function ResolveCap(available As Single, ratio As Single, max As Single) As Single
            Dim cap = max
            ' NaN, infinite, zero or negative available lengths are ignored, so the cap stays at
            ' the maximum. That maximum is infinite for most kinds.
            If Not Single.IsNaN(available) AndAlso Not Single.IsInfinity(available) AndAlso available > 0.0F Then
                cap = Math.Min(cap, available * ratio)
            End If
            Return cap
        End Function

        ''' <summary>
        ''' The cap wins over the minimum, so a surface never outgrows its share of the area.
        ''' </summary>
        Private Shared Function Clamp(preferred As Single, min As Single, cap As Single) As Single
            ' The outer Max(0) keeps the result non-negative even if the cap is negative. An
            ' infinite cap leaves the larger of preferred and min.
            Return Math.Max(0.0F, Math.Min(Math.Max(preferred, min), cap))
        End Function

        ''' <summary>
        ''' Every field starts from the fallback tokens, with both maximums infinite. Each case then
        ''' overrides only the fields it names, and kinds not listed keep every fallback.
        ''' </summary>
        Private Shared Function TokensFor(kind As DRAVOLIOFloatSurfaceKind) As SurfaceTokens
            Dim t As New SurfaceTokens() With {
                .PreferredWidth = DRAVOLIOFloatSurfaceSizeTokens.FallbackPreferredWidthDip,
                .PreferredHeight = DRAVOLIOFloatSurfaceSizeTokens.FallbackPreferredHeightDip,
                .MinWidth = DRAVOLIOFloatSurfaceSizeTokens.FallbackMinWidthDip,
                .MinHeight = DRAVOLIOFloatSurfaceSizeTokens.FallbackMinHeightDip,
                .MaxWidth = Single.PositiveInfinity,
                .MaxHeight = Single.PositiveInfinity,
                .WidthRatio = DRAVOLIOFloatSurfaceSizeTokens.FallbackWidthRatio,
                .HeightRatio = DRAVOLIOFloatSurfaceSizeTokens.FallbackHeightRatio,
                .VisualOverflow = DRAVOLIOFloatSurfaceSizeTokens.DefaultVisualOverflowDip
            }
            Select Case kind
                ' DropDownMenu is the only kind with a finite MaxHeight. It keeps the fallback
                ' MinWidth and an infinite MaxWidth.
                Case DRAVOLIOFloatSurfaceKind.DropDownMenu
                    t.PreferredWidth = DRAVOLIOFloatSurfaceSizeTokens.DropDownMenuPreferredWidthDip
                    t.PreferredHeight = DRAVOLIOFloatSurfaceSizeTokens.DropDownMenuPreferredHeightDip
                    t.MinHeight = DRAVOLIOFloatSurfaceSizeTokens.DropDownMenuMinHeightDip
                    t.MaxHeight = DRAVOLIOFloatSurfaceSizeTokens.DropDownMenuMaxHeightDip
                    t.WidthRatio = DRAVOLIOFloatSurfaceSizeTokens.DropDownMenuWidthRatio
                    t.HeightRatio = DRAVOLIOFloatSurfaceSizeTokens.DropDownMenuHeightRatio
                    t.ContentInset = DRAVOLIOFloatSurfaceSizeTokens.DropDownMenuContentInsetDip
                ' DropDownList keeps the fallback preferred height and minimums. Its height comes
                ' only from the fallback numbers and its own height ratio.
                Case DRAVOLIOFloatSurfaceKind.DropDownList
                    t.PreferredWidth = DRAVOLIOFloatSurfaceSizeTokens.DropDownListPreferredWidthDip
                    t.WidthRatio = DRAVOLIOFloatSurfaceSizeTokens.DropDownListWidthRatio
                    t.HeightRatio = DRAVOLIOFloatSurfaceSizeTokens.DropDownListHeightRatio
                    t.ContentInset = DRAVOLIOFloatSurfaceSizeTokens.DropDownListContentInsetDip
                ' Tooltip and ToastStack keep the fallback preferred and minimum sizes. They
                ' differ only in their ratio caps and visual overflow.
                Case DRAVOLIOFloatSurfaceKind.Tooltip
                    t.WidthRatio = DRAVOLIOFloatSurfaceSizeTokens.TooltipWidthRatio
                    t.HeightRatio = DRAVOLIOFloatSurfaceSizeTokens.TooltipHeightRatio
                    t.VisualOverflow = DRAVOLIOFloatSurfaceSizeTokens.TooltipVisualOverflowDip
                Case DRAVOLIOFloatSurfaceKind.ToastStack
                    t.WidthRatio = DRAVOLIOFloatSurfaceSizeTokens.ToastStackWidthRatio
                    t.HeightRatio = DRAVOLIOFloatSurfaceSizeTokens.ToastStackHeightRatio
                    t.VisualOverflow = DRAVOLIOFloatSurfaceSizeTokens.ToastStackVisualOverflowDip
                Case DRAVOLIOFloatSurfaceKind.MessageBox
                    t.PreferredWidth = DRAVOLIOFloatSurfaceSizeTokens.MessageBoxPreferredWidthDip
                    t.PreferredHeight = DRAVOLIOFloatSurfaceSizeTokens.MessageBoxPreferredHeightDip
                    t.MinWidth = DRAVOLIOFloatSurfaceSizeTokens.MessageBoxMinWidthDip
                    t.MinHeight = DRAVOLIOFloatSurfaceSizeTokens.MessageBoxMinHeightDip
                    ' MessageBox is the only kind with a finite MaxWidth, so its width cap is the
                    ' smaller of that maximum and its ratio share.
                    t.MaxWidth = DRAVOLIOFloatSurfaceSizeTokens.MessageBoxMaxWidthDip
                    t.WidthRatio = DRAVOLIOFloatSurfaceSizeTokens.MessageBoxWidthRatio
                    t.HeightRatio = DRAVOLIOFloatSurfaceSizeTokens.MessageBoxHeightRatio
                    t.VisualOverflow = DRAVOLIOFloatSurfaceSizeTokens.MessageBoxVisualOverflowDip
                Case DRAVOLIOFloatSurfaceKind.FilePicker
                    t.PreferredWidth = DRAVOLIOFloatSurfaceSizeTokens.FilePickerPreferredWidthDip
                    t.PreferredHeight = DRAVOLIOFloatSurfaceSizeTokens.FilePickerPreferredHeightDip
                    t.MinWidth = DRAVOLIOFloatSurfaceSizeTokens.FilePickerMinWidthDip
                    t.MinHeight = DRAVOLIOFloatSurfaceSizeTokens.FilePickerMinHeightDip
                    t.WidthRatio = DRAVOLIOFloatSurfaceSizeTokens.FilePickerWidthRatio
                    t.HeightRatio = DRAVOLIOFloatSurfaceSizeTokens.FilePickerHeightRatio
                    t.VisualOverflow = DRAVOLIOFloatSurfaceSizeTokens.FilePickerVisualOverflowDip
                ' FileExplorer sets the same fields as FilePicker, each from its own token.
                ' Neither sets a maximum, so both are capped only by their ratio shares.
                Case DRAVOLIOFloatSurfaceKind.FileExplorer
                    t.PreferredWidth = DRAVOLIOFloatSurfaceSizeTokens.FileExplorerPreferredWidthDip
                    t.PreferredHeight = DRAVOLIOFloatSurfaceSizeTokens.FileExplorerPreferredHeightDip
                    t.MinWidth = DRAVOLIOFloatSurfaceSizeTokens.FileExplorerMinWidthDip
                    t.MinHeight = DRAVOLIOFloatSurfaceSizeTokens.FileExplorerMinHeightDip
                    t.WidthRatio = DRAVOLIOFloatSurfaceSizeTokens.FileExplorerWidthRatio
                    t.HeightRatio = DRAVOLIOFloatSurfaceSizeTokens.FileExplorerHeightRatio
                    t.VisualOverflow = DRAVOLIOFloatSurfaceSizeTokens.FileExplorerVisualOverflowDip
            End Select
            Return t
        End Function

    End Class

End Namespace
