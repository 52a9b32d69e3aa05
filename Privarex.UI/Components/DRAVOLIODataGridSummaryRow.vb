' Holds one computed summary row: a frozen list of summary cells addressed by column position,
' plus the visible-row count it summarizes.
Imports System.Collections.ObjectModel

Namespace Components

    Friend NotInheritable Class DRAVOLIODataGridSummaryRow

        Friend Shared ReadOnly Empty As New DRAVOLIODataGridSummaryRow(Array.Empty(Of DRAVOLIODataGridSummaryCell)(), 0)

        Private ReadOnly _cells As IReadOnlyList(Of DRAVOLIODataGridSummaryCell)

        Friend Sub New(
            ByVal cells As IReadOnlyList(Of DRAVOLIODataGridSummaryCell),
            ByVal visibleRowCount As Integer)

            ' The caller's list is copied into a read-only wrapper, so later edits to that list do
            ' not reach this row; Nothing becomes an empty list.
            _cells = New ReadOnlyCollection(Of DRAVOLIODataGridSummaryCell)(New List(Of DRAVOLIODataGridSummaryCell)(If(cells, Array.Empty(Of DRAVOLIODataGridSummaryCell)())))
            ' Negative counts are stored as 0.
            _VisibleRowCount = Math.Max(0, visibleRowCount)

        End Sub

        Friend ReadOnly Property Cells As IReadOnlyList(Of DRAVOLIODataGridSummaryCell)
            Get
                Return _cells
            End Get
        End Property

        Friend ReadOnly Property VisibleRowCount As Integer

        Friend ReadOnly Property HasContent As Boolean
            Get
                For Each cell As DRAVOLIODataGridSummaryCell In _cells
                    ' Null cells and cells with empty text are skipped, so a row whose cells are
                    ' all blank reports no content.
                    If cell IsNot Nothing AndAlso cell.HasText Then Return True
                Next
                Return False
            End Get
        End Property

        Friend Function GetCell(
            ByVal columnIndex As Integer) _
            As DRAVOLIODataGridSummaryCell

            ' Out-of-range indexes give Nothing instead of throwing.
            If columnIndex < 0 OrElse columnIndex >= _cells.Count Then Return Nothing
            Return _cells(columnIndex)

        End Function

    End Class

End Namespace
