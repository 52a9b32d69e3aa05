' Check box theme split into a text part and a selection part, each its own typed object.
Imports System.ComponentModel

Namespace Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASCheckBoxTheme

        ReadOnly Property Text As DRAVOLIOCheckBoxTextTheme
        ReadOnly Property Selection As DRAVOLIOCheckBoxSelectionTheme

    End Interface
End Namespace
