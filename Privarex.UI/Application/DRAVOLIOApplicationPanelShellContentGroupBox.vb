' Holds the layout and style settings for a framed group box and turns them into geometry and a
' configured control. The Use methods switch the box on and set its placement, and the Set methods
' store insets and padding with bad values forced to zero. ApplyOuterInset shrinks the outer
' bounds, and ResolveInnerContentBoundsPx then removes a header band and padding. The logical
' variant scales up by DPI, calls the pixel variant, and scales the result back down. Every
' geometry method returns SKRect.Empty rather than a rectangle one pixel or less wide or tall.
Option Strict On
Option Explicit On
Option Infer On

Imports System
Imports SkiaSharp
Imports Privarex.UI.Controls

Namespace Application
    ''' <summary>
    ''' Settings for a framed group box. It turns the box's outer bounds into the area left for
    ''' content and builds a configured DRAVOLIOGroupBox control. Placement and the outer insets are kept
    ''' here and are not copied onto the control.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOApplicationPanelShellContentGroupBox
        ''' <summary>
        ''' ToGroupBoxSurface maps Acrylic, and any value outside this enum, to the control's
        ''' Acrylic surface.
        ''' </summary>
        Friend Enum SurfaceKind
            Acrylic = 0
            Plain = 1
            TransparentFrame = 2
        End Enum

        Friend Enum BorderRecipeKind
            ListSurface = 0
            AcrylicSurface = 1
        End Enum

        ''' <summary>
        ''' No member is zero, so an unset or out-of-range value such as 0 falls to the Case Else
        ''' branch in ToGroupBoxBorderStrength and becomes Level6.
        ''' </summary>
        Friend Enum BorderStrengthKind
            Level1 = 1
            Level2 = 2
            Level3 = 3
            Level4 = 4
            Level5 = 5
            Level6 = 6
        End Enum

        Friend Enum PlacementKind
            ContentBody = 0
            ScrollableArea = 1
        End Enum

        Friend Sub New()
        End Sub

        ''' <summary>
        ''' Use and its variants set this to True and Disable sets it to False, but neither the
        ''' bounds methods nor CreateControl read it.
        ''' </summary>
        Friend Property Enabled As Boolean = False
        Friend Property Title As String = String.Empty
        Friend Property Surface As SurfaceKind = SurfaceKind.Acrylic
        Friend Property BorderRecipe As BorderRecipeKind = BorderRecipeKind.ListSurface
        Friend Property BorderStrength As BorderStrengthKind = BorderStrengthKind.Level3
        Friend Property Placement As PlacementKind = PlacementKind.ContentBody
        Friend Property DrawShadow As Boolean = False
        Friend Property DrawPremiumBorder As Boolean = True
        Friend Property DrawSeparator As Boolean = False
        Friend Property ReserveHeaderWhenEmpty As Boolean = False
        ''' <summary>
        ''' Assigning these directly skips the clamping in SetOuterInset, so ApplyOuterInset clamps
        ''' them again when it reads them and a negative value acts as zero.
        ''' </summary>
        Friend Property OuterInsetLeftPx As Single = 0.0F
        Friend Property OuterInsetTopPx As Single = 0.0F
        Friend Property OuterInsetRightPx As Single = 0.0F
        Friend Property OuterInsetBottomPx As Single = 0.0F
        ''' <summary>
        ''' Padding is stored in device pixels; CreateControl divides by DPI, so 14 px at DPI 1.5
        ''' gives the control about 9.33.
        ''' </summary>
        Friend Property PaddingLeftPx As Single = 14.0F
        Friend Property PaddingTopPx As Single = 12.0F
        Friend Property PaddingRightPx As Single = 14.0F
        Friend Property PaddingBottomPx As Single = 14.0F

        ''' <summary>
        ''' A null title keeps the current Title, while an empty string replaces it. Returns the
        ''' same instance so calls can be chained.
        ''' </summary>
        Friend Function Use(Optional title As String = Nothing) As DRAVOLIOApplicationPanelShellContentGroupBox
            Enabled = True
            If title IsNot Nothing Then
                Me.Title = title
            End If
            Return Me
        End Function

        ''' <summary>
        ''' Calls Use first, so Enabled and the title are handled the same way before the placement
        ''' is set.
        ''' </summary>
        Friend Function UseForScrollableArea(Optional title As String = Nothing) As DRAVOLIOApplicationPanelShellContentGroupBox
            Use(title)
            Placement = PlacementKind.ScrollableArea
            Return Me
        End Function

        Friend Function UseForContentBody(Optional title As String = Nothing) As DRAVOLIOApplicationPanelShellContentGroupBox
            Use(title)
            Placement = PlacementKind.ContentBody
            Return Me
        End Function

        Friend Function Disable() As DRAVOLIOApplicationPanelShellContentGroupBox
            Enabled = False
            Return Me
        End Function

        Friend Sub SetOuterInset(allPx As Single)
            SetOuterInset(allPx, allPx, allPx, allPx)
        End Sub

        ''' <summary>
        ''' The horizontal value goes to left and right, and the vertical value goes to top and
        ''' bottom.
        ''' </summary>
        Friend Sub SetOuterInset(horizontalPx As Single, verticalPx As Single)
            SetOuterInset(horizontalPx, verticalPx, horizontalPx, verticalPx)
        End Sub

        ''' <summary>
        ''' Negative, NaN or infinite inputs are stored as 0.
        ''' </summary>
        Friend Sub SetOuterInset(leftPx As Single, topPx As Single, rightPx As Single, bottomPx As Single)
            OuterInsetLeftPx = SafeNonNegative(leftPx)
            OuterInsetTopPx = SafeNonNegative(topPx)
            OuterInsetRightPx = SafeNonNegative(rightPx)
            OuterInsetBottomPx = SafeNonNegative(bottomPx)
        End Sub

        Friend Sub SetPadding(allPx As Single)
            SetPadding(allPx, allPx, allPx, allPx)
        End Sub

        Friend Sub SetPadding(horizontalPx As Single, verticalPx As Single)
            SetPadding(horizontalPx, verticalPx, horizontalPx, verticalPx)
        End Sub

        Friend Sub SetPadding(leftPx As Single, topPx As Single, rightPx As Single, bottomPx As Single)
            PaddingLeftPx = SafeNonNegative(leftPx)
            PaddingTopPx = SafeNonNegative(topPx)
            PaddingRightPx = SafeNonNegative(rightPx)
            PaddingBottomPx = SafeNonNegative(bottomPx)
        End Sub

        ''' <summary>
        ''' Both the input and the result must be more than 1 px wide and tall. For example, bounds
        ''' 0,0,100,50 with a 10 px inset on every side give 10,10,90,40. A 30 px top and bottom
        ''' inset would make the height negative, so the method returns Empty.
        ''' </summary>
        Friend Function ApplyOuterInset(boundsPx As SKRect) As SKRect
            If Not IsUsableBounds(boundsPx) Then
                Return SKRect.Empty
            End If

            Dim inset As New SKRect(
                boundsPx.Left + SafeNonNegative(OuterInsetLeftPx),
                boundsPx.Top + SafeNonNegative(OuterInsetTopPx),
                boundsPx.Right - SafeNonNegative(OuterInsetRightPx),
                boundsPx.Bottom - SafeNonNegative(OuterInsetBottomPx))

            Return If(IsUsableBounds(inset), inset, SKRect.Empty)
        End Function

        ''' <summary>
        ''' The header band sits above the top padding. For example, bounds 0,0,200,100 at DPI 1
        ''' with a title give a 34 px header and a top of 34+12=46, so the content is 14,46,186,86.
        ''' </summary>
        Friend Function ResolveInnerContentBoundsPx(groupBoxBoundsPx As SKRect, dpi As Single) As SKRect
            If Not IsUsableBounds(groupBoxBoundsPx) Then
                Return SKRect.Empty
            End If

            Dim normalizedDpi As Single = NormalizeDpi(dpi)
            Dim headerHeightPx As Single = ResolveHeaderHeightPx(normalizedDpi)
            Dim contentBounds As New SKRect(
                groupBoxBoundsPx.Left + SafeNonNegative(PaddingLeftPx),
                groupBoxBoundsPx.Top + headerHeightPx + SafeNonNegative(PaddingTopPx),
                groupBoxBoundsPx.Right - SafeNonNegative(PaddingRightPx),
                groupBoxBoundsPx.Bottom - SafeNonNegative(PaddingBottomPx))

            Return If(IsUsableBounds(contentBounds), contentBounds, SKRect.Empty)
        End Function

        ''' <summary>
        ''' Padding stays in pixels and is not scaled, but the header is. For example, logical
        ''' 0,0,100,60 at DPI 2 becomes 0,0,200,120 px and yields 14,80,186,106 px, which is
        ''' 7,40,93,53 in logical units.
        ''' </summary>
        Friend Function ResolveInnerContentBoundsLogical(groupBoxBoundsLogical As SKRect, dpi As Single) As SKRect
            If Not IsUsableBounds(groupBoxBoundsLogical) Then
                Return SKRect.Empty
            End If

            Dim normalizedDpi As Single = NormalizeDpi(dpi)
            Dim groupBoxBoundsPx As New SKRect(
                groupBoxBoundsLogical.Left * normalizedDpi,
                groupBoxBoundsLogical.Top * normalizedDpi,
                groupBoxBoundsLogical.Right * normalizedDpi,
                groupBoxBoundsLogical.Bottom * normalizedDpi)
            ' The DPI is already normalized, so passing it on leaves it unchanged in the pixel
            ' method.
            Dim contentBoundsPx As SKRect = ResolveInnerContentBoundsPx(groupBoxBoundsPx, normalizedDpi)
            If Not IsUsableBounds(contentBoundsPx) Then
                Return SKRect.Empty
            End If

            Return New SKRect(
                contentBoundsPx.Left / normalizedDpi,
                contentBoundsPx.Top / normalizedDpi,
                contentBoundsPx.Right / normalizedDpi,
                contentBoundsPx.Bottom / normalizedDpi)
        End Function

        ''' <summary>
        ''' A null Title becomes an empty string. The outer insets, Placement and Enabled are not
        ''' passed to the control. Because NormalizeDpi never returns zero or less, the padding
        ''' divisions stay finite.
        ''' </summary>
        Friend Function CreateControl(dpi As Single) As DRAVOLIOGroupBox
            Dim normalizedDpi As Single = NormalizeDpi(dpi)
            Dim control As DRAVOLIOGroupBox = DRAVOLIOGroupBox.Create(If(Title, String.Empty))
            control.SurfaceSource = ToGroupBoxSurface(Surface)
            control.BorderRecipe = ToGroupBoxBorderRecipe(BorderRecipe)
            control.BorderStrength = ToGroupBoxBorderStrength(BorderStrength)
            control.DrawShadow = DrawShadow
            control.DrawPremiumBorder = DrawPremiumBorder
            control.DrawSeparator = DrawSeparator
            control.ReserveHeaderWhenEmpty = ReserveHeaderWhenEmpty
            control.PaddingLeft = SafeNonNegative(PaddingLeftPx) / normalizedDpi
            control.PaddingTop = SafeNonNegative(PaddingTopPx) / normalizedDpi
            control.PaddingRight = SafeNonNegative(PaddingRightPx) / normalizedDpi
            control.PaddingBottom = SafeNonNegative(PaddingBottomPx) / normalizedDpi
            Return control
        End Function

        ''' <summary>
        ''' Reserves 34 px per DPI unit (42.5 at DPI 1.25) when ReserveHeaderWhenEmpty is set or
        ''' when the title has any non-whitespace character. A whitespace-only title without the
        ''' flag reserves nothing.
        ''' </summary>
        Private Function ResolveHeaderHeightPx(dpi As Single) As Single
            If ReserveHeaderWhenEmpty Then
                Return 34.0F * dpi
            End If

            If Not String.IsNullOrWhiteSpace(Title) Then
                Return 34.0F * dpi
            End If

            Return 0.0F
        End Function

        Private Shared Function ToGroupBoxSurface(value As SurfaceKind) As DRAVOLIOGroupBoxSurfaceSource
            Select Case value
                Case SurfaceKind.Plain
                    Return DRAVOLIOGroupBoxSurfaceSource.Plain
                Case SurfaceKind.TransparentFrame
                    Return DRAVOLIOGroupBoxSurfaceSource.TransparentFrame
                Case Else
                    Return DRAVOLIOGroupBoxSurfaceSource.Acrylic
            End Select
        End Function

        Private Shared Function ToGroupBoxBorderRecipe(value As BorderRecipeKind) As DRAVOLIOGroupBoxBorderRecipe
            Select Case value
                Case BorderRecipeKind.AcrylicSurface
                    Return DRAVOLIOGroupBoxBorderRecipe.AcrylicSurface
                Case Else
                    Return DRAVOLIOGroupBoxBorderRecipe.ListSurface
            End Select
        End Function

        Private Shared Function ToGroupBoxBorderStrength(value As BorderStrengthKind) As DRAVOLIOGroupBoxBorderStrength
            Select Case value
                Case BorderStrengthKind.Level1
                    Return DRAVOLIOGroupBoxBorderStrength.Level1
                Case BorderStrengthKind.Level2
                    Return DRAVOLIOGroupBoxBorderStrength.Level2
                Case BorderStrengthKind.Level3
                    Return DRAVOLIOGroupBoxBorderStrength.Level3
                Case BorderStrengthKind.Level4
                    Return DRAVOLIOGroupBoxBorderStrength.Level4
                Case BorderStrengthKind.Level5
                    Return DRAVOLIOGroupBoxBorderStrength.Level5
                Case Else
                    Return DRAVOLIOGroupBoxBorderStrength.Level6
            End Select
        End Function

        ''' <summary>
        ''' The explicit NaN test is needed because NaN &lt; 0 is False and would otherwise pass
        ''' through.
        ''' </summary>
        Private Shared Function SafeNonNegative(value As Single) As Single
            If value < 0.0F OrElse Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
                Return 0.0F
            End If

            Return value
        End Function

        ''' <summary>
        ''' Any non-positive or non-finite DPI becomes 1, which keeps both the multiplications and
        ''' the divisions by DPI meaningful.
        ''' </summary>
        Private Shared Function NormalizeDpi(value As Single) As Single
            If value <= 0.0F OrElse Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
                Return 1.0F
            End If

            Return value
        End Function

        ''' <summary>
        ''' The comparisons are strict, so a 1x1 rectangle is rejected. Inverted rectangles have
        ''' negative width or height and fail too.
        ''' </summary>
        Private Shared Function IsUsableBounds(bounds As SKRect) As Boolean
            Return Not bounds.IsEmpty AndAlso bounds.Width > 1.0F AndAlso bounds.Height > 1.0F
        End Function

    End Class
End Namespace
