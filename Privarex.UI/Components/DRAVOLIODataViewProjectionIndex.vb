' Maps each grid row object to its position in the full source list and to its position in the
' current visible order, so either position can be found by dictionary lookup. Rebuild must run
' again after the source list or the visible order changes; until then, lookups report the
' previous layout. A row that cannot be found gives -1.
Imports System.Runtime.CompilerServices

Namespace Components

    Friend NotInheritable Class DRAVOLIODataViewProjectionIndex

        ' Holds bidirectional lookup between model rows and visible positions.
        Private ReadOnly _sourceIndexByRow As _
            New Dictionary(Of DRAVOLIODataGridRow, Integer) _
                (ReferenceEqualityComparer.Instance)

        ''' <summary>
        ''' Keyed by reference identity through the nested comparer, so two distinct row objects
        ''' that compare equal still get separate entries.
        ''' </summary>
        Private ReadOnly _visibleIndexByRow As _
            New Dictionary(Of DRAVOLIODataGridRow, Integer) _
                (ReferenceEqualityComparer.Instance)

        Friend Sub Clear()

            _sourceIndexByRow.Clear()
            _visibleIndexByRow.Clear()

        End Sub

        Friend Sub Rebuild(
            ByVal rows As IReadOnlyList(Of DRAVOLIODataGridRow),
            ByVal visibleRowIndexes As IReadOnlyList(Of Integer))

            Clear()
            If rows Is Nothing Then Return

            ' If the same row object appears twice in rows, the later position overwrites the
            ' earlier one.
            For index As Integer = 0 To rows.Count - 1
                Dim row As DRAVOLIODataGridRow = rows(index)
                If row Is Nothing Then Continue For
                _sourceIndexByRow(row) = index
            Next

            If visibleRowIndexes Is Nothing Then Return

            ' Positions come from visibleRowIndexes, not rows: with rows [A, B, C] and visible
            ' indexes [2, 0], C maps to 0 and A to 1, while B has a source index but no visible
            ' index.
            For index As Integer = 0 To visibleRowIndexes.Count - 1
                Dim source_index As Integer = visibleRowIndexes(index)
                ' Out-of-range entries and null rows are skipped, so VisibleIndexCount can be less
                ' than visibleRowIndexes.Count.
                If source_index < 0 OrElse source_index >= rows.Count Then Continue For

                Dim row As DRAVOLIODataGridRow = rows(source_index)
                If row Is Nothing Then Continue For

                _visibleIndexByRow(row) = index
            Next

        End Sub

        Friend Function GetVisibleIndex(
            ByVal row As DRAVOLIODataGridRow) As Integer

            If row Is Nothing Then Return -1

            Dim visible_index As Integer = -1
            If _visibleIndexByRow.TryGetValue(row, visible_index) Then
                Return visible_index
            End If

            Return -1

        End Function

        Friend Function GetSourceIndex(
            ByVal row As DRAVOLIODataGridRow) As Integer

            If row Is Nothing Then Return -1

            Dim source_index As Integer = -1
            If _sourceIndexByRow.TryGetValue(row, source_index) Then
                Return source_index
            End If

            Return -1

        End Function

        Friend ReadOnly Property SourceIndexCount As Integer
            Get
                Return _sourceIndexByRow.Count
            End Get
        End Property

        Friend ReadOnly Property VisibleIndexCount As Integer
            Get
                Return _visibleIndexByRow.Count
            End Get
        End Property

        Private NotInheritable Class ReferenceEqualityComparer
            Implements IEqualityComparer(Of DRAVOLIODataGridRow)

            Friend Shared ReadOnly Instance As New ReferenceEqualityComparer()

            Private Sub New()
            End Sub

            Public Overloads Function Equals(
                ByVal left As DRAVOLIODataGridRow,
                ByVal right As DRAVOLIODataGridRow) As Boolean _
            Implements IEqualityComparer(Of DRAVOLIODataGridRow).Equals

                Return Object.ReferenceEquals(left, right)

            End Function

            Public Overloads Function GetHashCode(
                ByVal value As DRAVOLIODataGridRow) As Integer _
            Implements IEqualityComparer(Of DRAVOLIODataGridRow).GetHashCode

                If value Is Nothing Then Return 0
                ' RuntimeHelpers.GetHashCode ignores any overridden GetHashCode, which matches the
                ' ReferenceEquals test above.
                Return RuntimeHelpers.GetHashCode(value)

            End Function

        End Class

    End Class

End Namespace
