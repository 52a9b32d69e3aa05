' Toast theme with two parts, text and tones, marked Advanced for editor browsing.
Imports System.ComponentModel

Namespace Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASToastTheme

        ReadOnly Property Text As DRAVOLIOToastTextTheme
        ReadOnly Property Tones As DRAVOLIOToastTonesTheme

    End Interface
End Namespace
