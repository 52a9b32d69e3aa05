' Public icon size choice for list and tree views; Small is zero.
Imports System.ComponentModel

Namespace Values
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Public Enum DRAVOLIOListTreeIconSizeMode
        Small
        Medium
        Large
    End Enum
End Namespace
