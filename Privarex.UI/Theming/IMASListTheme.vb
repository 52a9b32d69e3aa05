' List theme: the list's own surface, plus separate row surface and row text parts.
Imports System.ComponentModel

Namespace Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASListTheme

        ReadOnly Property Surface As DRAVOLIOListSurfaceTheme
        ReadOnly Property RowSurface As DRAVOLIOListRowSurfaceTheme
        ReadOnly Property RowText As DRAVOLIOListRowTextTheme

    End Interface
End Namespace
