Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports SkiaSharp

Namespace Layout

    ''' <summary>
    ''' Immutable left/top/right/bottom inset in logical pixels, used for content padding and for
    ''' visual and hit overflow around a layout slot.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOLayoutInset

        Friend Shared ReadOnly Empty As New DRAVOLIOLayoutInset(0.0F)

        ''' <summary>
        ''' The Small spacing step (8) on every side.
        ''' </summary>
        Friend Shared ReadOnly Small As New DRAVOLIOLayoutInset(8.0F)

        Friend Sub New(all As Single)
            Me.New(all, all, all, all)
        End Sub

        Friend Sub New(left As Single, top As Single, right As Single, bottom As Single)
            Me.Left = left
            Me.Top = top
            Me.Right = right
            Me.Bottom = bottom
        End Sub

        Friend ReadOnly Property Left As Single
        Friend ReadOnly Property Top As Single
        Friend ReadOnly Property Right As Single
        Friend ReadOnly Property Bottom As Single

        Friend ReadOnly Property Horizontal As Single
            Get
                Return Left + Right
            End Get
        End Property

        Friend ReadOnly Property Vertical As Single
            Get
                Return Top + Bottom
            End Get
        End Property

        ''' <summary>
        ''' Shrinks bounds by the inset. When the inset consumes the width or height the result is
        ''' SKRect.Empty.
        ''' </summary>
        Friend Shared Function ApplyInside(bounds As SKRect, inset As DRAVOLIOLayoutInset) As SKRect
            Dim inner As New SKRect(bounds.Left + inset.Left, bounds.Top + inset.Top, bounds.Right - inset.Right, bounds.Bottom - inset.Bottom)
            If Not (inner.Width > 0.0F) OrElse Not (inner.Height > 0.0F) Then Return SKRect.Empty
            Return inner
        End Function

        ''' <summary>
        ''' Grows bounds by the inset, as used for visual and hit overflow.
        ''' </summary>
        Friend Shared Function ApplyOutside(bounds As SKRect, inset As DRAVOLIOLayoutInset) As SKRect
            Return New SKRect(bounds.Left - inset.Left, bounds.Top - inset.Top, bounds.Right + inset.Right, bounds.Bottom + inset.Bottom)
        End Function

    End Structure

End Namespace
