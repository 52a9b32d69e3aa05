' Gathers the property grid's fixed design metrics in device-independent units. It adds shared,
' stateless helpers that convert dips to pixels, carve the grid area out of the control bounds and
' clamp a scroll offset into range. The private constructor means the class is only used through
' its shared members.
Imports Privarex.UI.Theming

Namespace Components
    Friend NotInheritable Class DRAVOLIOPropertyGridTokens
        Friend Const SurfaceRadiusDip As Single = 13.0F
        Friend Const HeaderHeightDip As Single = 38.0F
        Friend Const CategoryHeightDip As Single = 25.0F
        Friend Const RowHeightDip As Single = 29.0F
        Friend Const ContentInsetDip As Single = 10.0F
        Friend Const NameColumnWidthDip As Single = 145.0F
        Friend Const CellInsetDip As Single = 8.0F
        Friend Const SplitterStrokeDip As Single = 1.0F

        ''' <summary>
        ''' The layout plan passes these sizes to its responsive thresholds.
        ''' </summary>
        Friend Shared ReadOnly DesiredSizeDip As New SkiaSharp.SKSize(360.0F, 420.0F)
        Friend Shared ReadOnly MinimumSizeDip As New SkiaSharp.SKSize(260.0F, 220.0F)

        Private Sub New()
        End Sub

        Friend Shared Function ToPx(valueDip As Single, dpi As Single) As Single
            Dim safeDpi = dpi
            ' An invalid DPI falls back to 1, so the dip value comes back unchanged; for example,
            ' 10 dip at 1.5 gives 15 px.
            If Single.IsNaN(safeDpi) OrElse Single.IsInfinity(safeDpi) OrElse safeDpi <= 0.0F Then
                safeDpi = 1.0F
            End If

            Return valueDip * safeDpi
        End Function

        Friend Shared Function ResolveGridRect(boundsPx As SkiaSharp.SKRect, dpi As Single) As SkiaSharp.SKRect
            Dim inset As Single = ToPx(ContentInsetDip, dpi)
            Dim headerHeight As Single = ToPx(HeaderHeightDip, dpi)
            ' The top moves down by the header height, while the other sides use the content
            ' inset. For example, at DPI 2 the bounds 0,0,360,420 become 20,76,340,400. Nothing
            ' clamps here, so small bounds can give an inverted rect.
            Return New SkiaSharp.SKRect(
                boundsPx.Left + inset,
                boundsPx.Top + headerHeight,
                boundsPx.Right - inset,
                boundsPx.Bottom - inset)
        End Function

        Friend Shared Function NormalizeScrollOffset(offsetPx As Single, totalContentHeightPx As Single, viewportHeightPx As Single) As Single
            ' A negative or non-finite offset snaps to the top.
            If Single.IsNaN(offsetPx) OrElse Single.IsInfinity(offsetPx) OrElse offsetPx < 0.0F Then
                Return 0.0F
            End If

            ' Example: content of 1000 in a 300 viewport gives a max of 700, so an offset of 850
            ' returns 700. Content shorter than the viewport gives a max of 0.
            Dim maxOffset As Single = Math.Max(0.0F, totalContentHeightPx - Math.Max(0.0F, viewportHeightPx))
            If offsetPx > maxOffset Then
                Return maxOffset
            End If

            Return offsetPx
        End Function
    End Class
End Namespace
