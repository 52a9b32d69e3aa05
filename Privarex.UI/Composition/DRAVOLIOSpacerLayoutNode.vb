' Reserves empty space in a layout without hosting any control. Measure returns the preferred size
' fixed at construction, and Arrange returns a result with no placements. Both ignore their
' context.
Imports System.ComponentModel
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Composition
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOSpacerLayoutNode
        Implements IMASLayoutNode

        Private ReadOnly _preferredWidth As Single
        Private ReadOnly _preferredHeight As Single

        Friend Sub New(Optional preferredWidth As Single = 0, Optional preferredHeight As Single = 0)
            ' Both sizes are cleaned once here, so Measure never reports a NaN, infinite or
            ' negative size.
            _preferredWidth = SafeNonNegative(preferredWidth)
            _preferredHeight = SafeNonNegative(preferredHeight)
        End Sub

        Public Function Measure(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutNode.Measure
            Return New SKSize(_preferredWidth, _preferredHeight)
        End Function

        Public Function Arrange(context As DRAVOLIOLayoutArrangeContext) As DRAVOLIOLayoutArrangeResult Implements IMASLayoutNode.Arrange
            Return New DRAVOLIOLayoutArrangeResult()
        End Function

        ''' <summary>
        ''' NaN, infinity and negative values all become 0. For example, -5 gives 0, and 12.5 is
        ''' kept as it is.
        ''' </summary>
        Private Shared Function SafeNonNegative(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0 Then Return 0
            Return value
        End Function
    End Class
End Namespace
