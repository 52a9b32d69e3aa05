' Plans message box button rows by greedy wrapping. ArrangeRowsByWidths packs button indices from
' left to right and starts a new row when the next button plus a gap would exceed the available
' width. ComputeMaxRowWidth then measures the widest row that results.
Namespace Rendering
Friend NotInheritable Class MessageBoxButtonLayoutPlanner
    Private Sub New()
    End Sub

    Friend Shared Function ArrangeRowsByWidths(ByVal buttonWidths As IReadOnlyList(Of Single), ByVal availableWidth As Single, ByVal columnGap As Single) As List(Of List(Of Integer))
        Dim result As New List(Of List(Of Integer))()
        If buttonWidths Is Nothing OrElse buttonWidths.Count = 0 Then Return result

        Dim currentRow As New List(Of Integer)()
        Dim currentWidth As Single = 0.0F

        For index As Integer = 0 To buttonWidths.Count - 1
            Dim width As Single = buttonWidths(index)
            Dim neededWidth As Single = width
            If currentRow.Count > 0 Then neededWidth += columnGap

            ' A row is closed only when it is non-empty, so a button wider than availableWidth
            ' still gets a row of its own. Example: widths 80, 80, 80 with gap 8 and 170 available
            ' give 80+8+80 = 168, which fits; the third would make 256, so the rows are [0,1] and
            ' [2].
            If currentRow.Count > 0 AndAlso currentWidth + neededWidth > availableWidth Then
                result.Add(currentRow)
                currentRow = New List(Of Integer)()
                currentWidth = 0.0F
            End If

            If currentRow.Count > 0 Then currentWidth += columnGap
            currentRow.Add(index)
            currentWidth += width
        Next

        If currentRow.Count > 0 Then result.Add(currentRow)
        Return result
    End Function

    Friend Shared Function ComputeMaxRowWidth(ByVal buttonWidths As IReadOnlyList(Of Single), ByVal rows As IReadOnlyList(Of List(Of Integer)), ByVal columnGap As Single) As Single
        If buttonWidths Is Nothing OrElse rows Is Nothing OrElse rows.Count = 0 Then Return 0.0F

        Dim maxRowWidth As Single = 0.0F
        For Each row As List(Of Integer) In rows
            Dim rowWidth As Single = 0.0F
            If row IsNot Nothing Then
                For i As Integer = 0 To row.Count - 1
                    rowWidth += buttonWidths(row(i))
                Next
                ' Gaps number one fewer than the buttons in a row, and a Nothing row counts as
                ' width 0; every index in rows must be valid for buttonWidths.
                rowWidth += Math.Max(0, row.Count - 1) * columnGap
            End If
            If rowWidth > maxRowWidth Then maxRowWidth = rowWidth
        Next

        Return maxRowWidth
    End Function
End Class
End Namespace
