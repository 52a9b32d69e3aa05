' Tracks a scroll position along one axis, clamped to the range from zero to content size minus
' viewport size.
Imports System

Namespace Scroll
Friend NotInheritable Class ScrollModel
    Private _contentSize As Integer
    Private _viewportSize As Integer
    Private _position As Integer
    Private _maxPosition As Integer

    Friend Property ContentSize As Integer
        Get
            Return _contentSize
        End Get
        Private Set(value As Integer)
            ' Negative sizes are stored as zero.
            _contentSize = Math.Max(0, value)
        End Set
    End Property

    Friend Property ViewportSize As Integer
        Get
            Return _viewportSize
        End Get
        Private Set(value As Integer)
            _viewportSize = Math.Max(0, value)
        End Set
    End Property

    Friend Property Position As Integer
        Get
            Return _position
        End Get
        Set(value As Integer)
            ' The value is clamped to 0..MaxPosition, so a position set before the first Update
            ' stays at 0.
            _position = Clamp(value, 0, _maxPosition)
        End Set
    End Property

    Friend ReadOnly Property MaxPosition As Integer
        Get
            Return _maxPosition
        End Get
    End Property

    ' Scroll range is derived from content and viewport sizes.
    Friend Sub Update(content As Integer, viewport As Integer)
        ContentSize = content
        ViewportSize = viewport
        ' The range is computed before Position is reassigned so that the clamp uses the new
        ' range; for example content 500 with viewport 200 gives 300, an old position of 350 drops
        ' to 300, and content smaller than the viewport gives 0.
        _maxPosition = Math.Max(0, ContentSize - ViewportSize)

        Position = _position
    End Sub

    Friend Sub ScrollBy(delta As Integer)
        ' This goes through the clamping setter, so scrolling past either end stops at that end.
        Position += delta
    End Sub

    Private Shared Function Clamp(value As Integer,
                                  minValue As Integer,
                                  maxValue As Integer) As Integer
        If value < minValue Then Return minValue
        If value > maxValue Then Return maxValue
        Return value
    End Function
End Class
End Namespace
