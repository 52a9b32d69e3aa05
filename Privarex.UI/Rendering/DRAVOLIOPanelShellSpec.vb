Option Strict On
Option Explicit On

Imports SkiaSharp
Imports Privarex.UI.Layout

Namespace Rendering

    ''' <summary>
    ''' Immutable description of one Panel Shell: bounds, density, header, strengths, padding and
    ''' the surface style and material keys. Built by <see cref="DRAVOLIOPanelShellBuilder"/>.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPanelShellSpec
        Implements IMASSurfaceLayoutContract

        Friend Sub New(boundsPx As SKRect,
                       density As DRAVOLIOPanelShellDensity,
                       header As DRAVOLIOPanelShellHeaderSpec,
                       borderStrength As DRAVOLIOPanelShellStrength,
                       surfaceStrength As DRAVOLIOPanelShellStrength,
                       padding As DRAVOLIOPanelShellPadding,
                       surfaceVisualStyleKey As String,
                       surfaceMaterialKey As String,
                       surfaceVisualStyle As DRAVOLIOSurfaceVisualStyle)
            Me.BoundsPx = DRAVOLIOPanelShellValueNormalizer.NormalizeBoundsPx(boundsPx)
            Me.Density = DRAVOLIOPanelShellValueNormalizer.NormalizeDensity(density)
            Me.Header = If(header, DRAVOLIOPanelShellHeaderSpec.None)
            Me.BorderStrength = DRAVOLIOPanelShellValueNormalizer.NormalizeStrength(borderStrength)
            Me.SurfaceStrength = DRAVOLIOPanelShellValueNormalizer.NormalizeStrength(surfaceStrength)
            Me.Padding = padding
            Me.SurfaceVisualStyleKey = DRAVOLIOPanelShellValueNormalizer.NormalizeKey(surfaceVisualStyleKey, "auto")
            Me.SurfaceMaterialKey = DRAVOLIOPanelShellValueNormalizer.NormalizeKey(surfaceMaterialKey, "auto")
            Me.SurfaceVisualStyle = surfaceVisualStyle
        End Sub

        ''' <summary>Starts a builder for a shell at the given pixel bounds.</summary>
        Friend Shared Function Create(boundsPx As SKRect) As DRAVOLIOPanelShellBuilder
            Return New DRAVOLIOPanelShellBuilder(boundsPx)
        End Function

        Friend ReadOnly Property BoundsPx As SKRect
        Friend ReadOnly Property Density As DRAVOLIOPanelShellDensity
        Friend ReadOnly Property Header As DRAVOLIOPanelShellHeaderSpec
        Friend ReadOnly Property BorderStrength As DRAVOLIOPanelShellStrength
        Friend ReadOnly Property SurfaceStrength As DRAVOLIOPanelShellStrength
        Friend ReadOnly Property Padding As DRAVOLIOPanelShellPadding
        ''' <summary>"auto" when no style key was set.</summary>
        Friend ReadOnly Property SurfaceVisualStyleKey As String
        ''' <summary>"auto" when no material key was set.</summary>
        Friend ReadOnly Property SurfaceMaterialKey As String
        ''' <summary>Nothing when the style is picked by key alone.</summary>
        Friend ReadOnly Property SurfaceVisualStyle As DRAVOLIOSurfaceVisualStyle

        ''' <summary>
        ''' Measures the shell as a panel-shell surface: it hosts content, keeps its explicit padding
        ''' (a negative side is left to the density default) and reports its bounds as its size.
        ''' </summary>
        Friend Function MeasureSurfaceLayout(context As DRAVOLIOSizeContext, availableSize As SKSize, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASSurfaceLayoutContract.MeasureSurfaceLayout
            Dim inset As New DRAVOLIOLayoutInset(Math.Max(0.0F, Padding.LeftDip),
                                                 Math.Max(0.0F, Padding.TopDip),
                                                 Math.Max(0.0F, Padding.RightDip),
                                                 Math.Max(0.0F, Padding.BottomDip))
            Dim characteristics As New DRAVOLIOSurfaceLayoutCharacteristics(True, False, False, 0.0F, 0.0F, inset, False,
                                                                            If(BoundsPx.IsEmpty, SKSize.Empty, BoundsPx.Size))
            Return DRAVOLIOSurfaceLayoutSizeResolver.Resolve(DRAVOLIOSurfaceLayoutKind.PanelShell, context, availableSize, intent, characteristics)
        End Function

    End Class

End Namespace
