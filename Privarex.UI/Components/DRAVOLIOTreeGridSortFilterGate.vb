' Checks the sort and filter projections of a tree grid fed from four source rows, returning True
' only when each projection yields the expected keys. Passes requires the policy flag, binds the
' rows, sorts by label and then by the value column, clears the sort, filters on a text fragment
' and finally clears the filter. Exceptions are passed to the diagnostic silencer and give False.
Imports System.Collections.Generic
Imports Privarex.UI.DataBinding
Imports Privarex.UI.Diagnostics

Namespace Components
    Friend NotInheritable Class DRAVOLIOTreeGridSortFilterGate

        Private Sub New()
        End Sub

        Friend Shared Function Passes() As Boolean
            Try
                If Not DRAVOLIOTreeGridPolicy.HasSortFilterProjectionPath() Then
                    Return False
                End If

                Dim sourceRows As New List(Of Object)()
                ' Rows are added out of label order (Beta, Needle child, Alpha, Gamma), so sorting
                ' has something to change. b-child names b as its parent.
                sourceRows.Add(New DRAVOLIOTreeGridSourceRow("b", "Beta", New String() {"2"}, "", False))
                sourceRows.Add(New DRAVOLIOTreeGridSourceRow("b-child", "Needle child", New String() {"9"}, "b", True))
                sourceRows.Add(New DRAVOLIOTreeGridSourceRow("a", "Alpha", New String() {"1"}, "", True))
                sourceRows.Add(New DRAVOLIOTreeGridSourceRow("c", "Gamma", New String() {"0"}, "", True))

                Dim observable As DRAVOLIOListItemsSource = DRAVOLIOListItemsSource.FromEnumerable(sourceRows, AddressOf ResolveProbeKey)
                Dim grid As DRAVOLIOTreeGrid = DRAVOLIOTreeGrid.Create("Sort filter gate")
                grid.AddColumn("value", "Value", 1.0F)
                grid.SetItemsSource(observable, NameOf(DRAVOLIOTreeGridSortFilterGate))

                ' An ascending label sort must put a before b. Only the first two keys are
                ' checked, after confirming that at least four keys exist.
                grid.SortRowsByLabel(True)
                Dim keys As System.Collections.Generic.IReadOnlyList(Of String) = grid.GetRowKeys()
                If keys.Count < 4 Then
                    Return False
                End If

                If Not String.Equals(keys(0), "a", StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If

                If Not String.Equals(keys(1), "b", StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If

                ' The values are the strings 2, 9, 1 and 0, so an ascending sort by value must put
                ' c, with 0, first.
                If Not grid.SortRowsByColumn("value", True) Then
                    Return False
                End If

                keys = grid.GetRowKeys()
                If Not String.Equals(keys(0), "c", StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If

                grid.ClearRowSort()
                ' The sort is cleared first so the filtered order does not depend on it. Only
                ' Needle child's label contains the fragment, yet the result must be exactly b
                ' then b-child: the match preceded by its parent.
                grid.FilterRows("needle")
                Dim filteredKeys As System.Collections.Generic.IReadOnlyList(Of String) = grid.GetFilteredVisibleRowKeys()
                If filteredKeys.Count <> 2 Then
                    Return False
                End If

                If Not String.Equals(filteredKeys(0), "b", StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If

                If Not String.Equals(filteredKeys(1), "b-child", StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If

                If grid.VisibleRowCount <> 2 Then
                    Return False
                End If

                ' After the filter is cleared, at least three rows must be visible again, a looser
                ' bound than the four source rows.
                grid.ClearRowFilter()
                If grid.VisibleRowCount < 3 Then
                    Return False
                End If

                Return True
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, NameOf(DRAVOLIOTreeGridSortFilterGate), NameOf(Passes))
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Key selector for the items source: returns the row's Key, or an empty string for non-row
        ''' items.
        ''' </summary>
        Private Shared Function ResolveProbeKey(item As Object) As String
            Dim row As DRAVOLIOTreeGridSourceRow = TryCast(item, DRAVOLIOTreeGridSourceRow)
            If row Is Nothing Then
                Return String.Empty
            End If

            Return row.Key
        End Function

    End Class
End Namespace
