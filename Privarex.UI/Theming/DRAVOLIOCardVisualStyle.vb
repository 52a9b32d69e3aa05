' Public card style choice marked Advanced for editor browsing; Default is zero.
Imports System.ComponentModel

Namespace Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Public Enum DRAVOLIOCardVisualStyle
        [Default] = 0
        Secondary = 1
    End Enum
End Namespace
