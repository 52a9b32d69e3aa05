' Stores where a control ends up after arranging: its logical bounds, an optional clip, a layout
' slot and its ownership. The shorter constructors chain into the full one, which rejects a
' Nothing control and asks the control for a slot when none is given. The full constructor also
' marks ownership as composition-owned when that is requested or when the control reports a
' composition-owned lifetime. WithClipLogical returns a copy that differs only in its clip.
Imports System.ComponentModel
Imports Privarex.UI.Controls
Imports Privarex.UI.Layout
Imports SkiaSharp

Namespace Composition

    ''' <summary>
    ''' Immutable absolute placement produced by a DRAVOLIO layout node.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOLayoutPlacement

        Private ReadOnly _Control As DRAVOLIOControlBase
        Private ReadOnly _BoundsLogical As SKRect
        ''' <summary>
        ''' Nothing means the placement has no clip.
        ''' </summary>
        Private ReadOnly _ClipLogical As SKRect?
        Private ReadOnly _Slot As DRAVOLIOLayoutSlot
        Private ReadOnly _ControlOwnership As DRAVOLIOLayoutControlOwnership

        Friend ReadOnly Property Control As DRAVOLIOControlBase
            Get
                Return _Control
            End Get
        End Property

        Friend ReadOnly Property BoundsLogical As SKRect
            Get
                Return _BoundsLogical
            End Get
        End Property

        Friend ReadOnly Property ClipLogical As SKRect?
            Get
                Return _ClipLogical
            End Get
        End Property

        Friend ReadOnly Property Slot As DRAVOLIOLayoutSlot
            Get
                Return _Slot
            End Get
        End Property

        Friend ReadOnly Property ControlOwnership As DRAVOLIOLayoutControlOwnership
            Get
                Return _ControlOwnership
            End Get
        End Property

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Sub New(control As DRAVOLIOControlBase, boundsLogical As SKRect)
            ' Chains with no clip, no slot and Borrowed, so the slot is created by the control and
            ' ownership still follows its lifetime flag.
            Me.New(control, boundsLogical, Nothing)
        End Sub

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Sub New(control As DRAVOLIOControlBase, boundsLogical As SKRect, clipLogical As SKRect?)
            Me.New(control, boundsLogical, clipLogical, Nothing, DRAVOLIOLayoutControlOwnership.Borrowed)
        End Sub

        Friend Sub New(control As DRAVOLIOControlBase, boundsLogical As SKRect, clipLogical As SKRect?, slot As DRAVOLIOLayoutSlot, Optional controlOwnership As DRAVOLIOLayoutControlOwnership = DRAVOLIOLayoutControlOwnership.Borrowed)
            If control Is Nothing Then Throw New ArgumentNullException(NameOf(control))

            _Control = control
            _BoundsLogical = boundsLogical
            _ClipLogical = clipLogical
            ' When no slot is supplied, the control builds one for these bounds.
            _Slot = If(slot, control.CreateLayoutSlotForBoundsInternal(boundsLogical))
            ' A Borrowed request cannot override a control that reports a composition-owned
            ' lifetime, matching the rule used for layout items.
            If controlOwnership = DRAVOLIOLayoutControlOwnership.OwnedByComposition OrElse control.CompositionLifetimeOwnedInternal Then
                _ControlOwnership = DRAVOLIOLayoutControlOwnership.OwnedByComposition
            Else
                _ControlOwnership = DRAVOLIOLayoutControlOwnership.Borrowed
            End If
        End Sub

        ''' <summary>
        ''' The existing slot is passed on, so no new slot is created, and ownership carries over.
        ''' Passing Nothing removes the clip.
        ''' </summary>
        Friend Function WithClipLogical(clipLogical As SKRect?) As DRAVOLIOLayoutPlacement
            Return New DRAVOLIOLayoutPlacement(Control, BoundsLogical, clipLogical, Slot, ControlOwnership)
        End Function
    End Class
End Namespace
