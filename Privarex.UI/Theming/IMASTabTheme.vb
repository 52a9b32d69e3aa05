' Tab theme split into strip, item, navigation and text parts, each its own read-only type.
Imports System.ComponentModel

Namespace Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASTabTheme

        ReadOnly Property Strip As DRAVOLIOTabStripTheme
        ReadOnly Property Item As DRAVOLIOTabItemTheme
        ReadOnly Property Nav As DRAVOLIOTabNavTheme
        ReadOnly Property Text As DRAVOLIOTabTextTheme

    End Interface
End Namespace
