' Group box theme split into surface, title plate, text and separator parts, each a typed
' read-only theme object.
Imports System.ComponentModel

Namespace Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASGroupBoxTheme

        ReadOnly Property Surface As DRAVOLIOGroupBoxSurfaceTheme
        ReadOnly Property TitlePlate As DRAVOLIOGroupBoxTitlePlateTheme
        ReadOnly Property Text As DRAVOLIOGroupBoxTextTheme
        ReadOnly Property Separator As DRAVOLIOGroupBoxSeparatorTheme

    End Interface
End Namespace
