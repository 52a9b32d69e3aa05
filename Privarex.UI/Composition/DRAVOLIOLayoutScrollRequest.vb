' Holds one scroll request for layout: a key for the scroll region, the viewport rectangle, and
' the content and viewport heights in logical units. The constructor normalizes the key and both
' heights.
Namespace Composition
Friend NotInheritable Class DRAVOLIOLayoutScrollRequest

    Friend Sub New(key As String,
                   viewportLogical As SkiaSharp.SKRect,
                   contentHeightLogical As Single,
                   viewportHeightLogical As Single)

        ' A blank or whitespace key becomes "DRAVOLIOPage.Form.Scroll"; other keys are trimmed, so
        ' " a " and "a" give the same key.
        _Key = NormalizeKey(key)
        _ViewportLogical = viewportLogical
        ' NaN, infinities and negatives become 0, so -12.5 gives 0 while 300 stays 300; the
        ' viewport rectangle is stored without such checks.
        _ContentHeightLogical = SafeNonNegative(contentHeightLogical)
        _ViewportHeightLogical = SafeNonNegative(viewportHeightLogical)

    End Sub

    Friend ReadOnly Property Key As String
    Friend ReadOnly Property ViewportLogical As SkiaSharp.SKRect
    Friend ReadOnly Property ContentHeightLogical As Single
    Friend ReadOnly Property ViewportHeightLogical As Single

    Private Shared Function NormalizeKey(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return "DRAVOLIOPage.Form.Scroll"
        End If

        Return value.Trim()
    End Function

    Private Shared Function SafeNonNegative(value As Single) As Single
        If Single.IsNaN(value) OrElse
           Single.IsInfinity(value) OrElse
           value < 0 Then
            Return 0
        End If

        Return value
    End Function

End Class
End Namespace
