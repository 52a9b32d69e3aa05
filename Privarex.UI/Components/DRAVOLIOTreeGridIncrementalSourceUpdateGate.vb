' Checks that a tree grid bound to an observable items source absorbs incremental changes without
' losing its selection. Passes requires two policy flags, then binds a root row and a child row,
' selects the child and expands the root. It commits a label through the write-back adapter, adds
' a third row to the observable, and removes that row again. After each change it checks the row
' count, labels and that SelectedRowKey still equals the key captured before the first edit. Any
' failed check or exception gives False, and exceptions go to the diagnostic silencer.
Imports System.Collections.Generic
Imports Privarex.UI.DataBinding
Imports Privarex.UI.Diagnostics

Namespace Components
    Friend NotInheritable Class DRAVOLIOTreeGridIncrementalSourceUpdateGate

        Private Sub New()
        End Sub

        Friend Shared Function Passes() As Boolean
            Try
                If Not DRAVOLIOTreeGridPolicy.HasSourceWriteBackAdapterPath() Then
                    Return False
                End If

                If Not DRAVOLIOTreeGridPolicy.HasIncrementalSourceUpdatePath() Then
                    Return False
                End If

                Dim probeRows As New List(Of Object)()
                probeRows.Add(New DRAVOLIOTreeGridSourceRow("root", "Root", New String() {"A"}, "", True))
                ' The child names "root" as its parent key, so the two items form one level of
                ' nesting.
                probeRows.Add(New DRAVOLIOTreeGridSourceRow("child", "Child", New String() {"B"}, "root", True))
                Dim observable As DRAVOLIOListItemsSource = DRAVOLIOListItemsSource.FromEnumerable(probeRows, AddressOf ResolveProbeKey)
                Dim grid As DRAVOLIOTreeGrid = DRAVOLIOTreeGrid.Create("Incremental gate")
                grid.AddColumn("value", "Value", 1.0F)
                grid.SetItemsSource(observable, NameOf(DRAVOLIOTreeGridIncrementalSourceUpdateGate))

                If Not grid.SelectRow("child") Then
                    Return False
                End If

                If Not grid.SetRowExpanded("root", True) Then
                    Return False
                End If

                ' The selection and ItemsSourceRevision are captured before the write-back so that
                ' later steps can compare against them.
                Dim selectedKey As String = grid.SelectedRowKey
                Dim initialRevision As Integer = grid.ItemsSourceRevision
                Dim adapter As New DRAVOLIOTreeGridSourceWriteBackAdapter()
                If Not adapter.CommitLabel(grid, "child", "Edited child") Then
                    Return False
                End If

                If Not String.Equals(grid.GetRowLabel("child"), "Edited child", StringComparison.Ordinal) Then
                    Return False
                End If

                If Not String.Equals(grid.SelectedRowKey, selectedKey, StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If

                ' The gate fails unless the adapter commit raised the revision strictly above its
                ' captured value.
                If grid.ItemsSourceRevision <= initialRevision Then
                    Return False
                End If

                ' Adding to the observable must reach the grid without a rebind, taking it from
                ' two rows to three.
                observable.Add(New DRAVOLIOTreeGridSourceRow("child-2", "Child 2", New String() {"C"}, "root", True))
                If grid.RowCount <> 3 Then
                    Return False
                End If

                If Not grid.EnsureRowVisible("child-2") Then
                    Return False
                End If

                If Not String.Equals(grid.SelectedRowKey, selectedKey, StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If

                ' Removal goes by position, so the stable key is turned into an index first.
                ' Either a negative index or a failed RemoveAt fails the gate.
                Dim childTwoIndex As Integer = observable.IndexOfStableKey("child-2")
                If childTwoIndex < 0 OrElse Not observable.RemoveAt(childTwoIndex) Then
                    Return False
                End If

                If grid.RowCount <> 2 Then
                    Return False
                End If

                ' RowCount alone would not catch the wrong row being dropped, so every remaining
                ' key is checked against child-2.
                For Each key As String In grid.GetRowKeys()
                    If String.Equals(key, "child-2", StringComparison.OrdinalIgnoreCase) Then
                        Return False
                    End If
                Next

                If Not String.Equals(grid.SelectedRowKey, selectedKey, StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If

                Return True
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, NameOf(DRAVOLIOTreeGridIncrementalSourceUpdateGate), NameOf(Passes))
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Same key selector as the other gates: the row's Key, or an empty string when the item is
        ''' not a source row.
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
