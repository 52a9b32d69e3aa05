Imports SkiaSharp
Imports Privarex.UI.General
Imports Privarex.UI.Values

Namespace Tests

    Public Class ValuesTests

        <Fact>
        Public Sub MixBlendsChannelsAndClampsTheWeight()
            ' Mix interpolates every channel, alpha included. Weight 0.5 takes (200,100,50,255)
            ' from zero to (100,50,25,128), so alpha 127.5 rounds to 128. A weight of 3 is clamped
            ' and gives b, and NaN gives a, the same as weight 0.
            Dim a As New SKColor(0, 0, 0, 0)
            Dim b As New SKColor(200, 100, 50, 255)
            Assert.Equal(a, ColorMath.Mix(a, b, 0.0F))
            Assert.Equal(New SKColor(100, 50, 25, 128), ColorMath.Mix(a, b, 0.5F))
            Assert.Equal(b, ColorMath.Mix(a, b, 3.0F))
            Assert.Equal(a, ColorMath.Mix(a, b, Single.NaN))
        End Sub

        <Fact>
        Public Sub OklchRoundTripKeepsTheColour()
            ' Converting to OKLCH and back may drift by one per channel, so each channel is
            ' checked within ±1. The alpha passed to FromOklch, 77, replaces the source alpha in
            ' the result.
            For Each c In {New SKColor(12, 180, 90), New SKColor(250, 250, 250), New SKColor(90, 20, 200)}
                Dim back = ColorMath.FromOklch(ColorMath.ToOklch(c), 77)
                Assert.InRange(CInt(back.Red), c.Red - 1, c.Red + 1)
                Assert.InRange(CInt(back.Green), c.Green - 1, c.Green + 1)
                Assert.InRange(CInt(back.Blue), c.Blue - 1, c.Blue + 1)
                Assert.Equal(CByte(77), back.Alpha)
            Next
        End Sub

        <Fact>
        Public Sub ChooseReadableTextPicksTheHigherContrast()
            ' ChooseReadableText returns whichever candidate contrasts more with the background:
            ' white over the dark blue and black over the pale yellow.
            Assert.Equal(SKColors.White, ColorMath.ChooseReadableText(New SKColor(20, 30, 60), SKColors.Black, SKColors.White))
            Assert.Equal(SKColors.Black, ColorMath.ChooseReadableText(New SKColor(240, 240, 200), SKColors.Black, SKColors.White))
        End Sub

        <Fact>
        Public Sub TextBoxKindMapsToTheTextBoxFamilyAndOtherFieldsToInput()
            ' Only the TextBox kind maps to the TextBox family, while other field kinds such as
            ' SearchBox go to Input. A value outside the enum, -5, maps to Unknown instead of
            ' throwing.
            Assert.Equal(CommonEnums.SurfaceFamily.TextBox, CommonEnums.MapKindToFamily(CommonEnums.ControlKind.TextBox))
            Assert.Equal(CommonEnums.SurfaceFamily.Input, CommonEnums.MapKindToFamily(CommonEnums.ControlKind.SearchBox))
            Assert.Equal(CommonEnums.SurfaceFamily.Unknown, CommonEnums.MapKindToFamily(CType(-5, CommonEnums.ControlKind)))
        End Sub

        <Fact>
        Public Sub RowHeightIsClampedToTheModeRange()
            Dim mode = DRAVOLIOListTreeIconSizeMode.Small
            ' A request of 4 comes back as 28, so the third argument acts as the lower bound here.
            ' The upper bound is three times the mode's RowHeightDip, and NaN falls back to
            ' RowHeightDip itself.
            Assert.Equal(28.0F, CollectionTokens.ClampRowHeightDip(4.0F, mode, 28.0F))
            Assert.Equal(CollectionTokens.RowHeightDip(mode) * 3.0F, CollectionTokens.ClampRowHeightDip(1000.0F, mode, 28.0F))
            Assert.Equal(CollectionTokens.RowHeightDip(mode), CollectionTokens.ClampRowHeightDip(Single.NaN, mode, 28.0F))
        End Sub

        <Fact>
        Public Sub FamiliesWithoutAPersonalityThrow()
            ' ResolveProfile throws NotSupportedException for SurfaceFamily.None. Tooltip does
            ' resolve, but with hover fill, focus ring and disabled fill all turned off.
            Assert.Throws(Of NotSupportedException)(Sub() InteractionPersonalityProfiles.ResolveProfile(CommonEnums.SurfaceFamily.None))
            Dim tooltip = InteractionPersonalityProfiles.ResolveProfile(CommonEnums.SurfaceFamily.Tooltip)
            Assert.False(tooltip.Hover.Fill.Enabled OrElse tooltip.Focused.Ring.Enabled OrElse tooltip.DisabledFill.Enabled)
        End Sub

        <Fact>
        Public Sub TypographyPaintsScaleWithDpiAndSharedPaintsEndWithDispose()
            ' At scale 2, Body text is twice the size it is at scale 1. GetSharedPaint hands back
            ' one cached instance per style and colour, while GetPaint returns a separate paint
            ' that the caller disposes. After Dispose, GetSharedPaint returns Nothing, and the
            ' outer Using disposes t1 a second time.
            Using t1 As New DRAVOLIOTypography(1.0F), t2 As New DRAVOLIOTypography(2.0F)
                Dim shared1 = t1.GetSharedPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Body, SKColors.Black)
                Using own = t1.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Body, SKColors.Black),
                      big = t2.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Body, SKColors.Black)
                    Assert.NotSame(shared1, own)
                    Assert.Same(shared1, t1.GetSharedPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Body, SKColors.Black))
                    Assert.Equal(own.TextSize * 2.0F, big.TextSize, 3)
                End Using
                t1.Dispose()
                Assert.Null(t1.GetSharedPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Body, SKColors.Black))
            End Using
        End Sub

        <Fact>
        Public Sub OverlayFillStaysInsideTheBaseRect()
            ' A red SrcOver fill is drawn onto a transparent bitmap. The centre pixel must be
            ' fully red, while points outside the 10 to 30 rect keep zero alpha, so the fill never
            ' spills past the base rect.
            Using bitmap As New SKBitmap(40, 40), canvas As New SKCanvas(bitmap)
                canvas.Clear(SKColors.Transparent)
                Dim spec As New DRAVOLIOVisualInteractionOverlaySpec With {
                    .FillEnabled = True, .Fill = SKColors.Red, .FillBlendMode = SKBlendMode.SrcOver,
                    .RingEnabled = False, .Ring = SKColors.Transparent}
                DRAVOLIOSurfaceInteractionRing.DrawOverlay(canvas, New SKRect(10, 10, 30, 30), 0.0F, spec, 1.0F)
                canvas.Flush()
                Assert.Equal(SKColors.Red, bitmap.GetPixel(20, 20))
                Assert.Equal(CByte(0), bitmap.GetPixel(5, 5).Alpha)
                Assert.Equal(CByte(0), bitmap.GetPixel(35, 20).Alpha)
            End Using
        End Sub

    End Class

End Namespace
