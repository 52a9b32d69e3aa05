' Computes pixel rectangles for the FilePicker from the control bounds, DPI and save mode: content
' area, navigation bar, browser list, optional file name label and box, footer visual, buttons bar
' and footer label. Build works from the outside in. It insets the bounds, pins the navigation bar
' to the top and the footer to the bottom, stacks the save-mode file name section above the
' footer, then fits the browser into the gap left. Each size is a DIP constant times DPI times a
' layout scale clamped to 0.62–1.22. Several sections are set to empty when they do not fit.
Imports SkiaSharp

Namespace Components

    ''' <summary>
    ''' DRAVOLIOFilePickerLayoutBuilder
    ''' -
    ''' Resolves every render-space FilePicker section with one stable
    ''' responsive layout plan.
    ''' </summary>
    ''' <remarks>
    ''' The builder is intentionally side-effect free. It computes one
    ''' consistent visual plan before rendering so the navigation bar, the
    ''' content renderer, and the browser all share the same section rhythm.
    ''' </remarks>
    Friend NotInheritable Class DRAVOLIOFilePickerLayoutBuilder

        '----------------------------------------------------------------------
        ' PRIVATE CONSTRUCTOR
        ' SUMMARY: Prevents instantiation of the static layout builder.
        '----------------------------------------------------------------------
        Private Sub New()
            ' SUMMARY: Non-instantiable.
        End Sub

        '----------------------------------------------------------------------
        ' BUILD
        ' SUMMARY: Computes all render-space FilePicker sections once.
        '----------------------------------------------------------------------
        Friend Shared Function Build(ByVal boundsPx As SKRect,
                                     ByVal dpi As Single,
                                     ByVal isSaveMode As Boolean,
                                     Optional ByVal layoutScale As Single = 1.0F) As FilePickerLayoutInfo

            Dim resultValue As FilePickerLayoutInfo = Nothing

            Dim layout As New FilePickerLayoutInfo()

            ' Degenerate bounds return a freshly constructed layout info with no section assigned,
            ' so callers never receive Nothing.
            If boundsPx.IsEmpty OrElse boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then
                resultValue = layout
                Return resultValue
            End If

            Dim safeDpi As Single = General.PixelSnap.SafeDpi(dpi)
            Dim normalizedScale As Single = NormalizeScale(layoutScale)
            ' Every DIP constant below is multiplied by this factor. For example, dpi 1.5 with
            ' layoutScale 0.8 gives 1.2, so the 34 DIP nav bar becomes 40.8 px.
            Dim scale As Single = safeDpi * normalizedScale

            ' 12 DIP body padding (Account for shadow length)
            Dim paddingPx As Single = 12.0F * scale * 0.35F
            ' The horizontal inset is far smaller than the vertical padding. At scale 1, paddingPx
            ' is 4.2 and 0.18 of it is 0.756, so the 2*dpi floor wins and pad is 2 px.
            Dim pad As Single = System.Math.Max(2.0F * safeDpi, paddingPx * 0.18F)

            Dim leftPx As Single = boundsPx.Left + pad
            Dim rightPx As Single = boundsPx.Right - pad
            Dim topPx As Single = boundsPx.Top + paddingPx
            Dim bottomPx As Single = boundsPx.Bottom - paddingPx

            ' When the bounds are too small for the insets, the layout returns with no section
            ' assigned.
            If rightPx <= leftPx + (1.0F * safeDpi) OrElse bottomPx <= topPx + (1.0F * safeDpi) Then
                resultValue = layout
                Return resultValue
            End If

            ' content
            layout.ContentRect = New SKRect(leftPx, topPx, rightPx, bottomPx)

            ' titlebar
            layout.TitleBarRect = SKRect.Empty

            ' navigation bar - 34 DIP height
            Dim navHeightPx As Single = 34.0F * scale
            ' Gap between the nav bar and the browser, 3.6 px at scale 1.
            Dim navGapPx As Single = 8.0F * scale * 0.45F

            ' The nav bar takes the top 34 DIP of the content and is clipped so it never reaches
            ' below the content bottom.
            layout.NavigationBarRect = New SKRect(leftPx,
                                                   layout.ContentRect.Top,
                                                   rightPx,
                                                   System.Math.Min(layout.ContentRect.Bottom,
                                                                   layout.ContentRect.Top + navHeightPx))

            ' Footer visual section
            Dim footerVisualHeightPx As Single = 52.0F * scale
            ' The footer bottom is measured from the outer bounds with only 0.42 of paddingPx. It
            ' therefore starts below ContentRect.Bottom, and the clamp at 299 pulls it back, while
            ' the top keeps the unclamped offset. The footer thus comes out slightly shorter than
            ' 52 DIP. At scale 1 with bounds 0 to 600, the bottom 598.236 clamps to 595.8 and the
            ' top is 546.236, about 49.6 px tall.
            Dim footerVisualBottomInsetPx As Single = paddingPx * 0.42F

            Dim footerVisualBottomPx As Single = boundsPx.Bottom - footerVisualBottomInsetPx
            Dim footerVisualTopPx As Single = footerVisualBottomPx - footerVisualHeightPx

            ' On very short bounds the footer top is held at the content top, so the footer can
            ' cover the nav bar area.
            If footerVisualTopPx < layout.ContentRect.Top Then
                footerVisualTopPx = layout.ContentRect.Top
            End If

            If footerVisualBottomPx > layout.ContentRect.Bottom Then
                footerVisualBottomPx = layout.ContentRect.Bottom
            End If

            ' After both clamps the footer may have no height left, and an empty rect then marks
            ' it absent for every step below.
            If footerVisualBottomPx <= footerVisualTopPx Then
                layout.FooterVisualRect = SKRect.Empty
            Else
                layout.FooterVisualRect = New SKRect(leftPx,
                                                     footerVisualTopPx,
                                                     rightPx,
                                                     footerVisualBottomPx)
            End If

            ' Reset here so non-save layouts, and save layouts without room, report no file name
            ' section.
            layout.FileNameLabelRect = SKRect.Empty
            layout.FileNameBoxRect = SKRect.Empty

            ' The browser and the save section share the space between the nav bar and this y.
            Dim sectionBottomPx As Single =
    If(layout.FooterVisualRect.IsEmpty, layout.ContentRect.Bottom, layout.FooterVisualRect.Top)

            ' The save section stacks the label (18), a gap (6) and the box (40), 64 DIP in all,
            ' ending 8 DIP above the footer. In the 600 px example the label spans 474.236 to
            ' 492.236 and the box 498.236 to 538.236.
            If isSaveMode Then
                Dim labelHeightPx As Single = 18.0F * scale
                Dim labelBoxGapPx As Single = 6.0F * scale
                Dim boxHeightPx As Single = 40.0F * scale
                Dim betweenGapPx As Single = 8.0F * scale

                Dim totalSaveHeightPx As Single =
        labelHeightPx + labelBoxGapPx + boxHeightPx

                Dim nameBottomPx As Single =
        sectionBottomPx - betweenGapPx

                Dim nameTopPx As Single =
        nameBottomPx - totalSaveHeightPx

                ' The section is placed only if its top clears the nav bar bottom. Otherwise both
                ' rects stay empty and the browser takes the space.
                If nameTopPx > layout.NavigationBarRect.Bottom Then
                    layout.FileNameLabelRect =
            New SKRect(leftPx,
                       nameTopPx,
                       rightPx,
                       nameTopPx + labelHeightPx)

                    layout.FileNameBoxRect =
            New SKRect(leftPx,
                       layout.FileNameLabelRect.Bottom + labelBoxGapPx,
                       rightPx,
                       layout.FileNameLabelRect.Bottom + labelBoxGapPx + boxHeightPx)
                End If
            End If

            ' 2.2 px at scale 1.
            Dim browserSectionGapPx As Single = 10.0F * scale * 0.22F

            ' The browser ends just above the file name label when there is one, else just above
            ' the footer; 472.036 in the example.
            Dim browserBottomPx As Single =
    If(isSaveMode AndAlso Not layout.FileNameLabelRect.IsEmpty,
       layout.FileNameLabelRect.Top - browserSectionGapPx,
       sectionBottomPx - browserSectionGapPx)

            Dim browserTopMinPx As Single =
    layout.NavigationBarRect.Bottom + navGapPx

            ' Three clamps follow in order: the bottom is not above the browser's top, the browser
            ' is at least 120 DIP tall, and it never passes the gap above the footer. The minimum
            ' height overrides the label gap, so on short bounds the browser can reach into the
            ' file name section. The footer limit is applied last and always holds.
            If browserBottomPx < browserTopMinPx Then
                browserBottomPx = browserTopMinPx
            End If

            Dim browserMinHeightPx As Single = 120.0F * scale

            If browserBottomPx < browserTopMinPx + browserMinHeightPx Then
                browserBottomPx = browserTopMinPx + browserMinHeightPx
            End If

            If browserBottomPx > sectionBottomPx - browserSectionGapPx Then
                browserBottomPx = System.Math.Max(browserTopMinPx,
                                          sectionBottomPx - browserSectionGapPx)
            End If

            ' A browser with no remaining height is reported empty; in the example it spans 41.8
            ' to 472.036.
            If browserBottomPx <= browserTopMinPx Then
                layout.BrowserRect = SKRect.Empty
            Else
                layout.BrowserRect =
        New SKRect(leftPx,
                   browserTopMinPx,
                   rightPx,
                   browserBottomPx)
            End If

            ' Footer visual frame
            If Not layout.FooterVisualRect.IsEmpty Then
                ' Both insets evaluate to zero, so the buttons bar equals the footer visual rect.
                Dim footerHorizontalInset As Single = 0! * scale
                Dim footerVerticalInset As Single = 0! * scale * 0.72F

                Dim footerInnerLeftPx As Single = layout.FooterVisualRect.Left + footerHorizontalInset
                Dim footerInnerTopPx As Single = layout.FooterVisualRect.Top + footerVerticalInset
                Dim footerInnerRightPx As Single = layout.FooterVisualRect.Right - footerHorizontalInset
                Dim footerInnerBottomPx As Single = layout.FooterVisualRect.Bottom - footerVerticalInset

                If footerInnerRightPx > footerInnerLeftPx AndAlso
                   footerInnerBottomPx > footerInnerTopPx Then
                    layout.ButtonsBarRect = New SKRect(footerInnerLeftPx,
                                                       footerInnerTopPx,
                                                       footerInnerRightPx,
                                                       footerInnerBottomPx)
                End If
            End If

            ' Footer label sits on the right side of the visual footer bar.
            If Not layout.ButtonsBarRect.IsEmpty Then
                ' The label starts 276 DIP into the buttons bar and stops 18 DIP before its right
                ' edge; in the example that is 278 to 780 px.
                Dim labelRightInsetPx As Single = 18.0F * scale
                Dim labelLeftReservePx As Single = 276.0F * scale

                layout.FooterLabelRect = New SKRect(layout.ButtonsBarRect.Left + labelLeftReservePx,
                                                    layout.ButtonsBarRect.Top,
                                                    layout.ButtonsBarRect.Right - labelRightInsetPx,
                                                    layout.ButtonsBarRect.Bottom)

                ' A label 40 DIP wide or less is set to empty.
                If layout.FooterLabelRect.Right <= layout.FooterLabelRect.Left + (40.0F * scale) Then
                    layout.FooterLabelRect = SKRect.Empty
                End If
            End If

            resultValue = layout

            Return resultValue
        End Function

        '----------------------------------------------------------------------
        ' NORMALIZE SCALE
        ' SUMMARY: Clamps responsive control scale to a stable visual range.
        '----------------------------------------------------------------------
        Private Shared Function NormalizeScale(ByVal value As Single) As Single

            Dim resultValue As Single = 1.0F

            ' NaN, infinite and non-positive scales fall back to 1. Other values are clamped, so
            ' 1.5 becomes 1.22 and 0.5 becomes 0.62.
            If Single.IsNaN(value) OrElse
               Single.IsInfinity(value) OrElse
               value <= 0.0F Then
                resultValue = 1.0F
            Else
                resultValue = System.Math.Max(0.62F,
                                       System.Math.Min(1.22F, value))
            End If

            Return resultValue
        End Function

    End Class

End Namespace
