' Works out where each part of a media container goes inside a bounding rectangle: a pinned or
' floating toolbar, an inset preview frame, an optional footer along the bottom of the preview
' content, and the stage and viewport between them. Every size is measured in chrome units, where
' one unit is the sanitized dpi times the clamped chrome scale, and the width and height of the
' surface in units choose among fixed size tiers. Resolve is the only entry point, and the order
' of its steps matters. The pinned toolbar height is found first, then the footer height, which
' depends on it. Then the preview frame is placed below the toolbar, the footer is carved from the
' bottom of the preview content, the stage takes what is left, and a floating toolbar is placed
' over the stage only when no pinned toolbar fits.
Imports System.Math
Imports SkiaSharp
Imports Privarex.UI.General

Namespace Components

    Friend NotInheritable Class DRAVOLIOMediaContainerLayoutResolver

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns a plan whose rectangles are left empty whenever their part does not fit. A
        ''' pinned toolbar is attempted only when both toolbarChromeAllowed and reserveToolbarChrome
        ''' are true. When chrome is allowed but nothing was pinned, the toolbar falls back to
        ''' floating over the stage.
        ''' </summary>
        Friend Shared Function Resolve(bounds As SKRect, dpi As Single, toolbarChromeAllowed As Boolean, reserveToolbarChrome As Boolean, showFooter As Boolean, toolbarActionCount As Integer, Optional toolbarGroupBreakCount As Integer = 1, Optional chromeScale As Single = 1.0F) As DRAVOLIOMediaContainerLayoutPlan
            dpi = PixelSnap.SafeDpi(dpi)
            Dim safeChromeScale = SanitizeChromeScale(chromeScale)
            ' With a chrome scale of 2.0 this is dpi × 1.24, because the scale is clamped before
            ' use.
            Dim chromeUnitPx = ResolveChromeUnitPx(dpi, safeChromeScale)
            Dim surface = PixelSnap.SnapRectHalf(bounds)
            Dim plan As New DRAVOLIOMediaContainerLayoutPlan With {
                .Surface = surface,
                .PreviewFrame = SKRect.Empty,
                .Toolbar = SKRect.Empty,
                .Stage = SKRect.Empty,
                .Viewport = SKRect.Empty,
                .Footer = SKRect.Empty,
                .ToolbarFloating = False
            }
            ' A surface of one pixel or less in either direction returns a plan in which only
            ' Surface is set.
            If surface.Width <= 1.0F OrElse surface.Height <= 1.0F Then
                Return plan
            End If

            Dim reserveToolbarChromeNow = If(toolbarChromeAllowed, reserveToolbarChrome, False)
            Dim toolbarAllocatedHeightPx = If(reserveToolbarChromeNow, ResolvePinnedToolbarHeightPx(surface, dpi, safeChromeScale, toolbarActionCount, toolbarGroupBreakCount), 0.0F)
            ' A height of zero means the toolbar does not fit, so the code reserves no band for it
            ' and lets the floating path below take over.
            If toolbarAllocatedHeightPx <= 1.0F Then
                reserveToolbarChromeNow = False
            End If
            ' The footer is sized after the toolbar because its upper limit is the height that
            ' remains once the toolbar is taken off.
            Dim footerHeightPx = ResolveFooterHeightPx(surface, dpi, safeChromeScale, showFooter, toolbarAllocatedHeightPx)
            Dim stageTop = surface.Top
            If reserveToolbarChromeNow Then
                ' The band keeps the full surface width and never runs past the surface bottom,
                ' and the stage starts at its snapped bottom edge.
                plan.Toolbar = PixelSnap.SnapRectHalf(New SKRect(surface.Left, surface.Top, surface.Right, Min(surface.Bottom, surface.Top + toolbarAllocatedHeightPx)))
                plan.ToolbarFloating = False
                stageTop = plan.Toolbar.Bottom
            End If
            Dim previewFrame = ResolvePreviewFrameRect(surface, dpi, safeChromeScale, stageTop)
            Dim previewContent = ResolvePreviewContentRect(previewFrame, dpi, safeChromeScale)
            plan.PreviewFrame = previewFrame
            ' The footer may only take height beyond 82 units of stage. With a unit of 1, content
            ' 300 tall and a footer of 72, it gets min(72, 218) = 72. With content 120 tall it
            ' gets min(72, 38) = 38, so 82 stays for the stage.
            If footerHeightPx > 1.0F AndAlso previewContent.Height > 82.0F * chromeUnitPx Then
                Dim footerTop = Max(previewContent.Top, previewContent.Bottom - Min(footerHeightPx, Max(0.0F, previewContent.Height - 82.0F * chromeUnitPx)))
                If previewContent.Bottom - footerTop > 1.0F Then
                    plan.Footer = PixelSnap.SnapRectHalf(New SKRect(previewContent.Left, footerTop, previewContent.Right, previewContent.Bottom))
                End If
            End If

            Dim stageTopPx = previewContent.Top
            ' The stage runs down to the footer's top when a footer was placed, and otherwise to
            ' the bottom of the preview content. It is clamped so it never turns upside down.
            Dim stageBottomPx = If(plan.Footer.Width > 1.0F AndAlso plan.Footer.Height > 1.0F, plan.Footer.Top, previewContent.Bottom)
            If stageBottomPx < stageTopPx Then stageBottomPx = stageTopPx
            plan.Stage = PixelSnap.SnapRectHalf(New SKRect(previewContent.Left, stageTopPx, previewContent.Right, stageBottomPx))
            plan.Viewport = DRAVOLIOMediaViewportLayoutResolver.ResolveViewportRect(plan.Stage, dpi)
            ' The floating toolbar is placed over the stage that has just been resolved, so the
            ' stage must be settled before this step.
            If toolbarChromeAllowed AndAlso Not reserveToolbarChromeNow Then
                plan.ToolbarFloating = True
                plan.Toolbar = DRAVOLIOMediaToolbarLayoutResolver.ResolveFloatingToolbarRect(plan.Stage, dpi, toolbarActionCount, toolbarGroupBreakCount, safeChromeScale)
            End If
            Return plan
        End Function

        ''' <summary>
        ''' Returns 0 when the toolbar cannot be pinned. Otherwise it returns a height of at least
        ''' 46 units. For example, an 800×600 surface with a unit of 1 aims for 112, and if the
        ''' buttons do not fit at 112 it retries at 46.
        ''' </summary>
        Private Shared Function ResolvePinnedToolbarHeightPx(surface As SKRect, dpi As Single, chromeScale As Single, toolbarActionCount As Integer, toolbarGroupBreakCount As Integer) As Single
            If surface.Width <= 1.0F OrElse surface.Height <= 1.0F Then Return 0.0F
            dpi = PixelSnap.SafeDpi(dpi)
            Dim chromeUnitPx = ResolveChromeUnitPx(dpi, chromeScale)
            Dim widthScaleUnits = surface.Width / chromeUnitPx
            Dim heightScaleUnits = surface.Height / chromeUnitPx
            ' Below 330 by 260 units there is never a pinned toolbar.
            If widthScaleUnits < 330.0F OrElse heightScaleUnits < 260.0F Then Return 0.0F
            Dim targetHeightScaleUnits As Single
            If widthScaleUnits >= 720.0F AndAlso heightScaleUnits >= 500.0F Then
                targetHeightScaleUnits = 112.0F
            ElseIf widthScaleUnits >= 560.0F AndAlso heightScaleUnits >= 390.0F Then
                targetHeightScaleUnits = 92.0F
            Else
                targetHeightScaleUnits = 56.0F
            End If

            ' Buttons without labels or glyphs are built only to test whether this many actions
            ' and group breaks fit across the width.
            Dim sizingSpecs = CreateSizingSpecs(toolbarActionCount, toolbarGroupBreakCount)
            If sizingSpecs.Length = 0 Then Return 0.0F
            Dim sideInsetPx = ResolvePinnedToolbarSideInsetPx(surface, dpi, chromeScale)
            ' Fitting is tested against the same side inset that the toolbar resolver's command
            ' lane uses later, so that the fit test and the final layout agree.
            Dim availableWidthPx = Max(0.0F, surface.Width - sideInsetPx * 2.0F)
            Dim targetHeightPx = targetHeightScaleUnits * chromeUnitPx
            If Not DRAVOLIOMediaButtonStripLayoutResolver.CanFitAll(sizingSpecs, availableWidthPx, targetHeightPx, dpi, False, chromeScale) Then
                targetHeightPx = 46.0F * chromeUnitPx
                If Not DRAVOLIOMediaButtonStripLayoutResolver.CanFitAll(sizingSpecs, availableWidthPx, targetHeightPx, dpi, False, chromeScale) Then Return 0.0F
            End If

            ' At least 118 units of the surface are left below the toolbar, except that the cap
            ' never drops under 46 units. For the 800×600 case, min(112, 482) keeps 112.
            Dim maxHeight = Max(46.0F * chromeUnitPx, surface.Height - 118.0F * chromeUnitPx)
            targetHeightPx = Min(targetHeightPx, maxHeight)
            If targetHeightPx < 46.0F * chromeUnitPx Then Return 0.0F
            Return Max(1.0F, targetHeightPx)
        End Function

        ''' <summary>
        ''' Returns 0, meaning no footer, when it is turned off, when the surface is under 210 by
        ''' 150 units, or when fewer than 42 units would fit. Resolve applies its own stage-height
        ''' limit afterwards.
        ''' </summary>
        Private Shared Function ResolveFooterHeightPx(surface As SKRect, dpi As Single, chromeScale As Single, showFooter As Boolean, toolbarHeightPx As Single) As Single
            If Not showFooter Then Return 0.0F
            If surface.Width <= 1.0F OrElse surface.Height <= 1.0F Then Return 0.0F
            dpi = PixelSnap.SafeDpi(dpi)
            Dim chromeUnitPx = ResolveChromeUnitPx(dpi, chromeScale)
            Dim widthScaleUnits = surface.Width / chromeUnitPx
            Dim heightScaleUnits = surface.Height / chromeUnitPx
            If widthScaleUnits < 210.0F OrElse heightScaleUnits < 150.0F Then Return 0.0F
            Dim targetHeightScaleUnits As Single
            If widthScaleUnits >= 720.0F AndAlso heightScaleUnits >= 500.0F Then
                targetHeightScaleUnits = 72.0F
            ElseIf widthScaleUnits >= 560.0F AndAlso heightScaleUnits >= 390.0F Then
                targetHeightScaleUnits = 62.0F
            ElseIf widthScaleUnits >= 330.0F AndAlso heightScaleUnits >= 260.0F Then
                targetHeightScaleUnits = 50.0F
            Else
                targetHeightScaleUnits = 42.0F
            End If
            Dim targetHeightPx = targetHeightScaleUnits * chromeUnitPx
            Dim remainingAfterToolbar = surface.Height - toolbarHeightPx
            ' The 82 units kept here is the same stage minimum that Resolve enforces. With
            ' 800×600, a unit of 1 and a toolbar of 112, the footer stays at min(72, 600 − 112 −
            ' 82) = 72.
            Dim maxFooterHeight = Max(0.0F, remainingAfterToolbar - 82.0F * chromeUnitPx)
            targetHeightPx = Min(targetHeightPx, maxFooterHeight)
            If targetHeightPx < 42.0F * chromeUnitPx Then Return 0.0F
            Return targetHeightPx
        End Function

        ''' <summary>
        ''' Builds placeholder buttons in which the first count − breaks share group 0 and each
        ''' later button opens a new group. Five actions with 3 breaks give groups 0, 0, 1, 2, 3.
        ''' </summary>
        Private Shared Function CreateSizingSpecs(actionCount As Integer, groupBreakCount As Integer) As DRAVOLIOMediaButtonSpec()
            Dim safeActionCount = Max(0, actionCount)
            If safeActionCount = 0 Then Return Array.Empty(Of DRAVOLIOMediaButtonSpec)()
            ' The number of breaks is clamped to 0..count − 1, so it never exceeds the number of
            ' gaps between buttons.
            Dim safeGroupBreakCount = Max(0, Min(Max(0, safeActionCount - 1), groupBreakCount))
            Dim specs(0 To safeActionCount - 1) As DRAVOLIOMediaButtonSpec
            Dim groupId = 0
            Dim firstSecondaryIndex = safeActionCount - safeGroupBreakCount
            For index = 0 To safeActionCount - 1
                If index > 0 AndAlso index >= firstSecondaryIndex Then
                    groupId += 1
                End If
                specs(index) = New DRAVOLIOMediaButtonSpec(index + 1, String.Empty, groupId, DRAVOLIOMediaButtonGlyphKind.None)
            Next
            Return specs
        End Function

        ''' <summary>
        ''' Keep these thresholds in step with the pinned side inset in
        ''' DRAVOLIOMediaToolbarLayoutResolver. The width measured here for fitting is the width the
        ''' command lane later lays out into.
        ''' </summary>
        Private Shared Function ResolvePinnedToolbarSideInsetPx(surface As SKRect, dpi As Single, chromeScale As Single) As Single
            dpi = PixelSnap.SafeDpi(dpi)
            Dim chromeUnitPx = ResolveChromeUnitPx(dpi, chromeScale)
            Dim widthScaleUnits = surface.Width / chromeUnitPx
            If widthScaleUnits <= 330.0F Then Return 7.0F * chromeUnitPx
            If widthScaleUnits <= 560.0F Then Return 12.0F * chromeUnitPx
            Return 28.0F * chromeUnitPx
        End Function

        ''' <summary>
        ''' With a toolbar, the top inset reaches from the surface top to the toolbar bottom plus a
        ''' gap. Without one, the top uses the side inset. If the frame comes out too small, it is
        ''' retried without the toolbar offset. If it is still too small, the unsnapped surface is
        ''' returned.
        ''' </summary>
        Private Shared Function ResolvePreviewFrameRect(surface As SKRect, dpi As Single, chromeScale As Single, reservedToolbarBottom As Single) As SKRect
            If surface.Width <= 1.0F OrElse surface.Height <= 1.0F Then Return SKRect.Empty
            dpi = PixelSnap.SafeDpi(dpi)
            Dim chromeUnitPx = ResolveChromeUnitPx(dpi, chromeScale)
            Dim sideInsetPx = ResolvePreviewSideInsetDip(surface, dpi, chromeScale) * chromeUnitPx
            Dim bottomInsetPx = ResolvePreviewBottomInsetDip(surface, dpi, chromeScale) * chromeUnitPx
            Dim topGapPx = ResolvePreviewTopGapAfterToolbarDip(surface, dpi, chromeScale) * chromeUnitPx
            sideInsetPx = Max(0.0F, sideInsetPx)
            bottomInsetPx = Max(0.0F, bottomInsetPx)
            Dim topInsetPx = sideInsetPx
            If reservedToolbarBottom > surface.Top + 0.5F Then
                topInsetPx = reservedToolbarBottom - surface.Top + topGapPx
            End If
            Dim rawFrame As New SKRect(surface.Left + sideInsetPx, surface.Top + topInsetPx, surface.Right - sideInsetPx, surface.Bottom - bottomInsetPx)
            If rawFrame.Width <= 1.0F OrElse rawFrame.Height <= 1.0F Then
                rawFrame = New SKRect(surface.Left + sideInsetPx, surface.Top + sideInsetPx, surface.Right - sideInsetPx, surface.Bottom - bottomInsetPx)
            End If
            If rawFrame.Width <= 1.0F OrElse rawFrame.Height <= 1.0F Then Return surface
            Return PixelSnap.SnapRectHalf(rawFrame)
        End Function

        Private Shared Function ResolvePreviewContentRect(previewFrame As SKRect, dpi As Single, chromeScale As Single) As SKRect
            If previewFrame.Width <= 1.0F OrElse previewFrame.Height <= 1.0F Then Return SKRect.Empty
            dpi = PixelSnap.SafeDpi(dpi)
            Dim chromeUnitPx = ResolveChromeUnitPx(dpi, chromeScale)
            ' The preview content sits a hairline of one chrome unit inside the frame. If that
            ' would leave one pixel or less, the frame itself is used.
            Dim insetPx = Max(0.0F, 1.0F * chromeUnitPx)
            Dim rawContent = PixelSnap.InsetAll(previewFrame, insetPx)
            If rawContent.Width <= 1.0F OrElse rawContent.Height <= 1.0F Then Return previewFrame
            Return PixelSnap.SnapRect(rawContent, dpi)
        End Function

        ''' <summary>
        ''' This ladder and the two below share the 330/260, 560/390 and 720/500 unit breakpoints. A
        ''' surface falls to a smaller tier as soon as either its width or its height is at or below
        ''' a breakpoint.
        ''' </summary>
        Private Shared Function ResolvePreviewSideInsetDip(surface As SKRect, dpi As Single, chromeScale As Single) As Single
            Dim chromeUnitPx = ResolveChromeUnitPx(dpi, chromeScale)
            Dim widthScaleUnits = surface.Width / chromeUnitPx
            Dim heightScaleUnits = surface.Height / chromeUnitPx
            If widthScaleUnits <= 330.0F OrElse heightScaleUnits <= 260.0F Then Return 4.0F
            If widthScaleUnits <= 560.0F OrElse heightScaleUnits <= 390.0F Then Return 9.0F
            If widthScaleUnits <= 720.0F OrElse heightScaleUnits <= 500.0F Then Return 14.0F
            Return 18.0F
        End Function

        Private Shared Function ResolvePreviewBottomInsetDip(surface As SKRect, dpi As Single, chromeScale As Single) As Single
            Dim chromeUnitPx = ResolveChromeUnitPx(dpi, chromeScale)
            Dim widthScaleUnits = surface.Width / chromeUnitPx
            Dim heightScaleUnits = surface.Height / chromeUnitPx
            If widthScaleUnits <= 330.0F OrElse heightScaleUnits <= 260.0F Then Return 4.0F
            If widthScaleUnits <= 560.0F OrElse heightScaleUnits <= 390.0F Then Return 9.0F
            If widthScaleUnits <= 720.0F OrElse heightScaleUnits <= 500.0F Then Return 15.0F
            Return 20.0F
        End Function

        Private Shared Function ResolvePreviewTopGapAfterToolbarDip(surface As SKRect, dpi As Single, chromeScale As Single) As Single
            Dim chromeUnitPx = ResolveChromeUnitPx(dpi, chromeScale)
            Dim widthScaleUnits = surface.Width / chromeUnitPx
            Dim heightScaleUnits = surface.Height / chromeUnitPx
            If widthScaleUnits <= 330.0F OrElse heightScaleUnits <= 260.0F Then Return 2.0F
            If widthScaleUnits <= 560.0F OrElse heightScaleUnits <= 390.0F Then Return 5.0F
            If widthScaleUnits <= 720.0F OrElse heightScaleUnits <= 500.0F Then Return 8.0F
            Return 11.0F
        End Function

        ''' <summary>
        ''' Every helper sanitizes again here, so each of them is correct even when it is passed a
        ''' raw scale.
        ''' </summary>
        Private Shared Function ResolveChromeUnitPx(dpi As Single, chromeScale As Single) As Single
            Return PixelSnap.SafeDpi(dpi) * SanitizeChromeScale(chromeScale)
        End Function

        ''' <summary>
        ''' NaN, infinity and non-positive scales become 1, and all other values are clamped to
        ''' 0.72..1.24. So 2.0 becomes 1.24 and 0.5 becomes 0.72. The copy in
        ''' DRAVOLIOMediaToolbarLayoutResolver must use the same limits.
        ''' </summary>
        Private Shared Function SanitizeChromeScale(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
            Return Min(1.24F, Max(0.72F, value))
        End Function

    End Class

End Namespace
