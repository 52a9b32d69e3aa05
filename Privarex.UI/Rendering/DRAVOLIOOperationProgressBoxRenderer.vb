' Paints the container of an operation progress box: a layered shadow first, then a material
' surface and frame drawn over it. Draw validates its inputs, opens a render scope for the
' component, snaps the bounds and resolves the corner radius from the progress contract. It then
' turns the theme-default or explicit border and surface strengths into levels clamped to 1–6 and
' normalizes the material key. The resolved values go to the shadow painter and the surface
' material gateway. The only state is the owned shadow painter and a disposed flag, and once
' Dispose has run, Draw does nothing.
Option Strict On
Option Explicit On

Imports System
Imports SkiaSharp
Imports Privarex.UI.Architecture
Imports Privarex.UI.Controls
Imports Privarex.UI.Theming
Imports Privarex.UI.General

Namespace Rendering

    Friend NotInheritable Class DRAVOLIOOperationProgressBoxRenderer
        Implements IDisposable

        ''' <summary>
        ''' Created in the constructor and owned by this renderer; Dispose releases it, so it must
        ''' not be shared with other code.
        ''' </summary>
        Private ReadOnly _shadow As DRAVOLIOShadowPainter
        Private _disposed As Boolean

        Public Sub New()
            _shadow = New DRAVOLIOShadowPainter()
        End Sub

        Friend Sub Draw(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            boundsPx As SKRect,
            operationContract As DRAVOLIOResolvedComponentContract,
            progressContract As DRAVOLIOResolvedComponentContract,
            materialKey As String,
            borderStrength As DRAVOLIOSurfaceStrength,
            surfaceStrength As DRAVOLIOSurfaceStrength
        )

            ' A disposed renderer, a missing canvas or a missing theme context skips the frame
            ' without error, while missing contracts are treated as caller errors and throw.
            If _disposed Then Return
            If canvas Is Nothing Then Return
            If ctx Is Nothing Then Return
            If operationContract Is Nothing Then
                Throw New ArgumentNullException(NameOf(operationContract))
            End If
            If progressContract Is Nothing Then
                Throw New ArgumentNullException(NameOf(progressContract))
            End If

            ' Bounds of 2 px or less in either direction are too small to hold a rounded surface
            ' and frame, so nothing is drawn.
            If boundsPx.Width <= 2F OrElse boundsPx.Height <= 2F Then
                Return
            End If

            ' The scope is built from the operation contract and checked before any pixel is
            ' painted, so a failure here leaves the canvas untouched.
            DRAVOLIOArchitectureRuntime _
                .CreateRenderScopeForComponent(Of DRAVOLIOOperationProgressBox)(
                    NameOf(DRAVOLIOOperationProgressBoxRenderer),
                    operationContract,
                    DRAVOLIORenderLayer.Surface,
                    DRAVOLIORenderLayer.Border,
                    DRAVOLIORenderLayer.Shadow) _
                .RequireAnyLayer(
                    DRAVOLIORenderLayer.Surface,
                    DRAVOLIORenderLayer.Border,
                    DRAVOLIORenderLayer.Shadow)

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim rect As SKRect = PixelSnap.SnapRectHalf(boundsPx)

            ' The radius comes from the progress contract, not the operation contract, and is
            ' measured against the snapped rectangle.
            Dim radius As Single = DRAVOLIORadiusResolver.ResolveSurfacePx(
                progressContract,
                rect,
                dpi)
            radius = PixelSnap.SafeRadius(radius)

            Dim surfaceTheme As DRAVOLIOSurfaceThemeProfile =
            DRAVOLIOSurfaceThemeProfileResolver.Resolve(ctx)

            ' Both levels are resolved against the same theme profile; the frame strength passed
            ' to the gateway is derived from the border level, not the surface level.
            Dim borderStrengthLevel As Integer =
            ResolveStrengthLevel(borderStrength, surfaceTheme, True)
            Dim surfaceStrengthLevel As Integer =
            ResolveStrengthLevel(surfaceStrength, surfaceTheme, False)
            Dim materialFrameStrength As DRAVOLIOSurfaceFrameStrength =
            ToFrameStrength(borderStrengthLevel)
            ' The explicit flag is computed from the raw key, before normalization. For example, "
            ' Auto " gives the key "Auto" with the flag False, and Nothing gives the platform
            ' default key, also with the flag False.
            Dim hasExplicitMaterialKey As Boolean =
            DRAVOLIOOperationProgressBoxRenderer.HasExplicitMaterialKey(materialKey)
            Dim resolvedMaterialKey As String =
            NormalizeMaterialKey(materialKey)

            ' The shadow is drawn before the surface so the surface covers its inner part.
            DrawContainerShadow(
                canvas,
                rect,
                radius,
                progressContract,
                dpi,
                surfaceTheme)

            DRAVOLIOSurfaceMaterialComponentGateway.TryDrawProgressSurface(
                canvas,
                ctx,
                rect,
                resolvedMaterialKey,
                dpi,
                radius,
                hasExplicitMaterialKey,
                1F,
                surfaceStrengthLevel,
                borderStrengthLevel,
                materialFrameStrength)
        End Sub

        Private Sub DrawContainerShadow(
            canvas As SKCanvas,
            rect As SKRect,
            radius As Single,
            progressContract As DRAVOLIOResolvedComponentContract,
            dpi As Single,
            surfaceTheme As DRAVOLIOSurfaceThemeProfile
        )

            If canvas Is Nothing Then Return
            If progressContract Is Nothing Then Return

            Dim layeredSpec As DRAVOLIOLayeredShadowSpec =
                DRAVOLIOShadowResolver.ResolveLayered(progressContract)

            _shadow.DrawLayeredShadow(
                canvas,
                rect,
                radius,
                dpi,
                ResolveContainerShadowBase(surfaceTheme),
                layeredSpec)
        End Sub

        ''' <summary>
        ''' Returns the first shadow colour with non-zero alpha, in this order: chrome base, chrome
        ''' ambient, chrome contact, frame base. If every one is fully transparent, or there is no
        ''' theme, the core shadow base colour is used.
        ''' </summary>
        Private Shared Function ResolveContainerShadowBase(
            surfaceTheme As DRAVOLIOSurfaceThemeProfile
        ) As SKColor

            If surfaceTheme IsNot Nothing Then
                Dim baseShadowColor As SKColor = surfaceTheme.Chrome.ShadowBase
                If baseShadowColor.Alpha <> 0 Then
                    Return baseShadowColor
                End If

                baseShadowColor = surfaceTheme.Chrome.ShadowAmbient
                If baseShadowColor.Alpha <> 0 Then
                    Return baseShadowColor
                End If

                baseShadowColor = surfaceTheme.Chrome.ShadowContact
                If baseShadowColor.Alpha <> 0 Then
                    Return baseShadowColor
                End If

                baseShadowColor = surfaceTheme.Frame.ShadowBase
                If baseShadowColor.Alpha <> 0 Then
                    Return baseShadowColor
                End If
            End If

            Return Privarex.UI.Values.Color.Core.ShadowBase
        End Function

        ''' <summary>
        ''' An explicit strength always wins and is clamped to 1–6. ThemeDefault takes the theme's
        ''' border or surface default, also clamped. With no theme at all, the level is 3.
        ''' </summary>
        Private Shared Function ResolveStrengthLevel(
            value As DRAVOLIOSurfaceStrength,
            surfaceTheme As DRAVOLIOSurfaceThemeProfile,
            isBorder As Boolean
        ) As Integer

            If value <> DRAVOLIOSurfaceStrength.ThemeDefault Then
                Return ClampStrength(CInt(value))
            End If

            If surfaceTheme IsNot Nothing Then
                If isBorder Then
                    Return ClampStrength(surfaceTheme.Chrome.DefaultBorderStrengthLevel)
                End If

                Return ClampStrength(surfaceTheme.Chrome.DefaultSurfaceStrengthLevel)
            End If

            Return 3
        End Function

        ''' <summary>
        ''' Keeps levels in 1–6, so an explicit strength whose integer value is 0 becomes 1 and 9
        ''' becomes 6.
        ''' </summary>
        Private Shared Function ClampStrength(value As Integer) As Integer
            If value < 1 Then
                Return 1
            End If

            If value > 6 Then
                Return 6
            End If

            Return value
        End Function

        ''' <summary>
        ''' Null, empty or whitespace-only keys fall back to the platform default material key; any
        ''' other key is trimmed but otherwise kept as given.
        ''' </summary>
        Private Shared Function NormalizeMaterialKey(value As String) As String
            Dim normalized As String = (If(value, String.Empty)).Trim()
            If normalized.Length = 0 Then
                Return "surface.material.platform-default"
            End If

            Return normalized
        End Function

        ''' <summary>
        ''' True only for a non-blank key that is not "auto" in any letter case.
        ''' </summary>
        Private Shared Function HasExplicitMaterialKey(value As String) As Boolean
            Dim normalized As String = (If(value, String.Empty)).Trim()
            Return normalized.Length > 0 AndAlso
                   Not String.Equals(normalized, "auto", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' The input is clamped again here, so every integer maps to one of the six frame levels,
        ''' with anything above 5 landing on Level6.
        ''' </summary>
        Private Shared Function ToFrameStrength(value As Integer) As DRAVOLIOSurfaceFrameStrength
            Select Case ClampStrength(value)
                Case 1
                    Return DRAVOLIOSurfaceFrameStrength.Level1
                Case 2
                    Return DRAVOLIOSurfaceFrameStrength.Level2
                Case 3
                    Return DRAVOLIOSurfaceFrameStrength.Level3
                Case 4
                    Return DRAVOLIOSurfaceFrameStrength.Level4
                Case 5
                    Return DRAVOLIOSurfaceFrameStrength.Level5
                Case Else
                    Return DRAVOLIOSurfaceFrameStrength.Level6
            End Select
        End Function

        ''' <summary>
        ''' Safe to call more than once; only the first call disposes the shadow painter.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            _shadow.Dispose()
        End Sub
    End Class

End Namespace
