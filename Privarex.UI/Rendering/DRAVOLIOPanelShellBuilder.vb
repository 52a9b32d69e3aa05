' Collects panel shell settings through chained With* calls that overwrite private fields and
' return the same builder, and Build packs the current fields into a new DRAVOLIOPanelShellSpec.
' Bounds, density, header size, strengths and keys pass through DRAVOLIOPanelShellValueNormalizer
' before they are stored. The header spec is kept in step with the builder's density: density
' changes and header changes re-apply WithDensity, and Build applies it once more, so the built
' header carries the final density whichever of WithDensity or WithHeader was called last. The
' visual style object and its key are linked so that they always describe the same style.
Option Strict On
Option Explicit On

Imports Privarex.UI.Icons

Namespace Rendering

    ''' <summary>Builds immutable DRAVOLIOPanelShellSpec values with sensible defaults.</summary>
    Friend NotInheritable Class DRAVOLIOPanelShellBuilder


        Private _boundsPx As SkiaSharp.SKRect
        Private _density As DRAVOLIOPanelShellDensity = DRAVOLIOPanelShellDensity.Normal
        Private _header As DRAVOLIOPanelShellHeaderSpec = DRAVOLIOPanelShellHeaderSpec.None
        Private _borderStrength As DRAVOLIOPanelShellStrength = DRAVOLIOPanelShellStrength.ThemeDefault
        Private _surfaceStrength As DRAVOLIOPanelShellStrength = DRAVOLIOPanelShellStrength.ThemeDefault
        Private _padding As DRAVOLIOPanelShellPadding = DRAVOLIOPanelShellPadding.ThemeDefault
        ''' <summary>
        ''' "auto" is the fallback key used both here and when a null or blank key is normalized or
        ''' a null style is supplied.
        ''' </summary>
        Private _surfaceVisualStyleKey As String = "auto"
        ''' <summary>
        ''' Stays Nothing unless WithSurfaceVisualStyle supplied an object; a later key-only call
        ''' clears it again.
        ''' </summary>
        Private _surfaceVisualStyle As DRAVOLIOSurfaceVisualStyle = Nothing
        Private _surfaceMaterialKey As String = "auto"

        ''' <summary>
        ''' Bounds are normalized on entry, so every later step works with normalized bounds.
        ''' </summary>
        Friend Sub New(boundsPx As SkiaSharp.SKRect)
            _boundsPx = DRAVOLIOPanelShellValueNormalizer.NormalizeBoundsPx(boundsPx)
        End Sub

        Friend Function WithBounds(boundsPx As SkiaSharp.SKRect) As DRAVOLIOPanelShellBuilder
            _boundsPx = DRAVOLIOPanelShellValueNormalizer.NormalizeBoundsPx(boundsPx)
            Return Me
        End Function

        Friend Function WithDensity(value As DRAVOLIOPanelShellDensity) As DRAVOLIOPanelShellBuilder
            _density = DRAVOLIOPanelShellValueNormalizer.NormalizeDensity(value)
            ' Re-stamps the existing header with the new density so a header set earlier does not
            ' keep the old one.
            _header = _header.WithDensity(_density)
            Return Me
        End Function

        Friend Function WithoutHeader() As DRAVOLIOPanelShellBuilder
            ' Even the empty header carries the current density, matching what Build would
            ' produce.
            _header = DRAVOLIOPanelShellHeaderSpec.None.WithDensity(_density)
            Return Me
        End Function

        Friend Function WithHeader(
            title As String,
            Optional subtitle As String = "",
            Optional iconKind As DRAVOLIOIconKind = DRAVOLIOIconKind.Info,
            Optional showIcon As Boolean = False,
            Optional showCloseButton As Boolean = False,
            Optional size As DRAVOLIOPanelShellHeaderSize = DRAVOLIOPanelShellHeaderSize.Normal) As DRAVOLIOPanelShellBuilder
            _header = DRAVOLIOPanelShellHeaderSpec.Create(
                title,
                subtitle,
                iconKind,
                showIcon,
                showCloseButton,
                size,
                _density)
            Return Me
        End Function

        Friend Function WithHeader(headerSpec As DRAVOLIOPanelShellHeaderSpec) As DRAVOLIOPanelShellBuilder
            ' A null spec falls back to the empty header rather than failing, and is then given
            ' the builder's density.
            _header = (If(headerSpec, DRAVOLIOPanelShellHeaderSpec.None)).WithDensity(_density)
            Return Me
        End Function

        Friend Function WithHeaderSize(value As DRAVOLIOPanelShellHeaderSize) As DRAVOLIOPanelShellBuilder
            ' The size is normalized first and density is re-applied after the size change,
            ' keeping the header consistent with the builder.
            _header = _header.WithSize(DRAVOLIOPanelShellValueNormalizer.NormalizeHeaderSize(value)).WithDensity(_density)
            Return Me
        End Function

        Friend Function WithStrengths(border As DRAVOLIOPanelShellStrength, surface As DRAVOLIOPanelShellStrength) As DRAVOLIOPanelShellBuilder
            _borderStrength = DRAVOLIOPanelShellValueNormalizer.NormalizeStrength(border)
            _surfaceStrength = DRAVOLIOPanelShellValueNormalizer.NormalizeStrength(surface)
            Return Me
        End Function

        Friend Function WithBorderStrength(value As DRAVOLIOPanelShellStrength) As DRAVOLIOPanelShellBuilder
            _borderStrength = DRAVOLIOPanelShellValueNormalizer.NormalizeStrength(value)
            Return Me
        End Function

        Friend Function WithSurfaceStrength(value As DRAVOLIOPanelShellStrength) As DRAVOLIOPanelShellBuilder
            _surfaceStrength = DRAVOLIOPanelShellValueNormalizer.NormalizeStrength(value)
            Return Me
        End Function

        Friend Function WithSurfaceVisualStyleKey(styleKey As String) As DRAVOLIOPanelShellBuilder
            _surfaceVisualStyleKey = DRAVOLIOPanelShellValueNormalizer.NormalizeKey(styleKey, "auto")
            ' Clears any style object so Build never pairs the new key with a style whose Id
            ' differs.
            _surfaceVisualStyle = Nothing
            Return Me
        End Function

        Friend Function WithSurfaceVisualStyle(style As DRAVOLIOSurfaceVisualStyle) As DRAVOLIOPanelShellBuilder
            _surfaceVisualStyle = style
            ' The key mirrors the style's Id as given, without going through the key normalizer; a
            ' null style resets to "auto".
            _surfaceVisualStyleKey = If(style Is Nothing, "auto", style.Id)
            Return Me
        End Function

        Friend Function WithSurfaceMaterialKey(materialKey As String) As DRAVOLIOPanelShellBuilder
            _surfaceMaterialKey = DRAVOLIOPanelShellValueNormalizer.NormalizeKey(materialKey, "auto")
            Return Me
        End Function

        ''' <summary>
        ''' The three padding overloads take DIP values for all sides, for horizontal and vertical
        ''' pairs, or for each side, and each replaces earlier padding entirely rather than merging.
        ''' </summary>
        Friend Function WithPadding(allDip As Single) As DRAVOLIOPanelShellBuilder
            _padding = DRAVOLIOPanelShellPadding.All(allDip)
            Return Me
        End Function

        Friend Function WithPadding(horizontalDip As Single, verticalDip As Single) As DRAVOLIOPanelShellBuilder
            _padding = DRAVOLIOPanelShellPadding.Symmetric(horizontalDip, verticalDip)
            Return Me
        End Function

        Friend Function WithPadding(leftDip As Single, topDip As Single, rightDip As Single, bottomDip As Single) As DRAVOLIOPanelShellBuilder
            _padding = New DRAVOLIOPanelShellPadding(leftDip, topDip, rightDip, bottomDip)
            Return Me
        End Function

        ''' <summary>
        ''' Build does not reset the builder, so it can be called repeatedly; each call snapshots
        ''' the current fields, and the header is re-stamped with the density once more.
        ''' </summary>
        Friend Function Build() As DRAVOLIOPanelShellSpec
            Return New DRAVOLIOPanelShellSpec(
                _boundsPx,
                _density,
                _header.WithDensity(_density),
                _borderStrength,
                _surfaceStrength,
                _padding,
                _surfaceVisualStyleKey,
                _surfaceMaterialKey,
                _surfaceVisualStyle)
        End Function

    End Class

End Namespace
