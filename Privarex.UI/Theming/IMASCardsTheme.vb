Imports System.ComponentModel

Namespace Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASCardsTheme

        ''' <summary>
        ''' All card visuals come from one DRAVOLIOCardsVisualSet.
        ''' </summary>
        ReadOnly Property Visuals As DRAVOLIOCardsVisualSet

    End Interface
End Namespace
