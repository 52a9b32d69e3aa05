' Color picker theme broken into seven read-only typed parts, one per visual area, from the base
' surface and preview to the gradient surface, marker and swatches. A consumer reads the parts but
' cannot replace them through this contract.
Imports System.ComponentModel

Namespace Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASColorPickerTheme

        ReadOnly Property Surface As DRAVOLIOColorPickerSurfaceTheme
        ReadOnly Property Preview As DRAVOLIOColorPickerPreviewTheme
        ReadOnly Property Slot As DRAVOLIOColorPickerSlotTheme
        ReadOnly Property Text As DRAVOLIOColorPickerTextTheme
        ReadOnly Property GradientSurface As DRAVOLIOColorPickerGradientSurfaceTheme
        ReadOnly Property Marker As DRAVOLIOColorPickerMarkerTheme
        ReadOnly Property Swatch As DRAVOLIOColorPickerSwatchTheme

    End Interface
End Namespace
