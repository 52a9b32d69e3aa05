' Resolves a panel shell's style from a theme context and spec, measures its geometry, and paints
' it onto a SkiaSharp canvas. Draw measures first through the layout engine, so callers get
' geometry back even when nothing is painted. It then resolves the style, paints the shadow and
' material surface, and paints the header only when measuring produced one. The resolved style and
' the result are immutable snapshots handed to the painters, and the result also answers hit
' tests. Every render shares one component contract, resolved when the renderer type is first
' used, and one shadow painter.
Imports SkiaSharp

Namespace Rendering
''' <summary>
''' Immutable set of theme-derived values a panel is drawn with. It can only be built through
''' TryCreate, so every instance has both strengths in 1..6 and a material key that has been through
''' the storage normalizer.
''' </summary>
Friend NotInheritable Class DRAVOLIOPanelShellResolvedStyle
    Friend ReadOnly Property SurfaceTheme As DRAVOLIOSurfaceThemeProfile
    Friend ReadOnly Property VisualStyle As DRAVOLIOSurfaceVisualStyle
    Friend ReadOnly Property ResolvedMaterialKey As String
    Friend ReadOnly Property BorderStrengthLevel As Integer
    Friend ReadOnly Property SurfaceStrengthLevel As Integer

    Private Sub New(surfaceTheme As DRAVOLIOSurfaceThemeProfile, visualStyle As DRAVOLIOSurfaceVisualStyle, resolvedMaterialKey As String, borderStrengthLevel As Integer, surfaceStrengthLevel As Integer)
        Me.SurfaceTheme = surfaceTheme
        Me.VisualStyle = visualStyle
        Me.ResolvedMaterialKey = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(resolvedMaterialKey)
        ' Both strengths are clamped again here, so a value that came straight from the spec still
        ' lands in 1..6: 9 becomes 6 and 0 becomes 1.
        Me.BorderStrengthLevel = ClampStrength(borderStrengthLevel)
        Me.SurfaceStrengthLevel = ClampStrength(surfaceStrengthLevel)
    End Sub

    ''' <summary>
    ''' Returns False and leaves style as Nothing when the context, its theme, the spec, the theme's
    ''' panel-shell family or the visual style is missing, and Draw then paints nothing. Strengths
    ''' are resolved before the material key because the key resolution depends on the border
    ''' strength.
    ''' </summary>
    Friend Shared Function TryCreate(ctx As Privarex.UI.Theming.DRAVOLIOThemeContext, spec As DRAVOLIOPanelShellSpec, ByRef style As DRAVOLIOPanelShellResolvedStyle) As Boolean
        style = Nothing

        If ctx Is Nothing OrElse ctx.Theme Is Nothing OrElse spec Is Nothing Then
            Return False
        End If

        If Privarex.UI.Theming.DRAVOLIOAppThemeContracts.Families(ctx.Theme).PanelShell Is Nothing Then
            Return False
        End If

        Dim palette As Privarex.UI.Theming.IMASPanelShellTheme = Privarex.UI.Theming.DRAVOLIOAppThemeContracts.Families(ctx.Theme).PanelShell

        ' A ThemeDefault strength takes the palette's default. Any other value passes straight through
        ' here and is clamped by the constructor.
        Dim borderStrengthLevel = CInt(If(spec.BorderStrength = DRAVOLIOPanelShellStrength.ThemeDefault,
                                           ClampStrength(palette.Chrome.DefaultBorderStrength),
                                           spec.BorderStrength))
        Dim surfaceStrengthLevel = CInt(If(spec.SurfaceStrength = DRAVOLIOPanelShellStrength.ThemeDefault,
                                            ClampStrength(palette.Chrome.DefaultSurfaceStrength),
                                            spec.SurfaceStrength))
        ' A visual style object set on the spec wins. Otherwise the spec's key is looked up in the
        ' registry, and a Nothing result makes TryCreate fail below.
        Dim visualStyle = If(spec.SurfaceVisualStyle,
            DRAVOLIOSurfaceVisualStyleRegistry.Resolve(spec.SurfaceVisualStyleKey))

        If visualStyle Is Nothing Then
            Return False
        End If

        ' The border strength passed here is the unclamped spec value or the clamped palette
        ' default; the constructor's clamp only applies afterwards.
        Dim resolvedMaterialKey As String = ResolveMaterialKey(spec.SurfaceMaterialKey,
                                                              visualStyle,
                                                              borderStrengthLevel)
        Dim surfaceTheme = DRAVOLIOSurfaceThemeProfileResolver.Resolve(ctx)
        style = New DRAVOLIOPanelShellResolvedStyle(surfaceTheme,
                                               visualStyle,
                                               resolvedMaterialKey,
                                               borderStrengthLevel,
                                               surfaceStrengthLevel)
        Return True
    End Function

    ''' <summary>
    ''' Null, blank or "auto" in any letter case, with surrounding whitespace ignored, counts as no
    ''' explicit key. For example " Auto " trims to "Auto" and is not explicit, so the visual
    ''' style's own key is used, or the platform-default key when there is no visual style. The
    ''' gateway is told whether the key was explicit.
    ''' </summary>
    Private Shared Function ResolveMaterialKey(materialKey As String, visualStyle As DRAVOLIOSurfaceVisualStyle, borderStrengthLevel As Integer) As String
        Dim resolved As String = If(materialKey, String.Empty).Trim()
        Dim hasExplicitMaterialKey As Boolean =
            resolved.Length > 0 AndAlso
            Not String.Equals(resolved, "auto", StringComparison.OrdinalIgnoreCase)

        If Not hasExplicitMaterialKey Then
            resolved = If(visualStyle IsNot Nothing,
                visualStyle.SurfaceMaterialKey,
                "surface.material.platform-default")
        End If

        Return DRAVOLIOSurfaceMaterialComponentGateway.ResolvePanelShellRuntimeMaterialKey(resolved,
                                                                                      borderStrengthLevel,
                                                                                      hasExplicitMaterialKey)
    End Function

    Private Shared Function ToFrameStrength(value As Integer) As DRAVOLIOSurfaceFrameStrength
        Select Case ClampStrength(value)
            Case 1 : Return DRAVOLIOSurfaceFrameStrength.Level1
            Case 2 : Return DRAVOLIOSurfaceFrameStrength.Level2
            Case 3 : Return DRAVOLIOSurfaceFrameStrength.Level3
            Case 4 : Return DRAVOLIOSurfaceFrameStrength.Level4
            Case 5 : Return DRAVOLIOSurfaceFrameStrength.Level5
            Case Else : Return DRAVOLIOSurfaceFrameStrength.Level6
        End Select
    End Function

    ''' <summary>
    ''' Bounds a strength to 1..6, for example -3 gives 1, 4 stays 4 and 7 gives 6.
    ''' </summary>
    Private Shared Function ClampStrength(value As Integer) As Integer
        If value < 1 Then Return 1
        If value > 6 Then Return 6
        Return value
    End Function
End Class

''' <summary>
''' Pixel geometry from one measuring pass. An empty rectangle means that part is absent; for
''' example, HeaderCloseRectPx is empty when the close button is hidden.
''' </summary>
Friend NotInheritable Class DRAVOLIOPanelShellResult
    ''' <summary>
    ''' Shared result with every rectangle empty, radius 0 and no header. It is returned for a null
    ''' spec or bounds under one pixel of area, and HitTest on it always yields None.
    ''' </summary>
    Friend Shared ReadOnly Empty As New DRAVOLIOPanelShellResult(SKRect.Empty, 0F, SKRect.Empty, SKRect.Empty, SKRect.Empty, SKRect.Empty, SKRect.Empty, SKRect.Empty, False)

    Friend ReadOnly Property BaseRectPx As SKRect
    Friend ReadOnly Property RadiusPx As Single
    Friend ReadOnly Property HeaderRectPx As SKRect
    Friend ReadOnly Property ContentRectPx As SKRect
    Friend ReadOnly Property HeaderIconRectPx As SKRect
    Friend ReadOnly Property HeaderTitleRectPx As SKRect
    Friend ReadOnly Property HeaderSubtitleRectPx As SKRect
    Friend ReadOnly Property HeaderCloseRectPx As SKRect
    Friend ReadOnly Property HasHeader As Boolean

    Friend Sub New(baseRectPx As SKRect, radiusPx As Single, headerRectPx As SKRect, contentRectPx As SKRect, headerIconRectPx As SKRect, headerTitleRectPx As SKRect, headerSubtitleRectPx As SKRect, headerCloseRectPx As SKRect, hasHeader As Boolean)
        Me.BaseRectPx = baseRectPx
        Me.RadiusPx = radiusPx
        Me.HeaderRectPx = headerRectPx
        Me.ContentRectPx = contentRectPx
        Me.HeaderIconRectPx = headerIconRectPx
        Me.HeaderTitleRectPx = headerTitleRectPx
        Me.HeaderSubtitleRectPx = headerSubtitleRectPx
        Me.HeaderCloseRectPx = headerCloseRectPx
        Me.HasHeader = hasHeader
    End Sub

    ''' <summary>
    ''' Tests the close button first, then the header, then the content, so a point inside both the
    ''' close button and the header resolves to CloseButton. Empty rectangles are skipped. Points in
    ''' the padding around the content, or between the header and the content, return None.
    ''' </summary>
    Friend Function HitTest(pointPx As SKPoint) As DRAVOLIOPanelShellHitTarget
        If Not HeaderCloseRectPx.IsEmpty AndAlso HeaderCloseRectPx.Contains(pointPx.X, pointPx.Y) Then
            Return DRAVOLIOPanelShellHitTarget.CloseButton
        End If

        If Not HeaderRectPx.IsEmpty AndAlso HeaderRectPx.Contains(pointPx.X, pointPx.Y) Then
            Return DRAVOLIOPanelShellHitTarget.Header
        End If

        If Not ContentRectPx.IsEmpty AndAlso ContentRectPx.Contains(pointPx.X, pointPx.Y) Then
            Return DRAVOLIOPanelShellHitTarget.Content
        End If

        Return DRAVOLIOPanelShellHitTarget.None
    End Function
End Class

Friend NotInheritable Class DRAVOLIOPanelShellRenderer
    ''' <summary>
    ''' Resolved once when the type is initialised. The same contract is handed to measuring, header
    ''' painting and shadow resolution.
    ''' </summary>
    Private Shared ReadOnly _shellContract As Privarex.UI.Architecture.DRAVOLIOResolvedComponentContract =
        Privarex.UI.Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOPanelShellContract))
    Private Shared ReadOnly _shadowPainter As New DRAVOLIOShadowPainter()

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Needs neither a canvas nor a theme, so layout and hit testing can run without drawing.
    ''' </summary>
    Friend Shared Function Measure(dpi As Single, spec As DRAVOLIOPanelShellSpec) As DRAVOLIOPanelShellResult
        Return DRAVOLIOPanelShellLayoutEngine.Measure(dpi, spec, _shellContract)
    End Function

    Friend Shared Function Draw(canvas As SKCanvas,
                                ctx As Privarex.UI.Theming.DRAVOLIOThemeContext,
                                dpi As Single,
                                spec As DRAVOLIOPanelShellSpec) As DRAVOLIOPanelShellResult
        ' Measuring comes before any checks so every early return still hands back geometry; a
        ' null spec yields the Empty result.
        Dim result = Measure(dpi, spec)
        If canvas Is Nothing OrElse spec Is Nothing Then
            Return result
        End If

        ' A panel smaller than one pixel of area is returned measured but left unpainted.
        If Not Privarex.UI.General.PixelSnap.HasArea(result.BaseRectPx, 1.0F) Then
            Return result
        End If

        ' The scope is built and checked only for its effect; the returned value is not kept.
        Privarex.UI.Architecture.DRAVOLIOArchitectureRuntime.CreateRenderScope(
            "DRAVOLIOPanelShellRenderer",
            _shellContract,
            New Privarex.UI.Architecture.DRAVOLIORenderLayer() {
                Privarex.UI.Architecture.DRAVOLIORenderLayer.Surface,
                Privarex.UI.Architecture.DRAVOLIORenderLayer.Shadow,
                Privarex.UI.Architecture.DRAVOLIORenderLayer.Text
            }).RequireAnyLayer(
                Privarex.UI.Architecture.DRAVOLIORenderLayer.Surface,
                Privarex.UI.Architecture.DRAVOLIORenderLayer.Shadow,
                Privarex.UI.Architecture.DRAVOLIORenderLayer.Text)

        ' Measure normalized only its own copy, so dpi is normalized again here before it reaches
        ' the painters.
        dpi = Privarex.UI.General.PixelSnap.SafeDpi(dpi)

        Dim style As DRAVOLIOPanelShellResolvedStyle = Nothing
        If Not DRAVOLIOPanelShellResolvedStyle.TryCreate(ctx, spec, style) Then
            Return result
        End If

        ' Painting order matters: shadow, then surface, then header, so each later layer is drawn
        ' over the earlier ones.
        DrawMaterialSurface(canvas, ctx, dpi, spec, result, style)

        If result.HasHeader Then
            DRAVOLIOPanelShellHeaderPainter.Draw(canvas, ctx, dpi, style, spec, result, _shellContract)
        End If

        Return result
    End Function

    ''' <summary>
    ''' The shadow goes down before the material surface, so the surface covers the shadow's inner
    ''' area. The frame strength is derived from the border strength, not from the surface strength.
    ''' </summary>
    Private Shared Sub DrawMaterialSurface(canvas As SKCanvas,
                                           ctx As Privarex.UI.Theming.DRAVOLIOThemeContext,
                                           dpi As Single,
                                           spec As DRAVOLIOPanelShellSpec,
                                           result As DRAVOLIOPanelShellResult,
                                           style As DRAVOLIOPanelShellResolvedStyle)
        If canvas Is Nothing OrElse ctx Is Nothing OrElse style Is Nothing Then
            Return
        End If

        DrawShellShadow(canvas, result, style, dpi)

        DRAVOLIOSurfaceMaterialComponentGateway.TryDrawPanelShellSurface(
            canvas, ctx, result.BaseRectPx, style.ResolvedMaterialKey, dpi,
            result.RadiusPx, 1.0F,
            style.SurfaceStrengthLevel,
            style.BorderStrengthLevel,
            ToFrameStrength(style.BorderStrengthLevel),
            style.VisualStyle,
            True)
    End Sub

    ''' <summary>
    ''' Draws the contract's layered shadow around the base rectangle with the same corner radius as
    ''' the surface, so the two outlines match.
    ''' </summary>
    Private Shared Sub DrawShellShadow(canvas As SKCanvas,
                                       result As DRAVOLIOPanelShellResult,
                                       style As DRAVOLIOPanelShellResolvedStyle,
                                       dpi As Single)
        If canvas Is Nothing OrElse result Is Nothing OrElse style Is Nothing OrElse
           Not Privarex.UI.General.PixelSnap.HasArea(result.BaseRectPx, 1.0F) Then
            Return
        End If

        dpi = Privarex.UI.General.PixelSnap.SafeDpi(dpi)
        Dim shadowSpec = Privarex.UI.Architecture.DRAVOLIOShadowResolver.ResolveLayered(_shellContract)
        Dim shadowBase As SKColor = ResolvePanelShellShadowBase(style)
        _shadowPainter.DrawLayeredShadow(canvas, result.BaseRectPx, result.RadiusPx, dpi,
                                         shadowBase, shadowSpec)
    End Sub

    ''' <summary>
    ''' Takes the first chrome colour with non-zero alpha, in the order base, ambient, contact. For
    ''' example, a transparent base and an ambient colour with alpha 40 yield the ambient colour.
    ''' With no surface theme, or all three transparent, the core ShadowBase colour is used.
    ''' </summary>
    Private Shared Function ResolvePanelShellShadowBase(style As DRAVOLIOPanelShellResolvedStyle) As SKColor
        If style IsNot Nothing AndAlso style.SurfaceTheme IsNot Nothing Then
            Dim shadow As SKColor = style.SurfaceTheme.Chrome.ShadowBase
            If shadow.Alpha <> 0 Then Return shadow

            shadow = style.SurfaceTheme.Chrome.ShadowAmbient
            If shadow.Alpha <> 0 Then Return shadow

            shadow = style.SurfaceTheme.Chrome.ShadowContact
            If shadow.Alpha <> 0 Then Return shadow
        End If

        Return Privarex.UI.Values.Color.Core.ShadowBase
    End Function

    ''' <summary>
    ''' Clamps inline to 1..6 before mapping, so a border strength of 4 gives Level4 and anything
    ''' above 6 gives Level6.
    ''' </summary>
    Private Shared Function ToFrameStrength(value As Integer) As DRAVOLIOSurfaceFrameStrength
        Select Case Math.Max(1, Math.Min(6, value))
            Case 1 : Return DRAVOLIOSurfaceFrameStrength.Level1
            Case 2 : Return DRAVOLIOSurfaceFrameStrength.Level2
            Case 3 : Return DRAVOLIOSurfaceFrameStrength.Level3
            Case 4 : Return DRAVOLIOSurfaceFrameStrength.Level4
            Case 5 : Return DRAVOLIOSurfaceFrameStrength.Level5
            Case Else : Return DRAVOLIOSurfaceFrameStrength.Level6
        End Select
    End Function
End Class
End Namespace
