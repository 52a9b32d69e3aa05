Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Components
    ''' <summary>
    ''' Rectangle helpers that tolerate bad input (NaN, infinity, inverted edges).
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOGeometry

        Private Sub New()
        End Sub

        ''' <summary>
        ''' A rect with a non-finite edge becomes Empty; inverted edges are swapped.
        ''' </summary>
        Friend Shared Function Clean(rect As SKRect) As SKRect
            If Not IsFinite(rect.Left) OrElse Not IsFinite(rect.Top) OrElse
               Not IsFinite(rect.Right) OrElse Not IsFinite(rect.Bottom) Then
                Return SKRect.Empty
            End If

            Return rect.Standardized
        End Function

        ''' <summary>
        ''' True when point lies in rect grown by tolerance on every side. A negative tolerance
        ''' counts as zero; an empty rect or a non-finite point never matches.
        ''' </summary>
        Friend Shared Function SafeContainsWithTolerance(rect As SKRect, point As SKPoint, tolerance As Single) As Boolean
            Dim safeRect As SKRect = Clean(rect)
            If safeRect.IsEmpty OrElse Not IsFinite(point.X) OrElse Not IsFinite(point.Y) Then Return False

            Dim grow As Single = If(IsFinite(tolerance), Math.Max(0F, tolerance), 0F)
            Return point.X >= safeRect.Left - grow AndAlso point.X <= safeRect.Right + grow AndAlso
                   point.Y >= safeRect.Top - grow AndAlso point.Y <= safeRect.Bottom + grow
        End Function

        Private Shared Function IsFinite(value As Single) As Boolean
            Return Not Single.IsNaN(value) AndAlso Not Single.IsInfinity(value)
        End Function

    End Class
End Namespace
