Imports SkiaSharp
Imports Privarex.UI.Icons
Imports Privarex.UI.Rendering

Namespace Tests

    Public Class RenderingTests

        ''' <summary>
        ''' EmptyResolver answers every request with no icon. Any icon the composite returns must
        ''' therefore come from the resolver after it.
        ''' </summary>
        Private NotInheritable Class EmptyResolver
            Implements IMASIconResolver

            Public Function ResolveIcon(request As DRAVOLIOIconRequest) As DRAVOLIOIconResult Implements IMASIconResolver.ResolveIcon
                Return DRAVOLIOIconResult.None()
            End Function
        End Class

        <Fact>
        Public Sub CompositeResolverFallsThroughToBuiltInIcon()
            ' A Folder request is answered by the built-in resolver with the Folder kind. An
            ' Unknown request with empty names gets no icon from either resolver.
            Using composite As New CompositeDRAVOLIOIconResolver(New EmptyResolver(), New DRAVOLIOBuiltInIconResolver())
                Dim folder = composite.ResolveIcon(New DRAVOLIOIconRequest("", "Docs", DRAVOLIOIconObjectKind.Folder, 16.0F, 96.0F))
                Assert.True(folder.HasIcon)
                Assert.Equal(DRAVOLIOIconKind.Folder, folder.IconKind)

                Dim unknown = composite.ResolveIcon(New DRAVOLIOIconRequest("", "", DRAVOLIOIconObjectKind.Unknown, 16.0F, 96.0F))
                Assert.False(unknown.HasIcon)
            End Using
        End Sub

        <Fact>
        Public Sub IconRequestTakesExtensionFromDisplayNameWithoutPath()
            ' The first argument is empty, so the extension is taken from the display name
            ' "report.pdf", with its leading dot kept.
            Dim request As New DRAVOLIOIconRequest("", "report.pdf", DRAVOLIOIconObjectKind.File, 16.0F, 96.0F)
            Assert.Equal(".pdf", request.Extension)
        End Sub

        <Fact>
        Public Sub IconPainterDrawsGlyphInsideRect()
            ' The Plus glyph is drawn into the 4 to 28 rectangle on a transparent 32 by 32 bitmap.
            ' The centre pixel (16, 16) must gain alpha, and the corner pixel (1, 1) outside the
            ' rectangle must stay fully transparent.
            Using bitmap As New SKBitmap(32, 32), canvas As New SKCanvas(bitmap)
                canvas.Clear(SKColors.Transparent)
                DRAVOLIOIconPainter.Draw(canvas, New SKRect(4, 4, 28, 28), 1.0F, DRAVOLIOIconKind.Plus, SKColors.Black)
                Assert.True(bitmap.GetPixel(16, 16).Alpha > 0)
                Assert.Equal(CByte(0), bitmap.GetPixel(1, 1).Alpha)
            End Using
        End Sub

        <Fact>
        Public Sub RuntimeSwitchScopeRoutesDefaultKeysToApplicationMaterial()
            ' The material switch is static state, so it is reset both before the test and in
            ' Finally. That way a failed assertion cannot leave a scope active for other tests.
            DRAVOLIOSurfaceMaterialRuntimeSwitch.Reset()
            Try
                ' Inside the scope, the default "auto" key on a card resolves to the scope's
                ' material. Disposing the scope must turn the switch off again.
                Using DRAVOLIOSurfaceMaterialRuntimeSwitch.BeginMaterialScope("surface.material.crystal-ice")
                    Assert.True(DRAVOLIOSurfaceMaterialRuntimeSwitch.IsActive)
                    Assert.Equal("surface.material.crystal-ice",
                                 DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual.ResolveRuntimeMaterialKey(DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface, "auto", DRAVOLIOSurfaceFrameStrength.Level3, False))
                    ' An explicit override keeps its own material.
                    Assert.Equal("surface.material.frosted-glass",
                                 DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual.ResolveRuntimeMaterialKey(DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface, "surface.material.frosted-glass", DRAVOLIOSurfaceFrameStrength.Level3, True))
                End Using
                Assert.False(DRAVOLIOSurfaceMaterialRuntimeSwitch.IsActive)
            Finally
                DRAVOLIOSurfaceMaterialRuntimeSwitch.Reset()
            End Try
        End Sub

        <Fact>
        Public Sub RuntimeSurfaceVisualPreservesCurrentVisualForDefaultKey()
            ' With the switch reset and the "auto" key, drawing must return False and leave the
            ' centre pixel transparent. The caller's existing visual is left to stand.
            DRAVOLIOSurfaceMaterialRuntimeSwitch.Reset()
            Using bitmap As New SKBitmap(40, 40), canvas As New SKCanvas(bitmap)
                canvas.Clear(SKColors.Transparent)
                Dim drew = DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual.TryDrawRuntimeSurfaceVisual(
                    canvas, Nothing, New SKRect(2, 2, 38, 38), DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface, "auto",
                    1.0F, 6.0F, 1.0F, DRAVOLIOSurfaceRole.Card, 4, 3, DRAVOLIOSurfaceFrameStrength.Level3, False, False)
                Assert.False(drew)
                Assert.Equal(CByte(0), bitmap.GetPixel(20, 20).Alpha)
            End Using
        End Sub

        <Fact>
        Public Sub RuntimeSurfaceVisualPaintsExplicitRegisteredMaterial()
            ' An explicit registered key, with the first of the two trailing flags set to True,
            ' must draw and give the centre pixel alpha. The same call with an unregistered key
            ' must return False.
            DRAVOLIOSurfaceMaterialRuntimeSwitch.Reset()
            Using bitmap As New SKBitmap(40, 40), canvas As New SKCanvas(bitmap)
                canvas.Clear(SKColors.Transparent)
                Dim drew = DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual.TryDrawRuntimeSurfaceVisual(
                    canvas, Nothing, New SKRect(2, 2, 38, 38), DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface, "surface.material.frosted-glass",
                    1.0F, 6.0F, 1.0F, DRAVOLIOSurfaceRole.Card, 4, 3, DRAVOLIOSurfaceFrameStrength.Level3, True, False)
                Assert.True(drew)
                Assert.True(bitmap.GetPixel(20, 20).Alpha > 0)
                Assert.False(DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual.TryDrawRuntimeSurfaceVisual(
                    canvas, Nothing, New SKRect(2, 2, 38, 38), DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface, "surface.material.not-registered",
                    1.0F, 6.0F, 1.0F, DRAVOLIOSurfaceRole.Card, 4, 3, DRAVOLIOSurfaceFrameStrength.Level3, True, False))
            End Using
        End Sub

        <Fact>
        Public Sub CompositionResolvesAuthoredFallbackAndInheritedRegions()
            ' The toolbar's authored material overrides the fallback passed to Resolve. The footer
            ' has no authored material, so it takes its fallback as is. The root with a Nothing
            ' fallback resolves to "auto".
            Dim composition = DRAVOLIOComponentSurfaceMaterialComposition.Create() _
                .UseAuthoredMaterial(DRAVOLIOComponentSurfaceRegion.Toolbar, "surface.material.media-command-rail")

            Dim toolbar = composition.Resolve(DRAVOLIOComponentSurfaceRegion.Toolbar, "surface.material.frosted-glass")
            Assert.True(toolbar.IsAuthored)
            Assert.True(toolbar.HasExplicitMaterialOverride)
            Assert.Equal("surface.material.media-command-rail", toolbar.MaterialKey)

            Dim footer = composition.Resolve(DRAVOLIOComponentSurfaceRegion.Footer, "surface.material.media-footer-chrome")
            Assert.False(footer.IsAuthored)
            Assert.Equal("surface.material.media-footer-chrome", footer.MaterialKey)

            Assert.Equal("auto", composition.Resolve(DRAVOLIOComponentSurfaceRegion.Root, Nothing).MaterialKey)
        End Sub

        <Fact>
        Public Sub RuntimeResolutionFallsBackForTranslucentMaterialUnderReducedTransparency()
            ' The switch is reset first so that no active scope shapes the result. Under reduced
            ' transparency, crystal-ice on a card must fall back to platform-default with
            ' ResolvedWithMaterialFallback. The same key for the Unknown consumer kind must be
            ' reported as incompatible.
            DRAVOLIOSurfaceMaterialRuntimeSwitch.Reset()
            Dim resolution = DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual.ResolveRuntimeResolution(
                DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface, "surface.material.crystal-ice", DRAVOLIOSurfaceFrameStrength.Level3, reducedTransparencyActive:=True)
            Assert.Equal(DRAVOLIOSurfaceTreatmentCompatibilityStatus.ResolvedWithMaterialFallback, resolution.CompatibilityStatus)
            Assert.Equal("surface.material.platform-default", resolution.ResolvedMaterialKey)

            Dim blocked = DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual.ResolveRuntimeResolution(
                DRAVOLIOSurfaceTreatmentConsumerKind.Unknown, "surface.material.crystal-ice", DRAVOLIOSurfaceFrameStrength.Level3)
            Assert.False(blocked.IsCompatibleForCurrentRuntime)
        End Sub

    End Class

End Namespace
