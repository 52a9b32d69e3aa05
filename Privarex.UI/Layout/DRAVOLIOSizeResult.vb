Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports SkiaSharp

Namespace Layout

    ''' <summary>
    ''' Immutable outcome of measuring a control: desired, minimum and maximum logical sizes, the
    ''' growth flags and the insets that shape its layout slot. Built by DRAVOLIOSizeResolver.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOSizeResult

        Friend Sub New(desiredSize As SKSize,
                       minSize As SKSize,
                       maxSize As SKSize,
                       canGrowWidth As Boolean,
                       canGrowHeight As Boolean,
                       contentPadding As DRAVOLIOLayoutInset,
                       visualOverflowInset As DRAVOLIOLayoutInset,
                       hitOverflowInset As DRAVOLIOLayoutInset,
                       isFallback As Boolean,
                       intent As DRAVOLIOSize)
            Me.DesiredSize = desiredSize
            Me.MinSize = minSize
            Me.CanGrowWidth = canGrowWidth
            Me.CanGrowHeight = canGrowHeight
            Me.ContentPadding = contentPadding
            Me.VisualOverflowInset = visualOverflowInset
            Me.HitOverflowInset = hitOverflowInset
            Me.IsFallback = isFallback
            Me.Intent = DRAVOLIOSize.Normalize(intent)
        End Sub

        Friend ReadOnly Property DesiredSize As SKSize
        Friend ReadOnly Property MinSize As SKSize
        Friend ReadOnly Property CanGrowWidth As Boolean
        Friend ReadOnly Property CanGrowHeight As Boolean
        Friend ReadOnly Property ContentPadding As DRAVOLIOLayoutInset
        Friend ReadOnly Property VisualOverflowInset As DRAVOLIOLayoutInset
        Friend ReadOnly Property HitOverflowInset As DRAVOLIOLayoutInset

        ''' <summary>
        ''' True when the size comes from the generic fallback registry, not from the control.
        ''' </summary>
        Friend ReadOnly Property IsFallback As Boolean
        Friend ReadOnly Property Intent As DRAVOLIOSize

        ''' <summary>
        ''' True when both desired sides are finite and greater than zero.
        ''' </summary>
        Friend ReadOnly Property HasUsableDesiredSize As Boolean
            Get
                Return IsUsableLength(DesiredSize.Width) AndAlso IsUsableLength(DesiredSize.Height)
            End Get
        End Property

        ''' <summary>
        ''' NaN and negative sides become 0. Positive infinity is kept only when allowInfinity is
        ''' True (an unbounded maximum); otherwise it becomes 0 as well.
        ''' </summary>
        Friend Shared Function SanitizeSize(size As SKSize, allowInfinity As Boolean) As SKSize
            Return New SKSize(SanitizeLength(size.Width, allowInfinity), SanitizeLength(size.Height, allowInfinity))
        End Function

        Friend Shared Function SanitizeLength(value As Single, allowInfinity As Boolean) As Single
            If Single.IsNaN(value) OrElse value < 0.0F Then Return 0.0F
            If Single.IsInfinity(value) Then Return If(allowInfinity, Single.PositiveInfinity, 0.0F)
            Return value
        End Function

        Private Shared Function IsUsableLength(value As Single) As Boolean
            Return Not Single.IsNaN(value) AndAlso Not Single.IsInfinity(value) AndAlso value > 0.0F
        End Function

    End Class

End Namespace
