' Holds immutable pixel-space geometry for a panel shell: base, header, content and close-button
' rectangles, a corner radius, and a header flag. A shared Empty instance has all four rectangles
' empty. The derived checks treat a rectangle whose width or height is 0.5 px or less as absent,
' and the header and close-button hit tests build on those checks.
Imports System
Imports SkiaSharp

Namespace Application
    ''' <summary>Internal immutable result produced by <see cref="DRAVOLIOApplicationPanelShellChrome"/> for logical viewport or panel rectangles converted into pixel-space geometry.</summary>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOApplicationPanelShellChromeResult
        '==================================================
        Public Shared ReadOnly Empty As New DRAVOLIOApplicationPanelShellChromeResult(
            SKRect.Empty,
            SKRect.Empty,
            SKRect.Empty,
            SKRect.Empty,
            0.0F,
            False)

        '==================================================
        Friend ReadOnly Property BaseRectPx As SKRect

        Friend ReadOnly Property HeaderRectPx As SKRect

        Friend ReadOnly Property ContentRectPx As SKRect

        Friend ReadOnly Property CloseButtonRectPx As SKRect

        Friend ReadOnly Property RadiusPx As Single

        Friend ReadOnly Property HasHeader As Boolean

        '==================================================
        Friend Sub New(baseRectPx As SKRect,
                       headerRectPx As SKRect,
                       contentRectPx As SKRect,
                       closeButtonRectPx As SKRect,
                       radiusPx As Single,
                       hasHeader As Boolean)

            Me.BaseRectPx = baseRectPx
            Me.HeaderRectPx = headerRectPx
            Me.ContentRectPx = contentRectPx
            Me.CloseButtonRectPx = closeButtonRectPx
            ' A negative radius is clamped, so -3 is stored as 0 while 4.5 is kept as given.
            Me.RadiusPx = Math.Max(0.0F, radiusPx)
            Me.HasHeader = hasHeader

        End Sub

        '==================================================
        Friend ReadOnly Property HasContent As Boolean
            Get
                ' The 0.5 px threshold absorbs rounding: content of 120 x 0.4 px counts as no
                ' content.
                Return ContentRectPx.Width > 0.5F AndAlso
                       ContentRectPx.Height > 0.5F
            End Get
        End Property

        Friend ReadOnly Property HasCloseButton As Boolean
            Get
                Return CloseButtonRectPx.Width > 0.5F AndAlso
                       CloseButtonRectPx.Height > 0.5F
            End Get
        End Property

        Friend Function IsInsideCloseButton(pointPx As SKPoint) As Boolean

            ' A collapsed close button never reports a hit, even if its rectangle still has a
            ' position.
            If Not HasCloseButton Then Return False

            Return CloseButtonRectPx.Contains(pointPx.X, pointPx.Y)

        End Function

        Friend Function IsInsideHeader(pointPx As SKPoint,
                                       Optional includeCloseButton As Boolean = True) As Boolean

            ' Two gates come first: the header flag, then the header's own size, where 0.5 px or
            ' less in either dimension rejects every point.
            If Not HasHeader Then Return False

            If HeaderRectPx.Width <= 0.5F OrElse
               HeaderRectPx.Height <= 0.5F Then
                Return False
            End If

            ' With includeCloseButton False, a point over a visible close button returns False,
            ' while other points in the header still return True.
            If Not includeCloseButton AndAlso
               IsInsideCloseButton(pointPx) Then
                Return False
            End If

            Return HeaderRectPx.Contains(pointPx.X, pointPx.Y)

        End Function

    End Class
End Namespace
