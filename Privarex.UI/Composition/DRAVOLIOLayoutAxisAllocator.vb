Imports System.ComponentModel

Namespace Composition

    ''' <summary>
    ''' Shares a stack's main-axis length among its entries.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOLayoutAxisAllocator

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Non-fill entries get their preferred length and fill entries share what is left by
        ''' weight (never below their minimum). When the preferred lengths do not fit, fill entries
        ''' get their minimum and the others shrink toward their minimum in proportion to how much
        ''' they can give. Margins and the spacing between entries are taken off first. An
        ''' infinite or NaN length gives everyone the preferred length.
        ''' </summary>
        Friend Shared Function Allocate(Of T)(allocations As IList(Of DRAVOLIOLayoutAxisAllocation(Of T)), available As Single, spacing As Single) As List(Of DRAVOLIOLayoutAxisAllocation(Of T))
            Dim result As New List(Of DRAVOLIOLayoutAxisAllocation(Of T))()
            If allocations Is Nothing Then Return result
            For Each allocation In allocations
                If allocation IsNot Nothing Then result.Add(allocation)
            Next
            If result.Count = 0 Then Return result

            For Each allocation In result
                allocation.AssignedPrimary = allocation.PreferredLength
            Next
            If Single.IsNaN(available) OrElse Single.IsInfinity(available) Then Return result

            Dim overhead As Single = DRAVOLIOSizePolicy.SanitizeNonNegative(spacing) * (result.Count - 1)
            For Each allocation In result
                overhead += allocation.MarginBefore + allocation.MarginAfter
            Next
            Dim room As Single = Math.Max(0.0F, available - overhead)

            Dim fixedPreferred As Single = 0.0F
            Dim fillMinimum As Single = 0.0F
            Dim totalWeight As Single = 0.0F
            For Each allocation In result
                If allocation.IsFill Then
                    fillMinimum += allocation.MinimumLength
                    totalWeight += allocation.Weight
                Else
                    fixedPreferred += allocation.PreferredLength
                End If
            Next

            If fixedPreferred + fillMinimum <= room Then
                Dim left As Single = room - fixedPreferred
                For Each allocation In result
                    If allocation.IsFill Then
                        allocation.AssignedPrimary = Math.Max(allocation.MinimumLength, left * allocation.Weight / totalWeight)
                    End If
                Next
                Return result
            End If

            ' Overflow: fill entries keep only their minimum; the others give up length.
            Dim fixedRoom As Single = Math.Max(0.0F, room - fillMinimum)
            Dim shrinkable As Single = 0.0F
            Dim fixedMinimum As Single = 0.0F
            For Each allocation In result
                If Not allocation.IsFill Then
                    shrinkable += allocation.PreferredLength - allocation.MinimumLength
                    fixedMinimum += allocation.MinimumLength
                End If
            Next
            Dim deficit As Single = fixedPreferred - fixedRoom
            For Each allocation In result
                If allocation.IsFill Then
                    allocation.AssignedPrimary = allocation.MinimumLength
                ElseIf shrinkable > 0.0F AndAlso deficit <= shrinkable Then
                    allocation.AssignedPrimary = allocation.PreferredLength - deficit * (allocation.PreferredLength - allocation.MinimumLength) / shrinkable
                Else
                    ' Even the minimums do not fit: share the room by minimum length.
                    allocation.AssignedPrimary = If(fixedMinimum > 0.0F, fixedRoom * allocation.MinimumLength / fixedMinimum, 0.0F)
                End If
            Next
            Return result
        End Function

    End Class

End Namespace
