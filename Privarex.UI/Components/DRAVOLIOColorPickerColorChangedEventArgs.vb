' Immutable event data holding both picker colors, the slot being edited and a live-preview flag.
Imports SkiaSharp

Namespace Components
Public NotInheritable Class DRAVOLIOColorPickerColorChangedEventArgs
    Inherits EventArgs

    Public ReadOnly Property PrimaryColor As SKColor
    Public ReadOnly Property SecondaryColor As SKColor
    Public ReadOnly Property ActiveSlot As DRAVOLIOColorPickerSlot
    Public ReadOnly Property IsLivePreview As Boolean

    ''' <summary>
    ''' Friend, so only code in this assembly can create these; each property is set once here and
    ''' is read-only afterward.
    ''' </summary>
    Friend Sub New(primaryColor As SKColor,
                   secondaryColor As SKColor,
                   activeSlot As DRAVOLIOColorPickerSlot,
                   isLivePreview As Boolean)
        _PrimaryColor = primaryColor
        _SecondaryColor = secondaryColor
        _ActiveSlot = activeSlot
        _IsLivePreview = isLivePreview
    End Sub
End Class
End Namespace
