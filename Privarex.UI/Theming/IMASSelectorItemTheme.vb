' Selector item theme in four typed parts (title, core, chip and badge), all read-only and marked
' Advanced for editor browsing.
Imports System.ComponentModel

Namespace Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASSelectorItemTheme

        ReadOnly Property Title As DRAVOLIOSelectorItemTitleTheme
        ReadOnly Property Core As DRAVOLIOSelectorItemCoreTheme
        ReadOnly Property Chip As DRAVOLIOSelectorItemChipTheme
        ReadOnly Property Badge As DRAVOLIOSelectorItemBadgeTheme

    End Interface
End Namespace
