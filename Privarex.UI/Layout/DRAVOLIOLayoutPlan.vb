Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel
Imports SkiaSharp

Namespace Layout

    ''' <summary>
    ''' Result of arranging a layout tree: the logical size it was arranged for and one slot per
    ''' placed control, in placement order. The host applies it.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLayoutPlan

        ''' <summary>
        ''' The slots are copied, so later changes to the given dictionary do not reach the plan.
        ''' </summary>
        Friend Sub New(size As SKSize, slots As IDictionary(Of Controls.DRAVOLIOControlBase, DRAVOLIOLayoutSlot))
            Me.Size = size
            Dim copy As New Dictionary(Of Controls.DRAVOLIOControlBase, DRAVOLIOLayoutSlot)()
            If slots IsNot Nothing Then
                For Each entry As KeyValuePair(Of Controls.DRAVOLIOControlBase, DRAVOLIOLayoutSlot) In slots
                    If entry.Key IsNot Nothing Then copy(entry.Key) = entry.Value
                Next
            End If
            Me.Slots = New ReadOnlyDictionary(Of Controls.DRAVOLIOControlBase, DRAVOLIOLayoutSlot)(copy)
        End Sub

        Friend ReadOnly Property Size As SKSize
        Friend ReadOnly Property Slots As IReadOnlyDictionary(Of Controls.DRAVOLIOControlBase, DRAVOLIOLayoutSlot)

    End Class

End Namespace
