' Collects the seven color-picker sub-themes and validates them before ColorPickerTheme is built
' from them. The constructor checks each argument in parameter order and throws
' ArgumentNullException naming the first missing one. As a result, any recipe that exists has
' every property set, and the read-only properties cannot be reassigned afterward.
Namespace Theming
    ''' <summary>
    ''' Theme-adapter carrier assembled before exposing the immutable color-picker theme.
    ''' </summary>
    Friend NotInheritable Class ColorPickerThemeRecipe

        Friend Sub New(surface As DRAVOLIOColorPickerSurfaceTheme,
                       preview As DRAVOLIOColorPickerPreviewTheme,
                       slot As DRAVOLIOColorPickerSlotTheme,
                       text As DRAVOLIOColorPickerTextTheme,
                       gradientSurface As DRAVOLIOColorPickerGradientSurfaceTheme,
                       marker As DRAVOLIOColorPickerMarkerTheme,
                       swatch As DRAVOLIOColorPickerSwatchTheme)

            ' All checks run before any assignment, so a failing call leaves no partly filled
            ' recipe behind. For example, if both surface and preview are Nothing, the exception
            ' names surface.
            If surface Is Nothing Then
                Throw New ArgumentNullException(NameOf(surface))
            End If

            If preview Is Nothing Then
                Throw New ArgumentNullException(NameOf(preview))
            End If

            If slot Is Nothing Then
                Throw New ArgumentNullException(NameOf(slot))
            End If

            If text Is Nothing Then
                Throw New ArgumentNullException(NameOf(text))
            End If

            If gradientSurface Is Nothing Then
                Throw New ArgumentNullException(NameOf(gradientSurface))
            End If

            If marker Is Nothing Then
                Throw New ArgumentNullException(NameOf(marker))
            End If

            If swatch Is Nothing Then
                Throw New ArgumentNullException(NameOf(swatch))
            End If

            ' Assigns the hidden backing fields that Visual Basic creates for the read-only
            ' auto-properties below. This has the same effect as assigning the properties
            ' themselves inside the constructor.
            Me._Surface = surface
            Me._Preview = preview
            Me._Slot = slot
            Me._Text = text
            Me._GradientSurface = gradientSurface
            Me._Marker = marker
            Me._Swatch = swatch

        End Sub

        Friend ReadOnly Property Surface As DRAVOLIOColorPickerSurfaceTheme
        Friend ReadOnly Property Preview As DRAVOLIOColorPickerPreviewTheme
        Friend ReadOnly Property Slot As DRAVOLIOColorPickerSlotTheme
        Friend ReadOnly Property Text As DRAVOLIOColorPickerTextTheme
        Friend ReadOnly Property GradientSurface As DRAVOLIOColorPickerGradientSurfaceTheme
        Friend ReadOnly Property Marker As DRAVOLIOColorPickerMarkerTheme
        Friend ReadOnly Property Swatch As DRAVOLIOColorPickerSwatchTheme

    End Class
End Namespace
