' Wraps a single color, the disabled wash, in an immutable object. It serves as the Surface part
' of ColorPickerThemeRecipe and ColorPickerTheme.
Imports System.ComponentModel
Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' General color-picker surface states.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOColorPickerSurfaceTheme

        Friend Sub New(disabledWash As SKColor)

            Me.DisabledWash = disabledWash

        End Sub

        Friend ReadOnly Property DisabledWash As SKColor

    End Class
End Namespace
