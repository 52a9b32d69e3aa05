' Declares a tree keyboard result pairing an action kind with a selected node.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp
Imports Privarex.UI.General
Imports Privarex.UI.Graphics


Namespace Components
    Friend Enum DRAVOLIOTreeKeyboardAction
        None
        SelectionChanged
        ExpansionChanged
        Activated
    End Enum

    ''' <summary>
    ''' Action is None in a default instance.
    ''' </summary>
    Friend Structure DRAVOLIOTreeKeyboardResult
        Friend Action As DRAVOLIOTreeKeyboardAction
        Friend SelectedNode As DRAVOLIOTreeNode
    End Structure
End Namespace
