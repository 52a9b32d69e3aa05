' Turns a responsive layout profile into pixel sizes, visibility flags and visible row and column
' caps for the pivot table. Create is the only way to build one: it derives three scale factors
' from the profile, picks caps and flags from the profile's mode, multiplies base sizes by the
' matching factor and passes them to the private constructor, which sanitizes every value again.
' When no profile is given, both Create and the constructor resolve one from Thresholds with empty
' size inputs.
Option Strict On
Option Explicit On

Imports Privarex.UI.Layout

Namespace Components

    ''' <summary>
    ''' Pure responsive pivot layout plan. The control owns drawing and input, but this type owns compact-state geometry.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPivotTableLayoutPlan

        ''' <summary>
        ''' Shared breakpoint set passed to the resolver whenever a fallback profile has to be
        ''' built.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As DRAVOLIOResponsiveLayoutThresholds =
            New DRAVOLIOResponsiveLayoutThresholds(
                920.0F,
                500.0F,
                740.0F,
                380.0F,
                480.0F,
                260.0F,
                280.0F,
                170.0F)

        Private Sub New(ByVal profile As DRAVOLIOResponsiveLayoutProfile,
                        ByVal dpi As Single,
                        ByVal contentInsetPx As Single,
                        ByVal headerHeightPx As Single,
                        ByVal headerGapPx As Single,
                        ByVal footerHeightPx As Single,
                        ByVal footerGapPx As Single,
                        ByVal gridHeaderHeightPx As Single,
                        ByVal gridInnerInsetPx As Single,
                        ByVal rowHeightPx As Single,
                        ByVal rowGapPx As Single,
                        ByVal summaryWidthPx As Single,
                        ByVal maxVisibleRows As Integer,
                        ByVal maxVisibleColumns As Integer,
                        ByVal showHeader As Boolean,
                        ByVal showHeaderSummary As Boolean,
                        ByVal showFooter As Boolean,
                        ByVal showTotalColumn As Boolean)

            ' A null profile is replaced by one resolved from an empty context, an empty size and
            ' the default size, so Mode and DpiScale can be read without a null check.
            Dim safeProfile As DRAVOLIOResponsiveLayoutProfile = If(profile,
                DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                    DRAVOLIOSizeLayoutIntegrationContext.Empty,
                    SkiaSharp.SKSize.Empty,
                    DRAVOLIOSize.Default,
                    Thresholds))

            Me.ResponsiveProfile = safeProfile
            Me.Mode = safeProfile.Mode
            ' A NaN, infinite or non-positive dpi falls back to the profile's DpiScale, and the
            ' result never drops below 0.64.
            Me.Dpi = Math.Max(0.64F, PositiveOrDefault(dpi, safeProfile.DpiScale))
            Me.ContentInsetPx = PositiveOrZero(contentInsetPx)
            Me.HeaderHeightPx = PositiveOrZero(headerHeightPx)
            Me.HeaderGapPx = PositiveOrZero(headerGapPx)
            Me.FooterHeightPx = PositiveOrZero(footerHeightPx)
            Me.FooterGapPx = PositiveOrZero(footerGapPx)
            Me.GridHeaderHeightPx = PositiveOrZero(gridHeaderHeightPx)
            Me.GridInnerInsetPx = PositiveOrZero(gridInnerInsetPx)
            ' Bad input falls back to 12, and the stored row height is never below 12 pixels even
            ' when the scaled height would be smaller.
            Me.RowHeightPx = Math.Max(12.0F, PositiveOrDefault(rowHeightPx, 12.0F))
            Me.RowGapPx = PositiveOrZero(rowGapPx)
            Me.SummaryWidthPx = PositiveOrZero(summaryWidthPx)
            ' Caps are floored at 1, so at least one row and one column are always allowed.
            Me.MaxVisibleRows = Math.Max(1, maxVisibleRows)
            Me.MaxVisibleColumns = Math.Max(1, maxVisibleColumns)
            Me.ShowHeader = showHeader
            Me.ShowHeaderSummary = showHeaderSummary
            Me.ShowFooter = showFooter
            Me.ShowTotalColumn = showTotalColumn
        End Sub

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property Mode As DRAVOLIOResponsiveLayoutMode
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property ContentInsetPx As Single
        Friend ReadOnly Property HeaderHeightPx As Single
        Friend ReadOnly Property HeaderGapPx As Single
        Friend ReadOnly Property FooterHeightPx As Single
        Friend ReadOnly Property FooterGapPx As Single
        Friend ReadOnly Property GridHeaderHeightPx As Single
        Friend ReadOnly Property GridInnerInsetPx As Single
        Friend ReadOnly Property RowHeightPx As Single
        Friend ReadOnly Property RowGapPx As Single
        Friend ReadOnly Property SummaryWidthPx As Single
        Friend ReadOnly Property MaxVisibleRows As Integer
        Friend ReadOnly Property MaxVisibleColumns As Integer
        Friend ReadOnly Property ShowHeader As Boolean
        Friend ReadOnly Property ShowHeaderSummary As Boolean
        Friend ReadOnly Property ShowFooter As Boolean
        Friend ReadOnly Property ShowTotalColumn As Boolean

        Friend Shared Function Create(ByVal profile As DRAVOLIOResponsiveLayoutProfile) As DRAVOLIOPivotTableLayoutPlan
            Dim p As DRAVOLIOResponsiveLayoutProfile = If(profile,
                DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                    DRAVOLIOSizeLayoutIntegrationContext.Empty,
                    SkiaSharp.SKSize.Empty,
                    DRAVOLIOSize.Default,
                    Thresholds))

            ' Each factor is the profile DPI times one of its scales, floored at 0.64: DpiScale
            ' 1.5 with ChromeScale 0.8 gives 1.2, making the header 42 × 1.2 = 50.4 px and the
            ' summary width 300 × 1.2 = 360 px, while a product of 0.5 is raised to 0.64.
            Dim chromeDpi As Single = Math.Max(0.64F, p.DpiScale * p.ChromeScale)
            Dim gapDpi As Single = Math.Max(0.64F, p.DpiScale * p.GapScale)
            Dim contentDpi As Single = Math.Max(0.64F, p.DpiScale * p.ContentScale)
            ' Collapsed hides the header and totals; the footer shows only in Full, Dense and
            ' Compact, and the header summary only in Full and Dense, so any other mode also loses
            ' the footer.
            Dim showHeader As Boolean = p.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
            Dim showFooter As Boolean = p.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse
                                        p.Mode = DRAVOLIOResponsiveLayoutMode.Dense OrElse
                                        p.Mode = DRAVOLIOResponsiveLayoutMode.Compact
            Dim showHeaderSummary As Boolean = p.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse
                                            p.Mode = DRAVOLIOResponsiveLayoutMode.Dense
            Dim showTotals As Boolean = p.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
            Dim maxRows As Integer
            Dim maxColumns As Integer

            ' Caps shrink with the mode: Full 9 by 5, Dense 8 by 4, Compact 6 by 3, and each
            ' Math.Min keeps the value at or under the Full caps.
            Select Case p.Mode
                Case DRAVOLIOResponsiveLayoutMode.Full
                    maxRows = 9
                    maxColumns = 5
                Case DRAVOLIOResponsiveLayoutMode.Dense
                    maxRows = Math.Min(8, 9)
                    maxColumns = Math.Min(4, 5)
                Case DRAVOLIOResponsiveLayoutMode.Compact
                    maxRows = Math.Min(6, 9)
                    maxColumns = Math.Min(3, 5)
                ' Collapsed and any other mode value land here, allowing 4 rows and a single
                ' column.
                Case Else
                    maxRows = Math.Min(4, 9)
                    maxColumns = 1
            End Select

            ' A hidden header or footer gets zero height and zero gap, so no space is reserved for
            ' it; the plan's Dpi is the chrome factor, while row height uses the content factor
            ' and gaps the gap factor.
            Return New DRAVOLIOPivotTableLayoutPlan(
                p,
                chromeDpi,
                16.0F * chromeDpi,
                If(showHeader, 42.0F * chromeDpi, 0.0F),
                If(showHeader, 10.0F * gapDpi, 0.0F),
                If(showFooter, 26.0F * chromeDpi, 0.0F),
                If(showFooter, 8.0F * gapDpi, 0.0F),
                34.0F * chromeDpi,
                6.0F * gapDpi,
                36.0F * contentDpi,
                4.0F * gapDpi,
                300.0F * chromeDpi,
                maxRows,
                maxColumns,
                showHeader,
                showHeaderSummary,
                showFooter,
                showTotals)
        End Function

        ''' <summary>
        ''' NaN, infinities, zero and negatives all become the fallback, for values where zero has
        ''' no use.
        ''' </summary>
        Private Shared Function PositiveOrDefault(ByVal value As Single, ByVal fallback As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return fallback
            Return value
        End Function

        ''' <summary>
        ''' Unlike PositiveOrDefault, zero is kept, and NaN, infinities and negatives become 0.
        ''' </summary>
        Private Shared Function PositiveOrZero(ByVal value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
            Return value
        End Function
    End Class
End Namespace
