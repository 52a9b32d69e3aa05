' Size steps for a progress bar, shown only in advanced editor listings. Default is 1, not 0.
Imports System.ComponentModel

Namespace Controls

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Enum DRAVOLIOProgressBarSize
        Compact
        [Default]
        Large
        Jumbo
    End Enum

End Namespace
