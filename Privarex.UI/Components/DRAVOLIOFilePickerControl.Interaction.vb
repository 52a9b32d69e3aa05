Imports SkiaSharp

Imports Privarex.UI.Controls
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming

Namespace Components
    Partial Public NotInheritable Class DRAVOLIOFilePickerControl

    End Class
End Namespace
