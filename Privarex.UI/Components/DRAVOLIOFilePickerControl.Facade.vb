Imports System.IO
Imports SkiaSharp

Imports Privarex.UI.Commands
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.FileSystem
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Namespace Components

    '''<summary>
    ''' Main File Picker façade.
    ''' Responsibilities live in the partial files Properties, Methods, LayoutPartial, etc.
    ''' </summary>
    Partial Public NotInheritable Class DRAVOLIOFilePickerControl


    End Class
End Namespace
