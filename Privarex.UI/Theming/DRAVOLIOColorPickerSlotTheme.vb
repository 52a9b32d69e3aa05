' Keeps the five colors used to paint color slots: a fill and a stroke for the normal state, and a
' fill, a stroke and an inner stroke for the selected state. Only the selected state has the extra
' inner stroke. Values are stored exactly as passed and cannot be changed after construction.
Imports System.ComponentModel
Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Selected and unselected color slot appearance.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOColorPickerSlotTheme

        Friend Sub New(normalFill As SKColor,
                       selectedFill As SKColor,
                       normalStroke As SKColor,
                       selectedStroke As SKColor,
                       selectedInnerStroke As SKColor)

            Me.NormalFill = normalFill
            Me.SelectedFill = selectedFill
            Me.NormalStroke = normalStroke
            Me.SelectedStroke = selectedStroke
            Me.SelectedInnerStroke = selectedInnerStroke

        End Sub

        Friend ReadOnly Property NormalFill As SKColor
        Friend ReadOnly Property SelectedFill As SKColor
        Friend ReadOnly Property NormalStroke As SKColor
        Friend ReadOnly Property SelectedStroke As SKColor
        Friend ReadOnly Property SelectedInnerStroke As SKColor

    End Class
End Namespace
