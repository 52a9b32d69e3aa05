Imports System.ComponentModel

Namespace Composition

    ''' <summary>
    ''' One entry's share of a stack's main axis: the lengths it asks for, its margins, whether it
    ''' fills with which weight, and the length DRAVOLIOLayoutAxisAllocator assigned it.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOLayoutAxisAllocation(Of T)

        ''' <summary>
        ''' Lengths and margins are made finite and non-negative, the minimum is kept at or below
        ''' the preferred length, and a weight that is not positive becomes 1.
        ''' </summary>
        Friend Sub New(item As T, preferredLength As Single, minimumLength As Single, marginBefore As Single, marginAfter As Single, isFill As Boolean, weight As Single)
            Me.Item = item
            Me.PreferredLength = DRAVOLIOSizePolicy.SanitizeNonNegative(preferredLength)
            Me.MinimumLength = Math.Min(DRAVOLIOSizePolicy.SanitizeNonNegative(minimumLength), Me.PreferredLength)
            Me.MarginBefore = DRAVOLIOSizePolicy.SanitizeNonNegative(marginBefore)
            Me.MarginAfter = DRAVOLIOSizePolicy.SanitizeNonNegative(marginAfter)
            Me.IsFill = isFill
            Me.Weight = If(Single.IsNaN(weight) OrElse Single.IsInfinity(weight) OrElse weight <= 0.0F, 1.0F, weight)
            Me.AssignedPrimary = Me.PreferredLength
        End Sub

        Friend ReadOnly Property Item As T
        Friend ReadOnly Property PreferredLength As Single
        Friend ReadOnly Property MinimumLength As Single
        Friend ReadOnly Property MarginBefore As Single
        Friend ReadOnly Property MarginAfter As Single
        Friend ReadOnly Property IsFill As Boolean
        Friend ReadOnly Property Weight As Single

        ''' <summary>
        ''' The main-axis length given to the entry, margins excluded.
        ''' </summary>
        Friend Property AssignedPrimary As Single

    End Class

End Namespace
