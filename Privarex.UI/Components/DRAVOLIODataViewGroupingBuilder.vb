' Reorders a projection's list of source row indexes so rows that share a group-column text sit
' together, then describes each run as a bucket. ApplyGrouping resolves the group column by key
' and sorts the index list in place by group text, using original position as the tie-breaker. One
' pass over the sorted list then cuts it into buckets whose first and last indexes are positions
' in that list. Rows are read only through ResolveGroupText, which maps missing or blank text to
' "(Blank)".
Namespace Components
''' <summary>
''' Builds grouped visible order from an active projection without mutating source rows.
''' </summary>
Friend NotInheritable Class DRAVOLIODataViewGroupingBuilder

    Private Sub New()
    End Sub

    Friend Shared Function ApplyGrouping(rows As IReadOnlyList(Of DRAVOLIODataGridRow),
                                         columns As IReadOnlyList(Of DRAVOLIODataGridColumn),
                                         sourceIndexes As List(Of Integer),
                                         groupColumnKey As String) As DRAVOLIODataViewGroupingSnapshot
        ' Captures the current culture at call time; the other overload groups with a given
        ' snapshot.
        Return ApplyGrouping(rows, columns, sourceIndexes, groupColumnKey, DRAVOLIODataViewCultureSnapshot.CaptureCurrent())
    End Function

    Friend Shared Function ApplyGrouping(rows As IReadOnlyList(Of DRAVOLIODataGridRow),
                                         columns As IReadOnlyList(Of DRAVOLIODataGridColumn),
                                         sourceIndexes As List(Of Integer),
                                         groupColumnKey As String,
                                         culture As DRAVOLIODataViewCultureSnapshot) As DRAVOLIODataViewGroupingSnapshot
        ' A missing input, an empty index list or an unknown group column returns the shared empty
        ' snapshot and leaves sourceIndexes untouched.
        If rows Is Nothing OrElse columns Is Nothing OrElse sourceIndexes Is Nothing OrElse sourceIndexes.Count = 0 Then
            Return DRAVOLIODataViewGroupingSnapshot.Empty
        End If

        Dim groupColumn As DRAVOLIODataGridColumn = ResolveColumn(columns, groupColumnKey)
        If groupColumn Is Nothing Then
            Return DRAVOLIODataViewGroupingSnapshot.Empty
        End If

        Dim resolvedCulture As DRAVOLIODataViewCultureSnapshot = If(culture, DRAVOLIODataViewCultureSnapshot.Invariant)
        ' Records each index's original position before sorting; for a duplicated index only its
        ' first position is kept.
        Dim initialOrder As New Dictionary(Of Integer, Integer)()
        For orderIndex As Integer = 0 To sourceIndexes.Count - 1
            Dim sourceIndex As Integer = sourceIndexes(orderIndex)
            If Not initialOrder.ContainsKey(sourceIndex) Then
                initialOrder.Add(sourceIndex, orderIndex)
            End If
        Next

        ' Sorting mutates the caller's list, so afterwards it holds the grouped order that the
        ' bucket indexes refer to. List.Sort is not stable, so equal texts fall back to original
        ' position to keep the prior order inside each group. For indexes [4,1,7,2] with texts B,
        ' A, B, A and a culture that orders A before B, the result is [1,2,4,7].
        sourceIndexes.Sort(Function(left, right)
                               Dim leftText As String = ResolveGroupText(rows, groupColumn, left, resolvedCulture)
                               Dim rightText As String = ResolveGroupText(rows, groupColumn, right, resolvedCulture)
                               Dim textResult As Integer = resolvedCulture.CompareText(leftText, rightText)
                               If textResult <> 0 Then Return textResult

                               Dim leftOrder As Integer = 0
                               Dim rightOrder As Integer = 0
                               If initialOrder.TryGetValue(left, leftOrder) AndAlso initialOrder.TryGetValue(right, rightOrder) Then
                                   Return leftOrder.CompareTo(rightOrder)
                               End If

                               Return left.CompareTo(right)
                           End Function)

        Dim buckets As New List(Of DRAVOLIODataViewGroupBucket)()
        Dim currentValueText As String = String.Empty
        Dim currentStartIndex As Integer = -1
        Dim currentRowCount As Integer = 0

        ' A single pass over the sorted list continues a run while the culture compares the text
        ' equal to the run's first text. A change closes the run as a bucket ending at the
        ' previous position. The example above gives A at positions 0 to 1 and B at positions 2 to
        ' 3, with two rows each.
        For orderIndex As Integer = 0 To sourceIndexes.Count - 1
            Dim sourceIndex As Integer = sourceIndexes(orderIndex)
            Dim valueText As String = ResolveGroupText(rows, groupColumn, sourceIndex, resolvedCulture)
            If currentStartIndex < 0 Then
                currentValueText = valueText
                currentStartIndex = orderIndex
                currentRowCount = 1
                Continue For
            End If

            If resolvedCulture.CompareText(currentValueText, valueText) = 0 Then
                currentRowCount += 1
                Continue For
            End If

            buckets.Add(New DRAVOLIODataViewGroupBucket(groupColumn.Key,
                                                   currentValueText,
                                                   currentStartIndex,
                                                   orderIndex - 1,
                                                   currentRowCount))
            currentValueText = valueText
            currentStartIndex = orderIndex
            currentRowCount = 1
        Next

        ' Closes the last open run; a non-empty list always produces at least one bucket.
        If currentStartIndex >= 0 Then
            buckets.Add(New DRAVOLIODataViewGroupBucket(groupColumn.Key,
                                                   currentValueText,
                                                   currentStartIndex,
                                                   sourceIndexes.Count - 1,
                                                   currentRowCount))
        End If

        Return New DRAVOLIODataViewGroupingSnapshot(groupColumn.Key, buckets, sourceIndexes.Count)
    End Function

    ''' <summary>
    ''' The key is normalized first and matched case-insensitively; a blank key or no match returns
    ''' Nothing, which turns grouping off.
    ''' </summary>
    Private Shared Function ResolveColumn(columns As IReadOnlyList(Of DRAVOLIODataGridColumn),
                                          columnKey As String) As DRAVOLIODataGridColumn
        Dim normalizedKey As String = DRAVOLIODataGridColumn.NormalizeKey(columnKey)
        If normalizedKey.Length = 0 Then Return Nothing

        For Each column As DRAVOLIODataGridColumn In columns
            If column Is Nothing Then Continue For
            If String.Equals(column.Key, normalizedKey, StringComparison.OrdinalIgnoreCase) Then
                Return column
            End If
        Next

        Return Nothing
    End Function

    Private Shared Function ResolveGroupText(rows As IReadOnlyList(Of DRAVOLIODataGridRow),
                                             column As DRAVOLIODataGridColumn,
                                             sourceIndex As Integer,
                                             culture As DRAVOLIODataViewCultureSnapshot) As String
        ' Null rows, out-of-range indexes and blank or whitespace text all map to "(Blank)",
        ' matching the bucket's own normalization, so such rows sort and group together.
        If rows Is Nothing OrElse column Is Nothing Then Return "(Blank)"
        If sourceIndex < 0 OrElse sourceIndex >= rows.Count Then Return "(Blank)"

        Dim row As DRAVOLIODataGridRow = rows(sourceIndex)
        If row Is Nothing Then Return "(Blank)"

        Dim resolvedCulture As DRAVOLIODataViewCultureSnapshot = If(culture, DRAVOLIODataViewCultureSnapshot.Invariant)
        Dim text As String = (If(row.GetText(column, resolvedCulture), String.Empty)).Trim()
        If text.Length = 0 Then Return "(Blank)"
        Return text
    End Function

End Class
End Namespace
