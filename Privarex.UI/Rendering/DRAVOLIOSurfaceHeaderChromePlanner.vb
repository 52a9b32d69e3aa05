' Turns a surface chrome context into a header chrome plan. Colours start from the surface theme's
' chrome profile. When the context names a specific material, the header gradient, sheen and
' separator come from that material's palette instead. Text, shadow, divider and glow colours
' always stay those of the chrome profile.
Imports SkiaSharp
Imports Privarex.UI.Theming

Namespace Rendering
Friend NotInheritable Class DRAVOLIOSurfaceHeaderChromePlanner
    Private Sub New()
    End Sub

    Friend Shared Function Resolve(context As DRAVOLIOSurfaceChromeContext) As DRAVOLIOSurfaceHeaderChromePlan
        ' A constructed context always has a surface theme, so in practice this branch runs only
        ' for a null context. It builds a context with defaults (material "auto", levels 3, DPI 1,
        ' empty bounds) and resolves again. The rebuilt context has a non-null SurfaceTheme, so
        ' the second call takes the main path and the recursion ends there.
        If context Is Nothing OrElse context.SurfaceTheme Is Nothing Then
            Dim themeContext As DRAVOLIOThemeContext = Nothing
            Dim materialId As String = "auto"
            Dim boundsPx = SKRect.Empty
            Dim baseBoundsPx = SKRect.Empty
            Dim cornerRadiusPx As Single = 0.0F
            Dim borderStrengthLevel As Integer = 3
            Dim surfaceStrengthLevel As Integer = 3
            Dim dpi As Single = 1.0F
            Dim surfaceRole = DRAVOLIOSurfaceRole.Unknown
            Dim visualState = DRAVOLIOSurfaceVisualState.Normal
            If context IsNot Nothing Then
                themeContext = context.ThemeContext
                materialId = context.MaterialId
                boundsPx = context.BoundsPx
                baseBoundsPx = context.BaseBoundsPx
                cornerRadiusPx = context.CornerRadiusPx
                borderStrengthLevel = context.BorderStrengthLevel
                surfaceStrengthLevel = context.SurfaceStrengthLevel
                dpi = context.Dpi
                surfaceRole = context.SurfaceRole
                visualState = context.VisualState
            End If

            Dim surfaceTheme = DRAVOLIOSurfaceThemeProfileResolver.Resolve(themeContext)
            Return Resolve(New DRAVOLIOSurfaceChromeContext(themeContext, surfaceTheme, materialId, boundsPx, baseBoundsPx, cornerRadiusPx, borderStrengthLevel, surfaceStrengthLevel, dpi, surfaceRole, visualState))
        End If

        Dim chrome = context.SurfaceTheme.Chrome
        Dim headerTop = chrome.HeaderTop
        Dim headerMid = chrome.HeaderMid
        Dim headerBottom = chrome.HeaderBottom
        Dim headerSheen = chrome.HeaderSheen
        Dim headerSeparator = chrome.HeaderSeparator
        If UsesMaterialDrivenHeader(context.MaterialId) Then
            ' The material context receives the surface strength level and a fixed 1.0 after the
            ' corner radius. The border strength level is not part of it.
            Dim materialContext = New DRAVOLIOSurfaceMaterialContext(context.ThemeContext, context.SurfaceTheme, context.SurfaceStrengthLevel, context.Dpi, context.BoundsPx, context.CornerRadiusPx, 1.0F, context.VisualState, context.SurfaceRole)
            Dim palette = DRAVOLIOSurfaceMaterialThemeResolver.Resolve(context.MaterialId, materialContext)
            ' Each Mix call passes the source colour's own alpha as its last argument. The top is
            ' mixed with white at 0.16, the middle with the palette accent at 0.045, and the
            ' bottom with black at 0.035.
            headerTop = DRAVOLIOSurfaceMaterialPaintUtils.Mix(palette.Top, SKColors.White, 0.16F, palette.Top.Alpha)
            headerMid = DRAVOLIOSurfaceMaterialPaintUtils.Mix(palette.Mid, palette.Accent, 0.045F, palette.Mid.Alpha)
            headerBottom = DRAVOLIOSurfaceMaterialPaintUtils.Mix(palette.Bottom, SKColors.Black, 0.035F, palette.Bottom.Alpha)
            headerSheen = palette.Glow
            headerSeparator = palette.Line
        End If
        Return New DRAVOLIOSurfaceHeaderChromePlan(headerTop, headerMid, headerBottom, headerSheen, headerSeparator,
                                              chrome.TextTitle, chrome.TextSubtitle, chrome.TextIcon, chrome.TextAccent,
                                              chrome.ShadowBase, chrome.ShadowAmbient, chrome.ShadowContact,
                                              chrome.DividerLight, chrome.DividerDark, chrome.Glow)
    End Function

    ''' <summary>
    ''' Empty, "auto" and "surface.material.platform-default" keys, compared case-insensitively
    ''' after normalization, keep the chrome profile's header colours. Any other key switches to the
    ''' material palette.
    ''' </summary>
    Private Shared Function UsesMaterialDrivenHeader(materialId As String) As Boolean
        Dim normalized = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(materialId)
        Return normalized.Length > 0 AndAlso Not String.Equals(normalized, "auto", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(normalized, "surface.material.platform-default", StringComparison.OrdinalIgnoreCase)
    End Function
End Class
End Namespace
