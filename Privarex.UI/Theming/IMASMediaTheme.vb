' Media theme: the shell, toolbar, stage and footer regions all share the DRAVOLIOMediaRegionTheme
' type, while controls and text each have their own type.
Imports System.ComponentModel

Namespace Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASMediaTheme

        ReadOnly Property Shell As DRAVOLIOMediaRegionTheme
        ReadOnly Property Toolbar As DRAVOLIOMediaRegionTheme
        ReadOnly Property Stage As DRAVOLIOMediaRegionTheme
        ReadOnly Property Footer As DRAVOLIOMediaRegionTheme
        ReadOnly Property Control As DRAVOLIOMediaControlTheme
        ReadOnly Property Text As DRAVOLIOMediaTextTheme

    End Interface
End Namespace
