' Keeps scrollbar sizes in device-independent units and recomputes their pixel values whenever the
' DPI factor changes.
Imports System

Namespace Scroll
Friend NotInheritable Class ScrollMetrics
    ' Geometry sizes in pixels
    Friend Property TrackThickness As Integer
    Friend Property ThumbMinSize As Integer

    Private _dpi As Single = 1.0!

    Private ReadOnly _trackThicknessDip As Single
    Private ReadOnly _thumbMinSizeDip As Single

    Friend Sub New(dpi As Single,
                   Optional trackThicknessDip As Single = 10.0!,
                   Optional thumbMinSizeDip As Single = 36.0!)
        ' Non-positive or non-finite sizes fall back to the defaults of 10 and 36.
        _trackThicknessDip = SafeDip(trackThicknessDip, 10.0!)
        _thumbMinSizeDip = SafeDip(thumbMinSizeDip, 36.0!)

        ' Initialize pixel values through the same DPI update path.
        UpdateDpi(dpi)
    End Sub

    Friend Sub UpdateDpi(dpi As Single)
        Dim safeDpi As Single = dpi
        If safeDpi <= 0.0! OrElse
           Single.IsNaN(safeDpi) OrElse
           Single.IsInfinity(safeDpi) Then
            safeDpi = 1.0!
        End If

        ' Bad factors become 1, so the pixel sizes then equal the unit sizes.
        _dpi = safeDpi

        ' Px multiplies and then rounds with CInt, which rounds halves to even: at a factor of
        ' 1.25 the track is 12.5, giving 12 pixels, and the thumb minimum is 45.
        TrackThickness = Px(_trackThicknessDip, _dpi)
        ThumbMinSize = Px(_thumbMinSizeDip, _dpi)
    End Sub

    Private Shared Function SafeDip(value As Single, fallback As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0! Then
            Return fallback
        End If

        Return value
    End Function

    Private Shared Function Px(v As Single, dpi As Single) As Integer
        Return CInt(v * dpi)
    End Function
End Class
End Namespace
