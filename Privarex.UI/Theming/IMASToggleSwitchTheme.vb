' Toggle switch theme: track, thumb and text parts, each a read-only typed theme object.
Imports System.ComponentModel

Namespace Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASToggleSwitchTheme

        ReadOnly Property Track As DRAVOLIOToggleSwitchTrackTheme
        ReadOnly Property Thumb As DRAVOLIOToggleSwitchThumbTheme
        ReadOnly Property Text As DRAVOLIOToggleSwitchTextTheme

    End Interface
End Namespace
