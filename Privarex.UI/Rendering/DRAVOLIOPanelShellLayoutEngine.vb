' Turns a panel spec's bounds into half-pixel-snapped pixel rectangles for the base, the header
' band, the content area and the parts of the header. Sizes are kept in device-independent units
' and multiplied by dpi. The header height comes from header size and density and is capped at 45%
' of the panel height. Content is the base rectangle minus padding, starting below the header. The
' header is then split into a close button on the right, an icon on the left and text in between.
' A part too small to matter becomes an empty rectangle, meaning absent.
Imports SkiaSharp

Namespace Rendering
Friend NotInheritable Class DRAVOLIOPanelShellLayoutEngine
    Private Sub New()
    End Sub

    ''' <summary>
    ''' A null spec returns Empty before the contract is checked, so a null contract only throws
    ''' when a spec is given.
    ''' </summary>
    Friend Shared Function Measure(dpi As Single, spec As DRAVOLIOPanelShellSpec, contract As Privarex.UI.Architecture.DRAVOLIOResolvedComponentContract) As DRAVOLIOPanelShellResult
        If spec Is Nothing Then Return DRAVOLIOPanelShellResult.Empty
        If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
        contract.AssertConsumable()

        dpi = Privarex.UI.General.PixelSnap.SafeDpi(dpi)

        Dim baseRectPx = Privarex.UI.General.PixelSnap.SnapRectHalf(spec.BoundsPx)
        If Not Privarex.UI.General.PixelSnap.HasArea(baseRectPx, 1.0F) Then
            Return DRAVOLIOPanelShellResult.Empty
        End If

        Dim radiusPx As Single = Privarex.UI.Architecture.DRAVOLIORadiusResolver.ResolveSurfacePx(contract, baseRectPx, dpi)
        ' A missing header spec is treated as None, which leaves hasHeader False.
        Dim header = If(spec.Header, DRAVOLIOPanelShellHeaderSpec.None)
        Dim hasHeader = header.IsEnabled
        Dim headerRectPx As SKRect = SKRect.Empty

        If hasHeader Then
            ' Example: a Comfortable header at Compact density and dpi 1.5 gives (62 - 4) * 1.5 =
            ' 87 px. With a 150 px tall panel the cap is 67.5 px, so the header is 67.5 px tall.
            Dim headerHeightPx = ResolveHeaderHeightDip(header.Size, header.Density) * dpi
            headerHeightPx = Math.Min(headerHeightPx, Math.Max(0.0F, baseRectPx.Height * 0.45F))

            ' A header of one pixel or less is dropped, and HasHeader then reports False even
            ' though the header was enabled.
            If headerHeightPx > 1.0F Then
                headerRectPx = Privarex.UI.General.PixelSnap.SnapRectHalf(
                    New SKRect(baseRectPx.Left, baseRectPx.Top,
                               baseRectPx.Right, baseRectPx.Top + headerHeightPx))
            End If
        End If

        Dim paddingL As Single
        Dim paddingT As Single
        Dim paddingR As Single
        Dim paddingB As Single
        ResolveContentPadding(spec, dpi, paddingL, paddingT, paddingR, paddingB)

        ' Side padding is measured from the base rectangle's edges, and top padding from below the
        ' header band when there is one.
        Dim contentTopPx As Single = If(headerRectPx.IsEmpty, baseRectPx.Top + paddingT,
                                                      headerRectPx.Bottom + paddingT)
        Dim contentRectPx = Privarex.UI.General.PixelSnap.SnapRectHalf(
            New SKRect(baseRectPx.Left + paddingL,
                        contentTopPx,
                        baseRectPx.Right - paddingR,
                        baseRectPx.Bottom - paddingB))

        ' When the padding consumes the whole panel the content area becomes empty, and HitTest
        ' skips it.
        If Not Privarex.UI.General.PixelSnap.HasArea(contentRectPx, 1.0F) Then
            contentRectPx = SKRect.Empty
        End If

        Dim iconRectPx As SKRect = SKRect.Empty
        Dim titleRectPx As SKRect = SKRect.Empty
        Dim subtitleRectPx As SKRect = SKRect.Empty
        Dim closeRectPx As SKRect = SKRect.Empty

        If hasHeader AndAlso Not headerRectPx.IsEmpty Then
            ResolveHeaderParts(headerRectPx, header, dpi, iconRectPx, titleRectPx, subtitleRectPx, closeRectPx)
        End If

        Return New DRAVOLIOPanelShellResult(baseRectPx, radiusPx, headerRectPx, contentRectPx,
                                       iconRectPx, titleRectPx, subtitleRectPx, closeRectPx,
                                       hasHeader AndAlso Not headerRectPx.IsEmpty)
    End Function

    ''' <summary>
    ''' The close button is reserved from the right edge and the icon from the left edge, each
    ''' followed by a gap, and the text gets what remains. Example at dpi 1 with default density in
    ''' a 0..400 header, before snapping: close 352..382, right edge 341, icon 18..44, left edge 55,
    ''' text 55..341. Outputs for hidden parts are not written, so the caller's empty rectangles
    ''' stay.
    ''' </summary>
    Private Shared Sub ResolveHeaderParts(headerRect As SKRect,
                                          header As DRAVOLIOPanelShellHeaderSpec,
                                          dpi As Single,
                                          ByRef iconRect As SKRect,
                                          ByRef titleRect As SKRect,
                                          ByRef subtitleRect As SKRect,
                                          ByRef closeRect As SKRect)
        Dim rect = headerRect
        If rect.IsEmpty Then Return

        Dim sidePaddingPx = ResolveHeaderSidePaddingDip(header.Density) * dpi
        Dim gapPx = ResolveHeaderGapDip(header.Density) * dpi
        Dim closeSizePx = ResolveCloseSizeDip(header.Density) * dpi
        Dim iconSizePx = ResolveIconSizeDip(header.Size, header.Density) * dpi

        Dim leftEdge As Single = rect.Left + sidePaddingPx
        Dim rightEdge As Single = rect.Right - sidePaddingPx

        If header.ShowCloseButton Then
            closeRect = Privarex.UI.General.PixelSnap.SnapRectHalf(
                New SKRect(rightEdge - closeSizePx, rect.MidY - closeSizePx * 0.5F,
                           rightEdge, rect.MidY + closeSizePx * 0.5F))
            rightEdge = closeRect.Left - gapPx
        End If

        If header.ShowIcon Then
            iconRect = Privarex.UI.General.PixelSnap.SnapRectHalf(
                New SKRect(leftEdge, rect.MidY - iconSizePx * 0.5F,
                           leftEdge + iconSizePx, rect.MidY + iconSizePx * 0.5F))
            leftEdge = iconRect.Right + gapPx
        End If

        Dim textRect = Privarex.UI.General.PixelSnap.SnapRectHalf(
            New SKRect(leftEdge, rect.Top, rightEdge, rect.Bottom))

        ' Text squeezed to one pixel or less leaves the title and subtitle empty, while the close
        ' button and icon are kept.
        If textRect.Width <= 1.0F OrElse textRect.Height <= 1.0F Then Return

        Select Case header.Layout
            Case DRAVOLIOPanelShellHeaderLayout.TitleSubtitle,
                 DRAVOLIOPanelShellHeaderLayout.IconTitleSubtitle
                ' The title takes at least 18 dip or 48% of the text height, and the subtitle at
                ' least 14 dip or 34%. The pair is centred vertically. In a 42 px header at dpi 1
                ' they get 20.16 and 14.28 px. The minimums can make the pair taller than a short
                ' header.
                Dim titleHeight = Math.Max(18.0F * dpi, textRect.Height * 0.48F)
                Dim subtitleHeight = Math.Max(14.0F * dpi, textRect.Height * 0.34F)
                Dim contentHeight = titleHeight + subtitleHeight
                Dim top = textRect.MidY - contentHeight * 0.5F

                titleRect = Privarex.UI.General.PixelSnap.SnapRectHalf(
                    New SKRect(textRect.Left, top, textRect.Right, top + titleHeight))
                subtitleRect = Privarex.UI.General.PixelSnap.SnapRectHalf(
                    New SKRect(textRect.Left, top + titleHeight, textRect.Right, top + titleHeight + subtitleHeight))

            ' Any other layout gives the title the whole text area.
            Case Else
                titleRect = textRect
                subtitleRect = SKRect.Empty
        End Select
    End Sub

    ''' <summary>
    ''' Heights in dip, 52 for any unlisted size, with density adding or removing 4. The floor keeps
    ''' a None header at Compact density from going negative.
    ''' </summary>
    Private Shared Function ResolveHeaderHeightDip(size As DRAVOLIOPanelShellHeaderSize, density As DRAVOLIOPanelShellDensity) As Single
        Dim value As Single
        Select Case size
            Case DRAVOLIOPanelShellHeaderSize.None : value = 0.0F
            Case DRAVOLIOPanelShellHeaderSize.Thin : value = 34.0F
            Case DRAVOLIOPanelShellHeaderSize.Compact : value = 42.0F
            Case DRAVOLIOPanelShellHeaderSize.Comfortable : value = 62.0F
            Case DRAVOLIOPanelShellHeaderSize.Hero : value = 76.0F
            Case Else : value = 52.0F
        End Select

        Select Case density
            Case DRAVOLIOPanelShellDensity.Compact : value -= 4.0F
            Case DRAVOLIOPanelShellDensity.Comfortable : value += 4.0F
        End Select

        Return Math.Max(0.0F, value)
    End Function

    ''' <summary>
    ''' A negative side selects the default for the spec's own density, not the header's. For
    ''' example, Compact with padding (-1, 8, -1, -1) gives 16, 8, 16 and 12 dip before dpi scaling.
    ''' </summary>
    Private Shared Sub ResolveContentPadding(spec As DRAVOLIOPanelShellSpec,
                                             dpi As Single,
                                             ByRef l As Single,
                                             ByRef t As Single,
                                             ByRef r As Single,
                                             ByRef b As Single)
        Dim horizontal As Single
        Dim vertical As Single
        Select Case spec.Density
            Case DRAVOLIOPanelShellDensity.Compact
                horizontal = 16.0F : vertical = 12.0F
            Case DRAVOLIOPanelShellDensity.Comfortable
                horizontal = 24.0F : vertical = 20.0F
            Case Else
                horizontal = 20.0F : vertical = 16.0F
        End Select

        l = (If(spec.Padding.LeftDip >= 0.0F, spec.Padding.LeftDip, horizontal)) * dpi
        t = (If(spec.Padding.TopDip >= 0.0F, spec.Padding.TopDip, vertical)) * dpi
        r = (If(spec.Padding.RightDip >= 0.0F, spec.Padding.RightDip, horizontal)) * dpi
        b = (If(spec.Padding.BottomDip >= 0.0F, spec.Padding.BottomDip, vertical)) * dpi
    End Sub

    Private Shared Function ResolveHeaderSidePaddingDip(density As DRAVOLIOPanelShellDensity) As Single
        Select Case density
            Case DRAVOLIOPanelShellDensity.Compact : Return 14.0F
            Case DRAVOLIOPanelShellDensity.Comfortable : Return 22.0F
            Case Else : Return 18.0F
        End Select
    End Function

    Private Shared Function ResolveHeaderGapDip(density As DRAVOLIOPanelShellDensity) As Single
        Select Case density
            Case DRAVOLIOPanelShellDensity.Compact : Return 9.0F
            Case DRAVOLIOPanelShellDensity.Comfortable : Return 14.0F
            Case Else : Return 11.0F
        End Select
    End Function

    Private Shared Function ResolveCloseSizeDip(density As DRAVOLIOPanelShellDensity) As Single
        Select Case density
            Case DRAVOLIOPanelShellDensity.Compact : Return 26.0F
            Case DRAVOLIOPanelShellDensity.Comfortable : Return 34.0F
            Case Else : Return 30.0F
        End Select
    End Function

    ''' <summary>
    ''' Icon sizes in dip, 26 for any unlisted size, with density adding or removing 2, and never
    ''' below 12.
    ''' </summary>
    Private Shared Function ResolveIconSizeDip(size As DRAVOLIOPanelShellHeaderSize, density As DRAVOLIOPanelShellDensity) As Single
        Dim value As Single
        Select Case size
            Case DRAVOLIOPanelShellHeaderSize.Thin : value = 18.0F
            Case DRAVOLIOPanelShellHeaderSize.Compact : value = 22.0F
            Case DRAVOLIOPanelShellHeaderSize.Comfortable : value = 30.0F
            Case DRAVOLIOPanelShellHeaderSize.Hero : value = 38.0F
            Case Else : value = 26.0F
        End Select

        If density = DRAVOLIOPanelShellDensity.Compact Then value -= 2.0F
        If density = DRAVOLIOPanelShellDensity.Comfortable Then value += 2.0F

        Return Math.Max(12.0F, value)
    End Function
End Class
End Namespace
