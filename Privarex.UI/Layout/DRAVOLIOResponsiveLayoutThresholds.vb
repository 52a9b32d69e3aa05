Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Layout

    ''' <summary>
    ''' The smallest logical (DIP) width and height at which a surface still resolves to each
    ''' responsive mode. Below the Minimal pair the surface is Collapsed.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOResponsiveLayoutThresholds

        ''' <summary>
        ''' Thresholds used when a caller passes none: 360x260 is Full, 300x230 Dense, 240x170
        ''' Compact, 160x100 Minimal and 96x80 Collapsed.
        ''' </summary>
        Friend Shared ReadOnly [Default] As New DRAVOLIOResponsiveLayoutThresholds(340.0F, 240.0F, 280.0F, 200.0F, 220.0F, 150.0F, 120.0F, 90.0F)

        ''' <summary>
        ''' Each pair is sanitized to finite non-negative values, and every smaller mode is kept at
        ''' or below the larger one so the modes stay ordered.
        ''' </summary>
        Friend Sub New(fullWidth As Single, fullHeight As Single,
                       denseWidth As Single, denseHeight As Single,
                       compactWidth As Single, compactHeight As Single,
                       minimalWidth As Single, minimalHeight As Single)
            Me.Full = New SKSize(Sanitize(fullWidth), Sanitize(fullHeight))
            Me.Dense = New SKSize(Math.Min(Sanitize(denseWidth), Me.Full.Width), Math.Min(Sanitize(denseHeight), Me.Full.Height))
            Me.Compact = New SKSize(Math.Min(Sanitize(compactWidth), Me.Dense.Width), Math.Min(Sanitize(compactHeight), Me.Dense.Height))
            Me.Minimal = New SKSize(Math.Min(Sanitize(minimalWidth), Me.Compact.Width), Math.Min(Sanitize(minimalHeight), Me.Compact.Height))
        End Sub

        Friend ReadOnly Property Full As SKSize
        Friend ReadOnly Property Dense As SKSize
        Friend ReadOnly Property Compact As SKSize
        Friend ReadOnly Property Minimal As SKSize

        Private Shared Function Sanitize(value As Single) As Single
            Return DRAVOLIOLayoutSafeNumber.NonNegative(value)
        End Function

    End Class

End Namespace
